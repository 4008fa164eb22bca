' Starts the relay server stand-in (stubs/RelayServer, built beside the tests) on a free 127.0.0.1
' port over a copy of the empty POS database the build puts beside the program, and stops it by its
' process id.
Public Class RelayFixture
    Implements IDisposable

    ''' <summary>
    ''' The default password for ConnectionString; a caller may pass another.
    ''' </summary>
    Public Const Password As String = "relay-pw"

    ''' <summary>
    ''' A unique temp folder per fixture holds the database the server uses.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autowb-relay-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly mServer As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim db As String = Path.Combine(Folder, "pos.db")
        ' The server writes to its own copy, so the build's pos.db stays as it was.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pos.db"), db)
        Port = FreePort()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RelayServer.exe")
        ' Runs RelayServer.exe under mono. The database path is quoted, and cmdlens=8 matches
        ' CmdLens=8 in ConnectionString.
        mServer = New Process With {.StartInfo = New ProcessStartInfo("mono", String.Format("""{0}"" port={1} password={2} ""database={3}"" cmdlens=8", exe, Port, Password, db)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}}
        Dim ready As New Threading.ManualResetEvent(False)
        ' The server counts as ready once a stdout line starts with "listening". If that does not
        ' happen within 30 seconds, the constructor throws.
        AddHandler mServer.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("listening") Then ready.Set()
        mServer.Start()
        ' OutputDataReceived only fires after asynchronous reading has started.
        mServer.BeginOutputReadLine()
        If Not ready.WaitOne(30000) Then Throw New TimeoutException("relay server did not start")
    End Sub

    Public Function ConnectionString(Optional ByVal psPassword As String = Password) As String
        Return "host=127.0.0.1;Port=" & Port & ";Password=" & psPassword & ";CmdLens=8"
    End Function

    Public Function Connect() As RMDB
        Dim cnt As New RMDB(ConnectionString())
        Assert.True(cnt.Open())
        Return cnt
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed by its id and given up to five seconds to end before its folder
        ' and database are deleted.
        Process.GetProcessById(mServer.Id).Kill()
        mServer.WaitForExit(5000)
        Directory.Delete(Folder, True)
    End Sub
End Class
