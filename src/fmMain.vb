' Polls food-delivery order feeds on a timer and writes each order it has not stored yet into the
' local po_h header and item tables. A one-second timer counts up to the configured cycle. It then
' pulls the foodpanda and Uber Eats order lists over HTTPS with an API key, and the Nidin orders
' through the Nidin client. Each new order's data is mapped into PO_H and PO_I rows, matched
' against menuitem and saved through the shared goFC connection. Settings are read once when the
' form is built, but the database opens only when the service starts, so every parser and lookup
' depends on cmdExec having run first.
Option Compare Text
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Option Compare Text makes every = and &lt;&gt; on strings in this class case-insensitive, so an
''' INI value of y passes the Y checks and the store-type comparisons ignore case.
''' </summary>
Public Class fmMain

    ''' <summary>
    ''' The settings below are filled by initForm from the INI file before any timer runs. Blank
    ''' entries take the defaults set there.
    ''' </summary>
    Dim msAPIKey As String = ""
    Dim msVendor As String = ""
    Dim msFoodPandaStore As String = ""
    Dim msUberEatStore As String = ""
    Dim msWebURL As String = ""
    ''' <summary>
    ''' Number of one-second Timer1 ticks counted between polls, never below 10.
    ''' </summary>
    Dim miCycleTime As Int32 = 0
    ''' <summary>
    ''' TypeNo given to new rows; it stays only when GetItemData finds no menu match.
    ''' </summary>
    Dim miDefTypeNo As Int32 = 0
    Dim msDefKPType As String = ""
    ''' <summary>
    ''' F_S2Qty and U_S2Qty choose how a topping's quantity is scaled for each platform. XS1
    ''' multiplies it by the main item's quantity, S1 replaces it with that quantity, and any other
    ''' value keeps the platform's quantity.
    ''' </summary>
    Dim msF_S2Qty_Type As String = ""
    Dim msU_S2Qty_Type As String = ""
    ''' <summary>
    ''' With Y, menu lookups only accept menu types whose remark names the sales channel.
    ''' </summary>
    Dim msCheckMenuType As String = ""
    ''' <summary>
    ''' Loaded in cmdExec from the CustItemRemark parameter. Empty selects the V/X remark rule in
    ''' the side-item queries; any other value selects the name-and-slash rule.
    ''' </summary>
    Dim mvCustItemRemark As String = ""
    ''' <summary>
    ''' With Y, automatic side rows are added after main items of type S1 or SN.
    ''' </summary>
    Dim msAddS2Item As String = ""
    ''' <summary>
    ''' With Y, option and topping notes go in front of the item's own note; otherwise they go after
    ''' it.
    ''' </summary>
    Dim msRemarkDesc As String = ""
    ''' <summary>
    ''' With Y, the Nidin poll asks for Build-status orders instead of Accept.
    ''' </summary>
    Dim mLoadBuildOrder As String = ""

    '記錄 Nidin 的訂單號
    Dim mRandom As Random = New Random()
    ''' <summary>
    ''' Take numbers already handed out in the current minute, as named by mTimeStamp. Only the keys
    ''' matter, and the list is cleared when the minute changes.
    ''' </summary>
    Dim mTakeNoList As Dictionary(Of Int32, String) = New Dictionary(Of Int32, String)()
    ''' <summary>
    ''' yyMMddHHmm of the latest Nidin poll; it is also the suffix of every Nidin OrderNo.
    ''' </summary>
    Dim mTimeStamp As String = ""

    'Nidin 物件
    Dim _nidinObject As Nidin = Nothing

    ''' <summary>
    ''' Rows of the Nidin order being built. GetNidinOrder clears it per order, NidinItemParsing,
    ''' AddS2Item and the discount loop fill it, and then it is numbered and saved. Because it is
    ''' shared, one order must be finished before the next begins.
    ''' </summary>
    Dim _itemList As List(Of PO_I) = New List(Of PO_I)()

    ''' <summary>
    ''' Called from the constructor. It sets up the log grid, reads every setting and arms
    ''' TimerStart, so the service starts itself after 15 seconds. It does not open the database.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo Err_Handler
        Dim xType = ""
        Dim oToolTip As New ToolTip
        oToolTip.SetToolTip(lblProgID, App.UpdateDate)
        lblProgID.Text = My.Application.VersionID
        '讀取產品的參數,並檢查資料檔
        InitGlobal("AutoWB.ini", App.Path)
        Me.Top = 0
        Me.Left = 100

        lblDate.Text = Format(Date.Today, gCalendar)
        Me.Cursor = Cursors.WaitCursor
        ' Row 0 holds the headers. writeFG appends rows below it and can cut the grid back to this
        ' single row.
        fgList.Rows = 1
        fgList.Cols = 3
        fgList.TextMatrix(0, 0) = " Time"
        fgList.TextMatrix(0, 1) = " Type"
        fgList.TextMatrix(0, 2) = " Message"
        fgList.ColWidth(0) = 180
        fgList.ColWidth(1) = 120
        fgList.ColWidth(2) = 420
        xType = _T("啟動參數")       'pbType:作業類別
        WriteLog("程式啟動:" & My.Application.VersionID, My.Application.LogFile)
        gCntStr = getIni(gINIFile, "PARAM", "GCNT")
        ' With no GCNT entry, the connection falls back to Jet OLE DB on a relative JKOS.mdb.
        If gCntStr = "" Then gCntStr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=JKOS.mdb;Persist Security Info=False"
        msAPIKey = getIni("APIKey")
        If msAPIKey = "" Then msAPIKey = "YOUR_API_KEY"
        ' The key itself is never shown; the grid and the log get asterisks.
        writeFG(xType, "APIKey:****")
        msVendor = getIni("Vendor")
        If msVendor = "" Then msVendor = "YOUR_VENDOR_ID"
        writeFG(xType, "廠商代號:" & msVendor)
        msWebURL = getIni("WebURL")
        If msWebURL = "" Then msWebURL = "https://wis-staging.weibyapps.com/"
        ' Ensures exactly one trailing slash so the vendor path can be appended directly. A base
        ' ending in .com becomes .com/, and one already ending in / is left alone.
        If RightFS(msWebURL, 1) <> "/" Then msWebURL &= "/"
        writeFG(xType, "訂單網址:" & msWebURL)
        msFoodPandaStore = getIni("FoodPanda")
        writeFG(xType, "FoodPanda店代號:" & msFoodPandaStore)
        msUberEatStore = getIni("UberEat")
        writeFG(xType, "UberEat店代號:" & msUberEatStore)
        ' Values under 10 are raised to 10. A configured 5 therefore still waits for ten counted
        ' ticks.
        miCycleTime = CInt(ValFS(getIni("CycleTime")))
        If miCycleTime < 10 Then miCycleTime = 10
        writeFG(xType, "執行週期(秒):" & miCycleTime)

        miDefTypeNo = CInt(ValFS(getIni("DefTypeNo")))
        writeFG(xType, "預設類別:" & miDefTypeNo)

        msDefKPType = getIni("DefKPType")
        If msDefKPType = "" Then msDefKPType = "K"
        writeFG(xType, "預設送廚別:" & msDefKPType)
        msCheckMenuType = getIni("CheckMenuType")
        If msCheckMenuType = "" Then msCheckMenuType = "N"
        writeFG(xType, "是否檢查菜式類別:" & msCheckMenuType)

        msF_S2Qty_Type = getIni("F_S2Qty")
        msU_S2Qty_Type = getIni("U_S2Qty")
        If msF_S2Qty_Type <> "" Then
            writeFG(xType, "Food副餐數量計算法:" & msF_S2Qty_Type)
        End If
        If msU_S2Qty_Type <> "" Then
            writeFG(xType, "Uber副餐數量計算法:" & msU_S2Qty_Type)
        End If

        msAddS2Item = getIni("AddS2Item")
        writeFG(xType, "自動加入副餐:" & msAddS2Item)

        msRemarkDesc = getIni("RemarkDesc")
        writeFG(xType, "口味備註倒排:" & msRemarkDesc)

        ' Read from the Nidin section, unlike the other keys, which use the single-argument form.
        mLoadBuildOrder = getIni("Nidin", "LoadBuildOrder")

        cmdStop.Visible = False
        cmdExec.Visible = True

        ' TimerStart clicks Start after 15 seconds unless the user clicks it first, and cmdExec
        ' then switches it off. Timer1 stays off until the service has connected.
        TimerStart.Interval = 15000
        TimerStart.Enabled = True


        Timer1.Interval = 1000              '週期:每秒執行一次
        Timer1.Enabled = False

        initCaption(Me, False)
        pag1.Text = _T("作業")
        pag2.Text = _T("設定")
        Me.Cursor = Cursors.Default
        lblMode.Text = ""                                         '清除作業模式
        tabPage.SelectedIndex = 0
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorProc("initForm")
        Resume Err_Exit
        Resume Next
    End Sub


    ''' <summary>
    ''' Appends a timestamped row of time, type and message to the grid, selects it so the newest
    ''' entry is current, and copies it to the log file. The pair "-", "-" is a reset signal that
    ''' cuts the grid back to its header row and logs nothing.
    ''' </summary>
    Private Sub writeFG(ByVal psType As String, ByVal psMessage As String)
        On Error GoTo Err_Handler
        If psType = "-" And psMessage = "-" Then
            fgList.Rows = 1
            Exit Sub
        End If
        Dim xTxt = Format(Now(), "yyyy-MM-dd HH:mm:ss") & vbTab & psType & vbTab & psMessage
        ' AddItem splits the tab-separated text across the three columns.
        fgList.AddItem(xTxt)
        fgList.Row = fgList.Rows - 1

        WriteLog(psType & ":" & psMessage, My.Application.LogFile)

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("writeFG")
        Resume Err_Exit
        Resume Next
    End Sub

    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Starts the service. It opens the database, creates the shared goFC used by every lookup and
    ''' save, loads CustItemRemark and only then starts Timer1. It runs from the button or from
    ''' TimerStart.
    ''' </summary>
    Private Sub cmdExec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExec.Click
        On Error GoTo Err_Handler
        cmdExec.Visible = False
        cmdStop.Visible = True
        ' Lets the button swap repaint before the connection attempt blocks the UI.
        DoEvents()
        '修改開始服務邏輯先停止計時器, 全部都完成後才開始計時
        TimerStart.Enabled = False

        ' Without a GCNT entry the default set at start stays.
        gCntStr = getIniDef("GCNT", gCntStr)
        ' A failed connection shows a message, and End then terminates the process at once,
        ' without the exit confirmation of FormClosing.
        If ConnectADO(gCntStr, gCnt, 7) = False Then
            Dim sMsg = "資料庫無法連線,請重新啟動程式"
            frmMsg.ShowMsg(sMsg, "", False)
            End
        End If
        ' Every existence check, menu lookup, note lookup and AddNew goes through goFC, so no poll
        ' may run before this assignment.
        FitsDB.goFC = New FitsConnection(gCnt, gCntStr)

        ' A missing parameter leaves the value empty, and a found one is trimmed, because the
        ' side-item queries only test it for emptiness.
        If GetParamValue("CustItemRemark", mvCustItemRemark, Nothing) = False Then
            mvCustItemRemark = ""
        Else
            mvCustItemRemark = Trim(mvCustItemRemark)
        End If

        writeFG(_T("啟動服務"), "OK")                  'pbType:作業類別
        Timer1.Interval = 1000              '週期:每秒執行一次
        ' Polling begins from here; the first poll comes after the tick count reaches miCycleTime.
        Timer1.Enabled = True
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("cmdExec_Click")
        Resume Err_Exit
        Resume
    End Sub


    ''' <summary>
    ''' Stops polling by switching Timer1 off; Start reconnects and resumes later.
    ''' </summary>
    Private Sub cmdStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        On Error GoTo Err_Handler
        cmdStop.Visible = False
        cmdExec.Visible = True

        Timer1.Enabled = False
        Application.DoEvents()

        writeFG(_T("停止服務"), "服務已停止")

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorProc("cmdStop_Click")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Counts one-second ticks with a Static counter that survives between calls. When the count
    ''' reaches miCycleTime, it polls both delivery stores and Nidin, waits two seconds and resets
    ''' the count. With miCycleTime 10, the ticks at counts 0 to 9 only increment, so a poll runs on
    ''' every eleventh tick plus the time the calls take.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        On Error GoTo Err_Handler
        ' The timer is off while a tick runs, so a slow poll cannot start another one; each HTTP
        ' call may wait up to 30 seconds. Err_Exit turns the timer back on after both a normal run
        ' and an error.
        Timer1.Enabled = False
        Dim xM = Format(Now(), "HH:mm:ss")
        lblMode.Text = xM

        Static iCount As Int32 = 0
        If iCount >= miCycleTime Then
            ' A blank store ID returns at once inside GetOrderList, so an unconfigured platform
            ' costs nothing.
            Call GetOrderList(msFoodPandaStore)
            Call GetOrderList(msUberEatStore)
            GetNidinOrder()
            Pause(2)
            iCount = 0
        Else
            iCount += 1
        End If

Err_Exit:
        On Error Resume Next
        lblMsg.Text = ""
        Timer1.Enabled = True
        DoEvents()
        Exit Sub
Err_Handler:
        ErrorSave("Timer1_Tick")
        Resume Err_Exit
        Resume Next

    End Sub
    Private Sub lblMsg_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMsg.DoubleClick
        showMemUsage()
    End Sub

    Private Sub showMemUsage()
        ' The figures arrive in bytes, and dividing by 1024 shows kilobytes.
        Dim vAvail As Integer = CInt(My.Computer.Info.AvailablePhysicalMemory / 1024)
        Dim vTotal As Integer = CInt(My.Computer.Info.TotalPhysicalMemory / 1024)
        lblMsg.Text = _T("總記憶體") & ": " & Format(vTotal, "#,##0") & "K, " & _T("可用量") & ": " & Format(vAvail, "#,##0") & "K"
    End Sub

    Private Sub cmdViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewLog.Click
        On Error GoTo Err_Handler
        Dim mvProgPath As String = Application.StartupPath
        OpenFileDialog1.InitialDirectory = mvProgPath
        OpenFileDialog1.Filter = "Log/Err files |log_*.log|All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            OpenTxtFile(OpenFileDialog1.FileName)
        End If
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorProc("cmdViewLog_Click")
        Resume Err_Exit
        Resume Next

    End Sub

    ''' <summary>
    ''' Shows the creation time of the running executable as the label's tooltip.
    ''' </summary>
    Private Sub lblProgID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblProgID.Click
        On Error GoTo Err_Handler
        Dim mvProgPath As String = Application.StartupPath
        Dim xProgName As String
        Dim xProgId As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        xProgName = System.IO.Path.GetFileName(xProgId)

        Dim xProgInfo = My.Computer.FileSystem.GetFileInfo(mvProgPath & "\" & xProgName)


        Dim oToolTip As New ToolTip
        oToolTip.SetToolTip(lblProgID, xProgInfo.CreationTime)

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorProc("ProcessName")
        Resume Err_Exit
        Resume Next
    End Sub

    Private Sub TimerStart_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        '自動開始服務
        Try
            ' cmdExec_Click turns TimerStart off before it tries to connect, so the automatic
            ' start fires only once.
            cmdExec.PerformClick()
        Catch ex As Exception
            ErrorSave("TimerStart")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the error file when it exists; otherwise it shows its path in lblMsg.
    ''' </summary>
    Private Sub lblMode_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
        On Error GoTo Err_Handler
        Dim iErrMsg As String = ""
        If FileExists(gERRFile) = True Then
            OpenTxtFile(gERRFile)
        Else
            iErrMsg = _T("沒找到檔案:") & gERRFile
            DisplblMsg(lblMsg, iErrMsg, 0)
        End If
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorProc("lblMode_DoubleClick")
        Resume Err_Exit
        Resume Next
    End Sub
    ''' <summary>
    ''' initForm runs here, after InitializeComponent has created the controls, so settings load
    ''' when the form is constructed rather than when it is shown.
    ''' </summary>
    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        initForm()
    End Sub

    ''' <summary>
    ''' The button is hidden while the update runs, and Err_Exit shows it again on both the normal
    ''' and the error path.
    ''' </summary>
    Private Sub cmdUpdateProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateProg.Click
        On Error GoTo Err_Handler
        cmdUpdateProg.Visible = False
        DoEvents()
        Dim sProgName As String = App.EXEName & ".EXE"
        FTPUpdateProg(sProgName, True)
Err_Exit:
        On Error Resume Next
        cmdUpdateProg.Visible = True
        Exit Sub
Err_Handler:
        ErrorProc("cmdUpdateProg_Click")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Closing is cancelled unless the user confirms in frmMsg, so every close path asks first.
    ''' </summary>
    Private Sub fmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        e.Cancel = Not frmMsg.ShowMsg("是否要離開本作業?", "", True)
    End Sub

    'windows Security root.crx 的憑證問題，必須在major.crx安裝憑證
    Function ValidateServerCertificate(ByVal sender As Object, _
                                     ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, _
                                     ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
                                     ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when the platform reports no chain or name errors. The
        ' request methods install this callback on ServicePointManager, where it applies to every
        ' HTTPS request the process makes.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Fetches the open order list of one store and downloads and saves each order not yet stored.
    ''' A blank store ID returns at once. The platform is chosen from the ID's length, and each
    ''' listed order is checked in po_h before GetOrder is called. Any network or parse error ends
    ''' this store's poll through the handler, and the remaining stores still run on the same tick.
    ''' </summary>
    Private Sub GetOrderList(ByVal psStoreID As String)
        On Error GoTo Err_Handler
        Dim iURL As String = ""
        If psStoreID = "" Then
            GoTo Err_Exit
        End If

        iURL = msWebURL
        Dim iType = "foodpanda"
        ' IDs longer than 10 characters are taken as Uber Eats and shorter ones as foodpanda. A
        ' 6-character ID follows the foodpanda path, and a 36-character one follows ubereats.
        If psStoreID.Length > 10 Then
            iType = "ubereats"
        End If

        ' The list URL is the base, the vendor, /api/v1/, the platform name, the store ID and
        ' /orders.
        iURL &= msVendor & "/api/v1/" & iType & "/" & psStoreID & "/orders"

        WriteLog("訂單:送出的網址:" & vbNewLine & iURL, My.Application.LogFile)

        ServicePointManager.ServerCertificateValidationCallback = _
            New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ' TLS 1.2 is set for the whole process before each call.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim sResponse As String = ""

        Dim iWebReq As Net.WebRequest = Net.WebRequest.Create(iURL)
        Dim iHWebReq As Net.HttpWebRequest = TryCast(iWebReq, Net.HttpWebRequest)
        iHWebReq.KeepAlive = True

        ' The wait is 30 seconds; a timeout raises an error that lands in Err_Handler.
        iHWebReq.Timeout = 30000

        iWebReq.ContentType = "application/json"
        iWebReq.Headers.Add("x-api-key", msAPIKey)

        iHWebReq.Method = "GET"

        ' GetResponse raises a WebException for error statuses, which goes to the handler. Any
        ' other non-OK status leaves sResponse empty.
        Dim iWebRes As WebResponse = iHWebReq.GetResponse()
        Dim iHWebRes As Net.HttpWebResponse = TryCast(iWebRes, Net.HttpWebResponse)
        If iHWebRes.StatusCode = Net.HttpStatusCode.OK Then

            Dim iStream As IO.Stream = iHWebRes.GetResponseStream()
            Dim iReader As IO.StreamReader = New IO.StreamReader(iStream)
            sResponse = iReader.ReadToEnd()
            iReader.Close()
            iStream.Close()
        End If
        iHWebRes.Close()
        iHWebReq.Abort()

        WriteLog("訂單:收到的訊息:" & vbNewLine & sResponse, My.Application.LogFile)

        ' An empty body deserializes to Nothing, which the next test treats as no orders.
        Dim iObj As JArray = JsonConvert.DeserializeObject(Of JArray)(sResponse)
        Dim iOrderList = New List(Of String)()
        If sResponse = "" OrElse iObj Is Nothing Then
            WriteLog("訂單:本次" & iType & "沒有收到回傳資料", My.Application.LogFile)
        Else
            '先將 order id 取出
            For i = 0 To iObj.Count - 1
                Dim iOrderId = CType(iObj(i)("order_id"), String)
                iOrderList.Add(iOrderId)
            Next
            WriteLog("訂單:本次收到" & iType & "訂單" & iObj.Count & "筆", My.Application.LogFile)

            ' Each order is checked against po_h before it is downloaded. foodpanda entries are
            ' checked by foodpanda_order_id against INVCustName, which FoodPandaParsing fills from
            ' the detail's code. Uber Eats entries are checked by order_id, the value
            ' UberEatsParsing stores. The detail request always uses order_id.
            For i = 0 To iObj.Count - 1
                Dim iOrderID = CType(iObj(i)("order_id"), String)
                If iType = "foodpanda" Then
                    Dim iForderID = CType(iObj(i)("foodpanda_order_id"), String)
                    If CheckOrderExists(iForderID, iType) = False Then
                        Call GetOrder(iOrderID, iType, psStoreID)
                    End If
                Else
                    If CheckOrderExists(iOrderID, iType) = False Then
                        Call GetOrder(iOrderID, iType, psStoreID)
                    End If
                End If
            Next
        End If
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("GetOrderList")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Downloads one order's detail with the same headers, timeout and TLS settings as the list
    ''' call. It then hands the JSON to the parser for its store type, and that parser both maps and
    ''' saves the order.
    ''' </summary>
    Private Sub GetOrder(ByVal psOrderID As String, ByVal psStoreType As String, ByVal psStoreID As String)
        On Error GoTo Err_Handler
        WriteLog("訂單:下載訂單" & psOrderID, My.Application.LogFile)

        Dim iURL As String = msWebURL
        ' The detail URL uses the singular /order/ followed by the order ID.
        iURL &= msVendor & "/api/v1/" & psStoreType & "/" & psStoreID & "/order/" & psOrderID

        WriteLog("訂單:送出的網址:" & vbNewLine & iURL, My.Application.LogFile)

        ServicePointManager.ServerCertificateValidationCallback = _
            New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim sResponse As String = ""

        Dim iWebReq As Net.WebRequest = Net.WebRequest.Create(iURL)
        Dim iHWebReq As Net.HttpWebRequest = TryCast(iWebReq, Net.HttpWebRequest)
        iHWebReq.KeepAlive = True

        iHWebReq.Timeout = 30000

        iWebReq.ContentType = "application/json"
        iWebReq.Headers.Add("x-api-key", msAPIKey)

        iHWebReq.Method = "GET"

        Dim iWebRes As WebResponse = iHWebReq.GetResponse()
        Dim iHWebRes As Net.HttpWebResponse = TryCast(iWebRes, Net.HttpWebResponse)
        If iHWebRes.StatusCode = Net.HttpStatusCode.OK Then

            Dim iStream As IO.Stream = iHWebRes.GetResponseStream()
            Dim iReader As IO.StreamReader = New IO.StreamReader(iStream)
            sResponse = iReader.ReadToEnd()
            iReader.Close()
            iStream.Close()
        End If
        iHWebRes.Close()
        iHWebReq.Abort()

        WriteLog("訂單:收到的訂單內容:" & vbNewLine & sResponse, My.Application.LogFile)
        ' With no body, nothing is saved. The order is still missing from po_h, so the next cycle
        ' tries it again.
        If String.IsNullOrEmpty(sResponse) OrElse sResponse = "" Then
            WriteLog("訂單:沒有收到訊息:" & vbNewLine & sResponse, My.Application.LogFile)
            GoTo Err_Exit
        End If

        If psStoreType = "foodpanda" Then
            Call FoodPandaParsing(sResponse, psOrderID)
        Else
            Call UberEatsParsing(sResponse, psOrderID)
        End If
Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("GetOrder")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Reports whether po_h already holds an order with this platform ID. StoreType selects the
    ''' ordertype letter: foodpanda gives F, nidin gives ND and anything else gives U. On a database
    ''' error the handler exits with the default False, so the caller downloads the order.
    ''' </summary>
    Private Function CheckOrderExists(ByVal OrderID As String, ByVal StoreType As String) As Boolean
        On Error GoTo Err_Handler
        Dim iOrderType = "U"
        If StoreType = "foodpanda" Then
            iOrderType = "F"
        End If

        If StoreType = "nidin" Then
            iOrderType = "ND"
        End If

        ' Only OrderDate values from five days back through today are searched. That is six
        ' calendar days, and an older stored order is not found.
        Dim iDateBegin As String = FormatFS(Now.AddDays(-5), "yyyy/MM/dd")
        Dim iDateEnd As String = FormatFS(Now, "yyyy/MM/dd")
        goFC.SQL = "Select * from po_h " _
                & " where OrderDate >= " & goFC.QuotDate(iDateBegin) _
                & "   and OrderDate <= " & goFC.QuotDate(iDateEnd) _
                & "   and ordertype = " & QuotStr(iOrderType) _
                & "   and INVCustName = " & QuotStr(OrderID)

        Dim iRs = goFC.Execute()
        ' Any returned row makes EOF false, so one stored match is enough.
        Return Not iRs.EOF

Err_Exit:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorSave("GetOrderList")
        Resume Err_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Existence test for Nidin orders. It matches on the reserved ShipDate, ordertype ND and
    ''' INVCustName, and bounds OrderDate only by today. The order's own OrderDate comes from the
    ''' platform rather than from the day it was received.
    ''' </summary>
    Private Function CheckNidinOrderExists(ByVal OrderID As String, ByVal ShipDate As String, ByVal StoreType As String) As Boolean
        On Error GoTo Err_Handler
        Dim iOrderType = "ND"

        Dim iDateBegin As String = FormatFS(Now.AddDays(-5), "yyyy/MM/dd")    '統計的開始日期
        Dim iDateEnd As String = FormatFS(Now, "yyyy/MM/dd")      '統計的截止日期

        'Nidin 處理 ShipDate不同
        goFC.SQL = "Select * from po_h " _
                & " where OrderDate <= " & goFC.QuotDate(FormatFS(Now, "yyyy/MM/dd")) _
                & "   and ShipDate = " & goFC.QuotDate(ShipDate) _
                & "   and ordertype = " & QuotStr(iOrderType) _
                & "   and INVCustName = " & QuotStr(OrderID)

        Dim iRs = goFC.Execute()
        Return Not iRs.EOF

Err_Exit:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorSave("GetOrderList")
        Resume Err_Exit
        Resume Next
    End Function
    ''' <summary>
    ''' Maps one foodpanda order to a PO_H header with PO_I rows and writes them. It reads code,
    ''' shortCode, the customer comment, invoicing data, the rider pickup time, products with their
    ''' selected toppings, and discounts. The header Amt is the sum of each product's paidPrice,
    ''' every topping amount and the vendor discounts.
    ''' </summary>
    Public Sub FoodPandaParsing(ByVal pData As String, ByVal pOrderID As String)
        On Error GoTo Err_Handler

        Dim iObj As JObject = JsonConvert.DeserializeObject(Of JObject)(pData)
        Dim iOrder As New PO_H
        iOrder.INVCustName = iObj("code").ToString()
        iOrder.OrderType = "F"
        ' OrderNo is the shortCode, then _F, then the minute stamp yyMMddHHmm, so shortCode 123
        ' gives 123_F followed by ten digits.
        iOrder.OrderNo = iObj("shortCode").ToString() & "_F" & Format(Now(), "yyMMddHHmm")
        ' Line breaks become dots, apostrophes are dropped and commas become full-width commas, so
        ' the remark is stored on one line without those characters. Item remarks get the same
        ' cleaning.
        iOrder.Remark = iObj("comments")("customerComment").ToString()
        iOrder.Remark = Replace(iOrder.Remark, Chr(10), ".")
        iOrder.Remark = Replace(iOrder.Remark, Chr(13), ".")
        iOrder.Remark = Replace(iOrder.Remark, Chr(13) & Chr(10), ".")
        iOrder.Remark = Replace(iOrder.Remark, "'", "")
        iOrder.Remark = Replace(iOrder.Remark, ",", "，")
        iOrder.Remark = iObj("shortCode").ToString & iOrder.Remark '客戶在平台上識別的代碼，長度為三個字
        iOrder.UBNo = ""
        ' UBNo is filled only when the raw text mentions both invoicingInformation and business
        ' and the node is present. The carrierValue is then copied into UBNo.
        If pData.Contains("invoicingInformation") And pData.Contains("business") Then
            If iObj("invoicingInformation") IsNot Nothing Then
                iOrder.UBNo = CType(iObj("invoicingInformation")("carrierValue"), String)
            End If
        End If

        '攔截需要準備餐具的方式
        Dim bPackaging As Boolean = True
        ' The remark already begins with the short code, so the phrase can never start at position
        ' 1. Any match therefore returns more than 1 and suppresses the utensil row added at the
        ' end.
        If InStr(iOrder.Remark, "不需要提供免洗餐具") > 1 Then
            bPackaging = False
        End If

        ' OrderDate and the default ShipDate are both today; a riderPickupTime, when present,
        ' replaces ShipDate and sets ShipTime.
        iOrder.OrderDate = Format(Now(), "yyyy/MM/dd")
        iOrder.ShipDate = Format(Now(), "yyyy/MM/dd")
        iOrder.Status = ""
        iOrder.Amt = 0

        If Not (iObj("delivery") Is Nothing) Then
            If Not (iObj("delivery")("riderPickupTime") Is Nothing) AndAlso Not String.IsNullOrEmpty(CType(iObj("delivery")("riderPickupTime"), String)) Then
                Dim iDt As DateTime = CVDate(iObj("delivery")("riderPickupTime").ToString())
                iOrder.ShipDate = FormatFS(iDt, "yyyy-MM-dd")
                iOrder.ShipTime = FormatFS(iDt, "HH:mm:ss")
            End If
        End If

        ' Codes are cut to 20 characters and names to 40, and the header total grows by each
        ' product's paidPrice.
        Dim iProductsObj As JArray = DirectCast(iObj("products"), JArray)
        For iIndex = 0 To iProductsObj.Count - 1
            Dim pI = iOrder.NewItem()
            pI.ItemCode = LeftFS(iProductsObj(iIndex)("remoteCode").ToString(), 20)
            pI.ItemName = LeftFS(iProductsObj(iIndex)("name").ToString(), 40)
            pI.Qty = CLng(ValFS(iProductsObj(iIndex)("quantity").ToString()))
            pI.Price = ValFS(iProductsObj(iIndex)("unitPrice").ToString())
            pI.Amt = ValFS(iProductsObj(iIndex)("paidPrice").ToString())
            pI.Remark = iProductsObj(iIndex)("comment").ToString()
            pI.Remark = Replace(pI.Remark, Chr(10), ".")
            pI.Remark = Replace(pI.Remark, Chr(13), ".")
            pI.Remark = Replace(pI.Remark, Chr(13) & Chr(10), ".")
            pI.Remark = Replace(pI.Remark, "'", "")
            pI.Remark = Replace(pI.Remark, ",", "，")
            pI.Remark = LeftFS(pI.Remark, 40)
            pI.ItemType = "-"
            pI.TypeNo = miDefTypeNo
            pI.KPType = msDefKPType
            ' GetItemData may replace the code, name, TypeNo, ItemType and KPType from menuitem.
            ' The defaults set just above remain when no menu row matches.
            GetItemData(pI, "foodpanda")
            iOrder.Amt += pI.Amt
            iOrder.Items.Add(pI)
            ' Side rows are appended right after this main row, before any of its toppings,
            ' because the main row's ItemType is known only after the menu lookup.
            If msAddS2Item = "Y" Then
                If pI.ItemType = "S1" Or pI.ItemType = "SN" Then
                    AddS2ItemNew(pI, iOrder)
                End If
            End If
            '取得加購項目
            Dim iS1ListNo As Integer = CInt(ValFS(pI.RNo))
            '加上主菜的備註
            Dim sMainNote As String = pI.Remark
            '整理所有配置,然後依照刀叉部分放在主項,湯部分放在副項
            Dim iMainPrice As Decimal = pI.Price
            Dim iMainAmt As Decimal = pI.Amt
            Dim iMainQty As Decimal = pI.Qty
            Dim remarkall As String = ""
            ' Each topping is either folded into the main row as a note or saved as its own row;
            ' iMainQty drives the quantity rules.
            Dim iToppingsData As JArray = iProductsObj(iIndex)("selectedToppings")
            Dim iOList As New List(Of PO_I)
            Dim iRemarkList As New SortedList
            For iToppingsIndex = 0 To iToppingsData.Count - 1
                Dim sRemarkCode As String = ""
                If String.IsNullOrEmpty(iToppingsData(iToppingsIndex)("remoteCode")) Then
                    sRemarkCode = ""
                Else
                    sRemarkCode = LeftFS(iToppingsData(iToppingsIndex)("remoteCode").ToString(), 20)
                End If
                Dim iOT As PO_I = iOrder.NewItem()
                iOT.ItemName = LeftFS(iToppingsData(iToppingsIndex)("name").ToString(), 40)
                iOT.ItemCode = sRemarkCode
                iOT.Qty = CLng(ValFS(iToppingsData(iToppingsIndex)("quantity").ToString()))
                iOT.Price = ValFS(iToppingsData(iToppingsIndex)("price").ToString())
                ' A topping's amount starts as its quantity times its unit price, and the
                ' configured rule may then rescale it.
                iOT.Amt = ValFS(CStr(iOT.Qty)) * ValFS(CStr(iOT.Price))
                iOT.ItemType = "S2"

                ' XS1 example: a topping of quantity 1 on a main item of quantity 3 becomes
                ' quantity 3, and at price 10 its amount becomes 30.
                If msF_S2Qty_Type = "XS1" Then
                    iOT.Qty *= iMainQty
                    iOT.Amt = iOT.Qty * iOT.Price
                End If

                ' S1 example: a topping of quantity 2 on a main item of quantity 3 is set to
                ' quantity 3.
                If msF_S2Qty_Type = "S1" Then
                    iOT.Qty = iMainQty
                    iOT.Amt = iOT.Qty * iOT.Price
                End If

                iOT.ItemType = "-"
                iOT.TypeNo = miDefTypeNo
                iOT.KPType = msDefKPType
                ' Every topping's amount is added to the order total here, whether it later folds
                ' into the main row or is saved on its own.
                iOrder.Amt += iOT.Amt

                ' A remoteCode ending in N marks a note-only topping. Its name is translated by
                ' ChangeNote into the note list, and its price and amount are added to the main
                ' row, so a main row of 80 with a 10 note is stored as 90. Other toppings,
                ' including ones with a blank code, are looked up in the menu and saved as rows.
                If RightFS(sRemarkCode, 1) = "N" Then
                    Dim xNote = ChangeNote(iOT.ItemName)
                    ' The SortedList is keyed by remoteCode, so notes are joined in code order
                    ' rather than arrival order. A second topping with the same code makes Add
                    ' raise an error, which sends the whole order to the handler before anything
                    ' is written.
                    iRemarkList.Add(sRemarkCode, xNote)
                    '將價格與金額加在主項後面
                    pI.Price += iOT.Price
                    pI.Amt += iOT.Amt
                Else
                    GetItemData(iOT, "foodpanda")
                    iOrder.Items.Add(iOT)
                End If
            Next

            For index = 0 To iRemarkList.Count - 1 Step 1
                If remarkall <> "" Then remarkall = remarkall & "."
                remarkall = remarkall & iRemarkList.GetByIndex(index)
            Next
            iRemarkList.Clear()
            ' With RemarkDesc Y, notes Less ice and main note No straw give Less ice.No straw;
            ' otherwise they give No straw.Less ice. An empty side still leaves its dot, as in .No
            ' straw.
            If msRemarkDesc = "Y" Then
                pI.Remark = remarkall & "." & sMainNote
            Else
                pI.Remark = sMainNote & "." & remarkall
            End If

            ' Remarks over 40 characters keep 39 and gain a trailing *, which makes exactly 40.
            If pI.Remark.Length > 40 Then
                pI.Remark = LeftFS(pI.Remark, 39) & "*"
            End If

        Next

        ' The raw text is searched for the quoted key first, so orders without discounts skip the
        ' block. Only sponsorships whose sponsor is VENDOR become rows.
        If pData.IndexOf(QuotDStr("discounts")) >= 0 Then
            For Each iVendorDisc As JObject In iObj("discounts")
                For Each iSponsor As JObject In iVendorDisc("sponsorships")
                    If String.Equals(CType(iSponsor("sponsor"), String), "VENDOR") Then
                        Dim pI3 = iOrder.NewItem()
                        pI3.ItemCode = ""
                        pI3.ItemName = "店家折扣"
                        pI3.Qty = 1
                        pI3.Price = ValFS(CType(iSponsor("amount"), String))
                        ' The amount is rounded half up and negated, so 12.5 becomes -13 and 12.4
                        ' becomes -12.
                        pI3.Price = Int(CDbl(pI3.Price) + 0.5) * -1
                        pI3.Amt = pI3.Price
                        pI3.Remark = ""
                        pI3.ItemType = "NS"
                        pI3.TypeNo = 0
                        pI3.KPType = "DO"
                        iOrder.Amt += pI3.Amt
                        iOrder.Items.Add(pI3)

                    End If
                Next
            Next
        End If

        '新增一筆餐具
        If bPackaging = True Then
            ' A zero-price reminder row is added unless the customer remark declined utensils. It
            ' gets no menu lookup and does not change the total.
            Dim pI2 = iOrder.NewItem()
            pI2.ItemCode = ""
            pI2.ItemName = "需準備餐具、吸管"
            pI2.Qty = 1
            pI2.Price = 0
            pI2.Amt = 0
            pI2.Remark = ""
            pI2.ItemType = "-"
            pI2.TypeNo = 0
            pI2.KPType = ""
            iOrder.Items.Add(pI2)
        End If

        ' The header remark is held to 40 characters by keeping 38 and adding **.
        If Len(iOrder.Remark) > 40 Then
            iOrder.Remark = LeftFS(iOrder.Remark, 38) & "**"
        End If

        ' Item rows are written before the header. If an error stops the loop, the rows already
        ' written stay, and with no po_h row the order is downloaded again on the next cycle.
        For Each i As PO_I In iOrder.Items
            i.AddNew(goFC)
        Next
        iOrder.AddNew(goFC)

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("FoodPandaParsing")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Maps one Uber Eats order to PO_H and PO_I rows and writes them. INVCustName is the order_id
    ''' passed in, the same value GetOrderList checks. Money fields arrive in hundredths, so 12050
    ''' is stored as 120.5. The header Amt ends up as the payment sub_total plus
    ''' total_promo_applied, which replaces the running sum of item amounts.
    ''' </summary>
    Public Sub UberEatsParsing(ByVal pData As String, ByVal pOrderID As String)
        On Error GoTo Err_Handler
        Dim iObj As JObject = JsonConvert.DeserializeObject(Of JObject)(pData)
        Dim iOrder As New PO_H
        iOrder.INVCustName = pOrderID
        iOrder.OrderType = "U"
        iOrder.OrderNo = iObj("display_id").ToString() & "_U" & Format(Now(), "yyMMddHHmm")
        iOrder.Remark = ""
        ' The order remark stays empty unless cart carries a special_instructions key.
        If CType(iObj("cart"), JObject).ContainsKey("special_instructions") Then
            iOrder.Remark = iObj("cart")("special_instructions").ToString
        End If

        iOrder.Remark = Replace(iOrder.Remark, Chr(10), ".")
        iOrder.Remark = Replace(iOrder.Remark, Chr(13), ".")
        iOrder.Remark = Replace(iOrder.Remark, Chr(13) & Chr(10), ".")
        iOrder.Remark = Replace(iOrder.Remark, "'", "")
        iOrder.Remark = Replace(iOrder.Remark, ",", "，")
        iOrder.Remark = iObj("display_id").ToString & iOrder.Remark '客戶在平台上識別的代碼，長度為三個字

        iOrder.OrderDate = Format(Now(), "yyyy/MM/dd")
        iOrder.ShipDate = Format(Now(), "yyyy/MM/dd")
        iOrder.Status = ""
        iOrder.Amt = 0
        iOrder.UBNo = ""
        ' A non-empty corporate_tax_id_taiwan is copied into UBNo.
        If Not String.IsNullOrEmpty(CType(iObj("eater")("corporate_tax_id_taiwan"), String)) Then
            iOrder.UBNo = iObj("eater")("corporate_tax_id_taiwan").ToString
        End If

        iOrder.TEL2 = ""
        ' The raw text is searched for mobile_barcode case-insensitively, and the value is then
        ' read from eater.tax_profile.tax_profile_metadata and kept in TEL2.
        If InStr(pData, "mobile_barcode", vbTextCompare) > 0 Then
            iOrder.TEL2 = iObj("eater")("tax_profile")("tax_profile_metadata")("mobile_barcode").ToString()
        End If

        ' The ship date and time come from estimated_ready_for_pickup_at when the raw text
        ' contains it, and from placed_at otherwise.
        Dim sPickupTime As String = iObj("placed_at").ToString()
        If InStr(pData, "estimated_ready_for_pickup_at", vbTextCompare) > 0 Then
            sPickupTime = iObj("estimated_ready_for_pickup_at").ToString()
        End If
        iOrder.ShipDate = Format(CVDate(sPickupTime), "yyyy/MM/dd")
        iOrder.ShipTime = Format(CVDate(sPickupTime), "HH:mm:ss")

        '攔截需要準備餐具的方式
        Dim bPackaging As Boolean = False
        'packaging 有可能不會出現,所以要先計算一下是否會有這個東西存在
        If iObj("packaging") IsNot Nothing Then
            ' should_include decides the utensil row; without a packaging node, no such row is
            ' added.
            bPackaging = iObj("packaging")("disposable_items").Value(Of Boolean)("should_include")
        End If

        Dim iProductsObj As JArray = DirectCast(iObj("cart")("items"), JArray)
        For iIndex = 0 To iProductsObj.Count - 1
            Dim pI = iOrder.NewItem()
            pI.ItemCode = LeftFS(iProductsObj(iIndex)("id").ToString(), 20)
            pI.ItemName = LeftFS(iProductsObj(iIndex)("title").ToString(), 40)
            pI.Qty = CLng(ValFS(iProductsObj(iIndex)("quantity").ToString()))
            ' Dividing by 100 turns minor units into the stored price, so a base_unit_price of
            ' 8500 gives 85.
            pI.Price = ValFS(iProductsObj(iIndex)("price")("base_unit_price")("amount").ToString()) / 100
            pI.Amt = ValFS(iProductsObj(iIndex)("price")("base_total_price")("amount").ToString()) / 100
            pI.Remark = ""
            If Not String.IsNullOrEmpty(CType(iProductsObj(iIndex)("special_instructions"), String)) Then
                pI.Remark = iProductsObj(iIndex)("special_instructions").ToString()
                ' With CustApp SY, the instructions are kept whole. For other apps, everything
                ' from the first (Please onward is dropped, so Less ice (Please ...) keeps Less
                ' ice and a space.
                If My.Application.CustApp = "SY" Then
                Else
                    If Not pI.Remark Is Nothing AndAlso pI.Remark.Contains("(Please") Then
                        pI.Remark = pI.Remark.Substring(0, pI.Remark.IndexOf("(Please"))
                    End If
                End If
            End If
            pI.Remark = Replace(pI.Remark, Chr(10), ".")
            pI.Remark = Replace(pI.Remark, Chr(13), ".")
            pI.Remark = Replace(pI.Remark, Chr(13) & Chr(10), ".")
            pI.Remark = Replace(pI.Remark, "'", "")
            pI.Remark = Replace(pI.Remark, ",", "，")
            pI.Remark = LeftFS(pI.Remark, 40)
            pI.ItemType = "-"
            pI.TypeNo = miDefTypeNo
            pI.KPType = msDefKPType
            GetItemData(pI, "UBER")
            iOrder.Amt += pI.Amt
            ' A remark that is only a dot after cleaning is cleared.
            If pI.Remark.Trim = "." Then pI.Remark = ""
            iOrder.Items.Add(pI)
            If msAddS2Item = "Y" Then
                If pI.ItemType = "S1" Or pI.ItemType = "SN" Then
                    AddS2ItemNew(pI, iOrder)
                End If
            End If
            ' Items without modifier groups are finished here. The rest go through the
            ' selected_items of each group.
            If iProductsObj(iIndex)("selected_modifier_groups").HasValues = False Then
                Continue For
            End If

            '取得加購項目
            Dim iS1ListNo As Integer = CInt(ValFS(pI.RNo))
            Dim iS1Remark As String = ""
            Dim iS1Price As Decimal = pI.Price
            Dim iS1Amt As Decimal = pI.Amt
            ' iS1Qty drives the U_S2Qty rule the same way iMainQty drives the foodpanda rule.
            Dim iS1Qty As Decimal = pI.Qty
            '加上主菜的備註
            Dim sMainNote As String = pI.Remark
            Dim oriRemark As String = ""

            Dim iToppingsData As JArray = iProductsObj(iIndex)("selected_modifier_groups")
            For iToppingsIndex = 0 To iToppingsData.Count - 1
                Dim iToppingsList As JArray = iToppingsData(iToppingsIndex)("selected_items")
                For iSubIndex = 0 To iToppingsList.Count - 1
                    Dim iTopping As PO_I = iOrder.NewItem()
                    iTopping.ItemType = "S2"
                    Dim sRemarkCode As String = ""
                    If String.IsNullOrEmpty(iToppingsList(iSubIndex)("id")) Then
                        sRemarkCode = ""
                    Else
                        sRemarkCode = iToppingsList(iSubIndex)("id").ToString
                    End If

                    iTopping.ItemName = LeftFS(iToppingsList(iSubIndex)("title").ToString(), 40)

                    iTopping.ItemCode = LeftFS(sRemarkCode, 20)
                    iTopping.Qty = CLng(ValFS(iToppingsList(iSubIndex)("quantity").ToString()))
                    iTopping.Price = 0
                    iTopping.Amt = 0
                    ' Both the unit price and the total price are in hundredths; the U_S2Qty rule
                    ' below can recompute Amt from them.
                    iTopping.Price = ValFS(iToppingsList(iSubIndex)("price")("unit_price")("amount").ToString()) / 100
                    iTopping.Amt = ValFS(iToppingsList(iSubIndex)("price")("total_price")("amount").ToString()) / 100

                    ' XS1 example: a selection of quantity 2 under a main item of quantity 3
                    ' becomes quantity 6, and its amount becomes 6 times the unit price.
                    If msU_S2Qty_Type = "XS1" Then
                        iTopping.Qty *= iS1Qty
                        iTopping.Amt = iTopping.Qty * iTopping.Price
                    End If

                    If msU_S2Qty_Type = "S1" Then
                        iTopping.Qty = iS1Qty
                        iTopping.Amt = iTopping.Qty * iTopping.Price
                    End If

                    iTopping.ItemType = "-"
                    iTopping.TypeNo = miDefTypeNo
                    iTopping.KPType = msDefKPType

                    ' A selection id ending in N is a note. Its translated title joins iS1Remark
                    ' in arrival order, and its money moves onto the main row. Every other
                    ' selection becomes a row whose remark is built from its own nested modifiers.
                    If RightFS(sRemarkCode, 1) = "N" Then
                        Dim xNote = ChangeNote(iTopping.ItemName)
                        If iS1Remark = "" Then
                            iS1Remark = xNote
                        Else
                            iS1Remark = iS1Remark & "." & xNote
                        End If

                        '將價格與金額加在主項後面
                        pI.Price += iTopping.Price
                        pI.Amt += iTopping.Amt

                    Else
                        '然後將此S2的備註放在S2 的後面
                        If msRemarkDesc = "Y" Then
                            oriRemark = iS1Remark & "." & sMainNote
                        Else
                            oriRemark = sMainNote & "." & iS1Remark
                        End If

                        If Len(iS1Remark) > 40 Then
                            iS1Remark = LeftFS(iS1Remark, 39) & "*"

                        End If


                        iTopping.Remark = oriRemark
                        GetItemData(iTopping, "UBER")
                        '獲取 S2 的 Remark
                        Dim s2Remark As String = ""
                        ' Only nested selections whose id ends in N count, and each new note is
                        ' put in front, so notes A then B give B.A.
                        If Not iToppingsList(iSubIndex)("selected_modifier_groups") Is Nothing AndAlso iToppingsList(iSubIndex)("selected_modifier_groups").HasValues = True Then
                            Dim s2Modifiers As JArray = iToppingsList(iSubIndex)("selected_modifier_groups")
                            '讀取所有 S2 的 Remark & 價格
                            For index2 As Int32 = 0 To s2Modifiers.Count - 1
                                If s2Modifiers(index2)("selected_items") Is Nothing Then
                                    Continue For
                                End If
                                Dim iRItems As JArray = s2Modifiers(index2)("selected_items")
                                For indexr As Int32 = 0 To iRItems.Count - 1
                                    Dim iItemName As String = iRItems(indexr)("title").ToString()
                                    If Strings.Right(CType(iRItems(indexr)("id"), String), 1) = "N" Then
                                        If s2Remark = "" Then
                                            s2Remark = ChangeNote(iItemName)
                                        Else
                                            s2Remark = ChangeNote(iItemName) & "." & s2Remark
                                        End If
                                    End If
                                Next
                            Next
                        End If


                        If Len(s2Remark) > 40 Then
                            s2Remark = LeftFS(s2Remark, 39) & "*"
                        End If
                        iTopping.Remark = s2Remark

                        If iTopping.Remark.Trim = "." Then pI.Remark = ""
                        iOrder.Items.Add(iTopping)


                    End If
                Next

                ' After each modifier group, the main remark is rebuilt from its own note and
                ' every note gathered so far, so the last group leaves the full text. RemarkDesc Y
                ' puts the notes first.
                If Len(iS1Remark) > 40 Then
                    iS1Remark = LeftFS(iS1Remark, 39) & "*"
                End If

                If msRemarkDesc = "Y" Then
                    oriRemark = iS1Remark & "." & sMainNote
                Else
                    oriRemark = sMainNote & "." & iS1Remark
                End If
                If iOrder.Items.Count > 0 Then
                    pI.Remark = oriRemark
                End If
            Next
        Next


        ' Here the utensil row is matched in the menu by name and its amount joins the running
        ' total, which the sub_total assignment below then replaces.
        If bPackaging = True Then
            Dim pI2 = iOrder.NewItem()
            pI2.ItemCode = ""
            pI2.ItemName = "需準備餐具"
            pI2.Qty = 1
            pI2.Price = 0
            pI2.Amt = 0
            pI2.Remark = ""
            pI2.ItemType = "-"
            pI2.TypeNo = 0
            pI2.KPType = ""
            GetItemData(pI2, "UBER")
            iOrder.Amt += pI2.Amt
            If pI2.Remark.Trim = "." Then pI2.Remark = ""
            iOrder.Items.Add(pI2)

        End If

        ' The header amount is replaced by the payment sub_total, so a sub_total of 30000 gives
        ' 300 whatever the item rows add up to.
        iOrder.Amt = ValFS(iObj("payment")("charges")("sub_total")("amount").ToString()) / 100

        Dim iChargeTotalPromoApplied As Decimal = 0

        Dim iChargeTotalPromoAppliedToken As JToken = iObj("payment")("charges")("total_promo_applied")
        If Not iChargeTotalPromoAppliedToken Is Nothing Then
            ' total_promo_applied is added as it arrives: 300 with an amount of 2000 gives 320.
            iChargeTotalPromoApplied = Val(iObj("payment")("charges")("total_promo_applied")("amount").ToString()) / 100
        End If

        'Amt = 小計 + 總促銷金額
        If iChargeTotalPromoApplied <> 0 Then
            iOrder.Amt += iChargeTotalPromoApplied
        End If

        ' The header remark keeps 38 characters plus **, so it is at most 40.
        If Len(iOrder.Remark) > 40 Then
            iOrder.Remark = LeftFS(iOrder.Remark, 38) & "**"
        End If

        ' As with foodpanda, the rows are written before the header, which is the row the
        ' existence check looks for.
        For Each i As PO_I In iOrder.Items
            i.AddNew(goFC)
        Next

        iOrder.AddNew(goFC)

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("UberEatsParsing")
        Resume Err_Exit
        Resume Next
    End Sub
    ''' <summary>
    ''' Looks an item up in menuitem and, on a hit, overwrites TypeNo, ItemCode, ItemName, ItemType
    ''' and KPType from the first row by typeno and itemno. Three tries run in order: by code, by
    ''' exact name, and by a remark that starts with the name and a slash. When none matches, the
    ''' caller's values stay. The channel text is what menutype remarks are tested against.
    ''' </summary>
    Private Sub GetItemData(ByRef pItem As PO_I, ByVal psChannelType As String)
        On Error GoTo Err_Handler
        Dim iRs As FitsRS = Nothing
        ' A blank code skips the first try; iRs stays Nothing, so the name try runs.
        If pItem.ItemCode <> "" Then
            ' A code matches the menu item's own code or text after a slash in its remark, so
            ' remark A/P12 is found for code P12.
            goFC.SQL = "select * from menuitem " _
                     & " where itemCode = " & QuotStr(pItem.ItemCode) _
                     & "    or remark like " & QuotStr("%/" & pItem.ItemCode & "%") _
                     & " order by typeno , itemno "
            ' With CheckMenuType Y, only menu types whose remark contains the channel text
            ' qualify, such as UBER for Uber Eats items.
            If msCheckMenuType = "Y" Then
                goFC.SQL = "select * from menuitem " _
                         & " where ( itemCode = " & QuotStr(pItem.ItemCode) _
                         & "    or remark like " & QuotStr("%/" & pItem.ItemCode & "%") _
                         & " ) and typeno in ( select distinct typeno from menutype " _
                         & " where remark like " & QuotStr("%" & psChannelType & "%") _
                         & " )  order by typeno , itemno "
            End If
            iRs = goFC.Execute()
        End If

        If iRs Is Nothing OrElse iRs.EOF Then
            goFC.SQL = "select * from menuitem " _
                     & " where itemname = " & QuotStr(pItem.ItemName) _
                     & " order by typeno , itemno "
            ' In this try the menutype remark must equal the channel text exactly, not merely
            ' contain it.
            If msCheckMenuType = "Y" Then
                goFC.SQL = "select * from menuitem " _
                         & " where itemname = " & QuotStr(pItem.ItemName) _
                         & " and typeno in ( select distinct typeno from menutype " _
                         & " where remark = " & QuotStr(psChannelType) _
                         & " )  order by typeno , itemno "
            End If
            iRs = goFC.Execute()
        End If

        If iRs Is Nothing OrElse iRs.EOF Then
            ' The last try looks for a remark that begins with the name and a slash, with no
            ' channel restriction.
            goFC.SQL = "select * from menuitem " _
                     & " where remark like " & QuotStr(pItem.ItemName & "/%") _
                     & " order by typeno , itemno "
            iRs = goFC.Execute()
        End If

        If iRs.EOF Then
            GoTo Err_Exit
        End If


        pItem.TypeNo = iRs("TypeNo")
        pItem.ItemCode = iRs("itemcode")
        pItem.ItemName = iRs("ItemName")
        pItem.ItemType = iRs("ItemType")
        pItem.KPType = iRs("KPType")
        ' Menu item types beginning with Q are saved as S2.
        If LeftFS(pItem.ItemType, 1) = "Q" Then pItem.ItemType = "S2"

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("GetItemData")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Translates a note name into the code stored in xxcode under the Takeout_Note type. Blank or
    ''' unknown names come back unchanged, and on a database error the function ends with Nothing.
    ''' </summary>
    Private Function ChangeNote(ByVal pNoteName As String) As String
        On Error GoTo Err_Handler
        If pNoteName = "" Then
            Return pNoteName
        End If
        goFC.SQL = " select code From xxcode where codetype = 'Takeout_Note'  " _
                    & "  and dscp = " & QuotStr(pNoteName)
        Dim iRs = goFC.Execute()
        If iRs.EOF Then
            Return pNoteName
        Else
            Return iRs("Code")
        End If

Err_Exit:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorSave("ChangeNote")
        Resume Err_Exit
        Resume Next
    End Function

    Private Class test
        Public Property key As String
        Public Property value As String
    End Class
    ''' <summary>
    ''' A test path that parses a saved order text file without polling. A file name beginning with
    ''' U goes to the Uber Eats parser and any other name to foodpanda, with the current HH:mm as
    ''' the order ID. The parsed order is really written to the database.
    ''' </summary>
    Private Sub lblTitle_Click(sender As Object, e As EventArgs) Handles lblTitle.Click

        DoEvents()
        '先停止服務計時器再開始服務, 否則有可能多執行幾次 (因為等太久了)
        TimerStart.Enabled = False
        ' Without a GCNT entry the default set at start stays.
        gCntStr = getIniDef("GCNT", gCntStr)

        ' Connects only when gCnt is still unset, so a click after the service has started reuses
        ' the service's connection.
        If IsNothing(gCnt) Then
            If ConnectADO(gCntStr, gCnt, 7) = False Then
                MsgBox("Error Connect ")
            End If
            goFC = New FitsConnection(gCnt, gCntStr)
        End If

        Dim ofd As New OpenFileDialog()
        ofd.FileName = "選擇一個文字檔"
        ofd.Filter = "文字檔案 (*.txt)|*.txt"
        ofd.Title = "開啟測試用的檔案"

        If ofd.ShowDialog() = DialogResult.OK Then
            Dim sr As New IO.StreamReader(ofd.FileName, System.Text.Encoding.UTF8)
            Dim fileTxt As String = sr.ReadToEnd()
            sr.Close()
            If LeftFS(GetFileName(ofd.FileName), 1).ToUpper() = "U" Then
                Call UberEatsParsing(fileTxt, Format(Now(), "HH:mm"))
            Else
                Call FoodPandaParsing(fileTxt, Format(Now(), "HH:mm"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes or queues the automatic side items for a main item, one S2 row for each match (a
    ''' queued row is a copy of its own). ListNo counts up from the main item's: main ListNo 3 with
    ''' two matches gives 4 and 5, and 5 is returned.
    ''' </summary>
    Private Function AddS2Item(ByRef pS1Item As PO_I, Optional ByVal AddList As Boolean = False) As Integer
        On Error GoTo Err_Handler
        AddS2Item = pS1Item.ListNo
        Dim pS2Item As New PO_I
        With pS2Item
            .AreaCode = pS1Item.AreaCode
            .DelMark = pS1Item.DelMark
            .ItemCode = ""
            .ListNo = pS1Item.ListNo
            .OrderDate = pS1Item.OrderDate
            .OrderNo = pS1Item.OrderNo
            .OrderType = pS1Item.OrderType
            .PayType = pS1Item.PayType
            .POSID = pS1Item.POSID
            .Remark = ""
            .ShipDate = pS1Item.ShipDate
            .ShipTime = pS1Item.ShipTime
            .SourceID = pS1Item.SourceID
            .StoreID = pS1Item.StoreID
            .TypeName = pS1Item.TypeName
            .TypeNo = pS1Item.TypeNo
            .UpdUserID = pS1Item.UpdUserID
            .UserID = pS1Item.UserID
            .PriceType = "1"
            .PriceCap = ""
            .ItemType = "S2"
        End With
        ' The candidates are Q1 menu items in the main item's TypeNo, or in any TypeNo from 2101
        ' up, whose remark names the main item. Without CustItemRemark, remarks V and X also
        ' match; with it, remarks starting with the name and a slash match instead.
        vSQL = "select * from MenuItem "
        vSQL += " WHERE ( TypeNo = " & pS1Item.TypeNo
        vSQL += "       OR TypeNo >= 2101 ) "
        vSQL += "   AND ItemType = 'Q1' "
        If mvCustItemRemark = "" Then
            vSQL += "   AND ( Remark = " & QuotStr(pS1Item.ItemName)
            vSQL += "       OR Remark IN ('V', 'X') )"
        Else
            vSQL += "   AND ( Remark = " & QuotStr(pS1Item.ItemName)
            vSQL += "       OR Remark like " & QuotStr(pS1Item.ItemName & "/%") & " ) "
        End If
        Dim iRs As FitsRS = goFC.Execute(vSQL)
        If iRs.EOF = True Then GoTo Err_Exit
        Do Until iRs.EOF = True
            pS2Item.ItemName = iRs("ItemName") & ""
            pS2Item.KPType = iRs("KPtype") & ""
            pS2Item.Price = ValFS(iRs("Price1") & "")
            ' Side rows copy the main quantity and take Price1, so quantity 2 at 15 gives an
            ' amount of 30.
            pS2Item.Qty = pS1Item.Qty
            pS2Item.Amt = pS2Item.Qty * pS2Item.Price
            pS2Item.ItemCode = iRs("ItemCode") & ""
            pS2Item.ListNo += 1
            If AddList = True Then
                _itemList.Add(pS2Item)
                Dim pNext As New PO_I
                pS2Item.CopyItem(pNext)
                pS2Item = pNext
            Else
                ' Direct mode writes each match at once, reusing the same object with the next
                ' ListNo.
                pS2Item.AddNew(goFC)
            End If
            iRs.MoveNext()
        Loop
        AddS2Item = pS2Item.ListNo
Err_Exit:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorSave("AddS2Item")
        Resume Err_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Runs the same candidate query as AddS2Item, but each match becomes a new PO_I appended to
    ''' the order's Items, to be saved with the rest. It returns the last counter value: a main
    ''' ListNo of 3 with two matches returns 5, and with no match it returns the main ListNo.
    ''' </summary>
    Private Function AddS2ItemNew(ByRef pS1Item As PO_I, ByRef Order As PO_H) As Integer
        On Error GoTo Err_Handler
        AddS2ItemNew = pS1Item.ListNo


        vSQL = "select * from MenuItem "
        vSQL += " WHERE ( TypeNo = " & pS1Item.TypeNo
        vSQL += "       OR TypeNo >= 2101 ) "
        vSQL += "   AND ItemType = 'Q1' "
        If mvCustItemRemark = "" Then
            vSQL += "   AND ( Remark = " & QuotStr(pS1Item.ItemName)
            vSQL += "       OR Remark IN ('V', 'X') )"
        Else
            vSQL += "   AND ( Remark = " & QuotStr(pS1Item.ItemName)
            vSQL += "       OR Remark like " & QuotStr(pS1Item.ItemName & "/%") & " ) "
        End If
        Dim iRs As FitsRS = goFC.Execute(vSQL)
        If iRs.EOF = True Then GoTo Err_Exit
        Dim iS1ListNo As Integer = pS1Item.ListNo
        Do Until iRs.EOF = True
            Dim pS2Item As New PO_I
            With pS2Item
                .AreaCode = pS1Item.AreaCode
                .DelMark = pS1Item.DelMark
                .ItemCode = ""
                .OrderDate = pS1Item.OrderDate
                .OrderNo = pS1Item.OrderNo
                .OrderType = pS1Item.OrderType
                .PayType = pS1Item.PayType
                .POSID = pS1Item.POSID
                .Remark = ""
                .ShipDate = pS1Item.ShipDate
                .ShipTime = pS1Item.ShipTime
                .SourceID = pS1Item.SourceID
                .StoreID = pS1Item.StoreID
                .TypeName = pS1Item.TypeName
                .TypeNo = pS1Item.TypeNo
                .UpdUserID = pS1Item.UpdUserID
                .UserID = pS1Item.UserID
                .PriceType = "1"
                .PriceCap = ""
                .ItemName = iRs("ItemName") & ""
                .KPType = iRs("KPtype") & ""
                .Price = ValFS(iRs("Price1") & "")
                .Qty = pS1Item.Qty
                .Amt = pS2Item.Qty * pS2Item.Price
                .ItemCode = iRs("ItemCode") & ""
                .ItemType = "S2"
                iS1ListNo += 1
                pS2Item.ListNo += iS1ListNo
                Order.Items.Add(pS2Item)
            End With

            iRs.MoveNext()
        Loop
        AddS2ItemNew = iS1ListNo
Err_Exit:
        On Error Resume Next
        Exit Function
Err_Handler:
        ErrorSave("AddS2Item")
        Resume Err_Exit
        Resume Next
    End Function

#Region "Nidin"

    ''' <summary>
    ''' Pulls Nidin orders of the chosen status, maps each one not yet stored to a header and rows,
    ''' and saves them. Each order's rows are gathered in _itemList, numbered from 1 and stamped
    ''' with the header's fields before saving, and the header is written last. A Nidin error code
    ''' other than 0000 ends the poll on the list call or skips the order on the detail call.
    ''' </summary>
    Private Sub GetNidinOrder()
        On Error GoTo Err_Handler

        Dim sDT As String = Format(Now(), "yyMMddHHmm")
        ' Take numbers are unique only within one minute; when the yyMMddHHmm stamp changes, the
        ' list of used numbers is cleared.
        If mTimeStamp = "" Or mTimeStamp <> sDT Then
            mTimeStamp = sDT
            mTakeNoList.Clear()
        End If

        ' A new client each day (or until one has signed in today), as its token is good for the day.
        If _nidinObject Is Nothing OrElse GetSetting("Fits", "Nidin", "TokenDate", "") <> Format(Now, "yyyy-MM-dd") Then
            _nidinObject = New Nidin("")
        End If

        ' 有開通 Nidin 才進行執行
        If Not _nidinObject.Supported Then
            GoTo Err_Exit
        End If

        _nidinObject.LogFile = My.Application.LogFile
        Dim iStatus As NidinOrderStatusEnum = NidinOrderStatusEnum.Accept
        If mLoadBuildOrder = "Y" Then
            iStatus = NidinOrderStatusEnum.Build
        End If

        ' The call sets ErrorCode, and any value other than 0000 ends this poll without a grid
        ' entry.
        Dim iOrderList As Nidin_OrderListResponse = _nidinObject.GetOrderList(iStatus)

        If Not _nidinObject.ErrorCode = "0000" Then
            GoTo Err_Exit
        End If

        ' 有可能過了一個晚上還是沒有執行
        If iOrderList Is Nothing OrElse iOrderList.Count = 0 Then
            GoTo Err_Exit
        End If

        For Each iOrderInfo As Nidin_Order_Info In iOrderList.List
            Dim iOrderID As Integer = iOrderInfo.Order_Info_Brief.Order_ID
            Dim iOrderResponse As Nidin_OrderDetailResponse = _nidinObject.GetOrder(iOrderID)
            If Not _nidinObject.ErrorCode = "0000" Then
                Continue For
            End If
            '就讀取到一張空的fileInfo
            If iOrderResponse Is Nothing Then
                Continue For
            End If
            '清除資料
            _itemList.Clear()

            ' A random number from 0 to 9999 is drawn again until it is unused this minute, and 42
            ' is written as 0042, giving an OrderNo of 0042_N plus the stamp. The number stays
            ' reserved even if the order then turns out to be stored already.
            Dim iTakeNo As Int32 = mRandom.Next(10000)
            'Take No. 保證不會重複,所以要在這邊跑一下程式作判斷,這個list只是將畫面上有的資料檢查
            While (mTakeNoList.ContainsKey(iTakeNo))
                iTakeNo = mRandom.Next(10000)
            End While

            mTakeNoList.Add(iTakeNo, "")

            ' Platform fields map straight across. ShipTime keeps the first five characters of the
            ' reserved time, INVMark keeps twelve characters of the order serial, and Amt is
            ' Paid_Money.
            Dim iOrder As New PO_H With {
                .INVCustName = iOrderResponse.Order.Order_Info.Order_ID,
                .INVMark = LeftFS(iOrderResponse.Order.Order_Info.Order_SN, 12),
                .INVType = "",
                .CustName = iOrderResponse.Order.Order_Info.Order_Name,
                .Addr = "",
                .Amt = ValFS(iOrderResponse.Order.Order_Info.Paid_Money),           '總金額
                .AreaCode = "",
                .ClearMark = "",
                .Discount = 0,
                .MiscAmt = 0,
                .OrderDate = iOrderResponse.Order.Order_Info.Order_Date,
                .OrderNo = Format(iTakeNo, "0000") & "_N" & mTimeStamp,
                .OrderType = "ND",
                .PayedAmt = 0,
                .POSID = "",
                .PayType = "",
                .Remark = iOrderResponse.Order.Order_Info.Shopper_Remark,
                .ShipAddr = iOrderResponse.Order.Order_Info.Address,
                .ShipCustName = iOrderResponse.Order.Order_Info.Contact_Name,
                .ShipDate = iOrderResponse.Order.Order_Info.Delivery_Reserv_Date,
                .ShipTEL1 = iOrderResponse.Order.Order_Info.Contact_Tel,
                .ShipTEL2 = "",
                .ShipTerm = iOrderResponse.Order.Order_Info.DeliveryTypeName,
                .SourceID = "Nidin",
                .ShipTime = LeftFS(iOrderResponse.Order.Order_Info.Delivery_Reserv_Time, 5),
                .Status = "",
                .TEL1 = iOrderResponse.Order.Order_Info.Order_Phone,
                .TEL2 = iOrderResponse.Order.Invoice_Usage.Carrier_ID1,                     '在這儲存手機條碼
                .StoreID = "",
                .UBNo = iOrderResponse.Order.Order_Info.EIN,
                .UpdUserID = "AutoWB",
                .UserID = "AutoWB",
                .VIPNo = iOrderResponse.Order.Order_Info.User_No
                                         }

            ' Orders already stored are skipped here, before any rows are built.
            If CheckNidinOrderExists(iOrder.INVCustName, iOrder.ShipDate, "nidin") Then
                Continue For
            End If

            ' Orders paid through Nidin get PayType N. With exactly one payment, methods 707, 708
            ' and 710 refine it to N1, N2 and N3, and every other method is only logged. Several
            ' payments keep N.
            If iOrderResponse.Order.Order_Info.Pay_Place_Type = Nidin.PayByNidin Then
                iOrder.PayType = "N"
                If iOrderResponse.Order.Order_Payments.Count = 1 Then
                    Select Case iOrderResponse.Order.Order_Payments(0).Method
                        Case 707
                            iOrder.PayType = "N1"
                        Case 708
                            iOrder.PayType = "N2"
                        Case 710
                            iOrder.PayType = "N3"
                        Case 1
                            WriteLog("此筆交易為現金:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 2
                            WriteLog("此筆交易為台灣發行的消費券:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 3
                            WriteLog("此筆交易為店家發行的慰問金:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 4
                            WriteLog("此筆交易為折扣活動優惠:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 5
                            WriteLog("此筆交易為商品組合優惠:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 31
                            WriteLog("此筆交易為店家發行的折價券(Nidin 折價券):" & iOrder.OrderNo, My.Application.LogFile)
                        Case 41
                            WriteLog("此筆交易為店家發行的有價票券(商品券):" & iOrder.OrderNo, My.Application.LogFile)
                        Case 50
                            WriteLog("此筆交易為平台發行的點數:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 51
                            WriteLog("此筆交易為店家發行的點數:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 713
                            WriteLog("此筆交易為Taiwan Pay:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 714
                            WriteLog("此筆交易為玉山Wallet:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 715
                            WriteLog("此筆交易為台新Pay:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 716
                            WriteLog("此筆交易為全盈支付:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 717
                            WriteLog("此筆交易為悠遊付:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 718
                            WriteLog("此筆交易為支付連 (Pi 拍錢包):" & iOrder.OrderNo, My.Application.LogFile)
                        Case 719
                            WriteLog("此筆交易為全支付:" & iOrder.OrderNo, My.Application.LogFile)
                        Case 908
                            WriteLog("此筆交易為街口支付:" & iOrder.OrderNo, My.Application.LogFile)
                        Case Else
                            WriteLog("此筆交易為未知支付方式(" & iOrderResponse.Order.Order_Payments(0).Method & "):" & iOrder.OrderNo, My.Application.LogFile)
                    End Select
                Else
                    WriteLog("此筆交易為複式付款:" & iOrder.OrderNo, My.Application.LogFile)
                End If
            End If

            ' The remark is held to 40 characters as 39 plus *.
            If Len(iOrder.Remark) > 40 Then
                iOrder.Remark = LeftFS(iOrder.Remark, 39) & "*"
            End If

            ' An internet payment counts the whole Amt as already paid.
            If iOrderResponse.Order.Order_Info.Shopper_Payment_Method = Nidin.PayMethodEnum.Internet Then
                iOrder.PayedAmt = iOrder.Amt
            End If

            '解析 Item
            If iOrderResponse.Order.Items IsNot Nothing AndAlso iOrderResponse.Order.Items.Count > 0 Then
                For index As Int32 = 0 To iOrderResponse.Order.Items.Count - 1
                    Dim item As Nidin_Item = iOrderResponse.Order.Items.Item(index)
                    ' Top-level items start with IsSubItem False.
                    Call NidinItemParsing(item, False)
                Next
            End If
            '優惠折扣品項 Discounts 部分, 這邊傳進來的是正值, 存成負值
            If iOrderResponse.Order.Discounts IsNot Nothing AndAlso iOrderResponse.Order.Discounts.Count > 0 Then
                For Each iNidinDiscount As Nidin_Discount In iOrderResponse.Order.Discounts
                    ' Discount money arrives positive and is stored negative, so 30 becomes a -30
                    ' row with quantity 1 and KPType DO.
                    Dim iItem As New PO_I With {
                        .Amt = (iNidinDiscount.Money * -1),
                        .AreaCode = "",
                        .DelMark = "",
                        .ItemCode = "",
                        .ItemName = iNidinDiscount.Name,
                        .ItemType = "-",
                        .KPType = "DO",
                        .ListNo = 0,
                        .OrderDate = "",
                        .OrderNo = "",
                        .OrderType = "",
                        .PayType = "",
                        .POSID = "",
                        .Price = (iNidinDiscount.Money * -1),
                        .PriceCap = "",
                        .PriceType = "1",
                        .Qty = 1,
                        .Remark = "",
                        .ShipDate = "",
                        .ShipTime = "",
                        .SourceID = "",
                        .StoreID = "",
                        .TypeName = "",
                        .TypeNo = miDefTypeNo,
                        .UpdUserID = "",
                        .UserID = ""
                          }

                    _itemList.Add(iItem)

                Next
            End If

            ' Rows are numbered 1 to n in the order they were queued: items, their side rows and
            ' nested items, then discounts. Each row takes the header's order number, dates and
            ' source fields before it is written.
            For index As Int32 = 0 To _itemList.Count - 1 Step 1
                _itemList(index).ListNo = index + 1
                _itemList(index).OrderDate = iOrder.OrderDate
                _itemList(index).OrderNo = iOrder.OrderNo
                _itemList(index).OrderType = iOrder.OrderType
                _itemList(index).ShipDate = iOrder.ShipDate
                _itemList(index).ShipTime = iOrder.ShipTime
                _itemList(index).AreaCode = iOrder.AreaCode
                _itemList(index).PayType = iOrder.PayType
                _itemList(index).POSID = iOrder.POSID
                _itemList(index).SourceID = iOrder.SourceID
                _itemList(index).StoreID = iOrder.StoreID
                _itemList(index).UserID = iOrder.UserID
                _itemList(index).UpdUserID = iOrder.UpdUserID
                _itemList(index).AddNew(goFC)
            Next


            ' The header goes in after its rows, and its presence is what marks the order as
            ' stored.
            iOrder.AddNew(goFC)
            WriteLog("接收訂單:" & iOrder.OrderNo)
        Next
        ' The count covers every listed order, skipped ones included.
        WriteLog("已載入訂單數:" & iOrderList.List.Count)

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("GetNidinOrder")
        Resume Err_Exit
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns one Nidin item and its nested items into rows in _itemList. A row is built when
    ''' IsSubItem is False, or when it is True and the item has no children. GetNidinOrder passes
    ''' False and the recursion passes the same flag on, so each item at every depth gets a row,
    ''' parent before children.
    ''' </summary>
    Private Sub NidinItemParsing(ByVal Item As Nidin_Item, ByVal IsSubItem As Boolean)
        On Error GoTo Err_Handler
        Dim hasNestItems As Boolean = False

        '解析 SubItem 與加總
        If Item.Items IsNot Nothing AndAlso Item.Items.Count > 0 Then
            hasNestItems = True
        End If

        '如果要解析部分
        If IsSubItem = False OrElse (IsSubItem = True AndAlso hasNestItems = False) Then
            Dim iPItem = New PO_I() With {
                .Amt = Item.Money,                              '此分項金額
                .AreaCode = "",
                .DelMark = "",
                .ItemCode = Item.Vendor_Custom_ID,              '商家自訂編號
                .ItemName = Item.Name,
                .ItemType = "-",
                .KPType = msDefKPType,
                .ListNo = 0,
                .OrderDate = "",
                .OrderNo = "",
                .OrderType = "",
                .PayType = "",
                .POSID = "",
                .Price = Item.Price,
                .PriceCap = "",
                .PriceType = "1",
                .Qty = CLng(Item.Amount),
                .Remark = Item.Remark,
                .ShipDate = "",
                .ShipTime = "",
                .SourceID = "",
                .StoreID = "",
                .TypeName = "",
                .TypeNo = miDefTypeNo,
                .UpdUserID = "",
                .UserID = ""
                }

            If iPItem.Remark Is Nothing Then
                iPItem.Remark = ""
            End If

            ' The memo goes in front of the remark, so memo Hot and remark Less sugar give
            ' Hot.Less sugar.
            Item.Memo = Trim(Item.Memo)
            If Item.Memo IsNot Nothing AndAlso Item.Memo <> "" Then
                If iPItem.Remark <> "" Then
                    iPItem.Remark = "." & iPItem.Remark
                End If
                iPItem.Remark = Item.Memo & iPItem.Remark
            End If

            GetItemData(iPItem, "Nidin")

            If Item.Options IsNot Nothing Then
                Dim sOptions As String = ""
                For Each iOption As Nidin_ItemOptional In Item.Options
                    ' Each option name is translated by ChangeNote and gets an x and its amount
                    ' when the shown amount is not 1, so Pearl with amount 2 becomes Pearlx2, or
                    ' its code with x2. The option's money is added to the row amount.
                    Dim sOptionName As String = ChangeNote(Trim(iOption.Name))
                    If ValFS(CStr(iOption.Show_Amount)) <> 1 Then
                        sOptionName = sOptionName & "x" & iOption.Show_Amount
                    End If
                    If sOptions <> "" Then
                        sOptions &= "."
                    End If
                    sOptions &= sOptionName
                    iPItem.Amt += iOption.Money
                Next

                If sOptions <> "" Then
                    If msRemarkDesc = "Y" Then
                        iPItem.Remark = sOptions & "." & iPItem.Remark
                    Else
                        iPItem.Remark &= "." & sOptions
                    End If
                End If
            End If

            ' Price is derived again as the whole-number part of amount per unit, so an Amt of 125
            ' over a Qty of 2 gives 62.
            iPItem.Price = Int(iPItem.Amt / iPItem.Qty)

            ' A leading or trailing dot left by an empty part is stripped, so .Pearl becomes
            ' Pearl.
            If LeftFS(iPItem.Remark, 1) = "." Then
                iPItem.Remark = Mid(iPItem.Remark, 2)
            End If
            If RightFS(iPItem.Remark, 1) = "." Then
                iPItem.Remark = LeftFS(iPItem.Remark, iPItem.Remark.Length - 1)
            End If
            If iPItem.Remark.Length > 40 Then
                iPItem.Remark = LeftFS(iPItem.Remark, 39) & "*"
            End If

            _itemList.Add(iPItem)

            ' Side items are added to _itemList after their main item, so they are numbered and
            ' take the order's number and dates with the other rows.
            If msAddS2Item = "Y" Then
                If iPItem.ItemType = "S1" Or iPItem.ItemType = "SN" Then
                    AddS2Item(iPItem, True)
                End If
            End If
        End If

        ' Children are added after their parent in _itemList, so they get higher ListNo values.
        If hasNestItems Then
            For Each iSubItem As Nidin_Item In Item.Items
                NidinItemParsing(iSubItem, IsSubItem)
            Next
        End If

Err_Exit:
        On Error Resume Next
        Exit Sub
Err_Handler:
        ErrorSave("NidinItemParsing")
        Resume Err_Exit
        Resume Next
    End Sub

#End Region

End Class
