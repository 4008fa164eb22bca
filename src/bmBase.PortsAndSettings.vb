' A grab-bag of shared helpers for the program: serial and parallel port I/O through Win32
' handles, INI-driven startup settings, caption translation, byte-width text padding, quoting for
' SQL and JSON text, and small date utilities. Ports follow a fixed call order: PortOpen hands
' back a handle through its ByRef argument, PortPut and PortRead use that handle, and PortClose
' releases it. InitGlobal should run first, because it sets gINIFile, gLOGFile, gERRFile, LLID,
' gCalendar, gDateSep and gAmtFmt. The getIni/putIni overloads that take no file name, the date
' quoting helpers and _T all read that shared state. Option Compare Text makes every "=" and
' Select Case string comparison in this module case-insensitive, so "com1" matches "COM" and
' "to_date" matches "TO_DATE".
Option Compare Text

Partial Module bmBase
    ''' <summary>
    ''' Unlike Left, a zero or negative length yields "" instead of raising. A length past the end
    ''' returns the whole string, because Mid from position 1 stops at the end. For example,
    ''' LeftFS("cmdOK", 3) gives "cmd", which is how initCaption reads control-name prefixes.
    ''' </summary>
    Public Function LeftFS(ByVal psString As String, ByVal piLen As Integer) As String
        ' On an error, ErrorSave logs it and Resume Next continues at the following statement,
        ' which here is Exit Function. The result is then whatever had been assigned before the
        ' failure.
        On Error GoTo ErrProc
        If piLen <= 0 Then
            LeftFS = ""
            Exit Function
        End If
        LeftFS = Microsoft.VisualBasic.Mid(psString, 1, piLen)
        Exit Function

ErrProc:
        ErrorSave("LeftFS")
        Resume Next
    End Function

    ''' <summary>
    ''' The start position is Len + 1 - piLen. For example, RightFS("ABCDE", 2) starts at 5 + 1 - 2
    ''' = 4 and returns Mid("ABCDE", 4, 2) = "DE". Lengths of zero or less give "", and lengths
    ''' beyond the string give the whole string.
    ''' </summary>
    Public Function RightFS(ByVal psString As String, ByVal piLen As Integer) As String
        On Error GoTo ErrProc
        If piLen <= 0 Then
            RightFS = ""
        ElseIf piLen > Microsoft.VisualBasic.Len(psString) Then
            RightFS = psString
        Else
            RightFS = Microsoft.VisualBasic.Mid(psString, Microsoft.VisualBasic.Len(psString) + 1 - piLen, piLen)
        End If
        Exit Function

ErrProc:
        ErrorSave("RightFS")
        Resume Next
    End Function

    ''' <summary>
    ''' Succeeds only if every step passes; then the open handle is placed in piPtr and True is
    ''' returned. On any failure piPtr stays 0 and the function returns False. The port is opened
    ''' with share mode 0, so no other handle can hold it until PortClose is called with piPtr.
    ''' </summary>
    Public Function PortOpen(ByVal psPort As String, ByRef piPtr As IntPtr, _
            Optional ByVal piBaudRate As Integer = 9600, Optional ByVal piParity As Integer = MADWinParity.PARITY_NONE, _
            Optional ByVal piTimeOut As Integer = 1000, Optional ByVal piDataBits As Integer = 8) As Boolean
        ' Starting at -1, the failure value CreateFile returns, lets the Catch blocks tell whether
        ' a real handle needs closing.
        Dim vHandler As IntPtr = -1
        Dim vdcb As DCB
        Dim pTimeOuts As COMMTIMEOUTS
        psPort = UCase(psPort)
        PortOpen = False
        ' Cleared before anything else so that a caller never receives a stale handle from a
        ' failed open.
        piPtr = 0
        If Microsoft.VisualBasic.Left(psPort, 3) = "COM" Then
            Try
                ' get the current DCB, and adjust a few bits to our liking
                vHandler = CreateFile(psPort, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
                ' When the handle equals -1, the device could not be opened (missing port or
                ' already in use). Throwing sends control to the Catch, which logs and returns
                ' False.
                If vHandler.ToInt32 = -1 Then
                    Throw New CommException("Com Port Open Error!!" & psPort)
                End If

                ' The current DCB is read first so that only baud rate, byte size, parity and stop
                ' bits are overridden; the driver's other settings are kept.
                If GetCommState(vHandler, vdcb) = False Then
                    Throw New CommException("COM Port State Error!!" & psPort)
                End If

                vdcb.BaudRate = piBaudRate
                vdcb.ByteSize = piDataBits
                ' The MADWinParity codes are translated to DCB parity values. Any unrecognised
                ' code falls back to no parity rather than failing.
                Select Case piParity
                    Case MADWinParity.PARITY_NONE
                        vdcb.Parity = NOPARITY
                    Case MADWinParity.PARITY_EVEN
                        vdcb.Parity = EVENPARITY
                    Case MADWinParity.PARITY_ODD
                        vdcb.Parity = ODDPARITY
                    Case Else
                        vdcb.Parity = NOPARITY
                End Select
                vdcb.StopBits = ONESTOPBIT ' 0,1,2 = 1, 1.5, 2

                ' set the new DCB
                If Not SetCommState(vHandler, vdcb) Then
                    Throw New CommException("Unable to reconfigure COM1")
                End If

                If GetCommTimeouts(vHandler, pTimeOuts) = False Then
                    Throw New CommException("Unable to retrieve current time-out settings")
                End If

                ' With the interval timeout and multiplier at 0, a ReadFile waits at most
                ' ReadTotalTimeoutConstant milliseconds in total. For example, piTimeOut = 1000
                ' makes PortRead return within about one second with whatever arrived, possibly
                ' zero bytes. All-zero write values mean writes have no timeout.
                pTimeOuts.ReadIntervalTimeout = 0
                pTimeOuts.ReadTotalTimeoutConstant = piTimeOut
                pTimeOuts.ReadTotalTimeoutMultiplier = 0
                pTimeOuts.WriteTotalTimeoutConstant = 0
                pTimeOuts.WriteTotalTimeoutMultiplier = 0
                ' This failure path closes the handle and returns False directly, without passing
                ' through ErrorSave like the thrown errors do.
                If Not SetCommTimeouts(vHandler, pTimeOuts) Then
                    CloseHandle(vHandler)
                    PortOpen = False
                    Exit Function
                End If
                piPtr = vHandler
                PortOpen = True

            Catch ex As Exception
                ErrorSave("PortOpen")
                If vHandler.ToInt32 <> -1 Then CloseHandle(vHandler)
                PortOpen = False
            End Try
        Else    'LPT
            Try
                vHandler = CreateFile(psPort, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
                If vHandler.ToInt32 = -1 Then
                    Throw New CommException("LPT Port Open Error!!" & psPort)
                End If

                If GetCommTimeouts(vHandler, pTimeOuts) = False Then
                    Throw New CommException("Unable to retrieve current time-out settings")
                End If

                pTimeOuts.ReadIntervalTimeout = 0
                ' The read timeout here is a fixed 1000 ms; the piTimeOut argument is not applied
                ' on this branch.
                pTimeOuts.ReadTotalTimeoutConstant = 1000
                pTimeOuts.ReadTotalTimeoutMultiplier = 0
                pTimeOuts.WriteTotalTimeoutConstant = 0
                pTimeOuts.WriteTotalTimeoutMultiplier = 0
                If Not SetCommTimeouts(vHandler, pTimeOuts) Then
                    CloseHandle(vHandler)
                    PortOpen = False
                    Exit Function
                End If
                piPtr = vHandler
                PortOpen = True

            Catch ex As Exception
                ErrorSave("PortOpen")
                If vHandler.ToInt32 <> -1 Then CloseHandle(vHandler)
                PortOpen = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns CloseHandle's result. On Error Resume Next swallows any exception, leaving False.
    ''' </summary>
    Public Function PortClose(ByVal piHandler As IntPtr) As Boolean
        On Error Resume Next
        PortClose = CloseHandle(piHandler)
    End Function

    ''' <summary>
    ''' The text is converted to bytes with Encoding.Default before writing. The written count in
    ''' Ret is not examined, so True means WriteFile was called without raising, not that every byte
    ''' was confirmed sent.
    ''' </summary>
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal psText As String) As Boolean
        On Error GoTo ErrProc
        Dim Ret As Integer
        PortPut = False
        Dim loaBytes As Byte() = System.Text.Encoding.Default.GetBytes(psText)
        WriteFile(pHandler, loaBytes, loaBytes.Length, Ret, System.IntPtr.Zero)
        PortPut = True

Exit_loop:
        Exit Function
ErrProc:
        ErrorSave("PortPut_String")
        Resume Next
    End Function

    ''' <summary>
    ''' Sends the byte array exactly as given, with no text encoding. Otherwise it behaves like the
    ''' string overload, and Ret is likewise not examined.
    ''' </summary>
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal pArray As Byte()) As Boolean
        On Error GoTo ErrProc
        Dim Ret As Integer
        PortPut = False
        WriteFile(pHandler, pArray, pArray.Length, Ret, System.IntPtr.Zero)
        PortPut = True

Exit_loop:
        Exit Function
ErrProc:
        ErrorSave("PortPut_Byte")
        Resume Next
    End Function

    ''' <summary>
    ''' Blocks for up to the read timeout set in PortOpen. paReadByte must already be allocated with
    ''' at least piReadLen bytes, because Array.Copy writes into it without resizing. piReadLen
    ''' receives the count even when it is 0, and in that case the function returns False and
    ''' paReadByte is untouched.
    ''' </summary>
    Public Function PortRead(ByVal pHandler As IntPtr, ByRef paReadByte As Byte(), Optional ByVal piBufSize As Integer = 1024, _
          Optional ByRef piReadLen As Integer = 0) As Boolean
        On Error GoTo ErrProc
        Dim Result As Integer
        PortRead = False
        Dim BufLen As Integer = piBufSize
        ' VB array bounds are inclusive, so Buf(BufLen - 1) holds exactly BufLen bytes; the
        ' default 1024 gives indices 0 to 1023.
        Dim Buf(BufLen - 1) As Byte
        ReadFile(pHandler, Buf, BufLen, Result, System.IntPtr.Zero)
        piReadLen = Result
        If Result < 1 Then
            Exit Function
        End If
        Array.Copy(Buf, paReadByte, Result)
        PortRead = True
Exit_loop:
        Exit Function
ErrProc:
        ErrorSave("PortRead")
        Resume Next
    End Function

    ''' <summary>
    ''' Same read as the byte overload, but it also logs the byte count and a hex dump. It decodes
    ''' only the first Result bytes with Encoding.Default, so any bytes left over from the buffer
    ''' never reach psReadText.
    ''' </summary>
    Public Function PortRead(ByVal pHandler As IntPtr, ByRef psReadText As String, Optional ByVal piBufSize As Integer = 1024, _
          Optional ByRef piReadLen As Integer = 0) As Boolean
        On Error GoTo ErrProc
        Dim Result As Integer
        PortRead = False
        Dim BufLen As Integer = piBufSize
        Dim Buf(BufLen - 1) As Byte
        ReadFile(pHandler, Buf, BufLen, Result, System.IntPtr.Zero)
        piReadLen = Result
        If Result < 1 Then
            Exit Function
        End If
        WriteLog("BytesRead:" & Result)
        WriteLog("Hex:" & HexDumpA(Buf, 10, " "))
        psReadText = System.Text.Encoding.Default.GetString(Buf, 0, Result)
        PortRead = True
Exit_loop:
        Exit Function
ErrProc:
        ErrorSave("PortRead")
        Resume Next
    End Function

    ''' <summary>
    ''' A missing file produces a translated not-found message box instead of an error; an existing
    ''' file opens in Notepad.
    ''' </summary>
    Public Sub OpenTxtFile(ByVal psFileName As String)
        On Error GoTo ErrProc
        If FileExists(psFileName) = False Then
            Dim loMsg As String = _T("檔案找不到") & ":" & psFileName
            MessageBox.Show(loMsg)
        Else
            ' The file name is wrapped in literal double quotes so that a path containing spaces
            ' reaches Notepad as one argument.
            System.Diagnostics.Process.Start("Notepad.Exe", """" & psFileName & """")
        End If
Exit_loop:
        Exit Sub
ErrProc:
        ErrorProc("OpenTxtFile")
        Resume Next
    End Sub

    '-- For ftp, dir
    Public Function CmdRunRead(ByVal psCmd As String) As String
        On Error GoTo ErrProc

        '透過cmd 取資料
        Dim loProcess As New Process
        ' The command is sent to cmd.exe through its standard input rather than as a command-line
        ' argument. UseShellExecute must be False for the redirection to work. Standard error is
        ' not redirected, so error text is not part of the returned string.
        loProcess.StartInfo.UseShellExecute = False
        loProcess.StartInfo.RedirectStandardInput = True
        loProcess.StartInfo.RedirectStandardOutput = True
        loProcess.StartInfo.FileName = "cmd.exe"
        loProcess.StartInfo.CreateNoWindow = True
        loProcess.Start()
        Dim loStm As System.IO.StreamWriter = loProcess.StandardInput
        loStm.WriteLine(psCmd)
        ' Closing standard input gives cmd end-of-input, so it exits after running the line.
        ' Without that, ReadToEnd would wait indefinitely.
        loStm.Close()
        ' All output is read before WaitForExit, so a full output pipe cannot leave the child
        ' blocked while this thread waits for it to exit.
        Dim loRet As String = loProcess.StandardOutput.ReadToEnd
        loProcess.WaitForExit()
        loProcess.Close()

        Return loRet

Exit_loop:
        Exit Function
ErrProc:
        ErrorProc("CmdRunRead")
        Resume Next
    End Function

    Public Function LoadImageFromFile(ByVal psFileName As String) As Image
        On Error GoTo ErrProc

        'Access the image with file system
        'FileStream, by-pass ImageStream lock
        Dim MyStream As New System.IO.FileStream(psFileName,
        System.IO.FileMode.Open, System.IO.FileAccess.Read)

        'Load this image and use it 
        Dim MyImage As Image
        ' The image reads its stream as long as it lives, so it gets a copy in memory.
        Dim MyMemory As New System.IO.MemoryStream
        MyStream.CopyTo(MyMemory)
        MyMemory.Position = 0
        MyImage = System.Drawing.Image.FromStream(MyMemory)
        ' Closing the file stream is fine at this point, because the image now reads from MyMemory
        ' and no longer holds the file open.
        MyStream.Close()
        Return MyImage

Exit_loop:
        Exit Function
ErrProc:
        ErrorProc("LoadImageFromFile")
        Resume Next
    End Function

    ''' <summary>
    ''' An empty body carrying the error-handling layout this module repeats: On Error GoTo ErrProc,
    ''' an Exit_loop exit, and an ErrProc that logs and resumes.
    ''' </summary>
    Private Sub ProtoSub()
        On Error GoTo ErrProc

Exit_loop:
        Exit Sub
ErrProc:
        ErrorProc("ProtoSub")
        Resume Next
    End Sub

    ''' <summary>
    ''' Always returns False, so callers always take the non-debug path.
    ''' </summary>
    Public Function CheckDebugMode() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Sets the ByRef flag to True and returns the translated "running in IDE" message.
    ''' </summary>
    Private Function TestDebugMode(ByRef b As Boolean) As String
        b = True
        Return _T("在IDE環境執行中")
    End Function

    ''' <summary>
    ''' Rotates a file once it reaches piChkSize kilobytes: the file is renamed to a .bak name,
    ''' built from its base name and extension, in the same folder. For example, piChkSize = 2048
    ''' gives a threshold of 2048 * 1024 = 2,097,152 bytes; a smaller file is left in place.
    ''' </summary>
    Public Sub ClearFile(ByVal psFile As String, Optional ByVal piChkSize As Integer = 1024)
        On Error GoTo ErrProc

        Dim lsNewName As String = GetFileNameNoExt(psFile) & "_" & GetFileExt(psFile) & ".bak"
        lsNewName = GetPath(psFile) & "\" & lsNewName

        Dim pStr As String
        ' With no file there is nothing to rotate, so the routine returns quietly.
        If System.IO.File.Exists(psFile) = False Then
            Exit Sub
        End If

        Dim t As System.IO.FileInfo = New System.IO.FileInfo(psFile)
        Dim fileSize As Long = t.Length
        If fileSize < piChkSize * 1024 Then
            Exit Sub
        End If

        WriteText("ClearFile:" & psFile, "C:\APClient\LogC.txt")

        ' File.Move raises an error when the destination exists, so any previous backup is deleted
        ' first. Only one generation of backup is kept.
        If FileExists(lsNewName) Then
            System.IO.File.Delete(lsNewName)
            DoEvents()
        End If
        System.IO.File.Move(psFile, lsNewName)

Exit_loop:
        Exit Sub
ErrProc:
        ' Errors are written to the same fixed log path used above, through WriteText, rather than
        ' through ErrorProc.
        pStr = "[ClearFile]" & Err.Source & "/" & Err.Erl & vbCrLf
        pStr = pStr & "Err No: " & Err.Number & " => " & Err.Description
        WriteText(pStr, "C:\APClient\LogC.txt")
        Resume Next

    End Sub

    '-- App.path/../Dat/AppName.Ini
    Public Sub InitGlobal(Optional ByVal psIniFile As String = "", Optional ByVal psPath As String = "")
        ' The app name is finally taken from the executing assembly's file name, which overwrites
        ' the process name read on the next line. For example, with App.Path = "C:\AP\Bin", an
        ' assembly named Shop and no arguments, gINIFile becomes "C:\AP\Bin\..\DAT\Shop.INI" and
        ' gLOGFile becomes "C:\AP\Bin\..\LOG\Shop.LOG".
        Dim psInstPath As String = App.Path
        Dim psApp As String = Process.GetCurrentProcess.ProcessName
        Dim AppPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        psApp = System.IO.Path.GetFileNameWithoutExtension(AppPath)
        Dim psIni As String
        If psIniFile = "" Then
            psIni = psApp & ".INI"
        Else
            psIni = psIniFile
        End If

        ' When a folder is supplied, the INI, LOG and ERR files all go directly into it instead of
        ' the sibling DAT and LOG folders.
        If psPath = "" Then
            gINIFile = psInstPath & "\..\DAT\" & psIni
            gLOGFile = psInstPath & "\..\LOG\" & psApp & ".LOG"
            gERRFile = psInstPath & "\..\LOG\" & psApp & ".ERR"
        Else
            gINIFile = psPath & "\" & psIni
            gLOGFile = psPath & "\" & psApp & ".LOG"
            gERRFile = psPath & "\" & psApp & ".ERR"
        End If

        ' Rotation happens before any settings are read, so each run starts with the log under
        ' 2048 KB and the error file under 1024 KB.
        ClearFile(gLOGFile, 2048) 'gLogFile 最大 2*1024 KB
        ClearFile(gERRFile, 1024)
  
        ' This runs before On Error GoTo ErrProc is installed, so errors up to this point
        ' propagate to the caller instead of being logged. LLID must be set before _T is used.
        LLID = getIni("PARAM", "LLID")
        If LLID = "" Then
            Dim currentCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            ' Only the zh-CN culture maps to GB. Every other culture leaves LLID empty, so _T
            ' performs no conversion.
            Select Case currentCulture.Name
                Case "zh-CN"
                    LLID = "GB"
                Case Else
            End Select
        End If

        On Error GoTo ErrProc
        gCustName = getIni("PARAM", "CustName")
        gCorpName = getIni("PARAM", "CorpName")
        gLogoFile = getIni("PARAM", "LogoFile")

        gCalendar = getIni("PARAM", "Calendar")
        gDateSep = getIni("PARAM", "DateSep")
        ' Empty settings fall back to "yyyy/MM/dd" and "/". The replacements turn uppercase YYYY
        ' and DD into the .NET year and day tokens, so "YYYY-MM-DD" becomes "yyyy-MM-dd". MM stays
        ' uppercase because lowercase mm means minutes.
        If gCalendar = "" Then gCalendar = "yyyy/MM/dd"
        If gDateSep = "" Then gDateSep = "/"
        gCalendar = Replace(gCalendar, "YYYY", "yyyy")
        gCalendar = Replace(gCalendar, "DD", "dd")

        gAmtFmt = getIni("PARAM", "AmtFmt")
        ' The default "#,##0" formats 1234567.8 as "1,234,568": thousands separators, rounded to
        ' whole units.
        If gAmtFmt = "" Then gAmtFmt = "#,##0"

Exit_loop:
        Exit Sub
ErrProc:
        ErrorProc("InitGlobal")
        Resume Next
    End Sub

    ''' <summary>
    ''' The three-letter name prefix, compared in lower case, decides how each child control is
    ''' handled. Controls with any other prefix are left unchanged, and their own children are not
    ''' visited.
    ''' </summary>
    Public Sub initCaption(ByRef container As Control, Optional ByVal pbUseCaptionFile As Boolean = False)
        On Error GoTo ErrProc
        container.Text = _T(container.Text)
        Dim ctlControl As Control
        For Each ctlControl In container.Controls
            Dim psCap As String = ""
            Select Case LCase(LeftFS(ctlControl.Name, 3))
                ' Button
                Case "cmd", "btn", "chk"
                    ' Only buttons and check boxes can be overridden from Caption.txt, which is
                    ' read as an INI file keyed by control name in section PARAM. The value "_X_"
                    ' hides the control instead of setting its text.
                    If pbUseCaptionFile Then
                        psCap = getIni(App.Path & "\Caption.txt", "PARAM", ctlControl.Name)
                    End If
                    If psCap = "" Then
                        psCap = _T(ctlControl.Text)
                        If psCap <> "" Then ctlControl.Text = psCap
                    ElseIf psCap = "_X_" Then
                        ctlControl.Visible = False
                    Else
                        ctlControl.Text = psCap
                    End If

                Case "lbl", "txt"
                    psCap = _T(ctlControl.Text)
                    If psCap <> "" Then ctlControl.Text = psCap

                ' Panels and tab controls have no caption of their own here; their children are
                ' processed recursively with the same Caption.txt setting.
                Case "pnl"
                    initCaption(ctlControl, pbUseCaptionFile)

                Case "tab"
                    initCaption(ctlControl, pbUseCaptionFile)

                ' Tab pages and group boxes get their own text translated and are then recursed
                ' into.
                Case "pag", "gbx"
                    psCap = _T(ctlControl.Text)
                    If psCap <> "" Then ctlControl.Text = psCap
                    initCaption(ctlControl, pbUseCaptionFile)
                Case Else   ' others

            End Select

        Next

Exit_loop:
        Exit Sub
ErrProc:
        ErrorSave("initCaption")
        Resume Next
    End Sub

    ''' <summary>
    ''' Every "%%" is first replaced with psParam1, so _T("File %% missing", "a.txt") gives "File
    ''' a.txt missing", and the default "" simply removes placeholders. When LLID is GB, the text is
    ''' then converted to Simplified Chinese; otherwise it comes back unchanged.
    ''' </summary>
    Public Function _T(ByVal psMsg As String, Optional ByVal psParam1 As String = "") As String
        psMsg = Replace(psMsg, "%%", psParam1)
        If LLID.ToUpper = "GB" Then psMsg = StrConv(psMsg, VbStrConv.SimplifiedChinese, 2052)
        Return psMsg
    End Function

    Public Function AppPath() As String
        Return Application.StartupPath
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return My.Computer.FileSystem.FileExists(psFile)
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(psDir)
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is Object. The extension is cut from the bare
    ''' name: "C:\d\a.b.txt" has Name "a.b.txt" and Extension ".txt", giving "a.b". An empty path
    ''' returns "" before FileInfo is built.
    ''' </summary>
    Public Function GetFileNameNoExt(ByVal psFileName As String)
        If psFileName = "" Then
            Return ""
        End If
        Dim f As New System.IO.FileInfo(psFileName)
        ' 取得副檔名
        Dim psExt As String = f.Extension
        ' 主檔名=檔名去掉副檔名
        Dim psName As String = f.Name
        Return Mid(psName, 1, psName.Length - psExt.Length)
    End Function

    ''' <summary>
    ''' The two-string overload means (section, key) and reads gINIFile. The one-string overload
    ''' reads the key from section PARAM.
    ''' </summary>
    Public Function getIni(ByVal psSection As String, ByVal psKey As String) As String
        Return getIni(gINIFile, psSection, psKey)
    End Function

    Public Function getIni(ByVal psKey As String) As String
        Return getIni(gINIFile, "PARAM", psKey)
    End Function

    ''' <summary>
    ''' Uses a 1024-character buffer, so longer values come back cut short. A missing file, section
    ''' or key yields "" through the empty default, and errors are suppressed.
    ''' </summary>
    Public Function getIni(ByVal psIniFile As String, ByVal psSection As String, ByVal psKey As String) As String
        On Error Resume Next
        Dim retVal As New System.Text.StringBuilder(1024)
        GetPrivateProfileString(psSection, psKey, "", retVal, 1024, psIniFile)
        Return retVal.ToString()
    End Function

    Public Function getIniDef(ByVal Key As String, Optional ByVal DefValue As String = "") As String
        Return getIniDef(gINIFile, "PARAM", Key, DefValue)
    End Function

    Public Function getIniDef(ByVal Section As String, ByVal Key As String, Optional ByVal DefValue As String = "") As String
        Return getIniDef(gINIFile, Section, Key, DefValue)
    End Function

    ''' <summary>
    ''' An empty stored value is treated the same as a missing one, so DefValue is returned in both
    ''' cases. With no DefValue the result is "".
    ''' </summary>
    Public Function getIniDef(ByVal IniFile As String, ByVal Section As String, ByVal Key As String, _
            Optional ByVal DefValue As String = "") As String
        On Error Resume Next
        Dim retVal As New System.Text.StringBuilder(1024)
        GetPrivateProfileString(Section, Key, "", retVal, 1024, IniFile)
        If DefValue <> "" And retVal.ToString = "" Then Return DefValue
        Return retVal.ToString()
    End Function

    ''' <summary>
    ''' The value is always the last argument. Note that putIni(a, b) means key and value in PARAM,
    ''' whereas getIni(a, b) means section and key. WritePrivateProfileString creates the file,
    ''' section or key if absent.
    ''' </summary>
    Public Sub putIni(ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        WritePrivateProfileString(psSection, psKey, psValue, gINIFile)
    End Sub

    Public Sub putIni(ByVal psKey As String, ByVal psValue As String)
        WritePrivateProfileString("PARAM", psKey, psValue, gINIFile)
    End Sub

    Public Sub putIni(ByVal psInifile As String, ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        WritePrivateProfileString(psSection, psKey, psValue, psInifile)
    End Sub

    ''' <summary>
    ''' An empty path returns 0 before GetFileInfo is called. Otherwise the FileInfo overload does
    ''' the work.
    ''' </summary>
    Public Function FileSize(ByVal psFile As String) As Long
        If psFile = "" Then
            Return 0
        End If
        Dim objCalcFile As System.IO.FileInfo
        objCalcFile = My.Computer.FileSystem.GetFileInfo(psFile)

        Return FileSize(objCalcFile)
    End Function

    ''' <summary>
    ''' The size is counted in units of 1000 bytes and truncated: 2,500 bytes gives Int(2.5) = 2. A
    ''' missing file gives 0.
    ''' </summary>
    Public Function FileSize(ByVal pFile As System.IO.FileInfo) As Long
        Dim lngSize As Long
        If pFile.Exists = False Then
            lngSize = 0
        Else
            lngSize = Int(pFile.Length / 1000)
        End If
        Return lngSize
    End Function

    ''' <summary>
    ''' "Right" means right-aligned, so padding goes on the left: FixLenRight("12", 5) gives "
    ''' 12", FixLenRightWith0("12", 5) gives "00012", and FixLenLeft pads on the right instead.
    ''' </summary>
    Public Function FixLenRight(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen)
    End Function

    Public Function FixLenRightWith0(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, True, "0")
    End Function

    Public Function FixLenLeft(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, False)
    End Function

    ''' <summary>
    ''' Width is measured with LenB, in bytes. The spare space is split with the smaller half on the
    ''' left: "AB" at width 7 gives spaceLen 5, left Int(2.5) = 2, right 3, so "  AB   ". Text wider
    ''' than piLen is handed to CutField instead.
    ''' </summary>
    Public Function FixLenCenter(ByVal psText As String, ByVal piLen As Integer) As String
        On Error GoTo ErrProc
        '呼叫字串置中方法
        Dim s As String = ""
        Dim piTextLen As Integer = LenB(psText)
        '若總長度小於原字母則呼叫字串切割函式
        If piLen < piTextLen Then
            s = CutField(psText, 1, piLen)
        Else
            Dim piSpaceLen As Integer = piLen - piTextLen
            Dim piLen1 As Integer = Int(piSpaceLen / 2)
            s = Microsoft.VisualBasic.Space(piLen1) & psText & Space(piSpaceLen - piLen1)
        End If
Exit_loop:
        Return s
ErrProc:
        ErrorProc("FixLenCenter")
        Resume Next
    End Function

    Private Function FixLenString(ByVal psText As String, ByVal piLen As Integer, Optional ByVal pbRight As Boolean = True, Optional ByVal psChar As String = " ") As String
        '呼叫字串靠右方法
        Dim s As String
        If psText = "" Then
            ' Empty text returns piLen copies of the fill character.
            s = New String(CChar(psChar), piLen)
            Return s
        End If
        ' Width is the byte count of the text in Encoding.Default, not the character count. A
        ' character that code page stores in two bytes therefore takes two columns.
        Dim byteText As Byte() = System.Text.Encoding.Unicode.GetBytes(psText)
        Dim byteConvert As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, byteText)
        '字串靠右固定長度加空白
        Dim piLen1 As Integer = byteConvert.Length
        If piLen1 <= piLen Then
            Dim piSpaceLen As Integer = piLen - piLen1
            Dim ss As String = New String(CChar(psChar), piSpaceLen)
            If pbRight = True Then
                s = ss & psText
            Else
                s = psText & ss
            End If
        Else
            ' Overlong text is cut to its first piLen bytes in Encoding.Default and then decoded
            ' back into a string.
            ReDim Preserve byteConvert(piLen - 1)
            byteText = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, byteConvert)
            s = System.Text.Encoding.Unicode.GetString(byteText)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Returns the byte length in Encoding.Default, the same measure used by FixLenString and
    ''' FixLenCenter. For example, "AB" gives 2.
    ''' </summary>
    Public Function LenB(ByVal psText As String) As Integer
        If psText = "" Then Return 0
        Dim byteText As Byte() = System.Text.Encoding.Unicode.GetBytes(psText)
        Return System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, byteText).Length
    End Function

    ''' <summary>
    ''' Empty input stays empty instead of becoming a bare separator. The separator is added only if
    ''' the last character is not already psChar, so "C:\x" becomes "C:\x\" and "C:\x\" is
    ''' unchanged.
    ''' </summary>
    Public Function AddBackslash(ByVal psPath As String, Optional ByVal psChar As String = "\") As String
        If psPath = "" Then Return ""
        If Microsoft.VisualBasic.Right(psPath, 1) = psChar Then
            AddBackslash = psPath
        Else
            AddBackslash = psPath & psChar
        End If
    End Function

    ''' <summary>
    ''' Text that is not a date returns Nothing, which for Date is the minimum date value. Both
    ''' IsDate and Date.Parse follow the current culture.
    ''' </summary>
    Public Function CVDate(ByVal psDate As String) As Date
        If (Not IsDate(psDate)) Then Return Nothing
        Return Date.Parse(psDate)
    End Function

    Public Function CWeekDay(ByVal psDate As String) As String
        If (Not IsDate(psDate)) Then Return ""
        Dim psWeekDay As String = ""
        ' With Monday as the first day, Weekday returns 1 for Monday through 7 for Sunday. Each
        ' value maps to its Chinese day numeral, passed through _T.
        Select Case Weekday(CVDate(psDate), FirstDayOfWeek.Monday)
            Case 1
                psWeekDay = _T("一")
            Case 2
                psWeekDay = _T("二")
            Case 3
                psWeekDay = _T("三")
            Case 4
                psWeekDay = _T("四")
            Case 5
                psWeekDay = _T("五")
            Case 6
                psWeekDay = _T("六")
            Case 7
                psWeekDay = _T("日")
        End Select
        Return psWeekDay
    End Function

    Public Function LastMonthBeginDate() As Date
        ' AddMonths clamps the day to the end of a shorter month, but the result is then rebuilt
        ' as day 1, so any day of the current month works. In January it yields the first of
        ' December of the previous year.
        Dim vDate As Date = Today.AddMonths(-1)
        Return New Date(vDate.Year, vDate.Month, 1)
    End Function

    Public Function LastMonthEndDate() As Date
        ' The first day of the current month minus one day gives the previous month's last day,
        ' including 29 February in leap years.
        Dim vDate As Date = New Date(Today.Year, Today.Month, 1)
        Return vDate.AddDays(-1)
    End Function

    Public Sub Pause(ByVal seconds As Single)
        ' Seconds are converted to whole milliseconds, so 1.5 gives 1500 ms. The calling thread is
        ' blocked for the whole pause.
        System.Threading.Thread.Sleep(seconds * 1000)
    End Sub

    ''' <summary>
    ''' By default the text is wrapped in single quotes as a SQL literal, with embedded single
    ''' quotes doubled: O'Neil becomes 'O''Neil'. With pbDoubleQuot, double quotes are used and
    ''' doubled instead. Leading and trailing spaces are trimmed in both forms.
    ''' </summary>
    Public Function QuotStr(ByVal pvStr As String, Optional ByVal pbDoubleQuot As Boolean = False) As String
        If pbDoubleQuot = True Then
            If InStr(1, pvStr, Chr(34)) > 0 Then
                Return Chr(34) & Trim(Replace(pvStr, Chr(34), Chr(34) & Chr(34))) & Chr(34)
            Else
                Return Chr(34) & Trim(pvStr) & Chr(34)
            End If
        End If
        If InStr(1, pvStr, Chr(39)) > 0 Then
            Return Chr(39) & Trim(Replace(pvStr, Chr(39), Chr(39) & Chr(39))) & Chr(39)
        Else
            Return Chr(39) & Trim(pvStr) & Chr(39)
        End If
    End Function

    Public Function QuotDStr(ByVal pvStr As String) As String
        If pvStr = "" Then Return Chr(34) & Chr(34)
        ' Backslashes, line breaks and tabs are escaped for JSON.
        Dim tmp As String = Replace(Replace(Replace(Replace(Trim(pvStr), "\", "\\"), vbCr, "\r"), vbLf, "\n"), vbTab, "\t")
        ' Embedded double quotes are replaced with single quotes rather than escaped, so a"b
        ' becomes "a'b".
        If InStr(1, tmp, Chr(34)) > 0 Then
            Return Chr(34) & Replace(tmp, Chr(34), Chr(39)) & Chr(34)
        Else
            Return Chr(34) & tmp & Chr(34)
        End If
    End Function

    ''' <summary>
    ''' Behaves the same as QuotStr with pbDoubleQuot set to True.
    ''' </summary>
    Public Function QuotStrDQ(ByVal pvStr As String) As String
        If InStr(1, pvStr, Chr(34)) > 0 Then
            Return Chr(34) & Trim(Replace(pvStr, Chr(34), Chr(34) & Chr(34))) & Chr(34)
        Else
            Return Chr(34) & Trim(pvStr) & Chr(34)
        End If
    End Function

    Public Function QuotDate(ByVal pDate As Date, Optional ByVal psDBType As String = "") As String
        ' The date is formatted with gCalendar plus a 24-hour time and then quoted by the string
        ' overload, so gCalendar must already be set by InitGlobal.
        Return QuotDate(Format(pDate, gCalendar & " HH:mm:ss"), psDBType)
    End Function

    Public Function QuotDate(ByVal psDate As String, Optional ByVal psDBType As String = "") As String
        ' Text that is not a date becomes the unquoted literal NULL.
        If Not IsDate(psDate) Then Return "NULL"
        Dim ls As String

        ' In TO_DATE mode the date is re-formatted in a fixed yyyy/MM/dd HH:mm:ss layout matching
        ' the mask in the expression, whatever gCalendar holds. Otherwise the original text is
        ' wrapped unchanged in gQuotDateChar on both sides.
        If gQuotDateChar = "TO_DATE" Then
            ls = Format(CDate(psDate), "yyyy/MM/dd HH:mm:ss")
            Return "TO_DATE('" & ls & "','yyyy/mm/dd hh24:mi:ss')"
        Else
            ls = psDate
            Return gQuotDateChar & ls & gQuotDateChar
        End If
    End Function

    ''' <summary>
    ''' Only numeric strings of at least eight characters are changed. The first eight digits are
    ''' split 4/2/2 with gDateSep, so "12345678" becomes "1234/56/78" and any characters after the
    ''' eighth are dropped. All other input is returned as is.
    ''' </summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        If psDate = "" Then Return psDate
        If psDate.Length < 8 Then Return psDate
        If Not IsNumeric(psDate) Then Return psDate
        Return Microsoft.VisualBasic.Left(psDate, 4) & gDateSep & Mid(psDate, 5, 2) & gDateSep & Mid(psDate, 7, 2)
    End Function

    Public Function DateDisp(ByVal psDate As String, Optional ByVal psDispFmt As String = "") As String
        ' Text that is not a date gives "". Otherwise it is converted with CVDate and passed, with
        ' psDispFmt, to the Date overload.
        If (Not IsDate(psDate)) Then Return ""
        Return DateDisp(CVDate(psDate), psDispFmt)
    End Function

End Module
