Option Compare Text

Partial Module bmBase

    ' **************************************************
    ' * Procedure : DispCD
    ' * Purpose   : 顧客顯示器顯示
    ' * Inputs    : pvCDtype       - 顧客顯示器型別
    ' *             psCDPort       - Port name
    ' *             pvLine1        - 第一行顯示
    ' *             pvLine2        - 第二行顯示
    ' *             pvLine3        - 第三行顯示
    ' * Returns   : 無
    ' **************************************************
    Public Sub DispCD(ByVal pvCDtype As String, ByVal psCDPort As String, ByVal pvLine1 As String, ByVal pvLine2 As String, ByVal pvLine3 As String)
        ' Handle of the serial port opened below; the error handler closes it as well.
        Dim lhCDPort As IntPtr
        On Error GoTo ErrorHandler
        Dim lsMsg As String = ""
        '客顯器的Baud Rate, iSMP (BR2400)=2400, 其他=9600
        Dim lvCDBR As Integer = 9600
        Dim lsData

        ' No type, or a screen type, returns before any port is opened. Option Compare Text makes
        ' these matches ignore case, so lowercase screen also returns here.
        Select Case pvCDtype
            Case "", "SCREEN", "SCREENFS"
                Exit Sub
            ' Only LED8N opens at 2400 baud; every other type, unknown ones included, opens at
            ' 9600.
            Case "LED8N"
                lvCDBR = 2400
        End Select

        ' If the open fails, the message is logged and the sub returns before any PortClose call.
        If Not PortOpen(psCDPort, lhCDPort, lvCDBR, 0, 1000, 8) Then
            lsMsg = _T("客顯器通訊埠開啟錯誤:" & psCDPort, "")
            Call WriteLog(lsMsg)
            Exit Sub
        End If
        '---------------------------------------------------------------------------------------------
        '電腦顯示器及客顯器顯示數量及金額 0+          'TXV Format
        '58.5Spaces
        '               單價 ￥ 12,345.67
        '               總計 ￥ 12,345.67
        '               收款 ￥ 12,345.67
        '               找零 ￥ 12,345.67
        Select Case pvCDtype
            Case "LED8N"
                ' LED8N shows pvLine1 after an ESC QA prefix and ends it with a carriage return.
                ' pvLine2 is not shown as text; it picks which ESC s command follows.
                lsData = Chr(27) & "QA" & pvLine1 & vbCr

                Call PortPut(lhCDPort, lsData)

                ' Labels are compared with their _T translations, so pvLine2 must be the
                ' translated word to match. Any other value, empty included, sends 0.0 and then
                ' the s1 command.
                Select Case pvLine2
                    Case _T("單價", "")
                        lsData = Chr(27) & "s1"
                        Call PortPut(lhCDPort, lsData)
                    Case _T("總計", "")
                        lsData = Chr(27) & "s2"
                        Call PortPut(lhCDPort, lsData)
                    Case _T("收款", "")
                        lsData = Chr(27) & "s3"
                        Call PortPut(lhCDPort, lsData)
                    Case _T("找零", "")
                        lsData = Chr(27) & "s4"
                        Call PortPut(lhCDPort, lsData)
                    Case "OFF"
                        lsData = Chr(27) & "s0"
                        Call PortPut(lhCDPort, lsData)
                    Case Else    '空白
                        lsData = Chr(27) & "QA0.0" & vbCr
                        Call PortPut(lhCDPort, lsData)
                        lsData = Chr(27) & "s1"
                        Call PortPut(lhCDPort, lsData)
                End Select

            '20 spaces

            Case "D110"
                '---------------------------------------------------------------------------------------------
                '電腦顯示器及客顯器顯示'EPSON D110'TZ   Format
                '18Spaces                           '(27)@
                '           單 價                   '選擇國別字元
                '       123,456.78                  '延遲時間
                '           總 計                   '第一行資料
                '       123,456.78                  '第二行資料
                lsData = Chr(27) & "@"        '選擇國別字元
                Call PortPut(lhCDPort, lsData)
                ' The Pause separates the ESC @ command from the text. D110 and the fallback case
                ' use the same 0.05 step.
                Call Pause(0.05)
                ' D110 sends the two lines back to back, each through FixLenLeft at width 20, with
                ' no separator between them.
                lsData = FixLenLeft(pvLine1, 20)    '資料第一行
                Call PortPut(lhCDPort, lsData)
                lsData = FixLenLeft(pvLine2, 20)    '資料第二行
                Call PortPut(lhCDPort, lsData)

            Case "CD7110"
                '---------------------------------------------------------------------------------------------
                '電腦顯示器及客顯器顯示'CD-7110'
                'Format
                '10Spaces+小數點
                '1234567.890
                '12345678.90
                '選擇國別字元
                lsData = Chr(27) & "@"
                Call PortPut(lhCDPort, lsData)
                Call Pause(0.05)
                ' CD7110 shows only pvLine1, through FixLenRight at width 10; pvLine2 and pvLine3
                ' are ignored.
                lsData = FixLenRight(pvLine1, 10)
                Call PortPut(lhCDPort, lsData)

            Case "D300"      ' 震旦三聯

                lsData = Chr(12)        '清除現有顯示
                Call PortPut(lhCDPort, lsData)
                ' DoEvents lets pending window messages run between the clear command and the
                ' text.
                DoEvents()
                lsData = FixLenLeft(pvLine1, 20) & vbCr  '第一行顯示
                Call PortPut(lhCDPort, lsData)
                lsData = FixLenLeft(pvLine2, 20) & vbCr  '第二行顯示
                Call PortPut(lhCDPort, lsData)
                ' D300 gives the third line width 30, against 20 for the first two; each line ends
                ' with a carriage return.
                lsData = FixLenLeft(pvLine3, 30) & vbCr  '第三行顯示
                Call PortPut(lhCDPort, lsData)
            Case "WD304"
                lsData = Chr(12)                        '清除現有顯示
                Call PortPut(lhCDPort, lsData)
                ' WD304 and CD8240 address each line with ESC, a letter, and then A, B or C. WD304
                ' uses lowercase q and width 30; CD8240 uses uppercase Q and width 15.
                lsData = Chr(27) & "qA" & FixLenLeft(pvLine1, 30) & vbCr '第一行顯示 
                Call PortPut(lhCDPort, lsData)
                lsData = Chr(27) & "qB" & FixLenLeft(pvLine2, 30) & vbCr '第二行顯示 
                Call PortPut(lhCDPort, lsData)
                lsData = Chr(27) & "qC" & FixLenLeft(pvLine3, 30) & vbCr '第三行顯示
                Call PortPut(lhCDPort, lsData)
            Case "Noritake"
                lsData = Chr(14)         '清除現有顯示
                Call PortPut(lhCDPort, lsData)

                lsData = Chr(27) & "H" & Chr(0)  '顯示游標獲得
                Call PortPut(lhCDPort, lsData)

                ' Noritake writes its two 20-wide lines with no carriage returns, after the ESC H
                ' and NUL bytes.
                lsData = FixLenLeft(pvLine1, 20)   '第一行顯示
                Call PortPut(lhCDPort, lsData)
                lsData = FixLenLeft(pvLine2, 20)   '第二行顯示
                Call PortPut(lhCDPort, lsData)
            Case "CD8240"
                lsData = Chr(12)        '清除現有顯示
                Call PortPut(lhCDPort, lsData)
                lsData = Chr(27) & "QA" & FixLenLeft(pvLine1, 15) & vbCr '第一行顯示 
                Call PortPut(lhCDPort, lsData)
                lsData = Chr(27) & "QB" & FixLenLeft(pvLine2, 15) & vbCr '第二行顯示 
                Call PortPut(lhCDPort, lsData)
                lsData = Chr(27) & "QC" & FixLenLeft(pvLine3, 15) & vbCr '第三行顯示
                Call PortPut(lhCDPort, lsData)
            Case "PD7120" ' 品崴DID-7120
                lsData = ""
                Call PortPut(lhCDPort, lsData)
                Call Pause(0.01)
                ' PD7120 writes both lines through FixLenLeft at width 18, after a Pause of 0.01.
                lsData = FixLenLeft(pvLine1, 18)
                Call PortPut(lhCDPort, lsData)
                lsData = FixLenLeft(pvLine2, 18)
                Call PortPut(lhCDPort, lsData)
            Case "PD7220" ' 品崴DID-7220
                lsData = Chr(21)
                Call PortPut(lhCDPort, lsData)
                Call Pause(0.01)
                ' PD7220 cuts each line with Left to at most 18 characters but does not pad it, so
                ' a shorter line is sent as it is.
                lsData = Left(pvLine1, 18)
                Call PortPut(lhCDPort, lsData)
                lsData = ""
                Call PortPut(lhCDPort, lsData)
                lsData = Left(pvLine2, 18)
                Call PortPut(lhCDPort, lsData)
            Case Else
                ' An unknown type is logged and then handled like D110, so the display still gets
                ' two 20-wide lines.
                lsMsg = _T("客顯器型別設定錯誤:" & pvCDtype, "")
                Call WriteLog(lsMsg)
                lsData = Chr(27) & "@"        '選擇國別字元
                Call PortPut(lhCDPort, lsData)
                Call Pause(0.05)
                lsData = FixLenLeft(pvLine1, 20)    '資料第一行
                Call PortPut(lhCDPort, lsData)
                lsData = FixLenLeft(pvLine2, 20)    '資料第二行
                Call PortPut(lhCDPort, lsData)
        End Select

        ' The normal path closes the port here. On error, the handler closes it instead, after
        ' ErrorProc has shown and recorded the error.
        PortClose(lhCDPort)

Proc_Exit:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ' ErrorProc shows a message box, so a display failure waits for the user before the port
        ' is closed.
        Call ErrorProc("DispCD")
        PortClose(lhCDPort)
        Resume Proc_Exit
        Resume Next

    End Sub

End Module
