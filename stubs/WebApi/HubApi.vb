' The delivery order hub part of the stand-in (see Program.vb): lists and details of the Foodpanda
' and Uber Eats orders found in DATAFOLDER/{foodpanda|ubereats}/{store}/{order_id}.json.
Public Class HubApi
    Private ReadOnly _folder As String

    Public Sub New(folder As String)
        _folder = folder
    End Sub

    ' parts: {vendor} api v1 {type} {store} orders | order {id}
    Public Sub Handle(ctx As HttpListenerContext, parts() As String)
        Dim hub As JToken = ReadJson(Path.Combine(_folder, "settings.json"))("hub")
        If parts.Length < 6 OrElse parts(0) <> CStr(hub("vendor")) OrElse parts(1) <> "api" OrElse parts(2) <> "v1" _
            OrElse (parts(3) <> "foodpanda" AndAlso parts(3) <> "ubereats") Then
            Reply(ctx, 404, New JObject From {{"message", "Not Found"}})
            Return
        End If
        If ctx.Request.Headers("x-api-key") <> CStr(hub("api_key")) Then
            Reply(ctx, 403, New JObject From {{"message", "Forbidden"}})
            Return
        End If

        Dim storeFolder As String = Path.Combine(_folder, parts(3), parts(4))
        If Not Directory.Exists(storeFolder) Then
            Reply(ctx, 404, New JObject From {{"message", "store not found"}})
        ElseIf parts.Length = 6 AndAlso parts(5) = "orders" Then
            Dim list As New JArray()
            For Each file In Directory.GetFiles(storeFolder, "*.json").OrderBy(Function(f) f)
                Dim entry As New JObject From {{"order_id", Path.GetFileNameWithoutExtension(file)}}
                If parts(3) = "foodpanda" Then
                    entry("foodpanda_order_id") = ReadJson(file)("code")
                End If
                list.Add(entry)
            Next
            Reply(ctx, 200, list)
        ElseIf parts.Length = 7 AndAlso parts(5) = "order" AndAlso File.Exists(Path.Combine(storeFolder, parts(6) & ".json")) Then
            Reply(ctx, 200, File.ReadAllText(Path.Combine(storeFolder, parts(6) & ".json"), Text.Encoding.UTF8))
        Else
            Reply(ctx, 404, New JObject From {{"message", "order not found"}})
        End If
    End Sub

End Class
