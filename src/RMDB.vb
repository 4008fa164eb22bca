' Client for a remote database relay reached over TCP. Each call builds a fixed-layout text
' command. ExecCmd opens a fresh socket, sends the command ended by byte 3, reads until byte 3
' arrives and splits the reply into return code, count and data. Open must run first: it reads
' host and port from the connection parameters and performs the handshake that sets the version,
' the UTF-8 flag, the APID prefix and the database type. SetDBType then picks the date, quote and
' last-identity SQL fragments that later calls use. Option Compare Text makes the = and <> string
' tests here, such as return-code and database-type checks, case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Text

Public Class RMDB
    Implements IConnection

    ''' <summary>
    ''' Holds the connection string last given to the constructor or to Open with a non-empty
    ''' argument.
    ''' </summary>
    Private msCntStr As String = ""
    ''' <summary>
    ''' Execute runs this text when it is called without SQL; GetCode overwrites it with its own
    ''' lookup query.
    ''' </summary>
    Private _SQL As String = ""
    ''' <summary>
    ''' This field and the next two stay empty until SetDBType runs from Open. They then hold the
    ''' date quote wrapper used by QuotDate, the current-time expression used by WriteAPLog and the
    ''' query run by GetNewRNo.
    ''' </summary>
    Private msQuotChar As String = ""
    Private msGetDateString As String = ""
    Private msGetNewRNo As String = ""
    ''' <summary>
    ''' Set by failures in Open and ExecCmd and never cleared on success, so it can hold text from
    ''' an earlier failed call.
    ''' </summary>
    Private msErrorMessage As String = ""
    ''' <summary>
    ''' Comes from the handshake reply; Postgres switches the key lookups to upper() comparisons.
    ''' </summary>
    Private mType As DBType
    ''' <summary>
    ''' Keys read from it are CmdLens, host, Port and Password.
    ''' </summary>
    Private _param As ParamList
    ''' <summary>
    ''' Terminates both the request frame and the reply frame.
    ''' </summary>
    Private Const ENDCHAR As Byte = 3
    ''' <summary>
    ''' Set by Open from the handshake reply. It decides how ExecCmd encodes later requests and
    ''' decodes replies.
    ''' </summary>
    Private _UTF8Mode As Boolean = False
    Private _RMVersion As String

    Private msHost As String = ""
    Private miPort As Integer = 0

    ''' <summary>
    ''' One request and its parsed reply. The request text is APID (4 chars), a 6-char command name,
    ''' CommandLens-6 zeros, a 2-char flag, then the payload. For example, with APID APHQ and
    ''' CommandLens 8, SQL "DELETE From t" becomes "APHQServer0000DELETE From t".
    ''' </summary>
    Private Class RMCommand
        Public Property Text As String
        Public Property ReturnCode As String
        Public Property ResponseData As String
        Public Property Count As Integer
        ''' <summary>
        ''' Both shared properties belong to the type, so constructing another RMDB or calling Open
        ''' changes them for every connection object in the process.
        ''' </summary>
        Public Shared Property APID As String
        Public Property IsSelectSQL As Boolean
        ''' <summary>
        ''' Callers keep this at 6 or more, because New String with a negative count throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Shared Property CommandLens As Integer

        Public Shared Function GetExistCommand(ByVal psTableName As String, ByVal psFieldName As String, ByVal psKey As String) As RMCommand
            Dim lsCmd As String = APID & "EXISTS"
            ' The payload is the table name, then ",field" and ",key" only when those are
            ' non-empty.
            lsCmd &= New String("0"c, CommandLens - 6) & "00" & psTableName
            If psFieldName <> "" Then
                lsCmd &= "," & psFieldName
            End If
            If psKey <> "" Then
                lsCmd &= "," & psKey
            End If
            Return New RMCommand(lsCmd)
        End Function

        Public Shared Function GetNewNoCommand(ByVal psCode As String, ByVal psNoBy As String) As RMCommand
            Dim lsCmd As String = APID & "GETNUM"
            ' The payload joins the number code and its grouping value with "|"; GetNextXXNo
            ' expects the reply data in the same "|"-split form.
            lsCmd &= New String("0"c, CommandLens - 6) & "00" & psCode & "|" & psNoBy
            Return New RMCommand(lsCmd)
        End Function

        Public Shared Function GetCNTCommand(ByVal psPassword As String) As RMCommand
            Dim lsCmd As String = APID & "TCPCNT"
            lsCmd &= New String("0"c, CommandLens - 6) & "00" & psPassword
            Return New RMCommand(lsCmd)
        End Function

        ''' <summary>
        ''' The SQL is trimmed first. A statement whose first six characters equal SELECT is sent as
        ''' a Select command with flag 01, so Execute parses the reply into rows. Anything else goes
        ''' out as Server with flag 00 and yields only a count.
        ''' </summary>
        Public Shared Function GetSQLCommand(ByVal psSQL As String) As RMCommand
            Dim lbIsSelect As Boolean = False
            psSQL = psSQL.Trim
            If LeftFS(psSQL, 6).ToUpper = "SELECT" Then
                psSQL = "Select" & New String("0"c, CommandLens - 6) & "01" & psSQL
                lbIsSelect = True
            Else
                psSQL = "Server" & New String("0"c, CommandLens - 6) & "00" & psSQL
            End If
            psSQL = APID & psSQL
            Return New RMCommand(psSQL) With {.IsSelectSQL = lbIsSelect}
        End Function

        Public Sub New(ByVal psCommand As String)
            Text = psCommand
        End Sub
    End Class

    Public Property SQL As String
        Get
            Return _SQL
        End Get
        Set(ByVal value As String)
            _SQL = value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage As String
        Get
            Return msErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Only parses settings; no socket is opened until Open. A missing or too-small CmdLens falls
    ''' back to 6.
    ''' </summary>
    Public Sub New(ByVal psConnectionString As String)
        msCntStr = psConnectionString
        _param = New ParamList(psConnectionString)
        RMCommand.CommandLens = ValFS(_param("CmdLens"))
        If RMCommand.CommandLens < 6 Then RMCommand.CommandLens = 6
    End Sub

    Public ReadOnly Property RMVersion As String
        Get
            Return _RMVersion
        End Get
    End Property

    Public Property CommandLens As Integer
        Get
            Return RMCommand.CommandLens
        End Get
        Set(value As Integer)
            If value < 6 Then
                value = 6
            End If
            RMCommand.CommandLens = value
        End Set
    End Property

    ''' <summary>
    ''' Per-command sockets are opened later by ExecCmd. This call checks the parameters and runs
    ''' the TCPCNT handshake that sets the session state.
    ''' </summary>
    Public Function Open(Optional ByVal psConnectionString As String = "",
                         Optional ByVal piCommandTimeOut As Integer = 0) As Boolean
        If psConnectionString <> "" Then
            _param = New ParamList(psConnectionString)
            msCntStr = psConnectionString
        End If
        msHost = _param("host")
        miPort = ValFS(_param("Port"))
        ' Resets the prefix so the handshake always uses the fixed APHQ, whatever an earlier Open
        ' left behind.
        RMCommand.APID = "APHQ"
        ' Fails when host is empty or the Port value evaluates to 0.
        If msHost = "" OrElse miPort = 0 Then
            msErrorMessage = _T("未設定主機IP", "")
            Return False
        End If
        Dim lPass As String = _param("Password")
        'Execute Command...
        Dim lCommand As RMCommand = RMCommand.GetCNTCommand(lPass)
        ' ExecCmd has already set msErrorMessage on a transport failure.
        If Not ExecCmd(lCommand) Then Return False
        If lCommand.ReturnCode <> "00" Then
            msErrorMessage = lCommand.ResponseData
            Return False
        End If
        ' The handshake reply data is laid out as: chars 1-4 version, char 5 the UTF-8 flag, chars
        ' 6-9 the APID for later commands, char 10 onward the database type name. The handshake
        ' itself was encoded with the mode left by any earlier Open, which is False on the first
        ' one.
        _RMVersion = Mid(lCommand.ResponseData, 1, 4)
        If Mid(lCommand.ResponseData, 5, 1) = "Y" Then
            _UTF8Mode = True
        Else
            _UTF8Mode = False
        End If
        Dim lsDBType As String
        RMCommand.APID = Mid(lCommand.ResponseData, 6, 4)
        lsDBType = Mid(lCommand.ResponseData, 10)

        ' Names outside these four map to Unknow, which SetDBType treats with its default
        ' fragments.
        If lsDBType = "MSSQL" Then
            mType = DBType.MSSQL
        ElseIf lsDBType = "MDB" Then
            mType = DBType.Access
        ElseIf lsDBType = "PGSQL" Then
            mType = DBType.Postgres
        ElseIf lsDBType = "SQLITE" Then
            mType = DBType.SQLite
        Else
            mType = DBType.Unknow
        End If
        SetDBType()
        Return True
    End Function

    ''' <summary>
    ''' Every call opens, uses and closes its own TcpClient, so no socket is kept between commands.
    ''' </summary>
    Private Function ExecCmd(ByRef pCommand As RMCommand) As Boolean
        ' Pre-setting 99 means each early return leaves a non-00 code, which Execute and the
        ' helpers treat as failure.
        pCommand.ReturnCode = "99"
        Dim lClient As New Sockets.TcpClient
        Try
            lClient.Connect(msHost, miPort)
        Catch ex As Exception
            msErrorMessage = _T("連線失敗", "")
            Return False
        End Try
        lClient.NoDelay = False
        DoEvents()
        Dim baCmd() As Byte
        If _UTF8Mode Then
            ' In UTF-8 mode the text is re-encoded from the system default code page to UTF-8. The
            ' other branch converts Default to Default, which leaves the bytes as they are.
            baCmd = System.Text.Encoding.Convert(Encoding.Default, Encoding.UTF8, Encoding.Default.GetBytes(pCommand.Text))
        Else
            baCmd = System.Text.Encoding.Convert(Encoding.Default, Encoding.Default, Encoding.Default.GetBytes(pCommand.Text))
        End If
        Dim baWrite() As Byte = {}
        ' ReDim with upper bound n gives n+1 slots, and the extra last slot receives ENDCHAR. For
        ' example, "ABC" is sent as 65,66,67,3.
        ReDim baWrite(baCmd.Length)
        Buffer.BlockCopy(baCmd, 0, baWrite, 0, baCmd.Length)
        baWrite(baCmd.Length) = ENDCHAR
        Dim ns As Sockets.NetworkStream = lClient.GetStream()
        Try
            ns.Write(baWrite, 0, baWrite.Length)
        Catch ex As Exception
            lClient.Close()
            msErrorMessage = _T("連線失敗", "")
            Return False
        End Try
        Dim baMsg() As Byte = {}
        Dim lInx = 0
        Dim lbGetAllData As Boolean = False
        ' The loop ends when a chunk holding ENDCHAR arrives, a read throws, or a read gives 0
        ' bytes because the relay closed the connection; each read waits for data.
        Do
            ' Upper bound 1024 gives 1025 bytes. The buffer is fresh on every pass, so the unused
            ' tail is zero and IndexOf finds 3 only among received bytes.
            Dim baData(1024) As Byte
            Try
                Dim lRead As Integer = ns.Read(baData, 0, baData.Length)
                If lRead > 0 Then
                    ' Any bytes after the terminator in the same chunk are dropped.
                    Dim lDataEnd As Integer = Array.IndexOf(baData, ENDCHAR)
                    If lDataEnd >= 0 Then
                        If lInx = 0 Then
                            ' baMsg is always one slot longer than the lInx bytes stored. The
                            ' spare slot is overwritten by the next copy and skipped at decode
                            ' through Length-1. Example: a 1025-byte chunk without a terminator,
                            ' then one with the terminator at index 9, gives 1035 slots, lInx 1034
                            ' and 1034 decoded bytes.
                            ReDim baMsg(lDataEnd)
                            Buffer.BlockCopy(baData, 0, baMsg, 0, lDataEnd)
                        Else
                            ReDim Preserve baMsg(lInx + lDataEnd)
                            Buffer.BlockCopy(baData, 0, baMsg, lInx, lDataEnd)
                        End If
                        lInx += lDataEnd
                        WriteLog("baMsg.Len=>" & baMsg.Length, gLOGFile)
                        WriteLog("baMsg=>" & Encoding.UTF8.GetString(baMsg, 0, baMsg.Length), gLOGFile)
                        lbGetAllData = True
                    Else
                        If lInx = 0 Then
                            ReDim baMsg(lRead)
                            Buffer.BlockCopy(baData, 0, baMsg, 0, lRead)
                        Else
                            ReDim Preserve baMsg(lInx + lRead)
                            Buffer.BlockCopy(baData, 0, baMsg, lInx, lRead)
                        End If
                        lInx += lRead
                        WriteLog(":Read Bytes:" & lInx, gLOGFile)
                    End If
                Else
                    ' A zero-byte read means the relay closed early: the partial data is
                    ' discarded, the result is False and the code stays 99.
                    Exit Do
                End If
            Catch ex As Exception
                WriteErr(ex, "DoLoop=>Client Data Error.", gERRFile)
                Exit Do
            End Try
        Loop Until lbGetAllData
        ' Errors while closing are ignored so they cannot hide a reply that was already read.
        Try
            ns.Close()
            ns.Dispose()
            lClient.Close()
            DoEvents()
        Catch ex As Exception
        End Try
        If lbGetAllData Then
            Dim lsStr As String = ""
            If _UTF8Mode Then
                lsStr = Encoding.UTF8.GetString(baMsg, 0, baMsg.Length - 1)
            Else
                lsStr = Encoding.Default.GetString(baMsg, 0, baMsg.Length - 1)
            End If
            ' The reply mirrors the request: 4 APID chars and CommandLens command chars, then a
            ' 2-char return code, a 6-char count and the data. With CommandLens 6 the code is
            ' chars 11-12, the count chars 13-18 and the data starts at 19.
            pCommand.ReturnCode = Mid(lsStr, 5 + CommandLens, 2)
            pCommand.Count = ValFS(Mid(lsStr, 7 + CommandLens, 6))
            pCommand.ResponseData = Mid(lsStr, 13 + CommandLens)
        End If
        Return lbGetAllData
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            Return msCntStr
        End Get
    End Property

    ''' <summary>
    ''' Called by Open after mType is known. Case Else also covers Unknow and uses the MSSQL-style
    ''' fragments.
    ''' </summary>
    Public Sub SetDBType()
        Select Case mType
            Case DBType.SQLite
                msGetDateString = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                msQuotChar = "'"
                msGetNewRNo = " SELECT last_insert_rowid() AS NewRNo "
            Case DBType.MSSQL
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case DBType.Oracle
                msGetDateString = "SYSDATE"
                msQuotChar = "TO_DATE"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case DBType.Postgres
                msGetDateString = "now()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT lastVal() AS NewRNo "
            Case DBType.Access
                msGetDateString = "now()"
                msQuotChar = "#"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case Else
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
        End Select
    End Sub

    Public ReadOnly Property Dscp As DBType
        Get
            Return mType
        End Get
    End Property

    Public ReadOnly Property GetDateString As String
        Get
            Return msGetDateString
        End Get
    End Property

    ''' <summary>
    ''' A trimmed value that IsDate rejects becomes the unquoted literal null. Otherwise the value
    ''' is wrapped in the dialect quote: # for Access, a single quote for MSSQL, SQLite and
    ''' Postgres.
    ''' </summary>
    Public Function QuotDate(psDate As String) As String
        Dim lDate As String = psDate.Trim
        If Not IsDate(lDate) Then
            Return "null"
        Else
            Return msQuotChar & lDate & msQuotChar
        End If
    End Function

    ''' <summary>
    ''' A transport failure leaves code 99, so it is logged and returns False. On success the reply
    ''' data must contain "|", because index 1 of the split is read unguarded.
    ''' </summary>
    Public Function GetNextXXNo(psNoCode As String, psNoBy As String, ByRef piNoNext As Integer, ByRef psNoStr As String) As Boolean
        Dim lCommand As RMCommand = RMCommand.GetNewNoCommand(psNoCode, psNoBy)
        ExecCmd(lCommand)
        If lCommand.ReturnCode <> "00" Then
            WriteLog(lCommand.ResponseData)
            Return False
        End If
        Dim saData() As String = Split(lCommand.ResponseData, "|")
        piNoNext = ValFS(saData(0))
        psNoStr = saData(1)
        Return True
    End Function

    ''' <summary>
    ''' When psSQL is empty, the SQL property is executed instead.
    ''' </summary>
    Public Function Execute(Optional ByVal psSQL As String = "",
                            Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase Implements IConnection.Execute
        Dim lsSQL As String = ""
        If psSQL <> "" Then
            lsSQL = psSQL
        Else
            lsSQL = Me.SQL
        End If
        Dim lCommand As RMCommand = RMCommand.GetSQLCommand(lsSQL)
        ' The transport result is not checked here. A failed connection leaves code 99 and count
        ' 0, so the caller receives an RMRST with ReturnCode 99.
        ExecCmd(lCommand)
        piRecAffected = lCommand.Count
        ' In debug mode each raw reply replaces the previous dump file.
        If CheckDebugMode() Then
            If FileExists("d:\RMDB.txt") Then
                IO.File.Delete("d:\RMDB.txt")
            End If
            bmBase.WriteText(lCommand.ResponseData, "d:\RMDB.txt", Nothing)
        End If
        Dim lRMRst As RMRST = Nothing
        ' A non-00 code produces a row-less result carrying the code and the relay's message text.
        If lCommand.ReturnCode <> "00" Then
            lRMRst = New RMRST
            lRMRst.ReturnCode = lCommand.ReturnCode
            lRMRst.Message = lCommand.ResponseData
            Return lRMRst
        Else
            ' Only SELECT replies carry row data; other statements report the affected count as
            ' RecordCount.
            If lCommand.IsSelectSQL Then
                lRMRst = New RMRST(lCommand.ResponseData)
            Else
                lRMRst = New RMRST()
                lRMRst.RecordCount = lCommand.Count
            End If
            lRMRst.ReturnCode = lCommand.ReturnCode
            Return lRMRst
        End If
    End Function

    ''' <summary>
    ''' Returns psDefValue both when the ID is missing and when its stored value is empty, because
    ''' GetParamValue reports False in both cases.
    ''' </summary>
    Default Public ReadOnly Property Param(ByVal psParamID As String, Optional ByVal psDefValue As String = "") As String
        Get
            Dim lsValue As String = ""
            If Not GetParamValue(psParamID, lsValue) Then lsValue = psDefValue
            Return lsValue
        End Get
    End Property

    Public Function GetParamValue(psParamID As String, ByRef psParamValue As String) As Boolean
        Dim lsChkID = psParamID.Trim
        If lsChkID = "" Then Return False
        Dim lSQL As String = "select paramvalue from xxparam "
        ' On Postgres both sides are uppercased so the ID matches regardless of case.
        If mType = DBType.Postgres Then
            lSQL &= " WHERE upper(ParamID) = " & QuotStr(lsChkID.ToUpper, False)
        Else
            lSQL &= " WHERE ParamID = " & QuotStr(lsChkID, False)
        End If
        Dim laRec As RMRST = Execute(lSQL)
        If laRec.EOF Then
            psParamValue = ""
            Return False
        Else
            psParamValue = laRec.Item(0)
            If psParamValue = "" Then Return False
            Return True
        End If
    End Function

    ''' <summary>
    ''' The outcome of the insert is ignored. FileDate uses the server-side time expression chosen
    ''' by SetDBType, so it must run after Open.
    ''' </summary>
    Public Sub WriteAPLog(psProgID As String, psActionID As String, psLogMsg As String, Optional psRemark As String = "")
        Execute("INSERT INTO xxAPLOG (  UserID,  LoginWS,  ProgID,  ActionID,  LogMsg,  Remark,  FileDate  ) VALUES ( " &
                QuotStr(gUserID) & ", " & QuotStr(My.Computer.Name) & ", " & QuotStr(psProgID) & ", " & QuotStr(psActionID) & ", " &
                QuotStr(psLogMsg) & ", " & QuotStr(psRemark) & ", " & msGetDateString & ") ")
    End Sub

    ''' <summary>
    ''' Success means the relay returned 00, not that any row was deleted. The result is cast from
    ''' the IConnection return type to RMRST.
    ''' </summary>
    Public Function DelByKey(psTableName As String, psKeyField As String, psKey As String) As Boolean
        Dim lsSQL As String = "DELETE From " & psTableName
        If mType = DBType.Postgres Then
            lsSQL &= " WHERE upper(" & psKeyField & ") = " & QuotStr(psKey.ToUpper, False)
        Else
            lsSQL &= " WHERE " & psKeyField & " = " & QuotStr(psKey, False)
        End If
        Try
            If CType(Execute(lsSQL), RMRST).ReturnCode <> "00" Then Return False
        Catch ex As Exception
            WriteErr(ex, "DelByKey", lsSQL)
            Return False
        End Try
        Return True
    End Function

    Public Function DelByRNo(psTableName As String, piRNo As Long) As Boolean
        Dim lsSQL As String = "DELETE From " & psTableName
        ' The number is concatenated directly with no quoting.
        lsSQL &= " WHERE rno = " & piRNo
        Try
            If CType(Execute(lsSQL), RMRST).ReturnCode <> "00" Then Return False
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", lsSQL)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The result is returned even when its ReturnCode is not 00; Nothing comes back only when an
    ''' exception is raised.
    ''' </summary>
    Public Function GetRecByRNo(psTableName As String, piRNo As Long) As RMRST
        Dim lsSQL As String = "select *  From " & psTableName
        lsSQL &= " WHERE rno = " & piRNo
        Try
            GetRecByRNo = Execute(lsSQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", lsSQL)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False for blank SQL or an empty result; otherwise the rows are written
    ''' comma-separated, in the default code page unless another encoding is given.
    ''' </summary>
    Public Overloads Function WriteText(psSQL As String, psFileName As String, Optional pEncoding As System.Text.Encoding = Nothing) As Boolean
        If psSQL.Trim = "" Then Return False
        Dim laRst As RMRST = Execute(psSQL)
        If laRst.EOF Then Return False
        If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default
        Return laRst.WriteToFile(psFileName, pEncoding, "", False, True, ",")
    End Function

    ''' <summary>
    ''' Existence is judged by the reply's count field being above 0, so a transport failure also
    ''' reads as absent.
    ''' </summary>
    Public Function TableExists(psTableName As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        Dim lCommand As RMCommand = RMCommand.GetExistCommand(psTableName, "", "")
        If Not ExecCmd(lCommand) Then Return False
        If lCommand.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Both names are trimmed, and either one being blank returns False without contacting the
    ''' relay.
    ''' </summary>
    Public Function FieldExists(psTableName As String, psFieldName As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        psFieldName = Trim(psFieldName)
        If psFieldName = "" Then Return False
        Dim lCommand As RMCommand = RMCommand.GetExistCommand(psTableName, psFieldName, "")
        If Not ExecCmd(lCommand) Then Return False
        If lCommand.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This depends on Open, because msGetNewRNo is empty before SetDBType runs, and Execute would
    ''' then fall back to the SQL property. It returns 0 when no row comes back.
    ''' </summary>
    Public Function GetNewRNo() As Long
        Dim laRst As RMRST = Execute(msGetNewRNo)
        If laRst.EOF Then
            Return 0
        Else
            Return ValFS(laRst.Item(0))
        End If
    End Function

    ''' <summary>
    ''' psValue is not trimmed. When it is empty the request carries only table and field, which is
    ''' the same request FieldExists sends.
    ''' </summary>
    Public Function DataExists(psTableName As String, psKey As String, psValue As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        psKey = Trim(psKey)
        If psKey = "" Then Return False
        Dim lCommand As RMCommand = RMCommand.GetExistCommand(psTableName, psKey, psValue)
        If Not ExecCmd(lCommand) Then Return False
        If lCommand.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' This replaces the SQL property with its lookup. Postgres compares uppercased values, and the
    ''' outputs are read from the first returned row.
    ''' </summary>
    Public Function GetCode(psCodeType As String, psCode As String, Optional ByRef psDscp As String = "",
                            Optional ByRef psProgCode As String = "", Optional ByRef psRemark As String = "") As Boolean
        SQL = "Select *  from xxCODE "
        If mType = DBType.Postgres Then
            SQL &= " WHERE upper(CodeType) = " & QuotStr(psCodeType.ToUpper, False)
            SQL &= "   AND upper(Code) = " & QuotStr(psCode.ToUpper, False)
        Else
            SQL &= " WHERE CodeType = " & QuotStr(psCodeType, False)
            SQL &= "   AND Code = " & QuotStr(psCode, False)
        End If
        Dim laRec As RMRST = Execute(SQL)
        If laRec.EOF Then
            Return False
        Else
            psDscp = laRec.Item("Dscp")
            psProgCode = laRec.Item("ProgCode")
            psRemark = laRec.Item("Remark")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string when the code is not found.
    ''' </summary>
    Public ReadOnly Property CodeDscp(ByVal psCodeType As String, ByVal psCode As String) As String
        Get
            Dim lsDscp As String = ""
            If Not GetCode(psCodeType, psCode, lsDscp) Then
                lsDscp = ""
            End If
            Return lsDscp
        End Get
    End Property

End Class
