' Stand-in for the data-analysis host program that loads ODBCSql. It is not that program: it holds
' only the members that ODBCSql calls on its host object, works on one step folder, and runs the
' statements that runSQL writes into its script. Its table files are CSV text in code page 932
' with a header line.
Public Class VmsHost
    Private Shared ReadOnly Cp932 As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
    Private ReadOnly m_stepFolder As String
    ' The output names registered last; Friend, so only the start reads them.
    Friend m_outputNames As String() = {}

    Public Sub New(ByVal stepFolder As String)
        m_stepFolder = System.IO.Path.GetFullPath(stepFolder)
    End Sub

    Public Property runisOk As Boolean

    ' The folder of this program.
    Public ReadOnly Property systemCmd As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub setIOInfo(ByVal nInput As Integer, ByVal inputNames As String(), ByVal inputChangeable As Boolean, ByVal nOutput As Integer, ByVal outputNames As String(), ByVal outputChangeable As Boolean, ByVal iconName As String, ByVal helpContext As String)
        m_outputNames = outputNames.Take(nOutput).ToArray()
        Console.WriteLine("inputs: " + String.Join(",", inputNames.Take(nInput)) + "; outputs: " + String.Join(",", m_outputNames) + "; icon: " + iconName + "; help: " + helpContext)
    End Sub

    Public Function getInputVdtFile(ByVal index As Integer) As String
        Return System.IO.Path.Combine(m_stepFolder, "input" + index.ToString() + ".vdt")
    End Function

    Public Function getOutputVdtFile(ByVal index As Integer) As String
        Return System.IO.Path.Combine(m_stepFolder, m_outputNames(index) + ".vdt")
    End Function

    Public Function getMyInfoFile() As String
        Return System.IO.Path.Combine(m_stepFolder, "step.ifo")
    End Function

    ' The value of the info file's "key=value" line.
    Public Function readInfoMsg(ByVal key As String, ByRef value As String) As Boolean
        If Not System.IO.File.Exists(getMyInfoFile()) Then
            Return False
        End If
        For Each line As String In System.IO.File.ReadAllLines(getMyInfoFile(), Cp932)
            If line.StartsWith(key + "=") Then
                value = line.Substring(key.Length + 1)
                Return True
            End If
        Next
        Return False
    End Function

    Public Function copy_vdt_to_csv(ByVal vdtPath As String, ByVal csvPath As String, ByVal format As String) As Boolean
        If Not System.IO.File.Exists(vdtPath) Then
            Return False
        End If
        System.IO.File.Copy(vdtPath, csvPath, True)
        Return True
    End Function

    Public Sub printMsgToVMS(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub

    ' Runs, in order, the statements that runSQL writes, one to a line. EncodeH and EncodeD name
    ' encodings that ODBC has already applied here, so they are read and ignored.
    Public Function runScript(ByVal scriptPath As String) As Boolean
        Dim tables As New Dictionary(Of String, DataTable)
        Dim settings As New Dictionary(Of String, String)
        Dim sql As String = ""
        Dim connection As System.Data.Odbc.OdbcConnection = Nothing
        Try
            For Each line As String In System.IO.File.ReadAllLines(scriptPath, Cp932)
                Dim quoted As List(Of String) = Regex.Matches(line, """([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
                Dim run As Match = Regex.Match(line, "^run_sql_on_db\(db_def, sqlStr(?:, \?(\w+))?\);$")
                Dim assign As Match = Regex.Match(line, "^(\w+)\(""[^""]*""\) = \{""[^""]*""\};$")
                Dim dump As Match = Regex.Match(line, "^dump_to_file\((\w+), ""[^""]*""\);$")
                If line.StartsWith("db_def={") Then
                    settings = quoted.Skip(1).ToDictionary(Function(s) s.Substring(0, s.IndexOf("=")), Function(s) s.Substring(s.IndexOf("=") + 1))
                    connection = OpenDefinition(quoted(0), settings)
                ElseIf line.StartsWith("sqlStr=""sql_file_path=") Then
                    sql = System.IO.File.ReadAllText(quoted(0).Substring("sql_file_path=".Length), Cp932)
                ElseIf run.Success Then
                    Dim command As New System.Data.Odbc.OdbcCommand(sql, connection)
                    If run.Groups(1).Success Then
                        Dim table As New DataTable
                        table.Load(command.ExecuteReader())
                        tables(run.Groups(1).Value) = table
                    Else
                        command.ExecuteNonQuery()
                    End If
                ElseIf assign.Success Then
                    Dim table As New DataTable
                    table.Columns.Add(quoted(0))
                    table.Rows.Add(quoted(1))
                    tables(assign.Groups(1).Value) = table
                ElseIf dump.Success Then
                    Dim replaceChar As String = Nothing
                    settings.TryGetValue("ReplaceChar", replaceChar)
                    WriteTable(tables(dump.Groups(1).Value), quoted(0), replaceChar)
                ElseIf line <> "" Then
                    Throw New FormatException("unknown statement: " + line)
                End If
            Next
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        Finally
            If connection IsNot Nothing Then
                connection.Close()
            End If
        End Try
    End Function

    ' An "odbc" definition opens its DSN; an "access" one opens its Data Source file as a SQLite
    ' database, as the AccessInfo stand-in does.
    Private Function OpenDefinition(ByVal kind As String, ByVal settings As Dictionary(Of String, String)) As System.Data.Odbc.OdbcConnection
        If kind = "odbc" Then
            Return OpenDsn(settings("DSN"), settings("User ID"), settings("Password"))
        End If
        Return OpenSqliteFile(settings("Data Source"))
    End Function

    ' With a replacement character, commas inside cells become that character.
    Private Sub WriteTable(ByVal table As DataTable, ByVal path As String, ByVal replaceChar As String)
        Dim cell As Func(Of Object, String) = Function(value) If(replaceChar Is Nothing, value.ToString(), value.ToString().Replace(",", replaceChar))
        Dim lines As New List(Of String)
        lines.Add(String.Join(",", table.Columns.Cast(Of DataColumn)().Select(Function(c) cell(c.ColumnName))))
        For Each row As DataRow In table.Rows
            lines.Add(String.Join(",", row.ItemArray.Select(cell)))
        Next
        System.IO.File.WriteAllLines(path, lines, Cp932)
    End Sub
End Class
