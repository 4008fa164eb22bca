Imports System.Windows.Forms

''' <summary>
''' The main window's jobs, each through fmMain's own handlers and timers, against pos.db and the
''' web stand-in.
''' </summary>
<Collection("Nidin")>
Public Class MainFormTests
    Implements IClassFixture(Of WebApiFixture)

    Private ReadOnly _web As WebApiFixture

    Public Sub New(web As WebApiFixture)
        _web = web
    End Sub

    ''' <summary>The menu, the note codes and the side item the sample orders meet.</summary>
    Private Shared Sub AddMenu(host As MainFormHost)
        ' Each array is one menuitem row in the column order of the insert below. The row with
        ' typeno 2101 and remark V is the one the AddS2Item tests expect to see after each main
        ' item, with price 0.
        For Each m In {({1, 1, "A001", "招牌雞腿飯", "S1", "K", "", 120}),
                       ({1, 2, "A002", "排骨飯", "S1", "K", "", 110}),
                       ({9, 1, "T001", "加滷蛋", "Q1", "K", "", 15}),
                       ({9, 2, "T002", "加青菜", "Q1", "K", "", 10}),
                       ({2101, 1, "S01", "例湯", "Q1", "K", "V", 0})}
            ' The array is bound positionally to @p0 through @p7.
            host.Exec("insert into menuitem (typeno, itemno, itemcode, itemname, itemtype, kptype, remark, price1) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", m)
        Next
        ' Note code N1 is the one the expected item remarks end with, such as 飯少.N1, so imports
        ' must find it under Takeout_Note.
        host.Exec("insert into xxcode (codetype, code, dscp) values (@p0, @p1, @p2)", "Takeout_Note", "N1", "不要辣")
    End Sub

    ''' <summary>
    ''' Builds a host with the extra settings, seeds the menu, then clicks the start button so the
    ''' service is running before the test polls by hand.
    ''' </summary>
    Private Function Start(ParamArray psSettings() As String) As MainFormHost
        Dim host As New MainFormHost(_web, psSettings)
        AddMenu(host)
        host.Call("cmdExec_Click")
        Return host
    End Function

    ''' <summary>
    ''' Flattens each po_i row of one order into a single space-joined string, in listno order, with
    ''' numbers passed through ValFS, so whole rows compare at once. An empty itemcode gives a
    ''' double space, as in "5  店家折扣 …", and an empty remark leaves a trailing space.
    ''' </summary>
    Private Shared Function Items(host As MainFormHost, psOrderNo As String) As List(Of String)
        Return host.Rows("select * from po_i where orderno = @p0 order by listno", psOrderNo).Select(
            Function(r) String.Join(" ", r("listno"), r("itemcode"), r("itemname"), r("itemtype"), ValFS(r("qty")), ValFS(r("price")), ValFS(r("amt")), r("remark"))).ToList()
    End Function

    ''' <summary>
    ''' Only construction happens here: the grid and the log must already hold the settings, and
    ''' only TimerStart may be armed, not the polling timer.
    ''' </summary>
    <Fact>
    Public Sub StartListsTheSettingsInTheGridAndTheLog()
        Using host As New MainFormHost(_web)
            Assert.True(host.Form.Visible)
            Dim grid = String.Join(vbLf, host.GridLines())
            Assert.Contains("啟動參數" & vbTab & "廠商代號:autowb", grid)
            Assert.Contains("訂單網址:" & _web.Url, grid)
            Assert.Contains("FoodPanda店代號:fp01", grid)
            Assert.Contains("UberEat店代號:ue-store-0001", grid)
            Assert.Contains("執行週期(秒):10", grid)
            Assert.Contains("預設送廚別:K", grid)
            Assert.DoesNotContain("local-test-key", grid)
            Dim log = MainFormHost.LogText()
            Assert.Contains("程式啟動:AutoWB V", log)
            Assert.Contains("啟動參數:FoodPanda店代號:fp01", log)
            ' The service starts by itself 15 seconds after the window opens.
            Assert.True(host.Form.TimerStart.Enabled)
            Assert.Equal(15000, host.Form.TimerStart.Interval)
            Assert.False(host.Form.Timer1.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Ticking TimerStart by hand stands in for the start delay. The test then checks that the
    ''' polling timer runs, the buttons swap, goFC is set and the CustItemRemark parameter is read.
    ''' </summary>
    <Fact>
    Public Sub StartServiceConnectsReadsTheParameterAndPolls_StopEndsPolling()
        Using host As New MainFormHost(_web)
            ' The padded value " Y " shows that the form trims it, because mvCustItemRemark must
            ' read exactly "Y".
            host.Exec("insert into xxparam (paramid, paramvalue) values (@p0, @p1)", "CustItemRemark", " Y ")
            host.Call("TimerStart_Tick")
            Assert.False(host.Form.TimerStart.Enabled)
            Assert.True(host.Form.Timer1.Enabled)
            Assert.True(host.Form.cmdStop.Visible)
            Assert.False(host.Form.cmdExec.Visible)
            Assert.Equal("Y", host.Field("mvCustItemRemark"))
            Assert.NotNull(goFC)
            Assert.Contains("啟動服務" & vbTab & "OK", host.GridLines())

            ' 停止 clicked while a pass runs (its click handled by the pass's DoEvents) stays stopped.
            host.Form.BeginInvoke(New Action(Sub() host.Call("cmdStop_Click")))
            ' After the pass returns, Timer1 must still be off and the start button back, so the
            ' pass must not re-arm the timer once stop has run inside it.
            host.Call("Timer1_Tick")
            Assert.False(host.Form.Timer1.Enabled)
            Assert.True(host.Form.cmdExec.Visible)
            Assert.Contains("停止服務" & vbTab & "服務已停止", host.GridLines())
        End Using
    End Sub

    <Fact>
    Public Sub StartServiceOnADatabaseThatCannotBeOpenedGivesTheMessage()
        ' The database path names a folder that does not exist, so opening the connection fails.
        Using host As New MainFormHost(_web, "GCNT=Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=/nonexistent/dir/pos.db")
            ' The program ends right after the message; the test stops it there instead.
            host.Answer("!")
            host.Call("cmdExec_Click")
            ' Seen records each message shown; Single requires that exactly one appeared.
            Assert.Contains("資料庫無法連線,請重新啟動程式", host.Seen.Single())
            Assert.False(host.Form.Timer1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StartServiceWithoutAConnectionStringUsesTheDefault()
        Using host As New MainFormHost(_web, "GCNT=")
            ' The default connection string names JKOS.mdb by a relative path, so the working
            ' directory moves to the host folder. The Finally block restores it for the tests that
            ' follow.
            Dim saved = Environment.CurrentDirectory
            Environment.CurrentDirectory = host.Folder
            Try
                ' This copies the test database under the name the default expects. The test then
                ' requires no message and a running Timer1.
                File.Copy(host.DbFile, Path.Combine(host.Folder, "JKOS.mdb"))
                host.Answer("!")
                host.Call("cmdExec_Click")
                Assert.Empty(host.Seen)
                Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=JKOS.mdb;Persist Security Info=False", gCntStr)
                Assert.True(host.Form.Timer1.Enabled)
            Finally
                Environment.CurrentDirectory = saved
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FoodpandaImportWritesEachNewOrderOnce()
        Using host = Start()
            ' The cycle: nothing before CycleTime ticks, then one poll of both stores and Nidin.
            For i = 1 To 10
                host.Call("Timer1_Tick")
            Next
            Assert.Empty(host.Rows("select * from po_h"))
            host.Call("Timer1_Tick")
            ' Ordering by invcustname makes fp(0) the x7ka-3s2d order.
            Dim fp = host.Rows("select * from po_h where ordertype = 'F' order by invcustname")
            Assert.Equal({"x7ka-3s2d", "x7ka-9q1w"}, fp.Select(Function(r) r("invcustname")))
            Dim h = fp(0)
            Assert.Matches("^A01_F\d{10}$", h("orderno"))
            Assert.Equal("A01請按門鈴", h("remark"))
            Assert.Equal("12345675", h("ubno"))
            ' The amount matches the item rows: 120 + 15 + 225 + 10 − 21 + 0 = 349.
            Assert.Equal(349D, ValFS(h("amt")))
            Assert.Equal("12:30:00", h("shiptime"))
            ' Toppings follow their main item as S2 rows, even though the menu lists them as Q1.
            ' The discount becomes an NS row with a negative price, and the cutlery request
            ' becomes a zero-priced row of type -.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 120 120 飯少.N1",
                          "2 T001 加滷蛋 S2 1 15 15 ",
                          "3 A002 排骨飯 S1 2 115 225 .飯多",
                          "4 T002 加青菜 S2 1 10 10 ",
                          "5  店家折扣 NS 1 -21 -21 ",
                          "6  需準備餐具、吸管 - 1 0 0 "}, Items(host, h("orderno")))
            ' No cutlery row when the customer declines it.
            Assert.Equal(3, Items(host, fp(1)("orderno")).Count)

            ' The next poll finds both orders imported.
            host.Call("GetOrderList", "fp01")
            ' The count staying at 2 shows that a repeat poll adds no duplicate headers.
            Assert.Equal(2, host.Rows("select * from po_h where ordertype = 'F'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub UberEatsImportReadsModifiersPackagingAndPromotion()
        Using host = Start()
            ' Calling GetOrderList with the store id polls that store at once, without waiting out
            ' the cycle.
            host.Call("GetOrderList", "ue-store-0001")
            Dim ue = host.Rows("select * from po_h where ordertype = 'U' order by invcustname")
            Assert.Equal({"5f3c1a2e-0001", "5f3c1a2e-0002"}, ue.Select(Function(r) r("invcustname")))
            Dim h = ue(0)
            Assert.Equal("B7F21放門口", h("remark"))
            Assert.Equal("/AB12CD3", h("tel2"))
            Assert.Equal(335D, ValFS(h("amt")))
            Assert.Equal("12:20:00", h("shiptime"))
            ' The third row's remark is a lone dot. That is the same shape as the .飯多 remark in
            ' the Foodpanda order, with nothing on either side.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 120 120 飯少.N1",
                          "2 T001 加滷蛋 S2 1 15 15 ",
                          "3 A002 排骨飯 S1 2 110 220 .",
                          "4 T002 加青菜 S2 1 10 10 ",
                          "5  需準備餐具 - 1 0 0 "}, Items(host, h("orderno")))
            ' A note modifier nested in a topping is the topping's remark.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 120 120 ",
                          "2 A002 排骨飯 S1 1 110 110 .",
                          "3 T001 加滷蛋 S2 1 15 15 N1"}, Items(host, ue(1)("orderno")))
            host.Call("GetOrderList", "ue-store-0001")
            ' A second poll of the same store must not import either order again.
            Assert.Equal(2, host.Rows("select * from po_h where ordertype = 'U'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub UberEatsOrderBindsToTheOrderClasses()
        ' This reads the saved payload straight into Rootobject with Newtonsoft.Json, without the
        ' form, to check the JSON shape the import binds to.
        Dim order = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Rootobject)(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ubereats", "ue-store-0001", "5f3c1a2e-0001.json")))
        Assert.Equal({"A001", "UE-77"}, order.cart.items.Select(Function(i) i.id))
        ' The first cart item's first modifier group holds both T001 and R01N, so nested
        ' selections bind as selected_items.
        Assert.Equal({"T001", "R01N"}, order.cart.items(0).selected_modifier_groups(0).selected_items.Select(Function(i) i.id))
    End Sub

    <Fact>
    Public Sub NidinImportWritesAcceptedOrdersWithOptionsDiscountsAndPayType()
        ' Clearing TokenDate in the Fits settings makes the next Nidin client sign in again.
        SaveSetting("Fits", "Nidin", "TokenDate", "")
        Using host = Start()
            host.Call("GetNidinOrder")
            Dim nd = host.Rows("select * from po_h where ordertype = 'ND' order by invcustname")
            Assert.Equal({"1001", "1002"}, nd.Select(Function(r) r("invcustname")))
            Dim h = nd(0)
            ' The order number must be four digits, then _N, then ten digits.
            Assert.Matches("^\d{4}_N\d{10}$", h("orderno"))
            Assert.Equal("N1", h("paytype"))
            ' 290 is the item total: 135 + 240 − 85.
            Assert.Equal(290D, ValFS(h("payedamt")))
            Assert.Equal("/AB12CD3", h("tel2"))
            ' The unit prices 135 and 120 equal the menu price plus the listed option (120 + 15,
            ' and 110 + 10). The discount becomes a row of type -.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 135 135 飯少.加滷蛋.N1",
                          "2 A002 排骨飯 S1 2 120 240 加青菜x2",
                          "3  滿額折扣 - 1 -85 -85 "}, Items(host, h("orderno")))
            ' The second order has no pay type and a paid amount of 0, and its quoted remark keeps
            ' its quotes.
            Assert.Equal("", nd(1)("paytype"))
            Assert.Equal("放""警衛室""", nd(1)("remark"))
            Assert.Equal(0D, ValFS(nd(1)("payedamt")))
            host.Call("GetNidinOrder")
            Assert.Equal(2, host.Rows("select * from po_h where ordertype = 'ND'").Count)

            ' The next day the token of the day before is refused: the service signs in again.
            Dim orders = Path.Combine(_web.DataFolder, "nidin", "orders")
            ' This writes a copy of order 1001 as order 2101, giving one new order to import once
            ' the token has been refused.
            File.WriteAllText(Path.Combine(orders, "2101.json"), File.ReadAllText(Path.Combine(orders, "1001.json")).Replace("1001", "2101"))
            SaveSetting("Fits", "Nidin", "TokenDate", "2000-01-01")
            ' Reflection puts a token the server refuses into the form's private Nidin object.
            ' Order 2101 appearing afterwards shows the refusal led to a new sign-in.
            GetType(Nidin).GetField("_token", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(host.Field("_nidinObject"), "token of the day before")
            host.Call("GetNidinOrder")
            ' The extra file goes before the assertion, because NidinTests counts the files in
            ' this folder.
            File.Delete(Path.Combine(orders, "2101.json"))
            Assert.Equal(1, host.Rows("select * from po_h where invcustname = '2101'").Count)
        End Using
    End Sub

    <Fact>
    Public Sub NidinWithLoadBuildOrderTakesTheOrdersInBuildStatus()
        SaveSetting("Fits", "Nidin", "TokenDate", "")
        ' With LoadBuildOrder=Y the import takes only 1003, the Build-status order, and none of
        ' the accepted ones.
        Using host = Start("LoadBuildOrder=Y")
            host.Call("GetNidinOrder")
            Assert.Equal({"1003"}, host.Rows("select * from po_h where ordertype = 'ND'").Select(Function(r) r("invcustname")))
        End Using
    End Sub

    <Fact>
    Public Sub SideItemsFollowTheirMainItem()
        Using host = Start("AddS2Item=Y")
            host.Call("GetOrderList", "fp01")
            Dim h = host.Rows("select * from po_h where invcustname = 'x7ka-9q1w'").Single()
            ' Each main item is followed by an S01 row at price 0, and that row comes before the
            ' main item's toppings.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 120 120 .",
                          "2 S01 例湯 S2 1 0 0 ",
                          "3 T001 加滷蛋 S2 1 15 15 ",
                          "4 A002 排骨飯 S1 1 110 110 .N1",
                          "5 S01 例湯 S2 1 0 0 "}, Items(host, h("orderno")))

            ' Nidin: each side item is a row of its order, after its main item.
            host.Exec("insert into menuitem (typeno, itemno, itemcode, itemname, itemtype, kptype, remark, price1) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)", 2101, 2, "S02", "紅茶", "Q1", "K", "V", 0)
            SaveSetting("Fits", "Nidin", "TokenDate", "")
            host.Call("GetNidinOrder")
            Dim nd = host.Rows("select * from po_h where invcustname = '1001'").Single()
            ' Side rows copy their main item's quantity, so the rows after A002 have qty 2.
            Assert.Equal({"1 A001 招牌雞腿飯 S1 1 135 135 飯少.加滷蛋.N1",
                          "2 S01 例湯 S2 1 0 0 ",
                          "3 S02 紅茶 S2 1 0 0 ",
                          "4 A002 排骨飯 S1 2 120 240 加青菜x2",
                          "5 S01 例湯 S2 2 0 0 ",
                          "6 S02 紅茶 S2 2 0 0 ",
                          "7  滿額折扣 - 1 -85 -85 "}, Items(host, nd("orderno")))
            ' No po_i row may have an empty ordertype, so the added side rows carry the order's
            ' type.
            Assert.Empty(host.Rows("select * from po_i where ordertype = ''"))
        End Using
    End Sub

    <Fact>
    Public Sub ClickingTheTitleImportsASavedPayloadByItsFileName()
        ' The service is never started here; the title click alone must import the file the dialog
        ' returns.
        Using host As New MainFormHost(_web)
            AddMenu(host)
            Dim sample = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
            Dim uber = Path.Combine(host.Folder, "Uorder.txt")
            File.Copy(Path.Combine(sample, "ubereats", "ue-store-0001", "5f3c1a2e-0002.json"), uber)
            Dim panda = Path.Combine(host.Folder, "order.txt")
            File.Copy(Path.Combine(sample, "foodpanda", "fp01", "fp-0002.json"), panda)
            ' Answer queues the path the open dialog will return. Uorder.txt is imported as an
            ' Uber Eats order and order.txt as a Foodpanda order.
            host.Answer(uber)
            host.Call("lblTitle_Click")
            host.Answer(panda)
            host.Call("lblTitle_Click")
            Assert.False(host.Form.TimerStart.Enabled)
            ' Each Seen entry is the dialog title followed by "|" and more text, so only the title
            ' is compared.
            Assert.Equal({"開啟測試用的檔案", "開啟測試用的檔案"}, host.Seen.Select(Function(s) s.Split("|"c)(0)))
            Dim rows = host.Rows("select * from po_h order by ordertype")
            Assert.Equal({"F", "U"}, rows.Select(Function(r) r("ordertype")))
            Assert.Equal("x7ka-9q1w", rows(0)("invcustname"))
            Assert.StartsWith("C3D45_U", rows(1)("orderno"))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickingTheStatusLabelShowsTheMemory()
        Using host As New MainFormHost(_web)
            ' The label must show total and free memory in K, with digit grouping.
            host.Call("lblMsg_DoubleClick")
            Assert.Matches("^總記憶體: [\d,]+K, 可用量: [\d,]+K$", host.Form.lblMsg.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExitAsksAndClosesOnlyOnYes()
        Using host As New MainFormHost(_web)
            ' With the "否" answer the form must stay visible and enabled. With "是" it hides, and
            ' the question is asked both times.
            host.Answer("否")
            host.Call("cmdExit_Click")
            Assert.True(host.Form.Visible)
            Assert.Contains("是否要離開本作業?", host.Seen.Single())
            Assert.True(host.Form.Enabled)
            host.Answer("是")
            host.Call("cmdExit_Click")
            Assert.Equal(2, host.Seen.Count)
            Assert.False(host.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ClickingTheProgramIdShowsTheProgramDateAsTooltip()
        Using host As New MainFormHost(_web)
            host.Call("lblProgID_Click")
            ' The tooltip must be the creation time, converted with CStr, of the program's file in
            ' Application.StartupPath.
            Dim exe = Path.Combine(Application.StartupPath, Path.GetFileName(GetType(fmMain).Assembly.Location))
            Assert.Equal(CStr(New FileInfo(exe).CreationTime), MainFormHost.ToolTips(host.Form.lblProgID).Last())
            Assert.Empty(host.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickingTheModeLabelShowsTheErrorFileInNotepad()
        Using host As New MainFormHost(_web)
            ' With no error file, lblMsg names the missing gERRFile. After the file is written,
            ' the second double-click opens it in the viewer and shows no message.
            host.Call("lblMode_DoubleClick")
            Assert.Equal("沒找到檔案:" & gERRFile, host.Form.lblMsg.Text)
            File.WriteAllText(MainFormHost.ErrFile, "2026-12-15 12:00:00 [GetOrder]: Err(5)")
            host.Call("lblMode_DoubleClick")
            Assert.True(MainFormHost.ViewerShown(MainFormHost.ErrFile))
            Assert.Empty(host.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ViewLogOpensTheChosenFileFromTheProgramFolder()
        Using host As New MainFormHost(_web)
            ' The queued answer is the file the open dialog returns. The dialog must start in
            ' Application.StartupPath.
            host.Answer(MainFormHost.LogFile)
            host.Call("cmdViewLog_Click")
            Assert.Equal("Open", host.Seen.Single().Split("|"c)(0))
            Assert.Equal(Application.StartupPath, host.Form.OpenFileDialog1.InitialDirectory)
            Assert.True(MainFormHost.ViewerShown(MainFormHost.LogFile))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFetchesTheProgramByFtpAndKeepsTheOldOne()
        Using ftp As New FtpServer(), host As New MainFormHost(_web, "UpdateFTP=" & ftp.Host)
            ' The stub FTP root holds the new program. The local AutoWB.exe must be replaced, and
            ' its old content kept as AutoWB.bak.
            File.WriteAllText(Path.Combine(ftp.Root, "AutoWB.EXE"), "new program")
            Dim prog = Path.Combine(MainFormHost.ProgramFolder, "AutoWB.exe")
            File.WriteAllText(prog, "old program")
            Try
                ' The program ends after the message; the test stops it there instead.
                host.Answer("!", "OK")
                host.Call("cmdUpdateProg_Click")
                Assert.Contains("更新下載OK, 程式將自動結束", host.Seen(0))
                Assert.Equal("new program", File.ReadAllText(prog))
                Assert.Equal("old program", File.ReadAllText(Path.Combine(MainFormHost.ProgramFolder, "AutoWB.bak")))
                Assert.True(host.Form.cmdUpdateProg.Visible)
            Finally
                ' The program folder is shared, so the exe, bak and tmp files are removed whether
                ' or not the assertions passed.
                For Each f In {"AutoWB.exe", "AutoWB.bak", "AutoWB.tmp"}
                    If File.Exists(Path.Combine(MainFormHost.ProgramFolder, f)) Then File.Delete(Path.Combine(MainFormHost.ProgramFolder, f))
                Next
            End Try
        End Using
    End Sub
End Class
