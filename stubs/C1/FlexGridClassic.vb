' Stands in for ComponentOne FlexGrid Classic (namespace C1.Win.C1FlexGrid.Classic): a grid control
' that keeps its cells, draws them and reports the clicked row. SaveExcel and LoadExcel keep plain
' tab-delimited text (the first line holds the sheet name), not a real workbook.
Namespace C1.Win.C1FlexGrid.Classic

    Public Enum CellPropertySettings
        flexcpText = 0
        flexcpBackColor = 6
        flexcpForeColor = 7
    End Enum

    Public Enum SelModeSettings
        flexSelectionFree = 0
        flexSelectionByRow = 1
        flexSelectionListBox = 3
        ByRow = flexSelectionByRow
    End Enum

    Public Enum EditableSettings
        flexEDNone = 0
    End Enum

    Public Enum ExplorerBarSettings
        flexExNone = 0
    End Enum

    Public Enum RedrawSettings
        flexRDNone = 0
        flexRDDirect = 1
        flexRDBuffered = 2
    End Enum

    Public Enum AlignmentSettings
        flexAlignLeftCenter = 1
    End Enum

    Public Enum OutlineBarSettings
        flexOutlineBarNone = 0
    End Enum

    Public Enum MergeSettings
        flexMergeNever = 0
    End Enum

    Public Enum SortSettings
        flexSortNone = 0
        flexSortGenericAscending = 1
        flexSortGenericDescending = 2
    End Enum

    Public Enum GridStyleSettings
        flexGridNone = 0
        flexGridFlat = 1
    End Enum

    Public Class C1FlexGridClassic
        Inherits Control
        Implements ISupportInitialize

        Friend Const DefaultColWidth As Integer = 64

        Private Class GridCell
            Public Value As Object
            Public BackColor As Color = Color.Empty
            Public ForeColor As Color = Color.Empty
        End Class

        Private Class GridRow
            Public ReadOnly Cells As New List(Of GridCell)
            Public Data As Object
            Public Height As Integer = -1
            Public Hidden As Boolean
            Public OutlineLevel As Integer
            Public IsSubtotal As Boolean
            Public IsCollapsed As Boolean
            Public Selected As Boolean
        End Class

        ' Index, position and size of a row or column as drawn.
        Private Structure Span
            Public Index As Integer
            Public Start As Integer
            Public Size As Integer
        End Structure

        Private ReadOnly mRows As New List(Of GridRow)
        Private ReadOnly mColumns As ColumnCollection
        Private mFixedRows As Integer
        Private mFixedCols As Integer
        Private mRow As Integer
        Private mCol As Integer
        Private mRowSel As Integer
        Private mTopRow As Integer
        Private mMouseRow As Integer = -1
        Private mRedraw As RedrawSettings = RedrawSettings.flexRDBuffered
        Private mInit As Boolean
        Private mColumnInfo As String = ""
        Private mScrollBars As ScrollBars = ScrollBars.Both
        Private ReadOnly mVScroll As New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}

        Public Sub New()
            mColumns = New ColumnCollection(Me)
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
            BackColor = SystemColors.Window
            Controls.Add(mVScroll)
            AddHandler mVScroll.ValueChanged, Sub() TopRow = mVScroll.Value
            Cols = 10
            Rows = 50
            FixedRows = 1
            FixedCols = 1
            mRow = 1 : mCol = 1 : mRowSel = 1
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            mInit = True
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            mInit = False
            Changed()
        End Sub

#Region "Layout"
        Public Property Rows As Integer
            Get
                Return mRows.Count
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("Rows")
                Do While mRows.Count < value
                    mRows.Add(NewRow())
                Loop
                If mRows.Count > value Then mRows.RemoveRange(value, mRows.Count - value)
                If mFixedRows > value Then mFixedRows = value
                If mRow >= value Then mRow = If(value > mFixedRows, value - 1, -1)
                mRowSel = mRow
                Changed()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return mColumns.List.Count
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("Cols")
                Do While mColumns.List.Count < value
                    mColumns.List.Add(New Column(Me))
                    For Each r In mRows
                        r.Cells.Add(Nothing)
                    Next
                Loop
                Do While mColumns.List.Count > value
                    RemoveColumn(mColumns.List.Count - 1)
                Loop
                If mFixedCols > value Then mFixedCols = value
                If mCol >= value Then mCol = value - 1
                Changed()
            End Set
        End Property

        Friend Sub RemoveColumn(index As Integer)
            mColumns.List.RemoveAt(index)
            For Each r In mRows
                r.Cells.RemoveAt(index)
            Next
            If index < mFixedCols Then mFixedCols -= 1
            If mCol >= mColumns.List.Count Then mCol = mColumns.List.Count - 1
            Changed()
        End Sub

        Private Function NewRow() As GridRow
            Dim r As New GridRow
            For i As Integer = 1 To mColumns.List.Count
                r.Cells.Add(Nothing)
            Next
            Return r
        End Function

        ''' <summary>Setting more fixed rows than there are rows adds rows.</summary>
        Public Property FixedRows As Integer
            Get
                Return mFixedRows
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("FixedRows")
                If value > Rows Then Rows = value
                mFixedRows = value
                If mRow >= 0 AndAlso mRow < value Then
                    mRow = If(Rows > value, value, -1) : mRowSel = mRow
                End If
                Changed()
            End Set
        End Property

        Public Property FixedCols As Integer
            Get
                Return mFixedCols
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException("FixedCols")
                If value > Cols Then Cols = value
                mFixedCols = value
                Changed()
            End Set
        End Property

        ''' <summary>The current row; -1 means none.</summary>
        Public Property Row As Integer
            Get
                Return mRow
            End Get
            Set(value As Integer)
                If value < -1 OrElse value >= Rows Then Throw New ArgumentOutOfRangeException("Row")
                mRow = value
                mRowSel = value
                ShowRow(value)
                Invalidate()
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return mCol
            End Get
            Set(value As Integer)
                If value < -1 OrElse value >= Cols Then Throw New ArgumentOutOfRangeException("Col")
                mCol = value
                Invalidate()
            End Set
        End Property

        ''' <summary>The first scrollable row shown; kept between the first data row and the last top
        ''' row that still fills the window.</summary>
        Public Property TopRow As Integer
            Get
                Return Math.Max(mTopRow, mFixedRows)
            End Get
            Set(value As Integer)
                mTopRow = Math.Max(mFixedRows, Math.Min(value, MaxTopRow()))
                UpdateScroll()
                Invalidate()
            End Set
        End Property

        Public Property OutlineCol As Integer

        ''' <summary>The row under the mouse; -1 off the rows.</summary>
        Public ReadOnly Property MouseRow As Integer
            Get
                Return mMouseRow
            End Get
        End Property

        Public ReadOnly Property ColumnCollection As ColumnCollection
            Get
                Return mColumns
            End Get
        End Property

        ''' <summary>Its first field is the column count.</summary>
        Public Property ColumnInfo As String
            Get
                Return mColumnInfo
            End Get
            Set(value As String)
                mColumnInfo = value
                Dim n As Integer
                If Integer.TryParse(value.Split(","c)(0), n) Then Cols = n
            End Set
        End Property
#End Region

#Region "Cells"
        Default Public Property Item(row As Integer, col As Integer) As Object
            Get
                Dim c = mRows(row).Cells(col)
                Return If(c Is Nothing, Nothing, c.Value)
            End Get
            Set(value As Object)
                GetCell(row, col).Value = value
                Changed()
            End Set
        End Property

        Public Property TextMatrix(row As Integer, col As Integer) As String
            Get
                Return CellText(row, col)
            End Get
            Set(value As String)
                Item(row, col) = value
            End Set
        End Property

        Private Function GetCell(row As Integer, col As Integer) As GridCell
            Dim cells = mRows(row).Cells
            If cells(col) Is Nothing Then cells(col) = New GridCell
            Return cells(col)
        End Function

        Private Function CellText(row As Integer, col As Integer) As String
            Dim v = Item(row, col)
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return v.ToString()
        End Function

        ''' <summary>Reading gives the property of the range's first cell; writing sets every cell of
        ''' the range. The colours read back as the grid's own when a cell has none of its own.</summary>
        Public Property Cell(setting As CellPropertySettings, row1 As Integer, col1 As Integer,
                             Optional row2 As Integer = -1, Optional col2 As Integer = -1) As Object
            Get
                Dim c = mRows(row1).Cells(col1)
                Select Case setting
                    Case CellPropertySettings.flexcpBackColor
                        Return If(c Is Nothing OrElse c.BackColor.IsEmpty, BackColor, c.BackColor)
                    Case CellPropertySettings.flexcpForeColor
                        Return If(c Is Nothing OrElse c.ForeColor.IsEmpty, ForeColor, c.ForeColor)
                    Case Else
                        Return CellText(row1, col1)
                End Select
            End Get
            Set(value As Object)
                If row2 < 0 Then row2 = row1
                If col2 < 0 Then col2 = col1
                For r As Integer = Math.Min(row1, row2) To Math.Max(row1, row2)
                    For c As Integer = Math.Min(col1, col2) To Math.Max(col1, col2)
                        Select Case setting
                            Case CellPropertySettings.flexcpBackColor
                                GetCell(r, c).BackColor = CType(value, Color)
                            Case CellPropertySettings.flexcpForeColor
                                GetCell(r, c).ForeColor = CType(value, Color)
                            Case Else
                                GetCell(r, c).Value = value
                        End Select
                    Next
                Next
                Changed()
            End Set
        End Property

        ''' <summary>Adds up the cells of the range that hold numbers; other cells count nothing.</summary>
        Public Function Aggregate(func As AggregateEnum, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As Double
            Dim total As Double = 0
            For r As Integer = Math.Min(row1, row2) To Math.Max(row1, row2)
                For c As Integer = Math.Min(col1, col2) To Math.Max(col1, col2)
                    Dim d As Double
                    If Double.TryParse(CellText(r, c), d) Then total += d
                Next
            Next
            Return total
        End Function

        ''' <summary>Adds a row at index (at the end by default) filled from text, a tab between cells;
        ''' text past the last column is dropped.</summary>
        Public Sub AddItem(text As String, Optional index As Integer = -1)
            Dim r = NewRow()
            Dim parts = If(text, "").Split(ControlChars.Tab)
            For c As Integer = 0 To Math.Min(parts.Length, Cols) - 1
                If parts(c) <> "" Then r.Cells(c) = New GridCell With {.Value = parts(c)}
            Next
            If index < 0 Then
                mRows.Add(r)
            Else
                If index > mRows.Count Then Throw New ArgumentOutOfRangeException("index")
                mRows.Insert(index, r)
            End If
            Changed()
        End Sub

        Public Sub RemoveItem(row As Integer)
            mRows.RemoveAt(row)
            If mRow >= Rows Then mRow = If(Rows > mFixedRows, Rows - 1, -1)
            mRowSel = mRow
            Changed()
        End Sub

        ''' <summary>Row of the first cell in col, from row on, whose text matches item in full
        ''' (ignoring case); -1 when none does.</summary>
        Public Function FindRow(item As String, row As Integer, col As Integer) As Integer
            For r As Integer = Math.Max(row, 0) To Rows - 1
                If String.Equals(CellText(r, col), item, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return -1
        End Function

        Public WriteOnly Property Sort As SortSettings
            Set(value As SortSettings)
                If value = SortSettings.flexSortNone OrElse mCol < 0 OrElse Rows <= mFixedRows Then Exit Property
                Dim col = mCol
                Dim data = mRows.GetRange(mFixedRows, Rows - mFixedRows)
                Dim cmp As Comparison(Of GridRow) =
                    Function(a, b)
                        Dim x = If(a.Cells(col)?.Value, "").ToString(), y = If(b.Cells(col)?.Value, "").ToString()
                        Dim dx, dy As Double
                        Dim res = If(Double.TryParse(x, dx) AndAlso Double.TryParse(y, dy), dx.CompareTo(dy),
                                     String.Compare(x, y, StringComparison.CurrentCultureIgnoreCase))
                        Return If(value = SortSettings.flexSortGenericDescending, -res, res)
                    End Function
                ' A stable sort keeps equal rows in their order.
                Dim sorted = data.Select(Function(r, i) New KeyValuePair(Of Integer, GridRow)(i, r)).ToList()
                sorted.Sort(Function(a, b)
                                Dim res = cmp(a.Value, b.Value)
                                Return If(res <> 0, res, a.Key.CompareTo(b.Key))
                            End Function)
                For i As Integer = 0 To sorted.Count - 1
                    mRows(mFixedRows + i) = sorted(i).Value
                Next
                Changed()
            End Set
        End Property

        Public Property EditText As String = ""
#End Region

#Region "Rows and columns"
        Public Property ColWidth(col As Integer) As Integer
            Get
                Return mColumns(col).Width
            End Get
            Set(value As Integer)
                mColumns(col).Width = value
            End Set
        End Property

        Public Property ColHidden(col As Integer) As Boolean
            Get
                Return mColumns(col).Hidden
            End Get
            Set(value As Boolean)
                mColumns(col).Hidden = value
                Changed()
            End Set
        End Property

        Public Property ColData(col As Integer) As Object
            Get
                Return mColumns(col).Data
            End Get
            Set(value As Object)
                mColumns(col).Data = value
            End Set
        End Property

        Public WriteOnly Property ColAlignment(col As Integer) As AlignmentSettings
            Set(value As AlignmentSettings)
                mColumns(col).TextAlign = CType(CInt(value), TextAlignEnum)
                Invalidate()
            End Set
        End Property

        Public Property RowData(row As Integer) As Object
            Get
                Return mRows(row).Data
            End Get
            Set(value As Object)
                mRows(row).Data = value
            End Set
        End Property

        ''' <summary>The height in pixels: a row never given one is as high as the font needs, and at
        ''' least RowHeightMin.</summary>
        Public Property RowHeight(row As Integer) As Integer
            Get
                Dim h = mRows(row).Height
                If h < 0 Then h = Math.Max(RowHeightMin, Font.Height + 4)
                Return h
            End Get
            Set(value As Integer)
                mRows(row).Height = value
                Changed()
            End Set
        End Property

        Public Property RowHidden(row As Integer) As Boolean
            Get
                Return mRows(row).Hidden
            End Get
            Set(value As Boolean)
                mRows(row).Hidden = value
                Changed()
            End Set
        End Property

        Public Property RowOutlineLevel(row As Integer) As Integer
            Get
                Return mRows(row).OutlineLevel
            End Get
            Set(value As Integer)
                mRows(row).OutlineLevel = value
                Changed()
            End Set
        End Property

        Public Property IsSubtotal(row As Integer) As Boolean
            Get
                Return mRows(row).IsSubtotal
            End Get
            Set(value As Boolean)
                mRows(row).IsSubtotal = value
                Changed()
            End Set
        End Property

        ''' <summary>A collapsed subtotal row hides the rows below it down to the next row of the same
        ''' or a higher outline level.</summary>
        Public Property IsCollapsed(row As Integer) As Boolean
            Get
                Return mRows(row).IsCollapsed
            End Get
            Set(value As Boolean)
                mRows(row).IsCollapsed = value
                Changed()
            End Set
        End Property

        ''' <summary>Collapses the subtotal rows of outline level <paramref name="level"/> and deeper
        ''' and expands the others.</summary>
        Public Sub Outline(level As Integer)
            For Each r In mRows
                If r.IsSubtotal Then r.IsCollapsed = r.OutlineLevel >= level
            Next
            Changed()
        End Sub

        Private Function RowShown(row As Integer) As Boolean
            If mRows(row).Hidden Then Return False
            Dim level = mRows(row).OutlineLevel
            For r As Integer = row - 1 To mFixedRows Step -1
                Dim above = mRows(r)
                If above.IsSubtotal AndAlso above.OutlineLevel < level Then
                    If above.IsCollapsed Then Return False
                    level = above.OutlineLevel
                End If
            Next
            Return True
        End Function
#End Region

#Region "Selection"
        ''' <summary>Makes row1 current and selects the range; in list-box mode the rows of the range
        ''' become the selected rows.</summary>
        Public Sub [Select](row1 As Integer, col1 As Integer, Optional row2 As Integer = -1, Optional col2 As Integer = -1)
            Row = row1
            Col = col1
            mRowSel = If(row2 < 0, row1, row2)
            If SelectionMode = SelModeSettings.flexSelectionListBox Then
                For r As Integer = 0 To Rows - 1
                    mRows(r).Selected = r >= Math.Min(row1, mRowSel) AndAlso r <= Math.Max(row1, mRowSel)
                Next
            End If
            Invalidate()
        End Sub

        Public Property IsSelected(row As Integer) As Boolean
            Get
                If SelectionMode = SelModeSettings.flexSelectionListBox Then Return mRows(row).Selected
                Return mRow >= 0 AndAlso row >= Math.Min(mRow, mRowSel) AndAlso row <= Math.Max(mRow, mRowSel)
            End Get
            Set(value As Boolean)
                mRows(row).Selected = value
                Invalidate()
            End Set
        End Property

        Public ReadOnly Property SelectedRows As Integer
            Get
                Dim n = 0
                For r As Integer = 0 To Rows - 1
                    If IsSelected(r) Then n += 1
                Next
                Return n
            End Get
        End Property

        Public Property SelectionMode As SelModeSettings
        Public Property Editable As EditableSettings
        Public Property ExplorerBar As ExplorerBarSettings
        Public Property HighLight As HighLightEnum = HighLightEnum.Always
        Public Property OutlineBar As OutlineBarSettings
        Public Property MergeCells As MergeSettings
#End Region

#Region "Files"
        ''' <summary>Writes the cells as delimited text (comma for TextComma); the fixed rows and
        ''' columns only with IncludeFixedCells.</summary>
        Public Sub SaveGrid(fileName As String, format As FileFormatEnum, flags As FileFlags, encoding As Encoding)
            File.WriteAllText(fileName, ToText(","c, flags), encoding)
        End Sub

        ''' <summary>Reads delimited text into the grid. With IncludeFixedCells the file fills the grid
        ''' from row 0 and column 0 and gives the row and column counts; without, it fills the grid
        ''' below and right of the fixed cells.</summary>
        Public Sub LoadGrid(fileName As String, format As FileFormatEnum, flags As FileFlags, encoding As Encoding)
            FromText(File.ReadAllText(fileName, encoding), ","c, flags)
        End Sub

        Public Sub SaveExcel(fileName As String, flags As FileFlags)
            SaveExcel(fileName, "Sheet1", flags)
        End Sub

        Public Sub SaveExcel(fileName As String, sheetName As String, flags As FileFlags)
            File.WriteAllText(fileName, sheetName & vbCrLf & ToText(ControlChars.Tab, flags), Encoding.UTF8)
        End Sub

        ''' <summary>Reads the file's sheet; a sheet name the file does not hold is an error.</summary>
        Public Sub LoadExcel(fileName As String, flags As FileFlags)
            LoadExcel(fileName, Nothing, flags)
        End Sub

        Public Sub LoadExcel(fileName As String, sheetName As String, flags As FileFlags)
            Dim text = File.ReadAllText(fileName, Encoding.UTF8)
            Dim eol = text.IndexOf(vbCrLf, StringComparison.Ordinal)
            If eol < 0 Then Throw New InvalidDataException("Not a sheet file: " & fileName)
            If sheetName IsNot Nothing AndAlso Not String.Equals(text.Substring(0, eol), sheetName, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Sheet not found: " & sheetName)
            End If
            FromText(text.Substring(eol + 2), ControlChars.Tab, flags)
        End Sub

        Private Function ToText(sep As Char, flags As FileFlags) As String
            Dim all = flags.HasFlag(FileFlags.IncludeFixedCells)
            Dim sb As New StringBuilder
            For r As Integer = If(all, 0, mFixedRows) To Rows - 1
                For c As Integer = If(all, 0, mFixedCols) To Cols - 1
                    If c > If(all, 0, mFixedCols) Then sb.Append(sep)
                    Dim s = CellText(r, c)
                    If s.IndexOfAny({sep, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                    sb.Append(s)
                Next
                sb.Append(vbCrLf)
            Next
            Return sb.ToString()
        End Function

        Private Sub FromText(text As String, sep As Char, flags As FileFlags)
            Dim lines As New List(Of List(Of String))
            Dim fields As New List(Of String)
            Dim cur As New StringBuilder
            Dim quoted = False
            Dim i = 0
            Do While i < text.Length
                Dim ch = text(i)
                If quoted Then
                    If ch = """"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                            cur.Append(""""c) : i += 1
                        Else
                            quoted = False
                        End If
                    Else
                        cur.Append(ch)
                    End If
                ElseIf ch = """"c AndAlso cur.Length = 0 Then
                    quoted = True
                ElseIf ch = sep Then
                    fields.Add(cur.ToString()) : cur.Clear()
                ElseIf ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
                    If ch = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                    fields.Add(cur.ToString()) : cur.Clear()
                    lines.Add(fields) : fields = New List(Of String)
                Else
                    cur.Append(ch)
                End If
                i += 1
            Loop
            If cur.Length > 0 OrElse fields.Count > 0 Then fields.Add(cur.ToString()) : lines.Add(fields)

            Dim all = flags.HasFlag(FileFlags.IncludeFixedCells)
            Dim r0 = If(all, 0, mFixedRows), c0 = If(all, 0, mFixedCols)
            Dim width = 0
            For Each l In lines
                width = Math.Max(width, l.Count)
            Next
            mRows.Clear()
            Rows = r0 + lines.Count
            Cols = c0 + width
            For r As Integer = 0 To lines.Count - 1
                For c As Integer = 0 To lines(r).Count - 1
                    If lines(r)(c) <> "" Then GetCell(r0 + r, c0 + c).Value = lines(r)(c)
                Next
            Next
            Changed()
        End Sub
#End Region

#Region "Appearance"
        Public Property ExtendLastCol As Boolean
        Public Property GridLines As GridStyleSettings = GridStyleSettings.flexGridFlat
        Public Property BackColorAlternate As Color = Color.Empty
        Public Property BackColorSel As Color = SystemColors.Highlight
        Public Property ForeColorSel As Color = SystemColors.HighlightText
        Public Property GridColorFixed As Color = SystemColors.ControlDark
        Public Property TreeColor As Color = Color.DarkGray
        Public Property StyleInfo As String = ""
        Public Property NodeOpenPicture As Image
        Public Property NodeClosedPicture As Image
        Public Property VisualStyle As VisualStyle

        Public Property RowHeightMin As Integer
            Get
                Return mRowHeightMin
            End Get
            Set(value As Integer)
                mRowHeightMin = value
                Changed()
            End Set
        End Property
        Private mRowHeightMin As Integer

        Public Property ScrollBars As ScrollBars
            Get
                Return mScrollBars
            End Get
            Set(value As ScrollBars)
                mScrollBars = value
                UpdateScroll()
            End Set
        End Property

        ''' <summary>flexRDNone stops drawing until Redraw is set to another value.</summary>
        Public WriteOnly Property Redraw As RedrawSettings
            Set(value As RedrawSettings)
                mRedraw = value
                If value <> RedrawSettings.flexRDNone Then Changed()
            End Set
        End Property

        Private Sub Changed()
            If mInit OrElse mRedraw = RedrawSettings.flexRDNone Then Exit Sub
            If mTopRow > MaxTopRow() Then mTopRow = MaxTopRow()
            UpdateScroll()
            Invalidate()
        End Sub

        Private Function DataHeight() As Integer
            Dim h = ClientSize.Height
            For r As Integer = 0 To mFixedRows - 1
                If RowShown(r) Then h -= RowHeight(r)
            Next
            Return h
        End Function

        Private Function MaxTopRow() As Integer
            Dim room = DataHeight()
            Dim top = Rows
            For r As Integer = Rows - 1 To mFixedRows Step -1
                If RowShown(r) Then
                    room -= RowHeight(r)
                    If room < 0 Then Exit For
                End If
                top = r
            Next
            Return Math.Max(top, mFixedRows)
        End Function

        Private Sub UpdateScroll()
            Dim max = MaxTopRow()
            Dim show = (mScrollBars And ScrollBars.Vertical) = ScrollBars.Vertical AndAlso max > mFixedRows
            mVScroll.Visible = show
            If Not show Then Exit Sub
            mVScroll.Minimum = mFixedRows
            mVScroll.LargeChange = 1
            mVScroll.Maximum = max
            mVScroll.Value = Math.Min(Math.Max(TopRow, mFixedRows), max)
        End Sub

        Private Sub ShowRow(row As Integer)
            If row < mFixedRows Then Exit Sub
            If row < TopRow Then
                TopRow = row
            Else
                Dim room = DataHeight()
                For r As Integer = TopRow To row
                    If RowShown(r) Then room -= RowHeight(r)
                Next
                If room < 0 Then TopRow = TopRow + 1 : ShowRow(row)
            End If
        End Sub

        Private Function RowSpans() As List(Of Span)
            Dim list As New List(Of Span)
            Dim y = 0
            For r As Integer = 0 To Rows - 1
                If r = mFixedRows Then r = Math.Max(r, TopRow)
                If r >= Rows OrElse y >= ClientSize.Height Then Exit For
                If RowShown(r) Then
                    list.Add(New Span With {.Index = r, .Start = y, .Size = RowHeight(r)})
                    y += RowHeight(r)
                End If
            Next
            Return list
        End Function

        Private Function ColSpans() As List(Of Span)
            Dim list As New List(Of Span)
            Dim x = 0
            For c As Integer = 0 To Cols - 1
                If Not mColumns(c).Hidden Then
                    list.Add(New Span With {.Index = c, .Start = x, .Size = mColumns(c).Width})
                    x += mColumns(c).Width
                End If
            Next
            Dim room = ClientSize.Width - If(mVScroll.Visible, mVScroll.Width, 0)
            If ExtendLastCol AndAlso list.Count > 0 AndAlso x < room Then
                Dim last = list(list.Count - 1)
                last.Size += room - x
                list(list.Count - 1) = last
            End If
            Return list
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If mInit OrElse mRedraw = RedrawSettings.flexRDNone Then Exit Sub
            Dim g = e.Graphics
            g.Clear(BackColor)
            Dim cols = ColSpans()
            For Each rs In RowSpans()
                Dim r = rs.Index
                Dim fixedRow = r < mFixedRows
                For Each cs In cols
                    Dim c = cs.Index
                    Dim rect As New Rectangle(cs.Start, rs.Start, cs.Size, rs.Size)
                    Dim fixedCell = fixedRow OrElse c < mFixedCols
                    Dim cell = mRows(r).Cells(c)
                    Dim sel = Not fixedCell AndAlso HighLight <> HighLightEnum.Never AndAlso IsSelected(r) AndAlso
                              (SelectionMode <> SelModeSettings.flexSelectionFree OrElse c = mCol)
                    Dim back = If(fixedCell, SystemColors.Control,
                               If(sel, BackColorSel,
                               If(Not BackColorAlternate.IsEmpty AndAlso (r - mFixedRows) Mod 2 = 1, BackColorAlternate, BackColor)))
                    If cell IsNot Nothing AndAlso Not cell.BackColor.IsEmpty Then back = cell.BackColor
                    Dim fore = If(sel, ForeColorSel, ForeColor)
                    If cell IsNot Nothing AndAlso Not cell.ForeColor.IsEmpty Then fore = cell.ForeColor
                    Using b As New SolidBrush(back)
                        g.FillRectangle(b, rect)
                    End Using
                    If GridLines <> GridStyleSettings.flexGridNone OrElse fixedCell Then
                        Using p As New Pen(If(fixedCell, GridColorFixed, SystemColors.ControlLight))
                            g.DrawRectangle(p, rect.X, rect.Y, rect.Width - 1, rect.Height - 1)
                        End Using
                    End If
                    Dim text = CellText(r, c)
                    Dim align = If(fixedRow, mColumns(c).TextAlignFixed, mColumns(c).TextAlign)
                    Dim flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine
                    Select Case align
                        Case TextAlignEnum.CenterCenter : flags = flags Or TextFormatFlags.HorizontalCenter
                        Case TextAlignEnum.RightCenter : flags = flags Or TextFormatFlags.Right
                        Case TextAlignEnum.GeneralCenter
                            Dim d As Double
                            If Double.TryParse(text, d) Then flags = flags Or TextFormatFlags.Right
                    End Select
                    rect.Inflate(-2, 0)
                    TextRenderer.DrawText(g, text, Font, rect, fore, flags)
                Next
            Next
        End Sub

        ''' <summary>Row and column at a point of the client area; -1 where there is none.</summary>
        Private Function HitTest(x As Integer, y As Integer) As Point
            Dim hit As New Point(-1, -1)
            For Each cs In ColSpans()
                If x >= cs.Start AndAlso x < cs.Start + cs.Size Then hit.X = cs.Index
            Next
            For Each rs In RowSpans()
                If y >= rs.Start AndAlso y < rs.Start + rs.Size Then hit.Y = rs.Index
            Next
            Return hit
        End Function

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Dim hit = HitTest(e.X, e.Y)
            mMouseRow = hit.Y
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            mMouseRow = -1
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>A left click on a data cell makes it current before Click is raised; in list-box
        ''' mode it selects that row alone, or with Ctrl toggles it.</summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Dim hit = HitTest(e.X, e.Y)
            mMouseRow = hit.Y
            If CanFocus Then Focus()
            If e.Button = MouseButtons.Left AndAlso hit.Y >= mFixedRows AndAlso hit.X >= 0 Then
                If SelectionMode = SelModeSettings.flexSelectionListBox Then
                    If (ModifierKeys And Keys.Control) = Keys.Control Then
                        mRows(hit.Y).Selected = Not mRows(hit.Y).Selected
                    Else
                        For Each r In mRows
                            r.Selected = False
                        Next
                        mRows(hit.Y).Selected = True
                    End If
                End If
                Row = hit.Y
                If hit.X >= mFixedCols Then Col = hit.X
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            TopRow -= Math.Sign(e.Delta) * 3
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            Changed()
        End Sub
#End Region

        ''' <summary>Sets each column in the range as wide as its widest text.</summary>
        Public Sub AutoSize(col1 As Integer, Optional col2 As Integer = -1)
            If col2 < 0 Then col2 = col1
            For c As Integer = col1 To col2
                Dim w = 0
                For r As Integer = 0 To Rows - 1
                    w = Math.Max(w, TextRenderer.MeasureText(CellText(r, c), Font).Width)
                Next
                mColumns(c).Width = w + 8
            Next
        End Sub
    End Class

End Namespace
