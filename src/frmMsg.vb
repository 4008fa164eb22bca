Option Compare Text

''' <summary>
''' Modal message box. ShowMsg shows the message with 確定, or with 是 and 否 when pbAsk is True, and
''' returns True only for 確定 or 是; 否, Esc or closing the window returns False.
''' </summary>
Public Class frmMsg
    Private mbYes As Boolean = False

    Public Function ShowMsg(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal pbAsk As Boolean = False) As Boolean
        mbYes = False
        Me.Text = psTitle
        lblMsg.Text = psMsg
        cmdYes.Visible = pbAsk
        cmdNo.Visible = pbAsk
        cmdOK.Visible = Not pbAsk
        Me.AcceptButton = If(pbAsk, cmdYes, cmdOK)
        CCenterForm(Me)
        Me.ShowDialog()
        Return mbYes
    End Function

    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click, cmdOK.Click
        mbYes = True
        Me.Hide()
    End Sub

    Private Sub frmMsg_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Hide()
    End Sub

    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        mbYes = False
        Me.Hide()
    End Sub
End Class
