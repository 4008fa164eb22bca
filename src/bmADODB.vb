Option Compare Text

''' <summary>
''' Data-access helpers that share one module-level ADODB connection. SetDBType has to run after
''' connecting, because the gGetDate, gGetNEWRNO and gDBDscp values it sets decide which SQL dialect
''' the later helpers build.
''' </summary>
Module bmADODB
    ''' <summary>
    ''' Default connection, used by every helper whose optional connection argument is left as
    ''' Nothing. InitGCNT and InitINIgCNT open it.
    ''' </summary>
    Public gCnt As ADODB.Connection
    Public gCntStr As String
    ''' <summary>
    ''' Holds the last SQL text built by whichever helper ran most recently, and each call
    ''' overwrites it. When LoadTextToDB_ToBeDeleted calls TableExists, for example, the table probe
    ''' replaces whatever was there before.
    ''' </summary>
    Public vSQL As String
    Public vRecAffected As Object
    ''' <summary>
    ''' Filled with the ID_Right flag strings by SetRight. gQFlag receives the same value as gPFlag.
    ''' </summary>
    Public gDFlag, gUFlag, gAFlag, gPFlag, gQFlag As Object
    ''' <summary>
    ''' Set by InitGCNT (from the argument, from the registry, or "AP7" in the IDE) and by SetRight.
    ''' </summary>
    Public gAPID As String
    ''' <summary>
    ''' Set by SetDBType to a SELECT that reads back the last generated key in the active dialect.
    ''' </summary>
    Public gGetNEWRNO As String = "" '取新入的Record的RNO所用的SQL txt的公用變數
    Public gWildCard As String = ""
    ''' <summary>
    ''' The working connection string. InitGCNT builds it with the password appended; InitINIgCNT
    ''' reads it from the INI file.
    ''' </summary>
    Public gDS As String = ""
    Public gDBUser As String = ""
    ''' <summary>
    ''' Filled by InitGCNT from the registry and by InitINIgCNT from a prompt, then appended to the
    ''' connection string when the string carries no "Password=" of its own.
    ''' </summary>
    Public gDBPwd As String = ""
    Public gIDMENUPwd As String = ""
    ''' <summary>
    ''' Set only by SetDBType, to SQLITE, MS_SQL, ORACLE, PG_SQL, ACCESS or SQL_DB. GetCodeDscp,
    ''' SetParamValue, GetParamValue and GetNextXXNo branch on it.
    ''' </summary>
    Public gDBDscp As String = ""


    ''' <summary>
    ''' Returns True when the data size is at or above piMaxDBSize MB, and Nothing otherwise,
    ''' including after a logged error. Example: 131072 pages gives 131072*8/1024 = 1024 MB, which
    ''' meets the default limit.
    ''' </summary>
    Function CheckDBSizeMB(Optional piMaxDBSize As Int32 = 1024, Optional pCnt As ADODB.Connection = Nothing) As Object
        On Error GoTo L1
        '取得資料庫大小(單位MB) , 超過指定的大小回傳True
        Dim lCnt As ADODB.Connection
        Dim iMaxDBSize As Int32 = piMaxDBSize
        Dim mdbName As String
        Dim rs As ADODB.Recordset
        Dim mdbSize As Object
        CheckDBSizeMB = Nothing
        If pCnt Is Nothing Then
            lCnt = gCnt
        Else
            lCnt = pCnt
        End If
        ' sysfiles reports size in 8 KB pages, so multiplying by 8 and dividing by 1024 gives MB.
        ' Only the first returned row is read.
        vSQL = " select (size * 8 / 1024 ) as dbsize from sysfiles where groupid = 1"
        rs = lCnt.Execute(vSQL)

        Dim dMDBSize As Decimal = 0
        If rs.EOF Then
            dMDBSize = 0
        Else
            ' Appending "" turns a NULL value into an empty string, and Val then gives 0.
            dMDBSize = Val(rs.Fields(0).Value & "") '' For SQLServer
        End If
        If dMDBSize >= iMaxDBSize Then
            CheckDBSizeMB = True
        End If
l0:
        On Error GoTo 0
        Exit Function
L1:
        ErrorSave("CheckDBSizeMB")
        GoTo l0
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' A Nothing or closed connection returns False without running any query. If the table is
    ''' missing, the probe raises an error, which L1 logs while the function keeps its False result.
    ''' </summary>
    Function TableExists(pCnt As ADODB.Connection, pvTableName As String) As Boolean

        On Error GoTo L1
        TableExists = False
        If pCnt Is Nothing Then Exit Function
        If (pCnt.State And ADODB.ObjectStateEnum.adStateOpen) = 0 Then Exit Function
        Dim rs As ADODB.Recordset
        vSQL = "Select count(*) from " & pvTableName
        ' The always-false filter means the probe touches no rows; it only succeeds when the table
        ' name resolves.
        vSQL = vSQL & " Where 1 <> 1 "
        rs = pCnt.Execute(vSQL)
        If rs Is Nothing Then Exit Function
        TableExists = True
l0:
        On Error GoTo 0
        Exit Function
L1:
        ErrorSave("bmADODB_TableExists")
        GoTo l0
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns True only when an ID_Right row exists for the group and program and its RFlag,
    ''' uppercased, equals "Y". A query error is logged and returns False.
    ''' </summary>
    Function ChkRight(pvGrpID As String, pvProgID As String) As Boolean
        '檢查群組權限檔是否有設定權限

        Dim mrs As ADODB.Recordset = Nothing

        ' Under Option Compare Text this check is case-insensitive, so "idkit" for both IDs also
        ' bypasses the table lookup.
        If gGrpID = "IDKIT" And gUserID = "IDKIT" Then
            ChkRight = True
            Exit Function
        End If

        Try
            vSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(pvGrpID) & " And ProgID = " & QuotStr(pvProgID)
            mrs = gCnt.Execute(vSQL)
        Catch ex As Exception
            WriteErr(ex, "ADODB.ChkRight")
            Return False
        End Try

        If mrs.EOF Then
            ChkRight = False
        ElseIf UCase(mrs("RFlag").Value & "") <> "Y" Then
            ChkRight = False
        Else
            ChkRight = True
        End If


    End Function

    ''' <summary>
    ''' Fills psDscp and psRemark from the first matching xxCODE row and returns True. On a miss or
    ''' a query error, both outputs are left untouched and the result is False.
    ''' </summary>
    Function GetCodeDscp(psCodeType As String, psCode As String, ByRef psDscp As String, Optional ByRef psRemark As String = "",
                         Optional ByRef pCnt As ADODB.Connection = Nothing) As Boolean
        'Get Code Description value
        Dim rs As ADODB.Recordset = Nothing

        vSQL = "Select *  from xxCODE "
        ' On PG_SQL the CodeType match ignores case by uppercasing both sides; Code is matched as
        ' given on every dialect.
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(CodeType) = " & QuotStr(UCase(psCodeType))
        Else
            vSQL = vSQL & " WHERE CodeType = " & QuotStr(psCodeType)
        End If
        vSQL = vSQL & "   AND Code = " & QuotStr(psCode)


        Try
            If Not pCnt Is Nothing Then
                rs = pCnt.Execute(vSQL)
            Else
                rs = gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "ADODB.getCodeDscp")
            Return False
        End Try

        If rs.EOF Then
            GetCodeDscp = False
        Else
            psDscp = rs("Dscp").Value & ""
            psRemark = rs("Remark").Value & ""
            GetCodeDscp = True
        End If
    End Function


    ''' <summary>
    ''' Draws the next number for a NoCode/NoBy pair by dispatching on gDBDscp. A failed draw writes
    ''' an xxAPLOG entry and returns False. For ORACLE or any unlisted value, no number is drawn,
    ''' the outputs stay unchanged, and the result is True.
    ''' </summary>
    Function GetNextXXNo(psNoCode As String, psNoBy As String, ByRef piNoNext As Integer, ByRef psNoStr As String, Optional pCnt As ADODB.Connection = Nothing) As Boolean
        '傳入編號代碼,取下一號,若未設定則直接用初值給入設定,piNoNext傳回下一號,psNoStr傳回編號字串
        '以資料庫函數取號
        If pCnt Is Nothing Then
            pCnt = gCnt
        End If

        Dim rs As ADODB.Recordset
        Dim sPreNo, sNewRNo, sErrMsg As String

        sErrMsg = ""

        Select Case gDBDscp
            Case "ACCESS"
                ' The three-string call resolves to the WriteAPLog overload that stores today's
                ' date as ActionID, so "getNo_MDB" lands in the Remark column.
                If getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) = False Then
                    sErrMsg = _T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MDB", sErrMsg)
                    Return False
                End If
                GetNextXXNo = True
                Exit Function
            Case "PG_SQL"
                '呼叫 函數
                vSQL = "Select * From getnonext( " & QuotStr(psNoCode) & ", " & QuotStr(psNoBy) & " )"
                rs = pCnt.Execute(vSQL)
                If rs.EOF Then
                    sErrMsg = _T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_PGSQL", sErrMsg)
                    Return False
                Else
                    piNoNext = Val(rs.Fields("pnonext").Value & "")
                    psNoStr = rs.Fields("pnonextstr").Value & ""
                End If
            Case "SQLITE"
                ' The SQLITE path hands the draw to a FitsConnection built on the same connection
                ' and only passes its failure back.
                If Not New FitsConnection(pCnt).GetNextXXNo(psNoCode, psNoBy, piNoNext, psNoStr) Then Return False
            Case "MS_SQL", "SQL_DB"
                If getNoNext(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) = False Then
                    sErrMsg = _T("編號程序錯誤") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MSSQL", sErrMsg)
                    Return False
                End If
        End Select


        GetNextXXNo = True
        Exit Function
    End Function

    ''' <summary>
    ''' Opens the xxNO row with a pessimistic dynamic cursor, so the read and the increment happen
    ''' on one locked row. A missing row is created with NoNext = 2 and the call returns 1;
    ''' otherwise it returns the stored NoNext and saves NoNext + 1.
    ''' </summary>
    Private Function getNoMDB(psNoCode As String, psNoBy As String, ByRef piNoNext As Int64, ByRef psNoStr As String, ByRef pCnt As ADODB.Connection) As Boolean
        'Access
        'NO的年度變更,改由在取號程式內比對,於取號前先呼叫本程式 ChkNOYear 將舊的刪除,以取新號.
        'PostgreSql 已改由函數取號 getNextNo
        Dim rs As ADODB.Recordset
        Dim sPreNo, sNewRNo As String

        rs = New ADODB.Recordset
        vSQL = "Select * From xxNO Where NoCode = " & QuotStr(psNoCode) & "   And NoBy = " & QuotStr(psNoBy)
        Try
            rs.Open(vSQL, pCnt, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockPessimistic)
        Catch ex As Exception
            getNoMDB = False
            Exit Function
        End Try

        If rs.EOF Then
            rs.AddNew()
            rs.Fields("NoCode").Value = psNoCode
            rs.Fields("NoBy").Value = psNoBy
            rs.Fields("NoNext").Value = 2
            rs.Fields("FileDate").Value = Now()
            rs.Fields("UpdDate").Value = Now()
            piNoNext = 1
        Else
            rs.Fields("UpdDate").Value = Now()
            piNoNext = Val(rs.Fields("NoNext").Value & "")
            rs.Fields("NoNext").Value = piNoNext + 1
        End If


        Try
            rs.Update()
        Catch ex As Exception
            getNoMDB = False
            Exit Function
        End Try

        ' For NoBy "A": 7 formats as "A-007" and 999 as "A-999", while 1000 and above format as
        ' "A1000", so the string stays five characters after the prefix until 9999.
        If piNoNext > 999 Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If


        rs.Close()
        rs = Nothing

        getNoMDB = True
    End Function

    ''' <summary>
    ''' Calls stored procedure getNoNext. Parameters.Refresh asks the provider for the parameter
    ''' list, so the indexes follow the procedure's declared order: 1 and 2 are the inputs, 3 and 4
    ''' are read back as the number and its string. Any error is logged and returns False.
    ''' </summary>
    Private Function getNoNext(psNoCode As String, psNoBy As String, ByRef piNoNext As Int64, ByRef psNoStr As String, ByRef pCnt As ADODB.Connection) As Boolean
        '取得編號數 Next Val
        Dim cmd As ADODB.Command

        cmd = New ADODB.Command

        Try
            With cmd
                .ActiveConnection = pCnt
                .CommandText = "getNoNext"
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                ' Index 0 is left untouched; for a SQL Server procedure, Refresh places the return
                ' value there.
                .Parameters.Refresh()
                .Parameters(1).Value = psNoCode
                .Parameters(2).Value = psNoBy

                .Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                psNoStr = .Parameters(4).Value & ""
                piNoNext = Val(.Parameters(3).Value & "")

            End With

            getNoNext = True

        Catch ex As Exception
            WriteErr(ex, "bmADBODB.getNoNext")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works as an upsert. It UPDATEs the xxPARAM row first and INSERTs only when no row was
    ''' affected. psParamValue is read but never changed. An UPDATE error is logged and falls
    ''' through to the INSERT, while an INSERT error is not caught.
    ''' </summary>
    Function SetParamValue(psParamID As String, ByRef psParamValue As String, Optional pCnt As ADODB.Connection = Nothing) As Boolean

        ' gGetDate is raw SQL text from SetDBType, so it is concatenated unquoted and evaluated by
        ' the server.
        vSQL = "Update xxPARAM  Set ParamValue = " & QuotStr(psParamValue) & " , UpdDate = " & gGetDate
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(psParamID.ToUpper)
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(psParamID)
        End If


        ' Starts at 0 so that an UPDATE which throws also leads to the INSERT branch.
        Dim iRowAffected As Integer = 0
        Try
            If Not pCnt Is Nothing Then
                pCnt.Execute(vSQL, iRowAffected) '此方式可取得影響筆數
            Else
                gCnt.Execute(vSQL, iRowAffected)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADBODB.SetParamValue")
        End Try


        ' Example: a ParamID with no row makes the UPDATE affect 0 rows, so a new row is inserted
        ' with FileDate set. If that INSERT also affects fewer than 1 row, the result is False.
        If iRowAffected < 1 Then
            vSQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) " _
                & " VALUES ( " & QuotStr(psParamID) & " , " & QuotStr(psParamValue) & " , " & gGetDate & ")"

            If Not pCnt Is Nothing Then
                pCnt.Execute(vSQL, iRowAffected) '此方式可取得影響筆數
            Else
                gCnt.Execute(vSQL, iRowAffected)
            End If

            If iRowAffected < 1 Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The ID is trimmed first, and a blank ID returns False without touching psParamValue. A
    ''' missing row returns False with the output cleared to "". A NULL or empty value also returns
    ''' False, so a stored empty string cannot be told apart from an absent one.
    ''' </summary>
    Function GetParamValue(psParamID As String, ByRef psParamValue As String, Optional pCnt As ADODB.Connection = Nothing) As Boolean
        Dim sParamID, sParamValue As String
        Dim rs As ADODB.Recordset = Nothing

        sParamID = psParamID.Trim

        If sParamID = "" Then
            Return False
        End If

        vSQL = "select paramvalue from xxparam "
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(sParamID.ToUpper)
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(sParamID)
        End If

        Try
            If Not pCnt Is Nothing Then
                rs = pCnt.Execute(vSQL)
            Else
                rs = gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.GetParamValue")
            Return False
        End Try

        If rs.EOF Then
            psParamValue = ""
            Return False
        End If

        psParamValue = rs(0).Value & ""
        If psParamValue = "" Then
            GetParamValue = False
        Else
            GetParamValue = True
        End If
    End Function


    ''' <summary>
    ''' Always replaces pCnt with a new Connection, even when opening fails, so the caller's earlier
    ''' object is dropped. Having no declared return type, it returns the Boolean boxed as Object.
    ''' Command timeout is fixed at 30 seconds.
    ''' </summary>
    Function ConnectADO(psCntStr As String, ByRef pCnt As ADODB.Connection, Optional pvTimeOut As Int32 = 10)
        'Return CNT object
        ConnectADO = False
        pCnt = New ADODB.Connection
        DoEvents()
        Dim iTimeout As Integer = pvTimeOut

        Try
            pCnt.ConnectionString = psCntStr

            pCnt.ConnectionTimeout = iTimeout
            pCnt.CommandTimeout = 30

            pCnt.Open()
            ConnectADO = True
        Catch ex As Exception
            ErrorSave("ConnectADO")
        End Try

    End Function
    ''' <summary>
    ''' First tries with a 3-second connect timeout. On failure it logs and retries the same object
    ''' with the caller's timeout, and returns True if either attempt opens.
    ''' </summary>
    Function ConnectADO2(psCntStr As String, ByRef pCnt As ADODB.Connection, Optional pvTimeOut As Int32 = 10) As Boolean
        'Return CNT object
        'In Case of need to Click twice to enter the program button. 連第2次
        ConnectADO2 = False
        Dim iTimeout As Integer = pvTimeOut
        'On 檢查伺服器 連線聯絡失敗時,會導致 Switch 啟動系統錯誤.連第1次
        Try
            pCnt = New ADODB.Connection
            DoEvents()
            pCnt.ConnectionString = psCntStr
            pCnt.ConnectionTimeout = 3
            pCnt.CommandTimeout = 30
            pCnt.Open()
            ConnectADO2 = True
        Catch ex As Exception
            ErrorSave("ConnectADO2_1")
            Try
                pCnt.ConnectionTimeout = iTimeout
                pCnt.Open()
                ConnectADO2 = True
            Catch ex2 As Exception
                ErrorSave("ConnectADO2_2")
            End Try

        End Try
    End Function


    ''' <summary>
    ''' Loads the format WriteToCSV writes: a "TABLECSV_name" line, a header line of column names,
    ''' then lines of SQL literals inserted verbatim. Without a marker, the file name without
    ''' extension serves as the table name. Returns False on a missing file, no connection, an
    ''' insert affecting no rows, or a trapped error.
    ''' </summary>
    Function LoadTextToDB_ToBeDeleted(psFileName As String, Optional pbClearData As Boolean = True, Optional pCnt As ADODB.Connection = Nothing) As Boolean
        '將文字檔載入資料庫
        '命令列支援空白檔案
        Dim sTblName, sRec, sStr, sHead As String
        Dim i, ii As Integer
        On Error GoTo L1
        LoadTextToDB_ToBeDeleted = False
        If psFileName = "" Then Return False
        If FileExists(psFileName) = False Then Return False
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then Return False

        sTblName = GetFileNameNoExt(psFileName)

        Dim fs As New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)
        sHead = ""
        While Not fs.EndOfStream
            sRec = fs.ReadLine
            ' "TABLECSV_" is nine characters, so Mid from position 10 takes the table name;
            ' clearing sHead makes the next line the header again.
            If Left(sRec.ToUpper, 9) = "TABLECSV_" Then
                sTblName = Mid(sRec, 10)
                sHead = ""
            Else
                If sHead = "" And sTblName <> "" Then
                    '第1筆資料是標題
                    sHead = sRec
                    ' When pbClearData is set, the table is emptied once per header line, before
                    ' any of its rows are inserted.
                    If pbClearData = True Then
                        '先清除資料
                        sStr = "delete from " & sTblName
                        pCnt.Execute(sStr)
                    End If
                Else
                    '第2筆起為內容
                    If sTblName = "" Then
                        Continue While
                    End If
                    ' A missing table blanks sTblName, so every following line is skipped by the
                    ' Continue above until the next TABLECSV_ marker.
                    If TableExists(pCnt, sTblName) = False Then
                        sTblName = ""
                    Else
                        sStr = "insert into " & sTblName & " (" & sHead & ") values (" & sRec & ")"

                        pCnt.Execute(sStr, ii)
                        If ii <= 0 Then
                            fs.Close()
                            Return False
                        End If
                    End If
                End If
            End If
        End While

        LoadTextToDB_ToBeDeleted = True
l0:
        On Error GoTo 0
        fs.Close()
        Exit Function
L1:
        ErrorProc("LoadTextToDB")
        GoTo l0
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Table and field names are concatenated as given and only the key is quoted. Returns True
    ''' only when at least one row was deleted. An error is reported through ErrorProc and leaves ii
    ''' at 0, which gives False.
    ''' </summary>
    Public Function DeleteByKey(psTableName As String, psFieldName As String, psKey As String, Optional pCnt As ADODB.Connection = Nothing) As Boolean

        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then
            DeleteByKey = False
            Exit Function
        End If

        Dim sStr As String

        sStr = "delete from " & psTableName & " where " & psFieldName & "  = " & QuotStr(psKey)

        Dim ii As Integer

        Try
            pCnt.Execute(sStr, ii)
        Catch ex As Exception
            ErrorProc("DeleteByKey:" & psTableName)
        End Try

        If ii > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Blank arguments, or an RNo that does not parse as Long (for example "12a"), return False
    ''' before any SQL runs. The parsed number is written unquoted into the WHERE clause.
    ''' </summary>
    Public Function DeleteByRNo(psTableName As String, psRNo As String, Optional pCnt As ADODB.Connection = Nothing) As Boolean
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then
            DeleteByRNo = False
            Exit Function
        End If

        If psTableName = "" Or psRNo = "" Then
            DeleteByRNo = False
            Exit Function
        End If

        Dim lRNo As Long
        If Not Long.TryParse(psRNo, lRNo) Then
            DeleteByRNo = False
            Exit Function
        End If

        Dim sStr As String

        sStr = "delete from " & psTableName & " where rno = " & lRNo

        Dim ii As Integer

        Try
            pCnt.Execute(sStr, ii)
        Catch ex As Exception
            ErrorProc("DeleteByKey:" & psTableName)
        End Try

        If ii > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns Nothing for no connection or a non-numeric RNo. Otherwise it returns the recordset,
    ''' which is at EOF when no row matches; query errors are not caught.
    ''' </summary>
    Function GetRecByRNo(psTableName As String, psRNo As String, Optional pCnt As ADODB.Connection = Nothing) As ADODB.Recordset
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then
            GetRecByRNo = Nothing
            Exit Function
        End If
        Dim lRNo As Long
        If Not Long.TryParse(psRNo, lRNo) Then
            GetRecByRNo = Nothing
            Exit Function
        End If
        Dim sStr As String
        sStr = "select * from " & psTableName & " where rno = " & lRNo
        GetRecByRNo = pCnt.Execute(sStr)

    End Function

    ''' <summary>
    ''' Writes the recordset from its current position to the end as plain comma-joined values with
    ''' no quoting, then leaves it at EOF. Any existing file is deleted first; if deletion fails, it
    ''' logs and returns False.
    ''' </summary>
    Function WriteToText(psFile As String, pRst As ADODB.Recordset, Optional pbHead As Boolean = False) As Boolean
        '資料寫入檔案
        'Rownumber not saved
        Dim sText As String
        Dim i As Integer
        WriteToText = False
        If pRst Is Nothing Then Exit Function
        If psFile = "" Then Exit Function
        Dim fs As System.IO.StreamWriter
        If FileExists(psFile) Then
            Try
                '若已存在則先刪除已存在檔案
                My.Computer.FileSystem.DeleteFile(psFile)
            Catch ex As Exception
                WriteLog(_T("無法刪除檔案") & ":" & psFile)
                WriteToText = False
                Exit Function
            End Try
        End If

        ' Append mode is harmless here because the file was just deleted, so every run starts from
        ' an empty file.
        fs = New System.IO.StreamWriter(psFile, True, System.Text.Encoding.Default)
        Try
            ' The GoTo labels form a loop: L1 tests EOF and L0 writes one row and advances. With
            ' pbHead False, control jumps straight to the test, so an empty recordset produces an
            ' empty file.
            If pbHead = False Then GoTo L1
            sText = ""
            For i = 0 To pRst.Fields.Count - 1
                If i > 0 Then sText = sText & ","
                sText = sText & pRst.Fields(i).Name
            Next
            fs.WriteLine(sText)
            fs.Flush()
            GoTo L1

L0:
            sText = ""
            For i = 0 To pRst.Fields.Count - 1
                If i > 0 Then sText = sText & ","
                ' Concatenating a NULL field value yields an empty string, so a NULL shows up as
                ' two adjacent commas.
                sText = sText & pRst.Fields(i).Value
            Next
            fs.WriteLine(sText)
            fs.Flush()
            pRst.MoveNext()

L1:
            If pRst.EOF = False Then GoTo L0

        Catch ex As Exception
            WriteErr(ex, "WriteToText", _T("寫入檔案錯誤") & ":" & psFile)
            fs.Close()
            Return False
        End Try

        fs.Close()
        WriteToText = True
    End Function

    ''' <summary>
    ''' Appends one table block in the format LoadTextToDB_ToBeDeleted reads, so several tables can
    ''' share one file. Columns named rno are left out of both the header and the rows. An empty
    ''' recordset returns True and writes nothing, not even the marker.
    ''' </summary>
    Function WriteToCSV(psFileName As String, psTableName As String, pRst As ADODB.Recordset) As Boolean
        '檔名 
        '資料表名
        '資料集
        '資料寫入檔案
        'Rownumber not saved
        Dim sText, sData As String
        Dim i As Integer

        If psFileName = "" OrElse psTableName = "" Then
            WriteToCSV = False
            Exit Function
        End If

        WriteToCSV = False

        If pRst.EOF = True Then
            WriteToCSV = True
            Exit Function
        End If

        Dim fs As New System.IO.StreamWriter(psFileName, True, System.Text.Encoding.Default)
        Try
            sText = "TABLECSV_" & psTableName
            fs.WriteLine(sText)
            fs.Flush()
            sText = ""
            For i = 0 To pRst.Fields.Count - 1
                If pRst(i).Name.ToLower = "rno" Then Continue For '不用存RNO
                If sText <> "" Then sText = sText & ","
                sText = sText & pRst(i).Name
            Next
            fs.WriteLine(sText)
            fs.Flush()

            While pRst.EOF = False
                sText = ""
                For i = 0 To pRst.Fields.Count - 1
                    If pRst(i).Name.ToLower = "rno" Then Continue For '不用存RNO
                    If sText <> "" Then sText = sText & ","
                    ' Numeric types are written bare and everything else goes through QuotStr, so
                    ' each row is a ready-made VALUES list for an INSERT.
                    Select Case pRst.Fields(i).Type
                        Case ADODB.DataTypeEnum.adSmallInt,
                          ADODB.DataTypeEnum.adInteger,
                          ADODB.DataTypeEnum.adTinyInt,
                          ADODB.DataTypeEnum.adBigInt
                            '數值型沒有單撇號
                            sText = sText & pRst.Fields(i).Value

                        Case ADODB.DataTypeEnum.adUnsignedTinyInt,
                          ADODB.DataTypeEnum.adUnsignedSmallInt,
                          ADODB.DataTypeEnum.adUnsignedInt,
                          ADODB.DataTypeEnum.adUnsignedBigInt
                            '數值型沒有單撇號
                            sText = sText & pRst.Fields(i).Value

                        Case ADODB.DataTypeEnum.adCurrency,
                          ADODB.DataTypeEnum.adDecimal,
                          ADODB.DataTypeEnum.adNumeric
                            '數值型沒有單撇號
                            sText = sText & pRst.Fields(i).Value

                        Case ADODB.DataTypeEnum.adSingle,
                          ADODB.DataTypeEnum.adDouble
                            '數值型沒有單撇號
                            sText = sText & pRst.Fields(i).Value
                        Case ADODB.DataTypeEnum.adDate,
                          ADODB.DataTypeEnum.adDBDate
                            '日期型存檔的日期字串忽略 TIME 部份.但在資料庫內會保留(asp programing must remove the time information before using)
                            sText = sText & QuotStr(pRst.Fields(i).Value)
                        Case ADODB.DataTypeEnum.adDBTime,
                          ADODB.DataTypeEnum.adDBTimeStamp
                            '日期型存檔的日期字串忽略 TIME 部份.但在資料庫內會保留(asp programing must remove the time information before using)
                            sText = sText & QuotStr(pRst.Fields(i).Value)
                        Case Else
                            '其餘型態用單撇號夾起來
                            sText = sText & QuotStr(pRst.Fields(i).Value)
                    End Select
                Next
                fs.WriteLine(sText)
                fs.Flush()
                pRst.MoveNext()
            End While
            fs.Close()

        Catch ex As Exception
            WriteErr(ex, "WriteToCSV", _T("寫入檔案錯誤") & ":" & psFileName)
            fs.Close()
            Return False
        End Try

        WriteToCSV = True
    End Function

    ''' <summary>
    ''' Sets the dialect globals from a connection string, or from gCnt's provider and string when
    ''' none is given. InStr must return more than 1, so a keyword at the very first character is
    ''' not detected. Without the gCnt-based provider path, no recognised keyword means SQL_DB.
    ''' </summary>
    Sub SetDBType(Optional psCntStr As String = "")
        Dim sDBTypeStr As String = ""
        Dim vProvider As Object, vGetDBstring As Object
        If psCntStr = "" Then
            vProvider = gCnt.Provider
            vGetDBstring = gCnt.ConnectionString
            If InStr(1, vGetDBstring, "PostgreSQL", CompareMethod.Text) > 1 Then
                sDBTypeStr = "POSTGRE"
            ElseIf InStr(1, vGetDBstring, "SQLite3", CompareMethod.Text) > 1 Then
                sDBTypeStr = "SQLITE3"
            Else
                ' Uses the first seven characters of the provider, uppercased: "SQLOLEDB.1" gives
                ' "SQLOLED" and "Microsoft.Jet.OLEDB.4.0" gives "MICROSO", both matched below.
                ' MSDASQL is only reachable through this branch.
                sDBTypeStr = UCase(Left(vProvider, 7))
            End If

        Else
            If InStr(1, psCntStr, "PostgreSQL", CompareMethod.Text) > 1 Then
                sDBTypeStr = "POSTGRE"
            ElseIf InStr(1, psCntStr, "SQLite3", CompareMethod.Text) > 1 Then
                sDBTypeStr = "SQLITE3"
            ElseIf InStr(1, psCntStr, "SQLOLEDB", CompareMethod.Text) > 1 Then
                sDBTypeStr = "SQLOLEDB"
            ElseIf InStr(1, psCntStr, "Microsoft.Jet", CompareMethod.Text) > 1 Then
                sDBTypeStr = "MICROSO"
            ElseIf InStr(1, psCntStr, "MSDAORA", CompareMethod.Text) > 1 Then
                sDBTypeStr = "MSDAORA"
            End If
        End If


        Select Case sDBTypeStr
            Case "SQLITE3"
                'sqlite3
                gGetDate = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT last_insert_rowid() AS NewRNo "
                gDBDscp = "SQLITE"
            Case "SQLOLEDB", "SQLOLED"
                'sql server
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "MS_SQL"
            Case "MSDAORA"
                gGetDate = "SYSDATE" 'for oracle
                gWildCard = "%"
                ' For Oracle, gQuotDateChar carries a function name rather than a quote character.
                gQuotDateChar = "TO_DATE" 'FOR ORACLE
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ORACLE"
            Case "MSDASQL"
                'Postgre sql
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL"
            Case "MICROSO"
                'Microsoft access
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "#"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ACCESS"
            Case "POSTGRE"
                'Postgre sql
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL"

            Case Else
                'sql server
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "SQL_DB"
        End Select

    End Sub

    ''' <summary>
    ''' Inserts one xxAPLOG row with the current user, machine name and server time. ActionID is
    ''' today's date as yyyyMMdd, and psActionIDRemark goes into Remark. CR and LF are stripped from
    ''' the message so it stays on one line. Failures are logged, not raised.
    ''' </summary>
    Public Sub WriteAPLog(psProgID As String, psActionIDRemark As String, psLogMsg As String, Optional ByRef pCnt As ADODB.Connection = Nothing)
        Dim sActionID As String
        Dim sLogMsg As String
        Try
            sActionID = FormatFS(Today(), "yyyyMMdd")
        Catch ex As Exception
            sActionID = "YYYYMMDD"
        End Try
        sLogMsg = Replace(psLogMsg, vbCr, "")
        sLogMsg = Replace(sLogMsg, vbLf, "")
        vSQL = "INSERT INTO xxAPLOG " _
                    & " (  UserID,  LoginWS,  ProgID,  ActionID,  LogMsg,  Remark,  FileDate  ) " _
                    & " VALUES ( " _
                                & QuotStr(gUserID) & ", " _
                                & QuotStr(My.Computer.Name) & ", " _
                                & QuotStr(psProgID) & ", " _
                                & QuotStr(sActionID) & ", " _
                                & QuotStr(sLogMsg) & ", " _
                                & QuotStr(psActionIDRemark) & ", " _
                                & gGetDate & ") "
        Try
            If Not pCnt Is Nothing Then
                pCnt.Execute(vSQL)
            Else
                gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.WriteAPLog")
        End Try

    End Sub

    ''' <summary>
    ''' Same insert, but the caller supplies ActionID and Remark directly; calls with four strings
    ''' resolve to this overload.
    ''' </summary>
    Public Sub WriteAPLog(psProgID As String, psActionID As String, psLogMsg As String, psRemark As String, Optional ByRef pCnt As ADODB.Connection = Nothing)
        Dim sLogMsg As String
        sLogMsg = Replace(psLogMsg, vbCr, "")
        sLogMsg = Replace(sLogMsg, vbLf, "")
        vSQL = "INSERT INTO xxAPLOG " _
                    & " (  UserID,  LoginWS,  ProgID,  ActionID,  LogMsg,  Remark,  FileDate  ) " _
                    & " VALUES ( " _
                                & QuotStr(gUserID) & ", " _
                                & QuotStr(My.Computer.Name) & ", " _
                                & QuotStr(psProgID) & ", " _
                                & QuotStr(psActionID) & ", " _
                                & QuotStr(sLogMsg) & ", " _
                                & QuotStr(psRemark) & ", " _
                                & gGetDate & ") "
        Try
            If Not pCnt Is Nothing Then
                pCnt.Execute(vSQL)
            Else
                gCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.WriteAPLog2")
        End Try

    End Sub


    ''' <summary>
    ''' Prepared by InitMsgDB; IDMsg treats a Nothing command as "no message database" and returns
    ''' the ID itself.
    ''' </summary>
    Private rsMsg As ADODB.Recordset
    Private spGetMsg As ADODB.Command

    ''' <summary>
    ''' Looks up MsgText for psMsgID and falls back to the ID when there is no message database or
    ''' no row. Placeholders %%1 to %%3 are filled in order, stopping at the first empty argument.
    ''' Example: "Item %%1 of %%2" with "3" and "5" gives "Item 3 of 5"; with ps1 empty, %%2 stays
    ''' as written.
    ''' </summary>
    Public Function IDMsg(psMsgID As String, Optional ps1 As String = "", Optional ps2 As String = "", Optional ps3 As String = "") As String

        If spGetMsg Is Nothing Then
            IDMsg = psMsgID
            Exit Function
        End If

        spGetMsg.Parameters(0).Value = psMsgID
        rsMsg = spGetMsg.Execute
        If rsMsg.EOF Then
            IDMsg = psMsgID
        Else
            IDMsg = rsMsg.Fields("MsgText").Value & ""
            '取替換字串
            If ps1 = "" Then
                IDMsg = IDMsg
            Else
                IDMsg = Replace(IDMsg, "%%1", ps1)
                If ps2 = "" Then
                    IDMsg = IDMsg
                Else
                    IDMsg = Replace(IDMsg, "%%2", ps2)
                    If ps3 = "" Then
                        IDMsg = IDMsg
                    Else
                        IDMsg = Replace(IDMsg, "%%3", ps3)
                        IDMsg = IDMsg
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Opens gCnt and then calls SetDBType. In the IDE the string comes from the INI file;
    ''' otherwise it comes from registry settings keyed by APID. A missing string or a failed
    ''' connect shows a message and ends the process, so the function only returns True.
    ''' </summary>
    Function InitGCNT(Optional psAPID As String = "") As Boolean
        Dim sAPID As String
        If CheckIDE() = True Then
            gDS = getIni(gINIFile, "PARAM", "GCNT")
            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")
            gCntStr = gDS
            gAPID = "AP7"
            WriteLog("APID:" & gAPID)
            If ConnectADO(gDS, gCnt) = False Then
                MsgBox(_T("連線失敗!") & vbCrLf & gDS)
                End
            End If

            SetDBType(gCntStr)
            Return True
        End If

        gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR")

        If psAPID = "" Then
            sAPID = GetSetting("SYS", "ID", "APID")
            gAPID = sAPID
        Else
            sAPID = psAPID
            gAPID = psAPID
        End If

        gDS = GetSetting("ID_KIT", "ADOCntStr", sAPID, "")

        gDBPwd = GetSetting("ID_KIT", "DBPWD", sAPID)
        ' The stored DBPWD setting is passed through Encrypt, and the result is what gets appended
        ' to the connection string below.
        gDBPwd = Encrypt(gDBPwd, "ID_KIT")

        If gDS = "" Then
            MsgBox(_T("未設定連線字串!") & vbCrLf & _T("請系統管理人員檢查主選單系統設定"))
            End
        End If

        ' A password is appended only when the string lacks "Password=". Strings containing
        ' ".Jet." get the Jet database-password keyword, because that provider uses a different
        ' key.
        If InStr(1, gDS, "Password=", CompareMethod.Text) < 1 Then
            If InStr(1, gDS, ".Jet.", CompareMethod.Text) > 1 Then
                gDS = gDS & ";Jet OLEDB:Database Password=" & gDBPwd & ";"
            Else
                gDS = gDS & ";Password=" & gDBPwd & ";"
            End If
        End If
        gCntStr = gDS

        WriteLog("APID:" & gAPID)

        If ConnectADO(gCntStr, gCnt) = False Then
            MsgBox(_T("連線失敗!") & vbCrLf & gDS & vbCrLf)
            End
        Else
            SetDBType(gCntStr)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Connects gCnt from the GCNT entry of gINIFile. For SQLOLE strings without a password, the
    ''' user is prompted for one. On failure it shows a message and returns False instead of ending
    ''' the process; it returns the Boolean boxed as Object.
    ''' </summary>
    Function InitINIgCNT()
        InitINIgCNT = False
        gDS = getIni(gINIFile, "PARAM", "GCNT")

        If InStr(1, gDS, "SQLOLE", CompareMethod.Text) > 1 Then
            If InStr(1, gDS, "Password=", CompareMethod.Text) < 1 Then
                gDBPwd = InputBox(gDS, _T("資料庫連線密碼"), "xxxx")
                gDS = gDS & ";Password=" & gDBPwd & ";"
            End If
        End If

        If ConnectADO(gDS, gCnt) = False Then

            MsgBox(_T("連線失敗!") & vbCrLf & gDS & vbCrLf & _T("請檢查GCNT設定:") & gINIFile)
            Return False
        End If

        SetDBType(gDS)

        Return True
    End Function

    ''' <summary>
    ''' Ensures IDMSG.MDB exists in gWorkDir, copying it from the application folder when missing.
    ''' It then opens it through Jet and prepares spGetMsg as a one-parameter lookup on the Msg
    ''' table. On any failure spGetMsg stays Nothing, so IDMsg keeps returning raw IDs.
    ''' </summary>
    Function InitMsgDB() As Boolean
        On Error GoTo L1
        InitMsgDB = False
        Dim sMsgDB As String
        Dim sCntStr As String
        Dim sError As String = ""
        sMsgDB = gWorkDir & "\IDMSG.MDB"
        If FileExists(sMsgDB) = False Then
            sError = _T("無法開啟訊息檔") & ":" & sMsgDB
            WriteLog(sError)
            If FileExists(App.Path & "\IDMSG.MDB") Then
                System.IO.File.Copy(App.Path & "\IDMSG.MDB", sMsgDB)
            End If
            If FileExists(sMsgDB) = False Then GoTo l0
        End If
        WriteLog(_T("訊息檔:") & sMsgDB)
        Dim cnt As New ADODB.Connection
        sCntStr = "Provider=Microsoft.Jet.OLEDB.4.0;data source=" & sMsgDB & ";"
        cnt.Open(sCntStr)
        spGetMsg = New ADODB.Command
        With spGetMsg
            ' The command holds the local connection as its ActiveConnection, which keeps the
            ' message database reachable after this function returns.
            .ActiveConnection = cnt
            .CommandText = "Select * From Msg Where MsgID = ?"
            .CommandTimeout = 5
            .Parameters.Append(.CreateParameter("a", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 30))
        End With
        rsMsg = New ADODB.Recordset
        InitMsgDB = True
l0:
        On Error GoTo 0
        Exit Function
L1:
        ErrorSave("InitMsgDB")
        GoTo l0
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' One ID_Right row's flags, filled by SetRight and then copied into the module flag globals.
    ''' </summary>
    Public Structure GrpUserRight
        Dim GrpID As String
        Dim UserID As String
        Dim ProgID As String
        Dim RFlag As String
        Dim AFlag As String
        Dim DFlag As String
        Dim UFlag As String
        Dim QFlag As String
        Dim PFlag As String
    End Structure

    ''' <summary>
    ''' Loads the user's rights for the program from the menu database into the g*Flag globals. In
    ''' the IDE it sets IDKIT identities and returns True without checking. Failures return False
    ''' with a reason code in psRetMsg, and trapped errors go to ErrorProc, also returning False.
    ''' </summary>
    Function SetRight(psProgID As String, ByRef psRetMsg As String, Optional pForm As System.Windows.Forms.Form = Nothing) As Boolean
        '取得群組權限
        '取得ID_ACTION檔內的程式名稱
        '若只有開發人員可自由設定unlockid='ID_KIT'


        Dim mRight As New GrpUserRight

        Dim rs As ADODB.Recordset
        Dim cnt As ADODB.Connection = Nothing
        Dim sSQL, sProgID As String
        On Error GoTo L1
        psRetMsg = ""
        If CheckIDE() = True Then
            gAPID = "APID"
            gGrpID = "IDKIT"
            gUserID = "IDKIT"
            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")
            Return True
        End If


        gIDMENUTitle = GetSetting("SYS", "ID", "IDMENUTITLE")
        gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR")

        gAPID = GetSetting("SYS", "ID", "APID")

        gGrpID = GetSetting("SYS", "ID", "GrpID")

        gUserID = GetSetting("SYS", "ID", "UserID")


        If gUserID = "" Then
            psRetMsg = "No UserID!"
            Return False
        End If
        If gIDMENUCNTSTR = "" Then
            psRetMsg = "No IDMENUCNTSTR!"
            Return False
        End If

        'SaveSetting to ID  Make Sure only run once
        SaveSetting("SYS", "ID", "GrpID", "")
        SaveSetting("SYS", "ID", "UserID", "")

        If ConnectADO(gIDMENUCNTSTR, cnt) = False Then
            psRetMsg = "Connect_IDMENU_Fail:" & gIDMENUCNTSTR
            Return False
        End If

        sSQL = "Select * from ID_User  Where UserID = " & QuotStr(gUserID)
        rs = cnt.Execute(sSQL)
        WriteLog(cnt.ConnectionString)
        If rs.EOF Then
            psRetMsg = "ErrorNoUserRec:" & gUserID
            Return False
        End If

        ' The password string is kept in gUserPwd exactly as stored in ID_User.
        gUserPwd = rs("UserPwd").Value & ""

        sProgID = GetFileNameNoExt(psProgID)

        sSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(gGrpID) & " And ProgID = " & QuotStr(sProgID)
        rs = cnt.Execute(sSQL)

        ' When no row exists for the program name, the ID is rewritten by prefix (APS, APV, AP6,
        ' others) into the menu's program IDs, and the lookup runs once more. Under Option Compare
        ' Text, these string comparisons ignore case.
        If rs.EOF Then
            Select Case LeftFS(sProgID, 3)
                Case "APS"
                    If UCase(sProgID) = "APSENDHQ" Then
                        '總公司傳商品主檔給分公司,但在分公司開啟時要判斷是AP15
                        sProgID = "BKSendBHQ"
                    Else
                        sProgID = "ID01" & RightFS(sProgID, 2)
                    End If

                Case "APV"
                    sProgID = "VIP" & RightFS(sProgID, 3)

                Case "AP6" 'BHQ
                    sProgID = "BHQ0" & RightFS(sProgID, 3)

                Case Else
                    If sProgID = "AP402" Then
                        sProgID = "BKPO"
                    Else
                        sProgID = "BK0" & RightFS(sProgID, 3)
                    End If
            End Select
            sSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(gGrpID) & " And ProgID = " & QuotStr(sProgID)
            rs = cnt.Execute(sSQL)
        End If

        If rs.EOF Then
            psRetMsg = "ErrorNoRightRec:" & gGrpID & "-" & sProgID
            Return False
        End If

        mRight.RFlag = rs("RFlag").Value & ""

        ' Only an RFlag of "N", or "n" under Option Compare Text, blocks the run; an empty RFlag
        ' lets it continue.
        If mRight.RFlag = "N" Then
            psRetMsg = "ErrorNoRunRight"
            Return False
        End If

        mRight.AFlag = rs("AFlag").Value & ""
        mRight.DFlag = rs("DFlag").Value & ""
        mRight.UFlag = rs("UFlag").Value & ""
        mRight.QFlag = rs("QFlag").Value & ""
        mRight.PFlag = rs("PFlag").Value & ""

        gAFlag = mRight.AFlag
        gDFlag = mRight.DFlag
        gUFlag = mRight.UFlag
        gQFlag = mRight.PFlag '2010/10/28 改由打PRINT對應原QFlag
        gPFlag = mRight.PFlag '2010/10/28  改由打PRINT對應原QFlag

        Return True
l0:
        On Error GoTo 0
        cnt = Nothing
        Exit Function
L1:
        ErrorProc("SetRight")
        GoTo l0
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Stores the password after IDCryptB and stamps PwdUpdDate with gGetDate, so SetDBType must
    ''' have run. The local vSQL shadows the module variable, so this update is never visible in the
    ''' shared vSQL.
    ''' </summary>
    Public Function UpdUserPwd(pvPWD, pvUserID) As Boolean
        'IDMenu 更換密碼用
        Dim vSQL = "ID_User"
        Dim vPWD = IDCryptB(pvPWD)
        vSQL = "UPDATE " & vSQL _
             & " SET UserPwd = " & QuotStr(vPWD) _
             & " , PwdUpdDate = " & gGetDate _
             & " WHERE UserID = " & QuotStr(pvUserID)
        Try
            gCnt.Execute(vSQL)
            UpdUserPwd = True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.UpdUserPwd")
            UpdUserPwd = False
        End Try
    End Function


    ''' <summary>
    ''' Writes a header and the rows as SQL literals. The first column is left out when it is named
    ''' RNO, and existing files are overwritten unless pbAppendMode is set. An empty recordset
    ''' returns False without opening the file, unlike WriteToCSV. Errors show a message box and
    ''' return False.
    ''' </summary>
    Public Function SaveRST2CSV(pRST As ADODB.Recordset, psFileName As String, Optional pbAppendMode As Boolean = False) As Boolean
        '需先 引用=> System.IO
        Dim fs As System.IO.StreamWriter
        Dim ivRecCount, i As Object, sRec, sFld As String
        Dim iRowNo As Integer
        If pRST.EOF Then Return False
        fs = Nothing
        Try
            fs = New System.IO.StreamWriter(psFileName, pbAppendMode, System.Text.Encoding.Default)
            ivRecCount = 0
            i = 0
            sRec = ""
            iRowNo = 0
            If UCase(pRST.Fields(0).Name) = "RNO" Then iRowNo = 1 Else iRowNo = 0
            '第1行為欄位名稱
            For i = iRowNo To pRST.Fields.Count - 1
                If i = iRowNo Then
                    sRec = pRST.Fields(i).Name & "" '如為RNO則不加到檔案
                Else
                    sRec = sRec & "," & pRST.Fields(i).Name & ""
                End If
            Next
            fs.WriteLine(sRec)
            While Not pRST.EOF
                ivRecCount += 1
                For i = iRowNo To pRST.Fields.Count - 1
                    sFld = pRST.Fields(i).Value & ""
                    ' Text types are quoted and numbers go through Val, so a NULL number becomes
                    ' 0. An empty date becomes NULL, and other dates are quoted in "yyyy/MM/dd
                    ' HH:mm:ss" form. Unlisted types are written as their raw text.
                    Select Case pRST.Fields(i).Type
                        Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adLongVarWChar
                            sFld = QuotStr(sFld)
                        Case ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adWChar
                            sFld = QuotStr(sFld)
                        Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adDBTime
                            If sFld = "" Then
                                sFld = "NULL"
                            Else
                                sFld = QuotStr(Format(sFld, "yyyy/MM/dd HH:mm:ss"))
                            End If
                        Case ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric
                            sFld = Val(sFld)
                        Case ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt
                            sFld = Val(sFld)
                        Case ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adUnsignedInt
                            sFld = Val(sFld)
                        Case ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt
                            sFld = Val(sFld)
                    End Select
                    If i = iRowNo Then
                        sRec = sFld & ""
                    Else
                        sRec = sRec & "," & sFld & ""
                    End If
                Next
                fs.WriteLine(sRec)
                pRST.MoveNext()
            End While
            fs.Close()
            Return True
        Catch ex As Exception
            MsgBox("Error:" & ex.Message)
            If fs IsNot Nothing Then
                fs.Close()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts each data line of a text file into psTable, using the first line as the column list.
    ''' pvRecCount counts every data line, and pvErrCount counts field-count mismatches and failed
    ''' inserts, each of which is logged. The result is True unless the file is missing or reading
    ''' fails.
    ''' </summary>
    Public Function LoadText2DB(psFileName As String, psTable As String, ByRef pCnt As ADODB.Connection, ByRef pvRecCount As Integer, ByRef pvErrCount As Integer) As Boolean

        Dim fs As System.IO.StreamReader = Nothing
        pvErrCount = 0
        pvRecCount = 0
        Dim sTableName As String = psTable
        Dim sFieldStr = ""
        Dim sValueStr = ""
        Dim line As String = ""
        Dim loadArray, aArray As Object
        Dim i As Int32 = 0
        If Not My.Computer.FileSystem.FileExists(psFileName) Then
            Return False
        End If

        Try
            fs = New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)
            line = fs.ReadLine
            loadArray = Split(line, ",")
            For i = 0 To UBound(loadArray)
                If i = 0 Then
                    sFieldStr = UnQuot(loadArray(0))
                Else
                    sFieldStr = sFieldStr & "," & UnQuot(loadArray(i))
                End If
            Next i
            Do While Not fs.EndOfStream
                pvRecCount += 1
                line = fs.ReadLine
                ' Splits only at commas followed by an even number of single quotes up to the line
                ' end, so commas inside quoted values stay put. Example: 5,'x,y',,#t# gives four
                ' parts, 5 then 'x,y' then empty then #t#.
                aArray = System.Text.RegularExpressions.Regex.Split(line, ",(?=(?:[^']*'[^']*')*[^']*$)")
                If UBound(aArray) <> UBound(loadArray) Then
                    WriteLog(_T("行號:") & pvRecCount & _T("欄位數不符,") & line)
                    pvErrCount += 1
                Else
                    For i = 0 To UBound(aArray)
                        ' An empty part becomes NULL. A part starting with "#" has every # turned
                        ' into a single quote, so #t# from the example becomes 't' and the row
                        ' inserts 5,'x,y',NULL,'t'.
                        If Len(aArray(i)) < 1 Then aArray(i) = "NULL"
                        If Left(aArray(i), 1) = "#" Then aArray(i) = Replace(aArray(i), "#", "'")

                        If i = 0 Then
                            sValueStr = aArray(0)
                        Else
                            sValueStr = sValueStr & "," & aArray(i)
                        End If
                    Next
                    vSQL = "INSERT INTO " & sTableName & " ( " & sFieldStr & " )  Values ( " & sValueStr & " ) "
                    Try
                        pCnt.Execute(vSQL)
                    Catch ex As Exception
                        WriteLog(line)
                        WriteLog(vSQL)
                        If ex.Message <> "" Then WriteLog(ex.Message)
                        pvErrCount += 1
                    End Try
                End If
            Loop
            fs.Close()
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.LoadText2DB")
            If fs IsNot Nothing Then
                fs.Close()
            End If
            Return False
        End Try
    End Function

End Module
