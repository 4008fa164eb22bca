' Holds one table row as string values keyed by lowercased column name, plus a cached map of
' column types, and turns them into INSERT and UPDATE statements for ADODB.Connection,
' FitsConnection and RMDB connections. A row comes in through the recordset constructors, GetData
' or GetDataByRM, or one field at a time through Item and the named properties. The column types
' come from GetSchema, which reads an empty result set once and reuses it for the life of the
' instance. The SQL builders walk the schema rather than the data, so only columns the table
' reports are written. The record number is kept in the data under "rno": Save inserts when it is
' 0 and otherwise updates by it, and AddNew stores the new number back so that a second Save
' updates the same row.
Option Compare Text

Imports ADODB

Public Class FitsData
    ''' <summary>
    ''' Set by the constructor and copied by CopyItem; an empty name makes CreateInsertSQL return an
    ''' empty string and AddNew or Update return False without touching the database.
    ''' </summary>
    Private _tableName As String = ""
    ''' <summary>
    ''' Field values for the current row, keyed by lowercased column name; every value is a string,
    ''' and GetData stores database nulls as empty strings.
    ''' </summary>
    Private _data As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps each lowercased column name to its FitsDataType; GetSchema fills it once, Clear and
    ''' GetData leave it alone, and CopyItem does not copy it.
    ''' </summary>
    Private _schema As New Dictionary(Of String, FitsDataType)



    ''' <summary>
    ''' Starts an empty record; setting RNo to 0 stores "0" under "rno", so a later Save takes the
    ''' AddNew path.
    ''' </summary>
    Sub New(ByVal psTableName As String)
        _tableName = psTableName
        RNo = 0
    End Sub

    ''' <summary>
    ''' Loads column types up front; if the schema query fails the error is swallowed and the schema
    ''' stays empty, so a later save tries the query again.
    ''' </summary>
    Sub New(ByVal psTableName As String, ByRef pCnt As FitsConnection)
        _tableName = psTableName
        GetSchema(pCnt)
        RNo = 0
    End Sub


    Sub New(ByVal psTableName As String, ByRef pCnt As RMDB)
        _tableName = psTableName
        GetSchema(pCnt)
        RNo = 0
    End Sub

    ''' <summary>
    ''' Takes the values of the recordset's current row; RNo is not reset here, so it comes from the
    ''' row's rno column, or from an empty value if the row has none or the recordset is at EOF.
    ''' </summary>
    Sub New(ByVal psTableName As String, ByRef pRecordset As FitsRS)
        _tableName = psTableName
        GetData(pRecordset)
    End Sub

    ''' <summary>
    ''' ADORecordSet를 사용하는 코드를 위하여 유지함
    ''' </summary>
    Sub New(ByVal psTableName As String, ByRef pRecordset As ADODB.Recordset)
        ' Reads the row with the ADODB overload of GetData, which maps field types through
        ' GetFieldType.
        _tableName = psTableName
        GetData(pRecordset)
    End Sub

    ''' <summary>
    ''' Copies the table name and every field value into pTarget after emptying its data; pTarget
    ''' keeps its own schema, which its next save loads if it is still empty.
    ''' </summary>
    Public Sub CopyItem(pTarget As FitsData)
        pTarget._tableName = _tableName
        pTarget._data.Clear()
        For Each lskey As String In _data.Keys
            pTarget._data.Add(lskey, _data.Item(lskey))
        Next

    End Sub


    ''' <summary>
    ''' Normalises a date string by its length: more than 10 characters is formatted with gCalendar
    ''' plus the time, 8 to 10 characters with gCalendar alone, and anything shorter, including the
    ''' empty string from a null column, is returned unchanged. A 19-character timestamp therefore
    ''' keeps its time, while a 10-character value comes back as a date only.
    ''' </summary>
    Private Function FormatDate(psDate As String) As String
        Dim lsResult As String = psDate
        If lsResult.Length > 10 Then
            lsResult = FormatFS(CVDate(lsResult), gCalendar & " HH:mm:ss")
        ElseIf lsResult.Length >= 8 Then
            lsResult = FormatFS(CVDate(lsResult), gCalendar)
        End If
        FormatDate = lsResult
    End Function

    ''' <summary>
    ''' 인서트 문장을 만든다.
    ''' </summary>
    ''' <param name="pCnt">ADODB.Connection 타입</param>
    Public Function CreateInsertSQL(ByRef pCnt As ADODB.Connection) As String
        ' Any runtime error jumps to L1, which logs it and returns whatever lsResult holds;
        ' lsResult is only assigned at the end, so a failure partway through the build returns an
        ' empty string.
        On Error GoTo L1

        Dim lsResult As String = ""
        If _tableName = "" Then
        ElseIf pCnt Is Nothing Then
            'Nothing
        Else
            Dim lsField As String
            Dim lsValue As String

            ' Loads the column list only if it is still empty; if the schema query failed, the
            ' loop below adds nothing.
            GetSchema(pCnt)

            lsField = ""
            lsValue = ""
            ' Columns come from the schema, so data keys the table lacks are ignored, and schema
            ' columns with no data value are handled as empty, which gives NULL for dates.
            For Each lskey As String In _schema.Keys '변수모두설정
                If lskey = "" Then
                ElseIf lskey = "upddate" Or lskey = "rno" Then
                    'Nothing
                Else
                    Dim lsData As String
                    lsData = Me.Item(lskey)

                    Select Case _schema.Item(lskey)
                        Case FitsDataType.DateTime
                            ' filedate is stamped with the current time, whatever the data holds.
                            If lskey = "filedate" Then
                                lsData = QuotDate(bmBase.FormatFS(Now, gCalendar & " HH:mm:ss"), "")
                            ElseIf lsData = "" Then
                                lsData = "NULL"
                            Else
                                lsData = QuotDate(lsData, "")
                            End If
                        Case FitsDataType.Numeric
                            ' Numeric values go into the statement unquoted after ValFS.
                            lsData = ValFS(lsData)
                        Case FitsDataType.Text
                            lsData = QuotStr(lsData)
                        ' Unknown types, such as a boolean or binary column under GetFieldType,
                        ' are skipped completely: neither a column name nor a value is added,
                        ' which keeps the two lists aligned.
                        Case Else
                            Continue For
                    End Select

                    ' Commas are added only once a list is non-empty, so with columns a and b the
                    ' lists read "a,b" and the two values in the same order.
                    If lsField <> "" Then lsField = lsField & ","
                    If lsValue <> "" Then lsValue = lsValue & ","

                    lsField = lsField & lskey
                    lsValue = lsValue & lsData
                End If
            Next
            ' The values are concatenated into the text, so each one depends on QuotStr, QuotDate
            ' or ValFS for its formatting.
            lsResult = "INSERT INTO " & _tableName & " ( " & lsField & " ) " & "values (" & lsValue & ")"


        End If

' Resume point for both the normal path and the error path.
L0:
        '스키마 미설정에 의한 오류는 무시됨
        On Error Resume Next

        CreateInsertSQL = lsResult
        Exit Function
' Logs through ErrorProc, then returns to L0 with the current lsResult.
L1:
        ErrorProc("CreateInsertSQL")
        GoTo L0

        Resume Next
    End Function

    ''' <summary>
    ''' Builds and runs an INSERT over ADODB, then reads the new record number with the gGetNEWRNO
    ''' query. Unlike CreateInsertSQL, upddate is included and filedate takes gGetDate.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As ADODB.Connection) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsField As String = ""
        Dim lsValue As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String
                lsData = Me.Item(lskey)

                Select Case _schema.Item(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "filedate" Then
                            lsData = gGetDate
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsField <> "" Then lsField = lsField & ","
                If lsValue <> "" Then lsValue = lsValue & ","

                lsField = lsField & lskey
                lsValue = lsValue & lsData
            End If
        Next
        Dim lsSQL As String = "INSERT INTO " & _tableName & " ( " & lsField & " ) " & "values (" & lsValue & ")"

        ' A failed insert is logged with its SQL and reported as False, and RNo keeps its old
        ' value.
        Try
            pCnt.Execute(lsSQL)
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

        '데이터 입력후 신규 RNO를 읽는다
        Try
            ' The & "" turns a null first field into an empty string, which Val reads as 0.
            Dim lsNewRNo As String = pCnt.Execute(gGetNEWRNO).Fields(0).Value & "" '신규 레코드번호

            RNo = Val(lsNewRNo)
        Catch ex As Exception
            WriteErr(ex)
            ' The row was inserted, so True is still returned, but RNo becomes -1; because that is
            ' not 0, a later Save on this instance takes the Update path.
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same build as the ADODB overload, except that date values and the filedate stamp are
    ''' formatted by the connection, and the SQL is echoed to the console before it runs.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsField As String = ""
        Dim lsValue As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String
                lsData = Me.Item(lskey)

                Select Case _schema.Item(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "filedate" Then
                            lsData = pCnt.GetDateString
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = pCnt.QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsField <> "" Then lsField = lsField & ","
                If lsValue <> "" Then lsValue = lsValue & ","

                lsField = lsField & lskey
                lsValue = lsValue & lsData
            End If
        Next
        Dim lsSQL As String = "INSERT INTO " & _tableName & " ( " & lsField & " ) " & "values (" & lsValue & ")"
        Console.WriteLine(lsSQL)
        Try
            pCnt.Execute(lsSQL)
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

        '데이터 입력후 신규 RNO를 읽는다
        Try
            RNo = pCnt.GetNewRNo()
            ' When GetNewRNo yields 0, the number is taken from the table's largest rno instead.
            If RNo = 0 Then
                '위 함수로 얻지 못할 경우 직접 max 값을 구한다
                Dim lrsTemp As FitsRS = pCnt.Execute("select max(rno) as maxRNo from " & _tableName)
                RNo = lrsTemp("maxRNo")
            End If
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Differs from the FitsConnection AddNew in two ways: filedate is treated like any other date
    ''' column, so a value set through FileDate is written (an empty one gives NULL), and there is
    ''' no max(rno) fallback when GetNewRNo returns 0.
    ''' </summary>
    Public Function AddNew_KA(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsField As String = ""
        Dim lsValue As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String
                lsData = Me.Item(lskey)

                Select Case _schema.Item(lskey)
                    Case FitsDataType.DateTime
                        If lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = pCnt.QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsField <> "" Then lsField = lsField & ","
                If lsValue <> "" Then lsValue = lsValue & ","

                lsField = lsField & lskey
                lsValue = lsValue & lsData
            End If
        Next
        Dim lsSQL As String = "INSERT INTO " & _tableName & " ( " & lsField & " ) " & "values (" & lsValue & ")"
        Console.WriteLine(lsSQL)
        Try
            pCnt.Execute(lsSQL)
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

        '데이터 입력후 신규 RNO를 읽는다
        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' RMDB form; like CreateInsertSQL it leaves out upddate, and it stamps filedate with the
    ''' connection's date string.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As RMDB) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsField As String = ""
        Dim lsValue As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "upddate" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String = Me.Item(lskey)
                Select Case _schema.Item(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "filedate" Then
                            lsData = pCnt.GetDateString
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = pCnt.QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsField <> "" Then lsField = lsField & ","
                If lsValue <> "" Then lsValue = lsValue & ","

                lsField = lsField & lskey
                lsValue = lsValue & lsData
            End If
        Next
        Dim lsSQL As String = "INSERT INTO " & _tableName & " ( " & lsField & " ) " & "values (" & lsValue & ")"
        Try
            pCnt.Execute(lsSQL)
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

        '데이터 입력후 신규 RNO를 읽는다
        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Builds "update &lt;table&gt; set col=value,... where rno = RNo" over ADODB. filedate and rno
    ''' are never set, and upddate always gets gGetDate whatever the data holds; other columns come
    ''' from _data, and missing keys are treated as empty.
    ''' </summary>
    Public Function Update(ByRef pCnt As ADODB.Connection) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsSQL As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "filedate" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String = ""
                ' Reading _data directly matches Item here, because the schema keys are already
                ' lowercase.
                If _data.ContainsKey(lskey) Then
                    lsData = _data.Item(lskey)
                End If

                Select Case _schema.Item(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "upddate" Then
                            lsData = gGetDate
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsSQL <> "" Then lsSQL = lsSQL & ","
                lsSQL = lsSQL & lskey & "=" & lsData
            End If
        Next
        ' The row is selected only by RNo, so RNo must hold a number read from the database or set
        ' by AddNew.
        lsSQL = " update " & _tableName & " set " & lsSQL & " where rno = " & RNo

        Try
            ' With ADODB, Execute does not throw when no row matches, so True means only that the
            ' statement ran.
            pCnt.Execute(lsSQL)
            Return True
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

    End Function

    Public Function Update(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsSQL As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "filedate" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String = ""
                If _data.ContainsKey(lskey) Then
                    lsData = _data.Item(lskey)
                End If

                ' Me(lskey) is the Default DataType property, which returns the schema type rather
                ' than the field value; lskey comes from _schema, so this equals
                ' _schema.Item(lskey).
                Select Case Me(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "upddate" Then
                            lsData = pCnt.GetDateString
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = pCnt.QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsSQL <> "" Then lsSQL = lsSQL & ","
                lsSQL = lsSQL & lskey & "=" & lsData
            End If
        Next
        lsSQL = " update " & _tableName & " set " & lsSQL & " where rno = " & RNo

        Try
            pCnt.Execute(lsSQL)
            Return True
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

    End Function
    Public Function Update(ByRef pCnt As RMDB) As Boolean
        If _tableName = "" Then
            Return False
        ElseIf pCnt Is Nothing Then
            Return False
        End If

        GetSchema(pCnt)

        Dim lsSQL As String = ""
        For Each lskey As String In _schema.Keys '변수모두설정
            If lskey = "" OrElse lskey = "filedate" OrElse lskey = "rno" Then
                'Nothing
            Else
                Dim lsData As String = ""
                If _data.ContainsKey(lskey) Then
                    lsData = _data.Item(lskey)
                End If

                ' Same schema-type lookup through the Default property as in the FitsConnection
                ' Update.
                Select Case Me(lskey)
                    Case FitsDataType.DateTime
                        If lskey = "upddate" Then
                            lsData = pCnt.GetDateString
                        ElseIf lsData = "" Then
                            lsData = "NULL"
                        Else
                            lsData = pCnt.QuotDate(lsData)
                        End If
                    Case FitsDataType.Numeric
                        lsData = ValFS(lsData)
                    Case FitsDataType.Text
                        lsData = QuotStr(lsData)
                    Case Else
                        Continue For
                End Select

                If lsSQL <> "" Then lsSQL = lsSQL & ","
                lsSQL = lsSQL & lskey & "=" & lsData
            End If
        Next
        lsSQL = " update " & _tableName & " set " & lsSQL & " where rno = " & RNo

        Try
            pCnt.Execute(lsSQL)
            Return True
        Catch ex As Exception
            WriteErr(ex, lsSQL)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Chooses between insert and update by RNo: 0, as set by the plain constructors, inserts; any
    ''' other value, including -1 after a failed number lookup, updates by that number.
    ''' </summary>
    Public Function Save(ByRef pCnt As FitsConnection) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        Else
            Return Update(pCnt)
        End If
    End Function
    ''' <summary>
    ''' Same rule through RMDB; the ADODB.Connection overloads have no Save counterpart in this
    ''' class.
    ''' </summary>
    Public Function Save(ByRef pCnt As RMDB) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        Else
            Return Update(pCnt)
        End If
    End Function

    ''' <summary>
    ''' 이 클래스에서 사용하는 테이블명을 얻는다.
    ''' </summary>
    Public ReadOnly Property TableName As String
        Get
            TableName = _tableName
        End Get
    End Property

    ''' <summary>
    ''' Stored as text under "rno", so reading parses that string through ValFS and writing stores
    ''' CStr(value); GetData, GetDataByRM and Clear therefore change RNo as well.
    ''' </summary>
    Public Property RNo As Long
        Get
            RNo = Convert.ToInt64(ValFS(Me.Item("rno")))
        End Get
        Set(value As Long)
            Me.Item("rno") = CStr(value)
        End Set
    End Property

    Public Property Remark As String
        Get
            Remark = Me.Item("remark")
        End Get
        Set(value As String)
            Me.Item("remark") = value
        End Set
    End Property

    ''' <summary>
    ''' The AddNew overloads other than AddNew_KA, and CreateInsertSQL, overwrite filedate with the
    ''' current time, and Update never writes it, so a value set here reaches the database only
    ''' through AddNew_KA.
    ''' </summary>
    Public Property FileDate As String
        Set(value As String)
            Me.Item("filedate") = value
        End Set
        Get
            FileDate = Me.Item("filedate")
        End Get
    End Property

    ''' <summary>
    ''' Update always replaces upddate with the current time; the ADODB and FitsConnection AddNew
    ''' overloads and AddNew_KA insert a value set here, while the RMDB AddNew and CreateInsertSQL
    ''' leave it out.
    ''' </summary>
    Public Property UpdDate As String
        Set(value As String)
            Me.Item("upddate") = value
        End Set
        Get
            UpdDate = Me.Item("upddate")
        End Get
    End Property

    Public Property UserID As String
        Get
            UserID = Me.Item("userid")
        End Get
        Set(value As String)
            Me.Item("userid") = value
        End Set
    End Property


    ''' <summary>
    ''' Reduces an ADO column type to the three categories the SQL builders handle; any unlisted
    ''' type, such as adBoolean or the binary types, becomes Unknown and is left out of every INSERT
    ''' and UPDATE.
    ''' </summary>
    Private Function GetFieldType(piIndex As Integer, pRecordset As ADODB.Recordset) As FitsDataType
        Dim lType As FitsDataType

        Select Case pRecordset.Fields(piIndex).Type
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adFileTime
                lType = FitsDataType.DateTime
            Case ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adVarNumeric, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedBigInt
                lType = FitsDataType.Numeric
            Case ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar
                lType = FitsDataType.Text
            Case Else
                lType = FitsDataType.Unknown
        End Select
        GetFieldType = lType
    End Function


    Private Sub GetSchema(ByRef pCnt As ADODB.Connection)
        ' Any error, such as a missing table, is swallowed and leaves the schema empty, so the
        ' next call tries again.
        Try
            Dim lsSQL As String

            ' The always-false condition returns no rows but still carries the column names and
            ' types, which is all GetSchema needs.
            lsSQL = "select * from " & _tableName & "  where 1 <> 1 "
            GetSchema(pCnt.Execute(lsSQL))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetSchema(ByRef pCnt As RMDB)
        Try
            Dim lsSQL As String

            lsSQL = "select * from " & _tableName & "  where 1 <> 1 "
            Dim lrsTemp As RMRST = pCnt.Execute(lsSQL)
            GetSchema(lrsTemp)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub GetSchema(ByRef pCnt As FitsConnection)
        Try
            Dim lsSQL As String

            lsSQL = "select * from " & _tableName & "  where 1 <> 1 "
            ' The FitsConnection result is unwrapped to its ADODB recordset, so the ADO overload
            ' and its GetFieldType mapping are used.
            GetSchema(pCnt.Execute(lsSQL).ADORecordset)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetSchema(pRecordset As IRecordSetBase)
        ' Runs only while the schema is empty, so the first successful load is kept. A column name
        ' that repeats after lowercasing makes Add throw; the connection-level callers swallow
        ' that, and the entries already added stay, which blocks later reloads.
        If _schema.Count <= 0 Then
            Dim lsName As String
            Dim liDataTyp As FitsDataType

            _schema.Clear()
            For liLoop As Integer = 0 To pRecordset.FieldCount - 1
                lsName = pRecordset.FieldName(liLoop)
                ' The recordset reports the FitsDataType directly, so GetFieldType is not needed
                ' here.
                liDataTyp = pRecordset.DataType(liLoop)
                _schema.Add(lsName.ToLower, liDataTyp)
            Next
        End If
    End Sub

    Private Sub GetSchema(pRecordset As ADODB.Recordset)
        If _schema.Count <= 0 Then
            Dim lsName As String
            Dim liDataTyp As FitsDataType

            _schema.Clear()
            For liLoop As Integer = 0 To pRecordset.Fields.Count - 1
                lsName = pRecordset.Fields(liLoop).Name
                liDataTyp = GetFieldType(liLoop, pRecordset)
                _schema.Add(lsName.ToLower, liDataTyp)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Replaces all data with the recordset's current row; a Nothing or EOF recordset leaves the
    ''' data empty, which also drops rno. Nulls become empty strings through &amp; "", date columns
    ''' are normalised by FormatDate, and the schema is not touched.
    ''' </summary>
    Public Sub GetData(pRecordset As ADODB.Recordset)
        Dim lsName As String

        _data.Clear()

        If Not pRecordset Is Nothing Then
            If Not pRecordset.EOF Then
                For liLoop As Integer = 0 To pRecordset.Fields.Count - 1
                    lsName = pRecordset.Fields(liLoop).Name
                    Dim lsValue As String = pRecordset.Fields(liLoop).Value & ""

                    If GetFieldType(liLoop, pRecordset) = FitsDataType.DateTime Then
                        lsValue = FormatDate(lsValue)
                    End If

                    _data.Add(lsName.ToLower, lsValue)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the ADODB overload, with the field name, value and type taken from the
    ''' IRecordSetBase members.
    ''' </summary>
    Public Sub GetData(pRecordset As IRecordSetBase)
        Dim lsName As String

        _data.Clear()

        If Not pRecordset Is Nothing Then
            If Not pRecordset.EOF Then
                For liLoop As Integer = 0 To pRecordset.FieldCount - 1
                    lsName = pRecordset.FieldName(liLoop)
                    Dim lsValue As String = pRecordset.Item(liLoop)

                    If pRecordset.DataType(liLoop) = FitsDataType.DateTime Then
                        lsValue = FormatDate(lsValue)
                    End If

                    _data.Add(lsName.ToLower, lsValue)
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Empties the field values only; the table name and cached schema stay, and RNo then reads the
    ''' now-missing "rno" value.
    ''' </summary>
    Public Sub Clear()
        _data.Clear()
    End Sub

    ''' <summary>
    ''' Writes this record into one grid row, by default the last one, matching each named grid
    ''' column to the field of the same name regardless of case; columns with no matching field get
    ''' an empty string, and unnamed columns are skipped.
    ''' </summary>
    Public Sub FillToGrid(ByRef pGrid As FitsGrid, Optional piRow As Integer = -1)
        If pGrid Is Nothing Then Return

        Dim lsGridField As String

        If piRow < 0 Then piRow = pGrid.LastRow
        For liCLoop As Integer = 0 To pGrid.LastCol
            lsGridField = pGrid.ColumnName(liCLoop)

            If lsGridField Is Nothing OrElse lsGridField = "" Then
                Continue For
            End If

            pGrid.Item(piRow, liCLoop) = Me.Item(lsGridField)
        Next
    End Sub


    ''' <summary>
    ''' Because this is the Default property, Me(key) returns the column's schema type, not its
    ''' value; field values go through Item. Names not in the schema give Unknown.
    ''' </summary>
    Default Public ReadOnly Property DataType(psKey As String) As FitsDataType
        Get
            Dim lDataType As FitsDataType

            If _schema.ContainsKey(psKey.ToLower) Then
                lDataType = _schema.Item(psKey.ToLower)
            Else
                lDataType = FitsDataType.Unknown
            End If
            Return lDataType
        End Get

    End Property

    ''' <summary>
    ''' Case-insensitive access to field values through lowercased keys; reading a missing field
    ''' returns "", so missing and empty look the same, and writing adds the field when it is
    ''' absent.
    ''' </summary>
    Public Property Item(psKey As String) As String
        Get
            Dim lsKeyValue As String
            If _data.ContainsKey(psKey.ToLower) Then
                lsKeyValue = _data.Item(psKey.ToLower)
            Else
                lsKeyValue = ""
            End If
            Return lsKeyValue
        End Get
        Set(value As String)
            If _data.ContainsKey(psKey.ToLower) Then
                _data.Item(psKey.ToLower) = value
            Else
                _data.Add(psKey.ToLower, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adopts the dictionary from pRST.GetRecord as the data store, while Nothing returns False and
    ''' keeps the current data. The keys are used as supplied, without the lowercasing GetData
    ''' applies, whereas Item looks keys up in lower case.
    ''' </summary>
    Public Function GetDataByRM(pRST As RMRST) As Boolean
        Dim ldoData As Dictionary(Of String, String) = pRST.GetRecord
        If ldoData Is Nothing Then
            Return False
        Else
            _data = ldoData
            Return True
        End If


    End Function

End Class
