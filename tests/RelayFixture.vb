' Starts the relay server stand-in (stubs/RelayServer, built beside the tests) on a free 127.0.0.1
' port over a new SQLite file holding the tables the relay tests use, and stops it by its process id.
Public Class RelayFixture
    Implements IDisposable

    Public Const Password As String = "relay-pw"
    Private Const Schema As String =
        "CREATE TABLE xxparam (rno INTEGER PRIMARY KEY AUTOINCREMENT, ParamID VARCHAR(30), ParamValue VARCHAR(200), FileDate DATETIME);" &
        "CREATE TABLE xxcode (rno INTEGER PRIMARY KEY AUTOINCREMENT, CodeType VARCHAR(20), Code VARCHAR(20), Dscp VARCHAR(100), ProgCode VARCHAR(50), Remark VARCHAR(200), FileDate DATETIME);" &
        "CREATE TABLE xxno (rno INTEGER PRIMARY KEY AUTOINCREMENT, NoCode VARCHAR(20), NoBy VARCHAR(20), NoNext INTEGER, FileDate DATETIME, UpdDate DATETIME);" &
        "CREATE TABLE xxaplog (rno INTEGER PRIMARY KEY AUTOINCREMENT, UserID VARCHAR(20), LoginWS VARCHAR(50), ProgID VARCHAR(50), ActionID VARCHAR(20), LogMsg VARCHAR(500), Remark VARCHAR(200), FileDate DATETIME);" &
        "CREATE TABLE item (rno INTEGER PRIMARY KEY AUTOINCREMENT, code VARCHAR(20), name VARCHAR(50), price NUMERIC, sdate DATETIME, filedate DATETIME, upddate DATETIME);"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autowb-relay-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly mServer As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim db As String = Path.Combine(Folder, "pos.db")
        Using sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & db & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            sqlite.StandardInput.Write(Schema)
            sqlite.StandardInput.Close()
            sqlite.WaitForExit()
        End Using
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RelayServer.exe")
        mServer = New Process With {.StartInfo = New ProcessStartInfo("mono", String.Format("""{0}"" port={1} password={2} ""database={3}"" cmdlens=8", exe, Port, Password, db)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}}
        Dim ready As New Threading.ManualResetEvent(False)
        AddHandler mServer.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("listening") Then ready.Set()
        mServer.Start()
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
        Process.GetProcessById(mServer.Id).Kill()
        mServer.WaitForExit(5000)
        Directory.Delete(Folder, True)
    End Sub
End Class
