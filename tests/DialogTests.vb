''' <summary>
''' Each test hands UiDriver.Answer a callback for a dialog type and then opens that dialog through
''' its own entry method. The callback reads what the form shows and ends the dialog by clicking a
''' button, sending a key or clicking a grid cell. The test then asserts on both what the callback
''' saw and what the entry method returned. The xUnit collection attribute puts these tests in the
''' shared "Screens" collection, so they do not run in parallel with other tests in that collection.
''' </summary>
<Collection("Screens")>
Public Class DialogTests
    <Fact>
    Public Sub MsgAsksYesOrNoAndReturnsTheAnswer()
        ' One form instance is used for several calls, so each call must set up its buttons
        ' afresh.
        Dim f As New frmMsg
        Dim shown As String = ""
        UiDriver.Answer(Of frmMsg)(Sub(d)
                                       ' Yes/No mode is expected to hide the OK button.
                                       shown = d.Text & "|" & d.lblMsg.Text & "|" & d.cmdOK.Visible
                                       d.cmdYes.PerformClick()
                                   End Sub)
        ' The third argument True asks for Yes/No, and clicking Yes returns True.
        Assert.True(f.ShowMsg("是否要離開本作業?", "AutoWB", True))
        Assert.Equal("AutoWB|是否要離開本作業?|False", shown)
        UiDriver.Answer(Of frmMsg)(Sub(d) d.cmdNo.PerformClick())
        Assert.False(f.ShowMsg("是否要離開本作業?", "", True))
        ' A notice (here a missing code table) shows 確定 alone on the form's default instance.
        UiDriver.Answer(Of frmMsg)(Sub(d)
                                       shown = d.lblMsg.Text & "|" & d.cmdYes.Visible
                                       d.cmdOK.PerformClick()
                                   End Sub)
        ' A code table file that does not exist makes JPCode_Init show a notice through frmMsg.
        FitsDB.JPCode_Init("none.txt")
        Assert.Equal(_T("請安裝日文轉換字碼表", "") & ":none.txt|False", shown)
    End Sub

    <Fact>
    Public Sub SureShowsItsNoticeFromAWorkerThread()
        Dim answered As Boolean = False, onTop As Boolean = False
        ' The dialog is shown from a non-UI thread, and the callback is registered on that same
        ' thread.
        Dim worker As New Threading.Thread(
            Sub()
                UiDriver.Answer(Of frmSure)(Sub(d)
                                                ' The notice must be topmost and show its OK button.
                                                onTop = d.TopMost AndAlso d.cmdOK.Visible
                                                d.cmdOK.PerformClick()
                                            End Sub)
                answered = AutoWB.My.MyProject.Forms.frmSure.ShowMsg("暫停轉入街口交易資訊服務", "AutoWB", False)
            End Sub)
        worker.Start()
        ' The timed Join fails the test instead of hanging if the dialog never closes.
        Assert.True(worker.Join(20000))
        Assert.True(answered)
        Assert.True(onTop)
    End Sub

    Private Shared Function DayButton(d As frmDate, day As Integer) As Windows.Forms.Button
        ' Single throws unless exactly one visible button has the day's text, so hidden buttons
        ' from other layouts never match.
        Return d.pnCalendar.Controls.OfType(Of Windows.Forms.Button)().Single(Function(b) b.Visible AndAlso b.Text = CStr(day))
    End Function

    <Fact>
    Public Sub DatePickedIsTheClickedDayOfTheShownMonth()
        Dim f As New frmDate
        Dim month As String = "", days As Integer
        UiDriver.Answer(Of frmDate)(Sub(d)
                                        month = d.cboMonth.Text
                                        ' A leap-year February is expected to show 29 visible day
                                        ' buttons.
                                        days = d.pnCalendar.Controls.OfType(Of Windows.Forms.Button)().Count(Function(b) b.Visible)
                                        DayButton(d, 15).PerformClick()
                                    End Sub)
        ' The given date opens its month, and clicking 15 makes DatePicked that day of the shown
        ' month.
        Assert.True(f.PickDate("2024/02/10"))
        Assert.Equal("2024年02月|29", month & "|" & days)
        Assert.Equal("2024/02/15", f.DatePicked)
        ' With no default the next pick opens on the date last read.
        UiDriver.Answer(Of frmDate)(Sub(d)
                                        month = d.cboMonth.Text
                                        d.cmdExit.PerformClick()
                                    End Sub)
        Assert.False(New frmDate().PickDate())
        Assert.Equal("2024年02月", month)
    End Sub

    <Fact>
    Public Sub DateNavigatesByMonthYearListAndToday()
        Dim f As New frmDate
        Dim seen As New List(Of String)
        UiDriver.Answer(Of frmDate)(Sub(d)
                                        d.cmdNext.PerformClick()
                                        ' The red button marks the selected day. Moving on from
                                        ' day 31 of January is expected to select 29, the last day
                                        ' of February.
                                        seen.Add(d.cboMonth.Text & " " & d.pnCalendar.Controls.OfType(Of Windows.Forms.Button)().Single(Function(b) b.ForeColor = Drawing.Color.Red).Text)
                                        d.cmdNextYear.PerformClick()
                                        seen.Add(d.cboMonth.Text)
                                        d.btnPrevYear.PerformClick()
                                        ' Previous year and then previous month go back from
                                        ' February of the next year to January.
                                        d.cmdPrev.PerformClick()
                                        seen.Add(d.cboMonth.Text)
                                        ' Choosing index 14 in the month list is expected to show
                                        ' the third month of the same year.
                                        d.cboMonth.SelectedIndex = 14
                                        seen.Add(d.cboMonth.Text)
                                        ' Today moves to the current month, so day 1 gives the
                                        ' first of this month.
                                        d.cmdToday.PerformClick()
                                        DayButton(d, 1).PerformClick()
                                    End Sub)
        Assert.True(f.PickDate("2024/01/31"))
        Assert.Equal({"2024年02月 29", "2025年02月", "2024年01月", "2024年03月"}, seen)
        Assert.Equal(Format(Date.Today, "yyyy/MM") & "/01", f.DatePicked)
    End Sub

    <Fact>
    Public Sub NumKeyTypesBacksUpAndConfirms()
        Dim f As New frmANumKey
        Dim text As String = ""
        UiDriver.Answer(Of frmANumKey)(Sub(d)
                                           ' Starting from "12": 3 is typed, A is typed and then
                                           ' removed by back-space, and 4 is typed, giving "1234".
                                           d.cmdNum3.PerformClick()
                                           d.cmdKeyA.PerformClick()
                                           d.cmdBack.PerformClick()
                                           d.cmdNum4.PerformClick()
                                           d.cmdOK.PerformClick()
                                       End Sub)
        Assert.True(f.ShowInput(text, "12"))
        Assert.Equal("1234", text)
        ' ShowInput2 shows its prompt; Enter confirms like OK.
        Dim prompt As String = ""
        UiDriver.Answer(Of frmANumKey)(Sub(d)
                                           prompt = d.lblMsg.Text & "|" & d.Text
                                           d.cmdClear.PerformClick()
                                           d.cmdKey2.PerformClick()
                                           ' cmdKey2 is expected to type "/", and Enter then
                                           ' confirms like OK.
                                           UiDriver.KeyDown(d, Windows.Forms.Keys.Enter)
                                       End Sub)
        ' The prompt is expected both in the label and as the window title.
        Assert.True(f.ShowInput2(text, "桌號", "99"))
        Assert.Equal("桌號|桌號|/", prompt & "|" & text)
        ' Closing the window after an earlier OK is no OK.
        UiDriver.Answer(Of frmANumKey)(Sub(d) d.Close())
        Assert.False(f.ShowInput(text, "7"))
    End Sub

    <Fact>
    Public Sub NumKeyPasswordIsMaskedAndExitReturnsFalse()
        Dim f As New frmANumKey
        Dim text As String = "", shown As String = ""
        UiDriver.Answer(Of frmANumKey)(Sub(d)
                                           ' The password box starts empty and masks with *, and
                                           ' cmdKeyP is expected to type P.
                                           shown = d.txtKey.Text & "|" & d.txtKey.PasswordChar
                                           d.cmdKeyP.PerformClick()
                                           d.cmdOK.PerformClick()
                                       End Sub)
        Assert.True(f.EnterPWD(text, "secret"))
        Assert.Equal("|*|P", shown & "|" & text)
        ' A plain entry after a password shows its text again; leaving still hands the text back.
        UiDriver.Answer(Of frmANumKey)(Sub(d)
                                           ' A plain entry after a password entry is expected to
                                           ' reset PasswordChar to the null character.
                                           shown = d.txtKey.Text & "|" & (d.txtKey.PasswordChar = vbNullChar)
                                           d.cmdNum7.PerformClick()
                                           d.cmdExit.PerformClick()
                                       End Sub)
        ' Exit returns False, but the output still holds the typed text, 57.
        Assert.False(f.ShowInput(text, "5"))
        Assert.Equal("5|True|57", shown & "|" & text)
    End Sub

    <Fact>
    Public Sub ComboPickRstReturnsTheClickedRow()
        Dim f As New frmCombo
        Dim code As String = "", dscp As String = "", head As String = ""
        UiDriver.Answer(Of frmCombo)(Sub(d)
                                         head = d.fgCode(0, 0) & "|" & d.fgCode(0, 1)
                                         ' The click on header row 0 must not pick anything; only
                                         ' the click on row 2 does.
                                         UiDriver.ClickCell(d.fgCode, 0, 0)
                                         UiDriver.ClickCell(d.fgCode, 2, 1)
                                     End Sub)
        ' With two data rows, grid row 2 is expected to hold B2 and its name.
        Assert.True(f.PickRST(New RMRST("code" & vbTab & "name;RECORD_2;A1" & vbTab & "咖啡;B2" & vbTab & "紅茶"), code, dscp, "代碼", "名稱"))
        Assert.Equal("代碼|名稱|B2|紅茶", head & "|" & code & "|" & dscp)
    End Sub

    <Fact>
    Public Sub ComboListsAddedItemsAndLeavesWithoutAPick()
        Dim f As New frmCombo
        f.AddItem("A01", "咖啡")
        ' No description is given here, so picking this item sets dscp to "".
        f.AddItem("A02")
        Dim code As String = "", dscp As String = "-", hidden As Boolean
        UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.ClickCell(d.fgCode, 1, 0))
        Assert.True(f.SelectItem(code, dscp))
        Assert.Equal("A01|咖啡", code & "|" & dscp)
        UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.ClickCell(d.fgCode, 2, 0))
        Assert.True(f.PickList(code, dscp, "品項"))
        Assert.Equal("A02|", code & "|" & dscp)
        ' PickF1 shows the code column only; 離開 and Esc return False and leave the arguments.
        UiDriver.Answer(Of frmCombo)(Sub(d)
                                         ' PickF1 is expected to hide column 1, the description
                                         ' column.
                                         hidden = d.fgCode.ColHidden(1)
                                         d.cmdExit.PerformClick()
                                     End Sub)
        Assert.False(f.PickF1(code))
        Assert.True(hidden)
        UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.KeyDown(d, Windows.Forms.Keys.Escape))
        Assert.False(f.PickList(code, dscp))
        ' After Esc, code still holds A02 from the earlier pick.
        Assert.Equal("A02", code)
        UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.ClickCell(d.fgCode, 1, 0))
        Assert.True(f.PickF1(code))
        Assert.Equal("A01", code)
    End Sub

    <Fact>
    Public Sub ComboPicksFromAQuery()
        GridTests.WithMenu(Sub()
                               Dim f As New frmCombo
                               Dim code As String = "-", dscp As String = "-"
                               UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.KeyDown(d, Windows.Forms.Keys.Escape))
                               ' Esc returns False and leaves code unchanged.
                               Assert.False(f.PickItem("SELECT code, name FROM menu ORDER BY code", code, dscp))
                               Assert.Equal("-", code)
                               ' Grid row 3 of the query, sorted by code, is expected to hold C3.
                               UiDriver.Answer(Of frmCombo)(Sub(d) UiDriver.ClickCell(d.fgCode, 3, 0))
                               Assert.True(f.PickSQL("SELECT code, name FROM menu ORDER BY code", code, dscp, "代碼"))
                               Assert.Equal("C3|綠茶", code & "|" & dscp)
                           End Sub)
    End Sub
End Class
