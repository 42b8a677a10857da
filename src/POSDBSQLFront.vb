Namespace Global.POSDBSQLFront

    Public Class POSUtilSQL

        'Current date and time of the database server
        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As Date
            Return CDate(dbUtil.List("Select Now() as CurrentDateTime", objCnn).Rows(0)("CurrentDateTime"))
        End Function

    End Class

    Public Class POSGenerateDBSQL

        'Comma-separated column names of the table, less the excluded ones. No caller sets
        'isOption; it is kept for the form of the call.
        Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                    ByVal tableName As String, ByVal excludeColumns() As String, ByVal isOption As Boolean) As String
            Dim columnNames As New List(Of String)
            Using command As New MySqlCommand("Select COLUMN_NAME From information_schema.COLUMNS Where TABLE_SCHEMA = Database() AND TABLE_NAME = @tableName Order By ORDINAL_POSITION", objCnn, objTrans)
                command.Parameters.AddWithValue("@tableName", tableName)
                Using reader As MySqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        If Not excludeColumns.Contains(reader.GetString(0)) Then columnNames.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return String.Join(", ", columnNames)
        End Function

    End Class

End Namespace
