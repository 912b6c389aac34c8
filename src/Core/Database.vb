Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>
    ''' Runs a query on the PostgreSQL database of the "CAS" connection string in Web.config.
    ''' </summary>
    Friend Module Database
        Function GetDataTable(ByVal sql As String, ByVal ParamArray parameters() As NpgsqlParameter) As DataTable
            Dim table As New DataTable
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString)
                Using command As New NpgsqlCommand(sql, connection)
                    command.Parameters.AddRange(parameters)
                    Using adapter As New NpgsqlDataAdapter(command)
                        adapter.Fill(table)
                    End Using
                End Using
            End Using
            Return table
        End Function
    End Module
End Namespace
