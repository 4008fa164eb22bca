' RMDB pumps the window messages (DoEvents) on every call, so these run in turn with the screen tests.
<Collection("Screens")>
Public Class RelayTests
    Implements IClassFixture(Of RelayFixture)

    ''' <summary>
    ''' The class fixture shared by every test in this class; it supplies the folder, port,
    ''' connection strings and connections.
    ''' </summary>
    Private ReadOnly fx As RelayFixture

    Public Sub New(ByVal fixture As RelayFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' A unique name in the fixture's folder, so the exports of different tests never share a file.
    ''' </summary>
    Private Function TempFile() As String
        Return Path.Combine(fx.Folder, Guid.NewGuid().ToString("N") & ".csv")
    End Function

    <Fact>
    Public Sub OpenLogsInOrTellsWhyNot()
        Dim cnt As New RMDB(fx.ConnectionString())
        Assert.True(cnt.Open())
        Assert.Equal("1.00", cnt.RMVersion)
        Assert.Equal(DBType.SQLite, cnt.Dscp)
        ' Execute gives a recordset whose Item(0) is the first field as a string.
        Assert.Equal("1", cnt.Execute("SELECT 1").Item(0))

        ' With the argument "wrong", the relay refuses the login, and ErrorMessage carries its
        ' text.
        Dim refused As New RMDB(fx.ConnectionString("wrong"))
        Assert.False(refused.Open())
        Assert.Equal("login refused", refused.ErrorMessage)

        ' Without a host key, Open fails before any connection is tried, with its own message.
        Dim noHost As New RMDB("Port=" & fx.Port)
        Assert.False(noHost.Open())
        Assert.Equal("未設定主機IP", noHost.ErrorMessage)

        ' Binding port 0 lets the system pick a free port; stopping the listener leaves a port on
        ' which nobody listens, so the connect fails.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim closedPort As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim nobody As New RMDB("host=127.0.0.1;Port=" & closedPort & ";CmdLens=8")
        Assert.False(nobody.Open())
        Assert.Equal("連線失敗", nobody.ErrorMessage)

        ' A relay that closes the connection without the end byte: the login fails instead of hanging.
        Dim closing As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closing.Start()
        ' Accepts one client, reads once, then closes the connection without sending any reply.
        Dim server = Threading.Tasks.Task.Run(Sub()
                                                  Using c = closing.AcceptTcpClient()
                                                      c.GetStream().Read(New Byte(4095) {}, 0, 4096)
                                                  End Using
                                              End Sub)
        ' Open runs on a task, so a hang shows up as Wait timing out after 10 s instead of
        ' stopping the test run.
        Dim login = Threading.Tasks.Task.Run(Function() New RMDB("host=127.0.0.1;Port=" & CType(closing.LocalEndpoint, Net.IPEndPoint).Port & ";CmdLens=8").Open())
        Assert.True(login.Wait(10000))
        Assert.False(login.Result)
        closing.Stop()
    End Sub

    <Fact>
    Public Sub SelectGivesRecordsetToWalk()
        Dim cnt = fx.Connect()
        cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName, Price1, upddate) VALUES ('W1', '甲', 12.5, '2026-12-01 10:30:00'), ('W2', 'b', 3, NULL), ('W3', 'c', 0, NULL)")
        Dim rs As RMRST = cnt.Execute("select ItemCode, ItemName, Price1, upddate from menuitem where ItemCode like 'W%' order by ItemCode")
        Assert.Equal("00", rs.ReturnCode)
        Assert.Equal(3, rs.RecordCount)
        Assert.Equal(4, rs.FieldCount)
        Assert.Equal("ItemName", rs.FieldName(1))
        ' The name is matched ignoring case and the surrounding blanks, so " PRICE1 " finds column
        ' 2.
        Assert.Equal(2, rs.IndexOf(" PRICE1 "))
        ' Index 4 lies past the four fields and gives Unknown.
        Assert.Equal("Text Text Numeric DateTime Unknown", String.Join(" ", Enumerable.Range(0, 5).Select(Function(i) rs.DataType(i))))
        Assert.Equal("W1", rs.Item(0))
        Assert.Equal("甲", rs.Item("ITEMNAME"))
        Assert.Equal("2026/12/01 10:30:00", rs.Item("upddate"))
        Assert.Equal("", rs.Item("nosuch"))
        ' MoveNext returns False when it lands on a row (here W2) and True when it passes the last
        ' one, as after MoveLast below, where Item(0) then gives "".
        Assert.False(rs.MoveNext())
        Assert.Equal("W2", rs.Item(0))
        rs.MoveLast()
        Assert.Equal("W3", rs.Item("itemcode"))
        Assert.True(rs.MoveNext())
        Assert.Equal("", rs.Item(0))
        rs.MoveFirst()
        ' MovePrevious from the first row likewise returns True because it passes the start.
        Assert.True(rs.MovePrevious())
        Assert.False(rs.IsNull)

        rs.KeyField = "ItemCode"
        ' The key is matched ignoring case, so "w2" finds W2.
        Assert.Equal("b", rs.DataByKey("w2", "itemname"))
        Assert.Equal("", rs.DataByKey("W9", "itemname"))

        Dim none As RMRST = cnt.Execute("select ItemCode from menuitem where 1 <> 1")
        Assert.True(none.EOF)
        Assert.True(none.IsNull)
        ' An empty result still reports its field names.
        Assert.Equal("ItemCode", none.FieldName(0))
    End Sub

    <Fact>
    Public Sub LongRepliesArriveWhole()
        Dim cnt = fx.Connect()
        ' Inserts 300 rows through a recursive CTE, so the reply is long enough that it has to
        ' arrive in several pieces and be joined.
        cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName, Price1) WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 300) " &
                    "SELECT printf('L%03d', i), '雞腿便當第' || i || '號', i * 1.5 FROM n")
        Dim rs As RMRST = cnt.Execute("select ItemCode, ItemName, Price1 from menuitem where ItemCode like 'L%' order by ItemCode")
        Assert.Equal(300, ColumnValues(rs).Count)
        rs.MoveLast()
        ' Text values are quoted and numbers are not; 300 * 1.5 comes back as 450.
        Assert.Equal("'L300','雞腿便當第300號',450", rs.WriteToLine())
    End Sub

    <Fact>
    Public Sub RecordsetWritesFileCsvAndLine()
        Dim cnt = fx.Connect()
        cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName, Price1, upddate) VALUES ('F1', 'O''Neil', 7.25, '2026-12-02 08:00:00'), ('F2', '乙', 1, NULL)")
        Const Query As String = "select rno, ItemCode, ItemName, Price1, upddate from menuitem where ItemCode like 'F%' order by ItemCode"
        Dim rs As RMRST = cnt.Execute(Query)
        ' rno is selected first but left out of the line; the doubled quote is written back
        ' doubled.
        Assert.Equal("'F1','O''Neil',7.25,'2026/12/02 08:00:00'", rs.WriteToLine())
        ' Without quoting and with | as the separator, O'Neil keeps a single quote.
        Assert.Equal("F1|O'Neil|7.25|2026/12/02 08:00:00", rs.WriteToLine(False, "|"))

        Dim file = TempFile()
        ' Writes a TABLECSV_ line with the table name, the field names without rno, then each row
        ' from the current one, with NULL for a null; it leaves rs at EOF.
        Assert.True(rs.WriteToFile(file, "menuitem"))
        Assert.True(rs.EOF)
        Assert.Equal({"TABLECSV_menuitem", "ItemCode,ItemName,Price1,upddate", "'F1','O''Neil',7.25,'2026/12/02 08:00:00'", "'F2','乙',1,NULL"},
                     IO.File.ReadAllLines(file, Text.Encoding.Default))
        rs.MoveLast()
        ' With append set and rs on its last row, two lines are added to the four already there,
        ' ending with F2's row.
        Assert.True(rs.WriteToCSV(file, "", True))
        Assert.Equal("'F2','乙',1,NULL", IO.File.ReadAllLines(file, Text.Encoding.Default).Last())
        Assert.Equal(6, IO.File.ReadAllLines(file, Text.Encoding.Default).Length)

        Dim written = TempFile()
        Assert.True(cnt.WriteText(Query, written))
        ' WriteText writes the same lines as WriteToFile without its TABLECSV_ line.
        Assert.Equal(IO.File.ReadAllLines(file, Text.Encoding.Default).Skip(1).Take(3), IO.File.ReadAllLines(written, Text.Encoding.Default))
        ' An empty result writes nothing and returns False.
        Assert.False(cnt.WriteText("select ItemCode from menuitem where 1 <> 1", TempFile()))
        Assert.False(cnt.Execute("select ItemCode from menuitem where 1 <> 1").WriteToCSV(written))

        ' A file that cannot be created: its error box is closed, and the export reports failure.
        rs.MoveFirst()
        ' The error box is modal on this thread, so a Windows Forms timer, which ticks inside the
        ' box's message loop, closes it.
        Dim box As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler box.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f.Modal AndAlso f.Visible).ToList().ForEach(Sub(f) f.Close())
        box.Start()
        Assert.False(rs.WriteToFile(Path.Combine(fx.Folder, "nosuch", "x.csv")))
        box.Stop()
    End Sub

    <Fact>
    Public Sub StatementsGiveAffectedRowsAndErrorsTheirMessage()
        Dim cnt = fx.Connect()
        Dim affected As Integer = -1
        Dim rs As RMRST = cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName, Price1) VALUES ('S1', 'a', 1), ('S2', 'b', 2), ('S3', 'c', 3)", affected)
        Assert.Equal(3, affected)
        ' For a statement, RecordCount also reports the affected rows.
        Assert.Equal(3, rs.RecordCount)
        cnt.SQL = "UPDATE menuitem SET Price1 = Price1 * 10 WHERE ItemCode IN ('S1', 'S2')"
        ' With the SQL left out, Execute runs cnt.SQL; 2 rows change, and S2 becomes 2 * 10 = 20.
        cnt.Execute(, affected)
        Assert.Equal(2, affected)
        Assert.Equal("20", cnt.Execute("select Price1 from menuitem where ItemCode = 'S2'").Item(0))
        cnt.Execute("DELETE FROM menuitem WHERE ItemCode LIKE 'S%'", affected)
        Assert.Equal(3, affected)
        ' Repeating the delete affects 0 rows.
        cnt.Execute("DELETE FROM menuitem WHERE ItemCode LIKE 'S%'", affected)
        Assert.Equal(0, affected)

        rs = cnt.Execute("select * from nosuch")
        Assert.NotEqual("00", rs.ReturnCode)
        ' On failure, ReturnCode is not "00", Message carries the database's text, and the
        ' recordset is empty.
        Assert.Contains("no such table: nosuch", rs.Message)
        Assert.True(rs.EOF)
        rs = cnt.Execute("UPDATE menuitem SET nosuch = 1", affected)
        Assert.NotEqual("00", rs.ReturnCode)
        Assert.Contains("nosuch", rs.Message)
        Assert.Equal(0, affected)
    End Sub

    <Fact>
    Public Sub ParamsAndCodesAreLookedUp()
        Dim cnt = fx.Connect()
        cnt.Execute("INSERT INTO xxparam (ParamID, ParamValue) VALUES ('ShopID', 'S01'), ('Blank', '')")
        cnt.Execute("INSERT INTO xxcode (CodeType, Code, Dscp, ProgCode, Remark) VALUES ('Takeout_Note', 'N1', '少冰', 'P1', 'R1')")
        ' The default member reads the param value.
        Assert.Equal("S01", cnt("ShopID"))
        Assert.Equal("def", cnt.Param("Missing", "def"))
        ' A blank value counts as missing, so the default comes back.
        Assert.Equal("def", cnt.Param("Blank", "def"))
        Dim value As String = "x"
        ' The id is trimmed before lookup; a blank value gives False and sets value to "".
        Assert.True(cnt.GetParamValue(" ShopID ", value))
        Assert.Equal("S01", value)
        Assert.False(cnt.GetParamValue("Blank", value))
        Assert.Equal("", value)
        Assert.False(cnt.GetParamValue("", value))

        Dim dscp = "", progCode = "", remark = ""
        ' Dscp, ProgCode and Remark come back through the three arguments passed by reference.
        Assert.True(cnt.GetCode("Takeout_Note", "N1", dscp, progCode, remark))
        Assert.Equal({"少冰", "P1", "R1"}, {dscp, progCode, remark})
        Assert.Equal("少冰", cnt.CodeDscp("Takeout_Note", "N1"))
        Assert.False(cnt.GetCode("Takeout_Note", "N9"))
        Assert.Equal("", cnt.CodeDscp("Takeout_Note", "N9"))
    End Sub

    <Fact>
    Public Sub ExistsChecksTablesFieldsAndData()
        Dim cnt = fx.Connect()
        cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName) VALUES ('E1', 'x,y')")
        ' Matched ignoring case and the surrounding blanks; an empty name gives False.
        Assert.True(cnt.TableExists(" MENUITEM "))
        Assert.False(cnt.TableExists("nosuch"))
        Assert.False(cnt.TableExists(""))
        Assert.True(cnt.FieldExists("menuitem", "itemname"))
        Assert.False(cnt.FieldExists("menuitem", "nosuch"))
        Assert.False(cnt.FieldExists("nosuch", "ItemName"))
        Assert.True(cnt.DataExists("menuitem", "ItemCode", "E1"))
        ' A value containing a comma is matched as a whole.
        Assert.True(cnt.DataExists("menuitem", "ItemName", "x,y"))
        Assert.False(cnt.DataExists("menuitem", "ItemCode", "E9"))
        ' An empty value counts as found, while an empty field name does not.
        Assert.True(cnt.DataExists("menuitem", "ItemCode", ""))
        Assert.False(cnt.DataExists("menuitem", "", "E1"))
    End Sub

    <Fact>
    Public Sub NumbersComeFromXxnoAndNewRows()
        Dim cnt = fx.Connect()
        Dim noNext As Integer, noStr As String = ""
        ' Each NoCode and NoBy pair keeps its own counter starting at 1; T goes 1, 2, while U
        ' starts again at 1.
        Assert.True(cnt.GetNextXXNo("PO", "T", noNext, noStr))
        Assert.Equal(1, noNext)
        Assert.Equal("T-001", noStr)
        Assert.True(cnt.GetNextXXNo("PO", "T", noNext, noStr))
        Assert.Equal("T-002", noStr)
        Assert.True(cnt.GetNextXXNo("PO", "U", noNext, noStr))
        Assert.Equal("U-001", noStr)
        cnt.Execute("UPDATE xxno SET NoNext = 1000 WHERE NoCode = 'PO' AND NoBy = 'T'")
        ' Set to 1000, the number comes back as T1000 with no dash.
        Assert.True(cnt.GetNextXXNo("PO", "T", noNext, noStr))
        Assert.Equal(1000, noNext)
        Assert.Equal("T1000", noStr)

        cnt.Execute("INSERT INTO menuitem (ItemCode) VALUES ('N1')")
        ' Gives the rno of the row just inserted, which GetRecByRNo then finds.
        Dim rno As Long = cnt.GetNewRNo()
        Assert.True(rno > 0)
        Assert.Equal("N1", cnt.GetRecByRNo("menuitem", rno).Item("ItemCode"))
    End Sub

    <Fact>
    Public Sub WriteAPLogAddsLogRow()
        Dim cnt = fx.Connect()
        cnt.WriteAPLog("RelayTest", "Start", "服務啟動", "remark")
        Dim rs As RMRST = cnt.Execute("select ActionID, LogMsg, Remark, LoginWS, FileDate from xxaplog where ProgID = 'RelayTest'")
        Assert.Equal(1, rs.RecordCount)
        ' LoginWS is filled with the machine name, and FileDate with today.
        Assert.Equal({"Start", "服務啟動", "remark", Environment.MachineName}, Enumerable.Range(0, 4).Select(Function(i) rs.Item(i)))
        Assert.Equal(Today, CDate(rs.Item("FileDate")).Date)
    End Sub

    <Fact>
    Public Sub RowsAreReadAndDeletedByKeyOrRNo()
        Dim cnt = fx.Connect()
        cnt.Execute("INSERT INTO menuitem (ItemCode, ItemName) VALUES ('D1', 'one'), ('D2', 'two'), ('D3', 'three')")
        Dim rno As Long = CLng(cnt.Execute("select rno from menuitem where ItemCode = 'D2'").Item(0))
        Dim rec As RMRST = cnt.GetRecByRNo("menuitem", rno)
        Assert.Equal("two", rec.Item("ItemName"))
        ' A negative rno gives an empty recordset.
        Assert.True(cnt.GetRecByRNo("menuitem", -5).EOF)

        Assert.True(cnt.DelByRNo("menuitem", rno))
        Assert.True(cnt.DelByKey("menuitem", "ItemCode", "D3"))
        Assert.Equal({"D1"}, ColumnValues(cnt.Execute("select ItemCode from menuitem where ItemCode like 'D%'")))
        ' A delete the relay refuses is reported as failed.
        Assert.False(cnt.DelByRNo("nosuch", rno))
        Assert.False(cnt.DelByKey("nosuch", "ItemCode", "D1"))
    End Sub

    <Fact>
    Public Sub FitsDataAddsUpdatesAndLoadsRowsOverRelay()
        Dim cnt = fx.Connect()
        Dim row As New FitsData("menuitem", cnt)
        row.Item("ItemCode") = "R1"
        row.Item("ItemName") = "排骨飯"
        row.Item("Price1") = "95"
        row.Item("upddate") = "2026/12/03 12:00:00"
        ' AddNew fills in RNo for the new row.
        Assert.True(row.AddNew(cnt))
        Assert.True(row.RNo > 0)
        Dim rs As RMRST = cnt.GetRecByRNo("menuitem", row.RNo)
        ' upddate reads empty even though it was set, and filedate gets today.
        Assert.Equal({"R1", "排骨飯", "95", ""}, {rs.Item("ItemCode"), rs.Item("ItemName"), rs.Item("Price1"), rs.Item("upddate")})
        Assert.Equal(Today, CDate(rs.Item("filedate")).Date)

        Dim loaded As New FitsData("menuitem")
        ' Loads the current row, rno included, so Update knows which row to change.
        Assert.True(loaded.GetDataByRM(rs))
        Assert.Equal(row.RNo, loaded.RNo)
        loaded.Item("Price1") = "100"
        Assert.True(loaded.Update(cnt))
        rs = cnt.GetRecByRNo("menuitem", row.RNo)
        Assert.Equal({"R1", "排骨飯", "100"}, {rs.Item("ItemCode"), rs.Item("ItemName"), rs.Item("Price1")})
        ' Update sets upddate to today.
        Assert.Equal(Today, CDate(rs.Item("upddate")).Date)
        ' Update changed the existing row rather than adding one.
        Assert.Equal(1, CType(cnt.Execute("select rno from menuitem where ItemCode = 'R1'"), RMRST).RecordCount)
        ' An empty recordset gives False.
        Assert.False(loaded.GetDataByRM(cnt.Execute("select * from menuitem where 1 <> 1")))
    End Sub

    ''' <summary>
    ''' Collects the first column from the current row up to EOF and leaves rs at EOF.
    ''' </summary>
    Private Function ColumnValues(ByVal rs As RMRST) As List(Of String)
        Dim values As New List(Of String)
        Do Until rs.EOF
            values.Add(rs.Item(0))
            rs.MoveNext()
        Loop
        Return values
    End Function
End Class
