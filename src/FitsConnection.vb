Option Compare Text
Imports System.Text
Imports System.IO
Imports ADODB

Public Class FitsConnection
    ''' <summary>
    ''' Holds the ADO connection that every query method runs on; it is Nothing until Open succeeds
    ''' or a connection is passed in, and each data method checks for Nothing first.
    ''' </summary>
    Private mCnt As Connection = Nothing
    ''' <summary>
    ''' Remembers the last connection string given to Open, so that Open called with no argument
    ''' reopens the same database.
    ''' </summary>
    Private msCntStr As String = ""
    ''' <summary>
    ''' Holds the delimiter placed around date literals by QuotDate: "#" for Access and "'" for most
    ''' providers. For Oracle it holds the marker "TO_DATE", which makes QuotDate build a TO_DATE
    ''' call instead.
    ''' </summary>
    Private msQuotChar As String = ""
    ''' <summary>
    ''' Holds an SQL expression for the server's current time, chosen by SetDBType. It is pasted
    ''' unquoted into INSERT and UPDATE statements for FileDate and UpdDate.
    ''' </summary>
    Private msGetDateString As String = ""
    Private mbOpen As Boolean = False
    ''' <summary>
    ''' Holds a provider-specific query that returns the last generated row number, run by
    ''' GetNewRNo.
    ''' </summary>
    Private msGetNewRNo As String = ""
    ''' <summary>
    ''' Holds the provider kind set by SetDBType. Many methods branch on it, either for
    ''' case-insensitive key matching or to choose a numbering routine.
    ''' </summary>
    Private mType As DBType

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Opens at once. A failure is logged and leaves the connection at Nothing rather than
    ''' throwing.
    ''' </summary>
    Public Sub New(ByVal psConnectionString As String)
        Open(psConnectionString)
    End Sub

    ''' <summary>
    ''' Wraps an existing connection without reopening it. With an empty string, SetDBType reads the
    ''' provider from the connection itself, so the connection must already be set. msCntStr stays
    ''' empty, so a later Open() with no argument closes this connection and returns False.
    ''' </summary>
    Public Sub New(ByRef pCnt As Connection, Optional ByVal psCntStr As String = "")
        mCnt = pCnt
        SetDBType(psCntStr)

    End Sub
    ''' <summary>
    ''' Shared scratch text for statements. ExecuteSet, ExecuteCMD and Execute run it when given no
    ''' SQL, but most lookup and write methods overwrite it, so a caller must set it right before
    ''' use.
    ''' </summary>
    Public Property SQL As String
    Public Function Open(Optional ByVal psConnectionString As String = "",
                         Optional piCommandTimeOut As Integer = 0) As Boolean
        ' With no argument, the stored string is reused. If none is stored either, any existing
        ' connection is closed and released, and False is returned.
        If psConnectionString = "" Then
            If msCntStr = "" Then
                If Not mCnt Is Nothing Then mCnt.Close()
                mCnt = Nothing
                Return False
            End If
        Else
            msCntStr = psConnectionString
        End If

        ' Any previous connection is closed before a new one is built, so the object owns at most
        ' one live connection.
        Close()
        mCnt = New Connection
        mCnt.ConnectionString = msCntStr
        ' A client-side cursor lets recordsets know their row counts and move freely after
        ' fetching. The connect wait is fixed at 7 seconds. A command timeout of 0, the default
        ' here, tells ADO to wait without limit.
        mCnt.CursorLocation = CursorLocationEnum.adUseClient
        mCnt.ConnectionTimeout = 7
        mCnt.CommandTimeout = piCommandTimeOut

        Try
            mCnt.Open()
        Catch ex As Exception
            WriteErr(ex, bmBase._T("連線失敗"))
            mCnt = Nothing
            Return False
        End Try
        ' The provider settings are derived only after a successful open, from the stored string.
        SetDBType(msCntStr)
        Return True
    End Function
    Public Sub Close()
        Try
            If Not mCnt Is Nothing Then
                mCnt.Close()
                mCnt = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The three transaction methods do nothing when there is no connection. Otherwise they pass
    ''' straight to ADO, which raises an error if no transaction is pending.
    ''' </summary>
    Public Sub CommitTrans()
        If Not mCnt Is Nothing Then
            mCnt.CommitTrans()
        End If
    End Sub
    Public Sub RollbackTrans()
        If Not mCnt Is Nothing Then
            mCnt.RollbackTrans()
        End If
    End Sub
    Public Sub BeginTrans()
        If Not mCnt Is Nothing Then
            mCnt.BeginTrans()
        End If
    End Sub
    Public ReadOnly Property ConnectionString As String
        Get
            ConnectionString = msCntStr
        End Get
    End Property
    ''' <summary>
    ''' Picks the SQL dialect settings from a connection string, or from the live connection's
    ''' provider and string when none is given. A token match counts only when it is found after the
    ''' first character.
    ''' </summary>
    Public Sub SetDBType(Optional ByVal psCntStr As String = "")
        Dim vrProv, vrCntStr

        Dim vsDBTypeStr As String = ""
        If psCntStr = "" Then
            vrProv = mCnt.Provider
            vrCntStr = mCnt.ConnectionString
            If InStr(1, vrCntStr, "PostgreSQL", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "POSTGRE"
            ElseIf InStr(1, vrCntStr, "SQLite3", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "SQLITE3"
            Else
                ' Without a recognised token, the first seven letters of the provider name pick
                ' the case. For example, "SQLOLEDB.1" gives "SQLOLED", "MSDASQL.1" gives "MSDASQL"
                ' and Microsoft.Jet providers give "MICROSO".
                vsDBTypeStr = UCase(Left(vrProv, 7))

            End If
        Else
            If InStr(1, psCntStr, "PostgreSQL", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "POSTGRE"
            ElseIf InStr(1, psCntStr, "SQLite3", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "SQLITE3"
            ElseIf InStr(1, psCntStr, "SQLOLEDB", CompareMethod.Text) > 1 Then
                ' This branch yields the eight-letter "SQLOLEDB", which matches no case below. It
                ' falls to Case Else, which applies the same MSSQL settings as "SQLOLED".
                vsDBTypeStr = "SQLOLEDB"
            ElseIf InStr(1, psCntStr, "Microsoft.Jet", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "MICROSO"
            ElseIf InStr(1, psCntStr, "MSDAORA", CompareMethod.Text) > 1 Then
                vsDBTypeStr = "MSDAORA"
            End If

        End If
        ' Each case sets the current-time expression, the date delimiter, the last-identity query
        ' and the DBType together. All four must agree, because QuotDate, GetNewRNo and the insert
        ' methods read them separately.
        Select Case vsDBTypeStr
            Case "SQLOLED"
                Me.msGetDateString = "getDate()"
                Me.msQuotChar = "'"
                Me.msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.MSSQL
            Case "SQLITE3"
                Me.msGetDateString = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                Me.msQuotChar = "'"
                Me.msGetNewRNo = " SELECT last_insert_rowid() AS NewRNo "
                mType = DBType.SQLite
            Case "MSDAORA"
                Me.msGetDateString = "SYSDATE"
                Me.msQuotChar = "TO_DATE"
                Me.msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.Oracle
            ' An ODBC provider (MSDASQL) is given the PostgreSQL settings.
            Case "MSDASQL"
                Me.msGetDateString = "now()"
                Me.msQuotChar = "'"
                Me.msGetNewRNo = " SELECT lastVal() AS NewRNo "
                mType = DBType.Postgres
            Case "MICROSO"
                Me.msGetDateString = "now()"
                Me.msQuotChar = "#"
                Me.msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.Access
            Case "POSTGRE"
                Me.msGetDateString = "now()"
                Me.msQuotChar = "'"
                Me.msGetNewRNo = " SELECT lastVal() AS NewRNo "
                mType = DBType.Postgres
            ' Any unrecognised provider is treated as SQL Server.
            Case Else
                Me.msGetDateString = "getDate()"
                Me.msQuotChar = "'"
                Me.msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.MSSQL
        End Select


    End Sub
    Public ReadOnly Property Connection As Connection
        Get
            Connection = mCnt
        End Get
    End Property
    Public ReadOnly Property Dscp As DBType
        Get
            Return mType
        End Get
    End Property
    ''' <summary>
    ''' The default property, so conn(type, code) returns the Remark column of the matching xxCODE
    ''' row. It returns an empty string when the connection is missing or no row is found.
    ''' </summary>
    Default Public ReadOnly Property CodeRemark(psCodeType As String, psCode As String) As String
        Get

            If mCnt Is Nothing Then
                Return ""
            End If
            Dim vsReMark As String = ""
            If Me.GetCode(psCodeType, psCode, , , vsReMark) Then
                CodeRemark = vsReMark
            Else
                CodeRemark = ""
            End If


        End Get
    End Property
    ''' <summary>
    ''' True only when a connection object exists and ADO reports it open. A connection that was
    ''' opened and later dropped returns False.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            If mCnt Is Nothing Then
                Return False
            End If
            If mCnt.State <> ObjectStateEnum.adStateOpen Then
                Return False
            End If
            Return True
        End Get
    End Property
    Public ReadOnly Property GetDateString As String
        Get
            Return msGetDateString
        End Get
    End Property
    ''' <summary>
    ''' Turns the date into text with the gCalendar format, then applies the string overload's
    ''' provider rules.
    ''' </summary>
    Public Overloads Function QuotDate(ByVal pdDate As Date) As String
        Dim vsTmp As String = Format(pdDate, gCalendar)
        Return QuotDate(vsTmp)
    End Function
    '日期源字串若非日期則以NULL 取代
    Public Overloads Function QuotDate(ByVal psDate As String) As String
        ' An unreadable date becomes the bare SQL keyword null. This lets callers paste the result
        ' straight into a VALUES list.
        Dim vsTemp As String = psDate.Trim()
        If Not bmBase.IsDate(vsTemp) Then
            QuotDate = "null"
            Exit Function
        End If
        If msQuotChar = "TO_DATE" Then
            ' For Oracle, the date is reformatted to a fixed pattern and wrapped in TO_DATE with a
            ' matching mask, so the server does not depend on its own date settings.
            QuotDate = "TO_DATE('" & FormatFS(CVDate(vsTemp), "yyyy/MM/dd HH:mm:ss") & "','yyyy/mm/dd hh24:mi:ss')"
            Exit Function
        End If
        ' Other providers get the text between delimiters. For example, a value v becomes #v# for
        ' Access and 'v' elsewhere.
        QuotDate = msQuotChar & vsTemp & msQuotChar

    End Function
    '回傳Recordset物件'
    Public Function ExecuteSet(Optional ByVal psSQL As String = "") As FitsRS
        ' An explicit argument wins over the SQL property. Calling with no argument runs whatever
        ' SQL holds.
        Dim vsSQL As String = ""

        If psSQL <> "" Then
            vsSQL = psSQL
        Else
            vsSQL = Me.SQL
        End If
        Dim pRST As Recordset

        Try
            ' A static, read-only, client-side recordset is fetched completely, so the caller can
            ' scroll and count rows. Errors are logged with the statement and then rethrown.
            pRST = New Recordset
            pRST.CursorLocation = CursorLocationEnum.adUseClient
            pRST.Open(vsSQL, mCnt,
                      CursorTypeEnum.adOpenStatic,
                      LockTypeEnum.adLockReadOnly)
            Return New FitsRS(pRST, "", True)
        Catch ex As Exception
            WriteErr(ex, vsSQL)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and reports the number of rows it changed through
    ''' piRecAffected. It returns False only when there is no connection; a failing statement is
    ''' logged and rethrown.
    ''' </summary>
    Public Function ExecuteCMD(Optional ByVal psSQL As String = "",
                               Optional ByRef piRecAffected As Integer = 0) As Boolean
        If mCnt Is Nothing Then Return False
        Dim vsSQL As String = ""

        If psSQL <> "" Then
            vsSQL = psSQL
        Else
            vsSQL = Me.SQL
        End If
        Try
            mCnt.Execute(vsSQL, piRecAffected)
        Catch ex As Exception
            WriteErr(ex, vsSQL)
            Throw ex
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Lists every name in the provider's table schema, whatever its type, skipping blank names.
    ''' GetTableNames filters to plain tables.
    ''' </summary>
    Public Function GetTables() As List(Of String)
        Dim re As New List(Of String)
        Dim pR As Recordset

        pR = mCnt.OpenSchema(SchemaEnum.adSchemaTables)
        Do While Not pR.EOF
            Dim v As String = pR.Fields("TABLE_NAME").Value
            If v Is Nothing OrElse v = "" Then
            Else
                re.Add(v)
            End If
            pR.MoveNext()
        Loop
        Return re

    End Function
    ''' <summary>
    ''' Unlike ExecuteSet, this uses ADO's default forward-only recordset from Connection.Execute.
    ''' It returns Nothing when there is no connection, and it logs then rethrows on failure.
    ''' </summary>
    Public Overloads Function Execute(Optional ByVal psSQL As String = "",
                                      Optional ByRef piRecAffected As Integer = 0) As FitsRS
        If mCnt Is Nothing Then Return Nothing
        Dim vsSQL As String = ""
        If psSQL <> "" Then
            vsSQL = psSQL
        Else
            vsSQL = Me.SQL
        End If
        Dim pRS As ADODB.Recordset
        Try
            pRS = mCnt.Execute(vsSQL, piRecAffected)
        Catch ex As Exception
            WriteErr(ex, vsSQL)
            Throw ex
        End Try
        Return New FitsRS(pRS, "", False)
    End Function


    ''' <summary>
    ''' Reading gives psDefValue when the parameter is missing or stored empty. Writing updates or
    ''' inserts the parameter row.
    ''' </summary>
    Public Property Param(psParamID As String, Optional psDefValue As String = "") As String
        Get
            Dim s As String = ""
            If Not Me.GetParamValue(psParamID, s) Then s = psDefValue
            Return s
        End Get
        Set(ByVal value As String)
            Call Me.SetParamValue(psParamID, value)
        End Set
    End Property
    ''' <summary>
    ''' Looks up a single value in xxparam. An empty ID, a missing row or an empty stored value all
    ''' return False with psParamValue set to an empty string.
    ''' </summary>
    Public Function GetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        If mCnt Is Nothing Then
            Return False
        End If
        Dim vsID As String = psParamID.Trim()
        If vsID = "" Then Return False
        Me.SQL = "select paramvalue from xxparam "
        ' PostgreSQL compares text with case sensitivity, so both sides are uppercased there.
        ' Other providers compare the ID as given.
        If mType = DBType.Postgres Then
            Me.SQL &= " WHERE upper(ParamID) = " & bmBase.QuotStr(vsID.ToUpper())
        Else
            Me.SQL &= " WHERE ParamID = " & bmBase.QuotStr(vsID)

        End If
        Dim pR As Recordset = mCnt.Execute(Me.SQL)
        If pR.EOF Then
            psParamValue = ""
            Return False
        End If
        ' Appending an empty string turns a database Null into an empty string, so a Null value
        ' also counts as not found.
        psParamValue = pR.Fields(0).Value & ""
        If psParamValue = "" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Tries an UPDATE first and inserts only when no row changed. Errors go to the handler at L1,
    ''' which logs the statement and resumes at the statement after the one that failed.
    ''' </summary>
    Public Function SetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        On Error GoTo L1
        SetParamValue = False
        If mCnt Is Nothing Then
            Return False
        End If

        Me.SQL = "Update xxPARAM "
        Me.SQL &= " Set ParamValue = " & bmBase.QuotStr(psParamValue)
        ' The update stamps UpdDate, while a newly inserted row gets FileDate instead. Both come
        ' from the provider's current-time expression.
        Me.SQL &= " , UpdDate = " & msGetDateString
        If mType = DBType.Postgres Then
            Me.SQL &= " WHERE upper(ParamID) = " & bmBase.QuotStr(psParamID.ToUpper())
        Else
            Me.SQL &= " WHERE ParamID = " & bmBase.QuotStr(psParamID)

        End If
        Dim RecAffected As Integer = 0
        mCnt.Execute(Me.SQL, RecAffected)
        ' Zero affected rows is taken to mean the ID is absent.
        If RecAffected < 1 Then
            Me.SQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) "
            Me.SQL &= " VALUES ( " & bmBase.QuotStr(psParamID)
            Me.SQL &= " , " & bmBase.QuotStr(psParamValue)
            Me.SQL &= " , " & msGetDateString & ")"
            mCnt.Execute(Me.SQL, RecAffected)
            If RecAffected < 1 Then Exit Function
        End If
        SetParamValue = True
L0:
        On Error Resume Next
        Return SetParamValue
L1:
        ErrorProc("SetParamValue:" & Me.SQL)
        Resume Next
        Return False
    End Function
    ''' <summary>
    ''' Reads the first xxCODE row that matches the type and code. It copies its Dscp, ProgCode and
    ''' Remark into the ByRef outputs, with Nulls turned into empty strings. It returns False
    ''' without touching the outputs when nothing matches.
    ''' </summary>
    Public Function GetCode(ByVal psCodeType As String, ByVal psCode As String,
                            Optional ByRef psDscp As String = "",
                            Optional ByRef psProgCode As String = "",
                            Optional ByRef psRemark As String = "") As Boolean

        If mCnt Is Nothing Then
            Return False
        End If
        Dim pRS As New Recordset


        Me.SQL = "Select *  from xxCODE "
        If mType = DBType.Postgres Then
            Me.SQL &= " WHERE upper(CodeType) = " & bmBase.QuotStr(psCodeType.ToUpper())
            Me.SQL &= "   AND upper(Code) = " & bmBase.QuotStr(psCode.ToUpper())

        Else
            Me.SQL &= " WHERE CodeType = " & bmBase.QuotStr(psCodeType)
            Me.SQL &= "   AND Code = " & bmBase.QuotStr(psCode)

        End If
        pRS = mCnt.Execute(Me.SQL)
        If pRS.EOF Then
            Return False
        Else
            psDscp = pRS.Fields("Dscp").Value & ""
            psProgCode = pRS.Fields("ProgCode").Value & ""
            psRemark = pRS.Fields("Remark").Value & ""
            Return True
        End If

    End Function
    ''' <summary>
    ''' Returns only the description; the other outputs of GetCode are left at their defaults.
    ''' </summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal psCode As String, ByRef psDscp As String) As Boolean

        If mCnt Is Nothing Then
            Return False
        End If
        Return GetCode(psCodeType, psCode, psDscp)

    End Function
    ''' <summary>
    ''' Reverse lookup from a description to its code. The type and description are always
    ''' uppercased. The column side is uppercased only for PostgreSQL, SQLite and Oracle, and other
    ''' providers rely on their own collation. It returns an empty string when nothing matches.
    ''' </summary>
    Public ReadOnly Property Code(ByVal psCodeType As String, ByVal psDscp As String) As String
        Get
            If mCnt Is Nothing Then
                Return ""
            End If

            Dim pRS As New Recordset
            Dim vsRet As String

            Me.SQL = "Select *  from xxCODE "
            If mType = DBType.Postgres OrElse mType = DBType.SQLite OrElse mType = DBType.Oracle Then
                Me.SQL &= " WHERE upper(CodeType) = " & bmBase.QuotStr(psCodeType.ToUpper())
                Me.SQL &= "   AND upper(Dscp) = " & bmBase.QuotStr(psDscp.ToUpper())
            Else
                Me.SQL &= " WHERE CodeType = " & bmBase.QuotStr(psCodeType.ToUpper())
                Me.SQL &= "   AND Dscp = " & bmBase.QuotStr(psDscp.ToUpper())
            End If
            pRS = mCnt.Execute(Me.SQL)
            If pRS.EOF Then
                Return ""
            Else
                vsRet = pRS.Fields("Code").Value & ""
                pRS.Close()

                Return vsRet
            End If

        End Get
    End Property

    ''' <summary>
    ''' Reading gives the description, or an empty string. Writing inserts a new xxCODE row when the
    ''' pair is absent, or else updates dscp on the row found by its rno key.
    ''' </summary>
    Public Property CodeDscp(ByVal psCodeType As String, ByVal psCode As String) As String
        Get
            Dim s As String = ""
            If Not Me.GetCodeDscp(psCodeType, psCode, s) Then s = ""
            Return s

        End Get
        Set(value As String)
            Dim pR As Recordset

            Dim vsSQL As String
            vsSQL = "select rno from xxcode "
            If mType = DBType.Postgres Then
                vsSQL &= " where upper(codetype) = " & bmBase.QuotStr(psCodeType.ToUpper())
                vsSQL &= "      and upper(code) = " & bmBase.QuotStr(psCode.ToUpper())
            Else

                vsSQL &= " where codetype = " & bmBase.QuotStr(psCodeType)
                vsSQL &= "      and code = " & bmBase.QuotStr(psCode)
            End If
            pR = mCnt.Execute(vsSQL)
            Dim viRNo As Integer

            If pR.EOF Then
                vsSQL = " insert into xxcode ( codetype , code ,dscp ,filedate ) values ("
                vsSQL &= bmBase.QuotStr(psCodeType) & ","
                vsSQL &= bmBase.QuotStr(psCode) & ","
                vsSQL &= bmBase.QuotStr(value) & ","
                vsSQL &= Me.GetDateString & ")"
                mCnt.Execute(vsSQL)
                Exit Property
            End If
            ' Only the first matching row's rno is updated, even if several rows share the type
            ' and code.
            viRNo = Val(pR.Fields(0).Value & "")

            vsSQL = "update xxcode set dscp = " & bmBase.QuotStr(value) & " where rno = " & viRNo
            mCnt.Execute(vsSQL)
        End Set
    End Property
    ''' <summary>
    ''' Returns only the ProgCode column through GetCode.
    ''' </summary>
    Public Function GetProgCode(ByVal psCodeType As String, ByVal psCode As String, ByRef psProgCode As String) As Boolean

        If mCnt Is Nothing Then
            Return False
        End If
        Return GetCode(psCodeType, psCode, , psProgCode)
    End Function
    ''' <summary>
    ''' Appends one xxAPLOG row holding the global user ID, the machine name, the program, today's
    ''' date as yyyyMMdd in ActionID, the message and the remark. It does nothing when there is no
    ''' connection.
    ''' </summary>
    Public Sub WriteAPLog(ByVal psProgID As String,
                           ByVal psActionIDRemark As String,
                          ByVal psLogMsg As String)

        If mCnt Is Nothing Then
            Exit Sub
        End If

        Dim vsActionID As String
        Try
            vsActionID = FormatFS(Today, "yyyyMMdd")
        Catch ex As Exception
            ' If formatting today's date fails, a fixed placeholder is stored so the insert can
            ' still go ahead.
            vsActionID = "YYYYMMDD"
        End Try
        Me.SQL = "INSERT INTO xxAPLOG ( "
        Me.SQL &= " UserID, "
        Me.SQL &= " LoginWS, "
        Me.SQL &= " ProgID, "
        Me.SQL &= " ActionID, "
        Me.SQL &= " LogMsg, "
        Me.SQL &= " Remark, "
        Me.SQL &= " FileDate "

        Me.SQL &= " ) VALUES ( "
        Me.SQL &= bmBase.QuotStr(gUserID) & ", "
        Me.SQL &= bmBase.QuotStr(My.Computer.Name) & ", "
        Me.SQL &= bmBase.QuotStr(psProgID) & ", "
        Me.SQL &= bmBase.QuotStr(vsActionID) & ", "
        Me.SQL &= bmBase.QuotStr(psLogMsg) & ", "
        Me.SQL &= bmBase.QuotStr(psActionIDRemark) & ", "
        Me.SQL &= msGetDateString & ") "

        mCnt.Execute(Me.SQL)

    End Sub

    ''' <summary>
    ''' Deletes every row whose key field equals psKey, with uppercasing for PostgreSQL. The table
    ''' and field names are inserted as raw text. It returns True even when no row matched, and
    ''' False after logging any error.
    ''' </summary>
    Public Function DelByKey(ByVal psTableName As String,
                                  ByVal psKeyField As String,
                                  ByVal psKey As String) As Boolean
        If mCnt Is Nothing Then
            Return False
        End If

        Me.SQL = "DELETE From " & psTableName
        If mType = DBType.Postgres Then
            Me.SQL &= " WHERE upper(" & psKeyField & ") = " & bmBase.QuotStr(psKey.ToUpper())
        Else
            Me.SQL &= " WHERE " & psKeyField & " = " & bmBase.QuotStr(psKey)

        End If
        Try
            mCnt.Execute(Me.SQL)
        Catch ex As Exception
            bmBase.WriteErr(ex, "DelByKey", Me.SQL)
            Return False
        End Try
        Return True


    End Function
    ''' <summary>
    ''' Deletes by the numeric rno column. As with DelByKey, True means the statement ran, not that
    ''' a row existed.
    ''' </summary>
    Public Function DelByRNo(ByVal psTableName As String,
                              ByVal piRNo As Long) As Boolean

        If mCnt Is Nothing Then
            Return False
        End If

        Me.SQL = "DELETE From " & psTableName
        Me.SQL &= " WHERE rno = " & piRNo

        Try
            mCnt.Execute(Me.SQL)
        Catch ex As Exception
            bmBase.WriteErr(ex, "DelByRNo", Me.SQL)
            Return False
        End Try
        Return True


    End Function
    ''' <summary>
    ''' Returns the recordset for one rno, which is empty when absent. It returns Nothing when there
    ''' is no connection or the query fails.
    ''' </summary>
    Public Function GetRecByRNo(ByVal psTableName As String,
                                 ByVal piRNo As Long) As Recordset
        If mCnt Is Nothing Then
            Return Nothing
        End If


        Me.SQL = "select *  From " & psTableName
        Me.SQL &= " WHERE rno = " & piRNo

        Try
            Return mCnt.Execute(Me.SQL)

        Catch ex As Exception
            bmBase.WriteErr(ex, "DelByRNo", Me.SQL)
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Runs the query through Execute and hands the result to FitsRS.WriteToFile with a comma
    ''' separator. An empty query or a query error returns False, and the error and SQL are logged.
    ''' </summary>
    Public Function WriteText(ByVal psSQL As String, ByVal psFileName As String, Optional pEncoding As Encoding = Nothing) As Boolean
        If psSQL.Trim = "" Then Return False
        Dim pFITS As FitsRS = Nothing
        Try
            pFITS = Execute(psSQL)
        Catch ex As Exception
            WriteErr(ex, "FitsConnection.WriteText")
            WriteLog(psSQL)
            Return False
        End Try
        WriteText = pFITS.WriteToFile(psFileName, pEncoding, "", False, True, ",")

    End Function

    ''' <summary>
    ''' Loads a comma-separated text file into a table with one INSERT per line. The first line
    ''' supplies the column list. pvRecCount counts data lines, and pvErrCount counts lines whose
    ''' insert failed. It returns True when the file was read through, even if some inserts failed.
    ''' </summary>
    Public Function LoadText(ByVal psFileName As String,
                              ByVal psTable As String,
                              ByRef pvRecCount As Integer,
                              ByRef pvErrCount As Integer,
                              Optional pEncoding As Encoding = Nothing) As Boolean
        Dim pR As StreamReader = Nothing
        ' Both counters are reset before the file check, so a missing file returns False with both
        ' at zero.
        pvErrCount = 0
        pvRecCount = 0
        If pEncoding Is Nothing Then pEncoding = Encoding.Default

        Dim vsFld As String = ""
        Dim vsData As String = ""
        If Not My.Computer.FileSystem.FileExists(psFileName) Then
            Return False
        End If
        Try

            pR = New StreamReader(psFileName, pEncoding)
            Dim sLine As String
            Dim aryFld, ary
            Dim vInt
            sLine = pR.ReadLine
            ' Header names are split on commas and unquoted, then joined back into the INSERT
            ' column list.
            aryFld = Split(sLine, ",")
            For vInt = 0 To UBound(aryFld)
                If vInt = 0 Then
                    vsFld = UnQuot(aryFld(0))
                Else
                    vsFld &= "," & UnQuot(aryFld(vInt))
                End If
            Next
            Do While Not pR.EndOfStream
                pvRecCount += 1
                sLine = pR.ReadLine
                ary = Split(sLine, ",")
                For vInt = 0 To UBound(ary)
                    If Len(ary(vInt)) < 1 Then
                        ary(vInt) = "NULL"
                    End If
                    If Left(ary(vInt), 1) = "#" Then
                        ary(vInt) = Replace(ary(vInt), "#", "'")
                    End If
                    If mType = DBType.SQLite Then
                        If Len(ary(vInt)) = 12 Or Len(ary(vInt)) = 21 Then

                        End If
                    End If
                    If vInt = 0 Then
                        vsData = ary(0)
                    Else
                        vsData &= "," & ary(vInt)
                    End If

                Next vInt
                vSQL = "INSERT INTO " & psTable & " ( " & vsFld & " )  Values ( " & vsData & " ) "
                ' When a line's field count differs from the header, the mismatch is logged and
                ' the raw line is used as the VALUES list, so the server reports the error.
                If UBound(ary) <> UBound(aryFld) Then
                    bmBase.WriteLog(bmBase._T("行號:") & pvRecCount & bmBase._T("欄位數不符,") & sLine)
                    vSQL = "INSERT INTO " & psTable & " ( " & vsFld & " )  Values ( " & sLine & " ) "
                End If
                ' A failed row is logged with its line, statement and message and then skipped, so
                ' one bad line does not stop the load.
                Try
                    mCnt.Execute(vSQL)
                Catch ex As Exception
                    bmBase.WriteLog(sLine)
                    bmBase.WriteLog(vSQL)
                    If ex.Message <> "" Then
                        bmBase.WriteLog(ex.Message)
                    End If
                    pvErrCount += 1
                End Try
            Loop
            pR.Close()
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.LoadText2DB")
            If Not pR Is Nothing Then
                pR.Close()
            End If
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Gets the next serial number for a code and prefix from the numbering routine suited to the
    ''' provider. It fills piNoNext with the number and psNoStr with the formatted string. For
    ''' Oracle and any other type, nothing is generated, yet True is returned with the outputs
    ''' untouched.
    ''' </summary>
    Public Function GetNextXXNo(ByVal psNoCode As String, ByVal psNoBy As String,
                               ByRef piNoNext As Integer, ByRef psNoStr As String) As Boolean

        If mCnt Is Nothing Then
            Return False
        End If

        Dim pRst As Recordset

        Select Case mType
            Case DBType.SQLite
                If Not getNoSQ3(psNoCode, psNoBy, piNoNext, psNoStr) Then Return False
            Case DBType.Access
                If Not getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr) Then Return False
            Case DBType.Postgres
                ' PostgreSQL numbering is done on the server by the getnonext function, which
                ' returns the number and the formatted string in columns pnonext and pnonextstr.
                Me.SQL = "Select * From getnonext( " &
                            bmBase.QuotStr(psNoCode) & ", " &
                            bmBase.QuotStr(psNoBy) & " )"
                pRst = mCnt.Execute(Me.SQL)
                If pRst.EOF Then
                    Return False
                End If

                piNoNext = Val(pRst.Fields("pnonext").Value & "")
                psNoStr = pRst.Fields("pnonextstr").Value & ""
            Case DBType.MSSQL
                If Not getNoNext(psNoCode, psNoBy, psNoStr, piNoNext) Then Return False
            Case Else
        End Select


        Return True
    End Function
    ''' <summary>
    ''' Numbering for SQLite uses the xxNO table. A missing code and prefix pair is created with
    ''' NoNext 2 and returns 1. An existing row returns its NoNext and increases the stored value by
    ''' one.
    ''' </summary>
    Private Function getNoSQ3(ByVal psNoCode As String,
                              ByVal psNoBy As String,
                              ByRef piNoNext As Long,
                              Optional ByRef psNoStr As String = "") As Boolean
        On Error GoTo L0
        getNoSQ3 = False

        Dim pRST As New Recordset
        Dim vsSQL As String

        vsSQL = "Select * From xxNO"
        vsSQL &= " Where NoCode = " & bmBase.QuotStr(psNoCode)
        vsSQL &= "   And NoBy = " & bmBase.QuotStr(psNoBy)

        pRST = mCnt.Execute(vsSQL)

        If pRST.EOF Then
            vsSQL = "Insert into xxNo (NoCode , NoBy, NoNext) values ("
            vsSQL &= bmBase.QuotStr(psNoCode) & " , "
            vsSQL &= bmBase.QuotStr(psNoBy) & " , 2 ) "
            piNoNext = 1
        Else
            piNoNext = Val(pRST.Fields("NoNext").Value)
            vsSQL = "Update xxNo Set NoNext = NoNext + 1 "
            vsSQL &= " Where NoCode = " & bmBase.QuotStr(psNoCode)
            vsSQL &= "   And NoBy = " & bmBase.QuotStr(psNoBy)
        End If

        mCnt.Execute(vsSQL)

        ' It uses the same threshold and format patterns as getNoMDB, so numbers up to 999 carry a
        ' dash and three digits.
        If piNoNext > 999 Then
            psNoStr = psNoBy & FormatFS(piNoNext, "0000")
        Else
            psNoStr = psNoBy & FormatFS(piNoNext, "-000")
        End If

        Return True

' Reached only through On Error, because the success path returns above it.
L0:
        bmBase.ErrorProc("getNoSQ3")
        Return False
    End Function
    ''' <summary>
    ''' Numbering for Access edits the xxNO row through a dynamic cursor with a pessimistic lock.
    ''' The row is locked while it is read and written back, and Update commits the change.
    ''' </summary>
    Private Function getNoMDB(ByVal psNoCode As String,
                              ByVal psNoBy As String,
                              ByRef piNoNext As Long,
                              Optional ByRef psNoStr As String = "") As Boolean
        Dim pR As New Recordset
        SQL = "Select * From xxNO"
        SQL &= " Where NoCode = " & bmBase.QuotStr(psNoCode)
        SQL &= "   And NoBy = " & bmBase.QuotStr(psNoBy)
        Try
            pR.Open(SQL, mCnt, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        Catch ex As Exception
            Return False
        End Try

        If pR.EOF Then
            pR.AddNew()
            pR.Fields("NoCode").Value = psNoCode
            pR.Fields("NoBy").Value = psNoBy
            pR.Fields("NoNext").Value = 2
            pR.Fields("FileDate").Value = Now()
            pR.Fields("UpdDate").Value = Now()

            piNoNext = 1
        Else
            pR.Fields("UpdDate").Value = Now()
            piNoNext = Val(pR.Fields("NoNext").Value & "")
            pR.Fields("NoNext").Value = piNoNext + 1
        End If
        Try
            pR.Update()
        Catch ex As Exception
            Return False
        End Try
        ' The prefix is followed by four digits from 1000 up, or by a dash and three zero-padded
        ' digits below that. For example, 42 gives prefix-042 and 1234 gives prefix1234.
        If piNoNext > 999 Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If
        Return True

    End Function

    ''' <summary>
    ''' Numbering for SQL Server calls the getNoNext stored procedure. Any error returns False
    ''' without changing the outputs.
    ''' </summary>
    Private Function getNoNext(ByVal psNoCode As String,
                               ByVal psNoBy As String,
                               ByRef psNoStr As String,
                               Optional ByRef piNoNext As Long = 0) As Boolean
        Dim pCmd As New Command

        Try
            With pCmd
                .ActiveConnection = mCnt
                .CommandText = "getNoNext"
                .CommandType = CommandTypeEnum.adCmdStoredProc
                'Command對象的某個方法(包括幾何屬性的返回)：
                '如果連接的提供者(Provider)可以提供這些元數據，不需要設定任何與該方法相關的参數，指令對象等將根據連接的衣柜(dataBase連接)相應設定。
                .Parameters.Refresh()
                ' After Refresh, index 0 holds the procedure's return value. The code code and
                ' prefix go to 1 and 2, and the results are read from output parameters 3 (number)
                ' and 4 (string).
                .Parameters(1).Value = psNoCode
                .Parameters(2).Value = psNoBy
                .Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                psNoStr = .Parameters(4).Value & ""
                piNoNext = ValFS(.Parameters(3).Value & "")

            End With
            pCmd = Nothing
            Return True
        Catch ex As Exception
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Probes with a query whose condition is always false, so no rows are fetched. Success means
    ''' the table exists, and any error returns False.
    ''' </summary>
    Public Function TableExists(ByVal psTableName As String) As Boolean
        Dim pRS As Recordset

        If mCnt Is Nothing Then
            Return False
        End If
        Dim vsTable As String = psTableName.Trim()
        If vsTable = "" Then
            Return False
        End If
        Try
            SQL = "select * from " & vsTable & " where 1 <> 1 "
            pRS = mCnt.Execute(SQL)
            pRS.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Uses the same always-false probe, selecting only the named column, so a missing column or
    ''' table returns False.
    ''' </summary>
    Public Function FieldExists(ByVal psTableName As String, ByVal psFieldName As String) As Boolean
        Dim pRS As Recordset

        If mCnt Is Nothing Then
            Return False
        End If
        Dim vsTable As String = psTableName.Trim()
        Dim vsField As String = psFieldName.Trim()
        If vsTable = "" OrElse vsField = "" Then
            Return False
        End If
        Try
            SQL = "select " & vsField & "  from " & vsTable & " where 1 <> 1 "
            pRS = mCnt.Execute(SQL)
            pRS.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs the provider's last-identity query on this connection. It must be called on the same
    ''' connection, right after the INSERT whose key is wanted, and it returns 0 when the query
    ''' yields no row.
    ''' </summary>
    Public Function GetNewRNo() As Long
        Dim pRST As Recordset
        pRST = mCnt.Execute(msGetNewRNo)
        If pRST.EOF Then
            Return 0
        Else
            Return ValFS(pRST.Fields(0).Value & "")
        End If
    End Function

    ''' <summary>
    ''' True when at least one row has psKey equal to the value. The table must have an rno column,
    ''' since that is the column selected.
    ''' </summary>
    Public Function DataExists(psTableName As String, psKey As String, psValue As String) As Boolean
        Dim vsSQL As String = "select rno from " & psTableName & " where " & psKey & "=" & bmBase.QuotStr(psValue)
        Dim pR As Recordset = mCnt.Execute(vsSQL)
        Return Not pR.EOF

    End Function
    ''' <summary>
    ''' Empties the table with TRUNCATE. Any error, including a provider that lacks the statement,
    ''' returns False.
    ''' </summary>
    Public Function Truncate(psTableName As String) As Boolean
        Try
            mCnt.Execute("truncate " & psTableName)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the schema rows by position, with column 2 as TABLE_NAME and column 3 as TABLE_TYPE.
    ''' It keeps only rows whose type is TABLE, so views and system tables are left out.
    ''' </summary>
    Public Function GetTableNames() As List(Of String)
        Dim p As Recordset
        p = mCnt.OpenSchema(SchemaEnum.adSchemaTables)

        Dim v As New List(Of String)
        Do While Not p.EOF
            Dim vsType = p.Fields(3).Value & ""
            Dim vsName = p.Fields(2).Value & ""
            If vsType = "TABLE" Then
                Call v.Add(vsName)
            End If
            p.MoveNext()
        Loop
        Return v
    End Function

End Class
