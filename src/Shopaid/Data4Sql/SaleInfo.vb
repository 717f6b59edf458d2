Namespace Shopaid.Data4Sql
''' <summary>The bill header row that the condition picks.</summary>
Public Class SaleInfo
    Public ReadOnly TransID As Integer

    Public Sub New(ByVal Condition As String, ByVal Con As System.Data.Common.DbConnection)
        Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
        Cmd.CommandText = "SELECT TransID FROM SaleInfo WHERE " & Condition
        ' ExecuteScalar gives the first column of the first row; when no row matches it gives
        ' Nothing, which converts to TransID 0.
        TransID = Cmd.ExecuteScalar()
    End Sub
End Class
End Namespace
