' The Nidin platform part of the stand-in (see Program.vb): login, orders found in
' DATAFOLDER/nidin/orders/{order_id}.json with the actions that change their status, and the
' members of DATAFOLDER/nidin/shoppers.json with their points, point imports and point discounts.
' Every answer carries status, message and description; a refused call answers with an HTTP status
' other than 200 and the same number in status.
Public Class NidinApi
    Private Const Build As Integer = 10, Accept As Integer = 11, Cancel As Integer = 12, Finish As Integer = 13

    Private ReadOnly _folder As String
    ' Fields of order_info changed by the order actions, by order id.
    Private ReadOnly _orderChanges As New Dictionary(Of Integer, JObject)
    ' Point balances by user_no, once changed.
    Private ReadOnly _balances As New Dictionary(Of String, Integer)
    ' Imported offline orders and point applications: id -> (user_no, points, voided).
    Private ReadOnly _offlineOrders As New Dictionary(Of Integer, JObject)
    Private ReadOnly _applications As New Dictionary(Of Integer, JObject)
    Private _nextOfflineID As Integer = 5001
    Private _nextApplyID As Integer = 7001

    Public Sub New(folder As String)
        _folder = folder
    End Sub

    Private Function Settings() As JToken
        Return ReadJson(Path.Combine(_folder, "settings.json"))("nidin")
    End Function

    ' The token of the day: a hash of the account, its pos id and the date.
    Private Function DayToken(nidin As JToken) As String
        Return Sha256Hex(CStr(nidin("account")) & "|" & CStr(nidin("pos_id")) & "|" & CStr(nidin("password")) & "|" & Format(Now, "yyyy-MM-dd"))
    End Function

    Private Shared Function Sha256Hex(value As String) As String
        Using sha = Security.Cryptography.SHA256.Create()
            Return String.Concat(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(value)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Private Shared Sub Fail(ctx As HttpListenerContext, status As Integer, message As String, description As String)
        Reply(ctx, status, New JObject From {{"status", status}, {"message", message}, {"description", description}})
    End Sub

    Private Shared Sub Ok(ctx As HttpListenerContext, Optional body As JObject = Nothing)
        If body Is Nothing Then body = New JObject()
        body("status") = 200
        If body("message") Is Nothing Then body("message") = "OK"
        If body("description") Is Nothing Then body("description") = ""
        Reply(ctx, 200, body)
    End Sub

    Public Sub Handle(ctx As HttpListenerContext, parts() As String)
        Dim nidin As JToken = Settings()
        Dim route As String = String.Join("/", parts)
        Dim body As JObject = Nothing
        If ctx.Request.HttpMethod = "POST" Then
            Using reader As New StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                Dim request As String = reader.ReadToEnd()
                body = If(request.Trim = "", New JObject(), JObject.Parse(request))
            End Using
        End If

        If route = "pos/login" AndAlso body IsNot Nothing Then
            If CStr(body("account")) <> CStr(nidin("account")) OrElse
               Not String.Equals(CStr(body("password")), Sha256Hex(CStr(nidin("password"))), StringComparison.OrdinalIgnoreCase) Then
                Fail(ctx, 401, "login failed", "帳號或密碼錯誤")
                Return
            End If
            Ok(ctx, New JObject From {{"pos_id", nidin("pos_id")}, {"brand_id", nidin("brand_id")},
                                      {"store_id", nidin("store_id")}, {"token", DayToken(nidin)}})
            Return
        End If

        If ctx.Request.Headers("MC-API-User") <> CStr(nidin("pos_id")) OrElse ctx.Request.Headers("MC-API-Token") <> DayToken(nidin) Then
            Fail(ctx, 401, "token invalid", "憑證錯誤或已過期,請重新登入")
            Return
        End If

        If ctx.Request.HttpMethod = "GET" AndAlso route = "order/list/brief" Then
            OrderList(ctx)
        ElseIf parts.Length = 3 AndAlso parts(0) = "order" AndAlso IsNumeric(parts(1)) Then
            Dim order As JObject = LoadOrder(CInt(parts(1)))
            If order Is Nothing Then
                Fail(ctx, 404, "order not found", "查無此訂單")
            ElseIf ctx.Request.HttpMethod = "GET" AndAlso parts(2) = "detail" Then
                Ok(ctx, New JObject From {{"order", order}})
            ElseIf body IsNot Nothing Then
                OrderAction(ctx, CInt(parts(1)), CInt(order("order_info")("status")), parts(2), body)
            Else
                Fail(ctx, 404, "not found", route)
            End If
        ElseIf body Is Nothing Then
            Fail(ctx, 404, "not found", route)
        ElseIf route = "shopper/check" Then
            Dim shopper As JObject = FindShopper("phone", CStr(body("phone")))
            If shopper Is Nothing Then
                Ok(ctx, New JObject From {{"message", "shopper not found"}, {"description", "查無會員"}})
            Else
                Ok(ctx, New JObject From {{"shopper", shopper}})
            End If
        ElseIf route = "offlineOrder/import" Then
            ImportOfflineOrder(ctx, nidin, body)
        ElseIf route = "offlineOrder/estimate" Then
            Estimate(ctx, nidin, body)
        ElseIf route = "offlineOrder/pointDiscount/apply" Then
            ApplyPoint(ctx, nidin, body)
        ElseIf parts.Length = 3 AndAlso parts(0) = "offlineOrder" AndAlso parts(2) = "void" AndAlso IsNumeric(parts(1)) Then
            VoidRecord(ctx, _offlineOrders, CInt(parts(1)), -1, "offline order")
        ElseIf parts.Length = 4 AndAlso route.StartsWith("offlineOrder/pointDiscount/") AndAlso parts(3) = "void" AndAlso IsNumeric(parts(2)) Then
            VoidRecord(ctx, _applications, CInt(parts(2)), 1, "point application")
        Else
            Fail(ctx, 404, "not found", route)
        End If
    End Sub

#Region "Orders"

    ' The order of its file with the changes made by the actions; Nothing when there is no file.
    Private Function LoadOrder(orderID As Integer) As JObject
        Dim file As String = Path.Combine(_folder, "nidin", "orders", orderID & ".json")
        If Not IO.File.Exists(file) Then Return Nothing
        Dim order As JObject = ReadJson(file)("order")
        If _orderChanges.ContainsKey(orderID) Then
            CType(order("order_info"), JObject).Merge(_orderChanges(orderID))
        End If
        Return order
    End Function

    Private Sub OrderList(ctx As HttpListenerContext)
        Dim query = ctx.Request.QueryString
        Dim page As Integer = If(IsNumeric(query("page")), CInt(query("page")), 1)
        Dim count As Integer = If(IsNumeric(query("count")), CInt(query("count")), 20)
        Dim orders As New List(Of JObject)
        Dim folder As String = Path.Combine(_folder, "nidin", "orders")
        If Directory.Exists(folder) Then
            For Each file In Directory.GetFiles(folder, "*.json")
                Dim id As String = Path.GetFileNameWithoutExtension(file)
                If Not IsNumeric(id) Then Continue For
                Dim info As JToken = LoadOrder(CInt(id))("order_info")
                If query("type") = "status" AndAlso CStr(info("status")) <> query("status") Then Continue For
                orders.Add(New JObject From {{"order_info_brief", New JObject From {
                    {"order_id", info("order_id")}, {"order_sn", info("order_sn")}, {"status", info("status")},
                    {"order_date", info("order_date")}, {"paid_money", info("paid_money")}}}})
            Next
        End If
        orders = orders.OrderBy(Function(o) CInt(o("order_info_brief")("order_id"))).ToList()
        Ok(ctx, New JObject From {{"count", orders.Count}, {"list", New JArray(orders.Skip((page - 1) * count).Take(count))}})
    End Sub

    Private Sub OrderAction(ctx As HttpListenerContext, orderID As Integer, status As Integer, action As String, body As JObject)
        Dim allowed() As Integer
        Dim newStatus As Integer = status
        Select Case action
            Case "accept" : allowed = {Build} : newStatus = Accept
            Case "reject" : allowed = {Build} : newStatus = Cancel
            Case "cancel" : allowed = {Build, Accept} : newStatus = Cancel
            Case "finish" : allowed = {Accept} : newStatus = Finish
            Case "notify"
                allowed = {Build, Accept, Finish}
                If CStr(body("content")) = "" Then
                    Fail(ctx, 400, "content required", "通知內容不可空白")
                    Return
                End If
            Case Else
                Fail(ctx, 404, "not found", "order/" & orderID & "/" & action)
                Return
        End Select
        If Not allowed.Contains(status) Then
            Fail(ctx, 400, "order status error", "訂單狀態(" & status & ")不可" & action)
            Return
        End If

        If Not _orderChanges.ContainsKey(orderID) Then _orderChanges(orderID) = New JObject()
        Dim changes As JObject = _orderChanges(orderID)
        changes("status") = newStatus
        If action = "notify" Then
            If changes("notifications") Is Nothing Then changes("notifications") = New JArray()
            CType(changes("notifications"), JArray).Add(body("content"))
        Else
            For Each field As JProperty In body.Properties()
                changes(field.Name) = field.Value
            Next
        End If
        Ok(ctx, New JObject From {{"order_id", orderID}})
    End Sub

#End Region

#Region "Members and points"

    Private Function FindShopper(key As String, value As String) As JObject
        Dim file As String = Path.Combine(_folder, "nidin", "shoppers.json")
        If Not IO.File.Exists(file) Then Return Nothing
        For Each shopper As JObject In ReadJson(file)
            If CStr(shopper(key)) = value AndAlso value <> "" Then
                Dim userNo As String = CStr(shopper("user_no"))
                If _balances.ContainsKey(userNo) Then shopper("point")("user_point_amount") = _balances(userNo)
                Return shopper
            End If
        Next
        Return Nothing
    End Function

    Private Sub AddToBalance(userNo As String, points As Integer)
        _balances(userNo) = CInt(FindShopper("user_no", userNo)("point")("user_point_amount")) + points
    End Sub

    Private Sub ImportOfflineOrder(ctx As HttpListenerContext, nidin As JToken, body As JObject)
        Dim userNo As String = CStr(body("user_no"))
        If FindShopper("user_no", userNo) Is Nothing Then
            Fail(ctx, 404, "shopper not found", "查無會員(" & userNo & ")")
            Return
        End If
        Dim sn As String = CStr(body("pos_order_sn"))
        If sn = "" OrElse _offlineOrders.Values.Any(Function(o) CStr(o("pos_order_sn")) = sn) Then
            Fail(ctx, 400, "pos_order_sn error", "帳單號空白或已匯入(" & sn & ")")
            Return
        End If
        Dim points As Integer = Int(CDec(body("total_paid_money")) / CDec(nidin("money_per_point")))
        Dim id As Integer = _nextOfflineID
        _nextOfflineID += 1
        _offlineOrders(id) = New JObject From {{"pos_order_sn", sn}, {"user_no", userNo}, {"points", points}, {"voided", False}}
        AddToBalance(userNo, points)
        Ok(ctx, New JObject From {{"order_id", id}, {"point_amount", points}})
    End Sub

    ' The point rule offered for this member and check, or Nothing with the reply sent.
    Private Function PointRule(ctx As HttpListenerContext, nidin As JToken, body As JObject) As JObject
        Dim shopper As JObject = FindShopper("user_no", CStr(body("user_no")))
        If shopper Is Nothing Then
            Fail(ctx, 404, "shopper not found", "查無會員(" & CStr(body("user_no")) & ")")
            Return Nothing
        End If
        Dim rule As JObject = CType(nidin("point_rule"), JObject).DeepClone()
        Dim balance As Integer = CInt(shopper("point")("user_point_amount"))
        Dim maxUnit As Integer = Math.Min(CInt(rule("max_apply_unit")), balance \ CInt(rule("unit_point_amount")))
        maxUnit = Math.Min(maxUnit, CInt(Int(CDec(body("total_money")) / CDec(rule("unit_discount_money")))))
        rule("user_point_amount") = balance
        rule("max_apply_unit") = Math.Max(maxUnit, 0)
        rule("is_applicable") = If(maxUnit > 0, 1, 0)
        Return rule
    End Function

    Private Sub Estimate(ctx As HttpListenerContext, nidin As JToken, body As JObject)
        Dim rule As JObject = PointRule(ctx, nidin, body)
        If rule Is Nothing Then Return
        Ok(ctx, New JObject From {{"discount", New JObject From {{"point", New JArray(rule)}}}})
    End Sub

    Private Sub ApplyPoint(ctx As HttpListenerContext, nidin As JToken, body As JObject)
        Dim rule As JObject = PointRule(ctx, nidin, body)
        If rule Is Nothing Then Return
        Dim apply As JToken = body("point")
        Dim unit As Integer = CInt(apply("apply_unit"))
        If CInt(apply("point_id")) <> CInt(rule("point_id")) OrElse CInt(apply("point_discount_id")) <> CInt(rule("point_discount_id")) _
            OrElse unit < 1 OrElse unit > CInt(rule("max_apply_unit")) _
            OrElse CInt(apply("apply_point_amount")) <> unit * CInt(rule("unit_point_amount")) _
            OrElse CDec(apply("discount_money")) <> unit * CDec(rule("unit_discount_money")) Then
            Fail(ctx, 400, "point discount error", "點數折抵不符規則(可折抵" & CInt(rule("max_apply_unit")) & "單位)")
            Return
        End If
        Dim points As Integer = unit * CInt(rule("unit_point_amount"))
        Dim id As Integer = _nextApplyID
        _nextApplyID += 1
        _applications(id) = New JObject From {{"user_no", body("user_no")}, {"points", points}, {"voided", False}}
        AddToBalance(CStr(body("user_no")), -points)
        Ok(ctx, New JObject From {{"point_apply_id", id}, {"used_point", points}, {"discount_amt", apply("discount_money")}})
    End Sub

    ' Voids an offline order (its points taken back, sign -1) or a point application (its points
    ' given back, sign 1).
    Private Sub VoidRecord(ctx As HttpListenerContext, records As Dictionary(Of Integer, JObject), id As Integer, sign As Integer, what As String)
        If Not records.ContainsKey(id) Then
            Fail(ctx, 404, what & " not found", "查無此交易(" & id & ")")
        ElseIf CBool(records(id)("voided")) Then
            Fail(ctx, 400, what & " already voided", "此交易已作廢(" & id & ")")
        Else
            records(id)("voided") = True
            AddToBalance(CStr(records(id)("user_no")), sign * CInt(records(id)("points")))
            Ok(ctx, New JObject From {{"order_id", id}})
        End If
    End Sub

#End Region

End Class
