' Stand-in for the vmsDataHandling library's clsDBInfo: reads a table's columns from an ODBC data
' source through System.Data.Odbc.
Namespace vmsDataHandling
    Public Class clsDBInfo
        Private ReadOnly m_DSNName As String
        Private ReadOnly m_UserName As String
        Private ReadOnly m_Password As String

        Public Sub New(ByVal vmsObj As Object, ByVal dsnName As String, ByVal userName As String, ByVal password As String, ByVal driverName As String)
            m_DSNName = dsnName
            m_UserName = userName
            m_Password = password
        End Sub

        ' sheetName is "owner.table"; an empty owner means the default schema. Fills the names, the
        ' OdbcType codes that the driver reports and the sizes of the table's columns in column
        ' order; False, without throwing, when the table can't be read.
        Public Function getDataSheetInfo(ByVal sheetName As String, ByVal sheetCount As Integer, ByRef tableCount As Integer, ByRef columnCount As Integer, ByRef columnNames() As String, ByRef columnTypes() As Short, ByRef columnPrecisions() As String) As Boolean
            Dim dot As Integer = sheetName.IndexOf(".")
            Dim tableName As String = Quote(sheetName.Substring(dot + 1))
            If dot > 0 Then
                tableName = Quote(sheetName.Substring(0, dot)) + "." + tableName
            End If
            Try
                Using connection As System.Data.Odbc.OdbcConnection = OpenDsn(m_DSNName, m_UserName, m_Password)
                    Using reader As System.Data.Odbc.OdbcDataReader = New System.Data.Odbc.OdbcCommand("SELECT * FROM " + tableName + " WHERE 1 = 0", connection).ExecuteReader()
                        Dim rows As DataRowCollection = reader.GetSchemaTable().Rows
                        columnCount = rows.Count
                        ReDim columnNames(columnCount - 1)
                        ReDim columnTypes(columnCount - 1)
                        ReDim columnPrecisions(columnCount - 1)
                        For i As Integer = 0 To columnCount - 1
                            columnNames(i) = rows(i)("ColumnName").ToString()
                            columnTypes(i) = CShort(rows(i)("ProviderType"))
                            columnPrecisions(i) = rows(i)("ColumnSize").ToString()
                        Next
                    End Using
                End Using
            Catch ex As System.Data.Odbc.OdbcException
                Return False
            End Try
            tableCount = 1
            Return True
        End Function
    End Class
End Namespace
