Option Compare Text
Imports System.IO

Partial Module bmBase

#Region "Data Link Escape (模擬終端機)"

    ''' <summary>
    ''' Sends ESC @ (initialise) and then CR to a COM or LPT port, reads a reply, and looks only at
    ''' the first status byte. The result is True only when bit 1 of that byte is set and bit 3 is
    ''' clear. For example, &amp;H12 (bits 1 and 4 set) gives True, and &amp;H1A adds bit 3, so it
    ''' gives False with "OFF-Line". When bits 1 and 4 are both clear the message is "No Response".
    ''' When bit 1 is clear but bit 4 is set, the function returns False and leaves psErrMsg empty.
    ''' </summary>
    Public Function EpsonPrinterStatus(ByVal psComPort As String, Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorEpsonPrinterStatus
        Dim vlErr As String = ""
        Dim vlRet As Boolean = False
        Dim vvChars, vvResp As String
        Dim vlhPort As IntPtr
        Dim vlRetBytes(3) As Byte
        Dim vlBitArray As BitArray
        '--通訊埠未開啟時無法使用
        If UCase(Mid(psComPort, 1, 3)) <> "COM" Then
            If UCase(Mid(psComPort, 1, 3)) <> "LPT" Then
                vlErr = _T("Only COM/LPT port supported:" & psComPort)
                GoTo EpsonPrinterStatus_exit
            End If
        End If
        DoEvents()
        ' The port handle comes back in vlHandle through PortOpen. If the open fails, the function
        ' stops before any byte is sent.
        If Not PortOpen(psComPort, vlhPort, 9600, 0, 1000, 8) Then
            vlErr = _T("Open error: " & psComPort)
            GoTo EpsonPrinterStatus_exit
        End If
        vvChars = Chr(27) & "@" 'Esc-@初始設定
        PortPut(vlhPort, vvChars)
        Pause(0.1)
        vvChars = Chr(13)   'CR列印和行前進
        PortPut(vlhPort, vvChars)
        ' Up to three reply bytes are requested into the four-slot array, but only vlRetBytes(0)
        ' is examined below.
        PortRead(vlhPort, vlRetBytes, 3, 0)
        ' BitArray index 0 is the least significant bit of the byte, so Get(1) tests the value 2,
        ' Get(3) tests 8 and Get(4) tests 16.
        vlBitArray = New BitArray(New Byte() {vlRetBytes(0)})
        If vlBitArray.Get(1) = 0 And vlBitArray.Get(4) = 0 Then
            vlErr = _T("No Response")
        Else
            If vlBitArray.Get(1) = 0 Then GoTo EpsonPrinterStatus_exit '此時未回傳Status
            If vlBitArray.Get(3) Then
                vlErr = _T("OFF-Line")
            Else
                vlRet = True
            End If
        End If
EpsonPrinterStatus_exit:
        On Error Resume Next
        ' The validation failures and the normal path all end here, so psErrMsg is written and
        ' PortClose is called on the way out.
        psErrMsg = vlErr
        PortClose(vlhPort)
        Return vlRet
ErrorEpsonPrinterStatus:
        ErrorSave("EpsonPrinterStatus")
        Resume Next
    End Function

    ''' <summary>
    ''' Resets a serial port's line settings by running the MODE command. For "COM3" at 9600 baud
    ''' the command text is "CMD /C MODE COM3 9600,n,8,1 ". Under Option Compare Text, "com3" also
    ''' passes the COM test. True means only that StartDoc was called, because the command is not
    ''' awaited.
    ''' </summary>
    Function ResetComPort(ByVal pvPort As String, Optional ByVal piBaudRate As Integer = 9600) As Boolean
        On Error Resume Next
        ResetComPort = False
        Dim vlReturn As String
        Select Case Left(pvPort, 3)
            Case "COM"
            Case Else
                WriteLog(vMsg)
                Exit Function
        End Select
        vlReturn = "CMD /C MODE " & pvPort & " " & piBaudRate & ",n,8,1 "

        ' StartDoc splits at the first space, so the program is "CMD" and the arguments are " /C
        ' MODE ...". Style 0 is neither vbNormalFocus nor 2, so it takes StartDoc's minimized
        ' branch with no console window.
        StartDoc(vlReturn, 0)
        ResetComPort = True
    End Function
#End Region

#Region "Bit運算"
    ''' <summary>
    ''' Returns 1 or 0 for bit piPos of the byte, counting from 0 at the least significant bit. It
    ''' returns -1 when piPos is outside 0 to 7. Example: input 6 (binary 110) gives 1 for piPos 1
    ''' and 0 for piPos 0.
    ''' </summary>
    Public Function GetBit(ByVal pbtInput As Byte, ByVal piPos As Integer) As Integer
        '----------------------------------------------------------------------------
        '參數說明:
        '  pbtInput:    需取值的向量
        '  piPos:       顯示piPos位
        '----------------------------------------------------------------------------
        Const liMaxPos As Int32 = 7
        On Error GoTo ErrorGetBit
        GetBit = -1
        If piPos < 0 Or piPos > liMaxPos Then
        Else
            Dim vlBits As BitArray = New BitArray(New Byte() {pbtInput})
            If vlBits.Get(piPos) Then
                GetBit = 1
            Else
                GetBit = 0
            End If
        End If
GetBitExit:
        On Error Resume Next
        Exit Function
ErrorGetBit:
        ErrorSave("GetBit")
        Resume Next
    End Function
    ''' <summary>
    ''' Reports through the return value whether piPos was in 0 to 7, and passes the bit out through
    ''' piBit. piBit is untouched when piPos is out of range. The input may exceed 255, but only its
    ''' low eight bits can be read.
    ''' </summary>
    Public Function GetBit(ByVal piInput As Integer, ByVal piPos As Integer, ByRef piBit As Integer) As Boolean
        '----------------------------------------------------------------------------
        '參數說明:
        '  piInput:     需取值的向量
        '  piPos:       顯示piPos位
        '----------------------------------------------------------------------------
        On Error GoTo ErrorGetBit
        GetBit = False
        If piPos < 0 Or piPos > 7 Then
        Else
            ' Dividing by 2^piPos and truncating shifts the wanted bit to the bottom, and Mod 2
            ' isolates it. For 300 (256+32+8+4) and piPos 3, 300/8 = 37.5, Int gives 37, and 37
            ' Mod 2 = 1. For negative input, Mod keeps the sign, so piBit can be -1.
            piBit = Int(piInput / (2 ^ piPos)) Mod 2
            GetBit = True
        End If
GetBitExit:
        On Error Resume Next
        Exit Function
ErrorGetBit:
        ErrorProc("GetBit")
        Resume Next
    End Function
#End Region
#Region "SplitEx"
    ''' <summary>
    ''' Splits text on Delimiter with three extras. Delimiters between paired GroupChar marks are
    ''' kept inside the field. Escape immediately before a delimiter stops the split there. Runs of
    ''' delimiters can be collapsed. Protected delimiters are first swapped for characters not found
    ''' in the text, the text is split, and then the swaps are undone. Example: a,"b,c",d with
    ''' Delimiter "," and GroupChar """" gives a / "b,c" / d. With DeleteGroupCharacters the middle
    ''' field becomes b,c.
    ''' </summary>
    Public Function SplitEx(ByVal InString As String, ByVal Delimiter As String, Optional ByVal GroupChar As String = Nothing, Optional ByVal IgnoreConsecutiveDelimiters As Boolean = False,
         Optional ByVal Escape As String = Nothing, Optional ByVal RemoveEscape As Boolean = True, Optional ByVal DeleteGroupCharacters As Boolean = False) As String()
        Dim ReturnValue(-1) As String                           ' Holds into which the array is placed.
        Dim Out1 As Byte                                ' Temporary storage for character.
        Dim Out2 As String                              ' Temporary storage for character.
        Dim I As Long                                   ' Counter.
        Dim NewString As String                         ' Cache for speed.
        Dim SearchPosition As Long                      ' Holds into which position a delimiter was found.
        Dim InGroupChar As Boolean                      ' Holds delimiter-character-mode state.
        Dim GotOut1 As Boolean                          ' Holds No-delimiter-character-found state.
        Dim Elements As Long                            ' Holds the number of elements before array resize.
        Dim EscapeCharacter As String = ""              ' Character to replace the Escape Escape character to.

        On Error Resume Next
        ' Comparing a String with Nothing is also true for "", so empty input returns a
        ' zero-length array.
        If InString = Nothing Then                        ' Ignore Null.
            Return ReturnValue
        End If
        ' An empty delimiter gives Split's result: a single element holding the whole input.
        If Len(Delimiter) = 0 Then               ' If delimiter is null string.
            Return Split(InString, "")              ' Use default Split (returns the whole string).
        End If
        '-Step 1: Get a delimiter character which is not part of the string
        NewString = InString
        ' Character codes from 1 upward are tried until one differs from Delimiter and does not
        ' occur anywhere in the input, so it can stand in for protected delimiters.
        I = 1
        GotOut1 = False
        Do While Not GotOut1                                            ' Look for a character not in the Expression
            If StrComp(Chr(I), Delimiter, CompareMethod.Binary) <> 0 Then
                SearchPosition = InStr(1, NewString, Chr(I), CompareMethod.Binary)
                If SearchPosition = 0 Then  ' Character is not in Expression.
                    Out2 = Chr(I)
                    GotOut1 = True
                End If
            End If
            I = I + 1
        Loop
        Out2 = Chr(I)                    ' Character to carry Out1 around in our loop.
        I = I + 1
        GotOut1 = False
        '-Step 2: Get character string to replace Escape Escape 
        If Escape <> Nothing Then
            Do While Not GotOut1                                            ' Look for a character not in the Expression
                If StrComp(Chr(I), Escape, CompareMethod.Text) <> 0 Then
                    SearchPosition = InStr(1, NewString, Chr(I), CompareMethod.Binary)
                    If SearchPosition = 0 Then  ' Character is not in Expression.
                        EscapeCharacter = Chr(I)
                        GotOut1 = True
                    End If
                End If
                I = I + 1
            Loop
        End If
        '-Step 3: Replace "Escape & Delimiter" characters with "EscapeCharacter"
        If Escape <> Nothing Then
            ' Escaped delimiters are hidden before splitting. With Escape "\", a\,b,c gives a,b /
            ' c when RemoveEscape is True, and a\,b / c when it is False.
            NewString = Replace(NewString, Escape & Delimiter, EscapeCharacter, , , CompareMethod.Text)
        End If

        '-Step 4: Remove consecutive delimiters
        If IgnoreConsecutiveDelimiters = True Then                          ' Ignore Consecutive Delimiters.
            ' The replacement repeats until no doubled delimiter remains, so "a,,,b" becomes
            ' "a,b". This runs before grouping, so doubled delimiters inside groups are collapsed
            ' too.
            I = InStr(1, NewString, Delimiter & Delimiter, CompareMethod.Binary)
            Do While I                                                      ' Zap Out2 (the Delimiter Replacement) and the Expression.
                NewString = Replace(NewString, Delimiter & Delimiter, Delimiter, , , CompareMethod.Text)
                I = InStr(1, NewString, Delimiter & Delimiter, CompareMethod.Binary)
            Loop
        End If
        '-Step 5:
        If Len(GroupChar) > 0 Then                                         ' If there are delimiter characters defined.
            ' Each GroupChar occurrence flips InGroupChar. Any delimiter character seen while the
            ' flag is on is overwritten in place by Out2, so Split does not break there.
            For I = 1 To Len(NewString)                                     ' Loop through the length of the string.
                ' If we find a GroupChar, turn InGroupChar On/Off
                If Mid(NewString, I, Len(GroupChar)) = GroupChar Then
                    InGroupChar = Not (InGroupChar)
                End If

                ' If we find the Delimiter, and are in Grouping, Replace it.
                If Mid(NewString, I, 1) = Delimiter Then
                    If InGroupChar Then                            '  Replace it.
                        Mid(NewString, I, 1) = Out2
                    End If
                End If
            Next I
        End If
        ' Only the delimiters that are still visible split the text. The loop below restores the
        ' hidden ones in every field.
        ReturnValue = Split(NewString, Delimiter)                       ' Get the return value array.

        For I = LBound(ReturnValue) To UBound(ReturnValue)              ' Loop through return value.
            ReturnValue(I) = Replace(ReturnValue(I), Out2, Delimiter)   ' Replace Out2 with Delimiter.
            If DeleteGroupCharacters Then
                ' Replacing with Nothing removes every GroupChar from the field.
                ReturnValue(I) = Replace(ReturnValue(I), GroupChar, Nothing)    ' Remove GroupChars from field
            End If

            If EscapeCharacter <> Nothing Then
                If RemoveEscape = True Then
                    ReturnValue(I) = Replace(ReturnValue(I), EscapeCharacter, Delimiter)   ' Replace EscapeCharacter with Delimiter.
                Else
                    ReturnValue(I) = Replace(ReturnValue(I), EscapeCharacter, Escape & Delimiter)   ' Replace EscapeCharacter with Escape+Delimiter.
                End If
            End If
        Next I
        Return ReturnValue
    End Function

#End Region


#Region "將HTML檔轉為虛擬FS使用"
    ''' <summary>
    ''' Copies a file read in the system ANSI code page to a UTF-8 file line by line. A meta charset
    ''' tag is inserted right after the head line. The output file is created or truncated before
    ''' the input is checked, so a missing input leaves that output in place and returns False.
    ''' </summary>
    Public Function ConvUTF8Html(ByVal psAnsiFile As String, ByVal psUTF8File As String) As Boolean
        On Error GoTo ErrorConvUTF8Html
        Dim vlLine As String
        Dim vlsr As StreamReader
        Dim vlsw As StreamWriter

        ConvUTF8Html = False
        vlsw = New StreamWriter(psUTF8File, False, System.Text.Encoding.UTF8)
        If Not FileExists(psAnsiFile) Then vlsw.Close() : Exit Function
        vlsr = New StreamReader(psAnsiFile, System.Text.Encoding.Default)
        While vlsr.EndOfStream = False
            vlLine = vlsr.ReadLine()
            vlsw.WriteLine(vlLine)
            ' Option Compare Text makes this match "<head>" as well. A line with extra spaces or
            ' attributes does not match, so the tag is not added for it.
            If vlLine = "<HEAD>" Then
                vlsw.WriteLine("<meta charset=" & QuotStr("utf-8", False) & ">")
            End If
        End While

        vlsr.Close()
        vlsw.Close()
        ConvUTF8Html = True
ConvUTF8HtmlExit:
        On Error Resume Next
        Exit Function

ErrorConvUTF8Html:
        ErrorSave("ConvUTF8Html")
        Resume Next
    End Function
#End Region

#Region "傳檔到FTP"
    ''' <summary>
    ''' Uploads one file through WinINet in a fixed order: open a direct session, connect to the FTP
    ''' service on the default port, change to psDir, then put the file in binary mode. Each failed
    ''' step jumps to the exit with a message. Both handles are closed on the way out. Success also
    ''' requires the server's last reply to contain 226.
    ''' </summary>
    Public Function SendFTP(ByVal psHost As String, ByVal psUser As String, ByVal psPWD As String, ByVal psDir As String, ByVal psFile As String, ByRef psErrMsg As String, Optional ByVal psRemoteFile As String = "") As Boolean
        On Error GoTo ErrorSend
        Dim vlErrMsg As String = ""
        Dim vlRet As Boolean = False
        Dim vlhOpen, vlhConn As Long
        Dim vlPort As Integer
        Dim vlSetPath, vlRC As Boolean
        Dim vlPutRet As Integer
        Dim vlRemoteFileName As String
        Dim vlLastErrorCode As Int32
        Dim vlLastError As String
        Dim vlLastErrorLen As Int32

        vlhOpen = InternetOpen("WININET", INTERNET_OPEN_TYPE_DIRECT, vbNullString, vbNullString, 0)
        If vlhOpen = 0 Then
            vlErrMsg = _T("無法開啟連線")
            GoTo SendFTP_exit
        End If
        vlPort = INTERNET_DEFAULT_FTP_PORT
        vlhConn = InternetConnect(vlhOpen, psHost, vlPort, psUser, psPWD, INTERNET_SERVICE_FTP, 0, 0)
        If vlhConn = 0 Then
            vlErrMsg = _T("無法登入FTP") & ":" & psHost & "/" & psUser
            GoTo SendFTP_exit
        End If
        vlSetPath = FtpSetCurrentDirectory(vlhConn, psDir)
        If vlSetPath = 0 Then
            vlErrMsg = _T("無法移到上傳文件夾") & ":" & psDir
            GoTo SendFTP_exit
        End If
        ' The local file is checked only after the login and the directory change have succeeded.
        If Not FileExists(psFile) Then
            vlErrMsg = _T("檔案找不到") & ":" & psFile
            GoTo SendFTP_exit
        End If

        If psRemoteFile = "" Then
            vlRemoteFileName = GetFileName(psFile)
        Else
            vlRemoteFileName = psRemoteFile
        End If
        vlPutRet = FtpPutFile(vlhConn, psFile, vlRemoteFileName, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        vlLastErrorCode = 0
        vlLastError = ""
        vlLastErrorLen = 0
        ' The first call only reports the length of the server's last reply in vlLastErrorLen. The
        ' string is then sized to that length, and the second call fills it.
        InternetGetLastResponseInfo(vlLastErrorCode, vlLastError, vlLastErrorLen)
        vlLastError = New String(Chr(0), vlLastErrorLen)
        InternetGetLastResponseInfo(vlLastErrorCode, vlLastError, vlLastErrorLen)
        ' 226 is the FTP reply code for a completed transfer. A reply without it turns the upload
        ' into a failure even if FtpPutFile reported success.
        If InStr(vlLastError, "226") < 1 Then
            vlPutRet = False  '目的:編成錯誤
        End If

        If vlPutRet = 0 Then
            vlErrMsg = _T("上傳失敗") & ":" & vlPutRet
            GoTo SendFTP_exit
        End If
        vlRet = True
SendFTP_exit:
        On Error Resume Next
        ' psErrMsg is written only when a message exists, so a caller reusing a variable should
        ' clear it before the call.
        If vlErrMsg <> "" Then psErrMsg = vlErrMsg
        InternetCloseHandle(vlhConn)
        InternetCloseHandle(vlhOpen)
        Return vlRet
ErrorSend:
        ErrorProc("SendFTP")
        Resume Next
    End Function
#End Region

#Region "過濾特殊字元"
    ''' <summary>
    ''' Removes #, |, ;, CR and LF and keeps every other character in order. Example: "a#b|c;d"
    ''' followed by CRLF becomes "abcd".
    ''' </summary>
    Public Function FixStr(ByVal psText As String) As String
        On Error GoTo ErrorFixStr
        FixStr = psText

        Dim vlChar As Char                               '20181211
        Dim vlnewString As New Text.StringBuilder
        For Each vlChar In psText
            If vlChar = "#" Then Continue For
            If vlChar = "|" Then Continue For
            If vlChar = ";" Then Continue For
            If vlChar = Chr(13) Then Continue For
            If vlChar = Chr(10) Then Continue For
            vlnewString.Append(vlChar)
        Next
        FixStr = vlnewString.ToString
FixStr_exit:
        On Error Resume Next
        Exit Function
ErrorFixStr:
        ErrorSave("FixStr")
        Resume Next
    End Function
#End Region

#Region "RoundFS 根據 gAmtFmt，決定四捨五入到小數位數"
    ''' <summary>
    ''' Rounds to the number of decimals implied by gAmtFmt, matched case-insensitively under Option
    ''' Compare Text. Math.Round on Decimal rounds halves to even, so with "#,##0" 2.5 gives 2 and
    ''' 3.5 gives 4.
    ''' </summary>
    Public Function RoundFS(ByVal pdValue As Decimal) As Decimal
        '參考 bmBase.gAmtFmt
        On Error GoTo ErrorHandler
        RoundFS = 0
        Select Case gAmtFmt
            Case "#,##0"
                RoundFS = Math.Round(pdValue)
            Case "#,##0.0"
                RoundFS = Math.Round(pdValue, 1)
            Case "#,##0.00"
                RoundFS = Math.Round(pdValue, 2)
            Case "General Number"
                '最多到小數1位
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                Else
                    RoundFS = Math.Round(pdValue, 1)
                End If
            Case Else
                '最多到小數1位
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                Else
                    RoundFS = Math.Round(pdValue, 1)
                End If
        End Select

ErrorHandler:
    End Function
#End Region

#Region "Socket"

    ''' <summary>
    ''' Connects the given TcpClient within piTimeOut seconds, default 5, which is 5000 ms. The same
    ''' value becomes the send and receive timeouts. A blank host or port returns False before any
    ''' attempt. On a timeout, or when the connection did not succeed, the caller's client is
    ''' closed, so a retry needs a new TcpClient. psMsg is left unchanged on success.
    ''' </summary>
    Public Function SockConnect(ByVal pSock As System.Net.Sockets.TcpClient, ByVal psHost As String, ByVal psPort As String, ByRef psMsg As String, Optional ByVal piTimeOut As Integer = 5) As Boolean
        'Client連線到Server
        '參數:
        '  pSock: Socket
        '  psHost: IP位址
        '  psPort: 連接埠
        On Error GoTo ErrorSockConnect
        SockConnect = False

        Dim vlMsg As String = ""
        Dim vlWaitResult As Boolean

        If psHost = "" Then
            vlMsg = _T("未設定遠端伺服器IP位址")
            WriteLog(vlMsg)
            psMsg = vlMsg
            Exit Function
        End If
        If psPort = "" Then
            vlMsg = _T("未設定遠端伺服器連接埠")
            WriteLog(vlMsg)
            psMsg = vlMsg
            Exit Function
        End If
        '處理連線逾時
        With pSock
            .ReceiveTimeout = piTimeOut * 1000
            .SendTimeout = piTimeOut * 1000
            ' Val reads the leading number of the port text, so "8080" gives 8080.
            Dim myResult As Object = pSock.BeginConnect(psHost, Val(psPort), Nothing, Nothing)
            ' The wait is limited, unlike a plain Connect. An unreachable host therefore returns
            ' after piTimeOut seconds.
            vlWaitResult = myResult.AsyncWaitHandle.WaitOne(piTimeOut * 1000, True)
            If Not vlWaitResult Then
                pSock.Close()
                pSock = Nothing
                psMsg = "Wait Fail."
                Exit Function
            End If
            If Not pSock.Connected Then
                pSock.Close()
                pSock = Nothing
                psMsg = "Not Connected."
                Exit Function
            End If
        End With
        SockConnect = True
SockConnect_exit:
        On Error Resume Next
        Exit Function
ErrorSockConnect:
        ErrorProc("SockConnect")
        Resume Next
    End Function
    ''' <summary>
    ''' Request and reply are framed by a trailing ETX byte (3). The command is sent with ETX
    ''' appended, then chunks are read until one contains ETX, and the bytes before it become
    ''' psReceive. With psUTF8MODE "Y" both directions use UTF-8, otherwise the system ANSI code
    ''' page. A peer closing before ETX returns False. vlMsg records the current stage and is
    ''' appended to the error log name.
    ''' </summary>
    Public Function SockSendRecv(ByRef pSR As System.Net.Sockets.NetworkStream, ByVal psCommand As String, ByRef psReceive As String, Optional ByVal psUTF8MODE As String = "N", Optional ByVal piReadTimeOut As Integer = 30) As Boolean
        'Follow ETX
        On Error GoTo ERR_SUB2
        Dim vlMsg As String = ""
        Dim vlSB() As Byte
        Dim vlBuffer(1024) As Byte

        Dim vlReadByte As Int32 = 0
        Dim vlDataLength As Int32 = 0
        Dim vlETXPos As Int32 = -1

        SockSendRecv = False

        ' Set timeout
        pSR.ReadTimeout = piReadTimeOut * 1000

        Dim vlSend() As Byte
        If psUTF8MODE = "Y" Then
            vlSend = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(psCommand))
        Else
            vlSend = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Default, System.Text.Encoding.Default.GetBytes(psCommand))
        End If

        ' ReDim to the send length gives one extra slot, which receives the ETX. "AB" is sent as
        ' 41 42 03.
        ReDim vlSB(vlSend.Length)
        Buffer.BlockCopy(vlSend, 0, vlSB, 0, vlSend.Length)
        ' Add ETX
        vlSB(vlSend.Length) = 3

        ' Send datas
        vlMsg = "01"
        pSR.Write(vlSB, 0, vlSB.Length)
        ' 
        Do
            Pause(0.1)
            vlMsg = "02"
            ' The read timeout set above applies here. A timeout raises an error and goes to the
            ' handler, where the logged stage is "02".
            vlReadByte = pSR.Read(vlBuffer, 0, vlBuffer.Length)
            If vlReadByte <= 0 Then
                vlMsg = "02.i<=0" : Exit Function
            End If
            vlMsg = "03"
            ' Receive datas
            vlETXPos = Array.IndexOf(vlBuffer, CByte(3))
            vlMsg = "04"
            If vlETXPos >= 0 Then
                vlMsg = "04A"
                If vlDataLength = 0 Then
                    ReDim vlSB(vlETXPos)
                    Buffer.BlockCopy(vlBuffer, 0, vlSB, 0, vlETXPos)
                Else
                    ' Example: a first read of 10 bytes without ETX stores them and sets
                    ' vlDataLength to 10. If the next chunk is "xyz" plus ETX, 3 more bytes are
                    ' copied at offset 10 and 13 bytes are decoded.
                    ReDim Preserve vlSB(vlDataLength + vlETXPos)
                    Buffer.BlockCopy(vlBuffer, 0, vlSB, vlDataLength, vlETXPos)
                End If
                If psUTF8MODE = "Y" Then
                    psReceive = System.Text.Encoding.UTF8.GetString(vlSB, 0, vlDataLength + vlETXPos)   '20201102
                Else
                    psReceive = System.Text.Encoding.Default.GetString(vlSB, 0, vlDataLength + vlETXPos)   '20201102
                End If
                Exit Do
            Else
                vlMsg = "04B"
                If vlDataLength = 0 Then
                    ReDim vlSB(vlReadByte)
                    Buffer.BlockCopy(vlBuffer, 0, vlSB, 0, vlReadByte)
                Else
                    ReDim Preserve vlSB(vlDataLength + vlReadByte)
                    Buffer.BlockCopy(vlBuffer, 0, vlSB, vlDataLength, vlReadByte)
                End If
            End If
            vlDataLength += vlReadByte
            vlMsg = "06"
        Loop
        SockSendRecv = True
SockSendRecv_exit:
        On Error Resume Next
        Exit Function
ERR_SUB2:
        ErrorSave("SockSendRecv" & vlMsg)
        Resume SockSendRecv_exit
    End Function
    ''' <summary>
    ''' Sends the command with the same ETX framing and encoding choice as SockSendRecv but does not
    ''' wait for any reply.
    ''' </summary>
    Public Function SockSendData(ByRef pSR As System.Net.Sockets.NetworkStream, ByVal psCommand As String, Optional ByVal psUTF8MODE As String = "N") As Boolean
        'Follow ETX
        On Error GoTo ERR_SUB2
        Dim vlSB() As Byte
        SockSendData = False

        Dim vlSend2() As Byte
        Dim vlSend() As Byte
        If psUTF8MODE = "Y" Then
            vlSend = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.UTF8, System.Text.Encoding.Default.GetBytes(psCommand))
        Else
            vlSend = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Default, System.Text.Encoding.Default.GetBytes(psCommand))
        End If
        ReDim vlSB(vlSend.Length)
        Buffer.BlockCopy(vlSend, 0, vlSB, 0, vlSend.Length)
        ' Add ETX
        vlSB(vlSend.Length) = 3

        ' Send datas
        pSR.Write(vlSB, 0, vlSB.Length)
        SockSendData = True
SockSendData_exit:
        On Error Resume Next
        Exit Function
ERR_SUB2:
        ErrorSave("SockSendData")
        Resume Next
    End Function
#End Region

    '----------------------------------------------------------------------------
    '正確性:test
    '----------------------------------------------------------------------------
#Region "匯出Registry GetCurrentKeyToFile"
    ''' <summary>
    ''' Writes every value under HKCU\Software\VB and VBA Program Settings, the store used by
    ''' SaveSetting, to a file in the system ANSI code page. Each value becomes a line of the form
    ''' application,section,name,value. Values stored directly under an application key are not
    ''' visited, only those one section below. The file is truncated first.
    ''' </summary>
    Public Function GetCurrentKeyToFile(ByVal pvFileName As String) As Boolean
        On Error GoTo bmRegistry_GetCurrentKeyToFile_Error
        GetCurrentKeyToFile = False
        Dim strLine As String
        Dim writer As New System.IO.StreamWriter(pvFileName, False, System.Text.Encoding.Default)
        Dim rk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\", False)
        Dim rkChild As Microsoft.Win32.RegistryKey
        Dim rkName As Microsoft.Win32.RegistryKey
        Dim valueName As String()
        Dim keyName As String()

        For Each s As String In rk.GetSubKeyNames
            ' Under Option Compare Text this also skips the key when its name differs only in
            ' letter case.
            If s <> "ID_KIT" Then
                rkChild = rk.OpenSubKey(s)

                keyName = rkChild.GetSubKeyNames
                For Each sk As String In keyName
                    rkName = rkChild.OpenSubKey(sk)
                    valueName = rkName.GetValueNames()
                    For Each sv As String In valueName
                        strLine = s & "," & sk & "," & sv & "," & rkName.GetValue(sv)
                        writer.WriteLine(strLine)
                    Next
                Next
            End If

        Next
        GetCurrentKeyToFile = True
bmRegistry_GetCurrentKeyToFile_Exit:
        On Error Resume Next
        writer.Close()
        Exit Function

bmRegistry_GetCurrentKeyToFile_Error:
        ErrorSave("bmRegistry_GetCurrentKeyToFile")
        Resume Next
    End Function
#End Region

    '正確性:yes
    '----------------------------------------------------------------------------
#Region "檢查是否IDE環境"
    Public Function CheckIDE() As Boolean
        On Error GoTo ErrorCheckIDE
        CheckIDE = False
        ' True whenever a debugger is attached, whether or not the program was started from the
        ' IDE.
        If System.Diagnostics.Debugger.IsAttached = True Then CheckIDE = True
CheckIDE_exit:
        On Error Resume Next
        Exit Function
ErrorCheckIDE:
        ErrorProc("CheckIDE")
        Resume Next
    End Function
#End Region

    '特殊處理
    '----------------------------------------------------------------------------
#Region "控制項閃爍"
    ''' <summary>
    ''' Alternates the control between white and red pFlashCount times, with 0.2 s per colour, then
    ''' restores the original colour. The default 3 takes about 1.2 s of UI time. A button drawn
    ''' with FlatStyle.System ignores BackColor, so it is switched to Standard for the flash and
    ''' switched back afterwards.
    ''' </summary>
    Public Sub FlashControl(ByVal obj As Windows.Forms.Control, Optional ByVal pFlashCount As Integer = 3)
        '20211110

        On Error Resume Next
        Dim oldColor As System.Drawing.Color = obj.BackColor
        Dim i As Integer
        Dim OldFlatStyle As Boolean = False

        If TypeOf obj Is Windows.Forms.Button Then
            With CType(obj, Windows.Forms.Button)
                If .FlatStyle = System.Windows.Forms.FlatStyle.System Then
                    .FlatStyle = System.Windows.Forms.FlatStyle.Standard
                    OldFlatStyle = True
                End If
            End With
        End If
        ' Counts below 2 are raised to 2, so the control always flashes at least twice.
        If pFlashCount < 2 Then pFlashCount = 2

        For i = 1 To pFlashCount
            obj.BackColor = Color.White
            Pause(0.2)
            DoEvents()
            obj.BackColor = Color.Red
            Pause(0.2)
            DoEvents()
        Next i

        On Error Resume Next

        obj.BackColor = oldColor
        If OldFlatStyle Then
            CType(obj, Windows.Forms.Button).FlatStyle = System.Windows.Forms.FlatStyle.System
        End If
        Exit Sub
        ErrorSave("FlashControl")
        Resume Next
    End Sub
#End Region

    ''' <summary>
    ''' Shows psMsg on a red label, beeps piCount times, and restores the old background after 0.2
    ''' s. The text stays on the label. DoEvents before the pause lets the red background paint
    ''' first.
    ''' </summary>
    Public Sub DisplblMsg(ByRef pLabel As System.Windows.Forms.Label, ByVal psMsg As String, Optional ByVal piCount As Integer = 0)
        On Error GoTo ErrorDisplblMsg
        Dim oldColor As System.Drawing.Color = pLabel.BackColor
        Dim i As Integer
        pLabel.BackColor = System.Drawing.Color.Red
        pLabel.Text = psMsg
        If piCount > 0 Then
            For i = 1 To piCount
                Beep()
            Next
        End If
        DoEvents()
        Pause(0.2)
        pLabel.BackColor = oldColor
DisplblMsg_exit:
        On Error Resume Next
        Exit Sub
ErrorDisplblMsg:
        ErrorProc("DisplblMsg")
        Resume Next
    End Sub
    ''' <summary>
    ''' Each character becomes " &amp;H" followed by the hex of its Asc code, so "AB" gives "
    ''' &amp;H41 &amp;H42" and "" gives "".
    ''' </summary>
    Public Function StrToHex(ByVal Data As String) As String
        'Purpose : Convert InputByte to HEX message  (for AscStr seek debug)
        'Inputs  : Data - the input string
        'Outputs : Return the converted result

        Dim c As String          '將字串轉為ASC II編碼   
        Dim Result As String = ""
        While Data.Length > 0
            c = Hex(Asc(Data.Substring(0, 1)))
            Data = Data.Substring(1, Data.Length - 1)          '清除暫存
            Result &= " &H" & c
        End While
        StrToHex = Result
    End Function

#Region "ESC-P 函數"
    ''' <summary>
    ''' Opens a raw print job in three steps: open the printer, start a document, start a page. If a
    ''' later step fails, the earlier ones are undone in reverse order and False is returned with
    ''' phPrinter unchanged. On success the caller writes with EscP_Bytes, EscP_Text or EscP_Line
    ''' and must finish with EscP_Close.
    ''' </summary>
    Public Function EscP_Open(ByVal psPrinterName As String, ByRef phPrinter As IntPtr) As Boolean
        On Error GoTo EscP_Open_Error
        'Purpose : 送列印直接命令到打印機適配器
        ' psPrinterName:打印機名稱
        EscP_Open = False
        Dim hPrinter As IntPtr, DocInfo As DOCINFOW

        With DocInfo
            .pDocName = "Esc Print Job"
            ' The RAW data type makes the spooler pass the bytes through unchanged, so ESC/P
            ' control codes reach the printer.
            .pDataType = "RAW"
            .pOutputFile = ""
        End With

        If OpenPrinter(psPrinterName, hPrinter, 0) Then
            If StartDocPrinter(hPrinter, 1, DocInfo) Then
                If Not StartPagePrinter(hPrinter) Then
                    EndDocPrinter(hPrinter)
                    ClosePrinter(hPrinter)
                    GoTo EscP_OpenExit
                End If
            Else
                ClosePrinter(hPrinter)
                GoTo EscP_OpenExit
            End If
        Else
            GoTo EscP_OpenExit
        End If
        ' Ready for the Command
        phPrinter = hPrinter
        EscP_Open = True
EscP_OpenExit:
        On Error Resume Next
        Exit Function
EscP_Open_Error:
        ErrorProc("EscP_Open")
        Resume Next
    End Function


    ''' <summary>
    ''' Ends the page, then the document, then releases the handle, the reverse of the order used in
    ''' EscP_Open.
    ''' </summary>
    Public Sub EscP_Close(ByVal phPrinter As IntPtr)
        On Error GoTo EscP_Close_Error
        EndPagePrinter(phPrinter)
        EndDocPrinter(phPrinter)
        ClosePrinter(phPrinter)

EscP_Close_exit:
        On Error Resume Next
        Exit Sub
EscP_Close_Error:
        ErrorProc("EscP_Close")
        Resume Next
    End Sub


    ''' <summary>
    ''' WritePrinter needs unmanaged memory, so the bytes are copied into a buffer allocated with
    ''' AllocHGlobal, written, and the buffer is freed straight afterwards.
    ''' </summary>
    Public Sub EscP_Bytes(ByVal phPrinter As IntPtr, ByVal pbBytes() As Byte)
        On Error GoTo EscP_Bytes_Error
        Dim pdwWritten As Int32
        Dim piByteCount As Int32
        Dim pPrinterBuf As IntPtr
        Dim pbRet As Boolean

        piByteCount = pbBytes.Length
        pPrinterBuf = System.Runtime.InteropServices.Marshal.AllocHGlobal(piByteCount)

        System.Runtime.InteropServices.Marshal.Copy(pbBytes, 0, pPrinterBuf, pbBytes.Length)

        pbRet = WritePrinter(phPrinter, pPrinterBuf, piByteCount, pdwWritten)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(pPrinterBuf)

        If pbRet = False Then
            System.Runtime.InteropServices.Marshal.GetLastWin32Error()
        End If

EscP_Bytes_exit:
        On Error Resume Next
        Exit Sub
EscP_Bytes_Error:
        ErrorProc("EscP_Bytes")
        Resume Next
    End Sub

    Public Sub EscP_Text(ByVal phPrinter As IntPtr, ByVal psText As String)
        '  Print text to ESC-P
        On Error GoTo EscP_Text_Error
        Dim vbByte() As Byte
        Dim pdwWritten As Int32
        Dim piByteCount As Int32
        Dim pPrinterBuf As IntPtr
        Dim pbRet As Boolean

        ' Text is encoded in the system ANSI code page. No line ending is added here, unlike in
        ' EscP_Line.
        vbByte = System.Text.Encoding.Default.GetBytes(psText)
        piByteCount = vbByte.Length
        pPrinterBuf = System.Runtime.InteropServices.Marshal.AllocHGlobal(piByteCount)

        System.Runtime.InteropServices.Marshal.Copy(vbByte, 0, pPrinterBuf, vbByte.Length)

        pbRet = WritePrinter(phPrinter, pPrinterBuf, piByteCount, pdwWritten)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(pPrinterBuf)

        If pbRet = False Then
            System.Runtime.InteropServices.Marshal.GetLastWin32Error()
        End If

EscP_Text_exit:
        On Error Resume Next
        Exit Sub
EscP_Text_Error:
        ErrorProc("EscP_Text")
        Resume Next
    End Sub


    Public Sub EscP_Line(ByVal phPrinter As IntPtr, ByVal psText As String)
        '  Print text To ESC-P
        On Error GoTo EscP_Line_Error
        Dim vbByte() As Byte
        Dim pdwWritten As Int32
        Dim piByteCount As Int32
        Dim pPrinterBuf As IntPtr
        Dim pbRet As Boolean

        ' CRLF is appended before encoding, so each call prints text followed by carriage return
        ' and line feed.
        vbByte = System.Text.Encoding.Default.GetBytes(psText & vbCrLf)
        piByteCount = vbByte.Length
        pPrinterBuf = System.Runtime.InteropServices.Marshal.AllocHGlobal(piByteCount)

        System.Runtime.InteropServices.Marshal.Copy(vbByte, 0, pPrinterBuf, vbByte.Length)

        pbRet = WritePrinter(phPrinter, pPrinterBuf, piByteCount, pdwWritten)
        System.Runtime.InteropServices.Marshal.FreeHGlobal(pPrinterBuf)

        If pbRet = False Then
            System.Runtime.InteropServices.Marshal.GetLastWin32Error()
        End If

EscP_Line_exit:
        On Error Resume Next
        Exit Sub
EscP_Line_Error:
        ErrorProc("EscP_Line")
        Resume Next
    End Sub
#End Region


#Region "SetForegroundWindow"
    ''' <summary>
    ''' Brings a program's window to the front. The program is looked up first by process name,
    ''' without the extension. Only when no such process exists are all main window titles searched
    ''' for the text, case-insensitively, and the last matching process wins. If the named process
    ''' has no main window, its handle is zero and nothing is brought forward.
    ''' </summary>
    Public Sub ShowProgToFront(ByVal psProgName As String)
        On Error GoTo ErrorShowProgToFront
        Dim vlHandle As Integer = 0
        Dim vyProc() As Diagnostics.Process
        '取視窗的Handle
        vyProc = System.Diagnostics.Process.GetProcessesByName(psProgName)
        If vyProc.Length > 0 Then
            vlHandle = vyProc(0).MainWindowHandle
        Else
            Dim vlProcesses = System.Diagnostics.Process.GetProcesses()
            For Each p As System.Diagnostics.Process In vlProcesses
                If InStr(p.MainWindowTitle, psProgName, CompareMethod.Text) > 0 Then
                    vlHandle = p.MainWindowHandle
                End If
            Next
        End If
        If vlHandle > 0 Then
            SetForegroundWindow(vlHandle)
        End If
ShowProgToFront_exit:
        On Error Resume Next
        Exit Sub
ErrorShowProgToFront:
        ErrorProc("ShowProgToFront")
        Resume Next
    End Sub
#End Region

End Module
