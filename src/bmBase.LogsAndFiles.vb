Option Compare Text

Imports System.Text
Imports System.IO

Partial Module bmBase

    ''' <summary>
    ''' Formats a date by name. An empty psDispFmt falls back to gCalendar. The listed formats are
    ''' built by hand with gDateSep between parts, and anything else goes to Format. Option Compare
    ''' Text makes the Select ignore case, so yyyy/mm/dd takes the hand-built branch.
    ''' </summary>
    Public Function DateDisp(ByVal pDate As Date, Optional ByVal psDispFmt As String = "") As String
        Dim lsDate As String
        Dim lsYYY As String
        Dim lsMM As String
        Dim lsDD As String

        If psDispFmt = "" Then psDispFmt = gCalendar

        lsMM = Format(pDate.Month, "00")
        lsDD = Format(pDate.Day, "00")


        Select Case psDispFmt
            Case "CCCMMDD"
                ' The C formats subtract 1911 from the year. For 2024-03-05, CCCMMDD gives
                ' 1130305, and CCC/MM/DD gives 113/03/05 when gDateSep is a slash.
                lsYYY = Format(pDate.Year - 1911, "000")
                lsDate = lsYYY & lsMM & lsDD
            Case "CCMMDD"
                ' Two-digit C years keep the last two digits, so 113 becomes 13, and 2024-03-05 in
                ' CCMMDD gives 130305.
                lsYYY = Right(Format(pDate.Year - 1911, "00"), 2)
                lsDate = lsYYY & lsMM & lsDD
            Case "YYYY/MM"
                lsYYY = Format(pDate.Year, "0000")
                lsDate = lsYYY & gDateSep & lsMM
            Case "YYMMDD"
                lsYYY = Right(Format(pDate.Year, "0000"), 2)
                lsDate = lsYYY & lsMM & lsDD
            Case "CCC/MM/DD"
                lsYYY = Format(pDate.Year - 1911, "000")
                lsDate = lsYYY & gDateSep & lsMM & gDateSep & lsDD
            Case "CC/MM/DD"
                lsYYY = Right(Format(pDate.Year - 1911, "00"), 2)
                lsDate = lsYYY & gDateSep & lsMM & gDateSep & lsDD
            Case "YYYY/MM/DD"
                lsYYY = Format(pDate.Year, "0000")
                lsDate = lsYYY & gDateSep & lsMM & gDateSep & lsDD
            Case "YY/MM/DD"
                lsYYY = Right(Format(pDate.Year, "0000"), 2)
                lsDate = lsYYY & gDateSep & lsMM & gDateSep & lsDD

            Case Else
                ' Any other pattern is passed to Format as it is, and gDateSep is not used.
                lsDate = Format(pDate, psDispFmt)
        End Select

        Return lsDate

    End Function

    ''' <summary>
    ''' Reads a date in the layout named by gCalendar, which is not a parameter. It always returns
    ''' YYYY/MM/DD joined by slashes, whatever gDateSep is. Positions assume a one-character
    ''' separator. An unknown gCalendar returns an empty string, and short input yields short or
    ''' empty parts rather than an error.
    ''' </summary>
    Public Function DateSave(ByVal psDate As String) As String

        Dim lsDate As String
        Dim lsYYY As String
        Dim lsMM As String
        Dim lsDD As String

        Select Case gCalendar
            Case "CCCMMDD"
                ' Example: CCCMMDD input 1130305 gives 113 + 1911 = 2024, so the result is
                ' 2024/03/05.
                lsYYY = Val(Mid(psDate, 1, 3)) + 1911
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 6, 2)
            Case "CCMMDD"
                ' Two-digit C years add 2011 here, so CCMMDD input 130305 gives 13 + 2011 = 2024,
                ' which makes 2024/03/05.
                lsYYY = Val(Mid(psDate, 1, 2)) + 2011
                lsMM = Mid(psDate, 3, 2)
                lsDD = Mid(psDate, 5, 2)
            Case "YYYY/MM"
                lsYYY = Mid(psDate, 1, 4)
                lsMM = Mid(psDate, 6, 2)
                ' YYYY/MM has no day, so the first of the month is supplied.
                lsDD = "01"
            Case "YYMMDD"
                lsYYY = "20" & Mid(psDate, 1, 2)
                lsMM = Mid(psDate, 3, 2)
                lsDD = Mid(psDate, 5, 2)
            Case "CCC/MM/DD"
                lsYYY = Val(Mid(psDate, 1, 3)) + 1911
                lsMM = Mid(psDate, 5, 2)
                lsDD = Mid(psDate, 8, 2)
            Case "CC/MM/DD"
                lsYYY = Val(Mid(psDate, 1, 2)) + 2011
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 7, 2)
            Case "YYYY/MM/DD"
                lsYYY = Mid(psDate, 1, 4)
                lsMM = Mid(psDate, 6, 2)
                lsDD = Mid(psDate, 9, 2)
            Case "YY/MM/DD"
                lsYYY = "20" & Mid(psDate, 1, 2)
                lsMM = Mid(psDate, 4, 2)
                lsDD = Mid(psDate, 7, 2)
            Case Else
                Return ""
        End Select

        lsDate = String.Concat(lsYYY, "/", lsMM, "/", lsDD)

        Return lsDate

    End Function

    ''' <summary>
    ''' Dumps the string's UTF-16 little-endian bytes, two per character, so AB gives 41 00 42 00
    ''' with a trailing space, and a break every piLineLen bytes.
    ''' </summary>
    Public Function HexDump(ByVal psText As String, Optional ByVal piLineLen As Integer = 10) As String
        If psText = "" Then Return ""
        HexDump = HexDumpA(System.Text.Encoding.Unicode.GetBytes(psText), piLineLen)
    End Function

    Public Function HexOut(ByVal psText As String) As String
        If psText = "" Then Return ""
        ' A line length of -1 turns breaks off, and the empty separator packs the digits together,
        ' so AB gives 41004200: four digits per character, low byte first.
        HexOut = HexDumpA(System.Text.Encoding.Unicode.GetBytes(psText), -1, "")
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits followed by psSep, with a trailing separator
    ''' after the last byte. When piLineLen is positive, a CrLf goes before each byte whose index is
    ''' a multiple of it, but never before the first. For example, 12 bytes at the default 10 give
    ''' two lines, of 10 and 2 entries.
    ''' </summary>
    Public Function HexDumpA(ByVal pByteArray() As Byte, Optional ByVal piLineLen As Integer = 10, Optional ByVal psSep As String = " ") As String

        If pByteArray.Length = 0 Then Return ""

        Dim I As Integer
        Dim J As Integer

        Dim lsHex As String
        Dim lsLine As String = ""

        For I = 0 To pByteArray.Length - 1

            If piLineLen > 0 AndAlso I > 0 AndAlso I Mod piLineLen = 0 Then
                lsLine &= vbCrLf
            End If

            lsHex = Hex(pByteArray(I))
            ' Hex drops leading zeros, so a byte of 10 comes back as A and is padded to 0A.
            If lsHex.Length = 1 Then lsHex = "0" & lsHex
            lsLine &= lsHex & psSep
        Next
        Return lsLine

    End Function

    ''' <summary>
    ''' XORs each character code with the key character at the same position modulo the key length,
    ''' with j starting at 0. Running the result through again with the same key undoes it, for
    ''' characters whose codes Asc and Chr carry unchanged.
    ''' </summary>
    Public Function Encrypt(ByVal strInput As String, Optional ByVal strKey As String = "ID_KIT") As String
        Dim i As Long, j As Long

        For i = 1 To Len(strInput)
            Mid$(strInput, i, 1) = Chr(Asc(Mid$(strInput, i, 1)) Xor Asc(Mid$(strKey, j + 1, 1)))
            j = (j + 1) Mod Len(strKey)
        Next
        Encrypt = strInput
    End Function

    ''' <summary>
    ''' Enter and Down both move focus forward by sending Tab to the active window; Up sends
    ''' Shift+Tab; other keys do nothing.
    ''' </summary>
    Public Sub KeyMove(ByVal KeyCode As System.Windows.Forms.Keys)
        Select Case KeyCode
            Case Keys.Enter
                SendKeys.Send("{TAB}")
            Case Keys.Down
                SendKeys.Send("{TAB}")
            Case Keys.Up
                SendKeys.Send("+{TAB}")
        End Select
    End Sub

    ''' <summary>
    ''' Centres the form in the primary screen's working area. A form larger than that area gets a
    ''' negative Top or Left, and errors are ignored.
    ''' </summary>
    Public Sub CCenterForm(ByVal frm As Form)
        Dim SW, SH, ST, SL As Integer

        On Error Resume Next
        If frm Is Nothing Then Return
        SW = Screen.PrimaryScreen.WorkingArea.Width
        SH = Screen.PrimaryScreen.WorkingArea.Height
        ST = Int((SH - frm.Size.Height) / 2)
        SL = Int((SW - frm.Size.Width) / 2)
        frm.Top = ST
        frm.Left = SL

    End Sub

    ''' <summary>
    ''' Puts the form flush against the bottom-right corner of the primary screen's working area;
    ''' errors are ignored.
    ''' </summary>
    Public Sub RBottomForm(ByVal frm As Form)
        Dim SW, SH, ST, SL As Integer

        On Error Resume Next
        If frm Is Nothing Then Return
        SW = Screen.PrimaryScreen.WorkingArea.Width
        SH = Screen.PrimaryScreen.WorkingArea.Height
        ST = SH - frm.Size.Height
        SL = SW - frm.Size.Width
        frm.Top = ST
        frm.Left = SL

    End Sub

    ''' <summary>
    ''' Must run while an error is active, because it reads Err. It shows the error in a blocking
    ''' message box titled with the procedure name, then appends a timestamped line to gERRFile. It
    ''' has no handler of its own, so a failure to open gERRFile goes back to the caller.
    ''' </summary>
    Public Sub ErrorProc(ByVal psProcedureName As String)
        Dim lsLogMsg As String

        lsLogMsg = "Err(" & Err.Number & ") => " & Err.Description
        MsgBox(lsLogMsg, MsgBoxStyle.Critical, psProcedureName)

        Dim oWriter As StreamWriter

        oWriter = New StreamWriter(gERRFile, True, System.Text.Encoding.Default)

        lsLogMsg = Format(Now(), "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: " & lsLogMsg
        oWriter.WriteLine(lsLogMsg)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Writes the same log line as ErrorProc, but shows no message box and can target another file.
    ''' Err is read before On Error Resume Next, so the line holds the caller's error; write
    ''' failures after that are ignored.
    ''' </summary>
    Public Sub ErrorSave(ByVal psProcedureName As String, Optional ByVal psFile As String = "")
        Dim lsLogMsg As String
        Dim lsFile As String

        lsLogMsg = Format(Now(), "yyyy-MM-dd HH:mm:ss") & " [" & psProcedureName & "]: Err(" & Err.Number & ") => " & Err.Description

        If psFile = "" Then
            lsFile = gERRFile
        Else
            lsFile = psFile
        End If

        On Error Resume Next
        Dim oWriter As StreamWriter

        oWriter = New StreamWriter(lsFile, True, System.Text.Encoding.Default)
        oWriter.WriteLine(lsLogMsg)
        oWriter.Close()
    End Sub


    Public Sub WriteLog(ByVal psLogMsg As String)
        WriteLog(psLogMsg, gLOGFile)
    End Sub

    ''' <summary>
    ''' Appends "yyyy-MM-dd HH:mm:ss =&gt; message" to the file in the system default encoding. An
    ''' empty file name or message writes nothing.
    ''' </summary>
    Public Sub WriteLog(ByVal LogMsg As String, ByVal FileName As String)
        Dim lsLogMsg As String

        If FileName = "" Then Return
        If LogMsg = "" Then Return

        Dim liTry As Integer

        liTry = 0
TryAgain:
        ' Each failed attempt pauses and retries while liTry is at most 3, so there are up to four
        ' attempts in all; the timestamp is taken again on each one.
        Try
            liTry = liTry + 1

            lsLogMsg = Format(Now(), "yyyy-MM-dd HH:mm:ss")
            lsLogMsg = lsLogMsg & " => "
            lsLogMsg = lsLogMsg & LogMsg

            Dim oWriter As StreamWriter

            oWriter = New StreamWriter(FileName, True, System.Text.Encoding.Default)
            oWriter.WriteLine(lsLogMsg)
            oWriter.Close()
        Catch ex As Exception
            If liTry <= 3 Then
                Pause(0.1)
                GoTo TryAgain
            End If
            ' After the last attempt, the failure goes to ErrorSave, which writes it to gERRFile,
            ' or nowhere if that write also fails.
            ErrorSave("WriteLog:" & FileName)
        End Try

    End Sub

    ''' <summary>
    ''' Appends the text plus a line break. The default encoding is used when none is given, and any
    ''' write error is swallowed.
    ''' </summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFileName As String, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim lsTempText As String
        Dim loSW As StreamWriter

        If psFileName = "" Then Return

        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default

            loSW = New StreamWriter(psFileName, True, pEncoding)
            loSW.WriteLine(psText)
            loSW.Close()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Like WriteText, but writes without a line break and shows write errors in a message box.
    ''' </summary>
    Public Sub WriteStr(ByVal psText As String, ByVal psFileName As String, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        Dim lsTempText As String
        Dim loSW As StreamWriter

        If psFileName = "" Then Return

        Try
            If pEncoding Is Nothing Then pEncoding = System.Text.Encoding.Default

            loSW = New StreamWriter(psFileName, True, pEncoding)
            loSW.Write(psText)
            loSW.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The public WriteErr overloads differ only in tag and target file; they default to an empty
    ''' tag and gERRFile.
    ''' </summary>
    Public Sub WriteErr(ByVal ex As System.Exception)
        WriteErr("", ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As System.Exception, ByVal psTag As String)
        WriteErr(psTag, ex.Message, ex.Source, "", gERRFile)
    End Sub

    Public Sub WriteErr(ByVal ex As System.Exception, ByVal psTag As String, ByVal psFileName As String)
        WriteErr(psTag, ex.Message, ex.Source, "", psFileName)
    End Sub

    ''' <summary>
    ''' Builds "timestamp [tag] message" and, when psExtraMsg is set, a second line indented by 16
    ''' spaces. The text goes out through WriteText, so write failures leave no trace.
    ''' </summary>
    Private Sub WriteErr(ByVal psTag As String, ByVal psErrMsg As String, ByVal psSource As String, ByVal psExtraMsg As String, ByVal psFileName As String)
        Dim lsLogMsg As String

        On Error Resume Next
        lsLogMsg = Format(Now, "yyyy-MM-dd HH:mm:ss")
        lsLogMsg = lsLogMsg & " [" & psTag & "] " & psErrMsg
        If psExtraMsg <> "" Then lsLogMsg = lsLogMsg & vbCrLf & Space(16) & "Log => " & psExtraMsg
        bmBase.WriteText(lsLogMsg, psFileName)
    End Sub

    ''' <summary>
    ''' Strips one leading and one trailing quote, single or double, each checked on its own, so a
    ''' mixed pair around abc also gives abc. Strings shorter than two characters come back
    ''' unchanged.
    ''' </summary>
    Public Function UnQuot(ByVal psString As String) As String
        On Error Resume Next
        Dim liStart As Integer = 1
        Dim liSize As Integer = psString.Length
        If liSize < 2 Then Return psString

        If psString = "''" Then Return ""
        If psString = """""" Then Return ""

        If Left(psString, 1) = "'" Or Left(psString, 1) = """" Then
            liStart = 2
            liSize = liSize - 1
        End If

        If Right(psString, 1) = "'" Or Right(psString, 1) = """" Then
            liSize = liSize - 1
        End If
        ' When only two quote characters of different kinds remain, liSize is 0 and the input
        ' comes back unchanged.
        If liSize < 1 Then Return psString

        Return Mid(psString, liStart, liSize)
    End Function

    ''' <summary>
    ''' Accepts only strings that start with &amp;H; Nothing, two characters or fewer, or another
    ''' prefix give pDefColor. With pbVB6, the digits are padded to six, the first and last pairs
    ''' are swapped, and FF is put in front: &amp;H0000FF becomes &amp;HFFFF0000. Errors are logged
    ''' through ErrorSave, and the result was preset to pDefColor.
    ''' </summary>
    Public Function TranlateColor(ByVal psColorString As String, ByVal pDefColor As Color, Optional ByVal pbVB6 As Boolean = False) As Color

        On Error GoTo L1
        TranlateColor = pDefColor
        If psColorString Is Nothing Then Exit Function
        If psColorString.Length <= 2 Then Return pDefColor
        If psColorString.Substring(0, 2) <> "&H" Then Return pDefColor

        Dim lsColorStr As String = psColorString
        If pbVB6 = True Then
            lsColorStr = psColorString.Substring(2)
            ' Right keeps only the last six digits, so eight-digit input loses its first two.
            lsColorStr = Right(New String("0", 6) & lsColorStr, 6)
            lsColorStr = "&HFF" & lsColorStr.Substring(4, 2) & lsColorStr.Substring(2, 2) & lsColorStr.Substring(0, 2)
        End If

        Return ColorTranslator.FromHtml(lsColorStr)
L1:
        On Error Resume Next
        ErrorSave("TranlateColor")
        Resume Next
        Return TranlateColor

    End Function

    ''' <summary>
    ''' Strings starting with a hash go straight to FromHtml. Strings starting with &amp;H are
    ''' always read with the first and last digit pairs swapped, behind #FF; for example, &amp;HFF
    ''' becomes #FFFF0000. Other prefixes, or two characters or fewer, give pDefColor.
    ''' </summary>
    Public Function TransLateColor(ByVal psColorString As String, ByVal pDefColor As Color) As Color
        If psColorString.Length <= 2 Then Return pDefColor
        If Left(psColorString, 1) = "#" Then
            Return ColorTranslator.FromHtml(psColorString)
        End If

        If Left(psColorString, 2) <> "&H" Then Return pDefColor

        Dim lsColorStr As String = psColorString
        lsColorStr = Mid(psColorString, 3)
        lsColorStr = Right(New String("0", 6) & lsColorStr, 6)
        lsColorStr = "#FF" & lsColorStr.Substring(4, 2) & lsColorStr.Substring(2, 2) & lsColorStr.Substring(0, 2)
        Return ColorTranslator.FromHtml(lsColorStr)


    End Function


    ''' <summary>
    ''' Reverses that reading. ToArgb in X8 gives AARRGGBB, and the pairs are rearranged to
    ''' &amp;HBBGGRR, dropping alpha; red 12, green 34, blue 56 in hex give &amp;H563412.
    ''' </summary>
    Public Function Color2VB6Str(ByVal pColor As Color) As String
        On Error GoTo L1
        Dim lsColor As String = ""
        lsColor = pColor.ToArgb().ToString("X8")
        Color2VB6Str = "&H" & Mid(lsColor, 7) & Mid(lsColor, 5, 2) & Mid(lsColor, 3, 2)
        Exit Function
L1:
        On Error Resume Next
        ErrorProc("Color2VB6Str")
        Resume Next
    End Function

    ''' <summary>
    ''' Same conversion as TransLateColor, but it falls back to White instead of a caller's default.
    ''' </summary>
    Public Function ColorFromVB6(ByVal psVB6ColorStr As String) As Color
        If psVB6ColorStr.Length <= 2 Then Return Color.White
        If Left(psVB6ColorStr, 1) = "#" Then
            Return ColorTranslator.FromHtml(psVB6ColorStr)
        End If

        If Left(psVB6ColorStr, 2) <> "&H" Then Return Color.White

        Dim lsColorStr As String = psVB6ColorStr
        lsColorStr = Mid(psVB6ColorStr, 3)
        lsColorStr = Right(New String("0", 6) & lsColorStr, 6)
        lsColorStr = "#FF" & lsColorStr.Substring(4, 2) & lsColorStr.Substring(2, 2) & lsColorStr.Substring(0, 2)
        Return ColorTranslator.FromHtml(lsColorStr)

    End Function

    ''' <summary>
    ''' Reads the input in groups of four hex digits, low byte first, so 4100 becomes &amp;H0041,
    ''' character code 65. Fewer than four characters return an empty string, and characters past
    ''' the last full group are dropped. The decoded text then goes through Encrypt with its default
    ''' key.
    ''' </summary>
    Public Function DecryptPWD(ByVal psPWD As String) As String
        Dim piMod As Object
        Dim lsASC As String
        Dim lsPWD As String
        Dim lsTemp As String

        If Len(psPWD) < 4 Then Return ""
        piMod = Len(psPWD) Mod 4

        lsPWD = ""
        lsTemp = psPWD

        Do While Len(lsTemp) >= 4
            lsASC = Left(lsTemp, 4)
            lsTemp = Mid(lsTemp, 5)
            lsPWD = lsPWD & Chr("&H" + Right(lsASC, 2) + Left(lsASC, 2))
        Loop

        DecryptPWD = Encrypt(lsPWD)

    End Function

    ''' <summary>
    ''' Applies the same XOR as Encrypt with the same fixed key, then HexOut, so each character
    ''' becomes four hex digits, low byte first: the layout DecryptPWD reads back.
    ''' </summary>
    Public Function IDCryptB(ByVal pInStr As String) As String
        Dim i As Long
        Dim j As Long
        Dim lsInpStr As String
        Dim lsKey As String

        lsInpStr = pInStr
        lsKey = "ID_KIT"

        For i = 1 To Len(lsInpStr)
            Mid$(lsInpStr, i, 1) = Chr(Asc(Mid$(lsInpStr, i, 1)) Xor Asc(Mid$(lsKey, j + 1, 1)))
            j = (j + 1) Mod Len(lsKey)
        Next

        IDCryptB = HexOut(lsInpStr)
    End Function

    ''' <summary>
    ''' Checks an eight-digit number. Each digit is multiplied by its weight from 1,2,1,2,1,2,4,1,
    ''' each product is reduced to the sum of its digits, and the total must end in 0. When the
    ''' seventh digit is 7, its term is left out and a total ending in 9 also passes. Example:
    ''' 12345675 sums to 29 without the seventh term, and 29 + 1 = 30, so it passes.
    ''' </summary>
    Public Function CheckBNo(ByVal psBNo As String) As Boolean
        Dim lbResult As Boolean
        Dim liKey() As Integer
        Dim liBNo As Integer
        Dim liSum As Integer

        lbResult = False
        If Len(psBNo) <> 8 Then
            lbResult = False
        ElseIf Not IsNumeric(psBNo) Then
            lbResult = False
        Else

            ReDim liKey(7)
            For liBNo = 0 To 7
                liKey(liBNo) = Val(Mid(psBNo, liBNo + 1, 1))
            Next

            liKey(0) *= 1
            liKey(1) *= 2
            liKey(2) *= 1
            liKey(3) *= 2
            liKey(4) *= 1
            liKey(5) *= 2
            liKey(6) *= 4
            liKey(7) *= 1

            For liBNo = 0 To 7
                ' Products reach at most 36, and Int(x/10) + x Mod 10 turns 18 into 9 and 28 into
                ' 10.
                liKey(liBNo) = Int(liKey(liBNo) / 10) + liKey(liBNo) Mod 10
            Next

            liSum = 0
            For liBNo = 0 To 7
                If liBNo <> 6 Or Mid(psBNo, liBNo + 1, 1) <> "7" Then
                    liSum += liKey(liBNo)
                End If
            Next

            If Mid(psBNo, 7, 1) <> "7" Then
                If ((liSum Mod 10) <> 0) Then GoTo Bad_Number
                GoTo Good_Number
            Else
                If ((liSum Mod 10) <> 0) And ((liSum + 1) Mod 10 <> 0) Then GoTo Bad_Number
                GoTo Good_Number
            End If
Bad_Number:
            lbResult = False
            GoTo Exit_CheckBNo
Good_Number:
            lbResult = True
        End If
Exit_CheckBNo:
        CheckBNo = lbResult
    End Function

    ''' <summary>
    ''' Wraps Application.DoEvents so pending window messages get handled; DispCD calls it between
    ''' commands.
    ''' </summary>
    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' GetPath, GetFileName and GetFileExt return an empty string for blank or all-space names;
    ''' otherwise FileInfo splits the path string.
    ''' </summary>
    Public Function GetPath(ByVal psFileName As String) As String
        If psFileName.Trim = "" Then Return ""
        Dim loFileInfo As New FileInfo(psFileName)
        Return loFileInfo.DirectoryName
    End Function

    ''' <summary>
    ''' Reads the whole file in the system default encoding. The result starts as an empty string,
    ''' and errors are shown and logged through ErrorProc.
    ''' </summary>
    Public Function GetFileText(ByVal psFileName As String) As String

        On Error GoTo L1
        GetFileText = ""
        Dim loReader As StreamReader = New StreamReader(psFileName, Encoding.Default)
        Dim lsText As String
        lsText = loReader.ReadToEnd
        loReader.Close()
        GetFileText = lsText
        Exit Function
L1:
        On Error Resume Next
        ErrorProc("GetFileText")
        Resume Next
        Exit Function
    End Function

    Public Function GetFileName(ByVal psFileName As String) As String
        If psFileName.Trim = "" Then Return ""
        Dim loFileInfo As New FileInfo(psFileName)
        Return loFileInfo.Name
    End Function

    Public Function GetFileExt(ByVal psFileName As String) As String
        If psFileName.Trim = "" Then Return ""
        Dim loFileInfo As New FileInfo(psFileName)
        Dim lsFileExt As String = loFileInfo.Extension
        If lsFileExt = "" Then Return ""
        ' Extension includes the dot, so a.txt gives txt.
        Return Mid(lsFileExt, 2)
    End Function

    Public Function GetUserName() As String
        Return My.User.Name
    End Function

    Public Function GetComputerName() As String
        Return My.Computer.Name
    End Function

    ''' <summary>
    ''' Returns True if the folder exists or is created, with missing parent folders created too. On
    ''' failure, the exception goes to the error log through WriteErr and the result is False.
    ''' </summary>
    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        Dim loDirInfo = New DirectoryInfo(psDir)
        If loDirInfo.Exists Then Return True

        Try
            loDirInfo.Create()
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmBase.MakeDirPath")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Classifies a card by length and leading digits. An empty number, one under 13 characters, or
    ''' any unmatched pattern gives an empty string. Example: a 16-digit number starting 52 has
    ''' ValFS of 52, within 51 to 55, so it is Master.
    ''' </summary>
    Public Function GetCreditCardType(ByVal psCardNo As String) As String

        On Error GoTo L2
        GetCreditCardType = ""
        Dim lsCardType As String = ""

        If psCardNo = "" Then Exit Function
        If Len(psCardNo) < 13 Then GoTo NoSuchType

        If Len(psCardNo) = 13 And Left(psCardNo, 1) = "4" Then
            lsCardType = "VISA"
        ElseIf Len(psCardNo) = 16 And Left(psCardNo, 1) = "4" Then
            lsCardType = "VISA"
        ElseIf Len(psCardNo) = 16 Then
            If ValFS(Left(psCardNo, 2)) >= 51 And ValFS(Left(psCardNo, 2)) <= 55 Then
                lsCardType = "Master"
                ' The GoTo skips the second block once Master or AE matches. VISA needs no jump,
                ' because no pattern in the second block starts with 4.
                GoTo GetCardType_GotIt
            End If
        ElseIf Len(psCardNo) = 15 Then
            If Left(psCardNo, 2) = "34" Or Left(psCardNo, 2) = "37" Then
                lsCardType = "AE"
                GoTo GetCardType_GotIt
            End If
        End If
        If Len(psCardNo) = 14 And Left(psCardNo, 2) = "36" Then
            lsCardType = "Diners"
        ElseIf Len(psCardNo) = 15 And Left(psCardNo, 4) = "1800" Then
            lsCardType = "JCB"
        ElseIf Len(psCardNo) = 15 And Left(psCardNo, 4) = "2131" Then
            lsCardType = "JCB"
        ElseIf Len(psCardNo) = 16 And Left(psCardNo, 2) = "35" Then
            lsCardType = "JCB"
        ElseIf Len(psCardNo) = 16 And Left(psCardNo, 2) = "62" Then
            lsCardType = "UC"
        End If
GetCardType_GotIt:

NoSuchType:
        GetCreditCardType = lsCardType
        Exit Function
L2:
        On Error Resume Next
        ' Errors are shown through ErrorProc, and whatever type was found so far is returned.
        ErrorProc("basBase_getCreditCardType")
        GoTo NoSuchType

        Resume Next
        Exit Function
    End Function

End Module
