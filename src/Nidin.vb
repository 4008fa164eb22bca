' Wraps a remote ordering and membership HTTP API for a point-of-sale. The constructor reads
' connection settings from the INI file and cached login data from the registry, and it logs in
' again only when the cached token was not issued today. Most public calls build a JSON body or
' query string by hand, send it through PostMessage or GetMessage, and deserialize the reply with
' Newtonsoft.Json, treating a body Status of 200 as success. Outcomes are reported through shared
' state: a call that gets a reply sets ErrorCode to "0000" or to the reply status, an empty reply
' sets "E001", and ErrorMessage and, for action calls, Response are updated with it. Every call
' except Login sends the token and POS_ID from an earlier login as headers, and Option Compare
' Text makes the = and <> string comparisons here case-insensitive.
Option Compare Text

Public Class Nidin
    ''' <summary>
    ''' Last outcome: "0000" on success, "E001" when no reply text came back, otherwise text derived
    ''' from the reply's Status; a runtime error caught by a method's handler may leave it as the
    ''' previous call set it.
    ''' </summary>
    Private _ErrorCode As String = ""
    Private _ErrorMessage As String = ""
    ''' <summary>
    ''' Holds the reply of the last Login or action call (accept, cancel, reject, finish, void,
    ''' notify, point add, void or apply); the list, detail, member and estimate queries return
    ''' their own objects and leave this untouched.
    ''' </summary>
    Private _Response As Nidin.NidinResponse = Nothing
    ''' <summary>
    ''' Base address that endpoint paths are appended to; the constructor ensures a trailing slash
    ''' so "order/5/detail" joins directly.
    ''' </summary>
    Private _WebUrl As String = ""
    Private _Account As String = ""
    Private _Password As String = ""
    Private _DeviceID As String = ""
    ''' <summary>
    ''' Sent as the MC-API-User header on every authenticated request, next to the token in
    ''' MC-API-Token.
    ''' </summary>
    Private _POS_ID As String = ""
    Private _Brand_ID As String = ""
    Private _Store_ID As String = ""
    ''' <summary>
    ''' Sent as app_version in the login body.
    ''' </summary>
    Private Const AppVersion As String = "20231102"

    ''' <summary>
    ''' Restored from the registry at construction and replaced by each successful Login; reused for
    ''' as long as _tokenDate equals today's date.
    ''' </summary>
    Private _token As String = ""
    Private _loadBuildOrder As String = ""
    ''' <summary>
    ''' Kept as yyyy-MM-dd text so the constructor can compare it with Format(Now, "yyyy-MM-dd") as
    ''' plain strings.
    ''' </summary>
    Private _tokenDate As String = ""

    ''' <summary>
    ''' Check this after any call that returns False or Nothing; ErrorMessage holds either the
    ''' server's Description or the no-reply text.
    ''' </summary>
    Public ReadOnly Property ErrorCode As String
        Get
            Return _ErrorCode
        End Get
    End Property

    Public ReadOnly Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Login or an action call parses a reply; after a successful ExchangePoint it
    ''' also carries the points used, the discount and the rate.
    ''' </summary>
    Public ReadOnly Property Response As NidinResponse
        Get
            Return _Response
        End Get
    End Property

    ''' <summary>
    ''' Setting this after construction skips the trailing-slash step, so a value without a final
    ''' "/" makes the base and the endpoint path run together.
    ''' </summary>
    Public Property WebUrl As String
        Get
            Return _WebUrl
        End Get
        Set(value As String)
            _WebUrl = value
        End Set
    End Property

    ''' <summary>
    ''' Only Login reads this; a change takes effect at the next explicit Login call.
    ''' </summary>
    Public Property Account As String
        Get
            Return _Account
        End Get
        Set(value As String)
            _Account = value
        End Set
    End Property

    ''' <summary>
    ''' Never sent as typed: Login sends the lowercase hex SHA-256 of it.
    ''' </summary>
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as device_id in the login body.
    ''' </summary>
    Public Property DeviceID As String
        Get
            Return _DeviceID
        End Get
        Set(value As String)
            _DeviceID = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the registry at construction and replaced by each successful Login; callers
    ''' cannot set it.
    ''' </summary>
    Public ReadOnly Property POS_ID As String
        Get
            Return _POS_ID
        End Get
    End Property

    Public ReadOnly Property Brand_ID As String
        Get
            Return _Brand_ID
        End Get
    End Property

    Public ReadOnly Property Store_ID As String
        Get
            Return _Store_ID
        End Get
    End Property

    ''' <summary>
    ''' Target passed to every WriteLog call in this class.
    ''' </summary>
    Private _logFile As String = ""

    Public Property LogFile As String
        Get
            Return _logFile
        End Get
        Set(value As String)
            _logFile = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this True only when WebUrl, Account and Password are all non-empty and
    ''' any login it needed succeeded.
    ''' </summary>
    Property Supported As Boolean = False

    ''' <summary>
    ''' Loads settings, restores the cached token and IDs, and logs in at most once. An empty
    ''' LogFile falls back to gLOGFile. With TokenDate stored as today's date the cached token is
    ''' kept and no request is made; with any other value Login runs, and a failure is logged and
    ''' turns Supported off. When a required setting is empty the constructor returns before the
    ''' slash step and the login.
    ''' </summary>
    Public Sub New(Optional LogFile As String = "")
        If LogFile = "" Then
            _logFile = gLOGFile
        Else
            _logFile = LogFile
        End If

        _WebUrl = getIni("Nidin", "WebUrl")
        _Account = getIni("Nidin", "Account")
        _Password = getIni("Nidin", "Password")
        _DeviceID = getIni("Nidin", "DeviceID")
        _loadBuildOrder = getIni("Nidin", "LoadBuildOrder")

        ' Values saved by an earlier successful Login; all default to empty on a first run, which
        ' also forces the login below.
        _token = GetSetting("Fits", "Nidin", "Token", "")
        _tokenDate = GetSetting("Fits", "Nidin", "TokenDate", "")
        _Store_ID = GetSetting("Fits", "Nidin", "Store_ID", "")
        _Brand_ID = GetSetting("Fits", "Nidin", "Brand_ID", "")
        _POS_ID = GetSetting("Fits", "Nidin", "POS_ID", "")

        ' Missing address or credentials disable the client before any network call; the slash
        ' step and login below are skipped.
        If _WebUrl = "" OrElse _Account = "" Or _Password = "" Then
            _Supported = False
            Exit Sub
        End If

        _Supported = True

        ' Appends "/" unless RightFS reports the URL already ends with one; for example, a base
        ' ending in "api" becomes "api/".
        If RightFS(_WebUrl, 1) <> "/" Then
            _WebUrl &= "/"
        End If

        ' Any difference from today's date, including an empty value on a first run, forces a
        ' login.
        If _tokenDate <> Format(Now, "yyyy-MM-dd") Then
            If Login() = False Then
                ' Response is set only when a reply was parsed, so for no-reply or exception cases
                ' the log falls back to ErrorMessage.
                WriteLog("登入失敗:" & If(_Response IsNot Nothing, _Response.Message, _ErrorMessage), _logFile)
                _Supported = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Certificate callback installed by both senders: it accepts the server certificate only when
    ''' the platform reported no SSL policy errors, so any chain, name or availability problem makes
    ''' the request fail.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object,
  ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate,
  ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
  ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Posts the account, the lowercase hex SHA-256 of the password and the device ID without token
    ''' headers. HasHead is False, so neither the body nor the reply is logged. On success it stores
    ''' the token, today's date and the POS, brand and store IDs in fields, the registry and the INI
    ''' file, which the constructor reads back on the next start. Returns True only when the body
    ''' status is 200.
    ''' </summary>
    Public Function Login() As Boolean
        On Error GoTo err_Login

        Dim result As Boolean = False

        Dim endpoint As String = "pos/login"

        Dim message As String = "{" & QuotDStr("account") & ":" & QuotDStr(_Account) & "," _
            & QuotDStr("password") & ":" & QuotDStr(SHA256(_Password).ToLower) & "," _
            & QuotDStr("device_id") & ":" & QuotDStr(_DeviceID) & "," _
            & QuotDStr("app_type") & ":99," _
            & QuotDStr("app_version") & ":" & QuotDStr(AppVersion) _
            & "}"

        ' False because the token headers cannot be sent yet: this call is what obtains the token.
        Dim rec As String = PostMessage(endpoint, message, False)

        ' Empty text means WebUrl was empty or PostMessage could not get any reply stream.
        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("登入錯誤:" & _ErrorMessage, _logFile)
        Else
            ' Status is the code inside the JSON body, not the HTTP status; error bodies reach
            ' this point too, because PostMessage returns the body of a failed HTTP response.
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                ' The Integer status is converted to text and then passed through RightFS with
                ' length 4 to give the stored code.
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("登入錯誤:" & _Response.Message, _logFile)
            Else
                _ErrorCode = "0000"
                _POS_ID = _Response.Pos_ID
                _Brand_ID = _Response.Brand_ID
                _Store_ID = _Response.Store_ID
                ' Stamped with today's date so that a construction later the same day skips the
                ' login.
                _tokenDate = Format(Now, "yyyy-MM-dd")
                _token = _Response.Token

                ' Written to both the registry, which the constructor reads, and the INI file.
                SaveSetting("Fits", "Nidin", "TokenDate", _tokenDate)
                SaveSetting("Fits", "Nidin", "POS_ID", _Response.Pos_ID)
                SaveSetting("Fits", "Nidin", "Brand_ID", _Response.Brand_ID)
                SaveSetting("Fits", "Nidin", "Store_ID", _Response.Store_ID)
                SaveSetting("Fits", "Nidin", "Token", _Response.Token)
                putIni("Nidin", "TokenDate", _tokenDate)
                putIni("Nidin", "POS_ID", _Response.Pos_ID)
                putIni("Nidin", "Brand_ID", _Response.Brand_ID)
                putIni("Nidin", "Store_ID", _Response.Store_ID)
                putIni("Nidin", "Token", _Response.Token)

                result = True

            End If
        End If

' Shared exit: a runtime error above, such as malformed JSON, is recorded by ErrorSave and resumes
' here, returning the False set at the start.
Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_Login:
        ErrorSave("Nidin.Login", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Fetches a brief order list by GET with token headers. Only page 1 with up to 300 orders is
    ''' requested, so orders past the 300th are not returned. Returns the parsed list when the body
    ''' status is 200, otherwise Nothing with ErrorCode set.
    ''' </summary>
    Public Function GetOrderList(ByVal Status As NidinOrderStatusEnum) As Nidin_OrderListResponse
        On Error GoTo err_GetOrderList

        Dim result As Nidin_OrderListResponse = Nothing

        Dim endpoint As String = "order/list/brief"

        Dim message As String = "page=1&count=300"
        ' ALL sends no status filter. Any other value is sent as the enum's integer.
        If Status <> NidinOrderStatusEnum.ALL Then
            message &= "&type=status"
            ' The enum goes as its integer value; for example, a member whose value is 3 appends
            ' "&status=3".
            message &= "&status=" & CInt(Status)
        End If

        ' GetMessage joins the endpoint and this text with "?", so the text must not start with
        ' one.
        Dim rec As String = GetMessage(endpoint, message)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("取得訂單列表錯誤:" & _ErrorMessage, _logFile)
        Else
            ' Parsed into a local, so Response keeps whatever the previous action call left there.
            Dim listResponse As Nidin_OrderListResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Nidin_OrderListResponse)(rec)
            If listResponse.Status <> 200 Then
                _ErrorCode = listResponse.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = listResponse.Description
                WriteLog("讀取訂單列表錯誤:" & listResponse.Message, _logFile)
            Else
                _ErrorCode = "0000"
                result = listResponse
            End If
        End If

' Returns Nothing on no reply, on an error status, or after a caught runtime error.
Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_GetOrderList:
        ErrorSave("Nidin.GetOrderList", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Loads one order's detail. The ID goes both in the path and in the order_id query value; for
    ''' example, 57 gives "order/57/detail?order_id=57". Returns Nothing on failure.
    ''' </summary>
    Public Function GetOrder(ByVal OrderID As Integer) As Nidin_OrderDetailResponse
        On Error GoTo err_GetOrder

        Dim result As Nidin_OrderDetailResponse = Nothing

        Dim endpoint As String = "order/" & OrderID & "/detail"

        Dim message As String = "order_id=" & OrderID

        Dim rec As String = GetMessage(endpoint, message)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("取得訂單明細錯誤:" & _ErrorMessage, _logFile)
        Else
            Dim detailResponse As Nidin_OrderDetailResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Nidin_OrderDetailResponse)(rec)
            If detailResponse.Status <> 200 Then
                _ErrorCode = detailResponse.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = detailResponse.Description
                WriteLog("讀取訂單明細錯誤:" & detailResponse.Message & "(訂單號=" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = detailResponse
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_GetOrder:
        ErrorSave("Nidin.GetOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Checks a member by phone number with an authenticated POST; the number is sent as a JSON
    ''' string and is written to the log when the lookup fails. Returns the parsed shopper reply or
    ''' Nothing.
    ''' </summary>
    Public Function QueryVIP(ByVal Mobile As String) As Nidin_ShopperResponse
        On Error GoTo err_QueryVIP

        Dim result As Nidin_ShopperResponse = Nothing

        Dim endpoint As String = "shopper/check"

        Dim message As String = "{" & QuotDStr("phone") & ":" & QuotDStr(Mobile) & "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("取得會員資料錯誤:" & _ErrorMessage, _logFile)
        Else
            Dim shopperResponse As Nidin_ShopperResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Nidin_ShopperResponse)(rec)
            If shopperResponse.Status <> 200 Then
                _ErrorCode = shopperResponse.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = shopperResponse.Description
                WriteLog("讀取會員資料錯誤:" & shopperResponse.Message & "(會員手機 =" & Mobile & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = shopperResponse
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_QueryVIP:
        ErrorSave("Nidin.QueryVIP", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Imports a completed offline sale so that the member earns points. CheckAmt fills both
    ''' total_money and total_paid_money, ItemCount goes in total_amount, and CheckTime is sent
    ''' exactly as given, so its format is set by the caller. Returns True only when the body status
    ''' is 200; the reply is kept in Response.
    ''' </summary>
    Public Function AddPoint(ByVal CheckNo As String,
                             ByVal UserNo As String,
                             ByVal CheckTime As String,
                             ByVal DeliveryType As NidinDeliveryTypeEnum,
                             ByVal CheckAmt As Decimal,
                             ByVal ItemCount As Integer) As Boolean
        On Error GoTo err_AddPoint

        Dim result As Boolean = False

        Dim endpoint As String = "offlineOrder/import"

        Dim message As String = "{"
        message &= QuotDStr("pos_order_sn") & ":" & QuotDStr(CheckNo) & ","
        message &= QuotDStr("user_no") & ":" & QuotDStr(UserNo) & ","
        message &= QuotDStr("order_time") & ":" & QuotDStr(CheckTime) & ","
        ' Numeric fields are concatenated without quotes, so they reach the server as JSON
        ' numbers.
        message &= QuotDStr("total_money") & ":" & CheckAmt & ","
        message &= QuotDStr("total_paid_money") & ":" & CheckAmt & ","
        message &= QuotDStr("total_amount") & ":" & ItemCount & ","
        ' The enum is sent as its integer value.
        message &= QuotDStr("delivery_type") & ":" & CInt(DeliveryType) & "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("會員累點錯誤:" & _ErrorMessage, _logFile)
        Else
            ' Overwrites Response, so a caller that needs an earlier reply must read it before
            ' this call.
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("讀取會員資料錯誤:" & _Response.Message & "(帳單號 =" & CheckNo & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_AddPoint:
        ErrorSave("Nidin.AddPoint", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Voids an imported offline order by its remote ID through offlineOrder/{id}/void, the same
    ''' endpoint and body shape VoidOrder uses with an Integer ID. The body is "{}" when Remark is
    ''' empty and otherwise carries store_remark.
    ''' </summary>
    Public Function VoidPoint(ByVal OrderID As String, Optional ByVal Remark As String = "") As Boolean
        On Error GoTo err_VoidPoint

        Dim result As Boolean = False

        Dim endpoint As String = "offlineOrder/" & OrderID & "/void"

        Dim message As String = "{"
        If Remark <> "" Then
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark)
        End If
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("累點沖正錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("累點沖正錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_VoidPoint:
        ErrorSave("Nidin.VoidPoint", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Redeems points against a bill in two requests. EstimatePoint first fetches the member's
    ''' redemption rules, then the apply request spends whole units of the first rule only. Points
    ''' is an upper bound: the amount actually used is rounded down to whole units and capped by
    ''' Max_Apply_Unit. When no rule is offered or less than one unit fits, the method returns False
    ''' with ErrorCode still "0000" from the estimate. On success Response carries Used_Point,
    ''' Discount_Amt and Discount_Rate.
    ''' </summary>
    Public Function ExchangePoint(ByVal UserNo As String,
                                  ByVal CheckAmt As Decimal,
                                  ByVal ItemCount As Integer,
                                  ByVal Points As Integer) As Boolean
        On Error GoTo err_ExchangePoint

        Dim result As Boolean = False

        ' A Nothing result means the estimate failed, and ErrorCode and ErrorMessage already say
        ' why.
        Dim estResponse As Nidin_PointResponse = EstimatePoint(UserNo, CheckAmt, ItemCount)

        If estResponse Is Nothing Then
            Return False
        End If

        If estResponse.Status <> 200 Then
            ' Wraps the estimate's status and description in a new Response.
            _Response = New NidinResponse() With {.Status = estResponse.Status, .Description = estResponse.Description}
            Return False
        End If

        ' Only the first rule in the list is used, and any further rules are ignored.
        If estResponse.Discount.Point Is Nothing OrElse estResponse.Discount.Point.Count = 0 Then
            Return False
        End If

        Dim point As Nidin_PointRule = estResponse.Discount.Point(0)

        ' Worked example: Points 250 with Unit_Point_Amount 100 gives Int(2.5) = 2 units, and with
        ' Max_Apply_Unit 5 the cap below leaves it at 2.
        Dim unit As Integer = Int(Points / point.Unit_Point_Amount)

        If unit > point.Max_Apply_Unit Then
            unit = point.Max_Apply_Unit
        End If
        ' Less than one whole unit redeems nothing, so no apply is sent.
        If unit < 1 Then
            Return False
        End If

        ' Points is reduced to the cost of the whole units, 2 × 100 = 200, so the leftover 50 is
        ' not spent.
        Points = unit * point.Unit_Point_Amount

        ' The discount is units × Unit_Discount_Money; for example, 2 × 10 = 20.
        Dim DiscAmt As Decimal = unit * point.Unit_Discount_Money

        Dim endpoint As String = "offlineOrder/pointDiscount/apply"

        Dim message As String = "{"
        message &= QuotDStr("user_no") & ":" & QuotDStr(UserNo) & ","
        message &= QuotDStr("total_money") & ":" & CheckAmt & ","
        message &= QuotDStr("total_amount") & ":" & ItemCount & ","
        message &= QuotDStr("point") & ":{"
        ' point_id and point_discount_id are copied from the chosen estimate rule and sent
        ' unquoted.
        message &= QuotDStr("point_id") & ":" & point.Point_ID & ","
        message &= QuotDStr("point_discount_id") & ":" & point.Point_Discount_ID & ","
        message &= QuotDStr("apply_unit") & ":" & unit & ","
        message &= QuotDStr("apply_point_amount") & ":" & Points & ","
        message &= QuotDStr("discount_money") & ":" & DiscAmt & "}"
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("點數抵扣錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("點數抵扣錯誤:" & _Response.Message & "(會員編號 =" & UserNo & ")", _logFile)
            Else
                _ErrorCode = "0000"

                _Response.Discount_Amt = DiscAmt
                _Response.Used_Point = Points
                ' Discount per point, rounded half up to two decimals: 20 / 200 × 100 + 0.5 =
                ' 10.5, Int gives 10, and 10 / 100 = 0.1.
                _Response.Discount_Rate = Int(DiscAmt / Points * 100 + 0.5) / 100

                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_ExchangePoint:
        ErrorSave("Nidin.ExchangePoint", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Reverses a point redemption by its apply ID through offlineOrder/pointDiscount/{id}/void,
    ''' with the same optional store_remark body as the other void calls. No return type is
    ''' declared, so callers get an Object holding True on success and False otherwise.
    ''' </summary>
    Public Function VoidExchangePoint(ByVal Point_Apply_ID As Integer, Optional ByVal Remark As String = "")
        On Error GoTo err_VoidExchangePoint

        Dim result As Object = False

        Dim endpoint As String = "offlineOrder/pointDiscount/" & Point_Apply_ID & "/void"

        Dim message As String = "{"
        If Remark <> "" Then
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark)
        End If
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("點數抵扣沖正錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("點數抵扣沖正錯誤:" & _Response.Message & "(交易號 =" & Point_Apply_ID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_VoidExchangePoint:
        ErrorSave("Nidin.VoidExchangePoint", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Asks the server which point-redemption rules apply to a member and bill total; ExchangePoint
    ''' calls it first. Returns the parsed reply only when the body status is 200, so a non-200
    ''' Nidin_PointResponse never reaches a caller, who gets Nothing instead.
    ''' </summary>
    Public Function EstimatePoint(ByVal User_No As String,
                                  ByVal Total_Money As Decimal,
                                  ByVal Total_Amount As Integer) As Nidin_PointResponse
        On Error GoTo err_EstimatePoint

        Dim result As Nidin_PointResponse = Nothing

        Dim endpoint As String = "offlineOrder/estimate"

        ' total_money and total_amount are sent as bare numbers, while user_no is sent as a
        ' string.
        Dim message As String = "{" & QuotDStr("user_no") & ":" & QuotDStr(User_No) & ","
        message &= QuotDStr("total_money") & ":" & Total_Money & ","
        message &= QuotDStr("total_amount") & ":" & Total_Amount & "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("取得點數抵扣規則錯誤:" & _ErrorMessage, _logFile)
        Else
            Dim pointResponse As Nidin_PointResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Nidin_PointResponse)(rec)
            If pointResponse.Status <> 200 Then
                _ErrorCode = pointResponse.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = pointResponse.Description
                WriteLog("取得點數抵扣規則錯誤:" & pointResponse.Message & "(會員編號 =" & User_No & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = pointResponse
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_EstimatePoint:
        ErrorSave("Nidin.EstimatePoint", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Accepts an incoming order and attaches pos_order_sn, pos_cashier_no and pos_take_no, all
    ''' sent as JSON strings. The extra spaces after two of the colons are whitespace that JSON
    ''' permits. Returns True only when the body status is 200.
    ''' </summary>
    Public Function AcceptOrder(ByVal OrderID As Integer,
                                ByVal Order_SN As String,
                                ByVal Cashier_No As String,
                                ByVal Take_No As String) As Boolean
        On Error GoTo err_AcceptOrder

        Dim result As Boolean = False

        Dim endpoint As String = "order/" & OrderID & "/accept"

        Dim message As String = "{"
        message &= QuotDStr("pos_order_sn") & ":" & QuotDStr(Order_SN) & ","
        message &= QuotDStr("pos_cashier_no") & ": " & QuotDStr(Cashier_No) & ","
        message &= QuotDStr("pos_take_no") & ":  " & QuotDStr(Take_No) & "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("接受訂單錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("接受訂單錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_AcceptOrder:
        ErrorSave("Nidin.AcceptOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Cancels an order. It uses the same optional-remark body as the void calls, so without a
    ''' remark the body is "{}".
    ''' </summary>
    Public Function CancelOrder(ByVal OrderID As Integer,
                                ByVal Remark As String) As Boolean
        On Error GoTo err_CancelOrder

        Dim result As Boolean = False

        Dim endpoint As String = "order/" & OrderID & "/cancel"

        Dim message As String = "{"
        If Remark <> "" Then
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark)
        End If
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("取消訂單錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("取消訂單錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_CancelOrder:
        ErrorSave("Nidin.CancelOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Rejects an order with a reason code chosen by whether a remark is given: with a remark it
    ''' sends reject_code 999 plus store_remark, and without one it sends only reject_code 101. For
    ''' example, Remark "sold out" gives {"reject_code":999,"store_remark":"sold out"}.
    ''' </summary>
    Public Function RejectOrder(ByVal OrderID As Integer, ByVal Remark As String) As Boolean
        On Error GoTo err_RejectOrder

        Dim result As Boolean = False

        Dim endpoint As String = "order/" & OrderID & "/reject"

        Dim message As String = ""
        If Remark <> "" Then
            message = "{" & QuotDStr("reject_code") & ":999,"
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark) & "}"
        Else
            message = "{" & QuotDStr("reject_code") & ":101}"
        End If

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("拒絕訂單錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("拒絕訂單錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_RejectOrder:
        ErrorSave("Nidin.RejectOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Marks an order finished, optionally with an invoice number and a remark. The comma is added
    ''' only when both are present, so the body is "{}", a single field, or both fields, as in
    ''' {"invoice_no":"X","store_remark":"Y"}.
    ''' </summary>
    Public Function FinishOrder(ByVal OrderID As Integer,
                                Optional ByVal InvoiceNo As String = "",
                                Optional ByVal Remark As String = "") As Boolean
        On Error GoTo err_FinishOrder

        Dim result As Boolean = False

        Dim endpoint As String = "order/" & OrderID & "/finish"

        Dim message As String = "{"
        If InvoiceNo <> "" Then
            message &= QuotDStr("invoice_no") & ":" & QuotDStr(InvoiceNo)
            If Remark <> "" Then
                message &= ","
            End If
        End If
        If Remark <> "" Then
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark)
        End If
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("完成訂單錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("完成訂單錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_FinishOrder:
        ErrorSave("Nidin.FinishOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Voids an offline order. It uses the same endpoint and body as VoidPoint but takes an Integer
    ''' ID and a required Remark argument, which may still be empty.
    ''' </summary>
    Public Function VoidOrder(ByVal OrderID As Integer,
                                ByVal Remark As String) As Boolean
        On Error GoTo err_VoidOrder

        Dim result As Boolean = False

        Dim endpoint As String = "offlineOrder/" & OrderID & "/void"

        Dim message As String = "{"
        If Remark <> "" Then
            message &= QuotDStr("store_remark") & ":" & QuotDStr(Remark)
        End If
        message &= "}"

        Dim rec As String = PostMessage(endpoint, message, True)

        If rec = "" Then
            _ErrorCode = "E001"
            _ErrorMessage = "伺服器無回應"
            WriteLog("作廢訂單錯誤:" & _ErrorMessage, _logFile)
        Else
            _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
            If _Response.Status <> 200 Then
                _ErrorCode = _Response.Status
                _ErrorCode = RightFS(_ErrorCode, 4)
                _ErrorMessage = _Response.Description
                WriteLog("作廢訂單錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
            Else
                _ErrorCode = "0000"
                result = True
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_VoidOrder:
        ErrorSave("Nidin.VoidOrder", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Sends a short message about an order. Empty Content counts as success without any request
    ''' and without touching ErrorCode or Response.
    ''' </summary>
    Public Function NotifyOrder(ByVal OrderID As Integer, ByVal Content As String) As Boolean
        On Error GoTo err_Notify

        Dim result As Boolean = False

        Dim endpoint As String = "order/" & OrderID & "/notify"

        If Content = "" Then
            result = True
        Else
            ' Content longer than 45 characters is cut to its first 45 by LeftFS before sending;
            ' for example, a 60-character note loses its last 15.
            If Content.Length > 45 Then
                Content = LeftFS(Content, 45)
            End If
            Dim message As String = "{" & QuotDStr("content") & ":" & QuotDStr(Content) & "}"

            Dim rec As String = PostMessage(endpoint, message, True)

            If rec = "" Then
                _ErrorCode = "E001"
                _ErrorMessage = "伺服器無回應"
                WriteLog("訂單通知錯誤:" & _ErrorMessage, _logFile)
            Else
                _Response = Newtonsoft.Json.JsonConvert.DeserializeObject(Of NidinResponse)(rec)
                If _Response.Status <> 200 Then
                    _ErrorCode = _Response.Status
                    _ErrorCode = RightFS(_ErrorCode, 4)
                    _ErrorMessage = _Response.Description
                    WriteLog("訂單通知錯誤:" & _Response.Message & "(訂單號 =" & OrderID & ")", _logFile)
                Else
                    _ErrorCode = "0000"
                    result = True
                End If
            End If
        End If

Exit_Function:
        On Error Resume Next

        Return result

        Exit Function

err_Notify:
        ErrorSave("Nidin.NotifyOrder", "")
        Resume Exit_Function

    End Function

    Public Const PayByNidin As String = "10"

    Public Enum PayMethodEnum
        Internet = 2
    End Enum

    ''' <summary>
    ''' Sends a JSON POST to WebUrl plus EndPoint and returns the reply body as text, or "" when
    ''' WebUrl is empty or no reply stream can be obtained. HasHead both adds the token headers and
    ''' turns on logging of the request and reply bodies; the URL is always logged. Callers treat ""
    ''' as no reply and set E001.
    ''' </summary>
    Private Function PostMessage(ByVal EndPoint As String, ByVal Message As String, HasHead As Boolean) As String
        Dim result As String = ""

        If WebUrl = "" Then
            Return ""
        End If

        Dim url As String = WebUrl & EndPoint

        WriteLog("送出的網址:" & vbCrLf & url, _logFile)

        If HasHead Then
            WriteLog("送出的訊息:" & vbCrLf & Message, _logFile)
        End If

        Dim messageBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Message)

        ' Both are process-wide static settings on ServicePointManager, so they also apply to any
        ' other WebRequest traffic in the process, and only TLS 1.2 is offered from here on.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim Request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Request.Method = "POST"
        Request.ContentType = "application/json"

        If HasHead Then
            Request.Headers.Add("MC-API-Token", _token)
            Request.Headers.Add("MC-API-User", _POS_ID)
        End If

        ' A failure while writing the body is logged here, and execution still continues to the
        ' response read below.
        Try
            Request.ContentLength = messageBytes.Length
            Dim requestWriter = Request.GetRequestStream()
            requestWriter.Write(messageBytes, 0, messageBytes.Length)
            requestWriter.Close()
        Catch ex As Exception
            WriteErr(ex, "Nidin.PostMessage.RequestWrite")
        End Try

        Dim responseData As System.IO.Stream = Nothing
        Try
            responseData = Request.GetResponse().GetResponseStream()
        Catch ex As System.Net.WebException
            If ex.Response IsNot Nothing Then
                responseData = ex.Response.GetResponseStream()
            Else
                WriteErr(ex, "Nidin.PostMessage.ResponseRead")
            End If
        Catch ex As Exception
            WriteErr(ex, "Nidin.PostMessage.ResponseRead")
        End Try
        If responseData Is Nothing Then
            Return ""
        End If
        ' Decoded as UTF-8 whatever charset the server declares.
        Dim responseReader As New System.IO.StreamReader(responseData, _
            System.Text.Encoding.UTF8)
        result = responseReader.ReadToEnd
        responseReader.Close()
        responseData.Close()

        ' A reply whose body is a JSON string holding JSON is read out of that string; any other reply
        ' is parsed as it came, so escapes inside its values stay JSON escapes.
        If result.StartsWith("""") Then result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(result)

        If HasHead Then
            WriteLog("收到的訊息:" & vbCrLf & result, _logFile)
        End If

        Return result
    End Function

    ''' <summary>
    ''' GET counterpart of PostMessage: it appends SendMsg after "?", always sends the token
    ''' headers, waits at most 30 seconds, and always logs the reply. SendMsg is used as given, with
    ''' no URL encoding. Returns "" when WebUrl is empty or no reply stream is available.
    ''' </summary>
    Private Function GetMessage(ByVal EndPoint As String, ByVal SendMsg As String) As String
        Dim result As String = ""

        If WebUrl = "" Then
            Return ""
        End If

        Dim url As String = WebUrl & EndPoint & "?" & SendMsg

        WriteLog("送出的網址:" & vbCrLf & url, _logFile)

        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' The cast yields an HttpWebRequest for http and https addresses; any other scheme gives
        ' Nothing, the next line raises, and the calling method's error handler records it.
        Dim request As System.Net.HttpWebRequest = TryCast(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        request.KeepAlive = True
        request.Timeout = 30000
        request.Headers.Add("MC-API-Token", _token)
        request.Headers.Add("MC-API-User", _POS_ID)
        request.Method = "GET"

        Dim responseData As System.IO.Stream = Nothing

        Try
            responseData = request.GetResponse().GetResponseStream()
        Catch ex As System.Net.WebException
            If ex.Response IsNot Nothing Then
                responseData = ex.Response.GetResponseStream()
            Else
                WriteErr(ex, "Nidin.GetMessage.ResponseRead")
            End If
        Catch ex As Exception
            WriteErr(ex, "Nidin.GetMessage.ResponseRead")
        End Try
        If responseData Is Nothing Then
            Return ""
        End If
        Dim responseReader As New System.IO.StreamReader(responseData, _
            System.Text.Encoding.UTF8)
        result = responseReader.ReadToEnd
        responseReader.Close()
        responseData.Close()

        ' A reply whose body is a JSON string holding JSON is read out of that string; any other reply
        ' is parsed as it came, so escapes inside its values stay JSON escapes.
        If result.StartsWith("""") Then result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of String)(result)

        WriteLog("收到的訊息:" & vbCrLf & result, _logFile)

        Return result
    End Function


    ''' <summary>
    ''' Returns the SHA-256 digest of the UTF-8 bytes of str as 64 uppercase hex characters, two per
    ''' byte through "X2". On an error it returns "" after ErrorSave.
    ''' </summary>
    Private Function SHA256(ByVal str As String) As String
        On Error GoTo err_SHA256

        Dim sha = System.Security.Cryptography.SHA256.Create()
        Dim str_o() As Byte = System.Text.Encoding.UTF8.GetBytes(str)
        Dim str_a() As Byte = sha.ComputeHash(str_o)
        Dim sb As New System.Text.StringBuilder
        Dim str_sha256 As String = ""
        For i As Integer = 0 To str_a.Length - 1
            sb.Append(str_a(i).ToString("X2"))
        Next
        str_sha256 = sb.ToString

Exit_Function:
        On Error Resume Next

        Return str_sha256

        Exit Function

err_SHA256:
        ErrorSave("Nidin.SHA256", "")
        Resume Exit_Function

    End Function

    ''' <summary>
    ''' Common reply shape for login and action calls, filled by Newtonsoft.Json from matching
    ''' property names, which it matches without regard to case by default. Status, Message and
    ''' Description are read after every call, and the ID and Token members matter for Login.
    ''' ExchangePoint sets Used_Point, Discount_Amt and Discount_Rate after a successful apply.
    ''' Members absent from the reply keep their zero or empty defaults.
    ''' </summary>
    Public Class NidinResponse
        ''' <summary>
        ''' Application status taken from the body; every caller in this class treats 200 as
        ''' success.
        ''' </summary>
        Private _Status As Integer = 0
        Private _Message As String = ""
        Private _Description As String = ""
        ''' <summary>
        ''' Integer here, but Login stores these IDs as text in the registry and the INI file.
        ''' </summary>
        Private _Pos_ID As Integer = 0
        Private _Brand_ID As Integer = 0
        Private _Store_ID As Integer = 0
        Private _Token As String = ""
        Private _Order_ID As Integer = 0
        Private _Point_Apply_ID As Integer = 0
        Private _Used_Point As Integer = 0
        Private _Discount_Amt As Decimal = 0
        ''' <summary>
        ''' Discount per used point, rounded to two decimals by ExchangePoint.
        ''' </summary>
        Private _Discount_Rate As Decimal = 0

        Property Status As Integer
            Get
                Return _Status
            End Get
            Set(value As Integer)
                _Status = value
            End Set
        End Property

        Property Message As String
            Get
                Return _Message
            End Get
            Set(value As String)
                _Message = value
            End Set
        End Property

        Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        Property Pos_ID As Integer
            Get
                Return _Pos_ID
            End Get
            Set(value As Integer)
                _Pos_ID = value
            End Set
        End Property

        Property Brand_ID As Integer
            Get
                Return _Brand_ID
            End Get
            Set(value As Integer)
                _Brand_ID = value
            End Set
        End Property

        Property Store_ID As Integer
            Get
                Return _Store_ID
            End Get
            Set(value As Integer)
                _Store_ID = value
            End Set
        End Property

        Property Token As String
            Get
                Return _Token
            End Get
            Set(value As String)
                _Token = value
            End Set
        End Property

        Property Order_ID As Integer
            Get
                Return _Order_ID
            End Get
            Set(value As Integer)
                _Order_ID = value
            End Set
        End Property

        Property Point_Apply_ID As Integer
            Get
                Return _Point_Apply_ID
            End Get
            Set(value As Integer)
                _Point_Apply_ID = value
            End Set
        End Property

        Property Used_Point As Integer
            Get
                Return _Used_Point
            End Get
            Set(value As Integer)
                _Used_Point = value
            End Set
        End Property

        Property Discount_Amt As Decimal
            Get
                Return _Discount_Amt
            End Get
            Set(value As Decimal)
                _Discount_Amt = value
            End Set
        End Property

        Property Discount_Rate As Decimal
            Get
                Return _Discount_Rate
            End Get
            Set(value As Decimal)
                _Discount_Rate = value
            End Set
        End Property
    End Class


End Class
