' Exports menu tables read through the shared connection goFC to JSON files, and converts text
' character by character through a lookup table loaded from a file. Menu2JSON runs three queries
' and passes each recordset to a writer that streams a JSON array of flat objects, optionally
' converting name and remark fields with JPConv_B2J. JPCode_Init must run first for any conversion
' to change text, because every converter returns its input while mUnicodeMap is empty. The SQL
' region holds a server version probe, two recordset-to-JSON serialisers and the QuotJSON quoting
' used by the file writers. Option Compare Text makes string comparisons in this module
' case-insensitive, so a flag of "y" counts as "Y".
Option Compare Text

Module FitsDB


    ''' <summary>
    ''' Shared connection that Menu2JSON queries, so it must be open before any export runs.
    ''' </summary>
    Public goFC As FitsConnection

#Region "JSON"

    Public Sub Menu2JSON(ByVal psFilePath As String, ByVal psJPConv As String)
        ' Each error is logged and execution resumes at the next statement, so one failing query
        ' or file does not stop the later exports; a failed query's file is not written.
        On Error GoTo ErrHand
        Dim vRST As FitsRS


        ' Only types numbered below 900 are exported. Because the remark test is wrapped in NOT,
        ' SQL's three-valued logic also drops rows whose Remark is NULL. Two named types are
        ' excluded, with their names taken from _T.
        vSQL = "select TypeNo, TypeName, Price1Cap, Price2Cap, Price3Cap, Remark "
        vSQL = vSQL & "from MenuType where TypeNo < 900 "
        vSQL = vSQL & "  and not ( remark = 'IX' ) "
        vSQL = vSQL & " and TypeName <> " & QuotStr(_T("非折扣類", ""), False)
        vSQL = vSQL & " and TypeName <> " & QuotStr(_T("券類", ""), False)
        vSQL = vSQL & "order by TypeNo "
        vRST = goFC.Execute(vSQL, 0)

        ' Each table goes to a fixed file name under psFilePath, so a folder of "C:\out" gives
        ' "C:\out\MenuType.json".
        If Not vRST Is Nothing Then Call Menu2JSON_MenuType(vRST, psFilePath & "\" & "MenuType.json", psJPConv)

        vSQL = "select TypeNo, ItemNo, ItemName, ItemType, Price1, Price2, Price3, "
        vSQL = vSQL & "KPtype, CtrlFlag, ItemCode, ImgFile, Remark, AvailTime, OpenCode "
        vSQL = vSQL & " FROM MENUITEM "
        vSQL = vSQL & "where itemno < 900 "
        vSQL = vSQL & "order by typeno, itemno "
        ' vRST is cleared before each query. If Execute raises, Resume Next leaves vRST as
        ' Nothing, so the write is skipped instead of re-exporting the previous table's recordset.
        vRST = Nothing
        vRST = goFC.Execute(vSQL, 0)
        If Not vRST Is Nothing Then Call Menu2JSON_MenuItem(vRST, psFilePath & "\" & "MenuItem.json", psJPConv)

        vSQL = "select Typeno, ListNo, ItemNote, Remark, "
        ' The constant empty column makes every note object carry a "value" key whose value is an
        ' empty string.
        vSQL = vSQL & " '' as value "
        vSQL = vSQL & "from menunote "
        vSQL = vSQL & "where itemnote <> '' "
        vSQL = vSQL & "Order By  typeno, listno "
        vRST = Nothing
        vRST = goFC.Execute(vSQL, 0)

        If Not vRST Is Nothing Then Call Menu2JSON_MenuNote(vRST, psFilePath & "\" & "MenuNote.json", psJPConv)


ExitHand:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorSave("Menu2JSON", "")
        Resume Next

    End Sub

    ''' <summary>
    ''' Streams the recordset as one JSON array with one object per row, using column names as keys
    ''' and every value as a string. For example, two rows give
    ''' [{"TypeNo":"1",...},{"TypeNo":"2",...}], and an empty recordset gives []. The file is
    ''' overwritten and written as UTF-8 through Encoding.UTF8. Errors are logged and execution
    ''' resumes after the failing statement, and the writer is closed at ExitHand.
    ''' </summary>
    Public Function Menu2JSON_MenuType(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrHand
        Menu2JSON_MenuType = False
        Dim vSW As New IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        Dim lStr As String
        Dim i As Integer
        Dim vCnt As Integer = 0

        lStr = "["
        vSW.Write(lStr)

        vCnt = 0

        While Not pRST.EOF

            ' vCnt counts the rows already written, so every object except the first is preceded
            ' by a comma.
            If vCnt = 0 Then
                lStr = "{"
            Else
                lStr = ",{"
            End If

            Dim lVal As String

            For i = 0 To pRST.FieldCount - 1

                If i = 0 Then
                    lStr = lStr & ""
                Else
                    lStr = lStr + ","
                End If

                ' Values are trimmed before conversion. QuotJSON trims them again and escapes
                ' them.
                lVal = Trim(pRST(i))

                Select Case UCase(pRST.FieldName(i))
                    Case "TYPENAME"
                        ' Only TypeName and Remark are converted, and only when psJPConv is "Y".
                        If psJPConv = "Y" Then
                            lVal = JPConv_B2J(lVal)
                        End If
                    Case "TYPENO"
                        Dim vX = "TYPENO_" & lVal
                    Case "REMARK"
                        If psJPConv = "Y" Then
                            lVal = JPConv_B2J(lVal)
                        End If
                End Select

                lStr = lStr + QuotJSON(pRST.FieldName(i)) + ":" + QuotJSON(lVal)

            Next

            vCnt = vCnt + 1

            lStr = lStr + "}"
            vSW.Write(lStr)

            pRST.MoveNext()
        End While

        lStr = "]"
        vSW.Write(lStr)
        Menu2JSON_MenuType = True
ExitHand:
        On Error Resume Next
        vSW.Close()
        Exit Function
ErrHand:
        ErrorProc("Menu2JSON_MenuType")
        Resume Next
    End Function

    ''' <summary>
    ''' Works the same way as Menu2JSON_MenuType, but converts only the ItemNote and Remark fields.
    ''' </summary>
    Public Function Menu2JSON_MenuNote(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrHand
        Menu2JSON_MenuNote = False
        Dim vSW As New IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        Dim lStr As String
        Dim i As Integer

        Dim vCnt As Integer = 0

        lStr = "["
        vSW.Write(lStr)
        Dim vVal As String
        vCnt = 0

        While Not pRST.EOF

            If vCnt = 0 Then
                lStr = "{"
            Else
                lStr = ",{"
            End If


            For i = 0 To pRST.FieldCount - 1

                If i = 0 Then
                    lStr = lStr & ""
                Else
                    lStr = lStr + ","
                End If

                vVal = Trim(pRST(i))
                Select Case UCase(pRST.FieldName(i))
                    Case "ITEMNOTE"
                        If psJPConv = "Y" Then
                            vVal = JPConv_B2J(vVal)
                        End If
                    Case "REMARK"
                        If psJPConv = "Y" Then
                            vVal = JPConv_B2J(vVal)
                        End If

                End Select

                lStr = lStr + QuotJSON(pRST.FieldName(i)) + ":" + QuotJSON(vVal)
            Next

            vCnt = vCnt + 1

            lStr = lStr + "}"
            vSW.Write(lStr)

            pRST.MoveNext()
        End While

        lStr = "]"
        vSW.Write(lStr)
        Menu2JSON_MenuNote = True
ExitHand:
        On Error Resume Next
        vSW.Close()
        Exit Function
ErrHand:
        ErrorSave("Menu2JSON_MenuNote", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Works the same way as the other menu writers. Only ItemName is converted, and an ItemCode
    ''' value passes through unchanged.
    ''' </summary>
    Public Function Menu2JSON_MenuItem(ByRef pRST As FitsRS, ByVal psFileName As String, ByVal psJPConv As String) As Boolean
        On Error GoTo ErrHand
        Dim vVal As String
        Menu2JSON_MenuItem = False
        Dim vSW As New IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        Dim lStr As String
        Dim i As Integer
        Dim vCnt As Integer = 0

        lStr = "["
        vSW.Write(lStr)

        vCnt = 0

        While Not pRST.EOF

            If vCnt = 0 Then
                lStr = "{"
            Else
                lStr = ",{"
            End If

            For i = 0 To pRST.FieldCount - 1

                If i = 0 Then
                    lStr = lStr & ""
                Else
                    lStr = lStr + ","
                End If
                vVal = Trim(pRST(i))

                Select Case UCase(pRST.FieldName(i))
                    Case "ITEMCODE"
                    Case "ITEMNAME"
                        If psJPConv = "Y" Then
                            vVal = JPConv_B2J(vVal)
                        End If
                End Select
                lStr = lStr & QuotJSON(pRST.FieldName(i)) & ":" & QuotJSON(vVal)
            Next

            vCnt = vCnt + 1

            lStr = lStr + "}"
            vSW.Write(lStr)

            pRST.MoveNext()

        End While
        lStr = "]"
        vSW.Write(lStr)
        Menu2JSON_MenuItem = True

ExitHand:
        On Error Resume Next
        vSW.Close()
        Exit Function
ErrHand:
        ErrorSave("Menu2JSON_MenuItem", "")
        Resume Next
    End Function

#End Region

#Region "JP_Convert"

    ''' <summary>
    ''' Maps the first five characters of HexDump's output for one character to its replacement
    ''' character. It is filled by JPCode_Init and shared by all three converters.
    ''' </summary>
    Dim mUnicodeMap As New Dictionary(Of String, String)

    Public Sub JPCode_Init(ByVal psFile As String)
        Dim lStr As String
        Dim lSR As IO.StreamReader
        On Error GoTo ErrHand
        ' Each call replaces the whole table. A missing file therefore leaves it empty, and the
        ' converters then return text unchanged.
        mUnicodeMap = New Dictionary(Of String, String)
        mUnicodeMap.Clear()

        If Not FileExists(psFile) Then
            lStr = _T("請安裝日文轉換字碼表", "") & ":" & psFile
            frmMsg.ShowMsg(lStr, "", False)
            Exit Sub
        End If

        lSR = New IO.StreamReader(psFile)
        Dim vRead As String
        Dim vArr As String()
        Dim vEncoding As System.Text.UnicodeEncoding = New System.Text.UnicodeEncoding
        While Not lSR.EndOfStream
            vRead = lSR.ReadLine()
            ' Blank lines and lines with fewer than three comma-separated fields are skipped.
            ' Field 1 is the lookup key and field 2 holds four hex digits.
            If vRead = "" Then Continue While
            vArr = Split(vRead, ",", , vbTextCompare)
            If UBound(vArr) < 2 Then
                Continue While
            End If
            Dim abyChars As Byte()
            ReDim abyChars(1)
            ' The first two hex digits become the first byte and the last two become the second.
            ' UnicodeEncoding reads UTF-16 little-endian, so "ABCD" gives bytes AB and CD, which
            ' decode to U+CDAB.
            abyChars(0) = ValFS("&H" + LeftFS(vArr(2), 2))
            abyChars(1) = ValFS("&H" + RightFS(vArr(2), 2))


            Dim utf16Str As String = vEncoding.GetString(abyChars)
            ' Dictionary.Add raises on a repeated key. The error handler logs it and resumes, so
            ' the first mapping for a key is the one kept.
            mUnicodeMap.Add(vArr(1), utf16Str)
        End While

        lSR.Close()

ExitHand:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorSave("JPCode_Init", "")
        Resume Next

    End Sub

    ''' <summary>
    ''' Walks the string one character at a time and builds the key as the first five characters of
    ''' HexDump's output. Characters with a mapping are replaced, and all others are copied as they
    ''' are. An empty map or an empty string returns the input unchanged.
    ''' </summary>
    Public Function JPConv_B2J(ByVal psUniStr As String) As String
        On Error GoTo ErrHand
        JPConv_B2J = psUniStr

        If mUnicodeMap.Count = 0 Then Exit Function
        If psUniStr.Length = 0 Then Exit Function

        Dim ret As String = ""
        For i = 1 To psUniStr.Length
            Dim 中文 = Mid(psUniStr, i, 1)
            Dim 內碼 As String = HexDump(中文, 10)
            內碼 = Mid(內碼, 1, 5)
            If Not mUnicodeMap.ContainsKey(內碼) Then
                ret = ret & 中文
            Else
                ret = ret & mUnicodeMap(內碼)
            End If
        Next
        JPConv_B2J = ret
ExitHand:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("JPConv_B2J", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Its body and table are identical to JPConv_B2J, so it produces the same output for the same
    ''' input.
    ''' </summary>
    Public Function JPConv_J2B(ByVal psUniStr As String) As String
        On Error GoTo ErrHand
        JPConv_J2B = psUniStr

        If mUnicodeMap.Count = 0 Then Exit Function
        If psUniStr.Length = 0 Then Exit Function

        Dim ret As String = ""
        For i = 1 To psUniStr.Length
            Dim 中文 = Mid(psUniStr, i, 1)
            Dim 內碼 As String = HexDump(中文, 10)
            內碼 = Mid(內碼, 1, 5)
            If Not mUnicodeMap.ContainsKey(內碼) Then
                ret = ret & 中文
            Else
                ret = ret & mUnicodeMap(內碼)
            End If
        Next
        JPConv_J2B = ret
ExitHand:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("JPConv_J2B", "")
        Resume Next
    End Function

    ''' <summary>
    ''' Performs the same table lookup as JPConv_B2J.
    ''' </summary>
    Public Function JPCode_ConvBIG5(ByVal psUniStr As String) As String
        On Error GoTo ErrHand
        JPCode_ConvBIG5 = psUniStr

        If mUnicodeMap.Count = 0 Then Exit Function
        If psUniStr.Length = 0 Then Exit Function

        Dim ret As String = ""
        For i = 1 To psUniStr.Length
            Dim 中文 = Mid(psUniStr, i, 1)
            Dim 內碼 As String = HexDump(中文, 10)
            內碼 = Mid(內碼, 1, 5)
            If Not mUnicodeMap.ContainsKey(內碼) Then
                ret = ret & 中文
            Else
                ret = ret & mUnicodeMap(內碼)
            End If
        Next
        JPCode_ConvBIG5 = ret
ExitHand:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("JPCode_ConvBIG5", "")
        Resume Next
    End Function

#End Region

#Region "SQL"


    Public Function getSQLVER(ByRef poFC As FitsConnection) As String
        '取SQL Server的版本而呼叫不同版本SP
        On Error GoTo ErrHand
        Dim vRST As FitsRS
        Dim vSQLVER As String
        getSQLVER = ""
        Dim vX As String = poFC.Dscp
        ' @@version returns a single descriptive text row.
        vRST = poFC.Execute("select @@version as ver", 0)

        If Not vRST.EOF Then
            vSQLVER = vRST("ver")
            ' Only " 2000 " and " 2008 " with surrounding spaces are recognised, so text
            ' containing " 2008 " returns "2008". Any other server returns the whole trimmed
            ' version text, and no row leaves the result as "".
            If InStr(vSQLVER, " 2000 ", vbTextCompare) > 0 Then
                vSQLVER = "2000"
            ElseIf InStr(vSQLVER, " 2008 ", vbTextCompare) > 0 Then
                vSQLVER = "2008"
            Else
                vSQLVER = Trim(vSQLVER)
            End If
            getSQLVER = vSQLVER
        End If

ExitHand:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("getSQLVER")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds the JSON array in memory and returns it. Numeric columns are written without quotes
    ''' and all other columns go through QuotDStr. An empty recordset still returns "[]".
    ''' </summary>
    Public Function Rst2JsonStr(ByRef pRST As FitsRS) As String
        On Error GoTo ErrHand
        Dim x As Integer
        Rst2JsonStr = "[]"

        Dim lStr As String = "["

        Dim vCnt = 0
        While Not pRST.EOF
            vCnt = vCnt + 1
            If vCnt <> 1 Then
                lStr = lStr & ","
            End If


            lStr = lStr & "{"
            For x = 0 To pRST.FieldCount - 1
                If x > 0 Then lStr = lStr & ","
                Dim lValue As String = ""
                lStr = lStr & QuotDStr(pRST.FieldName(x)) & ":"
                ' Concatenating with "" turns a Nothing field into an empty string before it is
                ' written.
                lValue = pRST(x) & ""

                '2015-09-28 用桌上型電腦測試是正常的,後來在筆電測試因XML(可能改版過)解析時未用單引號會造成解析錯誤.
                Select Case pRST.DataType(x)
                    Case FitsDataType.Numeric
                        lStr = lStr & lValue
                    Case Else
                        lStr = lStr & QuotDStr(lValue)
                End Select
            Next
            lStr = lStr & "}"
            pRST.MoveNext()
        End While

        lStr = lStr & "]"
        Rst2JsonStr = lStr
ExitHand:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("Rst2JsonStr")
        Resume Next
    End Function

    ''' <summary>
    ''' Writes the same array shape as the menu writers, but with no field conversion and with every
    ''' value quoted by QuotJSON. An existing file is deleted first, and DoEvents lets pending
    ''' window messages run before the file is reopened.
    ''' </summary>
    Public Function Rst2JSON(ByRef pRST As FitsRS, ByVal psFileName As String) As Boolean
        On Error GoTo ErrHand
        Rst2JSON = False

        If FileExists(psFileName) Then
            IO.File.Delete(psFileName)
            DoEvents()
        End If

        Dim vSW As New IO.StreamWriter(psFileName, False, System.Text.Encoding.UTF8)
        Dim lStr As String
        Dim i As Integer
        Dim vCnt As Integer = 0

        lStr = "["
        vSW.Write(lStr)

        While Not pRST.EOF
            vCnt = vCnt + 1
            If vCnt = 1 Then
                lStr = "{"
            Else
                lStr = ",{"
            End If
            vSW.Write(lStr)
            ' One row's fields are built into lStr and written in a single call between the
            ' opening and closing braces.
            For i = 0 To pRST.FieldCount - 1
                If i = 0 Then
                    lStr = QuotJSON(pRST.FieldName(i)) & ":" & QuotJSON(pRST(i))
                Else
                    lStr = lStr & "," & QuotJSON(pRST.FieldName(i)) & ":" & QuotJSON(pRST(i))
                End If
            Next
            vSW.Write(lStr)
            lStr = "}"
            vSW.Write(lStr)
            pRST.MoveNext()
        End While

        lStr = "]"
        vSW.Write(lStr)
        Rst2JSON = True
ExitHand:
        On Error Resume Next
        vSW.Close()
        Exit Function
ErrHand:
        ErrorProc("Rst2JSON")
        Resume Next
    End Function

    Public Function QuotJSON(ByVal pvStr As String) As String
        ' Nothing also compares equal to "" in VB, so null input returns an empty JSON string, two
        ' quote characters.
        If pvStr = "" Then
            QuotJSON = """"""
            Exit Function
        End If
        ' The value is trimmed. Embedded double quotes become single quotes instead of being
        ' escaped, so a"b is written as "a'b". Backslashes, line breaks and tabs are escaped.
        Dim vX As String = Replace(Replace(Replace(Replace(Trim(pvStr), "\", "\\"), vbCr, "\r"), vbLf, "\n"), vbTab, "\t")

        If InStr(1, vX, """") > 0 Then
            vX = """" & Replace(vX, """", "'") & """"
        Else
            vX = """" & vX & """"
        End If
        QuotJSON = vX
    End Function

#End Region

End Module
