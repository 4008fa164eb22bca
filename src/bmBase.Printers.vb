Option Compare Text

Imports System.IO
Imports System.Text

Partial Module bmBase

#Region "Printer連線"

#Region "FTP"
    '===== FTP SUPPORT =========================

#End Region


    ''' <summary>
    ''' Downloads psProgName from the FTP server into psDir and swaps it in for the local copy. The
    ''' order of steps matters: the stale .bak and .tmp are deleted first, and the download lands in
    ''' the .tmp. Only after a successful transfer is the live file renamed to .bak and the .tmp
    ''' renamed to the live name, so a failed download leaves the current program untouched.
    ''' Example: psProgName "POS.exe" and psDir "C:\App" give C:\App\POS.exe, C:\App\POS.bak and
    ''' C:\App\POS.tmp.
    ''' </summary>
    Public Function UpdateAP7(psProgName As String, psDir As String,
                              Optional psHostPath As String = "/") As Boolean
        On Error GoTo PROC_ERR

        Dim blnRet As Boolean = False
        Dim strMsg As String
        Dim strIP1 As String
        Dim strIP2 As String
        Dim strFTP_PathName As String
        Dim strFTP_LocalBackfileName As String
        Dim strFTP_LocalFileName As String

        ' Without a valid target folder nothing is touched; the function returns False before any
        ' network handle is opened.
        If DirExists(psDir) = False Then
            strMsg = _T("資料夾錯誤", "") & ":" & psDir
            WriteLog(strMsg)
            MsgBox(strMsg)
            Exit Function
        End If
        strFTP_PathName = psDir & "\" & psProgName
        strFTP_LocalBackfileName = psDir & "\" & GetFileNameNoExt(psProgName) & ".bak"
        strFTP_LocalFileName = psDir & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        '由FTP下載


        '=== Download 檔案
        Dim lngSessionHandle As Integer
        Dim lngConnectionHandle As Integer
        Dim strServer1 As String
        Dim strServer2 As String
        Dim lngPort As Integer = 0
        Dim strUser As String
        Dim strPW As String
        Dim lngContext As Integer = 0
        Dim lngT As Integer
        Dim blnRetVal As Boolean

        Dim strErr As String
        Dim strXFolder As String
        ' File.Delete does not throw when the file is absent, so these run on every call and
        ' guarantee the later renames do not collide with leftovers.
        File.Delete(strFTP_LocalBackfileName)
        File.Delete(strFTP_LocalFileName)

        '啟動FTP
        lngSessionHandle = InternetOpen(Nothing, INTERNET_OPEN_TYPE_PRECONFIG, Nothing, Nothing, 0)
        ' This early exit skips PROC_EXIT, which is harmless here because no connection handle
        ' exists yet.
        If lngSessionHandle <= 0 Then
            strMsg = _T("無法開啟連線", "")
            MsgBox(strMsg)
            Exit Function
        End If
        strServer1 = "203.0.113.10"
        strServer2 = "203.0.113.10"
        strUser = getIniDef("UpdateAP7User", "<FTP_USER>")
        strPW = getIniDef("UpdateAP7Password", "<FTP_PASSWORD>")
        '建立連線
        lngConnectionHandle = InternetConnect(lngSessionHandle, strServer1, lngPort, strUser, strPW, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lngConnectionHandle <= 0 Then
            '使用第二組主機
            lngConnectionHandle = InternetConnect(lngSessionHandle, strServer2, lngPort, strUser, strPW, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
            If lngConnectionHandle <= 0 Then
                strMsg = _T("無法登入FTP:" & strServer1 & "/" & strServer2, "")
                MsgBox(strMsg)
                WriteLog(strMsg)
                GoTo PROC_EXIT
            Else
                strMsg = _T("無法登入FTP:", "") & strServer1 & ", " & _T("使用FTP2:", "") & strServer2
                MsgBox(strMsg)
                WriteLog(strMsg)
            End If
        End If


        ' "/" is the default and means the login directory is used as is; any other value must be
        ' reachable by FtpSetCurrentDirectory or the update aborts.
        If psHostPath <> "/" Then
            blnRetVal = FtpSetCurrentDirectory(lngConnectionHandle, psHostPath) <> 0
            If blnRetVal = False Then
                strMsg = _T("無法CD到下載目錄", "") & ":" & psHostPath
                MsgBox(strMsg)
                WriteLog(strMsg)
                GoTo PROC_EXIT
            End If
        End If
        ' failIfExists is False so an old .tmp would be overwritten, and INTERNET_FLAG_RELOAD
        ' makes WinINet fetch from the server rather than from its cache.
        blnRetVal = FtpGetFile(lngConnectionHandle, psProgName,
                               strFTP_LocalFileName, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0) <> 0
        If blnRetVal = False Then
            strMsg = _T("無法下載檔案", "")
            MsgBox(strMsg)
            WriteLog(strMsg)
            GoTo PROC_EXIT
        End If


        ' On a first install there is no live file to back up, so only the .tmp rename happens.
        If FileExists(strFTP_PathName) Then
            Rename(strFTP_PathName, strFTP_LocalBackfileName)
        End If
        Rename(strFTP_LocalFileName, strFTP_PathName)
        ' With Option Compare Text the prefix test is case-insensitive; a file such as
        ' "UPD123.exe" is launched as an installer and the application ends immediately via End,
        ' so PROC_EXIT and the True result are never reached.
        If UCase(LeftFS(psProgName, 3)) = "UPD" Then
            strMsg = strServer1 & _T("即將開始安裝更新檔, 程序將自動結束", "")
            MsgBox(strMsg)
            StartDoc(strFTP_PathName, vbNormalFocus)
            End
        Else
            strMsg = strServer1 & _T("下載OK", "") & ":" & psProgName
            MsgBox(strMsg)
        End If
        blnRet = True

' Reached on success, on every handled failure and after errors; On Error Resume Next lets both
' closes run even when a handle is zero.
PROC_EXIT:
        On Error Resume Next
        InternetCloseHandle(lngConnectionHandle)
        InternetCloseHandle(lngSessionHandle)
        Return (blnRet)
        Exit Function

PROC_ERR:
        ErrorProc("UpdateAP7")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Sends one line of text to the printer, appending vbNewLine. The routing by printer name
    ''' matches EP_Put: COM/LPT ports write directly, names containing "." go to the network buffer
    ''' as Default-encoded bytes, anything else goes to EscP_Text.
    ''' </summary>
    Public Function EP_Line(
      psPrinter As String,
      piPtr As IntPtr,
      psText As String
      ) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False
        Dim strCMD As String = psText & vbNewLine

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                ' A failed port write returns False right away; the other branches report success
                ' regardless of their own outcome.
                If PortPut(piPtr, strCMD) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    Dim baData() As Byte
                    ' Encoding.Default is the system ANSI code page, so non-ASCII text is sent in
                    ' the machine's local code page.
                    baData = System.Text.Encoding.Default.GetBytes(strCMD)
                    EP_Put(psPrinter, piPtr, baData)
                Else
                    EscP_Text(piPtr, strCMD)
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("EP_Line", "")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' String form of EP_Put: the same three-way routing as EP_Line but without adding a line
    ''' break, so callers control line endings and raw control characters themselves.
    ''' </summary>
    Public Function EP_Put(
      psPrinter As String,
      piPtr As IntPtr,
      psText As String
      ) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortPut(piPtr, psText) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    Dim baData() As Byte
                    baData = System.Text.Encoding.Default.GetBytes(psText)
                    EP_Put(psPrinter, piPtr, baData)
                Else
                    EscP_Text(piPtr, psText)
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("EP_Put", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Byte form of EP_Put and the only path that fills mbaEP_Buf. It must be preceded by EP_Open,
    ''' which empties the buffer, and followed by EP_Close, which transmits it. For network printers
    ''' nothing is sent here.
    ''' </summary>
    Public Function EP_Put(
      psPrinter As String,
      piPtr As IntPtr,
      pArray As Byte()
      ) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortPut(piPtr, pArray) = False Then Exit Function
            Case Else
                ' The printer name is treated as an IP address whenever it contains a dot, so any
                ' driver name containing "." would also take this branch.
                If InStr(psPrinter, ".") > 0 Then
                    '=== 寫入mbaEP_Buf, 於EP_Close進行輸出
                    Dim liEP_Buf_End As Integer
                    ' Append by growing the array: a 10-byte buffer receiving 5 bytes is resized
                    ' to 15 and the new bytes are copied starting at index 10.
                    liEP_Buf_End = mbaEP_Buf.Length
                    System.Array.Resize(mbaEP_Buf, mbaEP_Buf.Length + pArray.Length)
                    pArray.CopyTo(mbaEP_Buf, liEP_Buf_End)
                Else
                    EscP_Bytes(piPtr, pArray)
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("EP_Put(Byte)", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Prepares a print session and must be called before EP_Put/EP_Line. COM/LPT names open the
    ''' port into piPtr, using piBaudRate and piParity. A name with a dot is probed with
    ''' CheckNetPrinter and resets the shared buffer. Other names are opened through EscP_Open.
    ''' </summary>
    Public Function EP_Open(
      psPrinter As String,
      ByRef piPtr As IntPtr,
      Optional piBaudRate As Integer = 9600,
      Optional piParity As Integer = 0
      ) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False
        Dim strErrMsg As String = ""

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortOpen(psPrinter, piPtr, piBaudRate, piParity, 1000, 8) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    '=== Network Printer, 先取得所有的Bytes, 於EP_Close輸出
                    '開啟連線
                    If CheckNetPrinter(psPrinter, strErrMsg) = False Then
                        WriteLog("IP Printer connect Error" & psPrinter & ":" & strErrMsg)
                        Exit Function
                    End If
                    ' Network sessions have no handle; piPtr is zeroed so later calls pass a
                    ' defined value even though the network branches ignore it.
                    piPtr = 0
                    ' Clearing here, not in EP_Close, means a failed EP_Close leaves the previous
                    ' job's bytes in the buffer until the next EP_Open.
                    System.Array.Resize(mbaEP_Buf, 0)
                    WriteLog("mbaEP_Buf resize to 0")
                Else
                    If EscP_Open(psPrinter, piPtr) = False Then Exit Function
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("EP_Open", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Ends a print session. COM/LPT ports and driver printers are closed. For network printers
    ''' this is where the whole buffered job is actually sent, in one write over a new TCP
    ''' connection to port 9100.
    ''' </summary>
    Public Function EP_Close(
      psPrinter As String,
      piPtr As IntPtr) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False

        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortClose(piPtr) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    '=== Network Printer
                    Const strPort As String = "9100"
                    Dim strErrMsg As String = ""
                    Dim mobjTCB As Net.Sockets.TcpClient
                    Dim ns As Net.Sockets.NetworkStream
                    mobjTCB = New Net.Sockets.TcpClient
                    ' If the connection fails the buffered job is not sent and the function
                    ' returns False; the buffer is kept until the next EP_Open.
                    If SockConnect(mobjTCB, psPrinter, strPort, strErrMsg, 5) = False Then
                        WriteLog("EP_Put Error. IP_" & psPrinter & ":" & strErrMsg)
                        Exit Function
                    End If
                    ns = mobjTCB.GetStream
                    ns.Write(mbaEP_Buf, 0, mbaEP_Buf.Length)
                    ns.Close()
                    mobjTCB.Close()
                    ' A 0.1-second pause after closing the socket, before control returns to the
                    ' caller.
                    Pause(0.1)
                Else
                    EscP_Close(piPtr)
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("EP_Close", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Lists every printer registered with the Windows spooler and tests those whose port can be
    ''' reached directly. psProcMsg receives one line per printer, in the form "name [port] status".
    ''' Returns False if any tested printer fails.
    ''' </summary>
    Public Function CheckAllPrinters(ByRef psProcMsg As String, Optional psErrFileName As String = "") As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False
        Dim blnError As Boolean = False
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
       "SYSTEM\CurrentControlSet\Control\Print\Printers\")
        Dim s As String()
        Dim subkey As Microsoft.Win32.RegistryKey
        Dim strList As String = ""
        Dim strPort As String
        Dim strStat As String
        s = reg.GetSubKeyNames()
        ' Each subkey name is a printer name and its "Port" value tells which check applies.
        For Each item As String In s
            subkey = reg.OpenSubKey(item)
            strPort = subkey.GetValue("Port")
            If strList <> "" Then strList = strList & vbNewLine
            strStat = ""
            Dim strErrMsg As String = ""
            ' Ports starting "IP_" carry the address after the prefix and use CheckNetPrinter.
            ' COM/LPT ports use CheckComPrinter. Any other port keeps an empty status and does not
            ' count as an error.
            Select Case UCase(Mid(strPort, 1, 3))
                Case "IP_"
                    Dim strIP As String = Mid(strPort, 4)
                    If CheckNetPrinter(strIP, strErrMsg) Then
                        strStat = _T("連線測試OK", "")
                    Else
                        blnError = True
                        strStat = strErrMsg
                    End If
                Case "LPT", "COM"
                    If CheckComPrinter(strPort, strErrMsg) Then
                        strStat = _T("連線測試OK", "")
                    Else
                        blnError = True
                        strStat = strErrMsg
                    End If
            End Select

            strList = strList & item & " [" & strPort & "] " & strStat
        Next
        psProcMsg = strList
        ' When psErrFileName is given, the same report is also written to that file, whatever the
        ' result.
        If psErrFileName <> "" Then
            WriteText(strList, psErrFileName, Nothing)
        End If

        If blnError Then
            blnRet = False
        Else
            blnRet = True
        End If
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorSave("CheckAllPrinters", "")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Looks up the spooler port of one printer by exact name (case-insensitive under Option
    ''' Compare Text); returns "" when the printer is not registered.
    ''' </summary>
    Public Function GetPrinterPort(psPrinter As String) As String
        '=== 取得物件Printer的Port
        On Error GoTo PROC_ERR
        Dim strRet As String = ""
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
       "SYSTEM\CurrentControlSet\Control\Print\Printers\")
        Dim s As String()
        Dim subkey As Microsoft.Win32.RegistryKey
        s = reg.GetSubKeyNames()
        For Each item As String In s
            If item <> psPrinter Then Continue For
            subkey = reg.OpenSubKey(item)
            Dim strPort As String = subkey.GetValue("Port")
            strRet = strPort
            Exit For
        Next

PROC_EXIT:
        On Error Resume Next
        Return (strRet)
PROC_ERR:
        ErrorProc("GetPrinterPort")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Builds a text list of installed printers, one per line, as "name =[driver] =&gt;port", read
    ''' from the spooler's registry keys; an empty result means no printers besides those skipped.
    ''' </summary>
    Public Function GetLocalPrinters() As String
        On Error GoTo PROC_ERR
        Dim strRet As String = ""
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
       "SYSTEM\CurrentControlSet\Control\Print\Printers\")
        Dim s As String()
        Dim subkey As Microsoft.Win32.RegistryKey
        Dim strList As String = ""
        s = reg.GetSubKeyNames()
        For Each item As String In s
            '=== 排除Microsoft XPS Document Writer
            If Mid(item, 1, 13) = "Microsoft XPS" Then Continue For
            subkey = reg.OpenSubKey(item)
            Dim strPort As String = subkey.GetValue("Port")
            If strList <> "" Then strList = strList & vbNewLine

            strList = strList & item & " =[" & subkey.GetValue("Printer Driver") & _T("] =>", "") & "" & strPort & ""

        Next

        strRet = strList
PROC_EXIT:
        On Error Resume Next
        GetLocalPrinters = strRet
        Exit Function
PROC_ERR:
        ErrorSave("GetLocalPrinters", "")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Picks an IPv4 address of this machine. The first address starting "192.168" wins and stops
    ''' the scan. Otherwise the last IPv4 address in the DNS list is returned, or "" if there is
    ''' none.
    ''' </summary>
    Public Function GetLocalIP() As String
        '取得本機可用的IP
        On Error GoTo PROC_ERR
        Dim strRet As String = ""
        Dim strHostName As String = System.Net.Dns.GetHostName()
        Dim ipEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(strHostName)
        Dim ar As System.Net.IPAddress() = ipEntry.AddressList
        Dim strIP As String = ""
        For Each local_ip As System.Net.IPAddress In ar
            If local_ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                strIP = local_ip.ToString
                If Mid(strIP, 1, 7) = "192.168" Then Exit For
            End If
        Next

        strRet = strIP
PROC_EXIT:
        On Error Resume Next
        GetLocalIP = strRet
        Exit Function
PROC_ERR:
        ErrorSave("GetLocalIP", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Opens the given port at 9600 baud, sends a status query and reads the reply. If the first
    ''' reply byte has either the 4 or the 8 bit set (mask 12), it sends a further 10-byte command
    ''' and hex-dumps what comes back. The port is always closed at PROC_EXIT.
    ''' </summary>
    Public Sub ClearPrintJob_TM(psPort As String)
        On Error GoTo PROC_ERR

        Dim lp As IntPtr
        If PortOpen(psPort, lp, 9600, 0, 1000, 8) = False Then
            MsgBox("ClearPrintJob_TM 無法開啟:" & psPort)
            GoTo PROC_EXIT
        End If
        '詢問有無PrintJob
        Dim baStat(2) As Byte
        baStat(0) = &H10
        baStat(1) = 4
        baStat(2) = 4
        PortPut(lp, baStat)
        Dim baRet(3) As Byte
        ' A failed read aborts before the second command; the port is still closed at PROC_EXIT.
        If PortRead(lp, baRet, 0, 0) = False Then
            MsgBox("PortRead Error")
            GoTo PROC_EXIT
        End If
        Dim baCmd(9) As Byte
        baCmd(0) = &H10
        baCmd(1) = &H14
        baCmd(2) = &H8
        baCmd(3) = 1
        baCmd(4) = 3
        baCmd(5) = &H14
        baCmd(6) = 1
        baCmd(7) = 6
        baCmd(8) = 2
        baCmd(9) = 8
        Dim baIn(2) As Byte
        If (Val(baRet(0)) And 12) > 0 Then
            PortPut(lp, baCmd)
            If PortRead(lp, baIn, 0, 0) Then
                HexDumpA(baIn, baCmd.Length, " ")
            End If
        End If
PROC_EXIT:
        On Error Resume Next
        PortClose(lp)
        Exit Sub
PROC_ERR:
        ErrorSave("ClearPrintJob_TM", "")
        Resume PROC_EXIT
    End Sub
    ''' <summary>
    ''' Sends a raw command and reads a reply into paResponse. The array is a reference type, so the
    ''' caller sees the bytes written into it. The number of bytes requested is paResponse's length.
    ''' Driver-only printers cannot answer and get an error message instead.
    ''' </summary>
    Public Function EP_Talk(
      psPrinter As String,
      piPtr As IntPtr,
      paCMD() As Byte,
      paResponse() As Byte,
      ByRef psErrMsg As String
      ) As Boolean
        On Error GoTo PROC_ERR
        Dim blnRet As Boolean = False
        Dim liResLen As Integer = paResponse.Length
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                ' The serial branch opens its own port at 9600 baud and closes it afterwards,
                ' ignoring piPtr, so it must not be called while an EP_Open session holds the same
                ' port.
                Dim lp As IntPtr
                If PortOpen(psPrinter, lp, 9600, 0, 1000, 8) = False Then
                    psErrMsg = _T("無法開啟通訊埠:" & psPrinter, "")
                    Exit Function
                Else
                    PortPut(lp, paCMD)
                    ' The 0.1-second pause comes between the write and the read.
                    Pause(0.1)
                    PortRead(lp, paResponse, liResLen, 0)
                    PortClose(lp)
                End If
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    '=== Network Printer
                    Dim mobjTCB As Net.Sockets.TcpClient
                    Dim ns As Net.Sockets.NetworkStream
                    Dim strPORT As String = "9100"
                    mobjTCB = New Net.Sockets.TcpClient
                    If SockConnect(mobjTCB, psPrinter, strPORT, psErrMsg, 5) = False Then
                        Exit Function
                    End If

                    ns = mobjTCB.GetStream
                    ns.Write(paCMD, 0, paCMD.Length)
                    ' Reads wait at most 5000 ms. A single Read can return fewer bytes than
                    ' requested, and the count is not checked, so the tail of paResponse may keep
                    ' its old contents.
                    ns.ReadTimeout = 5000
                    ns.Read(paResponse, 0, liResLen)
                    ns.Close()
                    mobjTCB.Close()
                    blnRet = True
                Else
                    psErrMsg = _T("無法對印表機驅動作Talk通訊", "")
                    Exit Function
                End If
        End Select

        blnRet = True
PROC_EXIT:
        On Error Resume Next
        Return (blnRet)
PROC_ERR:
        ErrorProc("EP_Talk")
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Probes a network printer on port 9100 with a status request and reads one status byte. The
    ''' printer counts as ready only when a byte arrives and GetBit reports bit 3 clear; psErrMsg
    ''' explains every other outcome.
    ''' </summary>
    Public Function CheckNetPrinter(psIP As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo PROC_ERR
        '=== Network Printer
        Const strPort As String = "9100"

        Dim mobjTCB As Net.Sockets.TcpClient
        Dim ns As Net.Sockets.NetworkStream
        Dim blnRet As Boolean = False
        mobjTCB = New Net.Sockets.TcpClient
        If SockConnect(mobjTCB, psIP, strPort, psErrMsg, 5) = False Then
            ' Whatever SockConnect put in psErrMsg is replaced by the fixed "連線失敗" text.
            psErrMsg = "連線失敗"
            Exit Function
        End If
        ns = mobjTCB.GetStream

        Dim baESCP() As Byte
        Dim baResponse(1) As Byte
        Dim liResLen As Integer = 1
        Dim liReadLen As Integer
        Dim liStat As Integer
        baESCP = {CByte(&H10), CByte(4), CByte(1)}
        '=== Read Status from Printer
        ns.Write(baESCP, 0, baESCP.Length)
        ' Read returns 0 only when the connection closed without sending data, which is reported
        ' as "無回應" (no response).
        liReadLen = ns.Read(baResponse, 0, liResLen)
        liStat = Convert.ToInt32(baResponse(0))
        If liReadLen = 0 Then
            psErrMsg = _T("無回應", "")
        Else
            Dim lngB As Integer
            If GetBit(liStat, 3, lngB) = False Then
                psErrMsg = _T("狀態有問題", "")
            Else
                ' A set bit 3 is reported as the device being offline.
                If lngB = 1 Then
                    psErrMsg = _T("設備OffLine", "")
                Else
                    blnRet = True
                End If
            End If
        End If
PROC_EXIT:
        On Error Resume Next
        ' Runs on every path that reached the connection, including errors, so the stream and
        ' client are released.
        ns.Close()
        mobjTCB.Close()
        Return (blnRet)
PROC_ERR:
        ErrorProc("CheckNetPrinter")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Checks a printer on a local COM/LPT port: opens it at 9600 baud, resets the printer and
    ''' reads one status character. Success requires a non-empty, non-zero status with bit 3 clear.
    ''' On failure the received code is written to the log.
    ''' </summary>
    Public Function CheckComPrinter(psComPort As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo PROC_ERR
        Const liResLen As Integer = 1
        Dim blnRet As Boolean = False
        Dim strErr As String = ""
        Dim lp As IntPtr
        Dim strCmd As String = ""
        Dim liPrinterOn As Integer
        Dim liPaperAlarm As Integer
        Dim lngStat As Integer
        Dim strRetCode As String = ""
        ' Any port that does not start with COM or LPT fails before a port is opened.
        Select Case UCase(Mid(psComPort, 1, 3))
            Case "COM", "LPT"
            Case Else
                strErr = _T("只支援 COM/LPT 連接埠:", "") & psComPort
                WriteLog(strErr)
                psErrMsg = strErr
                GoTo PROC_EXIT
        End Select
        If PortOpen(psComPort, lp, 9600, 0, 1000, 8) = False Then
            strErr = _T("無法開啟連接埠:", "") & psComPort
            psErrMsg = strErr
            GoTo PROC_EXIT
        End If
        DoEvents()

        '=== 先送c[清除印表機暫存], 確定電源開啟時回穩定的Retcode
        strRetCode = ""
        ' ESC @ is sent first, so the following status read gets a steady reply when the printer
        ' is on, as the comment above notes.
        strCmd = Chr(27) + "@"
        PortPut(lp, strCmd)
        DoEvents()
        Pause(0.1)
        strCmd = ""
        PortPut(lp, strCmd)
        Pause(0.1)
        PortRead(lp, strRetCode, 1, 0)
        ' No reply within the read means the printer is absent or powered off, so the check fails.
        If strRetCode = "" Then
            GoTo PROC_EXIT
        End If
        lngStat = Asc(strRetCode)
        If lngStat = 0 Then
            GoTo PROC_EXIT
        End If
        If GetBit(lngStat, 3, liPrinterOn) = False Then
            GoTo PROC_EXIT
        End If
        If liPrinterOn = 1 Or liPaperAlarm = 1 Then
            GoTo PROC_EXIT
        End If
        blnRet = True
PROC_EXIT:
        On Error Resume Next
        PortClose(lp)
        If blnRet = False Then
            WriteLog("CheckComPrinter:ReturnCode:" & strRetCode)
        End If

        Return (blnRet)
PROC_ERR:
        ErrorSave("CheckPrinterCOM", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Derives an eight-digit key from the company name, store ID and phone number after trimming.
    ''' Any of them blank gives "". It combines the two-digit GetCRCCode of each field and of their
    ''' concatenation.
    ''' </summary>
    Public Function GetAuthKey(psCorpName As String, psStoreID As String, psTEL As String) As String
        On Error GoTo PROC_ERR
        Dim strRet As String = ""
        psCorpName = Trim(psCorpName)
        If psCorpName = "" Then GoTo PROC_EXIT
        psStoreID = Trim(psStoreID)
        If psStoreID = "" Then GoTo PROC_EXIT
        psTEL = Trim(psTEL)
        If psTEL = "" Then GoTo PROC_EXIT
        Dim strAuthKey As String
        Dim strCode As String = psCorpName & psStoreID & psTEL
        Dim strCodeCRC1 As String
        Dim strCodeCRC2 As String
        Dim strCodeCRC3 As String
        Dim strCodeCRC4 As String

        strCodeCRC1 = GetCRCCode(psCorpName)
        strCodeCRC2 = GetCRCCode(psStoreID)
        strCodeCRC3 = GetCRCCode(psTEL)
        strCodeCRC4 = GetCRCCode(strCode)

        ' The key digits are ordered: first digit of the combined code, then the first digits of
        ' the three field codes. Then come the last digit of the combined code and the last digits
        ' of the three field codes.
        strAuthKey = Left(strCodeCRC4, 1) & Left(strCodeCRC1, 1) & Left(strCodeCRC2, 1) & Left(strCodeCRC3, 1)
        strAuthKey = strAuthKey & Right(strCodeCRC4, 1) & Right(strCodeCRC1, 1) & Right(strCodeCRC2, 1) & Right(strCodeCRC3, 1)
        Dim lngAuth As Long
        lngAuth = Val(strAuthKey) Xor &HC5DD7D
        ' The "00000000" format pads the result to at least eight digits with leading zeros.
        strRet = Format(lngAuth, "00000000")

PROC_EXIT:
        On Error Resume Next
        Return (strRet)
PROC_ERR:
        ErrorProc("GetAuthKey")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' XORs all UTF-16 bytes of the input together, then XORs with &amp;H63, and keeps two decimal
    ''' digits. Example: "A" is bytes 65 and 0. 65 Xor 0 = 65, and 65 Xor 99 = 34, giving "34".
    ''' </summary>
    Public Function GetCRCCode(psInputString) As String
        On Error GoTo PROC_ERR
        Dim strRet As String
        Dim liLen As Long
        Dim i As Long
        Dim baCtl() As Byte
        Dim baInput() As Byte
        Dim lngCRC As Long
        ' Encoding.Unicode gives two bytes per character, so ASCII text contributes a zero high
        ' byte that leaves the XOR unchanged.
        baInput = Encoding.Unicode.GetBytes(psInputString)
        lngCRC = baInput(0)
        For i = 1 To UBound(baInput)
            lngCRC = lngCRC Xor baInput(i)
        Next
        lngCRC = lngCRC Xor &H63
        ' Values 100 to 255 keep only their last two digits (e.g. 171 becomes 71), so the result
        ' always has exactly two digits.
        If lngCRC >= 100 Then
            lngCRC = Right(CStr(lngCRC), 2)
        End If
        strRet = Format((lngCRC), "00")
PROC_EXIT:
        On Error Resume Next
        Return (strRet)
PROC_ERR:
        ErrorSave("GetCRCCode", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns True as soon as any open form is shown modally, False when none is.
    ''' </summary>
    Public Function CheckModalForm() As Boolean
        On Error GoTo PROC_ERR

        Dim blnRet As Boolean = False

        For Each f As Form In Application.OpenForms
            If f.Modal = True Then
                blnRet = True
                Exit For
            End If
        Next

PROC_EXIT:
        On Error Resume Next
        Return blnRet
        Exit Function

PROC_ERR:
        ErrorProc("CheckModalForm")
        Resume PROC_EXIT
    End Function
#End Region

    'Calc the checksum of the data in a byte array
    '"data": Array containing the bytes
    '"Size": Number of bytes
    'Returns: The computated checksum
    Public Function Crc8(ByVal data() As Byte, ByVal size As Integer) As Byte
        ' Despite its name this is an additive checksum: the first size bytes are summed modulo
        ' 256. Example: {200, 100} gives 300 Mod 256 = 44.
        On Error Resume Next
        Dim crc As Byte
        Dim idx As Integer

        crc = 0
        ' CInt widens the running byte before adding, so the sum is done as Integer and cannot
        ' overflow a Byte before Mod 256.
        For idx = 0 To size - 1 : crc = (CInt(crc) + data(idx)) Mod 256 : Next idx
        If crc = 0 Then Crc8 = 0 Else Crc8 = crc
    End Function

    ''' <summary>
    ''' Positions a form from INI settings in section PARAM. DispTop sets the top, DispW the width
    ''' and DispH the height, with the left edge fixed at 0. It acts only when DispPM is "Y" or the
    ''' primary screen's working area is taller than wide.
    ''' </summary>
    Public Sub SetDispPM(frm As Form)
        On Error GoTo PROC_ERR
        Dim strD As String
        Dim sngT As Decimal
        Dim sngW As Decimal
        Dim sngH As Decimal
        strD = getIni("PARAM", "DispPM")
        Dim liH As Integer = Screen.PrimaryScreen.WorkingArea.Height
        Dim liW As Integer = Screen.PrimaryScreen.WorkingArea.Width
        '=== 縱式螢幕, 才呼叫設定顯示於偏位(筆電)
        If strD <> "Y" Then
            If liH <= liW Then Exit Sub
        End If
        strD = getIni("PARAM", "DispTop")
        sngT = ValFS(strD)

        strD = getIni("PARAM", "DispW")
        sngW = ValFS(strD)
        ' A missing or zero DispW falls back to the full working-area width, e.g. 1080 on the
        ' portrait example.
        If sngW = 0 Then sngW = liW
        strD = getIni("PARAM", "DispH")
        sngH = ValFS(strD)
        ' The window must be Normal and manually positioned, or the Top, Left and size assignments
        ' would be overridden.
        frm.WindowState = FormWindowState.Normal
        frm.StartPosition = FormStartPosition.Manual
        frm.Top = sngT
        frm.Left = 0
        frm.Width = sngW
        ' A zero or missing DispH keeps the form's current height.
        If sngH > 0 Then frm.Height = sngH

PROC_EXIT:
        On Error Resume Next
        Exit Sub
PROC_ERR:
        ErrorProc("SetDispPM")
        Resume PROC_EXIT
    End Sub

End Module
