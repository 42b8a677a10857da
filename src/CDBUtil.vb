Namespace Global.POSMySQL.POSControl

    ''' <summary>
    ''' Runs the SQL that PrepaidCardSQL builds on the caller's connection, inside the given
    ''' transaction when there is one.
    ''' </summary>
    Public Class CDBUtil

        'Return the rows of the SQL
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, _
                             Optional ByVal objTrans As MySqlTransaction = Nothing) As DataTable
            Dim dtResult As New DataTable
            Using command As New MySqlCommand(sql, objCnn, objTrans), adapter As New MySqlDataAdapter(command)
                adapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        'Execute the SQL and return the rows affected
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, _
                                   Optional ByVal objTrans As MySqlTransaction = Nothing) As Integer
            Using command As New MySqlCommand(sql, objCnn, objTrans)
                Return command.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
