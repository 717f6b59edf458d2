Imports Fennoren.Shopaid.Interfaces

''' <summary>
''' Gives the bill format of the given name, a class of Fennoren.Bill.Transaction.
''' </summary>
Public Class BillFormatFactory
    Public Shared Function PlugFormat(ByVal FormatName As String) As IBillPrint
        Return Activator.CreateInstance(GetType(BillFormatFactory).Assembly.GetType("Fennoren.Bill.Transaction." & FormatName, True))
    End Function
End Class
