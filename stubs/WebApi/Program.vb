' Stand-in for the two outside web servers AutoWB calls: the delivery order hub (Foodpanda and
' Uber Eats orders, fmMain GetOrderList/GetOrder) and the Nidin ordering and loyalty platform
' (class Nidin). It listens on 127.0.0.1 only and serves the orders found in a folder of JSON files.
'
' Command line:   mono WebApi.exe PORT [DATAFOLDER]
'   PORT         listens on http://127.0.0.1:PORT/
'   DATAFOLDER   the folder of JSON files served; default: the data folder beside WebApi.exe
'
' DATAFOLDER:
'   settings.json                        hub vendor and x-api-key; Nidin account, ids and point rules
'   foodpanda/{store}/{order_id}.json    one Foodpanda order each (the detail as fmMain reads it)
'   ubereats/{store}/{order_id}.json     one Uber Eats order each
'   nidin/orders/{order_id}.json         one Nidin order each: {"order": {...}}
'   nidin/shoppers.json                  the Nidin members and their points
' Files are read on every request, so an order file dropped in is served at once.
'
' URLs:
'   GET /{vendor}/api/v1/{foodpanda|ubereats}/{store}/orders       header x-api-key
'   GET /{vendor}/api/v1/{foodpanda|ubereats}/{store}/order/{id}   header x-api-key
'   /nidin/...   the Nidin platform (AutoWB.ini [Nidin] WebUrl=http://127.0.0.1:PORT/nidin/)
' What the Nidin calls change (order status, points, point applications) is kept in memory while
' the server runs; the files stay as they are. The server runs until its process is ended.
Module Program

    Sub Main(args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim folder As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Dim hub As New HubApi(folder)
        Dim nidin As New NidinApi(folder)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("WebApi listening on http://127.0.0.1:" & port & "/ serving " & Path.GetFullPath(folder))

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Dim parts() As String = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
                If parts(0) = "nidin" Then
                    nidin.Handle(ctx, parts.Skip(1).ToArray())
                Else
                    hub.Handle(ctx, parts)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                Try
                    Reply(ctx, 500, New JObject From {{"status", 500}, {"message", "server error"}, {"description", ex.Message}})
                Catch
                End Try
            End Try
        Loop
    End Sub

    Public Sub Reply(ctx As HttpListenerContext, status As Integer, body As JToken)
        Reply(ctx, status, body.ToString(Newtonsoft.Json.Formatting.None))
    End Sub

    Public Sub Reply(ctx As HttpListenerContext, status As Integer, body As String)
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body)
        Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & " -> " & status)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Public Function ReadJson(file As String) As JToken
        ' Dates stay text as written in the file.
        Using reader As New Newtonsoft.Json.JsonTextReader(New StringReader(IO.File.ReadAllText(file, Text.Encoding.UTF8)))
            reader.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
            Return JToken.ReadFrom(reader)
        End Using
    End Function

End Module
