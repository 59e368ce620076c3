Imports vmsDataHandling

''' <summary>
''' The host drives this class through initSet, loadObject, run and callDotNetDLLMethod. loadObject
''' fills the connection fields that runSQL, getColNames and the run methods read, so it has to run
''' after initSet and before them.
''' </summary>
Public Class ODBCSql
    ''' <summary>
    ''' Host object stored by initSet and late-bound, so every member call on it is resolved at run
    ''' time. Every other method goes through it, including loadObject, which ignores its own vmsObj
    ''' argument and uses this field.
    ''' </summary>
    Private m_vmsObj As Object

    'set your MyLogic input and output in this initialized method
    Public Sub initSet(ByVal vmsObj As Object)
        m_vmsObj = vmsObj
        'Input number and naem for My logic
        m_nInput = 1
        ' ReDim takes an upper bound, so this array has indexes 0 and 1, and only index 0 is
        ' filled.
        ReDim m_inputName(m_nInput)
        m_inputName(0) = "ODBCSetting"
        'set the inputs' changeablility. VMS will prevent you connecting new input edge to unchangable input.
        m_inputChangeable = False
        'Output number and naem for My logic
        m_nOutput = 1
        ReDim m_outputName(m_nOutput)
        m_outputName(0) = "result1"
        'set the outputs' changeablility. VMS will prevent you connecting 2 or more edges to unchangable output.
        m_outputChangeable = True
        m_iconImageName = "db_sql.ico"
        m_helpContext = "1008"
        ' Registers the default layout of one input and one output. loadObject and runSQL register
        ' again after they rebuild the output names, so the host always sees the latest list.
        m_vmsObj.setIOInfo(m_nInput, m_inputName, m_inputChangeable, m_nOutput, m_outputName, m_outputChangeable, m_iconImageName, m_helpContext)
    End Sub

    'load object
    Public Function loadObject(ByRef vmsObj As Object) As Boolean
        Dim isOK As Boolean = True
        ' Input 0 is the settings table from the upstream step. It is copied to a temporary CSV so
        ' it can be read as key,value text lines.
        Dim vdtPath As String = m_vmsObj.getInputVdtFile(0)
        ' GetTempFileName creates an empty file. It is closed and deleted once the settings have
        ' been read, whether or not that succeeded.
        Dim csvPath As String = System.IO.Path.GetTempFileName()
        Dim sheetInitNames As String = ""
        ' The saved output names form one comma-separated string. If the key can't be read or
        ' comes back Nothing, the default name result1 is used.
        If (Not m_vmsObj.readInfoMsg("出力テーブル名", sheetInitNames)) Or sheetInitNames Is Nothing Then
            sheetInitNames = m_outputName(0)
        End If
        Dim splitChar(0) As Char
        splitChar(0) = ","
        Dim splitSheetNames As String() = sheetInitNames.Split(splitChar)
        ' Unlike runSQL, the pieces are neither trimmed nor filtered, so "a,,b" registers three
        ' outputs and the middle one has an empty name.
        ReDim m_outputName(splitSheetNames.Length)
        For i As Integer = 0 To splitSheetNames.Length - 1 Step 1
            m_outputName(i) = splitSheetNames(i)
        Next
        m_nOutput = splitSheetNames.Length
        m_vmsObj.setIOInfo(m_nInput, m_inputName, m_inputChangeable, m_nOutput, m_outputName, m_outputChangeable, m_iconImageName, m_helpContext)
        ' If the copy fails, the method returns False before any connection field is set.
        If Not m_vmsObj.copy_vdt_to_csv(vdtPath, csvPath, "%f") Then
            print("copy vdt to csv failed.")
            Return False
        End If

        Dim sr As System.IO.StreamReader = Nothing
        Try
            ' Code page 932 (Shift_JIS) is used for every text file this class reads or writes.
            sr = New System.IO.StreamReader(csvPath, System.Text.Encoding.GetEncoding(932))
            Dim header As String = sr.ReadLine()
            Dim line As String = sr.ReadLine()
            ' The first line must be exactly this header. Any other input makes the method print a
            ' message and return False, leaving the connection fields empty.
            If header.Equals("VAPDBImportKey,VAPDBImportValue") Then
                While line IsNot Nothing
                    ' The ODBC branch below is chosen line by line from the current m_DBType. Rows
                    ' that come before the type row therefore go through the non-ODBC branch: a
                    ' data source row read first lands in m_FilePath.
                    If line.StartsWith("DB種類,") Then
                        ' Removes the key prefix, so "DB種類,ODBC" leaves "ODBC".
                        m_DBType = line.Replace("DB種類,", "")
                    End If
                    If m_DBType.Equals("ODBC") Then
                        If line.StartsWith("データソース,") Then
                            m_DSNName = line.Replace("データソース,", "")
                        End If
                        If line.StartsWith("ユーザ名,") Then
                            m_UserName = line.Replace("ユーザ名,", "")
                        End If
                        ' The stored password is encrypted, and m_Password ends up holding the
                        ' result of Decrypt.
                        If line.StartsWith("暗号化パスワード,") Then
                            Dim enc As New Encryption.Encryption
                            m_Password = line.Replace("暗号化パスワード,", "")
                            m_Password = enc.Decrypt(line.Replace("暗号化パスワード,", ""))
                        End If
                        If line.StartsWith("ドライバ名,") Then
                            m_DriverName = line.Replace("ドライバ名,", "")
                        End If
                    Else
                        ' For any type other than "ODBC", the data source value is taken as a
                        ' database file path for the Jet provider.
                        If line.StartsWith("データソース,") Then
                            m_FilePath = line.Replace("データソース,", "")
                        End If
                    End If
                    line = sr.ReadLine()
                End While
            Else
                print("ODBCSettingアイコンの結果を入力としてください")
                Return False
            End If
        Catch ex As Exception
            print(ex.Message)
        Finally
            If sr IsNot Nothing Then
                sr.Close()
            End If
            If System.IO.File.Exists(csvPath) Then
                System.IO.File.Delete(csvPath)
            End If
        End Try

        ' Always built from the ODBC fields. getColNames uses it only when the type is ODBC.
        m_dbInfo = New vmsDataHandling.clsDBInfo(m_vmsObj, m_DSNName, m_UserName, m_Password, m_DriverName)
        If m_DBType.Equals("ODBC") Then
            ' An OLE DB string that reaches the DSN through the MSDASQL bridge. testConnection and
            ' the Access getter both take this string.
            m_connectionStr = "Provider=MSDASQL;DSN=" + m_DSNName + ";User ID=" + m_UserName + ";Password=" + m_Password
            ' m_dbInfoGetter is late-bound Object. The ODBC and Access getters are called through
            ' the same member names, resolved at run time.
            m_dbInfoGetter = New CallOdbcInfoExe.CallOdbcInfoExe(m_vmsObj, m_DSNName, m_UserName, m_Password, m_DriverName)
        Else
            m_connectionStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + m_FilePath
            m_dbInfoGetter = New AccessInfo.access()
        End If
        Try
            ' A failed test does not return at once. The table list is still attempted, and isOK =
            ' False makes the method return False.
            Dim connection As Boolean = m_dbInfoGetter.testConnection(m_connectionStr)
            If Not connection Then
                print("データベースへの接続に失敗しました。")
                isOK = connection
            End If
        Catch ex As Exception
            print(ex.Message)
            isOK = False
        End Try
        'テーブル一覧取得
        Try
            If m_DBType.Equals("ODBC") Then
                Try
                    ' The ODBC getter fills m_tableList through its argument and returns a
                    ' Boolean. A False return only prints a message, but an exception returns
                    ' False immediately.
                    If Not m_dbInfoGetter.getTablesNameList(m_tableList) Then
                        print("テーブル一覧が取得できませんでした")
                    End If
                Catch ex As Exception
                    print(ex.Message)
                    print("テーブル一覧が取得できませんでした")
                    Return False
                End Try
            Else
                ' The Access getter returns the table list directly from the connection string.
                Me.m_tableList = m_dbInfoGetter.getTableNameList(m_connectionStr)
            End If
        Catch ex As Exception
            print("テーブル一覧が取得できませんでした")
            print(ex.Message)
            isOK = False
        End Try
        ' Returns True only when both the connection test and the table listing succeeded without
        ' setting isOK to False.
        Return isOK
    End Function

    'run
    Public Function run() As Boolean
        Dim sqlStr As String = ""
        Dim resNames As String = ""
        Dim colCd As String = ""
        Dim varCd As String = ""
        Dim commaChar As String = ""
        ' When the step's own info file exists, the SQL and options come through readInfoMsg.
        ' Otherwise a sibling result1 .ifo file in the same folder is parsed as key=value lines.
        If System.IO.File.Exists(m_vmsObj.getMyInfoFile()) Then
            sqlStr = Me.getSQLStrFromIfo(m_vmsObj.getMyInfoFile())
            If (Not m_vmsObj.readInfoMsg("出力テーブル名", resNames)) Or resNames Is Nothing Then
                resNames = ""
            End If
            If (Not m_vmsObj.readInfoMsg("列名文字コード", colCd)) Or colCd Is Nothing Then
                ' The value 指定しない, like an empty string, makes runSQL add no encoding option.
                colCd = "指定しない"
            End If
            If (Not m_vmsObj.readInfoMsg("内容文字コード", varCd)) Or varCd Is Nothing Then
                varCd = "指定しない"
            End If
            If (Not m_vmsObj.readInfoMsg("セル内カンマ置き換え文字", commaChar)) Or commaChar Is Nothing Then
                commaChar = ""
            End If
        Else
            Dim ifoPath As String = System.IO.Path.GetDirectoryName(m_vmsObj.getMyInfoFile()) + "/script_info_file.result1.ifo"
            If System.IO.File.Exists(ifoPath) Then
                Dim r As New System.IO.StreamReader(ifoPath, System.Text.Encoding.GetEncoding(932))
                Dim temp As String = r.ReadLine()
                ' Keys missing from the file stay "", which runSQL treats the same as the
                ' defaults. A key repeated later in the file overwrites the earlier value.
                While temp IsNot Nothing
                    If temp.StartsWith("出力テーブル名=") Then
                        resNames = temp.Replace("出力テーブル名=", "")
                    End If
                    If temp.StartsWith("列名文字コード=") Then
                        colCd = temp.Replace("列名文字コード=", "")
                    End If
                    If temp.StartsWith("内容文字コード=") Then
                        varCd = temp.Replace("内容文字コード=", "")
                    End If
                    If temp.StartsWith("セル内カンマ置き換え文字=") Then
                        commaChar = temp.Replace("セル内カンマ置き換え文字=", "")
                    End If
                    temp = r.ReadLine()
                End While
                r.Close()
                ' Both branches take the SQL text from the same file their options came from.
                sqlStr = Me.getSQLStrFromIfo(ifoPath)
            End If
        End If
        ' If neither file exists, sqlStr is "". Split then gives one empty piece, so the script
        ' holds only db_def and the Empty placeholder dump for result1.
        Me.runSQL(sqlStr, resNames, colCd, varCd, commaChar)
        ' Always reports True. The real outcome of the script is left in m_vmsObj.runisOk.
        Return True
    End Function

#Region "VAPによるメソッド定義"
    'paramFormでキャンセルされたときの処理
    Public Function paramFormCancelIsPushed() As Boolean
        ' Cancelling the parameter form always reports False.
        Return False
    End Function

    Public Function checkLicense(ByVal appListStr As String, ByRef MsgWindow As Object) As Integer
        ' Returns 0 for every application list.
        Return 0
    End Function

    'メッセージプリント
    Private Sub print(ByVal msg As String)
        'VMSにmsgを送る
        Try
            ' If the host rejects the message, it is shown in a local message box instead.
            m_vmsObj.printMsgToVMS(msg)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    'operation
    Public Function operation(ByRef args() As Object) As Object()
        print("[ODBCSetting.operation]")
        Dim arg As Object
        Dim str As String = ""
        For Each arg In args
            ' Joins the string form of every argument for the message box.
            str = str & arg.ToString
        Next
        MsgBox(str, 0, "operation is called")
        ' An upper bound of 2 gives three slots. Only the label and the argument count are filled,
        ' and the third stays Nothing.
        Dim ret(2) As Object
        ret(0) = "Length of arguments"
        ret(1) = args.Length
        Return ret
    End Function

    'callDotNetDLLMethod
    Public Function callDotNetDLLMethod(ByRef args() As Object) As Object()
        ' args(0) names the command. Commands that don't return early send back this one-slot
        ' array, holding 0 unless something overwrote it.
        Dim ret() As Object = New Object() {0}
        If (args(0).Equals("getTableNameList")) Then
            ' Returns the list cached by loadObject without querying the database again.
            ret(0) = m_tableList

            Return ret
        ElseIf (args(0).Equals("getColNameList")) Then

            ' Column lists are cached per table name, so only the first request for a table calls
            ' getColNames.
            If Not m_colDict.ContainsKey(args(1).ToString) Then
                Try
                    m_colDict.Add(args(1).ToString, getColNames(args(1)))
                Catch ex As Exception
                    ' The Access path caches the list itself, so the second Add fails harmlessly.
                    ' Any other failure leaves no list to return.
                    If Not m_colDict.ContainsKey(args(1).ToString) Then
                        print(ex.Message)
                        Return ret
                    End If
                End Try
            End If

            Return m_colDict.Item(args(1))
        ElseIf (args(0).Equals("runVapScript")) Then
            Dim infoFilePath As String = m_vmsObj.getMyInfoFile()
            Dim sqlStr As String = Me.getSQLStrFromIfo(infoFilePath)
            ' args(1) to args(4) are the result names, the column-name encoding, the content
            ' encoding and the comma replacement character. A False result from runSQL is reported
            ' as "error".
            If Not Me.runSQL(sqlStr, args(1), args(2), args(3), args(4)) Then
                ret(0) = "error"
            End If
        ElseIf args(0).Equals("getVapCmdDir") Then
            ' Returns the host's systemCmd as text.
            ret(0) = m_vmsObj.systemCmd.ToString()
            Return ret
        End If
        Return ret
    End Function

    '指定されたテーブルの列情報を取得する
    Public Function getColNames(ByVal tableName As String) As Object()
        ' Returned by the Access path when no getter exists or column listing throws.
        Dim retFalse() As Object = New Object() {""}
        If Me.m_DBType.Equals("ODBC") Then
            Dim tableCount As Integer = 0
            Dim columnCount As Integer = 0
            Dim columnNames() As String = New String() {}
            Dim columnTypes() As Short = New Short() {}
            Dim columnPrecisions() As String = New String() {}
            ' clsDBInfo receives the table name with a leading dot, so "orders" is passed as
            ' ".orders".
            tableName = "." + tableName
            ' On failure only a message is printed, and the still-empty column array is returned.
            If Not m_dbInfo.getDataSheetInfo(tableName, 1, tableCount, columnCount, columnNames, columnTypes, columnPrecisions) Then
                m_vmsObj.printMsgToVMS("テーブルの列情報の取得に失敗しました")
            End If
            ' The names are wrapped as a one-element Object array holding the string array, the
            ' same shape the Access path returns.
            Dim ret() As Object = New Object() {columnNames}
            Return ret

        Else
            If m_dbInfoGetter Is Nothing Then
                Return retFalse
            End If
            Try
                ' Each item of the returned ArrayList is indexable, and element 0 of each item is
                ' taken as the column name.
                Dim colList As ArrayList = m_dbInfoGetter.getTableColumn(m_connectionStr, tableName)
                ' With Count 0 the bound is -1, which gives an empty array, so a table without
                ' columns yields {{}}.
                Dim ret(colList.Count - 1) As String
                If colList.Count > 0 Then
                    For i As Integer = 0 To colList.Count - 1 Step 1
                        ret(i) = colList.Item(i)(0)
                    Next
                End If
                Dim retArr() As Object = New Object() {ret}
                ' This path also writes its result into the column cache under the table name.
                m_colDict.Add(tableName, retArr)
                Return retArr

            Catch ex2 As Exception
                print(ex2.Message)
                Return retFalse
            End Try
        End If

    End Function

    Public Function runSQL(ByVal sqlStr As String, ByVal resNames As String, ByVal colCd As String, ByVal varCd As String, ByVal commaChar As String) As Boolean
        '前回の実行済みフラグをリセット
        m_vmsObj.runisOk = False
        ' The script file. Its path also serves as the base name for the per-statement files
        ' tempPath_0, tempPath_1 and so on.
        Dim tempPath As String = System.IO.Path.GetTempFileName()

        'SQL内の結果名を取得
        Dim splitChar() As Char
        Dim splitChar2() As Char
        splitChar = New Char() {";"}
        splitChar2 = New Char() {","}
        ' Every ";" splits, so a trailing semicolon yields an empty last piece, which the loop
        ' below skips.
        Dim sqlArr() As String = sqlStr.Split(splitChar)
        Dim splitResNames() As String = New String() {}
        ' Result names are trimmed and blanks dropped, so " a, ,b " becomes {"a","b"}. If every
        ' name is blank, c stays 0 and the array becomes empty.
        If Not resNames.Equals("") Then
            Dim resNamesTemp() As String = resNames.Split(splitChar2)
            ReDim splitResNames(resNamesTemp.Length - 1)
            Dim c As Integer = 0
            For i As Integer = 0 To resNamesTemp.Length - 1 Step 1
                Dim resName As String = resNamesTemp(i).Trim()
                If Not resName.Equals("") Then
                    splitResNames(c) = resName
                    c = c + 1
                End If
            Next
            ReDim Preserve splitResNames(c - 1)
            ' The outputs are re-registered to match the names, and each name is tied to the
            ' output index at its position.
            Me.m_nOutput = splitResNames.Length
            ReDim Me.m_outputName(splitResNames.Length - 1)
            For i As Integer = 0 To splitResNames.Length - 1 Step 1
                Me.m_outputName(i) = splitResNames(i)
            Next
            Me.m_vmsObj.setIOInfo(Me.m_nInput, Me.m_inputName, Me.m_inputChangeable, Me.m_nOutput, Me.m_outputName, Me.m_outputChangeable, Me.m_iconImageName, Me.m_helpContext)
        Else
            ' With no names given, only result1 is registered. splitResNames stays empty, so no
            ' SELECT gets a result table.
            Me.m_nOutput = 1
            ReDim Me.m_outputName(0)
            Me.m_outputName(0) = "result1"
            Me.m_vmsObj.setIOInfo(Me.m_nInput, Me.m_inputName, Me.m_inputChangeable, Me.m_nOutput, Me.m_outputName, Me.m_outputChangeable, Me.m_iconImageName, Me.m_helpContext)
        End If
        Dim sqlTempFiles(0) As String
        Dim tempSqlFileCnt As Integer = 0
        Dim runnableSqlCount As Integer = -1
        Dim isCanRun As Boolean = False
        Dim isScriptWritten As Boolean = False
        Try
            Dim sqlRunScript As New System.Text.StringBuilder
            Dim connectionStr As String = ""
            Dim encodeHOption As String = ""
            ' Optional settings are appended inside the db_def braces. For example, colCd "UTF-8"
            ' adds , "EncodeH=UTF-8".
            If (Not colCd.Equals("指定しない")) And (Not colCd.Equals("")) Then
                encodeHOption = ", ""EncodeH=" + colCd + """"
            End If
            Dim encodeDOption As String = ""
            If (Not varCd.Equals("指定しない")) And (Not varCd.Equals("")) Then
                encodeDOption = ", ""EncodeD=" + varCd + """"
            End If
            Dim replaceCharOption As String = ""
            If (Not commaChar.Equals("")) Then
                replaceCharOption = ", ""ReplaceChar=" + commaChar + """"
            End If
            If Me.m_DBType.Equals("ODBC") Then
                ' The ODBC definition carries the DSN, user and password. The Access definition
                ' carries the file path with an empty user and password.
                connectionStr = "db_def={""odbc"",""DSN=" + m_DSNName + """,""User ID=" + m_UserName + """,""Password=" + m_Password + """" + encodeHOption + encodeDOption + replaceCharOption + "};"
            Else
                connectionStr = "db_def={""access"",""Data Source=" + m_FilePath + """,""User ID="",""Password=""" + encodeHOption + encodeDOption + replaceCharOption + "};"
            End If
            sqlRunScript.AppendLine(connectionStr)

            Dim resCount As Integer = 0
            ReDim sqlTempFiles(sqlArr.Length)
            ' Zeroed so that slots for statements never reached read as length 0 in the limit
            ' check.
            Dim scriptLengths(sqlArr.Length) As Integer
            For i As Integer = 0 To sqlArr.Length - 1 Step 1
                scriptLengths(i) = 0
            Next
            For i As Integer = 0 To sqlArr.Length - 1 Step 1
                Dim tempSql As String = sqlArr(i).Trim
                'SQLの一時ファイルと一時テキストファイルを作成
                Dim tempSqlTextFilePathBase As String = tempPath + "_" + i.ToString
                ' A leftover file with the same name is removed before it is written again.
                If System.IO.File.Exists(tempSqlTextFilePathBase) Then
                    System.IO.File.Delete(tempSqlTextFilePathBase)
                End If
                ' The path is recorded for every index, blank statements included, so the cleanup
                ' loop visits all of them.
                sqlTempFiles(i) = tempSqlTextFilePathBase
                If Not tempSql.Equals("") Then
                    tempSqlFileCnt = tempSqlFileCnt + 1
                    ' Each non-blank statement goes into its own file, and the script refers to it
                    ' through sql_file_path.
                    Dim sqlTextW As New System.IO.StreamWriter(tempSqlTextFilePathBase, False, System.Text.Encoding.GetEncoding(932))
                    sqlTextW.WriteLine(tempSql)
                    sqlTextW.Close()
                    sqlRunScript.AppendLine("sqlStr=""" + "sql_file_path=" + tempSqlTextFilePathBase + """;")

                    Dim lowerCaseTempSql As String = tempSql.ToLower
                    ' SELECTs, detected by a case-insensitive prefix, take the next result name in
                    ' order. With "select a; update b; select c" and names x,y, the first SELECT
                    ' goes to x, the update runs with no result, and the last SELECT goes to y.
                    If lowerCaseTempSql.StartsWith("select") And (resCount < splitResNames.Length) Then
                        sqlRunScript.AppendLine("run_sql_on_db(db_def, sqlStr, ?" + splitResNames(resCount) + ");")
                        sqlRunScript.AppendLine("dump_to_file(" + splitResNames(resCount) + ", """ + Me.m_vmsObj.getOutputVdtFile(resCount) + """);")
                        resCount = resCount + 1
                    ElseIf lowerCaseTempSql.StartsWith("select") Then
                        ' A SELECT found after all result names are used still isn't run. Only
                        ' this message is printed.
                        print("SQL: " & tempSql & " は結果名が指定されていないため、結果が出力されません。")
                    Else
                        sqlRunScript.AppendLine("run_sql_on_db(db_def, sqlStr);")
                    End If
                    ' Records the script's length in characters after each non-blank statement, so
                    ' the limit check can find where the budget was passed.
                    scriptLengths(tempSqlFileCnt - 1) = sqlRunScript.Length
                End If
            Next
            Dim dumpResults As New System.Text.StringBuilder
            ' Names left without a matching SELECT get a placeholder table with one result column
            ' holding Empty, so every registered output still receives a file.
            While resCount < splitResNames.Length
                dumpResults.AppendLine(splitResNames(resCount) + "(""result"") = {""Empty""};")
                dumpResults.AppendLine("dump_to_file(" + splitResNames(resCount) + ", """ + Me.m_vmsObj.getOutputVdtFile(resCount) + """);")
                resCount = resCount + 1
            End While
            If splitResNames.Length.Equals(0) Then
                dumpResults.AppendLine("result1(""result"") = {""Empty""};")
                dumpResults.AppendLine("dump_to_file(result1, """ + Me.m_vmsObj.getOutputVdtFile(0) + """);")
            End If
            ' The statements plus the trailing dump text must stay under 10000 characters,
            ' otherwise nothing is run.
            If sqlRunScript.Length < (10000 - dumpResults.Length) Then
                isCanRun = True
            Else
                isCanRun = False
                ' Finds the first statement whose running length passes the budget. Its index
                ' equals the number of statements that fit: with a budget of 9800 and lengths
                ' 4000, 8000 and 12000, it reports 2. If none passes, the value stays -1.
                For i As Integer = 0 To tempSqlFileCnt - 1 Step 1
                    If scriptLengths(i) > (10000 - dumpResults.Length) Then
                        runnableSqlCount = i
                        Exit For
                    End If
                Next
            End If
            ' The script is written to disk even when it will not be run.
            sqlRunScript.Append(dumpResults.ToString)
            Dim tempW As New System.IO.StreamWriter(tempPath, False, System.Text.Encoding.GetEncoding(932))
            tempW.Write(sqlRunScript.ToString)
            tempW.Close()
            isScriptWritten = True
        Catch ex As Exception
            Me.print(ex.Message)
        End Try
        ' A script that failed to be written is not run, and only its error is reported.
        If isCanRun And isScriptWritten Then
            Try
                ' The host's run result becomes runisOk, which is also what this method returns.
                Me.m_vmsObj.runisOk() = Me.m_vmsObj.runScript(tempPath)
            Catch ex As Exception
                Me.m_vmsObj.runisOk() = False
                Me.print(ex.Message)
            End Try
        ElseIf isScriptWritten Then
            Me.print("SQL の実行上限数を超えました。実行するSQLクエリーの数を減らしてください。")
            Me.print("実行しようとしたSQLクエリーの数: " + tempSqlFileCnt.ToString())
            Me.print("実行可能なSQLクエリーの数: " + runnableSqlCount.ToString())
            Me.m_vmsObj.runisOk() = False
        End If

        '一時ファイル削除
        If System.IO.File.Exists(tempPath) Then
            System.IO.File.Delete(tempPath)
        End If
        For Each sqlTempFile As String In sqlTempFiles
            ' The extra last slot from the ReDim is Nothing and is passed over.
            If Not sqlTempFile Is Nothing And System.IO.File.Exists(sqlTempFile) Then
                System.IO.File.Delete(sqlTempFile)
            End If
        Next
        Return Me.m_vmsObj.runisOk
    End Function

    Public Sub getInputFormat(ByRef format As String)
        ' Tells the host that this step takes database-format input.
        format = "database"
    End Sub

#End Region
    Private m_inputName() As String

    Private m_nInput As Integer
    Private m_nOutput As Integer
    Private m_outputName() As String
    Private m_inputChangeable As Boolean
    Private m_outputChangeable As Boolean

    Private m_iconImageName As String
    Private m_helpContext As String

#Region "Original Methods"

#Region "Private Methods"

    ''' <summary>
    ''' Empty until loadObject reads the type. Any value other than "ODBC" selects the Jet file
    ''' path.
    ''' </summary>
    Private m_DBType As String = ""
    Private m_DSNName As String = ""
    Private m_UserName As String = ""
    Private m_Password As String = ""
    Private m_FilePath As String = ""
    Private m_DriverName As String = ""
    ''' <summary>
    ''' Cache of column lists filled by callDotNetDLLMethod and getColNames, keyed by table name.
    ''' Values have the shape {String()}.
    ''' </summary>
    Private m_colDict As New Dictionary(Of String, Object())
    Private m_tableList As String()
    Private m_connectionStr As String = ""

    Private m_dbInfoGetter As Object
    Private m_dbInfo As clsDBInfo

    'ファイルパス設定
    Dim myInfoPath As String

    '指定されたデータベースからテーブルの一覧を取得する
    Private Function getTablesNameODBC() As String()
        Dim tempScriptContents As String = ""
        Dim connectionStr As String = ""
        Dim tempScriptPath As String = System.IO.Path.GetTempFileName()
        Dim vdtPath As String = System.IO.Path.GetTempFileName() + ".vdt"

        ' Unlike runSQL, no encoding or comma options are added here.
        connectionStr = "db_def={""odbc"",""DSN=" + m_DSNName + """,""User ID=" + m_UserName + """,""Password=" + m_Password + """};"
        Try
            Dim tempScriptW As New System.IO.StreamWriter(tempScriptPath, False, System.Text.Encoding.GetEncoding(932))
            tempScriptW.WriteLine(connectionStr)
            Try
                ' The getter supplies the driver-specific query text for listing tables.
                tempScriptContents = Me.m_dbInfoGetter.getTablesScript(m_DriverName, m_UserName)
                ' The #begin/#end block lets the query span several lines inside the script.
                tempScriptW.WriteLine("sqlStr=#begin" + System.Environment.NewLine + tempScriptContents + System.Environment.NewLine + "#end;")
                tempScriptW.WriteLine("run_sql_on_db(db_def, sqlStr, ?result);")
                tempScriptW.WriteLine("dump_to_file(result" + ", """ + vdtPath + """);")
                tempScriptW.Close()
            Catch ex As Exception
                print(ex.Message)
                Return Nothing
            End Try
        Catch ex As Exception
            print(ex.Message)
            Return Nothing
        End Try
        ' Runs the script with a progress message. The table list is read only when the run
        ' succeeds and the output file exists.
        If Me.m_vmsObj.runMyScript(tempScriptPath, "テーブル一覧取得中......") Then
            If System.IO.File.Exists(vdtPath) Then
                Try
                    ReDim Me.m_tableList(0)
                    ' Reads column 0 of the result, up to 10000 rows, into m_tableList.
                    Me.m_vmsObj.getColStrInfo(vdtPath, 0, 10000, Me.m_tableList)
                Catch ex As Exception
                    print(ex.Message)
                End Try
            End If
        End If

        If System.IO.File.Exists(tempScriptPath) Then
            System.IO.File.Delete(tempScriptPath)
        End If

        If System.IO.File.Exists(vdtPath) Then
            System.IO.File.Delete(vdtPath)
        End If

        ' If the script failed, this returns whatever m_tableList already held.
        Return Me.m_tableList
    End Function
#End Region

#End Region

    'Additional parameters on info file for SQL

    Private Function getSQLStrFromIfo(ByVal infoFilePath As String) As String
        Dim tempSQLstr As New System.Text.StringBuilder
        ' The info file is read as lines. Inline SQL, the input method and a file path are each
        ' recognised by their key prefix.
        Dim r As New System.IO.StreamReader(infoFilePath, System.Text.Encoding.GetEncoding(932))
        Dim temp As String = r.ReadLine()

        Dim inputMethod As String = ""
        Dim sqlFilePath As String = ""
        While temp IsNot Nothing
            If temp.StartsWith("SQL=") Then
                ' The line right after the SQL= key is skipped. Lines are then collected up to the
                ' $$$end marker, so "SQL=", "x", "select 1", "$$$end" yields "select 1".
                temp = r.ReadLine()
                temp = r.ReadLine()
                While Not temp.Equals("$$$end")
                    ' AppendLine keeps each SQL line on its own line of the result.
                    tempSQLstr.AppendLine(temp)
                    temp = r.ReadLine()
                End While
            ElseIf temp.StartsWith("SQL入力方法=") Then
                inputMethod = temp.Replace("SQL入力方法=", "")
            ElseIf temp.StartsWith("SQLファイルパス=") Then
                sqlFilePath = temp.Replace("SQLファイルパス=", "")
            End If
            temp = r.ReadLine()
        End While
        r.Close()

        ' When the input method is SQLFile, the inline SQL is discarded and the whole file is used
        ' instead. A missing or unreadable file leaves the result "".
        If inputMethod.Equals("SQLFile") Then
            tempSQLstr = New System.Text.StringBuilder
            If System.IO.File.Exists(sqlFilePath) Then
                Try
                    Dim sqlFileR As New System.IO.StreamReader(sqlFilePath, System.Text.Encoding.GetEncoding(932))
                    tempSQLstr.Append(sqlFileR.ReadToEnd())
                    sqlFileR.Close()
                Catch ex As Exception
                    print("SQLファイルの読み込みに失敗しました。")
                    print(ex.Message)
                End Try
            Else
                print("指定されたパスにSQLファイルが存在しません。")
            End If
        End If

        Return tempSQLstr.ToString()
    End Function
End Class
