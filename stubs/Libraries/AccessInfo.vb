' Stand-in for the AccessInfo library. The Jet engine does not exist here: the Data Source file of
' the given "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=<file>" string is opened as a SQLite
' database through the SQLite3 ODBC driver, and a missing file is never created.
Namespace AccessInfo
    Public Class access
        Public Function testConnection(ByVal connectionStr As String) As Boolean
            Try
                OpenFile(connectionStr).Close()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' The user's tables and views, not SQLite's own.
        Public Function getTableNameList(ByVal connectionStr As String) As String()
            Using connection As System.Data.Odbc.OdbcConnection = OpenFile(connectionStr)
                Return ReadFirstColumn(New System.Data.Odbc.OdbcCommand("SELECT name FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name", connection))
            End Using
        End Function

        ' One item per column in column order: {name, declared type}.
        Public Function getTableColumn(ByVal connectionStr As String, ByVal tableName As String) As ArrayList
            Dim columns As New ArrayList
            Using connection As System.Data.Odbc.OdbcConnection = OpenFile(connectionStr)
                Dim command As New System.Data.Odbc.OdbcCommand("SELECT name, type FROM pragma_table_info(?) ORDER BY cid", connection)
                command.Parameters.AddWithValue("table", tableName)
                Using reader As System.Data.Odbc.OdbcDataReader = command.ExecuteReader()
                    While reader.Read()
                        columns.Add(New Object() {reader.GetString(0), reader.GetString(1)})
                    End While
                End Using
            End Using
            Return columns
        End Function

        Private Function OpenFile(ByVal connectionStr As String) As System.Data.Odbc.OdbcConnection
            Dim settings As New System.Data.Common.DbConnectionStringBuilder()
            settings.ConnectionString = connectionStr
            Return OpenSqliteFile(settings("Data Source"))
        End Function
    End Class
End Namespace
