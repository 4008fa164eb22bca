' Wraps a C1FlexGridClassic control so callers can reach cells, columns and styling by index or by
' column name. Most index-taking members check the index against the current row and column
' counts, and return a default value or do nothing when it is outside. Name-based overloads
' resolve the name through the default ColumnIndex property and then call the integer overloads,
' so those range checks also cover unknown names. Data comes in through FormatString, AddRow, the
' recordset and SQL loaders and CSV or Excel files, and goes out through Item, Value, the sum
' helpers, FillToFD and the save methods. A multi-select mode keeps its own dictionary of clicked
' rows, colors those rows and swaps several grid settings, then restores them when the mode is
' turned off; Option Compare Text makes this file's string comparisons, such as the empty-name
' checks and alignment prefixes, ignore case.
Option Compare Text
Imports System.Text
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1FlexGrid.Classic

Public Class FitsGrid
    ''' <summary>
    ''' The wrapped grid control that the properties and methods below delegate to; replacing it
    ''' through Grid makes later calls act on the new control.
    ''' </summary>
    Private _Grid As C1FlexGridClassic
    ''' <summary>
    ''' Backing flag for MultiSelectMode; it only records the last value set and does not change
    ''' grid behavior by itself.
    ''' </summary>
    Private mMultiSelectMode As Boolean = False
    ''' <summary>
    ''' Creates its own grid and puts the outline tree in column 0.
    ''' </summary>
    Sub New()
        Me._Grid = New C1FlexGridClassic
        Me._Grid.OutlineCol = 0
    End Sub
    ''' <summary>
    ''' Wraps the caller's control itself, so changes made here show on it; OutlineCol is reset to 0
    ''' just as in the parameterless constructor.
    ''' </summary>
    Sub New(ByRef pGrid As C1FlexGridClassic)
        Me._Grid = pGrid
        Me._Grid.OutlineCol = 0
    End Sub
    ''' <summary>
    ''' Setting this swaps the control without touching OutlineCol, the multi-select dictionary or a
    ''' Click handler attached by MultiSelectMode.
    ''' </summary>
    Public Property Grid() As C1FlexGridClassic
        Get
            Return Me._Grid
        End Get
        Set(ByVal value As C1FlexGridClassic)
            Me._Grid = value
        End Set
    End Property

    Public Property Cols() As Integer
        Get
            Return Me._Grid.Cols
        End Get
        Set(ByVal value As Integer)
            Me._Grid.Cols = value
        End Set
    End Property
    Public Property FixedCols() As Integer
        Get
            Return Me._Grid.FixedCols
        End Get
        Set(ByVal value As Integer)
            Me._Grid.FixedCols = value
        End Set
    End Property
    Public Property Rows() As Integer
        Get
            Return Me._Grid.Rows
        End Get
        Set(ByVal value As Integer)
            Me._Grid.Rows = value
        End Set
    End Property

    Public Property FixedRows() As Integer
        Get
            Return Me._Grid.FixedRows
        End Get
        Set(ByVal value As Integer)
            Me._Grid.FixedRows = value
        End Set
    End Property
    Public Property Col() As Integer
        Get
            Return Me._Grid.Col
        End Get
        Set(ByVal value As Integer)
            Me._Grid.Col = value
        End Set
    End Property
    ''' <summary>
    ''' Default property that looks up a column by its Name through the column collection.
    ''' Name-based overloads pass the result straight to the integer overloads, so a name with no
    ''' match ends up as a negative index that their range checks reject.
    ''' </summary>
    Default Public ReadOnly Property ColumnIndex(ByVal psColName As String) As Integer
        Get
            Return Me._Grid.ColumnCollection.IndexOf(psColName)
        End Get

    End Property


    Public Property Row() As Integer
        Get
            Return Me._Grid.Row
        End Get
        Set(ByVal value As Integer)
            Me._Grid.Row = value
        End Set
    End Property

    Public Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As String
        Get
            ' Out-of-range indexes read as an empty string instead of throwing; on a grid with no
            ' rows or columns this applies to every index, because LastRow or LastCol is then -1.
            If piCol < 0 OrElse piCol > Me.LastCol Then Return ""
            If piRow < 0 OrElse piRow > Me.LastRow Then Return ""
            ' The cell's stored object is converted to String on return.
            Return Me._Grid(piRow, piCol)
        End Get
        Set(ByVal value As String)
            ' Writes outside the grid are silently dropped; the recordset loaders rely on this to
            ' skip fields that have no matching column.
            If piCol < 0 OrElse piCol > Me.LastCol Then Exit Property
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            Me._Grid(piRow, piCol) = value
        End Set
    End Property

    Public Property Item(ByVal piRow As Integer, ByVal psColName As String) As String
        Get
            Return Me.Item(piRow, Me.ColumnIndex(psColName))
        End Get
        Set(value As String)
            Me.Item(piRow, Me.ColumnIndex(psColName)) = value
        End Set
    End Property

    Public Property Value(ByVal piRow As Integer, ByVal psColName As String) As Decimal
        Get
            Return Me.Value(piRow, Me.ColumnIndex(psColName))
        End Get
        Set(ByVal pValue As Decimal)
            Me.Value(piRow, Me.ColumnIndex(psColName)) = pValue
        End Set
    End Property
    Public Property Value(ByVal piRow As Integer, ByVal piCol As Integer) As Decimal
        Get
            If piCol < 0 OrElse piCol > Me.LastCol Then Return 0
            If piRow < 0 OrElse piRow > Me.LastRow Then Return 0
            ' Cell text is turned into a Decimal through ValFS; coordinates outside the grid read
            ' as 0.
            Return ValFS(Me._Grid(piRow, piCol))
        End Get
        Set(ByVal pValue As Decimal)
            If piCol < 0 OrElse piCol > Me.LastCol Then Exit Property
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            ' Stores the Decimal itself rather than formatted text, so Item later returns its
            ' default string form.
            Me._Grid(piRow, piCol) = pValue
        End Set
    End Property
    '"欄位1|欄位2|欄位3"
    Public Property FormatString As String
        Get
            ' Joins the captions of all columns, fixed ones included, with '|'. The alignment
            ' prefixes accepted by the setter are not reproduced, so a round trip keeps the
            ' captions but not the alignment.
            Dim lsString As String = ""
            For i As Integer = 0 To (Me._Grid.Cols - 1)
                If i > 0 Then
                    lsString = lsString & "|"
                End If
                lsString = lsString & Me._Grid.ColumnCollection(i).Caption
            Next
            Return lsString
        End Get
        Set(value As String)
            ' The header needs at least one row, and that first row is then made the single fixed
            ' row that shows the captions.
            If Me._Grid.Rows = 0 Then Me._Grid.Rows = 1
            Me._Grid.FixedRows = 1
            ' An empty string removes all columns but keeps the row settings just made.
            If value = "" Then
                Me._Grid.Cols = 0 : Exit Property
            End If
            ' Each '|' segment becomes one column, so the column count equals the segment count;
            ' 'Name|>Qty|^Flag' gives three columns.
            Dim ary As String() = value.Split("|")
            Me._Grid.Cols = ary.Length
            For i As Integer = 0 To (ary.Length - 1)
                ' A leading '<', '>' or '^' is stripped and sets left, right or centered
                ' alignment. Any other first character, or an empty segment, keeps the text as is
                ' and aligns left. For '>Qty' the caption becomes 'Qty', aligned right.
                Select Case Mid(ary(i), 1, 1)
                    Case "<"
                        ary(i) = Mid(ary(i), 2)
                        Me._Grid.ColumnCollection(i).TextAlign = TextAlignEnum.LeftCenter
                    Case ">"
                        ary(i) = Mid(ary(i), 2)
                        Me._Grid.ColumnCollection(i).TextAlign = TextAlignEnum.RightCenter
                    Case "^"
                        ary(i) = Mid(ary(i), 2)
                        Me._Grid.ColumnCollection(i).TextAlign = TextAlignEnum.CenterCenter
                    Case Else
                        Me._Grid.ColumnCollection(i).TextAlign = TextAlignEnum.LeftCenter

                End Select
                Me._Grid.ColumnCollection(i).Caption = ary(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Alignment of the column's fixed cells, set apart from ColAlign, which sets TextAlign;
    ''' invalid columns read as CenterCenter and writes to them are ignored.
    ''' </summary>
    Public Property FixedColAlign(ByVal piCol As Integer) As TextAlignEnum
        Get
            If piCol < 0 OrElse piCol > Me.LastCol Then Return TextAlignEnum.CenterCenter
            Return Me._Grid.ColumnCollection(piCol).TextAlignFixed
        End Get
        Set(value As TextAlignEnum)
            If piCol < 0 OrElse piCol > Me.LastCol Then Exit Property
            Me._Grid.ColumnCollection(piCol).TextAlignFixed = value
        End Set
    End Property
    Public Property FixedColAlign(ByVal psColName As String) As TextAlignEnum
        Get
            Return Me.FixedColAlign(Me.ColumnIndex(psColName))
        End Get
        Set(value As TextAlignEnum)
            Me.FixedColAlign(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    Public Property ColAlign(ByVal piCol As Integer) As TextAlignEnum
        Get
            ' Invalid columns read as GeneralCenter and writes to them are ignored; the check
            ' against Cols covers the same range as LastCol.
            If piCol >= Me._Grid.Cols OrElse piCol < 0 Then Return TextAlignEnum.GeneralCenter
            Return Me._Grid.ColumnCollection(piCol).TextAlign
        End Get
        Set(ByVal value As TextAlignEnum)
            If piCol < 0 OrElse piCol >= Me._Grid.Cols Then Exit Property
            Me._Grid.ColumnCollection(piCol).TextAlign = value
        End Set
    End Property
    Public Property ColAlign(ByVal psColName As String) As TextAlignEnum
        Get
            Return Me.ColAlign(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As TextAlignEnum)
            Me.ColAlign(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    Public Property ColWidth(ByVal piCol As Integer) As Integer
        Get
            ' Returns -1 for a column outside the grid, so callers can tell it apart from a real
            ' width.
            If piCol < 0 OrElse piCol >= Me._Grid.Cols Then Return -1
            Return Me._Grid.ColumnCollection(piCol).Width
        End Get
        Set(ByVal value As Integer)
            If piCol < 0 OrElse piCol >= Me._Grid.Cols Then Exit Property
            Me._Grid.ColumnCollection(piCol).Width = value
        End Set
    End Property
    Public Property ColWidth(ByVal psColName As String) As Integer
        Get
            Return Me.ColWidth(Me.ColumnIndex(psColName))
        End Get
        Set(ByVal value As Integer)
            Me.ColWidth(Me.ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Index of the last column, or -1 when there are none; the range checks throughout the class
    ''' compare against this.
    ''' </summary>
    Public ReadOnly Property LastCol() As Integer
        Get
            Return Me._Grid.Cols - 1
        End Get
    End Property
    Public ReadOnly Property LastRow() As Integer
        Get
            ' Index of the last row, or -1 on an empty grid, used as the upper bound by the row
            ' checks and default spans.
            Return Me._Grid.Rows - 1
        End Get
    End Property
    ''' <summary>
    ''' Resizes columns piColB through piColE to fit their content. An end of -1, or one past the
    ''' last column, is clamped to LastCol, so AutoSize() with no arguments covers every column from
    ''' 0.
    ''' </summary>
    Public Sub AutoSize(Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        If piColE = -1 Then piColE = LastCol
        If piColE > LastCol Then piColE = LastCol
        Me._Grid.AutoSize(piColB, piColE)
    End Sub
    ''' <summary>
    ''' Colors one row starting after the fixed columns, so row headers keep their color; the range
    ''' ends at the last column.
    ''' </summary>
    Public Sub SetRowBackColor(ByVal piRow As Integer, ByVal pColor As Color)

        Call SetRowBackColor(pColor, piRow, Me._Grid.FixedCols)
    End Sub
    Public Sub SetRowBackColor(ByVal pColor As Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        ' A negative or too large end column becomes LastCol and a negative start becomes 0; the
        ' row itself is not range-checked here. The Cell call colors the whole span in one step.
        If piColE > Me.LastCol OrElse piColE < 0 Then piColE = Me.LastCol
        If piColB < 0 Then piColB = 0
        Me._Grid.Cell(CellPropertySettings.flexcpBackColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    ''' <summary>
    ''' Colors one column from the first non-fixed row down, leaving its header cells unchanged.
    ''' </summary>
    Public Sub SetColBackColor(ByVal piCol As Integer, ByVal pColor As Color)
        Call SetColBackColor(pColor, piCol, Me._Grid.FixedRows)
    End Sub
    Public Sub SetColBackColor(ByVal pColor As Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        ' An invalid column stops the call. Otherwise the row span is clamped as for rows: with
        ' Rows=6 and FixedRows=1, the default span is rows 1 to 5.
        If piCol < 0 OrElse piCol > Me.LastCol Then Exit Sub
        If piRowE > Me.LastRow OrElse piRowE < 0 Then piRowE = Me.LastRow
        If piRowB < 0 Then piRowB = 0
        Me._Grid.Cell(CellPropertySettings.flexcpBackColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub

    Public Sub SetColBackColor(ByVal psColName As String, ByVal pColor As Color)
        Call SetColBackColor(Me.ColumnIndex(psColName), pColor)
    End Sub
    Public Sub SetColBackColor(ByVal pColor As Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        Call SetColBackColor(pColor, Me.ColumnIndex(psColName), piRowB, piRowE)
    End Sub

    ''' <summary>
    ''' Text-color counterpart of SetRowBackColor with the same defaults and clamping, using
    ''' flexcpForeColor.
    ''' </summary>
    Public Sub SetRowForeColor(ByVal piRow As Integer, ByVal pColor As Color)
        Call SetRowForeColor(pColor, piRow, Me._Grid.FixedCols)
    End Sub
    Public Sub SetRowForeColor(ByVal pColor As Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        If piColE > Me.LastCol OrElse piColE < 0 Then piColE = Me.LastCol
        If piColB < 0 Then piColB = 0
        Me._Grid.Cell(CellPropertySettings.flexcpForeColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    Public Sub SetColForeColor(ByVal piCol As Integer, ByVal pColor As Color)
        Call SetColForeColor(pColor, piCol, Me._Grid.FixedRows)
    End Sub
    ''' <summary>
    ''' Text-color counterpart of the column back-color overload: it rejects invalid columns and
    ''' clamps the row span the same way.
    ''' </summary>
    Public Sub SetColForeColor(ByVal pColor As Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        If piCol < 0 OrElse piCol > Me.LastCol Then Exit Sub
        If piRowE > Me.LastRow OrElse piRowE < 0 Then piRowE = Me.LastRow
        If piRowB < 0 Then piRowB = 0
        Me._Grid.Cell(CellPropertySettings.flexcpForeColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub
    Public Sub SetColForeColor(ByVal psColName As String, ByVal pColor As Color)
        Call SetColForeColor(Me.ColumnIndex(psColName), pColor)
    End Sub
    Public Sub SetColForeColor(ByVal pColor As Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        Call SetColForeColor(pColor, Me.ColumnIndex(psColName), piRowB, piRowE)
    End Sub
    ''' <summary>
    ''' Adds every cell of the column within the row span, each converted through ValFS. Default -1
    ''' bounds mean the first data row through the last row: with FixedRows=1 and Rows=4 the sum
    ''' covers rows 1, 2 and 3. A column outside the grid sums to 0.
    ''' </summary>
    Public Function SumColumn(ByVal pCol As Integer, Optional ByVal pRow1 As Integer = -1, Optional pRow2 As Integer = -1) As Decimal
        If pCol < 0 OrElse pCol > Me.LastCol Then Return 0
        If pRow1 = -1 Then pRow1 = Me._Grid.FixedRows
        If pRow2 = -1 Then pRow2 = Me.LastRow
        Dim ldTotalValue As Decimal = 0
        ' Explicit row bounds are used as given; when pRow1 is greater than pRow2 the loop does
        ' not run and 0 is returned.
        For i As Integer = pRow1 To pRow2
            ldTotalValue += ValFS(Me._Grid(i, pCol))
        Next
        Return ldTotalValue
    End Function
    Public Function SumColumn(ByVal psColName As String, Optional ByVal pRow1 As Integer = -1, Optional pRow2 As Integer = -1)
        Return Me.SumColumn(Me.ColumnIndex(psColName), pRow1, pRow2)
    End Function
    ''' <summary>
    ''' Unlike SumColumn, this relies on the grid's own Aggregate Sum instead of ValFS. Default -1
    ''' bounds span from the first non-fixed column to the last column.
    ''' </summary>
    Public Function SumRow(ByVal pRow As Integer, Optional ByVal pCol1 As Integer = -1, Optional pCol2 As Integer = -1)
        If pCol1 = -1 Then pCol1 = Me._Grid.FixedCols
        If pCol2 = -1 Then pCol2 = Me.LastCol
        Return Me._Grid.Aggregate(AggregateEnum.Sum, pRow, pCol1, pRow, pCol2)
    End Function

    Public Property Tag() As Object
        Get
            Return Me._Grid.Tag
        End Get
        Set(value As Object)
            Me._Grid.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' A row outside the grid gives an empty string; otherwise the grid's flexcpText value for the
    ''' span from column 0 to the last column is returned.
    ''' </summary>
    Public Function GetRowString(ByVal piRow As Integer) As String
        If piRow < 0 OrElse piRow > Me._Grid.Rows - 1 Then Return ""
        Return Me._Grid.Cell(CellPropertySettings.flexcpText, piRow, 0, piRow, Me._Grid.Cols - 1)
    End Function
    ''' <summary>
    ''' Appends a row through AddItem; the loaders in this class pass an empty string to get a blank
    ''' row, then fill it cell by cell with Item.
    ''' </summary>
    Public Sub AddRow(ByVal psRowString As String)
        Me._Grid.AddItem(psRowString)
    End Sub
    ''' <summary>
    ''' Inserts through AddItem at position piRow; with the default of 0 the new row takes index 0.
    ''' </summary>
    Public Sub InsertRow(ByVal psRowString As String, Optional ByVal piRow As Integer = 0)
        Me._Grid.AddItem(psRowString, piRow)
    End Sub
    ''' <summary>
    ''' Out-of-range rows are ignored; the check starts at 0, so fixed rows can be removed as well.
    ''' </summary>
    Public Sub RemoveRow(ByVal piRow As Integer)
        If piRow < 0 OrElse piRow > Me._Grid.Rows - 1 Then Exit Sub
        Me._Grid.RemoveItem(piRow)
    End Sub
    Public Function SaveToCSV(ByVal psFileName As String)
        ' Passes Encoding.Default, the platform's default text encoding, to the two-argument
        ' overload.
        Return Me.SaveToCSV(psFileName, System.Text.Encoding.Default)
    End Function

    Public Function SaveToCSV(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding) As Boolean
        ' An empty name is logged and reported as False before the grid is touched.
        If psFileName = "" Then
            WriteLog("SaveToCSV:" & _T("檔案名稱是空值", ""))
            Return False
        End If
        Try
            ' IncludeFixedCells writes header rows and fixed columns along with the data, which
            ' matches how LoadGrid reads files back; any exception is logged through WriteErr and
            ' reported as False.
            Me._Grid.SaveGrid(psFileName, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells, pEncoding)
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToCSV")
            Return False
        End Try
    End Function

    Public Function LoadGrid(ByVal psFileName As String) As Boolean
        Return Me.LoadGrid(psFileName, Encoding.Default)
    End Function

    Public Function LoadGrid(ByVal psFileName As String, ByVal pEncoding As Encoding) As Boolean
        ' The fixed row and column counts are saved first because clearing Rows and Cols to 0 and
        ' loading the file reset them; they are put back after the load.
        Dim liFixedCols As Integer = Me._Grid.FixedCols
        Dim liFixedRows As Integer = Me._Grid.FixedRows
        ' A missing file is logged and returns False with the grid untouched.
        If Not FileExists(psFileName) Then
            WriteLog("LoadGrid-" & _T("檔案不存在", "") & ":" & psFileName)
            Return False
        End If
        Try
            ' The grid is emptied before loading, so a load that throws after this point returns
            ' False with the old content already gone.
            Me._Grid.Rows = 0
            Me._Grid.Cols = 0
            ' Because fixed cells are included, the first rows and columns of the file fill the
            ' header positions again once the fixed counts are restored.
            Me._Grid.LoadGrid(psFileName, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells, pEncoding)
            Me._Grid.FixedRows = liFixedRows
            Me._Grid.FixedCols = liFixedCols
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadGrid")
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Turns an ADO field into cell text. Concatenating with an empty string makes a DBNull value
    ''' come out empty, numeric field types go through ValFS and come back as its result, and other
    ''' types keep their plain text.
    ''' </summary>
    Private Function GetValue(ByVal pField As ADODB.Field) As String
        Dim lsValue As String = pField.Value & ""
        With pField

            Select Case pField.Type
                Case ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSingle,
                     ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal,
                     ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt,
                     ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adNumeric
                    lsValue = ValFS(lsValue)
            End Select
        End With
        Return lsValue

    End Function
    ''' <summary>
    ''' Copies only the current record into one grid row and does not move the cursor; an EOF
    ''' recordset adds nothing. With piRow -1 a new row is appended and filled.
    ''' </summary>
    Public Sub LoadRowByRecordSet(ByVal pRS As RMRST, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        If pRS.EOF Then Exit Sub
        If piRow = -1 Then
            Me.AddRow("")
            piRow = Me.LastRow
        End If

        For col As Integer = 0 To pRS.FieldCount - 1
            ' Positional mode: field col goes to grid column col, and fields past the last column
            ' are dropped.
            If pbColName = False Then
                If col <= Me.LastCol Then
                    Me.Item(piRow, col) = pRS.Item(col)
                End If
            Else
                ' Name mode: each field goes to the column whose Name matches the field name;
                ' fields without such a column are dropped by Item's range check.
                Dim lsFieldName As String = pRS.FieldName(col)
                Me.Item(piRow, lsFieldName) = pRS.Item(col)
            End If
        Next
    End Sub
    Public Sub LoadRowByRecordSet(ByVal pRS As FitsRS, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Hands the wrapped ADORecordset to the overload matching its type, keeping the row and
        ' mapping arguments.
        Call LoadRowByRecordSet(pRS.ADORecordset, piRow, pbColName)
    End Sub

    ''' <summary>
    ''' Same mapping as the RMRST overload, but values pass through GetValue, so nulls become empty
    ''' and numeric types go through ValFS.
    ''' </summary>
    Public Sub LoadRowByRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        If pRS.EOF Then Exit Sub
        If piRow = -1 Then
            Me.AddRow("")
            piRow = Me.LastRow
        End If
        For col As Integer = 0 To pRS.Fields.Count - 1
            If pbColName = False Then
                If col <= Me.LastCol Then
                    Me.Item(piRow, col) = Me.GetValue(pRS.Fields(col))
                End If
            Else
                Dim lsFieldName As String = pRS.Fields(col).Name
                Me.Item(piRow, lsFieldName) = Me.GetValue(pRS.Fields(col))
            End If
        Next
    End Sub

    Public Sub LoadSQL(ByVal sql As String)
        ' Runs the SQL through goFC.Execute and loads the result positionally, which also sets the
        ' column names from the recordset.
        Dim loRS As FitsRS = goFC.Execute(sql, 0)
        Me.LoadRecordSet(loRS)

    End Sub
    Public Sub LoadRecordSet(ByVal pRS As FitsRS, Optional ByVal pbColName As Boolean = False)
        ' Passes the wrapped ADORecordset on with the same mapping flag.
        Call LoadRecordSet(pRS.ADORecordset, pbColName)
    End Sub

    Public Sub LoadRecordSet(ByVal pRS As IRecordSetBase, Optional ByVal pbColName As Boolean = False)
        ' Drops all data rows but keeps the fixed rows, and does so before the Nothing or EOF
        ' check, so an empty result still leaves only the headers. The recordset is read to EOF,
        ' so the caller's cursor ends there.
        Rows = FixedRows
        If pRS Is Nothing OrElse pRS.EOF Then Exit Sub
        ' In positional mode the first columns take their Name from pRS(col), so later name-based
        ' calls can find them; columns without a field keep their old names.
        If pbColName = False Then
            For col As Integer = 0 To pRS.FieldCount - 1
                If col <= Me.LastCol Then
                    Dim lsColName As String = pRS(col)
                    Me.ColumnName(col) = lsColName
                End If
            Next
        End If
        ' Each record appends a blank row and fills it before MoveNext, so LastRow is the row
        ' being filled.
        Do Until pRS.EOF
            Me.AddRow("")
            For col As Integer = 0 To pRS.FieldCount - 1
                Dim liCol As Integer = col
                ' In name mode pRS(col) is the key into the grid's column names; a key with no
                ' column gives a negative index and that field is skipped by Continue For.
                If pbColName = True Then
                    Dim lsColName As String = pRS(col)
                    liCol = Me.ColumnIndex(lsColName)
                End If
                If liCol < 0 Then Continue For
                ' Fields reported as FitsDataType.Numeric are stored as their ValFS result, others
                ' as the raw item; in positional mode, fields past the last column are dropped by
                ' Item's range check.
                If pRS.DataType(col) = FitsDataType.Numeric Then
                    Me.Item(LastRow, liCol) = ValFS(pRS.Item(col))
                Else
                    Me.Item(LastRow, liCol) = pRS.Item(col)
                End If
            Next
            pRS.MoveNext()
        Loop
    End Sub
    ''' <summary>
    ''' ADO version of the loader above: names come from Fields(col).Name and values from GetValue,
    ''' while the row clearing and both mappings follow the same rules.
    ''' </summary>
    Public Sub LoadRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal pbColName As Boolean = False)
        Rows = FixedRows
        If pRS Is Nothing OrElse pRS.EOF Then Exit Sub
        If pbColName = False Then
            For col As Integer = 0 To pRS.Fields.Count - 1
                If col <= Me.LastCol Then
                    Dim lsColName As String = pRS.Fields(col).Name
                    Me.ColumnName(col) = lsColName

                End If
            Next
        End If
        Do Until pRS.EOF
            Me.AddRow("")
            For col As Integer = 0 To pRS.Fields.Count - 1
                If pbColName = False Then
                    If col <= Me.LastCol Then
                        Me.Item(LastRow, col) = Me.GetValue(pRS.Fields(col))
                    End If
                Else
                    Dim lsFieldName As String = pRS.Fields(col).Name
                    Me.Item(Me.LastRow, lsFieldName) = Me.GetValue(pRS.Fields(col))
                End If
            Next
            pRS.MoveNext()
        Loop

    End Sub
    ''' <summary>
    ''' Writes the grid, fixed cells included, to an Excel file, and uses the sheet-name overload
    ''' only when a name is given. An empty file name and an exception both give False after
    ''' logging.
    ''' </summary>
    Public Function SaveToExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        If psFileName = "" Then
            WriteLog("SaveToExcel:" & _T("檔案名稱是空的", ""))
            Return False
        End If
        Try
            If psSheetName = "" Then
                Me._Grid.SaveExcel(psFileName, FileFlags.IncludeFixedCells)
            Else
                Me._Grid.SaveExcel(psFileName, psSheetName, FileFlags.IncludeFixedCells)
            End If
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToExcel")
            Return False
        End Try
    End Function

    Public Function LoadExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        ' A missing file is logged and returns False before any grid is created.
        If Not FileExists(psFileName) Then
            WriteLog("LoadExcel-" & _T("檔案不存在", "") & ":" & psFileName)
            Return False
        End If
        Dim lsFormatString As String = Me.FormatString
        Try
            ' The workbook is read into a separate grid first, so a load that throws leaves this
            ' grid unchanged and returns False.
            Dim tempGrid As New C1FlexGridClassic
            If psSheetName = "" Then
                tempGrid.LoadExcel(psFileName, FileFlags.IncludeFixedCells)
            Else
                tempGrid.LoadExcel(psFileName, psSheetName, FileFlags.IncludeFixedCells)
            End If
            ' This grid takes the loaded size and receives cell values one by one from row 0, so
            ' header captions are overwritten by the sheet's first rows; only values are copied,
            ' not column names or styles.
            Me._Grid.Rows = tempGrid.Rows
            Me._Grid.Cols = tempGrid.Cols
            For i As Integer = 0 To tempGrid.Rows - 1
                For j As Integer = 0 To tempGrid.Cols - 1
                    Me._Grid(i, j) = tempGrid(i, j)
                Next
            Next
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadExcel")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The column key used by all name-based overloads; it reads as empty and ignores writes
    ''' outside the grid.
    ''' </summary>
    Public Property ColumnName(ByVal piCol As Integer) As String
        Get
            If piCol < 0 OrElse piCol > Me._Grid.Cols - 1 Then Return ""
            Return Me._Grid.ColumnCollection(piCol).Name
        End Get
        Set(ByVal value As String)
            If piCol < 0 OrElse piCol > Me._Grid.Cols - 1 Then Exit Property
            Me._Grid.ColumnCollection(piCol).Name = value
        End Set
    End Property

    ''' <summary>
    ''' The getter joins each column's Name with '|'. The setter assigns names by position: 'id|qty'
    ''' on a three-column grid renames columns 0 and 1 and leaves column 2 unchanged, and segments
    ''' past the last column are ignored.
    ''' </summary>
    Public Property ColNames() As String
        Get
            Dim lsString As String = ""
            For i As Integer = 0 To (Me._Grid.Cols - 1)
                If i > 0 Then
                    lsString = lsString & "|"
                End If
                lsString = lsString & Me._Grid.ColumnCollection(i).Name
            Next
            Return lsString
        End Get
        Set(value As String)
            Dim ary As String() = value.Split("|")
            For i As Integer = 0 To (ary.Length - 1)
                If i >= 0 AndAlso i <= Me.LastCol Then
                    Me._Grid.ColumnCollection(i).Name = ary(i)
                End If
            Next
        End Set
    End Property
    Public Property ExtendLastCol As Boolean
        Get
            Return Me._Grid.ExtendLastCol
        End Get
        Set(value As Boolean)
            Me._Grid.ExtendLastCol = value
        End Set
    End Property


    Public Property SelectionMode() As C1.Win.C1FlexGrid.Classic.SelModeSettings
        Get
            Return Me._Grid.SelectionMode
        End Get
        Set(value As C1.Win.C1FlexGrid.Classic.SelModeSettings)
            Me._Grid.SelectionMode = value
        End Set
    End Property

    Public Property Editable() As C1.Win.C1FlexGrid.Classic.EditableSettings
        Get
            Return Me._Grid.Editable
        End Get
        Set(value As C1.Win.C1FlexGrid.Classic.EditableSettings)
            Me._Grid.Editable = value
        End Set
    End Property
    Public Property ExplorerBar() As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings
        Get
            Return Me._Grid.ExplorerBar
        End Get
        Set(value As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings)
            Me._Grid.ExplorerBar = value
        End Set
    End Property
    ''' <summary>
    ''' Invalid columns report False, and writes to them are ignored.
    ''' </summary>
    Public Property ColHidden(ByVal piCol As Integer) As Boolean
        Get
            If piCol < 0 OrElse piCol > Me.LastCol Then Return False
            Return Me._Grid.ColHidden(piCol)
        End Get
        Set(value As Boolean)
            If piCol < 0 OrElse piCol > Me.LastCol Then Exit Property
            Me._Grid.ColHidden(piCol) = value
        End Set
    End Property
    Public Property ColHidden(ByVal psColName As String) As Boolean
        Get
            Return Me.ColHidden(Me.ColumnIndex(psColName))
        End Get
        Set(value As Boolean)
            Me.ColHidden(Me.ColumnIndex(psColName)) = value
        End Set
    End Property

    Public Property RowHidden(ByVal piRow As Integer) As Boolean
        Get
            ' The range starts at FixedRows, so header rows report False and cannot be hidden
            ' through this property.
            If piRow < Me._Grid.FixedRows OrElse piRow >= Me._Grid.Rows Then Return False
            Return Me._Grid.RowHidden(piRow)
        End Get
        Set(value As Boolean)
            If piRow < Me._Grid.FixedRows OrElse piRow >= Me._Grid.Rows Then Exit Property
            Me._Grid.RowHidden(piRow) = value
        End Set
    End Property

    Public Property ColData(ByVal piCol As Integer) As String
        Get
            If piCol < 0 OrElse piCol > Me.LastCol Then Return ""
            ' Concatenating with an empty string turns an unset value into an empty string.
            Return Me._Grid.ColData(piCol) & ""
        End Get
        Set(value As String)
            If piCol < 0 OrElse piCol > Me.LastCol Then Exit Property
            Me._Grid.ColData(piCol) = value
        End Set
    End Property
    Public Property ColData(ByVal psColName As String) As String
        Get
            Return Me.ColData(Me.ColumnIndex(psColName))
        End Get
        Set(value As String)
            Me.ColData(Me.ColumnIndex(psColName)) = value
        End Set
    End Property

    Public Property RowData(ByVal piRow As Integer) As Object
        Get
            ' Out-of-range rows read as an empty string even though the property type is Object.
            If piRow < 0 OrElse piRow > Me.LastRow Then Return ""
            Return Me._Grid.RowData(piRow)
        End Get
        Set(value As Object)
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            Me._Grid.RowData(piRow) = value
        End Set
    End Property

    Public Property RowHeight(ByVal piRow As Integer) As Integer
        Get
            ' Out-of-range rows read as height 0, and writes to them are ignored.
            If piRow < 0 OrElse piRow > Me.LastRow Then Return 0
            Return Me._Grid.RowHeight(piRow)
        End Get
        Set(value As Integer)
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            Me._Grid.RowHeight(piRow) = value
        End Set
    End Property

    Public ReadOnly Property IsSelectedRow(ByVal piRow As Integer) As Boolean
        Get
            ' In free and by-row selection only the current row counts as selected, list-box mode
            ' asks the grid per row, and other modes report False. The multi-select dictionary is
            ' not consulted; clicked rows are listed by MultiSelectedList.
            If piRow < 0 OrElse piRow > Me.LastRow Then Return False
            Select Case SelectionMode
                Case SelModeSettings.flexSelectionFree, SelModeSettings.flexSelectionByRow
                    If piRow = Row Then
                        Return True
                    Else
                        Return False
                    End If
                Case SelModeSettings.flexSelectionListBox
                    Return Me._Grid.IsSelected(piRow)
                Case Else
                    Return False
            End Select
        End Get
    End Property
    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal psColName As String) As Integer
        ' An unknown column name returns -1 without searching; otherwise the grid's FindRow
        ' searches that column from row piRow.
        Dim liCol As Integer = Me.ColumnIndex(psColName)
        If liCol < 0 Then Return -1
        Return Me._Grid.FindRow(psItem, piRow, liCol)
    End Function

    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal piCol As Integer) As Integer
        Return Me._Grid.FindRow(psItem, piRow, piCol)
    End Function
    Public Property OutlineBar() As C1.Win.C1FlexGrid.Classic.OutlineBarSettings
        Get
            Return Me._Grid.OutlineBar
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.OutlineBarSettings)
            Me._Grid.OutlineBar = value
        End Set
    End Property
    Public Property MergeCells() As C1.Win.C1FlexGrid.Classic.MergeSettings
        Get
            Return Me._Grid.MergeCells
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.Classic.MergeSettings)
            Me._Grid.MergeCells = value
        End Set
    End Property
    Public Property IsSubtotal(ByVal piRow) As Boolean
        Get
            ' Out-of-range rows read as False, and writes to them are ignored.
            If piRow < 0 OrElse piRow > Me.LastRow Then Return False
            Return Me._Grid.IsSubtotal(piRow)
        End Get
        Set(ByVal value As Boolean)
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            Me._Grid.IsSubtotal(piRow) = value
        End Set
    End Property
    Public WriteOnly Property Outline As Integer
        Set(ByVal value As Integer)
            ' Write-only: passes the level to the grid's Outline method.
            Me._Grid.Outline(value)
        End Set
    End Property
    Public Property IsCollapsed(ByVal piRow As Integer) As Boolean
        Get
            ' No range check is made here, unlike most row properties in this class.
            Return Me._Grid.IsCollapsed(piRow)
        End Get
        Set(value As Boolean)
            Me._Grid.IsCollapsed(piRow) = value
        End Set
    End Property
    Public Property OutlineCol() As Integer
        Get
            Return Me._Grid.OutlineCol
        End Get
        Set(ByVal value As Integer)
            Me._Grid.OutlineCol = value
        End Set
    End Property
    Public Property EditText() As String
        Get
            Return Me._Grid.EditText
        End Get
        Set(ByVal value As String)
            Me._Grid.EditText = value
        End Set
    End Property
    Public Property TopRow() As Integer
        Get
            Return Me._Grid.TopRow
        End Get
        Set(ByVal value As Integer)
            Me._Grid.TopRow = value
        End Set
    End Property
    Public Sub RemoveCol(ByVal piCol As Integer)
        ' Out-of-range columns are ignored; after a removal, later columns move down one index.
        If piCol < 0 OrElse piCol > Me.LastCol Then Exit Sub
        Me._Grid.ColumnCollection.Remove(piCol)
    End Sub
    Public ReadOnly Property SelectedRows() As Integer
        Get
            Return Me._Grid.SelectedRows
        End Get
    End Property
    Public ReadOnly Property IsSelected(ByVal piRow As Integer) As Integer
        Get
            Return Me._Grid.IsSelected(piRow)
        End Get
    End Property
    Public Sub LoadFG(ByRef pRS As IRecordSetBase)
        ' Rebuilds the grid from a recordset: one column per field, one fixed header row, no fixed
        ' columns, then one appended row per record until EOF. Nothing changes when the recordset
        ' or the grid is Nothing. Names come from pRS(i) and values from pRS.Item(i), with no
        ' numeric conversion.
        If Not pRS Is Nothing AndAlso Not Me._Grid Is Nothing Then
            Me.Cols = pRS.FieldCount
            ' Setting Rows to 1 drops all earlier data, so only the header row remains before
            ' records are appended.
            Me.Rows = 1
            Me.FixedCols = 0
            Me.FixedRows = 1
            For i As Integer = 0 To pRS.FieldCount - 1
                Me.ColumnName(i) = pRS(i)
            Next
            Do Until pRS.EOF
                Me.AddRow("")
                For i As Integer = 0 To pRS.FieldCount - 1
                    Me.Item(Me.LastRow, i) = pRS.Item(i)
                Next
                pRS.MoveNext()
            Loop
        End If

    End Sub
    Public Sub LoadFG(ByVal psSQL As String)
        ' Same rebuild for the result of goFC.Execute, with names taken from FieldName and values
        ' from the default indexer.
        Dim loRS As FitsRS = goFC.Execute(psSQL, 0)
        If Not loRS Is Nothing AndAlso Not Me._Grid Is Nothing Then
            Me.Cols = loRS.FieldCount
            Me.Rows = 1
            Me.FixedCols = 0
            Me.FixedRows = 1
            For i As Integer = 0 To loRS.FieldCount - 1
                Me.ColumnName(i) = loRS.FieldName(i)
            Next
            Do Until loRS.EOF
                Me.AddRow("")
                For i As Integer = 0 To loRS.FieldCount - 1
                    Me.Item(Me.LastRow, i) = loRS(i)
                Next
                loRS.MoveNext()
            Loop
        End If
    End Sub
    Public Sub FillToFD(ByRef pData As FitsData, ByVal piRow As Integer)
        ' Clears pData, then stores each column's text from the given row under the column's
        ' lowercased Name: a column 'Qty' holding '5' becomes key 'qty' with value '5'. A row
        ' outside the grid stores an empty string under every key, through Item.
        pData.Clear()
        For i As Integer = 0 To Me.LastCol
            Dim lsColumnName As String = Me.ColumnName(i)
            Dim lsValue As String = Me.Item(piRow, i)
            pData.Item(lsColumnName.ToLower) = lsValue
        Next
    End Sub
    Public Sub SelectColumn(ByVal piCol As Integer, Optional ByVal piRowB As Integer = -1, Optional ByVal piRowE As Integer = -1)
        Dim liRowBegin As Integer
        Dim liRowEnd As Integer
        If piCol < 0 OrElse piCol > Me.LastCol Then Exit Sub
        liRowBegin = Me._Grid.FixedRows
        ' Only positive row arguments override the defaults, so 0 and -1 both mean the first data
        ' row through the last row. With FixedRows=1 and Rows=5 the selection covers rows 1 to 4
        ' of the column.
        If piRowB > 0 Then liRowBegin = piRowB
        liRowEnd = Me._Grid.Rows - 1
        If piRowE > 0 Then liRowEnd = piRowE
        ' An end row not greater than the start makes the call do nothing, so a one-row span is
        ' never selected.
        If liRowEnd <= liRowBegin Then Exit Sub
        Me._Grid.Select(liRowBegin, piCol, liRowEnd, piCol)
    End Sub

    Public WriteOnly Property Sort() As C1.Win.C1FlexGrid.Classic.SortSettings
        Set(value As C1.Win.C1FlexGrid.Classic.SortSettings)
            Me._Grid.Sort = value
        End Set
    End Property
    Public Property RowOutlineLevel(ByVal piRow As Integer) As Integer
        Set(value As Integer)
            ' Rows outside the grid ignore writes and read as -1.
            If piRow < 0 OrElse piRow > Me.LastRow Then Exit Property
            Me._Grid.RowOutlineLevel(piRow) = value
        End Set
        Get
            If piRow < 0 OrElse piRow > Me.LastRow Then Return -1
            Return Me._Grid.RowOutlineLevel(piRow)
        End Get
    End Property
    Public Property GridLines() As C1.Win.C1FlexGrid.Classic.GridStyleSettings
        Get
            Return Me._Grid.GridLines
        End Get
        Set(value As C1.Win.C1FlexGrid.Classic.GridStyleSettings)
            Me._Grid.GridLines = value
        End Set
    End Property
    Public Property HighLight() As C1.Win.C1FlexGrid.HighLightEnum
        Get
            Return Me._Grid.HighLight
        End Get
        Set(value As C1.Win.C1FlexGrid.HighLightEnum)
            Me._Grid.HighLight = value
        End Set
    End Property
    ''' <summary>
    ''' Rows picked in multi-select mode, keyed by row index; the 'S' value only marks presence.
    ''' Keys are plain indexes taken at click time.
    ''' </summary>
    Private selectedRowDict As New Dictionary(Of Integer, String)
    Private Sub Grid_Click(sender As Object, e As EventArgs)
        ' Attached only while MultiSelectMode is on; clicks on fixed rows or with no valid current
        ' row are ignored.
        Dim liRow As Integer = Me._Grid.Row
        If liRow < Me._Grid.FixedRows OrElse liRow > Me.LastRow Then Exit Sub
        ' A click on a picked row drops it, paints it back in the grid's BackColor and clears the
        ' current row with Row = -1; a click on an unpicked row adds it and paints it
        ' SelectedColor.
        If selectedRowDict.ContainsKey(liRow) = True Then
            Me._Grid.Row = -1
            selectedRowDict.Remove(liRow)
            Me.SetRowBackColor(liRow, Me._Grid.BackColor)
        Else
            selectedRowDict.Add(liRow, "S")
            Me.SetRowBackColor(liRow, SelectedColor)
        End If
    End Sub

    Public ReadOnly Property MultiSelectedRows As Integer
        Get
            ' Counts every stored key, including any row index no longer inside the grid.
            Return selectedRowDict.Keys.Count
        End Get
    End Property

    Public ReadOnly Property MultiSelectedList As List(Of Integer)
        Get
            ' Lists picked rows in ascending order by scanning the data rows, so keys outside
            ' FixedRows..LastRow are left out.
            Dim lst As New List(Of Integer)
            For i As Integer = Me.FixedRows To Me.LastRow
                If selectedRowDict.ContainsKey(i) = True Then
                    lst.Add(i)
                End If
            Next
            Return lst
        End Get
    End Property

    ''' <summary>
    ''' Highlight color for picked rows, yellow by default; changing it does not repaint rows
    ''' already picked.
    ''' </summary>
    Private _SelectedColor As Color = Color.Yellow

    Public Property SelectedColor As Color
        Get
            Return _SelectedColor
        End Get
        Set(value As Color)
            _SelectedColor = value
        End Set
    End Property
    ''' <summary>
    ''' Grid settings saved when multi-select mode turns on and written back when it turns off.
    ''' </summary>
    Private mExplorerBar As C1.Win.C1FlexGrid.Classic.ExplorerBarSettings
    Private mSelectionMode As C1.Win.C1FlexGrid.Classic.SelModeSettings
    Private mEditable As C1.Win.C1FlexGrid.Classic.EditableSettings
    Private mHighLight As C1.Win.C1FlexGrid.HighLightEnum

    Public Property MultiSelectMode As Boolean
        Get
            Return Me.mMultiSelectMode
        End Get
        Set(value As Boolean)
            Me.mMultiSelectMode = value
            ' Each change of the mode clears the picked rows and the current row, whichever value
            ' is set.
            Me._Grid.Row = -1
            Me.selectedRowDict.Clear()
            ' Turning on saves four grid settings, then forces whole-row selection with no
            ' explorer bar, no editing and no highlight so that only the custom row colors show,
            ' and hooks Click to Grid_Click.
            If value = True Then
                Me.mExplorerBar = Me._Grid.ExplorerBar
                Me.mSelectionMode = Me._Grid.SelectionMode
                Me.mEditable = Me._Grid.Editable
                Me.mHighLight = Me._Grid.HighLight
                Me._Grid.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.flexExNone
                Me._Grid.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
                Me._Grid.Editable = C1.Win.C1FlexGrid.Classic.EditableSettings.flexEDNone
                Me._Grid.HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never
                AddHandler Me._Grid.Click, AddressOf Grid_Click
            Else
                ' Turning off restores the values captured by the last switch to True and unhooks
                ' the handler.
                Me._Grid.ExplorerBar = Me.mExplorerBar
                Me._Grid.SelectionMode = Me.mSelectionMode
                Me._Grid.Editable = Me.mEditable
                Me._Grid.HighLight = Me.mHighLight
                RemoveHandler Me._Grid.Click, AddressOf Grid_Click
            End If
            ' Repaints all data rows in the grid's BackColor from the first non-fixed column on,
            ' which removes multi-select colors and any back colors set earlier with
            ' SetRowBackColor on those cells.
            For i As Integer = Me._Grid.FixedRows To LastRow
                Me.SetRowBackColor(i, Me._Grid.BackColor)
            Next
        End Set
    End Property


End Class
