Namespace Shopaid.Data4Sql
''' <summary>A store's print setting; BillPrintHelper reads the Option4Store table.</summary>
Public Class Option4Store
End Class
End Namespace
