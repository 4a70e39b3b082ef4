Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Runs the data layer's queries on the database of the CAS connection string.</summary>
    Friend Module Db
        Private ReadOnly ConnectionString As String = Configuration.ConfigurationManager.ConnectionStrings("CAS").ConnectionString

        ''' <summary>Fills a table from the query; args are bound in order to @p0, @p1, ... (Nothing as blank text).</summary>
        Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Dim dt As New DataTable
            Using cn As New MySqlConnector.MySqlConnection(ConnectionString)
                Dim cmd As New MySqlConnector.MySqlCommand(sql, cn)
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, If(args(i), ""))
                Next
                Call New MySqlConnector.MySqlDataAdapter(cmd).Fill(dt)
            End Using
            Return dt
        End Function
    End Module
End Namespace
