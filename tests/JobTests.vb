<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Drives ODBCSql as its host does, through the host stand-in: initSet, loadObject, then the
' parameter form's calls or run. run.sh starts the database and makes the SQLite file first.
Public Class JobTests
    Private Shared ReadOnly Cp932 As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
    ''' <summary>
    ''' The example step folders, reached from the test build's output folder by going up three
    ''' levels.
    ''' </summary>
    Private Shared ReadOnly Examples As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../steps")
    ''' <summary>
    ''' A Base64 value put in place of the example's encrypted password, so that loadObject cannot
    ''' connect.
    ''' </summary>
    Private Const WrongPassword As String = "P6RKe/McW68/sz2Srd9kQc=="
    Private ReadOnly m_output As New IO.StringWriter()
    ''' <summary>
    ''' A new GUID-named folder per test instance, so files written by one test never reach another.
    ''' </summary>
    Private ReadOnly m_folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' The host turns the folder into a full path here, before it exists; GetFullPath does not need
    ''' it to exist.
    ''' </summary>
    Private ReadOnly m_host As New Host.VmsHost(m_folder)
    Private ReadOnly m_plugin As New ODBCSql.ODBCSql()

    Public Sub New()
        ' Must come before initSet, so the registration line that setIOInfo prints lands in
        ' m_output, where InitSetRegistersOneInputAndOneOutput looks for it.
        Console.SetOut(m_output)
        ' The Access example names its file relative to the repository, where run.sh starts.
        IO.Directory.SetCurrentDirectory(IO.Path.Combine(Examples, "../.."))
        ' Created before any Write, which does not create folders.
        IO.Directory.CreateDirectory(m_folder)
        m_plugin.initSet(m_host)
    End Sub

    Private Shared Function Example(ByVal folder As String, ByVal file As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Examples, folder, file), Cp932)
    End Function

    Private Sub Write(ByVal file As String, ByVal text As String)
        IO.File.WriteAllText(IO.Path.Combine(m_folder, file), text, Cp932)
    End Sub

    Private Function Read(ByVal file As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(m_folder, file), Cp932)
    End Function

    ' Loads the plug-in on the example's settings table, or on the one given.
    Private Function Load(ByVal folder As String, Optional ByVal settings As String = Nothing) As Boolean
        ' Passing Nothing uses the example's table; any other string, even an empty one, is
        ' written as it is.
        Write("input0.vdt", If(settings, Example(folder, "input0.vdt")))
        Write("step.ifo", Example(folder, "step.ifo"))
        Return m_plugin.loadObject(m_host)
    End Function

    Private Function CallMethod(ParamArray args As Object()) As Object()
        Return m_plugin.callDotNetDLLMethod(args)
    End Function

    <Fact>
    Public Sub InitSetRegistersOneInputAndOneOutput()
        Assert.Contains("inputs: ODBCSetting; outputs: result1; icon: db_sql.ico; help: 1008", m_output.ToString())
    End Sub

    <Fact>
    Public Sub LoadObjectConnectsToTheOdbcSourceWithTheDecryptedPassword()
        Assert.True(Load("odbc"))
        ' This outputs line comes from setIOInfo, so the test expects loadObject to register the
        ' two result names from the odbc example.
        Assert.Contains("outputs: all_orders,first_order;", m_output.ToString())
    End Sub

    <Fact>
    Public Sub LoadObjectOpensTheAccessFile()
        Assert.True(Load("access"))
        Assert.Equal({"products"}, CallMethod("getTableNameList")(0))
    End Sub

    <Theory>
    <InlineData("odbc", "VAPDBImportKey,VAPDBImportValue", "Key,Value", "ODBCSettingアイコンの結果を入力としてください")>
    <InlineData("odbc", "hrb934Esr4A2olXGK5aA9K==", WrongPassword, "データベースへの接続に失敗しました。")>
    <InlineData("access", "sales.sqlite", "missing.sqlite", "データベースへの接続に失敗しました。")>
    Public Sub LoadObjectRefusesAWrongInput(ByVal folder As String, ByVal find As String, ByVal replacement As String, ByVal message As String)
        ' A snapshot of the temporary files, compared with a second one after the failed load.
        Dim temporaryFiles As String() = IO.Directory.GetFiles(IO.Path.GetTempPath(), "tmp*.tmp")
        Assert.False(Load(folder, Example(folder, "input0.vdt").Replace(find, replacement)))
        Assert.Contains(message, m_output.ToString())
        ' Relative to the directory set in the constructor; OpenSqliteFile throws on a missing
        ' file instead of letting the driver create it.
        Assert.False(IO.File.Exists("tests/steps/access/missing.sqlite"))
        ' The temporary copy of the settings table is removed whatever went wrong.
        Assert.Equal(temporaryFiles, IO.Directory.GetFiles(IO.Path.GetTempPath(), "tmp*.tmp"))
    End Sub

    <Fact>
    Public Sub LoadObjectFailsWithoutTheInputTable()
        ' Without Load the step folder has no input0.vdt, so the host's copy_vdt_to_csv returns
        ' False.
        Assert.False(m_plugin.loadObject(m_host))
        Assert.Contains("copy vdt to csv failed.", m_output.ToString())
    End Sub

    <Fact>
    Public Sub GetTableNameListListsTablesAndViews()
        Load("odbc")
        Assert.Equal({"big_orders", "orders"}, CallMethod("getTableNameList")(0))
    End Sub

    <Fact>
    Public Sub GetColNameListReadsEachTableOnce()
        Load("odbc")
        Dim columns As Object() = CallMethod("getColNameList", "orders")
        Assert.Equal({"id", "item", "qty"}, columns(0))
        ' Same checks object identity, so the second call must return the array built by the
        ' first.
        Assert.Same(columns, CallMethod("getColNameList", "orders"))
        Assert.Empty(CallMethod("getColNameList", "no_such_table")(0))
        Assert.Contains("テーブルの列情報の取得に失敗しました", m_output.ToString())
    End Sub

    <Fact>
    Public Sub GetColNameListReadsTheAccessFile()
        Load("access")
        Assert.Equal({"code", "name", "price"}, CallMethod("getColNameList", "products")(0))
    End Sub

    <Fact>
    Public Sub RunWritesEachSelectToTheNextResultName()
        Load("odbc")
        Assert.True(m_plugin.run())
        Assert.True(m_host.runisOk)
        ' Replace turns CRLF endings into LF so the comparison does not depend on the line ending
        ' used.
        Assert.Equal("id,item,qty" + vbLf + "1,りんご,3" + vbLf + "2,ペン|赤,5" + vbLf, Read("all_orders.vdt").Replace(vbCrLf, vbLf))
        Assert.StartsWith("item,qty" + Environment.NewLine + "りんご,1", Read("first_order.vdt"))
    End Sub

    <Fact>
    Public Sub RunReadsTheSiblingInfoFileAndAnSqlFile()
        Load("access")
        ' The info file is renamed to the result-specific name that run is expected to read.
        IO.File.Move(IO.Path.Combine(m_folder, "step.ifo"), IO.Path.Combine(m_folder, "script_info_file.result1.ifo"))
        Write("query.sql", "SELECT name FROM products;" + vbLf + "UPDATE products SET price = 1")
        Write("script_info_file.result1.ifo", "出力テーブル名=names, spare" + vbLf + "SQL入力方法=SQLFile" + vbLf + "SQLファイルパス=" + IO.Path.Combine(m_folder, "query.sql") + vbLf)
        m_plugin.run()
        Assert.StartsWith("name" + Environment.NewLine + "tea", Read("names.vdt"))
        ' The UPDATE returns no rows, so the second output name is expected to hold the one-cell
        ' table that the script's assign statement produces.
        Assert.Equal("result" + Environment.NewLine + "Empty" + Environment.NewLine, Read("spare.vdt"))
    End Sub

    <Fact>
    Public Sub RunVapScriptReportsAFailedRun()
        Load("odbc")
        ' The SQL sits between the "SQL=" line and "$$$end".
        Write("step.ifo", "SQL=" + vbLf + vbLf + "SELECT * FROM no_such_table" + vbLf + "$$$end" + vbLf)
        Assert.Equal({"error"}, CallMethod("runVapScript", "x", "指定しない", "UTF-8", ""))
        Assert.Contains("no_such_table", m_output.ToString())
    End Sub

    <Fact>
    Public Sub RunVapScriptRefusesTooLongAScript()
        Load("odbc")
        ' 300 statements, one per line, to exceed the plug-in's limit; the message is expected to
        ' report that count.
        Write("step.ifo", "SQL=" + vbLf + vbLf + String.Join(vbLf, Enumerable.Repeat("SELECT 1;", 300)) + vbLf + "$$$end" + vbLf)
        Assert.Equal({"error"}, CallMethod("runVapScript", "", "", "", ""))
        Assert.Contains("SQL の実行上限数を超えました。", m_output.ToString())
        Assert.Contains("実行しようとしたSQLクエリーの数: 300", m_output.ToString())
    End Sub

    <Fact>
    Public Sub GetVapCmdDirTellsTheHostsCommandFolder()
        Assert.Equal({m_host.systemCmd}, CallMethod("getVapCmdDir"))
    End Sub

    <Fact>
    Public Sub OperationShowsItsArguments()
        ' xdotool waits for the window titled "operation is called" and presses Return, closing it
        ' so that operation returns and the test does not block.
        Dim closer As New ProcessStartInfo("xdotool", "search --sync --name ""operation is called"" windowfocus --sync key Return")
        closer.UseShellExecute = False
        Using process As Process = Process.Start(closer)
            Assert.Equal({"Length of arguments", 2, Nothing}, m_plugin.operation({"a", "b"}))
            process.WaitForExit()
        End Using
        Assert.Contains("[ODBCSetting.operation]", m_output.ToString())
    End Sub

    <Fact>
    Public Sub AnswersToTheHost()
        Dim format As String = ""
        m_plugin.getInputFormat(format)
        Assert.Equal("database", format)
        Assert.False(m_plugin.paramFormCancelIsPushed())
        Assert.Equal(0, m_plugin.checkLicense("", Nothing))
    End Sub
End Class
