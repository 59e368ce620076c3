' Stand-in for the CallOdbcInfoExe library: tests the connection to an ODBC data source and lists
' its tables through System.Data.Odbc.
Namespace CallOdbcInfoExe
    Public Class CallOdbcInfoExe
        Private ReadOnly m_DSNName As String
        Private ReadOnly m_UserName As String
        Private ReadOnly m_Password As String
        Private ReadOnly m_DriverName As String

        Public Sub New(ByVal vmsObj As Object, ByVal dsnName As String, ByVal userName As String, ByVal password As String, ByVal driverName As String)
            m_DSNName = dsnName
            m_UserName = userName
            m_Password = password
            m_DriverName = driverName
        End Sub

        ' Given "Provider=MSDASQL;DSN=...;User ID=...;Password=...". There is no OLE DB bridge here,
        ' so that DSN is opened through ODBC with that user and password.
        Public Function testConnection(ByVal connectionStr As String) As Boolean
            Dim builder As New System.Data.Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionStr
            Try
                OpenDsn(builder("DSN"), builder("User ID"), builder("Password")).Close()
                Return True
            Catch ex As System.Data.Odbc.OdbcException
                Return False
            End Try
        End Function

        ' Fills tables with the names that getTablesScript's query returns; False on failure.
        Public Function getTablesNameList(ByRef tables As String()) As Boolean
            Try
                Using connection As System.Data.Odbc.OdbcConnection = OpenDsn(m_DSNName, m_UserName, m_Password)
                    tables = ReadFirstColumn(New System.Data.Odbc.OdbcCommand(getTablesScript(m_DriverName, m_UserName), connection))
                End Using
                Return True
            Catch ex As System.Data.Odbc.OdbcException
                Return False
            End Try
        End Function

        ' The driver's query for the user's tables: for PostgreSQL drivers the tables and views of
        ' the current schema, for other drivers those that INFORMATION_SCHEMA.TABLES lists.
        Public Function getTablesScript(ByVal driverName As String, ByVal userName As String) As String
            If driverName.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "SELECT table_name FROM information_schema.tables WHERE table_schema = current_schema() ORDER BY table_name"
            End If
            Return "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES ORDER BY TABLE_NAME"
        End Function
    End Class
End Namespace
