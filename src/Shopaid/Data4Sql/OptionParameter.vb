Namespace Shopaid.Data4Sql
''' <summary>The value of the shop option that the condition picks.</summary>
Public Class OptionParameter
    Public ReadOnly ParameterValue As String

    Public Sub New(ByVal Condition As String, ByVal Con As System.Data.Common.DbConnection)
        Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
        Cmd.CommandText = "SELECT ParameterValue FROM OptionParameter WHERE " & Condition
        ParameterValue = Cmd.ExecuteScalar()
    End Sub
End Class
End Namespace
