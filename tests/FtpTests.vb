''' <summary>
''' Tests FitsFTP and FTPUpdateProg against the one pyftpdlib server that the FTP collection fixture
''' shares. Results are checked through the client's return values and also straight in the server's
''' root folder on disk. Each test instance gets its own local temporary folder, made in the
''' constructor and deleted with its contents in Dispose. Local writes files into that folder, and
''' Connect builds a client with the fixture's login. Server folders get random suffixes so the
''' tests sharing the server don't clash.
''' </summary>
<Collection("FTP")>
Public Class FtpTests
    Implements IDisposable
    Private ReadOnly mServer As FtpServer
    ''' <summary>
    ''' Unique per test instance, because xUnit builds a new instance of the class for each test.
    ''' </summary>
    Private ReadOnly mLocal As String = Path.Combine(Path.GetTempPath(), "autowb-ftpl-" & Guid.NewGuid().ToString("N"))

    Public Sub New(server As FtpServer)
        mServer = server
        Directory.CreateDirectory(mLocal)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mLocal, True)
    End Sub

    ''' <summary>
    ''' The password can be overridden to test a refused login. The client isn't opened here, so
    ''' each test calls Open and checks its result.
    ''' </summary>
    Private Function Connect(Optional psPwd As String = FtpServer.Password) As FitsFTP
        Dim ftp As New FitsFTP("127.0.0.1", FtpServer.User, psPwd, "Y", mServer.Port.ToString())
        Return ftp
    End Function

    ''' <summary>
    ''' Writes psText to the file only when it is given, so a name without text stays absent as a
    ''' missing upload source. The path is joined with a backslash, the same form GetFile reports in
    ''' its list of downloaded files, as the failure test compares.
    ''' </summary>
    Private Function Local(psName As String, Optional psText As String = Nothing) As String
        If psText IsNot Nothing Then File.WriteAllText(Path.Combine(mLocal, psName), psText)
        Return mLocal & "\" & psName
    End Function

    <Fact>
    Public Sub PutListGetAndRenameFiles()
        Dim ftp = Connect()
        Assert.True(ftp.Open())
        ' A random folder name keeps repeated runs apart on the shared server. MKDir and then
        ' ChDir make this folder the target of the uploads.
        Dim dir = "up" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Assert.True(ftp.MKDir(dir))
        Assert.True(ftp.ChDir(dir))
        Assert.True(ftp.PutFile(Local("a.txt", "first"), "a.txt"))
        Assert.True(ftp.PutFile(Local("b.txt", "second"), "b.txt"))
        ' The upload is verified on the server's disk directly, not through the client.
        Assert.Equal("second", File.ReadAllText(Path.Combine(mServer.Root, dir, "b.txt")))
        Dim names As New List(Of String)
        ' ListFile adds the matching server file names to the list.
        Assert.True(ftp.ListFile("*.txt", names))
        Assert.Equal({"a.txt", "b.txt"}, names.OrderBy(Function(n) n))
        ' A listing reopens the connection, which starts again in the login folder.
        Assert.False(ftp.GetFile(mLocal, "a.txt"))
        ' Enters the test folder again after the failed download, so the next downloads find the
        ' files.
        Assert.True(ftp.ChDir(dir))

        Dim into = Path.Combine(mLocal, "in")
        Directory.CreateDirectory(into)
        ' A single name is saved under the same name inside the given local folder.
        Assert.True(ftp.GetFile(into, "a.txt"))
        Assert.Equal("first", File.ReadAllText(Path.Combine(into, "a.txt")))
        Dim got As New List(Of String)
        ' With a pattern and a list, each matching file is downloaded and its local path is added
        ' to got, so the two .txt files give a count of 2.
        Assert.True(ftp.GetFile(into, "*.txt", got))
        Assert.Equal(2, got.Count)
        Assert.Equal("second", File.ReadAllText(Path.Combine(into, "b.txt")))

        ' Entering the folder again makes the rename independent of where the pattern download
        ' left the session.
        Assert.True(ftp.ChDir(dir))
        Assert.True(ftp.ReNameFile("a.txt", "c.dat"))
        ' Downloads the .dat matches and renames them on the server, so c.dat is left there as
        ' c.OK beside b.txt, as the next assertions show.
        Assert.True(ftp.GetRenameFile(into, "*.dat", got))
        Assert.Equal("first", File.ReadAllText(Path.Combine(into, "c.dat")))
        Assert.Equal({"b.txt", "c.OK"}, Directory.GetFiles(Path.Combine(mServer.Root, dir)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
        ftp.Close()
    End Sub

    <Fact>
    Public Sub FailuresReturnFalseWithTheirMessage()
        ' A refused login makes Open return False rather than throw.
        Assert.False(Connect("wrong").Open())
        Dim ftp = Connect()
        Assert.True(ftp.Open())
        Assert.False(ftp.ChDir("missing"))
        ' The error text carries the server's reply, which names the missing folder.
        Assert.Contains("missing", ftp.ErrorMesssage)
        Dim msg = ""
        ' The server refuses the upload: no 226 reply.
        Assert.False(ftp.PutFile(Local("x.txt", "x"), "missing/x.txt", msg))
        Assert.StartsWith("上傳失敗:550", msg)
        ' Local none.txt was never written, and an upload from a missing source also returns
        ' False.
        Assert.False(ftp.PutFile(Local("none.txt"), "none.txt", msg))
        ' A pattern with no match fails with the 沒有下載檔案 message. ListFile with the same pattern
        ' still returns True and keeps the entry the list already had.
        Assert.False(ftp.GetFile(mLocal, "*.none", Nothing, msg))
        Assert.StartsWith("沒有下載檔案", msg)
        Dim names As New List(Of String) From {"kept"}
        Assert.True(ftp.ListFile("*.none", names))
        Assert.Equal({"kept"}, names)
        ' A single-name download of a missing file returns False and leaves no local file behind.
        Assert.False(ftp.GetFile(mLocal, "none.txt"))
        Assert.False(File.Exists(Path.Combine(mLocal, "none.txt")))

        ' A pattern download where one file fails (a folder holds its local name) lists only the other.
        Dim dir = "get" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Directory.CreateDirectory(Path.Combine(mServer.Root, dir))
        File.WriteAllText(Path.Combine(mServer.Root, dir, "a.get"), "a")
        File.WriteAllText(Path.Combine(mServer.Root, dir, "b.get"), "b")
        Directory.CreateDirectory(Path.Combine(mLocal, "b.get"))
        Assert.True(ftp.ChDir(dir))
        Dim got As New List(Of String)
        ' The call returns False when any one file fails. got still lists the file that succeeded,
        ' and msg names the file that failed.
        Assert.False(ftp.GetFile(mLocal, "*.get", got, msg))
        Assert.Equal({Local("a.get")}, got)
        Assert.Equal("無法下載檔案b.get", msg)
        ftp.Close()
    End Sub

    <Fact>
    Public Sub FTPUpdateProgReplacesTheProgramAndKeepsTheOldOne()
        ' The program asks for NAME.EXE; the file on disk is NAME.exe.
        Dim name = "UpdTest" & Guid.NewGuid().ToString("N").Substring(0, 6)
        File.WriteAllText(Path.Combine(mServer.Root, name & ".EXE"), "new program")
        ' The old program sits in App.Path, where the update is checked afterwards.
        Dim prog = Path.Combine(App.Path, name & ".exe")
        File.WriteAllText(prog, "old program")
        ' gINIFile is a shared global, so it is saved here and restored in Finally for the other
        ' tests.
        Dim saved = gINIFile
        Try
            gINIFile = Local("AutoWB.ini", "[PARAM]" & vbCrLf & "UpdateFTP=" & mServer.Host & vbCrLf)
            Dim ok As Boolean
            ' CloseDialogs shuts the message box the update shows, so the call doesn't block. ok
            ' is set from inside the lambda.
            Dim shown = CloseDialogs(Sub() ok = FTPUpdateProg(name & ".EXE", False))
            Assert.True(ok)
            Assert.Single(shown)
            ' After the update only the .bak copy of the old program and the new .exe remain.
            Assert.Equal({name & ".bak", name & ".exe"}, Directory.GetFiles(App.Path, name & ".*").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
            Assert.Equal("new program", File.ReadAllText(prog))
            Assert.Equal("old program", File.ReadAllText(Path.Combine(App.Path, name & ".bak")))
        Finally
            gINIFile = saved
            ' Deletes the test's files from App.Path, including the .bak, whether or not the
            ' assertions passed.
            For Each f In Directory.GetFiles(App.Path, name & ".*")
                File.Delete(f)
            Next
        End Try
    End Sub
End Class
