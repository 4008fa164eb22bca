Option Compare Text

''' <summary>
''' The message box for notices raised off the screen's thread (the relay job's pause and resume):
''' frmMsg kept on top of every window, since it has no owner to stay above.
''' </summary>
Public Class frmSure
    Inherits frmMsg

    Public Sub New()
        MyBase.New()
        Me.TopMost = True
    End Sub
End Class
