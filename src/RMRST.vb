' Builds an in-memory, read-only record set from one semicolon-separated string: the first segment
' holds tab-separated field names, a DBType_ segment holds per-column type codes, a RECORD_
' segment holds a count, and every other non-empty segment is a tab-separated row. One cursor
' selects the current row; Item, GetRecord and WriteToLine read the row under it, and WriteToFile
' exports from the cursor to the end. Field names resolve case-insensitively through a lowercase
' name-to-index table. Assigning KeyField builds a second map from key values to rows, which
' DataByKey uses. Option Compare Text makes the prefix, type-code and "rno" comparisons ignore
' case.
Option Compare Text

Imports System.Collections.Generic
Imports System.Text

'RecordSet类 - 独立的ADODB.RecordSet替代品
'用于帮助不能直接访问ADODB.dll的程序产生的RecordSet传递到utils.exe中来
'
'本类的RST标准字符串形式为：
'第一行是由各个field name组成，并由tab分隔
'如果第一条数据的第一个字符不是RECORD_的话，则从第二行开始为数据行
'数据行中某个位置上的记录需与相应field name对应
'如果第一条数据以"RECORD_"开始，后面的数字表示数据条数，第二行开始才能是数据行

Public Class RMRST
    Implements IRecordSetBase

    Private _recordSet As New List(Of Record)           '记录集
    ''' <summary>
    ''' Maps each lowercased field name to its column index; FieldCount, IndexOf, Item(name) and the
    ''' key map all depend on it.
    ''' </summary>
    Private _dict As New Dictionary(Of String, Int32)   '查找表
    Private _fieldNames() As String                     '字段列表
    ''' <summary>
    ''' One type per column, matched by position; columns past its end report Unknown.
    ''' </summary>
    Private _type As New List(Of FitsDataType)          '数据类型列表
    ''' <summary>
    ''' Set only from a RECORD_ segment or through RecordCount, never from the number of parsed
    ''' rows.
    ''' </summary>
    Private _count As Int32 = 0                         '记录条数
    ''' <summary>
    ''' Index of the current row; -1 means there is no current row, and that is exactly what EOF
    ''' reports.
    ''' </summary>
    Private _cursor As Int32 = -1                       'Cursor
    ''' <summary>
    ''' Maps a lowercased key-field value to the first row holding it; it stays empty until KeyField
    ''' names an existing column.
    ''' </summary>
    Private _dataMap As New Dictionary(Of String, Record)
    Private _keyField As String = ""
    Private _Message As String
    Private _ReturnCode As String

    Public Sub New()
        '默认构造函数
        _fieldNames = New String() {}
    End Sub

    Public Sub New(ByVal psData As String)
        '从给定的字符串构建一个RecordSet对象
        Dim at() As String = psData.Split(";"c)
        For i As System.Int32 = 0 To at.Length - 1
            Dim sLine As String = at(i)
            ' The first segment is always taken as the field names, even if it starts with DBType_
            ' or RECORD_.
            If i = 0 Then
                '第一行是field name
                SetField(sLine)
            ElseIf Left(sLine, 7) = "DBType_" Then
                ' Mid is 1-based, so position 8 drops the 7-character prefix, e.g. "RECORD_25"
                ' leaves "25" and the count becomes 25.
                sLine = Mid(sLine, 8)
                SetType(sLine)
            ElseIf Left(sLine, 7) = "RECORD_" Then
                sLine = Mid(sLine, 8)
                _count = Convert.ToInt32(bmBase.ValFS(sLine))
            ElseIf sLine <> "" Then
                '其它行是record
                _recordSet.Add(New Record(sLine))
            End If
        Next
        ' Start on the first row when there is one; otherwise the cursor stays -1 and EOF is true.
        If _recordSet.Count > 0 Then _cursor = 0
        ' No key field has been set during construction, so this returns without building
        ' anything; the map is built when KeyField is assigned.
        MakeDataMap()
    End Sub
    Public Property Message() As String
        Get
            Message = _Message
        End Get
        Set(ByVal Value As String)
            _Message = Value
        End Set
    End Property
    Public Property ReturnCode() As String
        Get
            ReturnCode = _ReturnCode
        End Get
        Set(ByVal Value As String)
            _ReturnCode = Value
        End Set
    End Property

    Public Property KeyField() As String
        '用该字段高速缓存数据
        Get
            KeyField = _keyField
        End Get
        Set(ByVal Value As String)
            ' A blank value leaves the previous key field and its map untouched.
            If Value.Trim() = "" Then Exit Property
            _keyField = Value.Trim()
            ' The map of an earlier key field is dropped. A name that is not a column is still
            ' stored but builds no map. Setting it before any fields are loaded never builds one.
            _dataMap.Clear()
            If _dict Is Nothing OrElse _dict.Count = 0 Then Exit Property
            If Not _dict.ContainsKey(_keyField.ToLower()) Then Exit Property
            MakeDataMap()
        End Set
    End Property
    Public Property RecordCount() As Int32
        Get
            ' The stored count can differ from the rows actually held; IsNull reflects the rows.
            RecordCount = _count
        End Get
        Set(ByVal Value As Int32)
            '默认的DB.Exec及DB.Execs中的返回记录条数
            _count = Value
        End Set
    End Property
    ''' <summary>
    ''' Finds the row whose key-field value matches psKey (trimmed, any case) and returns its
    ''' psFieldName column, independent of the cursor. A blank field name, missing map, unknown
    ''' field or unknown key each give "", the same as an empty cell.
    ''' </summary>
    Default Public ReadOnly Property DataByKey(ByVal psKey As String, ByVal psFieldName As String) As String
        Get
            psFieldName = Trim(psFieldName)
            If psFieldName = "" Then DataByKey = "" : Exit Property
            If _dataMap.Count = 0 Then DataByKey = "" : Exit Property
            psKey = Trim(psKey).ToLower()

            Dim idx As Int32 = 0
            '判断列名是否存在
            '大小写无所谓
            If Not _dict.ContainsKey(psFieldName.ToLower()) Then
                DataByKey = ""
                Exit Property
            Else
                idx = _dict(psFieldName.ToLower())
            End If
            '判断key是否存在
            '大小写无所谓
            If Not _dataMap.ContainsKey(psKey) Then
                DataByKey = ""
                Exit Property
            Else
                ' A row shorter than the column index yields "" from Record.
                DataByKey = _dataMap(psKey)(idx)
            End If
        End Get
    End Property
    Public ReadOnly Property FieldName(ByVal Index As Int32) As String Implements IRecordSetBase.FieldName
        Get
            If Index < 0 OrElse Index > _fieldNames.Length - 1 Then FieldName = "" : Exit Property
            FieldName = _fieldNames(Index)
        End Get
    End Property
    Public ReadOnly Property Item(ByVal Index As Int32) As String Implements IRecordSetBase.Item
        Get
            ' Reads from the row under the cursor; at EOF every column reads as "", and an index
            ' past the row's end also gives "".
            If _cursor < 0 OrElse _cursor > _recordSet.Count - 1 Then Item = "" : Exit Property
            Item = _recordSet(_cursor)(Index)
        End Get
    End Property
    Public ReadOnly Property Item(ByVal FieldName As String) As String Implements IRecordSetBase.Item
        Get
            ' The field name matches in any case but is not trimmed here, unlike IndexOf.
            If Not _dict.ContainsKey(FieldName.ToLower()) Then Item = "" : Exit Property
            Item = Me.Item(_dict(FieldName.ToLower()))

        End Get
    End Property
    Public ReadOnly Property EOF() As Boolean Implements IRecordSetBase.EOF
        Get
            ' The cursor is -1 both after MoveNext past the last row and after MovePrevious before
            ' the first, so EOF covers both ends.
            If _cursor >= 0 Then EOF = False : Exit Property
            EOF = True
        End Get
    End Property
    Public ReadOnly Property FieldCount() As Integer Implements IRecordSetBase.FieldCount
        Get
            ' SetField throws on a repeated name, so this always equals the number of header
            ' fields.
            FieldCount = _dict.Count
        End Get
    End Property
    Public ReadOnly Property DataType(ByVal Index As Int32) As FitsDataType Implements IRecordSetBase.DataType
        Get
            If Index < 0 OrElse Index > _type.Count - 1 Then DataType = FitsDataType.Unknown : Exit Property
            DataType = _type(Index)
        End Get
    End Property
    Public ReadOnly Property IndexOf(ByVal psFieldName As String) As Int32 Implements IRecordSetBase.IndexOf
        Get
            Dim key As String = psFieldName.Trim().ToLower()
            If Not _dict.ContainsKey(key) Then
                IndexOf = -1 '没有找到
            Else
                IndexOf = _dict(key)
            End If
        End Get
    End Property
    Public ReadOnly Property IsNull() As Boolean Implements IRecordSetBase.IsNull
        Get
            ' Depends on the rows held, not on RecordCount.
            If _recordSet.Count = 0 Then
                IsNull = True
            Else
                IsNull = False
            End If
        End Get
    End Property

    Public Function WriteToFile(
        ByVal psFileName As String,
        Optional ByVal psTableName As String = "",
        Optional ByVal pbAppend As Boolean = False,
        Optional ByVal pbQuot As Boolean = True,
        Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile

        Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)

    End Function

    ''' <summary>
    ''' Formats only the row under the cursor, joining its columns with psSeparator and skipping any
    ''' column named rno.
    ''' </summary>
    Public Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        If _recordSet.Count = 0 Then WriteToLine = "" : Exit Function
        Dim s As String = ""
        Dim dt As FitsDataType
        Dim x As String = ""
        For i As Int32 = 0 To FieldCount - 1
            dt = Me.DataType(i)
            x = Me.Item(i)
            If Me.FieldName(i).ToLower() = "rno" Then
                '排除rno
            Else

                ' Columns with no declared type report Unknown and are written unchanged.
                Select Case dt
                    Case FitsDataType.DateTime
                        ' An empty date becomes an unquoted NULL.
                        If x = "" Then
                            x = "NULL"
                        Else
                            ' Values longer than 10 characters keep their time of day in the
                            ' output.
                            If x.Length > 10 Then
                                x = bmBase.FormatFS(bmBase.CVDate(x), bmBase.gCalendar & " HH:mm:ss")
                            Else
                                x = bmBase.FormatFS(bmBase.CVDate(x), bmBase.gCalendar)
                            End If
                            If pbQuot Then x = bmBase.QuotStr(x, False)
                        End If
                    Case FitsDataType.Numeric
                        ' Numbers are normalised through ValFS and are never quoted.
                        x = CStr(bmBase.ValFS(x))
                    Case FitsDataType.Text
                        If pbQuot Then x = bmBase.QuotStr(x, False)
                End Select
                s = s & psSeparator & x
            End If
        Next

        ' Each column was prefixed with the separator, so the leading one is cut off, e.g.
        ' ",1,'a'" becomes "1,'a'".
        s = Mid(s, psSeparator.Length + 1)
        WriteToLine = s
    End Function
    Public Function WriteToCSV(
        ByVal psFileName As String,
        Optional ByVal psTableName As String = "",
        Optional ByVal pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV

        Return WriteToFile(psFileName, psTableName, pbAppend, True, ",")

    End Function
    Public Function WriteToFile( _
        ByVal psFileName As String, _
        ByVal pEncoding As Encoding, _
        Optional ByVal psTableName As String = "", _
        Optional ByVal pbAppend As Boolean = False, _
        Optional ByVal pbQuot As Boolean = True, _
        Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        ' With no rows, False is returned before anything is touched, so an existing file is not
        ' deleted.
        If IsNull Then Return False

        ' When not appending, the old file is removed first; if that fails, the error is logged
        ' and False is returned before any writing.
        If pbAppend = False AndAlso bmBase.FileExists(psFileName) Then
            Try
                My.Computer.FileSystem.DeleteFile(psFileName)
            Catch ex As Exception
                bmBase.WriteLog(bmBase._T("刪除檔案失敗:", "") & psFileName)
                Return False
            End Try
        End If

        Dim oWriter As IO.StreamWriter = Nothing
        Dim lbWritten As Boolean = False
        Try
            oWriter = New IO.StreamWriter(psFileName, pbAppend, If(pEncoding Is Nothing, System.Text.Encoding.Default, pEncoding))

            Dim sLine As String = ""

            ' An optional first line of "TABLECSV_" plus the trimmed table name comes before the
            ' header.
            If psTableName.Trim() <> "" Then
                sLine = "TABLECSV_" & psTableName.Trim()
                oWriter.WriteLine(sLine)
            End If
            sLine = ""
            For i As Int32 = 0 To Me.FieldCount - 1
                Dim fName As String = Me.FieldName(i)
                If fName.ToLower() = "rno" Then
                    '排除rno
                Else
                    sLine = sLine & psSeparator & fName
                End If
            Next
            ' Strips the leading separator in the same way as WriteToLine, e.g. fields id, rno,
            ' name give "id,name".
            sLine = Mid(sLine, psSeparator.Length + 1)

            oWriter.WriteLine(sLine)
            ' Rows are written from the current cursor, not from the first row, and the loop
            ' leaves the cursor at -1; call MoveFirst beforehand to export every row. If the
            ' cursor is already at EOF, only the header lines are written and True is returned.
            Do Until Me.EOF() = True
                sLine = WriteToLine(pbQuot, psSeparator)
                oWriter.WriteLine(sLine)
                Me.MoveNext()
            Loop
            lbWritten = True

        Catch ex As Exception
            ' Any write error is reported and False is returned; the writer is still closed below.
            bmBase.ErrorProc("RMRST.WriteToFile")
        End Try

        If oWriter Is Nothing = False Then
            oWriter.Close()
        End If
        Return lbWritten

    End Function
    Public Function GetRecord() As Dictionary(Of String, String)
        ' Returns Nothing when there is no current row or no rows at all.
        If EOF OrElse IsNull Then Return Nothing

        Dim dict As New Dictionary(Of String, String)
        For c As Int32 = 0 To FieldCount - 1
            Dim v As String = Me.Item(c)
            Dim k As String = Me.FieldName(c)
            ' Keys are lowercased field names, so callers must look them up in lowercase.
            dict.Add(k.ToLower(), v)
        Next

        Return dict
    End Function
    '制作查找表
    Private Sub MakeDataMap()
        '已创建记录集
        '已选择键值域
        '键值域已加入记录集
        If _dict.Count = 0 Then Exit Sub
        If _keyField = "" Then Exit Sub
        If Not _dict.ContainsKey(_keyField.ToLower()) Then Exit Sub

        ' A row too short for the key column contributes the key "".
        Dim idx As Int32 = _dict(_keyField.ToLower())
        For i As Int32 = 0 To _recordSet.Count - 1
            Dim key As String = _recordSet(i)(idx)
            ' Only the first row with a given key, compared in lowercase, is kept. Keys are not
            ' trimmed here, while DataByKey trims its argument.
            If Not _dataMap.ContainsKey(key.ToLower()) Then
                _dataMap.Add(key.ToLower(), _recordSet(i))
            End If
        Next
    End Sub
    Private Sub SetField(ByVal psLine As String)
        'Field
        _fieldNames = psLine.Split(vbTab)
        For x As Int32 = 0 To _fieldNames.Length - 1
            ' Dictionary.Add throws on a repeated name, including names that differ only in case,
            ' which makes the constructor fail.
            _dict.Add(_fieldNames(x).ToLower(), x)
        Next
    End Sub
    Private Sub SetType(ByVal psLine As String)
        Dim t() As String = psLine.Split(vbTab)
        ' A second DBType_ segment appends after the first, shifting nothing already stored.
        For i As Int32 = 0 To t.Length - 1
            Dim s As String = t(i)
            ' Option Compare Text makes "n" and "d" match as well; any other code, including an
            ' empty one, means Text.
            If s = "N" Then
                _type.Add(FitsDataType.Numeric)
            ElseIf s = "D" Then
                _type.Add(FitsDataType.DateTime)
            Else
                _type.Add(FitsDataType.Text)
            End If
        Next
    End Sub

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        _cursor -= 1
        ' From the first row this gives -1 (EOF), and further calls keep it at -1.
        If _cursor < 0 Then _cursor = -1
        MovePrevious = EOF
    End Function
    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        _cursor += 1
        ' Past the last row the cursor becomes -1; because -1 + 1 is 0, the next call restarts at
        ' the first row, e.g. with 2 rows: 0 → 1 → -1 → 0.
        If _cursor > _recordSet.Count - 1 Then _cursor = -1
        MoveNext = EOF
    End Function
    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        ' Returns False only when there are no rows; MoveLast follows the same rule.
        If _recordSet.Count = 0 Then MoveFirst = False : Exit Function
        _cursor = 0
        MoveFirst = True
    End Function
    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        If _recordSet.Count = 0 Then MoveLast = False : Exit Function
        _cursor = _recordSet.Count - 1
        MoveLast = True
    End Function

    ''' <summary>
    ''' Holds one row as its tab-separated values, in order. Split keeps empty cells, so "a", "",
    ''' "c" stay three cells.
    ''' </summary>
    Private Class Record
        Private _data As New List(Of String)

        Public Sub New(ByVal psRecord As String)
            Dim t As String() = psRecord.Split(vbTab)
            For i As Int32 = 0 To t.Length - 1
                _data.Add(t(i))
            Next
        End Sub

        ''' <summary>
        ''' Any index outside the row reads as "", so short rows read as empty in every caller.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal index As Int32) As String
            Get
                '兼容数组以0起始
                If index < 0 OrElse index > _data.Count - 1 Then Item = "" : Exit Property
                Item = _data(index)
            End Get
        End Property

    End Class
End Class
