' Wraps the WinINet FTP API for one server at a time. A constructor fills the host, account, port
' and passive-mode properties from VB registry settings or from arguments, Open builds the session
' and connection handles from them, and ChDir, PutFile, ListFile, GetFile, GetRenameFile, MKDir
' and ReNameFile all run against that one connection. The pattern-based methods walk the server
' listing with FtpFindFirstFile and InternetFindNextFile, then call Close and Open, so the
' connection is replaced and later calls start in the login directory again. Each error handler
' resumes at the next statement, so failures come back as False rather than as exceptions.
Option Compare Text

''' <summary>
''' FTP client over WinINet. It holds a single connection handle in mhConnection (its session in
''' mhInternet), and every transfer method uses it, so Open must succeed first. Failures set
''' ErrorMesssage and are written to the log.
''' </summary>
Public Class FitsFTP
    Public Property RemoteHost As String = ""
    Public Property RemoteUser As String = ""
    Public Property RemotePwd As String = ""
    Public Property PassiveMode As Boolean = False
    Public Property RemotePort As Integer = 0
    Public Property ErrorMesssage As String = ""
    Public Property SendDir As String = ""
    Public Property GetDir As String = ""

    ''' <summary>
    ''' Connection handle from InternetConnect; zero until Open logs in, and Close does not reset
    ''' it.
    ''' </summary>
    Private mhConnection As Integer
    ''' <summary>
    ''' Session handle from InternetOpen, the parent of mhConnection; kept so Close can release it,
    ''' and set to zero once released.
    ''' </summary>
    Private mhInternet As Integer

    ''' <summary>
    ''' Reads every setting from the VB registry, with empty strings as defaults, so a missing host
    ''' or user is only reported later by Open.
    ''' </summary>
    Public Sub New()
        RemoteHost = GetSetting("BKSendBHQ", "FTP", "FtpHostIP", "")
        RemoteUser = GetSetting("BKSendBHQ", "FTP", "FtpUserName", "")
        RemotePwd = GetSetting("BKSendBHQ", "FTP", "FtpPassword", "")
        SendDir = GetSetting("BKSendBHQ", "FTP", "SendDir", "")
        GetDir = GetSetting("BKSendBHQ", "FTP", "GetDir", "")

        Dim lvPort As String
        lvPort = GetSetting("BKSendBHQ", "FTP", "FtpPort", "")
        ' An empty port setting leaves RemotePort at 0, which Open turns into the standard FTP
        ' port; a non-empty value is converted implicitly from String to Integer.
        If lvPort <> "" Then
            RemotePort = lvPort
        End If

        Dim lsMode As String
        ' Passive mode is read from a different application and section than the other settings;
        ' under Option Compare Text, "y" counts the same as "Y".
        lsMode = GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", "")
        If lsMode = "Y" Then
            PassiveMode = True
        Else
            PassiveMode = False
        End If
    End Sub

    ''' <summary>
    ''' Explicit host and credentials. Passive mode is "Y" or "N" (case-insensitive under Option
    ''' Compare Text), and any other value falls back to the registry setting.
    ''' </summary>
    Public Sub New(ByVal psHost As String, ByVal psUser As String, ByVal psPwd As String, _
                   Optional ByVal psPassiveMode As String = "", Optional ByVal psPort As String = "")
        RemoteHost = psHost
        RemoteUser = psUser
        RemotePwd = psPwd

        If psPassiveMode = "Y" Then
            PassiveMode = True
        ElseIf psPassiveMode = "N" Then
            PassiveMode = False
        Else
            Dim lsMode As String
            lsMode = GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", "")
            If lsMode = "Y" Then
                PassiveMode = True
            Else
                PassiveMode = False
            End If
        End If

        ' The port is taken only when ValFS reports a positive value; otherwise RemotePort stays 0
        ' and Open uses the default FTP port. And does not short-circuit, so ValFS is called even
        ' for an empty string.
        If psPort <> "" And ValFS(psPort) > 0 Then
            RemotePort = psPort
        End If
    End Sub

    ''' <summary>
    ''' Returns False unless InternetConnect gives a nonzero handle. The checks run in order:
    ''' session, host, user. The first one that fails sets the message, and no connection is tried.
    ''' </summary>
    Public Function Open() As Boolean
        On Error GoTo ErrorHandler
        Dim lhInternet As Long
        Dim liPort As Integer
        '開啟連線
        lhInternet = InternetOpen("WININET", INTERNET_OPEN_TYPE_DIRECT, "", "", 0)
        mhInternet = lhInternet
        If lhInternet = 0 Then
            ErrorMesssage = _T("無法開啟連線", "")
            WriteLog(ErrorMesssage)
        ElseIf RemoteHost = "" Then
            ErrorMesssage = _T("沒有設定FTP主機", "")
            WriteLog(ErrorMesssage)
        ElseIf RemoteUser = "" Then
            ErrorMesssage = _T("沒有設定FTP登入帳號", "")
            WriteLog(ErrorMesssage)
        Else
            ' A RemotePort of 0 means unset; INTERNET_DEFAULT_FTP_PORT is port 21.
            If RemotePort = 0 Then
                liPort = INTERNET_DEFAULT_FTP_PORT
            Else
                liPort = RemotePort
            End If

            '連線至FTP
            If PassiveMode = True Then
                ' INTERNET_FLAG_PASSIVE makes the server open the data port, which is the usual
                ' choice behind NAT or a firewall; active mode passes 0 here.
                mhConnection = InternetConnect(lhInternet, RemoteHost, liPort, RemoteUser, RemotePwd, INTERNET_SERVICE_FTP, INTERNET_FLAG_PASSIVE, 0)
            Else
                mhConnection = InternetConnect(lhInternet, RemoteHost, liPort, RemoteUser, RemotePwd, INTERNET_SERVICE_FTP, 0, 0)
            End If

            If mhConnection = 0 Then
                ErrorMesssage = _T("無法登入FTP", "") & ":" & RemoteHost & "/" & RemoteUser
                WriteLog(ErrorMesssage)
            Else
                Open = True
            End If
        End If
        ' A session that gives no connection is closed here; an open one is closed by Close.
        If Open = False And lhInternet <> 0 Then
            InternetCloseHandle(lhInternet)
            mhInternet = 0
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

' Resume Next continues after the failing statement, so the session cleanup below still runs and
' Open returns whatever it held, normally False.
ErrorHandler:
        ErrorSave("FitsFTP.Open", "")
        Resume Next
    End Function

    ''' <summary>
    ''' The connection and its session handle are closed. mhConnection keeps its value afterwards.
    ''' </summary>
    Public Sub Close()
        On Error Resume Next
        '關閉連線
        If mhConnection <> 0 Then InternetCloseHandle(mhConnection)
        If mhInternet <> 0 Then InternetCloseHandle(mhInternet)
        mhInternet = 0
    End Sub

    ''' <summary>
    ''' Changes the server's current directory for this connection only. ListFile, GetFile and
    ''' GetRenameFile reconnect after a pattern search, which returns the session to the login
    ''' directory, so ChDir must be called again before relying on it.
    ''' </summary>
    Public Function ChDir(ByVal psDir As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lhResult As Boolean

        lhResult = FtpSetCurrentDirectory(mhConnection, psDir)
        If lhResult = False Then
            ErrorMesssage = _T("無法CD到下載目錄", "") & ":" & psDir
            WriteLog(ErrorMesssage)
        Else
            ChDir = True
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("FitsFTP.ChDir", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Uploads in binary mode. Success needs both a nonzero FtpPutFile result and a server reply
    ''' containing 226, and psErrMsg receives the same text as ErrorMesssage on failure.
    ''' </summary>
    Public Function PutFile(ByVal psLocalFile As String, ByVal psRemoteFile As String, _
                                Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        If Not FileExists(psLocalFile) Then
            ErrorMesssage = _T("檔案找不到", "") & ":" & psLocalFile
            psErrMsg = ErrorMesssage
            WriteLog(ErrorMesssage)
        Else
            Dim lhResult As Integer = FtpPutFile(mhConnection, psLocalFile, psRemoteFile, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            '取得FTP結果訊息
            Dim liError As Integer = 0
            Dim lsInfo As String = ""
            Dim liSize As Integer = 0
            ' The first call passes a zero size so WinINet reports the length it needs in liSize;
            ' the buffer is then sized to match and the call repeated to get the reply text.
            InternetGetLastResponseInfo(liError, lsInfo, liSize)
            WriteLog("ftp resp1:" & lsInfo)
            lsInfo = New String(vbNullChar, liSize)
            InternetGetLastResponseInfo(liError, lsInfo, liSize)
            WriteLog("ftp resp2:" & lsInfo)

            ' The last server reply decides success. For example, "226 Transfer complete" keeps
            ' the FtpPutFile result, while a reply such as "550 Permission denied" forces lhResult
            ' to 0 even if FtpPutFile returned nonzero.
            If InStr(lsInfo, "226", vbTextCompare) < 1 Then
                lhResult = 0
            End If

            If lhResult = 0 Then
                ErrorMesssage = _T("上傳失敗", "") & ":" & lsInfo
                psErrMsg = ErrorMesssage
                WriteLog(ErrorMesssage)
            Else
                PutFile = True
            End If
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("FitsFTP.PutFile", "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function

    ''' <summary>
    ''' Appends the matching remote names (not paths) to pFileList, which the caller must create. It
    ''' returns True both when names were found and when FtpFindFirstFile matched nothing, so an
    ''' empty list is not an error.
    ''' </summary>
    Public Function ListFile(ByVal psPattern As String, ByRef pFileList As List(Of String), _
                             Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim lhSession As Integer = 0
        Dim lvData As WIN32_FIND_DATA
        lvData = New WIN32_FIND_DATA
        ' The name field is filled with MAX_PATH null characters before each search call, so it
        ' holds a buffer of the full path length.
        lvData.cFileName = New String(New Char(), MAX_PATH)

        lhSession = FtpFindFirstFile(mhConnection, psPattern, lvData, 0, 0)
        If lhSession = 0 Then
            ListFile = True
        Else
            Dim lsFileName As String
            lsFileName = lvData.cFileName
            ' The InternetFindNextFile result is not checked; the loop ends only when the returned
            ' name reads as empty.
            Do Until lsFileName = ""
                pFileList.Add(lsFileName)
                lvData.cFileName = New String(New Char(), MAX_PATH)
                InternetFindNextFile(lhSession, lvData)
                lsFileName = lvData.cFileName
            Loop
            ListFile = True

            ' WinINet allows one FTP find in progress per connection, and the find handle is never
            ' closed here. Reconnecting discards it along with the old connection, so later FTP
            ' calls do not fail. The result of Open is not checked.
            Me.Close()
            Me.Open()
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorProc("ListFile")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the FtpCreateDirectory result as is. Unlike ChDir and PutFile, a failure sets no
    ''' ErrorMesssage and writes no log entry.
    ''' </summary>
    Public Function MKDir(ByVal psDirName As String) As Boolean
        On Error GoTo ErrorHandler
        MKDir = FtpCreateDirectory(mhConnection, psDirName)

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("FitsFTP.MKDir", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the FtpRenameFile result as is, with no message or log entry on failure; both names
    ''' are relative to the server's current directory.
    ''' </summary>
    Public Function ReNameFile(ByVal psFileName As String, ByVal psNewName As String) As Boolean
        On Error GoTo ErrorHandler
        ReNameFile = FtpRenameFile(mhConnection, psFileName, psNewName)

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("FitsFTP.ReNameFile", "")
        Resume Next
    End Function

    ''' <summary>
    ''' A name without * or ? is downloaded directly, and the return value is the FtpGetFile result.
    ''' A pattern returns True only when every matching file downloads; pFileList is filled only in
    ''' the pattern branch, with the local paths of the files downloaded.
    ''' </summary>
    Public Function GetFile(ByVal psLocalDir As String, ByVal psPattern As String, Optional ByRef pFileList As List(Of String) = Nothing, _
                            Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        'GetFile可取得單一檔案(無*,?的檔) 或用Pattern
        'Return:成功或失敗
        '  pFileList: return list of file download
        Dim lhSession As Integer = 0
        Dim lhRc As Integer
        Dim lsRemoteFile, lsLocalFile As String

        ' A pattern is recognised only by * or ?; any other text is treated as one remote file
        ' name in the current server directory.
        If InStr(psPattern, "*", vbTextCompare) < 1 And InStr(psPattern, "?", vbTextCompare) < 1 Then
            '直接取單一檔案 由LocalPath給FileName
            lsRemoteFile = psPattern
            ' The local path is built by plain concatenation, for example psLocalDir "C:\in" and
            ' "a.txt" give "C:\in\a.txt", so psLocalDir should not end with a backslash. Passing
            ' False as fFailIfExists overwrites an existing local file.
            lsLocalFile = psLocalDir & "\" & lsRemoteFile
            lhRc = FtpGetFile(mhConnection, lsRemoteFile, lsLocalFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            ' The Integer handle result converts to Boolean, so any nonzero value returns True;
            ' this branch sets no message on failure.
            GetFile = lhRc
        Else
            '用Pattern, Loop依檔名
            Dim lvData As WIN32_FIND_DATA
            lvData = New WIN32_FIND_DATA
            lvData.cFileName = New String(New Char(), MAX_PATH)

            lhSession = FtpFindFirstFile(mhConnection, psPattern, lvData, 0, 0)
            ' No match is reported as failure here, unlike ListFile, and GetFile returns False.
            If lhSession = 0 Then
                ErrorMesssage = _T("沒有下載檔案", "") & ".."
                psErrMsg = ErrorMesssage
                WriteLog(ErrorMesssage)
            Else
                lsRemoteFile = lvData.cFileName
                Dim lbAllGot As Boolean = True
                Do Until lsRemoteFile = ""
                    lsLocalFile = psLocalDir & "\" & lsRemoteFile
                    lhRc = FtpGetFile(mhConnection, lsRemoteFile, lsLocalFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
                    ' A file that fails to download is logged, is not listed, and makes the result False.
                    If lhRc = 0 Then
                        ErrorMesssage = _T("無法下載檔案", "") & lsRemoteFile
                        psErrMsg = ErrorMesssage
                        WriteLog(ErrorMesssage)
                        lbAllGot = False
                    ElseIf pFileList IsNot Nothing Then
                        pFileList.Add(lsLocalFile)
                    End If

                    lvData.cFileName = New String(New Char(), MAX_PATH)
                    InternetFindNextFile(lhSession, lvData)
                    lsRemoteFile = lvData.cFileName
                Loop

                ' Reconnects for the same reason as in ListFile: the find handle left open would
                ' block further FTP calls on this connection.
                Me.Close()
                Me.Open()
                ' True means at least one name matched and every matching file was downloaded.
                GetFile = lbAllGot
            End If
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

' An exception replaces ErrorMesssage with Err.Description after logging it under the pattern, and
' execution resumes at the next statement.
ErrorHandler:
        ErrorSave("FitsFTP.GetFile:" & psPattern, "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function

    ''' <summary>
    ''' Same as GetFile, except that in the pattern branch each file that downloads is renamed on
    ''' the server to the GetFileNameNoExt name plus ".OK", and a file that fails leaves the result
    ''' True (it is only left out of the list). The single-file branch does not rename.
    ''' </summary>
    Public Function GetRenameFile(ByVal psLocalDir As String, ByVal psPattern As String, Optional ByRef pFileList As List(Of String) = Nothing, _
                        Optional ByRef psErrMsg As String = "") As Boolean
        On Error GoTo ErrorHandler
        'GetFile可取得單一檔案(無*,?的檔) 或用Pattern
        'Return:成功或失敗
        '  pFileList: return list of file download
        Dim lhSession As Integer = 0
        Dim lhRc As Integer
        Dim lsRemoteFile, lsLocalFile As String

        ' Without * or ?, the file is only downloaded; it is neither renamed nor added to
        ' pFileList.
        If InStr(psPattern, "*", vbTextCompare) < 1 And InStr(psPattern, "?", vbTextCompare) < 1 Then
            '直接取單一檔案 由LocalPath給FileName
            lsRemoteFile = psPattern
            lsLocalFile = psLocalDir & "\" & lsRemoteFile
            lhRc = FtpGetFile(mhConnection, lsRemoteFile, lsLocalFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
            GetRenameFile = lhRc
        Else
            '用Pattern, Loop依檔名
            Dim lvData As WIN32_FIND_DATA
            lvData = New WIN32_FIND_DATA
            lvData.cFileName = New String(New Char(), MAX_PATH)

            lhSession = FtpFindFirstFile(mhConnection, psPattern, lvData, 0, 0)
            If lhSession = 0 Then
                ErrorMesssage = _T("沒有下載檔案", "") & ".."
                psErrMsg = ErrorMesssage
                WriteLog(ErrorMesssage)
            Else
                lsRemoteFile = lvData.cFileName
                Do Until lsRemoteFile = ""
                    Dim lbResult As Boolean
                    Dim lsOption, lsNewFileName As String
                    ' lsOption keeps the remote name of this entry; it is the name used for the
                    ' rename.
                    lsOption = lsRemoteFile
                    lsLocalFile = psLocalDir & "\" & lsRemoteFile
                    lbResult = FtpGetFile(mhConnection, lsRemoteFile, lsLocalFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
                    lsRemoteFile = lsOption
                    ' A failed download only sets ErrorMesssage and the log; psErrMsg is left
                    ' alone and the function still ends True.
                    If lbResult = False Then
                        ErrorMesssage = _T("無法下載檔案", "") & lsRemoteFile
                        WriteLog(ErrorMesssage)
                    Else
                        '檔案成功Rename至.OK
                        If pFileList Is Nothing Then
                        Else
                            pFileList.Add(lsLocalFile)
                        End If

                        ' The rename marks the file as collected on the server. Since its name
                        ' then no longer has its original extension, a later run with the same
                        ' pattern normally skips it.
                        lsNewFileName = GetFileNameNoExt(lsOption) & ".OK"

                        lbResult = FtpRenameFile(mhConnection, lsOption, lsNewFileName)
                        lsOption = lsRemoteFile
                        ' A failed rename is taken to mean the .OK name already exists. That file
                        ' is deleted and the rename is tried once more, and the result of the
                        ' second attempt is not checked.
                        If lbResult = False Then
                            ErrorMesssage = _T("檔案Rename失敗重試:", "") & lsOption
                            WriteLog(ErrorMesssage)
                            lsNewFileName = GetFileNameNoExt(lsOption) & ".OK"
                            FtpDeleteFile(mhConnection, lsNewFileName)
                            lsNewFileName = GetFileNameNoExt(lsOption) & ".OK"
                            FtpRenameFile(mhConnection, lsOption, lsNewFileName)
                        End If
                    End If

                    lvData.cFileName = New String(New Char(), MAX_PATH)
                    InternetFindNextFile(lhSession, lvData)
                    lsRemoteFile = lvData.cFileName
                Loop

                ' Reconnects to drop the find handle. True is returned whenever at least one name
                ' matched, whatever happened to each download or rename.
                Me.Close()
                Me.Open()
                GetRenameFile = True
            End If
        End If

ExitHandler:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorSave("FitsFTP.GetRenameFile:" & psPattern, "")
        ErrorMesssage = Err.Description
        Resume Next
    End Function
End Class
