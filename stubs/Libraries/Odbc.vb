' Helpers shared by the stand-in libraries in this folder and the host stand-in: they open ODBC connections through
' System.Data.Odbc and quote identifiers.
Friend Module Odbc
    Friend Function Open(ByVal builder As System.Data.Odbc.OdbcConnectionStringBuilder) As System.Data.Odbc.OdbcConnection
        Dim connection As New System.Data.Odbc.OdbcConnection(builder.ConnectionString)
        connection.Open()
        Return connection
    End Function

    ' Opens a data source by its DSN with a user name and password.
    Friend Function OpenDsn(ByVal dsnName As String, ByVal userName As String, ByVal password As String) As System.Data.Odbc.OdbcConnection
        Dim builder As New System.Data.Odbc.OdbcConnectionStringBuilder()
        builder("DSN") = dsnName
        builder("UID") = userName
        builder("PWD") = password
        Return Open(builder)
    End Function

    ' Opens an existing file as a SQLite database through the SQLite3 driver, which would
    ' otherwise create a missing one.
    Friend Function OpenSqliteFile(ByVal path As String) As System.Data.Odbc.OdbcConnection
        If Not System.IO.File.Exists(path) Then
            Throw New System.IO.FileNotFoundException("Database file not found.", path)
        End If
        Dim builder As New System.Data.Odbc.OdbcConnectionStringBuilder()
        builder.Driver = "SQLite3"
        builder("Database") = path
        Return Open(builder)
    End Function

    Friend Function Quote(ByVal name As String) As String
        Return """" + name.Replace("""", """""") + """"
    End Function

    ' Reads column 0 of every row that the query returns.
    Friend Function ReadFirstColumn(ByVal command As System.Data.Odbc.OdbcCommand) As String()
        Dim names As New List(Of String)
        Using reader As System.Data.Odbc.OdbcDataReader = command.ExecuteReader()
            While reader.Read()
                names.Add(reader.GetValue(0).ToString())
            End While
        End Using
        Return names.ToArray()
    End Function
End Module
