Namespace Shopaid.Data4Sql
''' <summary>A product's row for one store; SubLocation is Nothing when the condition picks none.</summary>
Public Class Product4Store
    Public ReadOnly SubLocation As String

    Public Sub New(ByVal Condition As String, ByVal Con As System.Data.Common.DbConnection)
        Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
        Cmd.CommandText = "SELECT SubLocation FROM Product4Store WHERE " & Condition
        SubLocation = Cmd.ExecuteScalar()
    End Sub
End Class
End Namespace
