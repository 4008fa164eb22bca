''' <summary>Drives the modal screens in the tests: answers a dialog from a timer once it shows, and
''' clicks or presses keys on controls the way the mouse and keyboard do.</summary>
Friend Module UiDriver
    ''' <summary>Runs act on the first shown form of type T, from a timer on the calling thread, so
    ''' it runs while that thread's dialog is open. A dialog still open after 10 s is hidden, so a
    ''' test fails instead of hanging.</summary>
    Public Sub Answer(Of T As Windows.Forms.Form)(act As Action(Of T))
        Dim started = Date.Now
        Dim tm As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick,
            Sub()
                Dim f = Windows.Forms.Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                If f IsNot Nothing Then
                    tm.Stop()
                    act(f)
                ElseIf (Date.Now - started).TotalSeconds > 10 Then
                    tm.Stop()
                End If
                If (Date.Now - started).TotalSeconds > 10 Then
                    For Each x In Windows.Forms.Application.OpenForms.OfType(Of T)().ToList()
                        x.Hide()
                    Next
                End If
            End Sub
        tm.Start()
    End Sub

    ''' <summary>Runs act, closing each message box it shows, and gives their count. Each box past
    ''' max is closed with an exception thrown through act, so a caller that keeps showing boxes
    ''' fails the test instead of hanging it. The throw ends its timer under Mono, so a new one
    ''' takes over.</summary>
    Public Function CloseBoxes(act As Action, max As Integer) As Integer
        Dim closed As New List(Of Windows.Forms.Form), timers As New List(Of Windows.Forms.Timer)
        Dim start As Action = Nothing
        start = Sub()
                    Dim tm As New Windows.Forms.Timer With {.Interval = 50}
                    timers.Add(tm)
                    AddHandler tm.Tick,
                        Sub()
                            For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.Modal AndAlso x.Visible AndAlso Not closed.Contains(x)).ToList()
                                closed.Add(f)
                                f.Close()
                                If closed.Count > max Then
                                    tm.Stop()
                                    start()
                                    Throw New InvalidOperationException("more than " & max & " message boxes")
                                End If
                            Next
                        End Sub
                    tm.Start()
                End Sub
        start()
        Try
            act()
        Finally
            timers.ForEach(Sub(t) t.Dispose())
        End Try
        Return closed.Count
    End Function

    Private Sub Raise(ctl As Windows.Forms.Control, name As String, e As EventArgs)
        ctl.GetType().GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {e.GetType()}, Nothing).Invoke(ctl, {e})
    End Sub

    ''' <summary>A left click at a point of the control: mouse down, up, then Click.</summary>
    Public Sub ClickAt(ctl As Windows.Forms.Control, x As Integer, y As Integer)
        Dim e As New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 1, x, y, 0)
        Raise(ctl, "OnMouseMove", New Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.None, 0, x, y, 0))
        Raise(ctl, "OnMouseDown", e)
        Raise(ctl, "OnMouseUp", e)
        Raise(ctl, "OnClick", e)
    End Sub

    ''' <summary>Clicks the middle of a cell of a grid scrolled to the top.</summary>
    Public Sub ClickCell(grid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, row As Integer, col As Integer)
        Dim y = grid.RowHeight(row) \ 2, x = grid.ColWidth(col) \ 2
        For r = 0 To row - 1
            If Not grid.RowHidden(r) Then y += grid.RowHeight(r)
        Next
        For c = 0 To col - 1
            If Not grid.ColHidden(c) Then x += grid.ColWidth(c)
        Next
        ClickAt(grid, x, y)
    End Sub

    ''' <summary>A key press as the form's KeyDown sees it.</summary>
    Public Sub KeyDown(ctl As Windows.Forms.Control, key As Windows.Forms.Keys)
        Raise(ctl, "OnKeyDown", New Windows.Forms.KeyEventArgs(key))
    End Sub
End Module
