' Helpers that launch external programs and that clean, test, format and split text. StartProg,
' StartDoc and ShellAndWait each build a System.Diagnostics.Process from a path or a command line,
' pick a working directory from that path via GetPath, map an integer window style to a
' ProcessWindowStyle and start it; ShellAndWait then waits for the process to end. The text
' overload of FormatFS relies on this module's IsDate and ValFS to choose between date, number and
' plain text. Every routine except IsDate traps errors with On Error and reports them through
' ErrorSave or ErrorProc instead of throwing. Option Compare Text makes string "=" comparisons
' here case-insensitive.
Option Compare Text

Partial Module bmBase
    Function StartProg(psProg As String, _
                                  Optional psArg As String = "", _
                                  Optional piWindowStyle As Integer = vbHide) As Object
        'Function: プログラム起動
        '  Arguments:
        '      psProg          起動するプログラムのパス(必須)
        '      psArg           パラメータ
        '      piWindowStyle   画面モード (vbHide=非表示、2=最大化、その他=元の大きさで表示)
        '  Returns:
        '  History:
        '      Created: 2008/07/04
        '
        On Error GoTo ErrHandler
        ' The result stays False until Start returns, so a missing file or a failed start goes to
        ' ErrHandler, is logged with the program path, and returns False.
        StartProg = False
        'Process オブジェクトを作成する
        Dim stInfo As New System.Diagnostics.Process()

        '起動するファイルのパスを指定する
        stInfo.StartInfo.FileName = psProg
        '起動するファイル ディレクトリ指定
        If InStr(psProg, "\") > 0 Then
            ' A path containing a backslash runs in its own folder, while a bare program name runs
            ' in App.Path.
            stInfo.StartInfo.WorkingDirectory = GetPath(psProg)
        Else
            stInfo.StartInfo.WorkingDirectory = App.Path
        End If
        'パラメータ
        If Not psArg = "" Then stInfo.StartInfo.Arguments = psArg
        'ウィンドウの表示方法
        If piWindowStyle = vbHide Then
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Hidden    '非表示
            ' Hidden mode also sets CreateNoWindow so that a console program opens no console
            ' window. No other mode sets it.
            stInfo.StartInfo.CreateNoWindow = True          'コンソールの表示しない
        ElseIf piWindowStyle = 2 Then
            ' A style value of 2 selects Maximized, and any value other than vbHide or 2 shows the
            ' window at normal size.
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Maximized    '最大化
        Else
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Normal    '通常
        End If

        'アプリケーションの起動
        stInfo.Start()
        StartProg = True
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorSave("StartProg:" & psProg, "")
        GoTo ExitHandler
        Resume Next
    End Function
    Sub StartDoc(psCmd As String, Optional piWindowStyle As Integer = vbNormalFocus)
        'プログラム、ドキュメントを起動する
        'Arguments:
        '  Returns:
        '  History:
        '      Created: 2011/02/10
        On Error GoTo ErrHandler
        Dim lsPath As String = "", lsArg As String = ""
        Dim liPos As Integer = 0
        ' The command is split at its first space, so the program path must not contain one. For
        ' "C:\a\b.exe /x y", the path is "C:\a\b.exe" and the arguments are " /x y", with the
        ' leading space kept by Mid.
        liPos = InStr(psCmd, " ")            'パラメータ位置
        If liPos <= 0 Then
            lsPath = psCmd
        Else
            lsPath = Mid(psCmd, 1, liPos - 1)
            lsArg = Mid(psCmd, liPos)
        End If
        'Process オブジェクトを作成する
        Dim stInfo As New System.Diagnostics.Process()
        stInfo.StartInfo.FileName = lsPath
        ' Unlike StartProg, a bare program name leaves the working directory at the Process
        ' default and does not use App.Path.
        If InStr(lsPath, "\") > 0 Then
            stInfo.StartInfo.WorkingDirectory = GetPath(lsPath)
        End If
        '文書ファイルを指定する
        stInfo.StartInfo.Arguments = lsArg
        'ウィンドウの表示方法
        If piWindowStyle = vbNormalFocus Then                       'vbNormalFocus
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        ElseIf piWindowStyle = 2 Then                               '最大化
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
        Else                                                    'その他(最小化)
            ' Any style other than vbNormalFocus or 2, vbHide included, falls here and starts
            ' minimized without a console window.
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            stInfo.StartInfo.CreateNoWindow = True  'コンソールを表示しない
        End If
        'アプリケーションの起動
        stInfo.Start()
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrHandler:
        ErrorProc("StartDoc")
        GoTo ExitHandler
        Resume Next
    End Sub
    Function ShellAndWait(psCmd As String, _
                         Optional piWindowStyle As Integer = vbNormalFocus, _
                         Optional piWaitSec As Integer = 0) As Boolean
        '別プログラムの実行し、終了を待つ
        'Arguments:
        '  Returns:
        '  History:
        '      Created: 2009/08/01
        On Error GoTo ErrHandler
        ' Returns True only after the process has exited, either within the timeout or after an
        ' unbounded wait. A start failure or a timeout returns False.
        ShellAndWait = False
        Dim lsPath As String = "", lsArg As String = ""
        Dim liPos As Integer = 0
        liPos = InStr(psCmd, " ")            'パラメータ位置
        If liPos <= 0 Then
            lsPath = psCmd
        Else
            lsPath = Mid(psCmd, 1, liPos - 1)
            lsArg = Mid(psCmd, liPos)
        End If
        'Processの起動
        Dim stInfo As New System.Diagnostics.Process()
        stInfo.StartInfo.FileName = lsPath
        If InStr(lsPath, "\") > 0 Then
            stInfo.StartInfo.WorkingDirectory = GetPath(lsPath)
        Else
            stInfo.StartInfo.WorkingDirectory = App.Path
        End If
        stInfo.StartInfo.Arguments = lsArg
        '起動するファイルのウィンドウの表示の仕方を指定する
        If piWindowStyle = vbNormalFocus Then
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        Else
            ' Every style other than vbNormalFocus hides the window.
            stInfo.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If
        '起動する
        stInfo.Start()
        ' The wait is given in seconds and converted to milliseconds, so 5 waits 5000 ms. A zero
        ' or negative value waits with no limit. The Integer product overflows above about 2147483
        ' seconds, which raises an error and returns False.
        If piWaitSec > 0 Then
            stInfo.WaitForExit(piWaitSec * 1000)
            If stInfo.HasExited = False Then
                ' On timeout the process is killed, closed, and the function returns False.
                stInfo.Kill()
                stInfo.Close()
                GoTo ExitHandler
            End If
        Else
            '起動したプロセスが終了するまで待機する
            stInfo.WaitForExit()        '2010/07/20 Start/Closeの間にする
        End If
        'Processを解放する
        stInfo.Close()
        ShellAndWait = True
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorSave("ShellAndWait", "")
        GoTo ExitHandler
        Resume Next
    End Function
    Public Function TrimFS(ByVal pString As String) As String
        On Error GoTo ErrHandler
        ' Surrounding spaces are trimmed first, and then every CR and LF is removed, including
        ' interior ones. So " a" & vbCrLf & "b " gives "ab", but "a " & vbCrLf gives "a ", because
        ' the trailing space was not at the end when Trim ran.
        TrimFS = Trim(pString).Replace(vbCr, "").Replace(vbLf, "")
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorSave("TrimFS", "")
        GoTo ExitHandler
        Resume Next
    End Function
    Public Function ValFS(ByVal psValue As String) As Decimal
        '数値に変換する
        '  Arguments:
        '  Returns:
        '  History:
        '      Created: 2010/07/03
        On Error GoTo ErrHandler
        ' Empty input, and text that is not numeric and has no "%" or "=", yields 0. Val reads
        ' only the leading numeric part, so "12.5%" gives 12.5 and "abc%" gives 0.
        ValFS = 0
        If psValue = "" Then Exit Function
        If InStr(psValue, "%") > 0 Then
            ValFS = Val(Replace(psValue, "%", ""))
        ElseIf InStr(psValue, "=") > 0 Then
            ValFS = Val(Replace(psValue, "=", ""))
        ElseIf IsNumeric(psValue) Then
            If InStr(psValue, ",") > 0 Then
                ' Val stops at a comma, so commas are removed first: "1,234" gives 1234 rather
                ' than 1.
                ValFS = Val(Replace(psValue, ",", ""))
            Else
                ValFS = Val(psValue)
            End If
        End If
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("ValFS")
        GoTo ExitHandler
        Resume Next
    End Function
    Function IsDate(psDate As String) As Boolean
        '日付型の判断
        '※IsDate()で、数値のみは日付と判断した。2011/02/25
        '※IsDate()で、nullは日付と判断した。  2011/02/23
        '※条件　５月２ -> 2015/05/02と判断した。2014/10/16
        psDate = Trim(psDate)
        ' This function shadows Information.IsDate inside the module, so FormatFS calls this
        ' stricter test. It rejects blank text, any trimmed string shorter than 8 characters such
        ' as "12345", and any text containing a comma, before deferring to the library check.
        If psDate = "" Then
            IsDate = False
        ElseIf psDate.Length < 8 Then     '2015/05/04
            IsDate = False
        ElseIf InStr(psDate, ",") > 0 Then
            IsDate = False
        Else
            IsDate = Microsoft.VisualBasic.Information.IsDate(psDate)
        End If
    End Function
    Function FormatFS(pdDate As Date, psFormat As String) As String
        'Function: 日付書式変換
        '  Arguments:
        '  Returns:
        '  History:
        '      Created: 2011/01/14
        On Error GoTo ErrHandler
        ' Uppercase tokens are rewritten into .NET custom format tokens: YY becomes yy (year), DD
        ' becomes dd (day), hh becomes HH (24-hour) and SS becomes ss (seconds). MM is left as the
        ' month, so "YYYY/MM/DD hh:mm:SS" becomes "yyyy/MM/dd HH:mm:ss".
        psFormat = Replace(psFormat, "YY", "yy")
        psFormat = Replace(psFormat, "DD", "dd")
        psFormat = Replace(psFormat, "hh", "HH")
        psFormat = Replace(psFormat, "SS", "ss")
        FormatFS = Format(pdDate, psFormat)              'ローカル日付書式への変換

ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("FormatFS")
        GoTo ExitHandler
        Resume Next
    End Function
    Function FormatFS(psText As String, psFormat As String) As String
        On Error GoTo ErrHandler
        psText = Trim(psText)
        If psText = "" Then
            FormatFS = ""
            Exit Function
        End If
        ' Dates are tested first and numbers second. Anything else is returned trimmed but
        ' otherwise unchanged. "1,234" fails IsDate because of its comma, passes IsNumeric,
        ' becomes 1234, and with format "#,##0" comes back as "1,234".
        If IsDate(psText) Then
            psFormat = Replace(psFormat, "YY", "yy")
            psFormat = Replace(psFormat, "DD", "dd")
            psFormat = Replace(psFormat, "hh", "HH")
            psFormat = Replace(psFormat, "SS", "ss")
            FormatFS = Format(CVDate(psText), psFormat)
        ElseIf IsNumeric(psText) Then
            psText = Replace(psText, ",", "")       '1000区切り
            FormatFS = Format(ValFS(psText), psFormat)
        Else
            FormatFS = psText
        End If
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("FormatFS")
        GoTo ExitHandler
        Resume Next
    End Function
    ''' <summary>
    ''' The Integer and Decimal overloads pass psFormat to Format unchanged, without the token
    ''' rewriting used for dates.
    ''' </summary>
    Function FormatFS(piNum As Integer, psFormat As String) As String
        On Error GoTo ErrHandler
        FormatFS = Format(piNum, psFormat)
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("FormatFS")
        GoTo ExitHandler
        Resume Next
    End Function
    Function FormatFS(piNum As Decimal, psFormat As String) As String
        On Error GoTo ErrHandler
        FormatFS = Format(piNum, psFormat)
ExitHandler:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("FormatFS")
        GoTo ExitHandler
        Resume Next
    End Function
    Sub SplitFS(psTest As String, piLen As Integer, ByRef psLine1 As String, ByRef psLine2 As String)
        '２行に分割
        'Arguments:
        '      psTest   対象文字列(r/o)
        '      piLen    対象バイト数(r/o)
        '      psLine1  分割位置までの文字(戻り)
        '      psLine2  残りの文字(戻り)
        'Remark:
        '  //Usage:
        '  psLine1, psLine2 = CmnSubs.SplitFS("テスト01234006" ,12 )
        'History:
        '  01/08/07
        On Error GoTo ErrHandler
        Dim bytText() As Byte                   '文字列配列
        Dim bytLine1() As Byte                  '文字列配列1
        Dim bytLine2() As Byte                  '文字列配列2
        Dim lngAllByte As Integer               '全文字列のバイト
        Dim lngDouLen As Integer                'ダブルバイト配列の合計サイズ
        Dim lngCount As Integer                 '文字列位置
        Dim lngCut As Integer                   'カットバイト数
        Dim bytTmp() As Byte                    '文字列変換用

        ' Empty input clears both outputs.
        If psTest = "" Then                     'No Data
            psLine1 = ""
            psLine2 = ""
            Exit Sub
        End If

        'バイト列へ変換
        bytText = System.Text.Encoding.Unicode.GetBytes(psTest)
        '文字'byteへ変換
        bytText = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, bytText)

        'バイト長　比較
        lngAllByte = bytText.Length()
        ' Text that fits is returned whole in psLine1, with no padding added.
        If lngAllByte <= piLen Then
            psLine1 = psTest
            psLine2 = ""
            Exit Sub
        End If

        ' The cut falls after the last whole character within piLen bytes (a trail byte is above
        ' 127 too, so the byte at the cut cannot tell). A piLen below 1 puts all in psLine2.
        lngCut = 0
        ' This scan finds the longest character prefix whose byte count is at most piLen. For
        ' three two-byte characters and a piLen of 3, the one-character prefix uses 2 bytes and
        ' the two-character prefix uses 4, so lngCut is 2.
        For lngCount = 1 To psTest.Length                 'マルチバイト文字列の場合
            If System.Text.Encoding.Default.GetByteCount(psTest.Substring(0, lngCount)) > piLen Then Exit For
            lngCut = System.Text.Encoding.Default.GetByteCount(psTest.Substring(0, lngCount))
        Next
        'キリのいいところでカット
        lngDouLen = lngAllByte - lngCut               'ダブルバイトの配列確保

        ' When lngCut is 0, ReDim with -1 creates an empty array, so psLine1 decodes to an empty
        ' string before it is padded.
        ReDim bytLine1(lngCut - 1)    '１行目の文字列配列確保
        ReDim bytLine2(lngDouLen - 1)   '２行目の文字列配列確保

        '１行目
        For lngCount = 0 To lngCut - 1
            bytLine1(lngCount) = bytText(lngCount)
        Next
        '２行目
        For lngCount = lngCut To lngAllByte - 1
            bytLine2(lngCount - lngCut) = bytText(lngCount)
        Next
        '１行目.変換
        bytTmp = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, bytLine1)
        psLine1 = System.Text.Encoding.Unicode.GetString(bytTmp)
        ' Padding fills psLine1 out to exactly piLen bytes when the cut falls short of piLen. In
        ' the example above, this adds one space to make up the 3 bytes.
        If piLen > lngCut Then
            psLine1 = psLine1 & Space(piLen - lngCut)
        End If
        '２行目.変換
        bytTmp = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, bytLine2)
        ' The remainder is split only once and is not padded, so psLine2 may be longer than piLen
        ' bytes.
        psLine2 = System.Text.Encoding.Unicode.GetString(bytTmp)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrHandler:
        ErrorProc("SplitFS")
        GoTo ExitHandler
        Resume Next
    End Sub

End Module
