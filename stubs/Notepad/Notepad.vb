' Stand-in for Windows' Notepad.Exe: shows the text file named on its command line (the whole
' command tail is the file name, as Notepad takes it) in a read-only window.
Public Class NotepadForm
    Inherits Form

    Public Shared Sub Main(ByVal args() As String)
        Application.Run(New NotepadForm(String.Join(" ", args)))
    End Sub

    Public Sub New(ByVal psFile As String)
        Dim lsPath As String = psFile.Replace("\"c, Path.DirectorySeparatorChar)
        Dim loBox As New TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False,
                                       .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
        If File.Exists(lsPath) Then loBox.Text = File.ReadAllText(lsPath, System.Text.Encoding.Default)
        Text = Path.GetFileName(lsPath) & " - Notepad"
        Size = New Size(720, 480)
        Controls.Add(loBox)
    End Sub
End Class
