Namespace Web.Help
''' <summary>
''' Connection, stored procedure and date helpers shared by the bill formats.
''' </summary>
Public Class Helper

    ''' <summary>A new, unopened connection to the shop's database, from the config file.</summary>
    Public Shared Function GetConnection() As System.Data.Common.DbConnection
        Return New Npgsql.NpgsqlConnection(ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString)
    End Function

    ''' <summary>
    ''' Runs the procedure on its own connection with the values as its arguments, in order, and
    ''' returns its result as text, or the exception's message when it fails.
    ''' </summary>
    Public Shared Function GetResult4StoredProcedure(ByVal ProcedureName As String, ByVal ParamArray Values() As Object) As String
        Try
            Using Con As System.Data.Common.DbConnection = GetConnection()
                Con.Open()
                Dim Cmd As System.Data.Common.DbCommand = Con.CreateCommand()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.CommandText = ProcedureName
                For Each Value As Object In Values
                    Dim Param As System.Data.Common.DbParameter = Cmd.CreateParameter()
                    Param.Value = Value
                    Cmd.Parameters.Add(Param)
                Next
                Return Cmd.ExecuteScalar().ToString()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>The date as dd/MM/yyyy.</summary>
    Public Shared Function DateFormat(ByVal Value As Date) As String
        Return Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
