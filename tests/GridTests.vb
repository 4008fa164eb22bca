''' <summary>
''' Tests FitsGrid and the module-level FG* helpers by driving a real C1FlexGridClassic docked in a
''' shown form and reading the results back from the raw grid. Each test instance builds a fresh
''' form, grid and temporary folder and disposes of them afterwards. Items sets up the common
''' three-column grid with one header row. WithMenu swaps the shared connection goFC for a throwaway
''' SQLite file, so the SQL-backed loaders run against a known menu table. Tests in the Screens
''' collection don't run in parallel, which matters because they change globals such as goFC,
''' gLOGFile and gERRFile.
''' </summary>
<Collection("Screens")>
Public Class GridTests
    Implements IDisposable

    ''' <summary>
    ''' The form is shown in the constructor so the grid is laid out on screen for the cell clicks.
    ''' </summary>
    Private ReadOnly mForm As New Windows.Forms.Form With {.Width = 600, .Height = 400}
    Private ReadOnly mGrid As New C1FlexGridClassic With {.Dock = Windows.Forms.DockStyle.Fill}
    Private ReadOnly mTemp As String = Path.Combine(Path.GetTempPath(), "autowb-grid-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        mForm.Controls.Add(mGrid)
        mForm.Show()
        Directory.CreateDirectory(mTemp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mForm.Close()
        Directory.Delete(mTemp, True)
    End Sub

    ''' <summary>A grid with one header row and three named columns (name, qty, amt).</summary>
    Private Function Items(ParamArray rows As String()) As FitsGrid
        Dim fg As New FitsGrid(mGrid)
        ' Rows = 1 keeps only the header before rows are added. In FormatString the marks <, ^ and
        ' > set left, centre and right alignment, as the first test reads back.
        fg.Rows = 1
        fg.FormatString = "<品名|^數量|>金額"
        fg.ColNames = "name|qty|amt"
        For Each r In rows
            fg.AddRow(r)
        Next
        Return fg
    End Function

    <Fact>
    Public Sub HeadersCellsAndColumnsByName()
        ' One row whose tab-separated cells are A, 2 and 10.5.
        Dim fg = Items("A" & vbTab & "2" & vbTab & "10.5")
        ' Reading FormatString back gives the header texts without their alignment marks.
        Assert.Equal("品名|數量|金額", fg.FormatString)
        Assert.Equal({TextAlignEnum.LeftCenter, TextAlignEnum.CenterCenter, TextAlignEnum.RightCenter}, {fg.ColAlign(0), fg.ColAlign("qty"), fg.ColAlign(2)})
        Assert.Equal("數量", mGrid.TextMatrix(0, 1))
        Assert.Equal("10.5", fg.Item(1, "amt"))
        ' Value parses the cell as Decimal, so "10.5" gives 10.5D.
        Assert.Equal(10.5D, fg.Value(1, 2))
        fg.Item(1, "qty") = "3"
        Assert.Equal("3", mGrid(1, 1))
        ' Unknown names and cells off the grid read as empty and take no writes.
        fg.Item(1, "nosuch") = "x"
        fg.Item(9, 0) = "x"
        Assert.Equal("", fg.Item(1, "nosuch") & fg.Item(9, 0))
        ' Value follows the same rule: the write is ignored and the read gives 0.
        fg.Value(1, "nosuch") = 5
        Assert.Equal(0D, fg.Value(1, "nosuch"))
        ' The write to row 9 added no rows, so there is still the header plus the one item.
        Assert.Equal(2, fg.Rows)
        fg.ColWidth("qty") = 90
        fg.ColHidden("amt") = True
        ' A column past the three reads a width of -1.
        Assert.Equal({90, -1}, {fg.ColWidth(1), fg.ColWidth(5)})
        Assert.True(fg.ColHidden(2))
        fg.FixedColAlign("name") = TextAlignEnum.CenterCenter
        Assert.Equal(TextAlignEnum.CenterCenter, fg.FixedColAlign(0))
    End Sub

    <Fact>
    Public Sub SumsAddInsertAndRemoveRows()
        ' B has no amt, and C's qty is the non-numeric x.
        Dim fg = Items("A" & vbTab & "1.5" & vbTab & "2", "B" & vbTab & "2", "C" & vbTab & "x" & vbTab & "3")
        ' Non-numeric text counts as nothing: 1.5 + 2 + x gives 3.5.
        Assert.Equal(3.5D, fg.SumColumn("qty"))
        ' The second argument narrows the rows summed; the result 2 is B's quantity.
        Assert.Equal(2D, fg.SumColumn(1, 2))
        Assert.Equal(0D, fg.SumColumn("nosuch"))
        ' SumRow starts after the fixed column (the grid's default one).
        Assert.Equal(3.5, CDbl(fg.SumRow(1)))
        ' Z goes in before B. Removing row 1 then drops A, and the out-of-range index 99 is
        ' ignored.
        fg.InsertRow("Z" & vbTab & "9", 2)
        fg.RemoveRow(1)
        fg.RemoveRow(99)
        Assert.Equal({"Z", "B", "C"}, {fg.Item(1, 0), fg.Item(2, 0), fg.Item(3, 0)})
        ' Without a row InsertRow puts the new row first, above the header.
        fg.InsertRow("top")
        Assert.Equal("top", fg.Item(0, 0))
    End Sub

    <Fact>
    Public Sub ColoursSpareTheFixedCells()
        Dim fg = Items("A" & vbTab & "1", "B" & vbTab & "2")
        ' With column 0 fixed, the row colour stops short of it and the column colour skips header
        ' row 0.
        fg.FixedCols = 1
        fg.SetRowBackColor(1, Drawing.Color.Pink)
        fg.SetColForeColor("qty", Drawing.Color.Red)
        ' An unknown column name changes nothing.
        fg.SetColBackColor("nosuch", Drawing.Color.Blue)
        ' The overload that takes the colour first also ignores an unknown name.
        fg.SetColForeColor(Drawing.Color.Blue, "nosuch")
        Dim back = Function(r As Integer, c As Integer) CType(mGrid.Cell(CellPropertySettings.flexcpBackColor, r, c), Drawing.Color)
        Dim fore = Function(r As Integer, c As Integer) CType(mGrid.Cell(CellPropertySettings.flexcpForeColor, r, c), Drawing.Color)
        ' Row 1 is pink except its fixed cell, and row 2 keeps the grid's default back colour.
        Assert.Equal({mGrid.BackColor, Drawing.Color.Pink, Drawing.Color.Pink, mGrid.BackColor}, {back(1, 0), back(1, 1), back(1, 2), back(2, 1)})
        Assert.Equal({mGrid.ForeColor, Drawing.Color.Red, Drawing.Color.Red}, {fore(0, 1), fore(1, 1), fore(2, 1)})
    End Sub

    <Fact>
    Public Sub CsvAndExcelFilesRoundTrip()
        Dim csv = Path.Combine(mTemp, "items.csv"), xls = Path.Combine(mTemp, "items.xls")
        ' The first cell holds a comma and quotes, which have to survive the CSV round trip. B's
        ' empty qty puts 7 in column 2.
        Dim fg = Items("A, ""big""" & vbTab & "2", "B" & vbTab & vbTab & "7")
        Assert.True(fg.SaveToCSV(csv))
        Assert.True(fg.SaveToExcel(xls, "Items"))
        ' Cuts back to the header so the load has to refill the rows.
        fg.Rows = 1
        Assert.True(fg.LoadGrid(csv))
        Assert.Equal({"品名", "A, ""big""", "B", "7"}, {fg.Item(0, 0), fg.Item(1, 0), fg.Item(2, 0), fg.Item(2, 2)})
        ' Loading the CSV gives back one fixed header row.
        Assert.Equal(1, fg.FixedRows)
        fg.Rows = 1
        Assert.True(fg.LoadExcel(xls, "Items"))
        Assert.Equal("A, ""big""|2|B", fg.Item(1, 0) & "|" & fg.Item(1, 1) & "|" & fg.Item(2, 0))
        ' A sheet the file lacks, a missing file and an empty name leave the grid as it was.
        Assert.False(fg.LoadExcel(xls, "Other"))
        Assert.False(fg.LoadGrid(Path.Combine(mTemp, "none.csv")))
        Assert.False(fg.SaveToCSV(""))
        ' After the failed calls the grid still holds the header and the two rows from the Excel
        ' load.
        Assert.Equal(3, fg.Rows)
    End Sub

    <Fact>
    Public Sub LoadRecordSetByPositionOrByName()
        ' Tabs separate the fields and semicolons the parts; the two records are A1/12.50 and
        ' B2/3.
        Dim data = "code" & vbTab & "price;DBType_T" & vbTab & "N;RECORD_2;A1" & vbTab & "12.50;B2" & vbTab & "3"
        Dim fg = Items("old")
        ' Loading by position replaces the column names with the field names. The third column,
        ' which has no field, keeps amt.
        fg.LoadRecordSet(New RMRST(data))
        Assert.Equal("code|price|amt", fg.ColNames)
        ' 12.50 reads back as 12.5.
        Assert.Equal({"A1", "12.5", "B2", "3"}, {fg.Item(1, 0), fg.Item(1, 1), fg.Item(2, 0), fg.Item(2, 1)})
        ' By name each field goes to the column of that name; fields without one are skipped.
        fg.ColNames = "x|code|price"
        fg.LoadRecordSet(New RMRST(data), True)
        Assert.Equal("|A1|12.5", fg.Item(1, 0) & "|" & fg.Item(1, 1) & "|" & fg.Item(1, 2))
        ' The old row is replaced: header plus the two records.
        Assert.Equal(3, fg.Rows)
    End Sub

    <Fact>
    Public Sub MultiSelectTogglesClickedRows()
        Dim fg = Items("A", "B", "C")
        fg.MultiSelectMode = True
        ' Rows 1 and 3 are selected and the second click on row 1 deselects it. The click on
        ' header row 0 changes nothing, which leaves only row 3.
        UiDriver.ClickCell(mGrid, 1, 1)
        UiDriver.ClickCell(mGrid, 3, 1)
        UiDriver.ClickCell(mGrid, 1, 1)
        UiDriver.ClickCell(mGrid, 0, 1)
        Assert.Equal({3}, fg.MultiSelectedList)
        ' Selected rows are marked in yellow.
        Assert.Equal(Drawing.Color.Yellow, mGrid.Cell(CellPropertySettings.flexcpBackColor, 3, 1))
        Assert.Equal(mGrid.BackColor, mGrid.Cell(CellPropertySettings.flexcpBackColor, 1, 1))
        ' Leaving the mode clears the choice and gives the grid its own settings back.
        fg.MultiSelectMode = False
        UiDriver.ClickCell(mGrid, 2, 1)
        Assert.Equal(0, fg.MultiSelectedRows)
        ' Outside the mode a click just moves the current row.
        Assert.Equal(2, fg.Row)
        Assert.Equal(mGrid.BackColor, mGrid.Cell(CellPropertySettings.flexcpBackColor, 3, 1))
    End Sub

    <Fact>
    Public Sub LogLinesHeadersAndFileLists()
        ' gLOGFile is pointed into the temporary folder for writeFGLog and restored in Finally.
        Dim log = Path.Combine(mTemp, "grid.log"), keep = gLOGFile
        mGrid.Rows = 1
        FGSetHeader(mGrid, "<Time|^Type|>Message")
        Assert.Equal({"Time", "Type", "Message"}, {mGrid(0, 0), mGrid(0, 1), mGrid(0, 2)})
        ' For the third column, > sets the data alignment to the right while the header cell stays
        ' centred.
        Assert.Equal({TextAlignEnum.CenterCenter, TextAlignEnum.RightCenter}, {mGrid.ColumnCollection(2).TextAlignFixed, mGrid.ColumnCollection(2).TextAlign})
        Try
            gLOGFile = log
            writeFGLog(mGrid, "啟動", "ok")
        Finally
            gLOGFile = keep
        End Try
        Assert.Equal({"啟動", "ok"}, {mGrid(1, 1), mGrid(1, 2)})
        ' The new log line becomes the current row.
        Assert.Equal(1, mGrid.Row)
        ' The file is read in the system default encoding, and its last line ends with
        ' type:message.
        Assert.EndsWith("啟動:ok", File.ReadAllText(log, Text.Encoding.Default).Trim())
        ' An empty type and message clear the grid back to its header.
        writeFGLog(mGrid, "", "")
        Assert.Equal(1, mGrid.Rows)

        For Each n In {"b.txt", "a.txt", "c.log"}
            File.WriteAllText(Path.Combine(mTemp, n), n)
        Next
        ' Only the .txt names are listed, in no guaranteed order, so they are sorted before
        ' comparing. RowData holds each file's full path.
        FGListDirFiles(mTemp, mGrid, "*.txt")
        Assert.Equal({"a.txt", "b.txt"}, {mGrid(1, 0), mGrid(2, 0)}.OrderBy(Function(x) x))
        Assert.Equal(Path.Combine(mTemp, CStr(mGrid(1, 0))), mGrid.RowData(1))
        ' A missing folder leaves only the header.
        FGListDirFiles(Path.Combine(mTemp, "none"), mGrid, "*.txt")
        Assert.Equal(1, mGrid.Rows)
    End Sub

    <Fact>
    Public Sub FGLoadFillsRowsFromARecordset()
        mGrid.Rows = 1
        FGLoad(mGrid, New RMRST("code" & vbTab & "name;RECORD_2;A1" & vbTab & "咖啡;B2" & vbTab & "茶"))
        ' The column count follows the two fields, and the rows are the header plus two records.
        Assert.Equal({3, 2}, {mGrid.Rows, mGrid.Cols})
        Assert.Equal({"A1", "咖啡", "茶"}, {mGrid(1, 0), mGrid(1, 1), mGrid(2, 1)})
    End Sub

    ''' <summary>Runs body with goFC on a new SQLite file holding a small menu table.</summary>
    Friend Shared Sub WithMenu(body As Action)
        Dim db = Path.Combine(Path.GetTempPath(), "autowb-menu-" & Guid.NewGuid().ToString("N") & ".db")
        ' goFC is kept and restored because the other code shares it.
        Dim keep = FitsDB.goFC
        FitsDB.goFC = New FitsConnection("Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=" & db)
        Try
            FitsDB.goFC.ExecuteCMD("CREATE TABLE menu (code TEXT, name TEXT, price NUMERIC)")
            FitsDB.goFC.ExecuteCMD("INSERT INTO menu VALUES ('A1', '咖啡', 12.5), ('B2', '紅茶', 30), ('C3', '綠茶', 25)")
            body()
        Finally
            ' Closed before the file is deleted, so the connection doesn't hold it open.
            FitsDB.goFC.Close()
            FitsDB.goFC = keep
            File.Delete(db)
        End Try
    End Sub

    <Fact>
    Public Sub LoadSqlAndFitsRecordset()
        WithMenu(Sub()
                     Dim fg = Items("old")
                     ' Replaces the column names with the query's and the old row with the three
                     ' records, ordered by code.
                     fg.LoadSQL("SELECT code, name, price FROM menu ORDER BY code")
                     Assert.Equal("code|name|price", fg.ColNames)
                     Assert.Equal({4, 1}, {fg.Rows, fg.FixedRows})
                     ' Item(3, 2) is C3's price, 25.
                     Assert.Equal({"A1", "咖啡", "12.5", "25"}, {fg.Item(1, "code"), fg.Item(1, "name"), fg.Item(1, "price"), fg.Item(3, 2)})
                     fg.ColNames = "price|x|code"
                     ' Loaded by name: price and code fill their columns and x stays empty.
                     fg.LoadRecordSet(FitsDB.goFC.Execute("SELECT code, price FROM menu WHERE code = 'B2'", 0), True)
                     Assert.Equal("30||B2", fg.Item(1, 0) & "|" & fg.Item(1, 1) & "|" & fg.Item(1, 2))
                 End Sub)
    End Sub

    <Fact>
    Public Sub QueryRowsGoBelowOrInPlaceOfTheCurrentRow()
        WithMenu(Sub()
                     ' The header plus x1 and x2, with row 1 current.
                     mGrid.Rows = 1
                     mGrid.Cols = 2
                     mGrid.AddItem("x1") : mGrid.AddItem("x2")
                     Dim n As Integer = -1
                     mGrid.Row = 1
                     ' The query's two rows go in below the current row. n becomes 2, the last
                     ' inserted row 3 becomes current, and its RowData is FGROWQUERY.
                     FGAddRow(mGrid, "SELECT code, name FROM menu WHERE code <> 'A1' ORDER BY code", n)
                     Assert.Equal({"x1", "B2", "C3", "x2"}, Enumerable.Range(1, 4).Select(Function(r) CStr(mGrid(r, 0))))
                     Assert.Equal({2, 3, FGROWQUERY}, {n, mGrid.Row, mGrid.RowData(3)})
                     ' The single result overwrites current row 3 instead of being inserted, and n
                     ' becomes 1.
                     FGLoadRow(mGrid, "SELECT code, name FROM menu WHERE code = 'A1'", n)
                     Assert.Equal({"x1", "B2", "A1", "x2"}, Enumerable.Range(1, 4).Select(Function(r) CStr(mGrid(r, 0))))
                     Assert.Equal({1, 3}, {n, mGrid.Row})
                     ' An empty result leaves the grid alone, and so does a grid without a current row.
                     FGLoadRow(mGrid, "SELECT code, name FROM menu WHERE code = 'none'", n)
                     mGrid.Row = -1
                     FGAddRow(mGrid, "SELECT code, name FROM menu", n)
                     ' Neither call changed the grid: still the header plus four rows.
                     Assert.Equal(5, mGrid.Rows)
                     ' Rows and columns are rebuilt from the query, ordered by price 12.5, 25, 30,
                     ' so row 1 is 咖啡, row 2 has 25 and row 3 has B2.
                     FGLoad(mGrid, "SELECT name, price, code FROM menu ORDER BY price")
                     Assert.Equal({4, 3}, {mGrid.Rows, mGrid.Cols})
                     Assert.Equal("咖啡|25|B2", mGrid(1, 0) & "|" & mGrid(2, 1) & "|" & mGrid(3, 2))
                     ' A failing query shows its error once and adds no rows; FGLoad leaves the header.
                     Dim keep = gERRFile
                     ' Error logging from the failing queries goes into the temporary folder.
                     gERRFile = Path.Combine(mTemp, "grid.err")
                     Try
                         mGrid.Row = 1
                         ' CloseBoxes runs both calls and closes their boxes; each failing call
                         ' shows one box, so there are two.
                         Assert.Equal(2, UiDriver.CloseBoxes(Sub()
                                                                 FGLoadRow(mGrid, "SELECT nosuch FROM menu", n)
                                                                 FGAddRow(mGrid, "SELECT nosuch FROM menu", n)
                                                             End Sub, 2))
                         ' Row 1 still holds 咖啡 and the grid still has four rows.
                         Assert.Equal("咖啡|4", mGrid(1, 0) & "|" & mGrid.Rows)
                         Assert.Equal(1, UiDriver.CloseBoxes(Sub() FGLoad(mGrid, "SELECT nosuch FROM menu"), 1))
                         Assert.Equal(1, mGrid.Rows)
                     Finally
                         gERRFile = keep
                     End Try
                 End Sub)
    End Sub
End Class
