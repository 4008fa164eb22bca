<Collection("Nidin")>
Public Class NidinTests
    Implements IClassFixture(Of WebApiFixture), IDisposable

    Private ReadOnly _server As WebApiFixture
    ''' <summary>
    ''' A fresh log path per instance, given both to the client and to gERRFile.
    ''' </summary>
    Private ReadOnly _log As String = Path.Combine(Path.GetTempPath(), "autowb-nidin-" & Guid.NewGuid().ToString("N") & ".LOG")

    Public Sub New(server As WebApiFixture)
        _server = server
        ' xUnit builds a new instance for each test, so every test gets its own ini file and
        ' putIni changes do not leak.
        gINIFile = Path.Combine(Path.GetTempPath(), "autowb-nidin-" & Guid.NewGuid().ToString("N") & ".ini")
        gERRFile = _log
        System.IO.File.WriteAllText(gINIFile, "[Nidin]" & vbCrLf & "WebUrl=" & _server.Url & "nidin" & vbCrLf &
            "Account=store001" & vbCrLf & "Password=nidin1234" & vbCrLf & "DeviceID=POS01" & vbCrLf)
    End Sub

    ''' <summary>The next client signs in again, whatever token a test left.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SaveSetting("Fits", "Nidin", "TokenDate", "")
        System.IO.File.Delete(gINIFile)
        System.IO.File.Delete(_log)
    End Sub

    ''' <summary>A client as the callers make one; with login True it signs in again.</summary>
    Private Function NewClient(Optional login As Boolean = True) As Nidin
        If login Then SaveSetting("Fits", "Nidin", "TokenDate", "")
        Return New Nidin(_log)
    End Function

    ''' <summary>Writes a platform order in Build status to the served folder.</summary>
    Private Function NewBuildOrder(orderID As Integer) As Integer
        ' Copies the Build-status order 1003 under a new id. Replace changes every "1003" in the
        ' text, not only the id field. The file stays in the served folder afterwards.
        Dim orders As String = Path.Combine(_server.DataFolder, "nidin", "orders")
        System.IO.File.WriteAllText(Path.Combine(orders, orderID & ".json"),
            System.IO.File.ReadAllText(Path.Combine(orders, "1003.json")).Replace("1003", CStr(orderID)))
        Return orderID
    End Function

    Private Function IDs(client As Nidin, status As NidinOrderStatusEnum) As List(Of Integer)
        ' Reduces a status list to its order ids.
        Return client.GetOrderList(status).List.Select(Function(o) o.Order_Info_Brief.Order_ID).ToList()
    End Function

    Private Function Balance(client As Nidin) As Integer
        ' Returns the point balance of the member with phone 0911222333, which is M0001.
        Return client.QueryVIP("0911222333").shopper.Point.User_Point_Amount
    End Function

    <Fact>
    Public Sub LoginSavesTokenAndIdsAndRefusesWrongPassword()
        Dim client = NewClient()
        Assert.True(client.Supported)
        Assert.Equal("0000", client.ErrorCode)
        ' Signing in must fill the POS, brand and store ids and store the token in both the Fits
        ' settings and the ini, dated today as yyyy-MM-dd.
        Assert.Equal({"3001", "201", "101"}, {client.POS_ID, client.Brand_ID, client.Store_ID})
        Assert.Equal(Format(Now, "yyyy-MM-dd"), GetSetting("Fits", "Nidin", "TokenDate", ""))
        Assert.Equal(client.Response.Token, GetSetting("Fits", "Nidin", "Token", ""))
        Assert.Equal(client.Response.Token, getIni("Nidin", "Token"))

        putIni("Nidin", "Password", "wrong")
        Dim refused = NewClient()
        Assert.False(refused.Supported)
        Assert.Equal("401", refused.ErrorCode)
        Assert.Equal("帳號或密碼錯誤", refused.ErrorMessage)

        ' Nothing listens on port 1 of the loopback address, so the sign-in fails with E001
        ' instead of an HTTP code.
        putIni("Nidin", "WebUrl", "http://127.0.0.1:1/nidin/")
        Dim silent = NewClient()
        Assert.False(silent.Supported)
        Assert.Equal("E001", silent.ErrorCode)
    End Sub

    <Fact>
    Public Sub TokenIsKeptForTheDay()
        Assert.True(NewClient().Supported)
        ' Within the day the kept token is used as it is, with no new login.
        SaveSetting("Fits", "Nidin", "Token", "stale")
        Dim kept = NewClient(False)
        Assert.True(kept.Supported)
        Assert.Null(kept.GetOrderList(NidinOrderStatusEnum.ALL))
        Assert.Equal("401", kept.ErrorCode)
        Assert.Equal("憑證錯誤或已過期,請重新登入", kept.ErrorMessage)
        ' A token of another day signs in again.
        SaveSetting("Fits", "Nidin", "TokenDate", "2000-01-01")
        Dim renewed = NewClient(False)
        Assert.NotNull(renewed.GetOrderList(NidinOrderStatusEnum.ALL))
        Assert.Equal("0000", renewed.ErrorCode)

        ' An empty password is refused at sign-in.
        putIni("Nidin", "Password", "")
        Assert.False(NewClient().Supported)
    End Sub

    <Fact>
    Public Sub OrderListAndDetailReadTheServedFiles()
        Dim client = NewClient()
        Dim all = client.GetOrderList(NidinOrderStatusEnum.ALL)
        ' Each file in the orders folder is one order in the ALL list.
        Assert.Equal(Directory.GetFiles(Path.Combine(_server.DataFolder, "nidin", "orders")).Length, all.Count)
        ' Ids below 2000 leave out the Build orders that OrderActionsChangeTheStatusTheListShows
        ' writes as 2001 to 2004.
        Assert.Equal({1001, 1002}, IDs(client, NidinOrderStatusEnum.Accept).Where(Function(id) id < 2000))

        Dim order = client.GetOrder(1001).Order
        Assert.Equal("N2612150001", order.Order_Info.Order_SN)
        Assert.Equal(290D, order.Order_Info.Paid_Money)
        Assert.Equal("Delivery", order.Order_Info.DeliveryTypeName)
        Assert.Equal(Nidin.PayMethodEnum.Internet, CType(order.Order_Info.Shopper_Payment_Method, Nidin.PayMethodEnum))
        Assert.Equal("/AB12CD3", order.Invoice_Usage.Carrier_ID1)
        Assert.Equal("707", order.Order_Payments(0).Method)
        ' The second item has an empty Vendor_Custom_ID.
        Assert.Equal({"A001", ""}, order.Items.Select(Function(i) i.Vendor_Custom_ID))
        Assert.Equal(2, order.Items(0).Options.Count)
        Assert.Equal(85D, order.Discounts(0).Money)
        ' Escaped quotes in a reply keep their text.
        Assert.Equal("放""警衛室""", client.GetOrder(1002).Order.Order_Info.Shopper_Remark)
    End Sub

    <Fact>
    Public Sub OrderActionsChangeTheStatusTheListShows()
        Dim client = NewClient()
        Dim accepted = NewBuildOrder(2001), rejected = NewBuildOrder(2002), cancelled = NewBuildOrder(2003), finished = NewBuildOrder(2004)
        Assert.Contains(accepted, IDs(client, NidinOrderStatusEnum.Build))

        Assert.True(client.AcceptOrder(accepted, "P0001", "01", "0042"))
        Assert.Contains(accepted, IDs(client, NidinOrderStatusEnum.Accept))
        Assert.DoesNotContain(accepted, IDs(client, NidinOrderStatusEnum.Build))
        ' Accepting an order that is already accepted returns False, with error code 400.
        Assert.False(client.AcceptOrder(accepted, "P0001", "01", "0042"))
        Assert.Equal("400", client.ErrorCode)

        Assert.True(client.RejectOrder(rejected, ""))
        Assert.True(client.AcceptOrder(cancelled, "P0002", "01", "0043"))
        Assert.True(client.CancelOrder(cancelled, "缺貨"))
        ' A rejected order and a cancelled accepted order both end up in the Cancel list.
        Assert.Equal({rejected, cancelled}, IDs(client, NidinOrderStatusEnum.Cancel))

        ' Finishing an order that is still in Build status is refused.
        Assert.False(client.FinishOrder(finished))
        Assert.True(client.AcceptOrder(finished, "P0003", "01", "0044"))
        Assert.True(client.NotifyOrder(finished, "餐點已完成,請至櫃檯取餐"))
        Assert.True(client.FinishOrder(finished, "AB12345678", "謝謝"))
        ' Only 2004 was finished, so it is the only id in the Finish list.
        Assert.Equal({finished}, IDs(client, NidinOrderStatusEnum.Finish))
        Assert.Equal(2004, client.GetOrder(finished).Order.Order_Info.Order_ID)
    End Sub

    <Fact>
    Public Sub MemberFoundAndNotFound()
        Dim client = NewClient()
        Dim shopper = client.QueryVIP("0911222333").shopper
        Assert.Equal("M0001", shopper.User_No)
        Assert.Equal("陳小姐", shopper.shopper_name)
        ' A backslash and embedded quotes in the reply must come through as text.
        Assert.Equal({"會員\VIP", """一般""會員"}, {shopper.Group_Name, shopper.Group_Member_Name})
        Dim missing = client.QueryVIP("0900000000")
        Assert.Equal("0000", client.ErrorCode)
        ' An unknown phone is not an error: the code stays 0000 and shopper is Nothing.
        Assert.Null(missing.shopper)
    End Sub

    <Fact>
    Public Sub PointsAddedEstimatedExchangedAndVoided()
        Dim client = NewClient()
        Dim start As Integer = Balance(client)

        Assert.True(client.AddPoint("C0001", "M0001", "2026-12-15 12:00:00", NidinDeliveryTypeEnum.Pickup, 300, 2))
        Dim earned As Integer = client.Response.Order_ID
        ' Earning with amount 300 and count 2 raises the balance by 6. The second earning, 100 and
        ' 1, raises it by 2, so the estimate sees start + 8.
        Assert.Equal(start + 6, Balance(client))
        Assert.True(client.AddPoint("C0002", "M0001", "2026-12-15 12:10:00", NidinDeliveryTypeEnum.Delivery, 100, 1))
        Dim earned2 As Integer = client.Response.Order_ID
        ' An unknown member is refused with 404.
        Assert.False(client.AddPoint("C0003", "M9999", "2026-12-15 12:20:00", NidinDeliveryTypeEnum.Pickup, 100, 1))
        Assert.Equal("404", client.ErrorCode)

        Dim rule = client.EstimatePoint("M0001", 300, 2).Discount.Point(0)
        Assert.Equal(start + 8, rule.User_Point_Amount)
        Assert.Equal(5, rule.Max_Apply_Unit)

        ' 250 points at 100 points a unit use 2 units: 200 points for 20 dollars.
        Assert.True(client.ExchangePoint("M0001", 300, 2, 250))
        ' The discount rate is 20 dollars over 200 points, which is 0.1.
        Assert.Equal({200D, 20D, 0.1D}, {CDec(client.Response.Used_Point), client.Response.Discount_Amt, client.Response.Discount_Rate})
        Dim applied As Integer = client.Response.Point_Apply_ID
        Assert.Equal(start + 8 - 200, Balance(client))

        Assert.True(client.VoidExchangePoint(applied))
        Assert.False(client.VoidExchangePoint(applied))
        Assert.Equal("400", client.ErrorCode)
        ' Voiding the exchange returns 200 points, and voiding both earnings removes 6 + 2, which
        ' brings the balance back to start.
        Assert.True(client.VoidPoint(CStr(earned)))
        Assert.True(client.VoidOrder(earned2, "退貨"))
        Assert.Equal(start, Balance(client))
    End Sub

    <Fact>
    Public Sub RefusedCallsGiveTheirErrorCode()
        Dim client = NewClient()
        Assert.Null(client.GetOrder(9999))
        Assert.Equal("404", client.ErrorCode)
        Assert.Equal("查無此訂單", client.ErrorMessage)
        Assert.False(client.AcceptOrder(9999, "P0009", "01", "0001"))
        Assert.Equal("404", client.ErrorCode)
        Assert.False(client.VoidPoint("9999"))
        Assert.Equal("404", client.ErrorCode)

        ' The wrong token is dated today, so it is kept, and the first call is refused with 401.
        SaveSetting("Fits", "Nidin", "Token", "wrong")
        Dim refused = NewClient(False)
        Assert.Null(refused.QueryVIP("0911222333"))
        Assert.Equal("401", refused.ErrorCode)
    End Sub
End Class
