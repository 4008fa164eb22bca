Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module bmFitsFTP
    ''' <summary>
    ''' These constants repeat Win32 and WinINet numeric values so they can be passed straight to
    ''' the Declare functions below. Within this module the calls use only FILE_ATTRIBUTE_NORMAL,
    ''' FTP_TRANSFER_TYPE_BINARY, INTERNET_FLAG_RELOAD, INTERNET_FLAG_PASSIVE, the
    ''' INTERNET_OPEN_TYPE values, INTERNET_SERVICE_FTP and INTERNET_DEFAULT_FTP_PORT.
    ''' </summary>
    Public Const ERROR_NO_MORE_FILES As Integer = 18
    Public Const ERROR_INTERNET_EXTENDED_ERROR As Integer = 12003
    Public Const FILE_ATTRIBUTE_READONLY As Integer = &H1
    Public Const FILE_ATTRIBUTE_HIDDEN As Integer = &H2
    Public Const FILE_ATTRIBUTE_SYSTEM As Integer = &H4
    Public Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10
    Public Const FILE_ATTRIBUTE_ARCHIVE As Integer = &H20
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Public Const FILE_ATTRIBUTE_TEMPORARY As Integer = &H100
    Public Const FILE_ATTRIBUTE_COMPRESSED As Integer = &H800
    Public Const FILE_ATTRIBUTE_OFFLINE As Integer = &H1000
    Public Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Integer = &H100
    Public Const FORMAT_MESSAGE_ARGUMENT_ARRAY As Integer = &H2000
    Public Const FORMAT_MESSAGE_FROM_HMODULE As Integer = &H800
    Public Const FORMAT_MESSAGE_FROM_STRING As Integer = &H400
    Public Const FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000
    Public Const FORMAT_MESSAGE_IGNORE_INSERTS As Integer = &H200
    Public Const FORMAT_MESSAGE_MAX_WIDTH_MASK As Integer = &HFF
    Public Const FTP_TRANSFER_TYPE_BINARY As Integer = &H2
    Public Const FTP_TRANSFER_TYPE_ASCII As Integer = &H1
    Public Const INTERNET_FLAG_NO_CACHE_WRITE As Integer = &H4000000
    ''' <summary>
    ''' &amp;H80000000 does not fit a positive Integer, so this constant holds -2147483648. The bit
    ''' pattern is unchanged, so FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD still gives
    ''' &amp;H80000002 as WinINet expects.
    ''' </summary>
    Public Const INTERNET_FLAG_RELOAD As Integer = &H80000000
    Public Const INTERNET_FLAG_KEEP_CONNECTION As Integer = &H400000
    Public Const INTERNET_FLAG_MULTIPART As Integer = &H200000
    ''' <summary>
    ''' The upload and download routines pass this flag on their first connection attempt. Their
    ''' fallback attempt passes 0 instead, which leaves the session in active-mode FTP.
    ''' </summary>
    Public Const INTERNET_FLAG_PASSIVE As Integer = &H8000000
    Public Const INTERNET_OPEN_TYPE_PRECONFIG As Integer = 0 ' use registry configuration
    Public Const INTERNET_OPEN_TYPE_DIRECT As Integer = 1 ' direct to net
    Public Const INTERNET_OPEN_TYPE_PROXY As Integer = 3 ' via named proxy
    Public Const INTERNET_INVALID_PORT_NUMBER As Integer = 0 ' use the protocol-specific default
    Public Const INTERNET_SERVICE_FTP As Integer = 1
    Public Const INTERNET_SERVICE_GOPHER As Integer = 2
    Public Const INTERNET_SERVICE_HTTP As Integer = 3
    Public Const LOAD_IGNORE_CODE_AUTHZ_LEVEL As Integer = &H10
    Public Const LOAD_LIBRARY_AS_DATAFILE As Integer = &H2
    Public Const LOAD_LIBRARY_AS_DATAFILE_EXCLUSIVE As Integer = &H40
    Public Const LOAD_LIBRARY_AS_IMAGE_RESOURCE As Integer = &H20
    Public Const LOAD_WITH_ALTERED_SEARCH_PATH As Integer = &H8
    ''' <summary>
    ''' This sets the fixed inline size of WIN32_FIND_DATA.cFileName, so the structure layout
    ''' matches the native one.
    ''' </summary>
    Public Const MAX_PATH As Integer = 260
    Public Const NO_ERROR As Integer = 0
    Public Const INTERNET_DEFAULT_FTP_PORT As Integer = 21

    ''' <summary>
    ''' Holds a 64-bit count of 100-nanosecond intervals since 1601, split into a low and a high
    ''' 32-bit half. FileTimeToSystemTime joins the halves and converts the count into calendar
    ''' fields.
    ''' </summary>
    Public Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Receives the calendar breakdown from FileTimeToSystemTime. Each field is a 16-bit Short, as
    ''' the native layout requires.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    ''' <summary>
    ''' FtpFindFirstFile and InternetFindNextFile fill this structure for each directory entry. The
    ''' file size is nFileSizeHigh * 2^32 + nFileSizeLow. For example, high 1 and low 0 means
    ''' 4,294,967,296 bytes.
    ''' </summary>
    Public Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' ByValTStr embeds a fixed character array in the structure instead of a string pointer.
        ''' With the ANSI Declares, cFileName therefore takes 260 bytes and cAlternate takes 14.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Public cFileName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternate As String
    End Structure

    ' win foundation functions
    Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
    ''' <summary>
    ''' Returns a session handle, or 0 on failure. A port of 0 (INTERNET_INVALID_PORT_NUMBER)
    ''' selects the default FTP port. Callers must release the returned handle with
    ''' InternetCloseHandle before the handle from InternetOpen.
    ''' </summary>
    Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" (ByVal hInternetSession As Integer, ByVal sServerName As String, ByVal nServerPort As Integer, ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As Integer) As Integer
    Declare Function FtpSetCurrentDirectory Lib "wininet.dll" Alias "FtpSetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Boolean
    ''' <summary>
    ''' The caller must pass a string already padded to the buffer size and its length in
    ''' lpdwCurrentDirectory. On return, that ByRef value holds the number of characters actually
    ''' written.
    ''' </summary>
    Declare Function FtpGetCurrentDirectory Lib "wininet.dll" Alias "FtpGetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszCurrentDirectory As String, ByRef lpdwCurrentDirectory As Integer) As Boolean
    Declare Function FtpCreateDirectory Lib "wininet.dll" Alias "FtpCreateDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Boolean
    Declare Function FtpRemoveDirectory Lib "wininet.dll" Alias "FtpRemoveDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Integer
    ''' <summary>
    ''' The returned find handle is passed to InternetFindNextFile until that call returns False.
    ''' The end of the listing is reported as ERROR_NO_MORE_FILES, and the find handle is closed
    ''' with InternetCloseHandle.
    ''' </summary>
    Declare Function FtpFindFirstFile Lib "wininet.dll" Alias "FtpFindFirstFileA" (ByVal hFtpSession As Integer, ByVal lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, ByVal dwFlags As Integer, ByVal dwContent As Integer) As Integer
    Declare Function InternetFindNextFile Lib "wininet.dll" Alias "InternetFindNextFileA" (ByVal hFind As Integer, ByRef lpvFindData As WIN32_FIND_DATA) As Boolean
    ''' <summary>
    ''' When fFailIfExists is False, an existing local file at lpszNewFile is overwritten. dwFlags
    ''' combines the transfer type with cache flags such as INTERNET_FLAG_RELOAD, which forces a
    ''' fresh fetch from the server instead of a cached copy.
    ''' </summary>
    Declare Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" (ByVal hFtpSession As Integer, ByVal lpszRemoteFile As String, ByVal lpszNewFile As String, ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Boolean
    Declare Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" (ByVal hFtpSession As Integer, ByVal lpszLocalFile As String, ByVal lpszRemoteFile As String, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Declare Function FtpRenameFile Lib "wininet.dll" Alias "FtpRenameFileA" (ByVal hFtpSession As Integer, ByVal lpszExisting As String, ByVal lpszNew As String) As Boolean
    Declare Function FtpDeleteFile Lib "wininet.dll" Alias "FtpDeleteFileA" (ByVal hFtpSession As Integer, ByVal lpszFileName As String) As Integer
    ''' <summary>
    ''' Returns the text of the server's last FTP response. lpdwBufferLength is in/out: the buffer
    ''' size goes in, and the length used comes out.
    ''' </summary>
    Declare Function InternetGetLastResponseInfo Lib "wininet.dll" Alias "InternetGetLastResponseInfoA" (ByRef lpdwError As Integer, ByVal lpszBuffer As String, ByRef lpdwBufferLength As Integer) As Integer
    Declare Function FileTimeToSystemTime Lib "kernel32.dll" (ByRef lpFiletime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer
    Declare Function LoadLibraryEx Lib "kernel32.dll" Alias "LoadLibraryExA" (ByVal lpFileName As String, ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    Declare Function FreeLibrary Lib "kernel32.dll" (ByVal hModule As Integer) As Integer
    ''' <summary>
    ''' Combined with the FORMAT_MESSAGE_* flags, this turns an error code into text. FROM_HMODULE
    ''' reads the text from a module loaded with LoadLibraryEx, which FreeLibrary later releases.
    ''' </summary>
    Declare Function FormatMessage Lib "kernel32.dll" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    '--------------------------------------
    Public Function GetFTP(psHost As String, psUser As String, psPWD As String, psDir As String, psFile As String, ByRef psErrMsg As String) As Boolean
        ' Any runtime error jumps to L1. L1 logs the error and then goes to L0, so the handles are
        ' closed on every exit path.
        On Error GoTo L1
        Dim lsMsg As String
        Dim lhInternetSession, lhFtpSession As Long
        Dim lbRet As Boolean, liSrvPort As Integer, lbFitsOK As Boolean
        lsMsg = ""
        ' GetFTP stays False unless every step succeeds. A caller can therefore rely on a True
        ' result meaning the local file was written.
        GetFTP = False
        'Open Internet Connection  
        lhInternetSession = InternetOpen("WININET", INTERNET_OPEN_TYPE_DIRECT, vbNullString, vbNullString, 0)
        ' InternetOpen returns 0 on failure. The DIRECT access type used here skips any configured
        ' proxy, unlike the other routines, which use PRECONFIG.
        If lhInternetSession = 0 Then
            lsMsg = _T("無法開啟連線", "")
            GoTo L999
        End If
        'Connect to FTP 
        liSrvPort = INTERNET_DEFAULT_FTP_PORT
        ' The port is passed explicitly as 21 and the credentials come straight from the caller.
        ' The flags are 0, so this session does not request passive mode.
        lhFtpSession = InternetConnect(lhInternetSession, psHost, liSrvPort, psUser, psPWD, INTERNET_SERVICE_FTP, 0, 0)
        If lhFtpSession = 0 Then
            lsMsg = _T("無法登入FTP", "") & ":" & psHost & "/" & psUser
            GoTo L999
        End If
        'Move to working directory on FTP site 
        lbFitsOK = FtpSetCurrentDirectory(lhFtpSession, psDir)
        ' psDir is resolved by the server relative to the login directory unless it starts at the
        ' root. A failure here is reported with the directory name appended.
        If lbFitsOK = False Then
            lsMsg = _T("無法移到上傳文件夾", "") & ":" & psDir
            GoTo L999
        End If
        Dim lsFTPFile As String
        FileExists(psFile)
        ' The remote name is derived from psFile and looked up inside psDir, while psFile itself
        ' is the local destination path. The remote and local files therefore share one name.
        lsFTPFile = GetFileName(psFile)
        ' Binary mode keeps the file bytes unchanged, and RELOAD bypasses the WinINet cache.
        ' Because fFailIfExists is False, a previous local copy is replaced.
        lbFitsOK = FtpGetFile(lhFtpSession, lsFTPFile, psFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = lsFTPFile & ":" & _T("無法下載檔案", "")
            GoTo L999
        End If
        GetFTP = True
        GoTo L0
' L999 has no code and falls straight into L0. Failures and success therefore share the same
' cleanup.
L999:

L0:
        On Error Resume Next
        ' psErrMsg is written only when a failure message was built. On success, or after a
        ' runtime error routed through L1, the caller's existing value is left as it was.
        If lsMsg <> "" Then psErrMsg = lsMsg
        ' The FTP session is closed before the internet session it was opened from. If a handle is
        ' still 0 because an earlier step failed, any error from that close is ignored under
        ' Resume Next.
        InternetCloseHandle(lhFtpSession)
        InternetCloseHandle(lhInternetSession)
        Exit Function
L1:
        ' ErrorProc receives the routine name, and control returns to the cleanup at L0 with
        ' GetFTP still False.
        ErrorProc("GetFTP")
        GoTo L0
        Resume Next
    End Function


    ''' <summary>
    ''' Derives the SMTP server, port, SSL setting and credential user from the login string, then
    ''' builds one plain-text UTF-8 message. The function returns True only after SmtpClient.Send
    ''' completes without raising an error.
    ''' </summary>
    Public Function SendSMTP(psSmtpLogin As String, psSmtpPWD As String, psMailTo As String, psSubject As String, psMailText As String, psAttachFile As String, Optional ByVal psLogFile As String = "") As Boolean
        Dim lsSmtpHost As String, liSmtpPort As Integer, lbEnableSsl As Boolean, lsSmtpUser As String, lsBodyEncoding As String
        On Error GoTo L1
        SendSMTP = False
        If InStr(psSmtpLogin, "mailcorp.", CompareMethod.Text) > 1 Then
            ' lsBodyEncoding holds a provider tag used by the Select Case below, not a text
            ' encoding. The message encoding is set separately to UTF8.
            lsBodyEncoding = "FITS"
        ElseIf InStr(psSmtpLogin, "hinet.", CompareMethod.Text) > 1 Then
            lsBodyEncoding = "HINET"
        ElseIf InStr(psSmtpLogin, "gmail.", CompareMethod.Text) > 1 Then
            lsBodyEncoding = "GMAIL"
        ElseIf InStr(psSmtpLogin, "qq.", CompareMethod.Text) > 1 Then
            lsBodyEncoding = "QQ"
        ElseIf InStr(psSmtpLogin, "203.0.113.10", CompareMethod.Text) > 1 Then
            lsBodyEncoding = "AP7"
        Else
            ' An unrecognised login is logged and the function returns False before any client or
            ' message is created.
            WriteLog("不能判斷SMTP型別, 請檢查郵件發送帳號:" & psSmtpLogin)
            Exit Function
        End If
        ' Each tag fixes a host, a port and whether SSL is used. Ports 587 and 465 come with
        ' EnableSsl True, and the port-25 and 2525 cases send without SSL.
        Select Case lsBodyEncoding
            Case "FITS"
                lsSmtpUser = psSmtpLogin
                lsSmtpHost = "mail.mailcorp.example"
                liSmtpPort = 25
                lbEnableSsl = False
            Case "AP7"
                lsSmtpUser = psSmtpLogin
                lsSmtpHost = "203.0.113.10"
                liSmtpPort = 2525
                lbEnableSsl = False
            Case "HINET"
                lsSmtpUser = psSmtpLogin
                lsSmtpHost = "msa.hinet.net"
                liSmtpPort = 25
                lbEnableSsl = False
            Case "GMAIL"
                lsSmtpUser = psSmtpLogin
                lsSmtpHost = "smtp.gmail.com"
                liSmtpPort = 587
                lbEnableSsl = True
            Case "QQ"
                ' For this provider the credential user name is a fixed value rather than
                ' psSmtpLogin. The From address still uses psSmtpLogin.
                lsSmtpUser = "1234567890"
                lsSmtpHost = "smtp.qq.com"
                liSmtpPort = 465
                lbEnableSsl = True
            Case Else
                Exit Function
        End Select
        Dim lSmtp As New System.Net.Mail.SmtpClient()
        Dim lMsg As New System.Net.Mail.MailMessage()
        lSmtp.Host = lsSmtpHost
        lSmtp.Port = liSmtpPort
        lSmtp.EnableSsl = lbEnableSsl
        ' UseDefaultCredentials must be False, otherwise the NetworkCredential assigned next would
        ' not be used for authentication.
        lSmtp.UseDefaultCredentials = False
        lSmtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
        lSmtp.Credentials = New System.Net.NetworkCredential(lsSmtpUser, psSmtpPWD)

        ' Subject and body are both encoded as UTF-8, so non-ASCII text survives transport.
        ' IsBodyHtml False sends the body as plain text.
        lMsg.SubjectEncoding = System.Text.Encoding.UTF8
        lMsg.BodyEncoding = System.Text.Encoding.UTF8
        lMsg.IsBodyHtml = False
        ' The sender address is the login itself, with a display name taken from a localized text.
        lMsg.From = New System.Net.Mail.MailAddress(psSmtpLogin, _T("葆光雲服務", ""))
        ' MailAddressCollection.Add accepts a comma-separated list, so psMailTo may name several
        ' recipients.
        lMsg.To.Add(psMailTo)
        lMsg.Subject = psSubject
        lMsg.Body = psMailText
        ' A missing attachment file does not stop the send. The problem is logged and the mail
        ' goes out without it.
        If psAttachFile <> "" Then
            If Not bmBase.FileExists(psAttachFile) Then
                bmBase.WriteLog("SendSMTP: AttachFIle Not Found")
            Else
                lMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
            End If
        End If
        ' Send blocks until the server accepts the message. Any SMTP or network exception jumps to
        ' L1, so SendSMTP stays False.
        lSmtp.Send(lMsg)
        DoEvents()
        SendSMTP = True
L0:
        On Error Resume Next
        ' Disposing the message also releases the attachment's file stream. The error handler
        ' comes back here too, and Resume Next absorbs any error if the message was never created.
        lMsg.Dispose()
        lMsg = Nothing
        lSmtp = Nothing
        Exit Function
L1:
        ' The error is saved under the routine name, and control rejoins the cleanup at L0.
        bmBase.ErrorSave("SendSMTP", "")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Downloads psProgName from the server's login directory into the App.Path folder. The current
    ''' copy is kept as a .bak file, and the process may be ended so the new copy is used on the
    ''' next start. Both server attempts use the same fixed account.
    ''' </summary>
    Public Function AP7UpdateProg(ByVal psFTPHost As String, ByVal psProgName As String, Optional ByVal pbAutoEND As Boolean = True) As Boolean
        ' 用戶檔案下換到App.path目錄
        On Error GoTo L1
        Dim lsMsg As String
        Dim lsLocalProg As String, lsBakProg As String, lsTmpHap As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbRet, lbFitsOK As Boolean
        Dim lsFTPSRV As String, lsFTPSRV2 As String
        Dim liRet As Integer
        AP7UpdateProg = False
        ' The .bak and .tmp names both start from GetFileNameNoExt(psProgName) and sit beside the
        ' program in App.Path.
        lsLocalProg = App.Path & "\" & psProgName
        lsBakProg = App.Path & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTmpHap = App.Path & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        ' File.Delete does nothing when the file is missing. Clearing both names first lets the
        ' later Rename calls move into free names.
        File.Delete(lsBakProg)
        File.Delete(lsTmpHap)

        ' PRECONFIG uses the system's configured proxy settings. The handle is tested with <= 0,
        ' so any negative value also counts as failure.
        lhInternetSession = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_PRECONFIG, vbNullString, vbNullString, 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            MsgBox(lsMsg)
            GoTo L999
        End If
        lsFTPSRV = psFTPHost
        lsFTPSRV2 = "203.0.113.10"
        ' Port 0 selects the default FTP port. No passive flag is passed, so both connection
        ' attempts here use active mode.
        lhFtpSession = InternetConnect(lhInternetSession, lsFTPSRV, 0, "store", "<FTP_STORE_PASSWORD>", INTERNET_SERVICE_FTP, 0, 0)
        If lhFtpSession <= 0 Then
            ' The second server is tried only when the first connection fails. Even when the
            ' second succeeds, a message box tells the user about the fallback before the download
            ' continues.
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPSRV2, 0, "store", "<FTP_STORE_PASSWORD>", INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPSRV & "/" & lsFTPSRV2, "")
                MsgBox(lsMsg)
                GoTo L999
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPSRV & ", " & _T("使用FTP2:", "") & lsFTPSRV2
                MsgBox(lsMsg)
            End If
        End If

        ' The file is fetched into the .tmp name first. If the transfer fails, the existing
        ' program file is left untouched.
        lbFitsOK = FtpGetFile(lhFtpSession, psProgName, lsTmpHap, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = _T("無法下載檔案", "")
            MsgBox(lsMsg)
            GoTo L999
        Else
            ' The order matters: the old program moves to .bak first, which frees its name for the
            ' .tmp file. If no program exists yet, only the .tmp rename happens.
            If FileExists(lsLocalProg) Then
                Rename(lsLocalProg, lsBakProg)
            End If
            Rename(lsTmpHap, lsLocalProg)
            ' End terminates the whole process at once. In that case AP7UpdateProg = True and the
            ' cleanup at L0 are never reached, and the caller never gets a return value.
            If pbAutoEND Then
                lsMsg = lsFTPSRV & _T("更新下載OK, 程式將自動結束, 請重新啟動", "")
                MsgBox(lsMsg)
                End
            Else
                lsMsg = lsFTPSRV & _T("更新下載OK:", "") & psProgName
            End If
            ' Only the non-ending branch reaches this message box, which shows the success text
            ' built just above.
            MsgBox(lsMsg)
        End If
        AP7UpdateProg = True
L999:
L0:
        On Error Resume Next
        ' Both handles are closed on success, on connection failures and after runtime errors.
        ' Errors from closing a 0 handle are ignored.
        InternetCloseHandle(lhFtpSession)
        InternetCloseHandle(lhInternetSession)
        Exit Function
L1:
        ErrorProc("AP7UpdateProg")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Works like AP7UpdateProg but reads the primary server from configuration and asks for
    ''' passive mode on the first attempt. It also reuses the exact on-disk spelling of an existing
    ''' program file.
    ''' </summary>
    Public Function FTPUpdateProg(ByVal psProgName As String, Optional ByVal pbAutoEND As Boolean = True) As Boolean
        ' 用戶檔案下換到App.path目錄
        On Error GoTo L1
        Dim lsMsg As String
        Dim lsLocalProg As String, lsBakProg As String, lsTmpHap As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbRet, lbFitsOK As Boolean
        Dim lsFTPSRV As String, lsFTPSRV2 As String
        Dim liRet As Integer
        FTPUpdateProg = False

        lsLocalProg = App.Path & "\" & psProgName
        ' Under Option Compare Text the name test ignores case. For example, psProgName "app.exe"
        ' matches an existing "App.EXE", and lsLocalProg takes that file's path as it is stored on
        ' disk. If several files match, the last one listed wins.
        For Each lsFile As String In Directory.GetFiles(App.Path)
            If GetFileName(lsFile) = psProgName Then lsLocalProg = lsFile
        Next
        lsBakProg = App.Path & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTmpHap = App.Path & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        File.Delete(lsBakProg)
        File.Delete(lsTmpHap)

        lhInternetSession = InternetOpen("", INTERNET_OPEN_TYPE_PRECONFIG, "", "", 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            MsgBox(lsMsg)
            GoTo L999
        End If
        ' getIniDef supplies the primary server from the "UpdateFTP" setting, falling back to the
        ' default given here. The second server is fixed.
        lsFTPSRV = getIniDef("UpdateFTP", "203.0.113.10")
        lsFTPSRV2 = "203.0.113.10"
        ' Passive mode is requested only on this first attempt. The fallback connection below
        ' passes 0 flags.
        lhFtpSession = InternetConnect(lhInternetSession, lsFTPSRV, 0, "store", "<FTP_STORE_PASSWORD>", INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lhFtpSession <= 0 Then
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPSRV2, 0, "store", "<FTP_STORE_PASSWORD>", INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPSRV & "/" & lsFTPSRV2, "")
                MsgBox(lsMsg)
                GoTo L999
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPSRV & ", " & _T("使用FTP2:", "") & lsFTPSRV2
                MsgBox(lsMsg)
            End If
        End If

        lbFitsOK = FtpGetFile(lhFtpSession, psProgName, lsTmpHap, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = _T("無法下載檔案", "")
            MsgBox(lsMsg)
            GoTo L999
        Else
            If FileExists(lsLocalProg) Then
                Rename(lsLocalProg, lsBakProg)
            End If
            ' The .tmp file takes over the program's name, which may be the case-preserved path
            ' found by the loop above.
            Rename(lsTmpHap, lsLocalProg)
            If pbAutoEND Then
                lsMsg = lsFTPSRV & _T("更新下載OK, 程式將自動結束, 請重新啟動", "")
                MsgBox(lsMsg)
                End
            Else
                lsMsg = lsFTPSRV & _T("更新下載OK:", "") & psProgName
            End If
            MsgBox(lsMsg)
        End If
        FTPUpdateProg = True
L999:
L0:
        On Error Resume Next
        InternetCloseHandle(lhFtpSession)
        InternetCloseHandle(lhInternetSession)
        Exit Function
L1:
        ErrorProc("FTPUpdateProg")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Uploads one local file, under its own file name, into the CustUpload directory of a fixed
    ''' server account. Failures are logged rather than shown, apart from a failed directory change,
    ''' which is also shown in a message box.
    ''' </summary>
    Public Function FTPUploadFits(psUploadFile As String) As Boolean
        On Error GoTo L1
        Dim lsMsg As String
        Dim lsFTPServer As String, lsFTPServer2 As String, lsUserID As String, lsPWD As String
        Dim lsFile As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbFitsOK As Boolean
        FTPUploadFits = False
        lsFile = bmBase.GetFileName(psUploadFile)
        ' A missing local file is logged and the function returns False before any connection is
        ' opened.
        If bmBase.FileExists(psUploadFile) = False Then
            bmBase.WriteLog(_T("檔案找不到:", "") & psUploadFile)
            GoTo L0
        End If

        'Open Internet Connection  
        lhInternetSession = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_PRECONFIG, vbNullString, vbNullString, 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            bmBase.writelog(lsMsg)
            GoTo L0
        End If
        ' The account is fixed here and does not depend on the caller. Both servers are tried with
        ' the same credentials.
        lsUserID = "download"
        lsPWD = "<FTP_DOWNLOAD_PASSWORD>"
        lsFTPServer = "203.0.113.10"
        lsFTPServer2 = "203.0.113.10"
        'Connect to FTP 
        lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer, 0, lsUserID, lsPWD, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lhFtpSession <= 0 Then
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer2, 0, lsUserID, lsPWD, INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPServer & "/" & lsFTPServer2, "")
                bmBase.writelog(lsMsg)
                GoTo L0
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPServer & ", " & _T("使用FTP2:", "") & lsFTPServer2
                bmBase.writelog(lsMsg)
            End If
        End If

        'Move to upload dir on FTP site 
        Dim lsWorkDir As String
        ' "CustUpload" has no leading slash, so the server resolves it relative to the login
        ' directory.
        lsWorkDir = "CustUpload"
        lbFitsOK = FtpSetCurrentDirectory(lhFtpSession, lsWorkDir)
        If lbFitsOK = False Then
            lsMsg = _T("無法CD到下載目錄", "") & ":" & lsWorkDir
            bmBase.writelog(lsMsg)
            MsgBox(lsMsg)
            GoTo L0
        End If
        ' FtpPutFile is declared to return Integer, so success is tested as non-zero and converted
        ' to Boolean. The remote name is lsFile, the local file's name.
        lbFitsOK = FtpPutFile(lhFtpSession, psUploadFile, lsFile, FTP_TRANSFER_TYPE_BINARY, 0) <> 0
        If lbFitsOK = False Then
            lsMsg = _T("FtpPutFile無法上傳檔案", "")
            bmBase.writelog(lsMsg)
            GoTo L0
        End If
        FTPUploadFits = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("FTPUploadFits")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Downloads psProgName from psDownloadPath on the server into psLocalPath. It uses the same
    ''' .tmp then .bak then rename swap as the update routines, but never ends the process.
    ''' </summary>
    Function FitsDownload(psDownloadPath As String, ByVal psProgName As String, ByVal psLocalPath As String) As Boolean
        On Error GoTo L1
        Dim lsMsg As String
        Dim lsLocalProg As String, lsBakProg As String, lsTmpHap As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbRet, lbFitsOK As Boolean
        Dim lsFTPSRV As String, lsFTPSRV2 As String
        Dim liRet As Integer
        Dim lsWorkDir As String
        Dim lsFTPServer As String, lsFTPServer2 As String, lsFTPUser As String, lsFTPPWD As String
        FitsDownload = False

        lsLocalProg = psLocalPath & "\" & psProgName
        lsBakProg = psLocalPath & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTmpHap = psLocalPath & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        ' Each leftover is deleted only if it exists, so the renames below have free target names.
        If FileExists(lsBakProg) Then File.Delete(lsBakProg)
        If FileExists(lsTmpHap) Then File.Delete(lsTmpHap)

        lhInternetSession = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_PRECONFIG, vbNullString, vbNullString, 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            MsgBox(lsMsg)
            GoTo L0
        End If

        lsFTPUser = "download"
        lsFTPPWD = "<FTP_DOWNLOAD_PASSWORD>"
        lsFTPServer = "203.0.113.10"
        lsFTPServer2 = "203.0.113.10"

        lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lhFtpSession <= 0 Then
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer2, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPServer & "/" & lsFTPServer2, "")
                MsgBox(lsMsg)
                GoTo L0
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPServer & ", " & _T("使用FTP2:", "") & lsFTPServer2
                MsgBox(lsMsg)
            End If
        End If
        ' An empty psDownloadPath becomes "/", which the next test treats as "stay in the login
        ' directory" rather than changing to the server root.
        If psDownloadPath = "" Then
            lsWorkDir = "/"
        Else
            lsWorkDir = psDownloadPath
        End If

        ' Under Option Compare Text this is a text comparison. Only the exact value "/" skips
        ' FtpSetCurrentDirectory.
        If lsWorkDir = "/" Then
        Else
            lbFitsOK = FtpSetCurrentDirectory(lhFtpSession, lsWorkDir)
            If lbFitsOK = False Then
                lsMsg = _T("無法CD到下載目錄", "") & ":" & lsWorkDir
                bmBase.writelog(lsMsg)
                MsgBox(lsMsg)
                GoTo L999
            End If
        End If

        ' The download goes to the .tmp name, so a failed transfer leaves any existing local file
        ' in place.
        lbFitsOK = FtpGetFile(lhFtpSession, psProgName, lsTmpHap, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = _T("無法下載檔案", "")
            MsgBox(lsMsg)
            GoTo L999
        Else
            If FileExists(lsLocalProg) Then
                Rename(lsLocalProg, lsBakProg)
            End If
            Rename(lsTmpHap, lsLocalProg)
            ' The success message always names the primary server, even when the fallback
            ' connection was the one used.
            lsMsg = lsFTPServer & _T("更新下載OK:", "") & psProgName
            MsgBox(lsMsg)
        End If
        FitsDownload = True
L999:
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("FitsDownload")
        GoTo L0
        Resume Next
    End Function


    ''' <summary>
    ''' Replaces psProgName in psEXEPath with the copy stored in the server's AP7_EXE directory. The
    ''' previous file is kept as .bak and the process is not ended.
    ''' </summary>
    Public Function FTPUpdateAP7(ByVal psProgName As String, ByVal psEXEPath As String) As Boolean

        On Error GoTo L1
        Dim lsMsg As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbRet, lbFitsOK As Boolean
        Dim lsFTPSRV As String, lsFTPSRV2 As String, lsTMPFitsops As String
        Dim lsBadFile As String
        Dim liRet As Integer
        Dim lsFitsops As String, lsFitsopsBak As String
        Dim lsWorkDir As String
        Dim lsFTPServer As String, lsFTPServer2 As String, lsFTPUser As String, lsFTPPWD As String
        FTPUpdateAP7 = False

        ' All three paths share the psEXEPath folder. The .bak and .tmp names come from
        ' GetFileNameNoExt(psProgName).
        lsFitsops = psEXEPath & "\" & psProgName
        lsFitsopsBak = psEXEPath & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTMPFitsops = psEXEPath & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        If FileExists(lsFitsopsBak) Then File.Delete(lsFitsopsBak)
        If FileExists(lsTMPFitsops) Then File.Delete(lsTMPFitsops)
        'Open Internet Connection  
        lhInternetSession = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_PRECONFIG, vbNullString, vbNullString, 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            MsgBox(lsMsg)
            GoTo L999
        End If
        lsFTPUser = "download"
        lsFTPPWD = "<FTP_DOWNLOAD_PASSWORD>"
        lsFTPServer = "203.0.113.10"
        lsFTPServer2 = "203.0.113.10"

        'Connect to FTP 
        lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lhFtpSession <= 0 Then
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer2, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPServer & "/" & lsFTPServer2, "")
                MsgBox(lsMsg)
                GoTo L999
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPServer & ", " & _T("使用FTP2:", "") & lsFTPServer2
                MsgBox(lsMsg)
            End If
        End If

        ' The fixed directory is relative to the download account's login directory. If it is
        ' missing, the routine stops before any local file changes.
        lsWorkDir = "AP7_EXE"
        lbFitsOK = FtpSetCurrentDirectory(lhFtpSession, lsWorkDir)
        If lbFitsOK = False Then
            lsMsg = _T("無法CD到下載目錄", "") & ":" & lsWorkDir
            bmBase.writelog(lsMsg)
            MsgBox(lsMsg)
            GoTo L999
        End If

        lbFitsOK = FtpGetFile(lhFtpSession, psProgName, lsTMPFitsops, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = _T("無法下載檔案", "")
            MsgBox(lsMsg)
            GoTo L999
        Else
            ' The swap runs only after a successful download. The existing file becomes .bak and
            ' the .tmp file takes its name.
            If FileExists(lsFitsops) Then
                Rename(lsFitsops, lsFitsopsBak)
            End If
            Rename(lsTMPFitsops, lsFitsops)
            lsMsg = lsFTPServer & _T("更新下載OK:", "") & psProgName
            MsgBox(lsMsg)
        End If
        FTPUpdateAP7 = True
L999:
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("FTPUpdateAP7")
        GoTo L0
        Resume Next
    End Function


    ''' <summary>
    ''' Same download-and-swap sequence as FTPUpdateAP7, but it reads from the server's BK35_EXE
    ''' directory and writes into psBK35PATH.
    ''' </summary>
    Public Function FTPUpdateBK35(ByVal psProgName As String, ByVal psBK35PATH As String) As Boolean

        On Error GoTo L1
        Dim lsMsg As String
        Dim lhInternetSession, lhFtpSession As Integer
        Dim lbRet, lbFitsOK As Boolean
        Dim lsFTPSRV As String, lsFTPSRV2 As String, lsTMPFitsops As String
        Dim lsBadFile As String
        Dim liRet As Integer
        Dim lsFitsops As String, lsFitsopsBak As String
        Dim lsWorkDir As String
        Dim lsFTPServer As String, lsFTPServer2 As String, lsFTPUser As String, lsFTPPWD As String
        FTPUpdateBK35 = False

        lsFitsops = psBK35PATH & "\" & psProgName
        lsFitsopsBak = psBK35PATH & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTMPFitsops = psBK35PATH & "\" & GetFileNameNoExt(psProgName) & ".tmp"

        If FileExists(lsFitsopsBak) Then File.Delete(lsFitsopsBak)
        If FileExists(lsTMPFitsops) Then File.Delete(lsTMPFitsops)
        'Open Internet Connection  
        lhInternetSession = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_PRECONFIG, vbNullString, vbNullString, 0)
        If lhInternetSession <= 0 Then
            lsMsg = _T("無法開啟連線", "")
            MsgBox(lsMsg)
            GoTo L999
        End If
        lsFTPUser = "download"
        lsFTPPWD = "<FTP_DOWNLOAD_PASSWORD>"
        lsFTPServer = "203.0.113.10"
        lsFTPServer2 = "203.0.113.10"

        'Connect to FTP 
        lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
        If lhFtpSession <= 0 Then
            lhFtpSession = InternetConnect(lhInternetSession, lsFTPServer2, 0, lsFTPUser, lsFTPPWD, INTERNET_SERVICE_FTP, 0, 0)
            If lhFtpSession <= 0 Then
                lsMsg = _T("無法登入FTP:" & lsFTPServer & "/" & lsFTPServer2, "")
                MsgBox(lsMsg)
                GoTo L999
            Else
                lsMsg = _T("無法登入FTP:", "") & lsFTPServer & ", " & _T("使用FTP2:", "") & lsFTPServer2
                MsgBox(lsMsg)
            End If
        End If

        ' A failed change to this fixed directory is logged and shown, and the local files stay
        ' untouched.
        lsWorkDir = "BK35_EXE"
        lbFitsOK = FtpSetCurrentDirectory(lhFtpSession, lsWorkDir)
        If lbFitsOK = False Then
            lsMsg = _T("無法CD到下載目錄", "") & ":" & lsWorkDir
            bmBase.writelog(lsMsg)
            MsgBox(lsMsg)
            GoTo L999
        End If

        lbFitsOK = FtpGetFile(lhFtpSession, psProgName, lsTMPFitsops, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If lbFitsOK = False Then
            lsMsg = _T("無法下載檔案", "")
            MsgBox(lsMsg)
            GoTo L999
        Else
            If FileExists(lsFitsops) Then
                Rename(lsFitsops, lsFitsopsBak)
            End If
            Rename(lsTMPFitsops, lsFitsops)
            lsMsg = lsFTPServer & _T("更新下載OK:", "") & psProgName
            MsgBox(lsMsg)
            ' The True result is set inside the success branch, after both renames have completed.
            FTPUpdateBK35 = True
        End If

L999:
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("FTPUpdateBK35")
        GoTo L0
        Resume Next
    End Function

End Module
