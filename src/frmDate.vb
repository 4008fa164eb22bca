' Shows a one-month grid of day buttons and returns the clicked day as a string. PickDate picks
' the starting month from the given date, the last picked date or the current time, then shows the
' form modally. The Load handler builds 31 reusable day buttons and calls SetCalendar, which lays
' out and tags them for the month of _currentDate and refills the month drop-down. Each navigation
' handler moves _currentDate and calls SetCalendar again. A day click stores that button's Tag and
' closes with OK; reading DatePicked copies the value into the shared _LastDate.
Option Compare Text

Public Class frmDate
    Private _currentDate As Date = Now
    Dim _buttonList As New List(Of Button)
    Private _datePicked As String = ""
    Private _currentButton As Button
    ''' <summary>
    ''' Shared by all instances of the form, and written only when DatePicked is read.
    ''' </summary>
    Private Shared _LastDate As String = ""
    Public ReadOnly Property DatePicked As String
        Get
            ' Reading this after a Cancel, with no day clicked on this instance, stores the empty
            ' string, so the next PickDate without a default starts at Now.
            _LastDate = _datePicked
            Return _datePicked
        End Get
    End Property
    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        ' DateAdd keeps the day where it can and otherwise clamps it, so 31 January becomes the
        ' last day of February; SetCalendar's highlight index relies on this.
        _currentDate = DateAdd("M", 1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub SetCalendar()
        ' Detached so that clearing the items and setting SelectedIndex below don't re-enter
        ' cboMonth_TextChanged and shift _currentDate again.
        RemoveHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged

        Dim iPickedYear As Integer = Year(_currentDate)
        Dim iPickedMonth As Integer = Month(_currentDate)

        'Then after you pick a month, you will need to find the first day of the month.
        Dim dFirstDay As Date = DateSerial(iPickedYear, iPickedMonth, 1)

        '####' Next, you find the last day of the month. One simple way is to add one month to the first day of the current month, then subtract one day: 
        Dim dLastDay As Date
        dLastDay = DateAdd("d", -1, DateAdd("M", 1, dFirstDay))


        'Next, you need to find what weekday the first day of the month falls on.
        Dim iStartCol As Integer = dFirstDay.DayOfWeek
        ' DayOfWeek counts Sunday as 0; mapping it to 7 gives a Monday-first grid where the first
        ' day sits in column iStartCol - 1, so Sunday lands in column 6.
        If iStartCol = 0 Then iStartCol = 7

        Dim iDaysInMonth As Integer = DateDiff("d", dFirstDay, dLastDay, , FirstWeekOfYear.Jan1) + 1

        ' These are the days left after the first row. For a 31-day month starting on Sunday, the
        ' first row holds 1 day and 30 remain; the next lines give 1 + 4 rows plus 1 for the
        ' remainder of 2, which is 6 rows.
        Dim iTotalSlotsToDisplayDays As Integer = iDaysInMonth - (7 - iStartCol + 1)

        Dim iNumRows As Integer = 1 + Int(iTotalSlotsToDisplayDays / 7)

        If (iTotalSlotsToDisplayDays Mod 7 > 0) Then
            iNumRows += 1
        End If

        Dim vHeightOfDateButton As Integer
        Dim vWidthOfDateButton As Integer
        Dim vHeightOfCalBoard = Me.pnCalendar.Height - lblWeekday1.Top - lblWeekday1.Height
        Dim vWidthOfCalBoard = Me.pnCalendar.Width
        Dim vDatePadding = 3

        ' Seven columns leave eight 3-pixel gaps across; rows leave iNumRows + 1 gaps down.
        Dim vCellPadding = 8 * vDatePadding
        vWidthOfDateButton = Int((vWidthOfCalBoard - vCellPadding) / 7)

        vCellPadding = (iNumRows + 1) * vDatePadding
        vHeightOfDateButton = Int((vHeightOfCalBoard - vCellPadding) / iNumRows)
        Dim iNumDay = 1
        'Turn them off (used to be on)
        For r = 0 To 30
            ' Hiding all 31 first keeps buttons past this month's end from staying visible after a
            ' longer month.
            _buttonList(r).Visible = False
        Next
        Dim c As Integer
        For r = 0 To iNumRows - 1
            For c = 0 To 6
                ' Only the first row skips the columns before the start day. Button k always shows
                ' day k + 1, because its Text was fixed when it was created.
                If (r <> 0) OrElse (c >= iStartCol - 1) Then
                    With _buttonList(iNumDay - 1)
                        .Width = vWidthOfDateButton
                        .Height = vHeightOfDateButton
                        .Left = vDatePadding + c * (vDatePadding + vWidthOfDateButton)
                        .Top = lblWeekday1.Top + lblWeekday1.Height + vDatePadding + r * (vDatePadding + vHeightOfDateButton)
                        .Tag = DateDisp(DateSerial(iPickedYear, iPickedMonth, iNumDay), "")
                        .Visible = True
                        iNumDay = iNumDay + 1
                        ' This leaves only the column loop, but the row count is exact, so the
                        ' last day always falls on the final row.
                        If iNumDay > dLastDay.Day Then
                            Exit For
                        End If
                    End With
                End If
            Next
        Next

        cboMonth.Items.Clear()
        Dim d As Date
        For i As Integer = 12 To 1 Step -1
            d = DateAdd("M", i * -1, dFirstDay)
            cboMonth.Items.Add(_T(d.Year & "年" & Format(d.Month, "00") & "月", ""))
        Next
        cboMonth.Items.Add(_T(dFirstDay.Year & "年" & Format(dFirstDay.Month, "00") & "月", ""))
        For i As Integer = 1 To 12
            d = DateAdd("M", i, dFirstDay)
            cboMonth.Items.Add(_T(d.Year & "年" & Format(d.Month, "00") & "月", ""))
        Next
        ' The list holds 12 months before, the current month at index 12, and 12 after.
        cboMonth.SelectedIndex = 12
        AddHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged
        If _currentButton IsNot Nothing Then
            _currentButton.ForeColor = Color.Black
        End If
        ' The red marker starts on the day of _currentDate, which is always within the shown
        ' month.
        _currentButton = _buttonList(_currentDate.Day - 1)
        _currentButton.ForeColor = Color.Red
    End Sub

    Private Sub cmdDate_Click(sender As Object, e As EventArgs)
        _datePicked = TryCast(sender, Button).Tag
        ' Setting DialogResult closes the modal form and makes ShowDialog return OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmDatePicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Adjust weekday label locations and apply coloring
        Dim vHeight = 10
        Dim vWidth As Integer = Int(pnCalendar.Width / 7)
        Dim lblList As New List(Of Label)
        With lblList
            .Add(lblWeekday1)
            .Add(lblWeekday2)
            .Add(lblWeekday3)
            .Add(lblWeekday4)
            .Add(lblWeekday5)
            .Add(lblWeekday6)
            .Add(lblWeekday7)
        End With
        For r = 0 To lblList.Count - 1
            lblList(r).Text = _T(lblList(r).Text, "")
            ' Centres each label within its seventh of the panel width.
            lblList(r).Left = (r * vWidth) + Int(vWidth / 2) - Int(lblList(r).Width / 2)
            lblList(r).Top = vHeight
        Next

        'Create the 31 possible day buttons now, to be shared by up to 6 rows.
        For iNumDay As Integer = 1 To 31
            Dim cmdDate As New Button
            cmdDate.BackColor = Color.OldLace
            cmdDate.FlatStyle = FlatStyle.Popup
            cmdDate.Text = iNumDay
            cmdDate.ForeColor = Color.Black
            cmdDate.Visible = False
            cmdDate.Font = New Font(cmdDate.Font.FontFamily, 24)
            _buttonList.Add(cmdDate)
            pnCalendar.Controls.Add(cmdDate)
            AddHandler cmdDate.Click, AddressOf cmdDate_Click
            AddHandler cmdDate.MouseMove, AddressOf cmdDate_MouseMove
        Next

        SetCalendar()
    End Sub

    Private Sub cmdDate_MouseMove(sender As Object, e As MouseEventArgs)

        If _currentButton IsNot Nothing Then
            _currentButton.ForeColor = Color.Black
        End If
        ' Hovering moves the red marker to the button under the mouse.
        _currentButton = TryCast(sender, Button)
        _currentButton.ForeColor = Color.Red
    End Sub

    Private Sub cmdPrev_Click(sender As Object, e As EventArgs) Handles cmdPrev.Click
        _currentDate = DateAdd("M", -1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub btnPrevYear_Click(sender As Object, e As EventArgs) Handles btnPrevYear.Click
        _currentDate = DateAdd("yyyy", -1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub cmdNextYear_Click(sender As Object, e As EventArgs) Handles cmdNextYear.Click
        _currentDate = DateAdd("yyyy", 1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub cmdToday_Click(sender As Object, e As EventArgs) Handles cmdToday.Click
        _currentDate = Now
        SetCalendar()
    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Public Function PickDate(Optional ByVal psDefaultDate As String = "", Optional ByVal psTitle As String = "") As Boolean
        If psTitle = "" Then psTitle = "選取日期"
        Me.Text = _T(psTitle, "")
        If psDefaultDate = "" Then
            If _LastDate <> "" Then
                _currentDate = CVDate(_LastDate)
            Else
                _currentDate = Now
            End If
        Else
            ' A default that isn't a date falls back to Now rather than raising an error.
            If IsDate(psDefaultDate) Then
                _currentDate = CVDate(psDefaultDate)
            Else
                _currentDate = Now
            End If
        End If
        ' Closing the form by the title bar also returns Cancel, so only a day click gives True.
        If ShowDialog() = Windows.Forms.DialogResult.Cancel Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub cboMonth_TextChanged(sender As Object, e As EventArgs)
        ' The offset from the centre entry is the number of months to move; for example, index 10
        ' gives -2.
        Dim months As Integer = cboMonth.SelectedIndex - 12
        _currentDate = DateAdd("M", months, _currentDate)
        SetCalendar()
    End Sub
End Class
