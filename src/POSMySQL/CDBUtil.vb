Namespace POSMySQL

    ''' <summary>
    ''' Database helper of the page: the connection named "POS" in Web.config, queries and statements.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' Opens a new connection from the "POS" connection string and returns it open. The caller
        ''' owns it and must close it, because List and sqlExecute use it without closing it.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' The adapter runs sql on the caller's connection and fills one table. A query that
        ''' matches nothing returns an empty table.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(sql, objCnn)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Sub sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(sql, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
