Imports System.Configuration
Imports System.Data
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>
    ''' Runs a query on the database of the connection string "CAS" in web.config. The values
    ''' are passed as the parameters @p0, @p1, ... in their order.
    ''' </summary>
    Friend Module Db
        Function Fill(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString),
                  cmd As New NpgsqlCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Dim dt As New DataTable
                Call New NpgsqlDataAdapter(cmd).Fill(dt)
                Return dt
            End Using
        End Function
    End Module
End Namespace
