Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Runs one parameterized query against the database named by the "CAS" connection string.
    ''' The values are bound in order as @p0, @p1 and so on; Nothing is sent as NULL.
    ''' </summary>
    Friend Module DataAccess
        Friend Function GetTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim dt As New DataTable
            Using Con As New MySqlConnector.MySqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using Cmd As New MySqlConnector.MySqlCommand(Sql, Con)
                    For I As Integer = 0 To Values.Length - 1
                        Cmd.Parameters.AddWithValue("@p" & I, If(Values(I), DBNull.Value))
                    Next
                    Using Adapter As New MySqlConnector.MySqlDataAdapter(Cmd)
                        Adapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function
    End Module
End Namespace
