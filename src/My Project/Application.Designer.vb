Namespace My
    Partial Friend Class MyApplication
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            ' mono AutoWB.exe JKOS starts the JKOS relay instead; its worker reads the ini when it is made.
            If Me.CommandLineArgs.Contains("JKOS") Then
                InitGlobal("AutoWB.ini", App.Path)
                Me.MainForm = New Global.AutoWB.fmMainBak
            Else
                Me.MainForm = Global.AutoWB.fmMain
            End If
        End Sub
    End Class
End Namespace
