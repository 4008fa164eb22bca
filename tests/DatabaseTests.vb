''' <summary>
''' The database layer (FitsConnection, FitsRS, FitsData) over a fresh copy of the POS database.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Dispose closes mFC before the folder is deleted, so the database file is no longer open when
    ''' it is removed.
    ''' </summary>
    Private ReadOnly mFiles As New DatabaseFiles
    Private ReadOnly mFC As FitsConnection

    Public Sub New()
        mFC = New FitsConnection(mFiles.PosConnectionString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFC.Close()
        mFiles.Dispose()
    End Sub

    ''' <summary>
    ''' Gives the first column of the row Execute returns; used for single-value checks.
    ''' </summary>
    Private Function Scalar(ByVal psSQL As String) As String
        Return mFC.Execute(psSQL)(0)
    End Function

    <Fact>
    Public Sub OpenRunsSqlAndTransactions()
        Assert.True(mFC.IsOpen)
        Assert.Equal(DBType.SQLite, mFC.Dscp)
        Dim liCount As Integer
        ' liCount receives the number of rows the statement changed.
        Assert.True(mFC.ExecuteCMD("insert into menutype (TypeNo, TypeName) values (1, 'Rice')", liCount))
        Assert.Equal(1, liCount)

        mFC.BeginTrans()
        mFC.ExecuteCMD("insert into menutype (TypeNo, TypeName) values (2, 'Noodle')")
        ' The rolled-back insert must leave no row; the count of 1 checked below proves it.
        mFC.RollbackTrans()
        mFC.BeginTrans()
        mFC.ExecuteCMD("update menutype set TypeName = 'Rices' where TypeNo = 1", liCount)
        mFC.CommitTrans()
        Assert.Equal(1, liCount)
        ' SQLite's || joins the count and the max name into one value, "1 Rices". This checks the
        ' rollback and the committed update in a single query.
        Assert.Equal("1 Rices", Scalar("select count(*) || ' ' || max(TypeName) from menutype"))
        mFC.Close()
        ' Open with no argument reopens with the kept connection string, and the committed change
        ' must still be there.
        Assert.True(mFC.Open())
        Assert.EndsWith("pos.db", mFC.ConnectionString)
        Assert.Equal("Rices", Scalar("select TypeName from menutype"))

        Assert.ThrowsAny(Of Exception)(Sub() mFC.Execute("select * from no_such_table"))
        Dim lFC As New FitsConnection
        ' The database path lies in a folder that does not exist, so Open must return False rather
        ' than throw.
        Assert.False(lFC.Open("Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=" & Path.Combine(mFiles.Folder, "none", "pos.db")))
        Assert.False(lFC.IsOpen)

        ' For SQLite the date is only quoted. With an MSDAORA provider, the same call gives
        ' TO_DATE and fills in the missing seconds as :00.
        Assert.Equal("'2024/01/31'", mFC.QuotDate("2024/01/31"))
        Assert.Equal("TO_DATE('2024/01/31 08:05:00','yyyy/mm/dd hh24:mi:ss')",
                     New FitsConnection(Nothing, "Provider=MSDAORA;Data Source=pos").QuotDate("2024/01/31 08:05"))
    End Sub

    <Fact>
    Public Sub RowsAreReadAndExported()
        ' Price1 is stored as 12.000 but is expected to read back as "12", so numeric text loses
        ' its trailing zeros.
        mFC.ExecuteCMD("insert into menuitem (TypeNo, ItemNo, ItemName, Price1, Price2, filedate) values (1, 2, 'Tea', 12.000, 12.5, '2024/01/31 08:05:00')")
        ' The doubled quote is SQL escaping, so the stored name is O'Neil; the quoted exports
        ' below must escape it again.
        mFC.ExecuteCMD("insert into menuitem (TypeNo, ItemNo, ItemName, Price1) values (1, 3, 'O''Neil', 0)")
        Dim lRS As FitsRS = mFC.ExecuteSet("select rno, ItemName, Price1, Price2, filedate from menuitem order by ItemNo")
        Assert.Equal("Tea", lRS("itemname"))
        Assert.Equal("12", lRS("Price1"))
        Assert.Equal("12.5", lRS(3))
        Assert.Equal("2024/01/31 08:05:00", lRS("FileDate"))
        Assert.Equal(FitsDataType.Numeric, lRS.DataType(2))
        ' An unknown field name gives an empty string, not an error.
        Assert.Equal("", lRS("NoSuchField"))
        ' Field 0 is rno, so indexes 1 to 4 are the other columns. The line exports below also
        ' leave rno out.
        Assert.Equal("ItemName,Price1,Price2,filedate", String.Join(",", Enumerable.Range(1, 4).Select(Function(i) lRS.FieldName(i))))
        ' With quoting on, text and date values are wrapped in single quotes and numbers are not.
        Assert.Equal("'Tea'|12|12.5|'2024/01/31 08:05:00'", lRS.WriteToLine(True, "|"))

        Dim lsFile As String = Path.Combine(mFiles.Folder, "menuitem.csv")
        Assert.True(lRS.WriteToCSV(lsFile, "menuitem"))
        ' The file starts with a TABLECSV_ line and a column line. In the second row, the missing
        ' Price2 is written as 0 and the missing filedate as NULL.
        Assert.Equal({"TABLECSV_menuitem", "ItemName,Price1,Price2,filedate", "'Tea',12,12.5,'2024/01/31 08:05:00'", "'O''Neil',0,0,NULL"},
                     File.ReadAllLines(lsFile))
        ' The CSV export leaves the recordset at EOF, so MoveFirst is needed before writing again.
        Assert.True(lRS.EOF)
        lRS.MoveFirst()
        Assert.True(lRS.WriteToFile(lsFile, "", True, False, ";"))
        Assert.Equal("O'Neil;0;0;NULL", File.ReadAllLines(lsFile).Last())
        ' A recordset from Execute is expected to reject MoveFirst, unlike the ExecuteSet one
        ' rewound above.
        Assert.Throws(Of Exception)(Sub() mFC.Execute("select * from menuitem").MoveFirst())

        Dim lJoin As FitsRS = mFC.ExecuteSet("select a.ItemName, b.ItemName, b.ItemNo from menuitem a join menuitem b on b.ItemNo = a.ItemNo + 1")
        ' Two columns are named ItemName, and the name lookup is expected to give the first, "Tea"
        ' from a.
        Assert.Equal("Tea|3", lJoin("ItemName") & "|" & lJoin("ItemNo"))
        ' The error form raised by the failed write is closed by the driver, so the call can
        ' return.
        UiDriver.Answer(Of Windows.Forms.Form)(Sub(f) f.Close())
        Assert.False(lJoin.WriteToFile(Path.Combine(mFiles.Folder, "none", "join.csv")))
        ' A NULL text value fails the ADO export.
        Assert.False(bmADODB.WriteToCSV(Path.Combine(mFiles.Folder, "ado.csv"), "menuitem", mFC.Connection.Execute("select ItemName, Remark from menuitem")))
    End Sub

    <Fact>
    Public Sub MenuIsExportedAsJson()
        ' char(13, 10) puts CR LF into the remark, and it must survive the JSON export.
        mFC.ExecuteCMD("insert into menutype (TypeNo, TypeName, Remark) values (1, 'Tea', 'hot' || char(13, 10) || 'cold')")
        mFC.ExecuteCMD("insert into menuitem (TypeNo, ItemNo, ItemName, ImgFile) values (1, 2, 'Milk tea', 'C:\img\tea.jpg')")
        ' Menu2JSON reads the shared FitsDB.goFC, so the test's connection is assigned to it
        ' first.
        FitsDB.goFC = mFC
        FitsDB.Menu2JSON(mFiles.Folder, "N")
        Dim lType = Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(Path.Combine(mFiles.Folder, "MenuType.json")))
        Assert.Equal("hot" & vbCrLf & "cold", lType(0)("Remark").ToString())
        Dim lItem = Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(Path.Combine(mFiles.Folder, "MenuItem.json")))
        ' The backslashes in the path must survive JSON escaping and parsing.
        Assert.Equal("C:\img\tea.jpg", lItem(0)("ImgFile").ToString())
        Dim lRows = Newtonsoft.Json.Linq.JArray.Parse(FitsDB.Rst2JsonStr(mFC.ExecuteSet("select ItemName, ImgFile from menuitem")))
        Assert.Equal("C:\img\tea.jpg", lRows(0)("ImgFile").ToString())
        ' pos.db has no menunote table.
        Assert.False(File.Exists(Path.Combine(mFiles.Folder, "MenuNote.json")))

        ' A failed first query leaves no recordset to write.
        mFC.ExecuteCMD("drop table menutype")
        ' With menutype dropped, Menu2JSON must still return. Running it on a task with a timeout
        ' turns a hang into a failure.
        Assert.True(Threading.Tasks.Task.Run(Sub() FitsDB.Menu2JSON(mFiles.Folder, "N")).Wait(20000))
    End Sub

    <Fact>
    Public Sub ParametersAreSetAndRead()
        Dim lsValue As String = "x"
        ' A missing parameter gives False and sets the output to "".
        Assert.False(mFC.GetParamValue("CustItemRemark", lsValue))
        Assert.Equal("", lsValue)
        ' When the parameter is absent, Param returns the given default.
        Assert.Equal("N", mFC.Param("CustItemRemark", "N"))
        Assert.True(mFC.SetParamValue("CustItemRemark", "Y"))
        ' Param also works as a settable property. Setting the existing key updates its row, so
        ' the query below finds one row with upddate set.
        mFC.Param("CustItemRemark") = "Z"
        Assert.True(mFC.GetParamValue("CustItemRemark", lsValue))
        Assert.Equal("Z", lsValue)
        Assert.Equal("1", Scalar("select count(*) from xxparam where upddate is not null"))

        Dim lCnt As ADODB.Connection = Nothing
        Assert.True(ConnectADO(mFiles.PosConnectionString("ado.db"), lCnt))
        lCnt.Close()
        ' On a closed ADO connection the lookup must return False.
        Assert.False(bmADODB.GetParamValue("CustItemRemark", lsValue, lCnt))
    End Sub

    <Fact>
    Public Sub CodesAreSetAndRead()
        mFC.CodeDscp("TAKEOUT_NOTE", "N1") = "LESS ICE"
        ' Setting the same type and code a second time must update the row, not add another.
        mFC.CodeDscp("TAKEOUT_NOTE", "N1") = "NO ICE"
        ' With no where clause, this gives the single xxcode row its ProgCode and Remark.
        mFC.ExecuteCMD("update xxcode set ProgCode = 'P', Remark = 'cold'")
        Dim lsDscp As String = "", lsProg As String = "", lsRemark As String = ""
        Assert.True(mFC.GetCode("TAKEOUT_NOTE", "N1", lsDscp, lsProg, lsRemark))
        Assert.Equal("NO ICE|P|cold", lsDscp & "|" & lsProg & "|" & lsRemark)
        Assert.False(mFC.GetCode("TAKEOUT_NOTE", "N2"))
        Assert.True(mFC.GetCodeDscp("TAKEOUT_NOTE", "N1", lsDscp))
        Assert.Equal("NO ICE", mFC.CodeDscp("TAKEOUT_NOTE", "N1"))
        ' The reverse lookup is expected to ignore case: "no ice" finds N1, while an unknown text
        ' gives "".
        Assert.Equal("N1", mFC.Code("TAKEOUT_NOTE", "no ice"))
        Assert.Equal("", mFC.Code("TAKEOUT_NOTE", "hot"))
        ' The indexer with a type and a code returns the Remark column, not the description.
        Assert.Equal("cold", mFC("TAKEOUT_NOTE", "N1"))
        Assert.Equal("", mFC.CodeRemark("TAKEOUT_NOTE", "N2"))
        mFC.CodeDscp("Takeout_Note", "N3") = "Less Ice"
        Assert.Equal("N3", mFC.Code("Takeout_Note", "Less Ice"))

        ' pos.db has no ID_Right table; a closed connection fails every query.
        Dim lCnt As ADODB.Connection = Nothing, lOld As ADODB.Connection = gCnt
        ' ChkRight reads the global gCnt, so the test connection is swapped in and the old value
        ' is restored right after.
        Assert.True(ConnectADO(mFiles.PosConnectionString("ado.db"), lCnt))
        gCnt = lCnt
        Assert.False(bmADODB.ChkRight("G1", "AutoWB"))
        gCnt = lOld
        lCnt.Close()
        Assert.False(bmADODB.GetCodeDscp("TAKEOUT_NOTE", "N1", lsDscp, , lCnt))
    End Sub

    <Fact>
    Public Sub ApplicationLogGetsARow()
        mFC.WriteAPLog("AutoWB", "Import", "order 12")
        Dim lRS As FitsRS = mFC.Execute("select * from xxaplog")
        Assert.Equal("AutoWB|" & Format(Today, "yyyyMMdd") & "|order 12|Import", lRS("ProgID") & "|" & lRS("ActionID") & "|" & lRS("LogMsg") & "|" & lRS("Remark"))
        Assert.StartsWith(Format(Today, "yyyy/MM/dd"), lRS("filedate"))
    End Sub

    <Fact>
    Public Sub RowsAreFoundAndDeletedByKeyAndRNo()
        For Each lsCode In {"A", "B", "C"}
            mFC.ExecuteCMD("insert into xxcode (CodeType, Code) values ('T', '" & lsCode & "')")
        Next
        Assert.True(mFC.DataExists("xxcode", "Code", "B"))
        ' rno follows insertion order here, so rno 2 is B.
        Assert.Equal("B", mFC.GetRecByRNo("xxcode", 2).Fields("Code").Value)
        ' An rno with no row gives an empty recordset at EOF.
        Assert.True(mFC.GetRecByRNo("xxcode", 9).EOF)
        Assert.True(mFC.DelByKey("xxcode", "Code", "B"))
        Assert.False(mFC.DataExists("xxcode", "Code", "B"))
        ' After B is removed, deleting rno 1 removes A and leaves only C.
        Assert.True(mFC.DelByRNo("xxcode", 1))
        Assert.Equal("C", Scalar("select group_concat(Code) from xxcode"))
        ' A missing table makes DelByKey return False rather than throw.
        Assert.False(mFC.DelByKey("no_such_table", "Code", "C"))

        Assert.True(mFC.TableExists("po_h"))
        Assert.False(mFC.TableExists("po_x"))
        Assert.True(mFC.FieldExists("po_i", "KPType"))
        Assert.False(mFC.FieldExists("po_i", "KPTypes"))
        Dim lsTables As String() = {"menuitem", "menutype", "po_h", "po_i", "xxaplog", "xxcode", "xxno", "xxparam"}
        ' GetTableNames is expected to list only base tables, sorted by name. After the view is
        ' created, GetTables also includes v_code in its sorted place, between po_i and xxaplog.
        Assert.Equal(lsTables, mFC.GetTableNames())
        mFC.ExecuteCMD("create view v_code as select * from xxcode")
        Assert.Equal(lsTables.Take(4).Concat({"v_code"}).Concat(lsTables.Skip(4)), mFC.GetTables())
        Assert.Equal(lsTables, mFC.GetTableNames())

        ' SQLite has no TRUNCATE statement.
        Assert.False(mFC.Truncate("xxcode"))
        ' The failed Truncate must leave the rows in place.
        Assert.True(mFC.DataExists("xxcode", "Code", "C"))
    End Sub

    <Fact>
    Public Sub NumbersAreGiven()
        Dim liNo As Integer, lsNo As String = ""
        ' The first number for a new key is 1, formatted as the prefix, a dash and three
        ' zero-padded digits.
        Assert.True(mFC.GetNextXXNo("PO", "2024", liNo, lsNo))
        Assert.Equal("1 2024-001", liNo & " " & lsNo)
        Assert.True(mFC.GetNextXXNo("PO", "2024", liNo, lsNo))
        Assert.Equal("2 2024-002", liNo & " " & lsNo)
        mFC.ExecuteCMD("update xxno set NoNext = 1000")
        mFC.GetNextXXNo("PO", "2024", liNo, lsNo)
        ' With NoNext at 1000, the expected text is the prefix followed directly by the four
        ' digits, with no dash.
        Assert.Equal("20241000", lsNo)
        mFC.ExecuteCMD("insert into menutype (TypeNo) values (5)")
        mFC.ExecuteCMD("insert into menutype (TypeNo) values (6)")
        Assert.Equal(2, mFC.GetNewRNo())

        ' Over a Jet connection the number is kept through a recordset's AddNew and Update.
        Dim lJet As New FitsConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mFiles.Copy("pos.db", "pos.mdb"))
        Assert.Equal(DBType.Access, lJet.Dscp)
        For liTry As Integer = 1 To 2
            Assert.True(lJet.GetNextXXNo("PO", "A", liNo, lsNo))
            Assert.Equal(liTry & " A-00" & liTry, liNo & " " & lsNo)
        Next
        ' Two calls leave one xxno row with NoNext 3, the next number to hand out, and upddate not
        ' earlier than filedate.
        Assert.Equal("1|3", lJet.Execute("select count(*) || '|' || max(NoNext) from xxno where upddate >= filedate")(0))
        lJet.Close()

        Dim lsCnt As String = mFiles.PosConnectionString("ado.db")
        Dim lCnt As ADODB.Connection = Nothing
        Assert.True(ConnectADO(lsCnt, lCnt))
        ' SetDBType is given the connection string before the module-level GetNextXXNo runs on the
        ' ADO connection.
        bmADODB.SetDBType(lsCnt)
        Assert.True(bmADODB.GetNextXXNo("PO", "2024", liNo, lsNo, lCnt))
        Assert.Equal("1 2024-001", liNo & " " & lsNo)
        lCnt.Close()

        ' A number table that can be read but not updated.
        mFC.ExecuteCMD("alter table xxno rename to xxno0")
        ' A plain SQLite view without INSTEAD OF triggers can be read but not updated, so the
        ' counter cannot be advanced.
        mFC.ExecuteCMD("create view xxno as select * from xxno0")
        ' Closes the error form the failure raises.
        UiDriver.Answer(Of Windows.Forms.Form)(Sub(f) f.Close())
        Assert.False(mFC.GetNextXXNo("PO", "2024", liNo, lsNo))
    End Sub

    <Fact>
    Public Sub TextIsWrittenAndLoaded()
        mFC.ExecuteCMD("insert into menutype (TypeNo, TypeName, Remark, filedate) values (1, 'Rice', '', '2024/01/31')")
        mFC.ExecuteCMD("insert into menutype (TypeNo, TypeName) values (2, 'Tea')")
        Dim lsFile As String = Path.Combine(mFiles.Folder, "menutype.txt")
        ' The header line lists every menutype column, including the Price*Cap columns the inserts
        ' left empty.
        Assert.True(mFC.WriteText("select * from menutype order by TypeNo", lsFile))
        Assert.Equal("TypeNo,TypeName,Price1Cap,Price2Cap,Price3Cap,Remark,filedate,upddate", File.ReadLines(lsFile).First())

        Dim lTarget As New FitsConnection(mFiles.PosConnectionString("copy.db"))
        Dim liRecs, liErrs As Integer
        ' The appended line carries only two values.
        File.AppendAllText(lsFile, "3,'Soup'" & vbCrLf)
        Assert.True(lTarget.LoadText(lsFile, "menutype", liRecs, liErrs))
        ' The expected counts are 3 and 1 for the two written rows plus the short appended line.
        Assert.Equal("3 1", liRecs & " " & liErrs)
        Dim lRS As FitsRS = lTarget.Execute("select * from menutype order by TypeNo")
        ' filedate is taken from the file, and upddate stays empty after loading.
        Assert.Equal("1|Rice|2024/01/31|", lRS("TypeNo") & "|" & lRS("TypeName") & "|" & lRS("filedate") & "|" & lRS("upddate"))
        lRS.MoveNext()
        Assert.Equal("2|Tea|", lRS("TypeNo") & "|" & lRS("TypeName") & "|" & lRS("filedate"))
        Assert.False(lTarget.LoadText(Path.Combine(mFiles.Folder, "none.txt"), "menutype", liRecs, liErrs))

        ' A quoted value containing a comma must load as a single field.
        File.WriteAllLines(lsFile, {"TypeNo,TypeName", "7,'Rice, fried'"})
        Assert.True(bmADODB.LoadText2DB(lsFile, "menutype", lTarget.Connection, liRecs, liErrs))
        Assert.Equal("1 0", liRecs & " " & liErrs)
        Assert.Equal("Rice, fried", lTarget.Execute("select TypeName from menutype where TypeNo = 7")(0))
        lTarget.Close()
    End Sub

    <Fact>
    Public Sub TableRowIsSavedAndLoadedOverFitsConnection()
        Dim lRow As New FitsData("po_h", mFC)
        lRow.Item("OrderNo") = "0012_F2401311230"
        lRow.Item("OrderDate") = "2024/01/31 12:30:00"
        lRow.Item("Amt") = "120.50"
        ' This FileDate is expected to be replaced, since the row read below has today's date.
        lRow.FileDate = "1999/01/01"
        ' Saving a row with no rno inserts it and fills RNo from the new row.
        Assert.True(lRow.Save(mFC))
        Assert.Equal(1, lRow.RNo)
        lRow.Item("Amt") = "99"
        lRow.Remark = "it's late"
        ' The second Save updates the same row, so the count stays 1. The apostrophe in Remark
        ' must be escaped in the SQL.
        Assert.True(lRow.Save(mFC))
        Assert.Equal("1", Scalar("select count(*) from po_h"))

        Dim lRead As New FitsData("po_h", mFC.Execute("select * from po_h"))
        ' Keys are matched regardless of case (rno, orderno), and ShipDate, never set, reads back
        ' empty.
        Assert.Equal("1|0012_F2401311230|2024/01/31 12:30:00||99|it's late",
                     String.Join("|", {"rno", "orderno", "OrderDate", "ShipDate", "Amt", "Remark"}.Select(Function(k) lRead.Item(k))))
        Assert.StartsWith(Format(Today, "yyyy/MM/dd"), lRead.FileDate)
        Assert.StartsWith(Format(Today, "yyyy/MM/dd"), lRead.UpdDate)
        ' Loading from an empty result resets the row, so RNo becomes 0.
        lRead.GetData(mFC.Execute("select * from po_h where rno = 2"))
        Assert.Equal(0, lRead.RNo)
        Assert.False(New FitsData("po_x", mFC).Save(mFC))
        Assert.False(New FitsData("", mFC).AddNew(mFC))

        ' An ntext column checks that long text values are written too.
        mFC.ExecuteCMD("create table memo (rno integer primary key, Note ntext, filedate datetime)")
        Dim lMemo As New FitsData("memo", mFC)
        lMemo.Item("Note") = "a long note"
        Assert.True(lMemo.Save(mFC))
        Assert.Equal("'a long note'", mFC.ExecuteSet("select Note from memo").WriteToLine())
    End Sub

    <Fact>
    Public Sub TableRowIsSavedAndLoadedOverAdoConnection()
        Dim lsCnt As String = mFiles.PosConnectionString("ado.db")
        Dim lCnt As ADODB.Connection = Nothing
        Assert.True(ConnectADO(lsCnt, lCnt))
        bmADODB.SetDBType(lsCnt)
        Dim lRow As New FitsData("po_i")
        lRow.Item("ItemName") = "Tea"
        lRow.Item("Qty") = "2"
        ' A dash-separated date is expected to read back with slashes.
        lRow.Item("ShipDate") = "2024-01-31"
        Assert.True(lRow.AddNew(lCnt))
        Assert.True(lRow.AddNew(lCnt))
        ' Each AddNew inserts a new row, and RNo holds the latest one, 2.
        Assert.Equal(2, lRow.RNo)
        lRow.Item("Qty") = "3"
        Assert.True(lRow.Update(lCnt))

        Dim lRead As New FitsData("po_i", lCnt.Execute("select * from po_i order by rno desc"))
        Assert.Equal("2|Tea|3|2024/01/31",
                     String.Join("|", {"rno", "ItemName", "Qty", "ShipDate"}.Select(Function(k) lRead.Item(k))))
        Assert.StartsWith(Format(Today, "yyyy/MM/dd"), lRead.UpdDate)
        lRead.GetData(lCnt.Execute("select * from po_i where rno = 1"))
        ' Row 1 was never updated, so it keeps Qty 2 and has an empty upddate. Reading it also
        ' clears the Remark kept from before.
        Assert.Equal("2||", lRead.Item("Qty") & "|" & lRead.UpdDate & "|" & lRead.Item("Remark"))
        Assert.False(New FitsData("po_x").Update(lCnt))

        lCnt.Execute("create table memo (rno integer primary key, Note ntext, filedate datetime, upddate datetime)")
        Dim lMemo As New FitsData("memo")
        lMemo.Item("Note") = "a long note"
        Assert.True(lMemo.AddNew(lCnt))
        Assert.Equal("a long note", lCnt.Execute("select Note from memo").Fields(0).Value)
        lCnt.Close()
    End Sub
End Class
