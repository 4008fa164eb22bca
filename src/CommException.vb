''' <summary>
''' An application exception whose message is the given reason text.
''' </summary>
Friend Class CommException
    Inherits ApplicationException
    Public Sub New(Reason As String)
        MyBase.New(Reason)
    End Sub
End Class
