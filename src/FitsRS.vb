' Wraps an ADO Recordset so callers can read fields by index or by case-insensitive name as
' display-ready strings, move through rows, and export rows as delimited text. The constructor
' builds a lower-cased name-to-index map once, and name lookups go through IndexOf and then the
' index-based Item. WriteToFile writes an optional table marker line and a header of field names.
' It then calls WriteToLine and MoveNext in turn until EOF, so it uses up the cursor from wherever
' it stands. Moving first, last or back throws unless the wrapper was built with the client flag,
' and any field named rno is left out of exports.
Option Compare Text

Imports adodb

Public Class FitsRS
    Implements IRecordSetBase


    '**************************************************************************
    ' 檔名：clsFitsRs.vb
    ' 目的: 支援類似FoxPro Recordset的存取方式
    '       1. 使用欄位索引存取資料
    '       2. 使用ASC和DESC做資料排序
    '**************************************************************************

#Region "Class level declarations"

    ''' <summary>
    ''' When this is Nothing, IsNull is True and each accessor returns an empty default ("", 0, -1,
    ''' Unknown, EOF True) instead of failing.
    ''' </summary>
    Private _recordSet As Recordset = Nothing '由外部傳入的recordset
    Private _dict As New Dictionary(Of String, Integer) '記錄欄位名稱和Recordset索引值的對應
    Private _tableName As String = ""
    ''' <summary>
    ''' While False, MoveFirst, MoveLast and MovePrevious throw instead of moving the cursor.
    ''' </summary>
    Private mbClient As Boolean = False 'True:Client  False:Server
#End Region

#Region "Contructor"

    ' Constructor

    Sub New(ByVal pRS As Recordset, Optional ByVal psTableName As String = "", Optional ByVal pbClient As Boolean = False)
        _recordSet = pRS
        _dict.Clear()
        _tableName = psTableName
        mbClient = pbClient
        If IsNull() = False Then
            ' Names are stored lower-cased, so lookup by name ignores case. Of two fields whose
            ' names match ignoring case, lookup by name finds the first.
            For i As Integer = 0 To pRS.Fields.Count - 1
                '因為可能有重複的field name出現, ex. lot_rno 會出現兩次,
                '導致無法正常run  update sql,所以改用dictionary
                If Not _dict.ContainsKey(_recordSet.Fields(i).Name.ToLower()) Then _dict.Add(_recordSet.Fields(i).Name.ToLower(), i)
            Next
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Only -1, which IndexOf returns for an unknown name, and indexes past the last field are
    ''' range-checked here; both log and give "".
    ''' </summary>
    Public ReadOnly Property FieldName(ByVal piIndex As Integer) As String Implements IRecordSetBase.FieldName
        Get
            If Me.IsNull() Then
                Return ""
            End If

            If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
                WriteLog(_T("索引值超出範圍:") & piIndex)
                Return ""
            End If

            Return _recordSet.Fields(piIndex).Name
        End Get
    End Property


    Public ReadOnly Property FieldCount() As Integer Implements IRecordSetBase.FieldCount
        Get
            If Me.IsNull() Then
                Return 0
            End If
            Return _recordSet.Fields.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the field value as text, reformatted according to the type that GetFieldType maps it
    ''' to.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As String Implements IRecordSetBase.Item
        Get
            If Me.IsNull() Then
                Return ""
            End If
            If piIndex = -1 OrElse piIndex > _recordSet.Fields.Count - 1 Then
                WriteLog(_T("索引值超出範圍:") & piIndex)
                Return ""

            Else
                ' Appending "" turns a DBNull value into an empty string instead of failing.
                Dim lsValue As String = _recordSet.Fields(piIndex).Value & ""
                ' Text longer than 10 characters gets the gCalendar date pattern plus time, text
                ' of 8 to 10 characters gets the date alone, and anything shorter, including ""
                ' from DBNull, is left unchanged.
                If Me.GetFieldType(piIndex) = FitsDataType.DateTime Then
                    If lsValue.Length > 10 Then
                        lsValue = FormatFS(CVDate(lsValue), gCalendar & " HH:mm:ss")
                    ElseIf lsValue.Length >= 8 Then
                        lsValue = FormatFS(CVDate(lsValue), gCalendar)
                    End If
                End If
                If Me.GetFieldType(piIndex) = FitsDataType.Numeric Then
                    ' A value whose ValFS is 0 becomes "0", and a whole number is replaced by its
                    ' integer part, so trailing fractional zeros are dropped; a value with a real
                    ' fraction keeps its text as read.
                    If ValFS(lsValue) = 0 Then lsValue = "0" Else If ValFS(lsValue) = Int(lsValue) Then lsValue = Int(lsValue) & ""
                End If
                Return lsValue
            End If
        End Get
    End Property

    ''' <summary>
    ''' An unknown or blank name resolves to -1, which the index overload turns into "" and a log
    ''' line.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal psFieldName As String) As String Implements IRecordSetBase.Item
        Get
            Dim liIndex As Integer = Me.IndexOf(psFieldName)
            Return Me.Item(liIndex)
        End Get
    End Property

    Public ReadOnly Property DataType(ByVal piIndex As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            If Me.IsNull() Then
                Return FitsDataType.Unknown
            End If
            Return Me.GetFieldType(piIndex)
        End Get
    End Property

    ''' <summary>
    ''' Does not check IsNull itself, so callers must check before calling it; ADO types not listed
    ''' below map to Unknown, and Item returns those unformatted.
    ''' </summary>
    Private Function GetFieldType(ByVal piIndex As Integer) As FitsDataType
        Select Case _recordSet.Fields(piIndex).Type
            Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTime, DataTypeEnum.adDBTimeStamp, DataTypeEnum.adFileTime
                Return FitsDataType.DateTime
            Case DataTypeEnum.adBigInt, DataTypeEnum.adCurrency, DataTypeEnum.adDecimal _
                , DataTypeEnum.adDouble, DataTypeEnum.adInteger, DataTypeEnum.adNumeric _
                , DataTypeEnum.adSingle, DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt _
                , DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adUnsignedInt, DataTypeEnum.adUnsignedSmallInt _
                , DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adVarNumeric
                Return FitsDataType.Numeric
            Case DataTypeEnum.adChar, DataTypeEnum.adVarChar, DataTypeEnum.adLongVarChar _
                , DataTypeEnum.adWChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                Return FitsDataType.Text
            Case Else
                Return FitsDataType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Matches by lower-casing the argument, which is the same key form the constructor stored, so
    ''' "LOT_RNO" and "lot_rno" find the same index.
    ''' </summary>
    Public ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            If Me.IsNull() Then
                Return -1
            End If
            If psFieldName.Trim = "" Then
                Return -1
            Else
                If _dict.ContainsKey(psFieldName.ToLower()) = False Then
                    Return -1
                End If
                Return _dict(psFieldName.ToLower())
            End If
        End Get
    End Property
    ''' <summary>
    ''' Writes a log entry every time it finds no recordset, so each accessor called on an empty
    ''' wrapper adds a log line.
    ''' </summary>
    Public ReadOnly Property IsNull() As Boolean Implements IRecordSetBase.IsNull
        Get
            If _recordSet Is Nothing Then
                WriteLog(_T("底層物件ADO.Recordset不存在"))
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean Implements IRecordSetBase.EOF
        Get
            If Me.IsNull() Then
                Return True
            Else
                Return _recordSet.EOF
            End If
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            If Me.IsNull() Then
                Return True
            Else
                Return _recordSet.BOF
            End If
        End Get
    End Property
#End Region

#Region "Method"

    ''' <summary>
    ''' Returns True while a current row remains after the step, so a loop of the form Do ... Loop
    ''' While MoveNext() stops after the last row.
    ''' </summary>
    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        If _recordSet Is Nothing = False Then
            _recordSet.MoveNext()
            Return Not _recordSet.EOF
        Else
            Return False
        End If
    End Function

    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        If _recordSet Is Nothing = False Then
            ' A server-side recordset is treated as forward-only, so backward and jump moves are
            ' refused with an exception rather than passed to ADO.
            If Me.mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MoveLast功能"))
            Else
                _recordSet.MoveLast()
            End If
            Return Not _recordSet.EOF
        Else
            Return False
        End If
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        If _recordSet Is Nothing = False Then
            If Me.mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MoveFirst功能"))
            Else
                _recordSet.MoveFirst()
            End If
            Return Not _recordSet.BOF
        Else
            Return False
        End If
    End Function

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        If _recordSet Is Nothing = False Then
            If Me.mbClient = False Then
                Throw New Exception(_T("此RecordSet不支援MovePrevious功能"))
            Else
                _recordSet.MovePrevious()
            End If
            ' Returns False once the cursor steps before the first row.
            Return Not _recordSet.BOF
        Else
            Return False
        End If
    End Function

    Public Overloads Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "" _
            , Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True _
            , Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return Me.WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)
    End Function
    ''' <summary>
    ''' Builds the current row without advancing, and returns "" when there is no recordset or the
    ''' cursor is at EOF.
    ''' </summary>
    Public Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        If _recordSet Is Nothing OrElse _recordSet.EOF Then
            Return ""
        End If
        Dim lsLine As String = ""
        Dim liDataType As FitsDataType
        Dim lsValue As String = ""
        For i As Integer = 0 To Me.FieldCount - 1
            liDataType = Me.DataType(i)
            ' DateTime values come back from Item already formatted, and the DateTime branch below
            ' parses and formats them again with the same patterns.
            lsValue = Me.Item(i)
            If Me.FieldName(i).ToLower = "rno" Then Continue For
            Select Case liDataType
                Case FitsDataType.DateTime
                    ' An empty date is written as an unquoted NULL, even when pbQuot is True.
                    If lsValue = "" Then
                        lsValue = "NULL"
                    Else
                        If lsValue.Length > 10 Then
                            lsValue = FormatFS(CVDate(lsValue), gCalendar & " HH:mm:ss")
                        Else
                            lsValue = FormatFS(CVDate(lsValue), gCalendar)
                        End If
                        If pbQuot Then lsValue = QuotStr(lsValue)
                    End If
                Case FitsDataType.Numeric
                    ' Numbers are never quoted; types that map to Unknown keep Item's text and are
                    ' not quoted either.
                    lsValue = ValFS(lsValue)
                Case FitsDataType.Text
                    If pbQuot Then lsValue = QuotStr(lsValue)
            End Select
            lsLine &= psSeparator & lsValue
        Next
        ' Each value was prefixed with the separator, so Mid, which counts from 1, drops the
        ' leading one: with separator "; " and values a and b, "; a; b" becomes "a; b".
        lsLine = Mid(lsLine, psSeparator.Length + 1)
        Return lsLine
    End Function

    Public Overloads Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        ' Always quotes text and dates, separates with commas, and writes in the system default
        ' encoding.
        Return Me.WriteToFile(psFileName, psTableName, pbAppend, True, ",")
    End Function

    ''' <summary>
    ''' Exposes the wrapped recordset itself, so moving or closing it also changes what this wrapper
    ''' reads.
    ''' </summary>
    Public ReadOnly Property ADORecordset() As Recordset
        Get
            Return _recordSet
        End Get
    End Property

    ''' <summary>
    ''' Exceptions from ADO, such as closing a recordset that is already closed, are ignored.
    ''' </summary>
    Public Sub Close()
        Try
            If _recordSet Is Nothing = False Then
                _recordSet.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overloads Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding _
                , Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False _
                , Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        If Me.IsNull Then
            Return False
        End If
        ' When not appending, an existing file is deleted first; if deletion fails, the method
        ' logs and returns False before writing anything.
        If pbAppend = False Then
            If FileExists(psFileName) Then
                Try
                    My.Computer.FileSystem.DeleteFile(psFileName)
                Catch ex As Exception
                    WriteLog(_T("刪除檔案失敗:") & psFileName)
                    Return False
                End Try
            End If
        End If


        Dim lStreamWriter As System.IO.StreamWriter = Nothing
        Dim lbOK As Boolean = True

        Try
            ' A Nothing encoding falls back to the system default; pbAppend also decides whether
            ' the writer appends or creates the file.
            lStreamWriter = New System.IO.StreamWriter(psFileName, pbAppend, If(pEncoding, System.Text.Encoding.Default))
            Dim lsLine As String = ""

            ' A non-blank table name adds a marker line first, for example "orders" gives
            ' TABLECSV_orders.
            If psTableName.Trim <> "" Then
                lsLine = "TABLECSV_" & psTableName
                lStreamWriter.WriteLine(lsLine)
            End If

            lsLine = ""
            For i As Integer = 0 To Me.FieldCount - 1
                Dim lsFieldName As String = Me.FieldName(i)
                ' Skips rno exactly as WriteToLine does, so header columns line up with the data
                ' columns.
                If lsFieldName.ToLower = "rno" Then Continue For
                lsLine &= psSeparator & lsFieldName
            Next
            lsLine = Mid(lsLine, psSeparator.Length + 1)
            lStreamWriter.WriteLine(lsLine)
            ' Starts from the current row without rewinding and leaves the cursor at EOF, so a
            ' second export of the same server-side recordset writes only the header.
            Do Until Me.EOF
                lsLine = WriteToLine(pbQuot, psSeparator)
                lStreamWriter.WriteLine(lsLine)
                Me.MoveNext()
            Loop
        Catch ex As Exception
            Call ErrorProc("FitsRS.WriteToFile")
            lbOK = False
        End Try
        ' The writer is closed on both the success and failure paths, which releases the file
        ' handle.
        If lStreamWriter Is Nothing = False Then
            lStreamWriter.Close()
        End If
        Return lbOK
    End Function

#End Region
End Class
