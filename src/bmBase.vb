' Shared helpers for the whole program: global session and settings strings, and routines for
' files, registry settings, host IP lookup, text checks and parsing weight buffers. It also
' declares Win32 entry points for windows, processes, INI files, FTP, serial ports and raw
' printing. Most public functions use one error pattern: they set a failure return first, jump to
' ErrHand on any runtime error, report it through ErrorProc or ErrorSave, and leave through
' L_Exit. Callers therefore get the failure value, not an exception. Option Compare Text makes the
' = comparisons in this module case-insensitive, which matters for the "B", "SYS", "192.168" and
' printer-name checks.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices


Partial Module bmBase

    Private mbaEP_Buf() As Byte
    Public gCorpName As String
    Public gCustName As String
    Public gUserID As String
    Public gUserName As String
    Public gUserPwd As String
    Public gGrpID As String
    ''' <summary>
    ''' Holds a single double-quote character, because the doubled "" inside a VB literal is an
    ''' escaped quote.
    ''' </summary>
    Public Const DoubleQuot As String = """"

    Private Declare Function GetWindow Lib "user32" (ByVal hwnd As Long, _
            ByVal wCmd As Long) As Long
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" _
                    (ByVal hwnd As Long, _
                    ByVal lpString As String, _
                    ByVal cch As Long _
                    ) As Long


    Private Declare Function WaitForSingleObject Lib "kernel32" _
            (ByVal hHandle As Long, _
             ByVal dwMilliseconds As Long) As Long
    Private Declare Function GetWindowThreadProcessId Lib "user32" _
            (ByVal hwnd As Long, _
             ByVal lpdwProcessId As Long) As Long

    Private Declare Function OpenProcess Lib "kernel32" _
            (ByVal dwDesiredAccess As Long, _
             ByVal bInheritHandle As Long, _
             ByVal dwProcessId As Long) As Long

    Private Declare Function CloseHandle Lib "kernel32" _
            (ByVal hObject As Long) As Long

    Private Declare Function ExitWindowsEx Lib "user32" _
            (ByVal uFlags As Long, _
             ByVal dwReserved As Long) As Long

    Private Declare Function GetExitCodeProcess Lib "kernel32" _
            (ByVal hProcess As Long, _
             ByVal lpExitCode As Long) As Long
    ''' <summary>
    ''' Default folder and file names, kept as plain module fields so any code can read or replace
    ''' them at run time.
    ''' </summary>
    Public gWorkDir As String = "C:\APClient" 'gWorkDir
    Public gDEBUG As Boolean = False
    Public gLOGFile As String = "Log.txt"
    Public gERRFile As String = "Err.txt"
    Public gINIFile As String = "App.INI"
    Public gLogoFile As String = "Logo.bmp"
    ''' <summary>
    ''' gCalendar is a date pattern that gives text such as 2024/01/31, and gAmtFmt groups thousands
    ''' with no decimals, so 1234 formats as "1,234".
    ''' </summary>
    Public gCalendar As String = "yyyy/MM/dd"
    Public gAmtFmt As String = "#,##0"
    Public gDateSep As String = "/"
    Public gQuotDateChar As String = "'"
    Public gIDMENUTitle As String = ""
    Public gIDMENUCNTSTR As String = ""
    Public gGetDate As String = ""
    Public LLID As String = ""

    Public vMsg As String = ""
    ''' <summary>
    ''' ANSI INI reader. It copies the value of lpKeyName in section lpApplicationName into
    ''' lpReturnedString, up to nSize characters, and returns the count copied. It falls back to
    ''' lpDefault when the key is absent.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" _
       (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' ANSI INI writer, the counterpart of GetPrivateProfileString above; it returns nonzero on
    ''' success.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Reads a whole text file into one string and decodes it as UTF-8 unless a caller passes an
    ''' encoding. A missing file returns "" without touching the disk. A read failure is logged
    ''' through WriteErr and also returns "", so callers cannot tell an empty file from a failed
    ''' read.
    ''' </summary>
    Public Function LoadText(TextFile As String, Optional Encoding As System.Text.Encoding = Nothing) As String
        If (Not FileExists(TextFile)) Then
            Return ""
        End If
        If (Encoding Is Nothing) Then
            Encoding = System.Text.Encoding.UTF8
        End If
        Try
            Dim StrOut As String = ""
            ' The Using block closes the reader even when ReadToEnd throws, so the file is never
            ' left locked.
            Using sr As New System.IO.StreamReader(TextFile, Encoding)
                StrOut = sr.ReadToEnd()
            End Using
            Return StrOut
        Catch ex As Exception
            WriteErr(ex, "SharedFunc.LoadText")
        End Try
        Return ""
    End Function


    Private Declare Function GetModuleFileName Lib "kernel32" Alias "GetModuleFileNameA" (ByVal hModule As Long, ByVal lpFileName As String, ByVal nSize As Long) As Long

    ''' <summary>
    ''' Extracts a weight from a raw DI_166 read buffer. Results go back through the ByRef pdWeight,
    ''' psUnit and psErrMsg. The return value is True only when a stable record was found and
    ''' parsed. psErrMsg is set only when no record line exists at all; other rejections are written
    ''' to the log and leave the outputs untouched.
    ''' </summary>
    Public Function parse_DI166Buf(psBuf As String, ByRef pdWeight As Decimal, ByRef psUnit As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo ErrHand

        parse_DI166Buf = False
        Dim sTmp As String, sMsg As String
        Dim arRec() As String
        Dim j As Integer, i As Integer
        Dim sGotMsg As String = ""

        ' The buffer can hold several LF-separated lines, and the loop below keeps the last one
        ' that is exactly 13 characters long, trailing CR included. Lines of any other length are
        ' ignored as partial or foreign data.
        arRec = Split(psBuf, vbLf)
        sMsg = "==> DI_166 Read:" & psBuf
        WriteLog(sMsg)

        i = 0
        For j = 0 To arRec.Length - 1

            If arRec(j).Length = 13 Then
                sGotMsg = arRec(j)
                i = arRec(j).Length
            End If

        Next
        ' No 13-character line at all means the buffer held no usable record, so "ERRORDATA" is
        ' returned in psErrMsg.
        If sGotMsg = "" Then
            psErrMsg = "ERRORDATA"
            Exit Function
        End If
        ' Splitting the chosen line on CR gives the status part before the first CR in arRec(0)
        ' and the remaining text in arRec(1).
        arRec = Split(sGotMsg, vbCr)
        If i = 13 Then

            ' A line without a CR splits into a single element, so there is no value part to read
            ' and the record is rejected.
            If arRec.Length < 2 Then
                sMsg = "DI_166 data record error:" & sGotMsg
                WriteLog(sMsg)
                GoTo L_Exit
            End If

            sTmp = arRec(0)

            ' The third character of the status part must be "B" (or "b", given Option Compare
            ' Text); any other reading is logged as not stable and returns False.
            If Mid(sTmp, 3, 1) <> "B" Then
                sMsg = _T("DI_166 不是stable狀態", "") & arRec(0)
                WriteLog(sMsg)
                GoTo L_Exit
            End If
            sTmp = arRec(1)
            ' The text after the first CR is converted by ValFS, and the unit is always reported
            ' as kg, whatever the record says.
            pdWeight = ValFS(sTmp)
            psUnit = "kg"
        Else
            sMsg = "DI_166 unknow data format:" & sGotMsg
            WriteLog(sMsg)
            sMsg = "sGotMsg.length:" & CStr(i)
            WriteLog(sMsg)
            sMsg = "arRec.length:" & CStr(arRec.Length)
            WriteLog(sMsg)
            GoTo L_Exit
        End If


        parse_DI166Buf = True

' Shared exit: a failure return value set earlier stays in place, and On Error Resume Next keeps
' cleanup from raising again.
L_Exit:
        On Error Resume Next
        Exit Function

' Any runtime error is reported through ErrorProc and leaves the function returning False.
ErrHand:
        ErrorProc("parseWeightBuf")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Turns psFileName into a backup by renaming it to the same name plus ".BAK", so "data.txt"
    ''' becomes "data.txt.BAK". Any earlier backup is deleted first, because File.Move fails when
    ''' the target already exists. A missing source file still returns True; an I/O error returns
    ''' False after ErrorSave.
    ''' </summary>
    Public Function genBAKFile(psFileName As String) As Boolean
        On Error GoTo ErrHand

        genBAKFile = False

        Dim sBAKFile As String

        sBAKFile = psFileName & ".BAK"

        If FileExists(sBAKFile) = True Then
            System.IO.File.Delete(sBAKFile)
            DoEvents()
        End If

        ' The file is moved, not copied, so the original name is free for a new file afterward.
        If FileExists(psFileName) = True Then
            System.IO.File.Move(psFileName, sBAKFile)
        End If
        genBAKFile = True

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("genBAKFile", "")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Replaces stored application settings with the contents of a comma-separated file. The AP7,
    ''' BK3, BK35 and BKSendBHQ setting groups are wiped first, then each line is written back with
    ''' SaveSetting. It returns False for an empty path, a missing file or a read error, and True
    ''' once every line has been processed.
    ''' </summary>
    Public Function LoadRegFile(psRegFile As String) As Boolean

        Dim sr As System.IO.StreamReader
        Dim sfile As String = ""
        Dim sTmp As String, sTmpStr() As String
        Dim i As Integer

        On Error GoTo ErrHand
        LoadRegFile = False

        sfile = ""
        If psRegFile = "" Then Exit Function
        sfile = psRegFile
        If FileExists(sfile) <> True Then Exit Function

        'Let's first delete all the reg file
        On Error Resume Next
        DeleteSetting("AP7")
        DeleteSetting("BK3")
        DeleteSetting("BK35")
        DeleteSetting("BKSendBHQ")

        On Error GoTo ErrHand


        sr = New System.IO.StreamReader((sfile), System.Text.Encoding.Default)
        Do While sr.Peek <> -1

            sTmp = sr.ReadLine()

            'AP7,IP,IP
            'AP7,DB SERVER,DBSERVER
            sTmpStr = Split(sTmp, ",", 4)
            ' Split with a limit of 4 keeps any further commas inside the fourth field. Lines with
            ' fewer than three fields are skipped, and SYS lines are never written.
            If sTmpStr.Length < 3 Then GoTo Next_Exit

            If sTmpStr(0) = "SYS" Then GoTo Next_Exit
            On Error Resume Next
            ' The single key is deleted first, ignoring a missing-key error, so the SaveSetting
            ' below always starts from a clean entry.
            DeleteSetting(sTmpStr(0), sTmpStr(1), sTmpStr(2))
            On Error GoTo ErrHand
            ' Fields map to group, section, key and value. A three-field line such as "AP7,IP,IP"
            ' stores an empty value.
            SaveSetting(sTmpStr(0), sTmpStr(1), sTmpStr(2), If(sTmpStr.Length > 3, sTmpStr(3), ""))
            i = i + 1
            ' The running count and raw line are logged only when CheckIDE reports True.
            If CheckIDE() = True Then WriteLog(Format(i, "000") & ": " & sTmp)

Next_Exit:
        Loop
        LoadRegFile = True
        sr.Close()

L_Exit:
        On Error Resume Next
        sr.Close()
        Exit Function

ErrHand:
        ErrorSave("LoadBK35Reg", "")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Walks the installed printer names and returns True on the first name equal to psPrinterName.
    ''' Option Compare Text makes the match case-insensitive, and an enumeration error returns
    ''' False.
    ''' </summary>
    Public Function IsPrinterInstalled(psPrinterName As String)
        On Error GoTo ErrHand

        IsPrinterInstalled = False
        Dim lbFound As Boolean

        lbFound = False
        Dim cName As System.Collections.IEnumerator
        cName = System.Drawing.Printing.PrinterSettings.InstalledPrinters.GetEnumerator

        While cName.MoveNext

            If psPrinterName = cName.Current() Then
                lbFound = True
                Exit While
            Else
                lbFound = False
            End If
        End While

        IsPrinterInstalled = lbFound

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorProc("IsPrinterInstalled")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Returns this host's IPv4 address in the 192.168 range, or "" when there is none. Every
    ''' address is checked, so when several match, the last one in AddressList wins.
    ''' </summary>
    Public Function getIP() As String
        On Error GoTo ErrHand
        getIP = ""
        Dim ipHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
        Dim ipAddr As System.Net.IPAddress

        Dim sTmp As String
        For Each ipAddr In ipHostEntry.AddressList
            If ipAddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                sTmp = ipAddr.ToString()
                If Mid(sTmp, 1, 7) = "192.168" Then
                    getIP = sTmp

                End If

            End If

        Next

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorProc("getIP")
        GoTo L_Exit
        Resume Next
    End Function


    Public Function getIPHead() As String
        On Error GoTo ErrHand
        getIPHead = ""
        Dim ipHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
        Dim ipAddr As System.Net.IPAddress

        Dim sTmp As String
        For Each ipAddr In ipHostEntry.AddressList
            If ipAddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                sTmp = ipAddr.ToString()
                If Mid(sTmp, 1, 7) = "192.168" Then
                    Dim sTmp2 As String
                    ' Mid from position 9 drops "192.168." and leaves "10.5". The text up to its
                    ' first dot is the third octet, "10".
                    sTmp2 = Mid(sTmp, 9)
                    sTmp2 = "192.168." & Mid(sTmp2, 1, InStr(sTmp2, ".") - 1)
                    getIPHead = sTmp2
                End If


            End If

        Next

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorProc("getIPHead")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Reports whether the text holds any character that takes more than one byte in
    ''' Encoding.Default. An equal character and byte count means single-byte text only. Empty input
    ''' returns False.
    ''' </summary>
    Public Function HasChinese(psText As String) As Boolean
        'Check the input string had chinese

        On Error GoTo ErrHand
        Dim iL_Str As Integer
        Dim iL_Byte As Integer
        Dim lbChk As Boolean

        HasChinese = False
        If psText = "" Then GoTo L_Exit


        iL_Str = psText.Length
        ' For example, two ASCII letters plus one multi-byte character give a length of 3 but a
        ' larger byte count, so the result is True.
        iL_Byte = System.Text.Encoding.Default.GetByteCount(psText)
        If iL_Str = iL_Byte Then
        Else
            lbChk = True
        End If

        HasChinese = lbChk

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("HasChinese", "")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True only when the text contains no CR or LF character at all, so it acts as a
    ''' single-line check. Any line break, alone or paired, makes it return False.
    ''' </summary>
    Public Function CheckCRLF(ByVal psText As String) As Boolean
        On Error GoTo ErrHand

        Dim lnPos As Integer

        CheckCRLF = False
        ' The three searches together reject CRLF pairs as well as lone CR or LF characters.
        lnPos = InStr(1, psText, vbCrLf, CompareMethod.Text)
        If lnPos >= 1 Then Exit Function
        lnPos = InStr(1, psText, vbLf, CompareMethod.Text)
        If lnPos >= 1 Then Exit Function
        lnPos = InStr(1, psText, vbCr, CompareMethod.Text)
        If lnPos >= 1 Then Exit Function

        CheckCRLF = True

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("CheckCRLF", "")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Accepts text that IsNumeric treats as a number and that has no decimal point. "12" passes,
    ''' while "1.0", "abc" and "" fail.
    ''' </summary>
    Public Function CheckIntNum(ByVal psBuf As String) As Boolean
        On Error GoTo ErrHand

        CheckIntNum = False
        If psBuf = "" Then Exit Function
        If Not IsNumeric(psBuf) Then Exit Function
        If InStr(psBuf, ".") <> 0 Then Exit Function

        CheckIntNum = True

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("CheckIntNum", "")
        GoTo L_Exit
        Resume Next
    End Function

    ''' <summary>
    ''' Removes every CR and LF anywhere in the text, not just at the ends, so "A" &amp; vbCrLf
    ''' &amp; "B" becomes "AB".
    ''' </summary>
    Public Function TrimCRLF(psText As String) As String
        'to trim cr lf
        On Error GoTo ErrHand
        TrimCRLF = psText
        ' Empty or all-space input is returned exactly as given, without the removals below.
        If Trim(psText) = "" Then Exit Function
        Dim sTmp As String
        sTmp = psText
        sTmp = Replace(sTmp, vbCrLf, "", 1, -1, CompareMethod.Text)
        sTmp = Replace(sTmp, vbCr, "", 1, -1, CompareMethod.Text)
        sTmp = Replace(sTmp, vbLf, "", 1, -1, CompareMethod.Text)
        TrimCRLF = sTmp

L_Exit:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("TrimCRLF", "")
        GoTo L_Exit
        Resume Next
    End Function


#Region "FTP"

    ''' <summary>
    ''' WinINet constants used with the FTP declarations below. Open types choose a direct,
    ''' preconfigured or proxy connection, transfer types pick binary or ASCII, and the flags
    ''' control caching, reloads and passive mode.
    ''' </summary>
    Private Const INTERNET_OPEN_TYPE_PRECONFIG As Integer = 0
    Private Const INTERNET_OPEN_TYPE_DIRECT As Integer = 1
    Private Const INTERNET_OPEN_TYPE_PROXY As Integer = 3
    Private Const INTERNET_INVALID_PORT_NUMBER As Integer = 0
    Private Const INTERNET_SERVICE_FTP As Integer = 1
    Private Const INTERNET_SERVICE_GOPHER As Integer = 2
    Private Const INTERNET_SERVICE_HTTP As Integer = 3
    Private Const MAX_PATH As Integer = 260
    Private Const FTP_TRANSFER_TYPE_BINARY As Integer = &H2
    Private Const FTP_TRANSFER_TYPE_ASCII As Integer = &H1
    Private Const INTERNET_FLAG_NO_CACHE_WRITE As Integer = &H4000000
    Private Const INTERNET_FLAG_RELOAD As Integer = &H80000000
    Private Const INTERNET_FLAG_KEEP_CONNECTION As Integer = &H400000
    Private Const INTERNET_FLAG_MULTIPART As Integer = &H200000
    Private Const INTERNET_FLAG_PASSIVE As Integer = &H8000000
    Private Const NO_ERROR As Integer = 0
    Private Const INTERNET_DEFAULT_FTP_PORT As Integer = 21
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80


    ''' <summary>
    ''' Retrieves the server's text reply for the last failed WinINet call. lpdwErrorBufferLength
    ''' carries the buffer size in and the length used out.
    ''' </summary>
    Private Declare Function InternetGetLastResponseInfo Lib "wininet.dll" Alias "InternetGetLastResponseInfoA" _
            (ByRef lpdwError As Integer, _
             ByVal lpszErrorBuffer As String, _
             ByRef lpdwErrorBufferLength As Integer) As Boolean
    Private Declare Function GetWindowWord Lib "user32" (ByVal hwnd As Long, ByVal nIndex As Long) As Integer
    ''' <summary>
    ''' InternetOpen returns the session handle that InternetConnect needs. That connection handle
    ''' is then what the Ftp functions below operate on, and each handle is released with
    ''' InternetCloseHandle.
    ''' </summary>
    Private Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
    Private Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" (ByVal hInternetSession As Integer, ByVal sServerName As String, ByVal nServerPort As Integer, ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    Private Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As Integer) As Integer
    Private Declare Function FtpSetCurrentDirectory Lib "wininet.dll" Alias "FtpSetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Integer
    Private Declare Function FtpFindFirstFile Lib "wininet.dll" Alias "FtpFindFirstFileA" (ByVal hFtpSession As Integer, ByVal lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, ByVal dwFlags As Integer, ByVal dwContent As Integer) As Integer
    Private Declare Function InternetFindNextFile Lib "wininet.dll" Alias "InternetFindNextFileA" (ByVal hFind As Integer, ByRef lpvFindData As WIN32_FIND_DATA) As Integer
    Private Declare Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" (ByVal hFtpSession As Integer, ByVal lpszRemoteFile As String, ByVal lpszNewFile As String, ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Private Declare Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" (ByVal hFtpSession As Integer, ByVal lpszLocalFile As String, ByVal lpszRemoteFile As String, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Private Declare Function FtpRenameFile Lib "wininet.dll" Alias "FtpRenameFileA" (ByVal hFtpSession As Integer, ByVal lpszExisting As String, ByVal lpszNew As String) As Integer
    Private Declare Function FtpDeleteFile Lib "wininet.dll" Alias "FtpDeleteFileA" (ByVal hFtpSession As Integer, ByVal lpszFileName As String) As Integer
#End Region

#Region "Basic Deflaration"

    ''' <summary>
    ''' Parity and stop-bit codes as they are stored in the DCB structure passed to GetCommState and
    ''' SetCommState.
    ''' </summary>
    Private Const NOPARITY As Integer = 0
    Public Const EVENPARITY As Integer = 2
    Public Const ODDPARITY As Integer = 1
    Private Const ONESTOPBIT As Integer = 0

    '=========================================================================
    '//Hanlde to an open Comm Port
    Private Declare Auto Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr


    '//Get the current Comm Port
    Private Declare Auto Function GetCommState Lib "kernel32.dll" (ByVal nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    '//Set the current Comm Port
    Private Declare Auto Function SetCommState Lib "kernel32.dll" (ByVal nCid As IntPtr, ByRef lpDCB As DCB) As Boolean
    '//read timeouts;
    Private Declare Auto Function GetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    Private Declare Auto Function SetCommTimeouts Lib "kernel32.dll" (ByVal hFile As IntPtr, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean

    '//Write to the open Comm Port
    Private Declare Auto Function WriteFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    '//Read from the open Comm Port
    Private Declare Auto Function ReadFile Lib "kernel32.dll" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    '//close a handle, close a file handle
    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
    '' 顯示指定的視窗在桌面的最上方
    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As IntPtr) As Int32

    ''' <summary>
    ''' Raw printing goes through winspool in a fixed order: OpenPrinter, StartDocPrinter,
    ''' StartPagePrinter, WritePrinter, EndPagePrinter, EndDocPrinter, ClosePrinter. These calls use
    ''' the Unicode entry points and set the last Win32 error on failure.
    ''' </summary>
    <DllImport("winspool.Drv", EntryPoint:="OpenPrinterW", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function OpenPrinter(ByVal src As String, ByRef hPrinter As IntPtr, _
        ByVal pd As IntPtr) As Boolean
    End Function
    <DllImport("winspool.Drv", EntryPoint:="ClosePrinter", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function ClosePrinter(ByVal _
        hPrinter As IntPtr) As Boolean
    End Function

    ' 呼叫 StartDocPrinter API 是印表機的製圖開始
    <DllImport("winspool.Drv", EntryPoint:="StartDocPrinterW", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function StartDocPrinter( _
       ByVal hPrinter As IntPtr, _
       ByVal level As Int32, _
       ByRef pDI As DOCINFOW) As Boolean
    End Function

    ' 呼叫 EndDocPrinter API 是印表機的製圖結束
    <DllImport("winspool.Drv", EntryPoint:="EndDocPrinter", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function EndDocPrinter( _
    ByVal hPrinter As IntPtr) As Boolean
    End Function

    ' 通知印表機一頁開始，呼叫 StartPagePrinter API
    <DllImport("winspool.Drv", EntryPoint:="StartPagePrinter", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function StartPagePrinter( _
    ByVal hPrinter As IntPtr) As Boolean
    End Function

    ' 通知印表機一頁結束，呼叫 EndPagePrinter API
    <DllImport("winspool.Drv", EntryPoint:="EndPagePrinter", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function EndPagePrinter( _
    ByVal hPrinter As IntPtr) As Boolean
    End Function

    ' 寫入資料到印表機，呼叫 WritePrinter API
    <DllImport("winspool.Drv", EntryPoint:="WritePrinter", SetLastError:=True, CharSet:=CharSet.Unicode, ExactSpelling:=True, CallingConvention:=CallingConvention.StdCall)> _
    Private Function WritePrinter( _
       ByVal hPrinter As IntPtr, _
       ByVal pBytes As IntPtr, _
       ByVal dwCount As Int32, _
       ByRef dwWritten As Int32) As Boolean
    End Function

#End Region

End Module
