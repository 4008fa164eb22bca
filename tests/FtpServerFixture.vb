''' <summary>
''' Debian's pyftpdlib FTP server on 127.0.0.1 (a free port), serving a temporary folder with the
''' login the sources use; stopped by its process id.
''' </summary>
Public Class FtpServer
    Implements IDisposable
    Public Const User As String = "store"
    Public Const Password As String = "<FTP_STORE_PASSWORD>"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "autowb-ftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly mPid As Integer

    Public Sub New()
        Directory.CreateDirectory(Root)
        Port = FreePort()
        Dim info As New ProcessStartInfo("/usr/bin/python3",
            String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u {2} -P ""{3}""", Port, Root, User, Password))
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Dim p = Process.Start(info)
        p.BeginErrorReadLine()
        mPid = p.Id
        WaitForListener(Port)
    End Sub

    ''' <summary>The server name with its port, as the ini settings give it.</summary>
    Public ReadOnly Property Host As String
        Get
            Return "127.0.0.1:" & Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim p = Process.GetProcessById(mPid)
            p.Kill()
            p.WaitForExit(5000)
        Catch ex As ArgumentException
        End Try
        Directory.Delete(Root, True)
    End Sub
End Class

<CollectionDefinition("FTP")>
Public Class FtpCollection
    Implements ICollectionFixture(Of FtpServer)
End Class

Public Module TestDialogs
    ''' <summary>
    ''' Runs an action that may show modal message boxes, closing each one as it opens; returns
    ''' the texts of the boxes closed.
    ''' </summary>
    Public Function CloseDialogs(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim closed As New List(Of System.Windows.Forms.Form)
        Using t As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                       If f.Modal AndAlso f.Visible AndAlso Not closed.Contains(f) Then
                                           closed.Add(f)
                                           texts.Add(String.Join(" ", f.Controls.Cast(Of System.Windows.Forms.Control).Select(Function(c) c.Text)) & f.Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return texts
    End Function
End Module
