''' <summary>
''' The JKOS relay screen: the program started with the argument JKOS, and in the test process
''' New fmMainBak, Show, as the program makes it. Its folders (FtpDir, Log,
''' JKOS.mdb) are in the program folder, which is also the current folder as when the program runs.
''' </summary>
<Collection("FTP")>
Public Class RelayScreenTests
    Implements IDisposable
    Private ReadOnly mServer As FtpServer
    ''' <summary>
    ''' A fresh folder for each test instance, holding the ini, the log and error files and the
    ''' input folder; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly mData As String = Path.Combine(Path.GetTempPath(), "autowb-jkos-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mIn As String = Path.Combine(mData, "in")
    ''' <summary>
    ''' Captured before the constructor changes any of them, so Dispose can put back the three
    ''' globals (indexes 0 to 2) and the current folder (index 3) exactly as they were.
    ''' </summary>
    Private ReadOnly mSaved As String() = {gINIFile, gLOGFile, gERRFile, Environment.CurrentDirectory}
    ''' <summary>
    ''' Both dates are fixed when the instance is built, and every file name and expected line in a
    ''' test is compared against these same strings.
    ''' </summary>
    Private ReadOnly mToday As String = Format(Now, "yyyyMMdd")
    Private ReadOnly mYesterday As String = Format(Now.AddDays(-1), "yyyyMMdd")
    Private mForm As fmMainBak
    ''' <summary>
    ''' Set only by the upload test, which runs the timer tick on its own thread; Dispose aborts it
    ''' along with the form's worker.
    ''' </summary>
    Private mTick As Threading.Thread

    Public Sub New(server As FtpServer)
        mServer = server
        Directory.CreateDirectory(mIn)
        ' Removes leftovers of an earlier run from the program folder before this test puts
        ' anything there.
        Clean()
        Environment.CurrentDirectory = App.Path
        ' Overwrites any copy already there; Clean deletes it again when the test ends.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JKOS_Empty.mdb"), Path.Combine(App.Path, "JKOS_Empty.mdb"), True)
        ' Points the log and error globals into the temporary folder, so they go away with it in
        ' Dispose.
        gLOGFile = Path.Combine(mData, "AutoWB.LOG")
        gERRFile = Path.Combine(mData, "AutoWB.ERR")
    End Sub

    ''' <summary>
    ''' File.Delete does not throw when the file is missing, but Directory.Delete does, which is why
    ''' only the folders are checked with Exists first.
    ''' </summary>
    Private Sub Clean()
        For Each f In {"JKOS.mdb", "JKOS_Empty.mdb", "Log_" & Format(Now, "yyyyMM") & ".log", "Log_" & Format(Now, "yyyyMM") & ".err"}
            File.Delete(Path.Combine(App.Path, f))
        Next
        For Each d In {"FtpDir", "Log"}
            If Directory.Exists(Path.Combine(App.Path, d)) Then Directory.Delete(Path.Combine(App.Path, d), True)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mForm IsNot Nothing Then
            ' The worker runs until the program ends: stopped here instead.
            For Each t In {CType(GetType(fmMainBak).GetField("_Handle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(mForm), Threading.Thread), mTick}
                If t Is Nothing Then Continue For
                ' After Abort, up to 100 joins of 100 ms (about 10 s in all) are tried; between
                ' them each visible modal form is closed through BeginInvoke, so Close runs on the
                ' thread that owns that form.
                t.Abort()
                ' Aborted inside a routine with On Error, the thread shows its error box: closed here.
                For i = 1 To 100
                    If t.Join(100) Then Exit For
                    For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
                        f.BeginInvoke(New Action(AddressOf f.Close))
                    Next
                Next
            Next
            ' Disposed only after both threads have stopped, so neither is still working with the
            ' form.
            mForm.Dispose()
        End If
        gINIFile = mSaved(0) : gLOGFile = mSaved(1) : gERRFile = mSaved(2)
        Environment.CurrentDirectory = mSaved(3)
        ' Runs after the current folder is restored; it works from App.Path, so it still clears
        ' the program folder.
        Clean()
        Directory.Delete(mData, True)
    End Sub

    ''' <summary>
    ''' Each psSettings entry is a whole Key=Value line added under [PARAM]; for example
    ''' Start("UploadDir=jkos") gives a three-line ini.
    ''' </summary>
    Private Sub Start(ParamArray psSettings() As String)
        gINIFile = Path.Combine(mData, "AutoWB.ini")
        ' The ini is written before the form is created, so anything the form reads from it on
        ' creation or Show already sees DataPath pointing at mIn.
        File.WriteAllLines(gINIFile, {"[PARAM]", "DataPath=" & mIn}.Concat(psSettings))
        mForm = New fmMainBak()
        mForm.Show()
    End Sub

    ''' <summary>A transaction file: its first line holds the values of one TxnData row.</summary>
    Private Sub Txn(psOPDate As String, psMerchant As String, psTxnNo As String, piAmt As Integer, Optional psFolder As String = Nothing)
        ' Writes psTxnNo.txt into mIn, or into psFolder when one is given; for example
        ' Txn(mYesterday, "M001", "TX2", -80) writes a line with 'M001', 'TX2', 'TTX2' and -80
        ' twice, and Rows later reads that row as M001 TX2.
        File.WriteAllText(Path.Combine(If(psFolder, mIn), psTxnNo & ".txt"), String.Format(
            "'{0}','{0}','093015','{1}','S01','POS01','01','{2}','','T{2}','',{3},{3},0,'JKOS',0,'',''", psOPDate, psMerchant, psTxnNo, piAmt) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Gives M001 two rows, one of them negative, and M002 one, so packing makes a separate file
    ''' for each merchant; only TX1 takes the date that is passed in.
    ''' </summary>
    Private Sub ThreeTransactions(psOldest As String)
        Txn(psOldest, "M001", "TX1", 150)
        Txn(mYesterday, "M001", "TX2", -80)
        Txn(mYesterday, "M002", "TX3", 300)
    End Sub

    ''' <summary>
    ''' Polls every 50 ms and pumps messages with DoEvents, so the form's timers and Invoke calls
    ''' run on this thread in the meantime; it returns the last check, so Assert.False(WaitFor(...,
    ''' 2)) proves that nothing happened for the whole 2 s.
    ''' </summary>
    Private Function WaitFor(cond As Func(Of Boolean), Optional piSeconds As Integer = 20) As Boolean
        Dim till = Now.AddSeconds(piSeconds)
        Do Until cond() OrElse Now > till
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return cond()
    End Function

    ''' <summary>Answers the frmSure notice the worker shows on its own thread; gives its text.</summary>
    Private Function Notice() As String
        Dim f As frmSure = Nothing
        Assert.True(WaitFor(Function()
                                f = System.Windows.Forms.Application.OpenForms.OfType(Of frmSure)().FirstOrDefault(Function(x) x.Visible)
                                Return f IsNot Nothing
                            End Function))
        Dim lsText = f.lblMsg.Text
        ' The text is read first because clicking OK closes the notice; the click goes through
        ' Invoke to run on the thread that shows it.
        f.Invoke(Sub() f.cmdOK.PerformClick())
        Return lsText
    End Function

    ''' <summary>MerchantID TxnNo SendFlag SendFile of each row of JKOS.mdb.</summary>
    Private Function Rows(Optional psFolder As String = Nothing) As String()
        ' psFolder lets the process test read the database of its own program copy instead of
        ' App.Path.
        Dim fc As New FitsConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(If(psFolder, App.Path), "JKOS.mdb") & ";Persist Security Info=False")
        ' Sorted by rno, that is, in insertion order; tests where the import order is not fixed
        ' sort the result themselves.
        Dim rs = fc.Execute("select MerchantID, TxnNo, SendFlag, SendFile from txndata order by rno", 0)
        Dim list As New List(Of String)
        Do Until rs.EOF
            ' Trim drops the trailing blanks when SendFlag and SendFile are empty, so an unsent
            ' row reads "M001 TX4" and a sent one "M001 TX1 SEND" followed by the file name.
            list.Add(Trim(rs(0) & " " & rs(1) & " " & rs(2) & " " & rs(3)))
            rs.MoveNext()
        Loop
        fc.Close()
        Return list.ToArray()
    End Function

    Private Function PackFile(psMerchant As String) As String
        Return "jkos_o2o_trx_" & psMerchant & "_" & mToday & "_S.txt"
    End Function

    <Fact>
    Public Sub ImportMovesTransactionFilesIntoJkosAndCountsThem()
        ThreeTransactions(mYesterday)
        ' Text with a quote (written '') and a comma.
        File.WriteAllText(Path.Combine(mIn, "TX4.txt"), "'" & mYesterday & "','" & mYesterday & "','093015','M003','S01','POS01','01','O''Neil, 4','','T4','',5,5,0,'JKOS',0,'',''" & vbCrLf)
        Start()
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "4"))
        ' Substring(5) skips the five-character merchant prefix such as "M001 ", so the sort is by
        ' TxnNo; "O'Neil, 4" comes before "TX1" because O sorts before T, which shows the doubled
        ' quote read back as one and the comma kept inside the quotes.
        Assert.Equal({"M003 O'Neil, 4", "M001 TX1", "M001 TX2", "M002 TX3"}, Rows().OrderBy(Function(r) r.Substring(5)))
        Assert.Empty(Directory.GetFiles(mIn))
        ' A row the database refuses is logged, and its file stays.
        File.WriteAllText(Path.Combine(mIn, "bad.txt"), "'20200101','x'" & vbCrLf)
        Dim err = Path.Combine(App.Path, "Log_" & Format(Now, "yyyyMM") & ".err")
        Assert.True(WaitFor(Function() File.Exists(err) AndAlso File.ReadAllText(err).Contains("寫入資料庫錯誤")))
        Assert.True(File.Exists(Path.Combine(mIn, "bad.txt")))
        ' The count stays at 4: the refused file added no row.
        Assert.Equal(4, Rows().Length)
    End Sub

    <Fact>
    Public Sub AFileThatCannotBeDeletedIsImportedOnceItCan()
        Txn(mYesterday, "M001", "TX1", 150)
        Dim locked = Path.Combine(mIn, "TX1.txt")
        ' chattr +i makes the file immutable, so it cannot be deleted; the test expects an error
        ' to be logged and no row to be added while that lasts.
        Diagnostics.Process.Start("chattr", "+i " & locked).WaitForExit()
        Try
            Start()
            Dim err = Path.Combine(App.Path, "Log_" & Format(Now, "yyyyMM") & ".err")
            Assert.True(WaitFor(Function() File.Exists(err) AndAlso File.ReadAllText(err).Contains("寫入資料庫錯誤")))
            Assert.Empty(Rows())
        Finally
            ' Done in Finally so the attribute is removed even when an assertion fails; otherwise
            ' Dispose could not delete the folder.
            Diagnostics.Process.Start("chattr", "-i " & locked).WaitForExit()
        End Try
        ' After the attribute is gone, a later pass imports the same file once.
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "1"))
        Assert.Equal({"M001 TX1"}, Rows())
    End Sub

    <Fact>
    Public Sub TheProgramWithTheArgumentJkosStartsTheRelayOnItsIniDataPath()
        ' A copy of the program folder, with the shipped AutoWB.ini.
        Dim program = Path.Combine(mData, "program")
        Directory.CreateDirectory(Path.Combine(program, "JKOSData"))
        ' Goes four levels up from the test output to the program's build output and copies every
        ' file there into the temporary program folder.
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
            File.Copy(f, Path.Combine(program, Path.GetFileName(f)))
        Next
        ' Runs the copy under mono with the argument JKOS and the copy as its working folder, so
        ' it uses the ini copied with it.
        Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", "AutoWB.exe JKOS") With {.WorkingDirectory = program, .UseShellExecute = False})
            Try
                Txn(mToday, "M001", "TX1", 150, Path.Combine(program, "JKOSData"))
                ' Allows 60 s, since the separate process has to start up before it sees the file.
                Assert.True(WaitFor(Function() Not File.Exists(Path.Combine(program, "JKOSData", "TX1.txt")), 60))
                Assert.Equal({"M001 TX1"}, Rows(program))
            Finally
                ' The program keeps running until it is ended, so it is killed and waited for
                ' whatever the assertions did.
                p.Kill()
                p.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PauseAndResumeWithTheirNotices()
        Start()
        mForm.cmdExec.PerformClick()
        Assert.Equal("啟動", mForm.cmdExec.Text)
        Assert.True(mForm.cmdResend.Visible)
        Assert.Equal("暫停轉入街口交易資訊服務", Notice())
        Txn(mToday, "M001", "TX9", 10)
        ' While paused the file must still be there after the full 2 s.
        Assert.False(WaitFor(Function() Not File.Exists(Path.Combine(mIn, "TX9.txt")), 2))
        ' PerformClick has no effect while the form is disabled, so the test waits until it is
        ' enabled again.
        Assert.True(WaitFor(Function() mForm.Enabled))
        mForm.cmdExec.PerformClick()
        Assert.Equal("暫停", mForm.cmdExec.Text)
        Assert.False(mForm.cmdResend.Visible)
        Assert.Equal("開始轉入街口交易資訊服務", Notice())
        ' Once resumed, the TX9 file left over from the pause is imported.
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "1"))
    End Sub

    <Fact>
    Public Sub UploadTimePacksYesterdaysRowsPerMerchantAndUploadsThem()
        Directory.CreateDirectory(Path.Combine(mServer.Root, "jkos"))
        ThreeTransactions(mYesterday)
        Txn(mToday, "M001", "TX4", 20)
        Start("FTPHost=" & mServer.Host, "FTPUser=" & FtpServer.User, "FTPPassword=" & FtpServer.Password, "UploadDir=jkos")
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "4"))
        ' The tick at UploadTime keeps its thread until the minute ends: it runs on its own one.
        mForm.Timer1.Enabled = False
        ' Near the end of a minute it sleeps into the next one, so the HH:mm written below still
        ' matches when the tick runs; at second 57 it sleeps (61 - 57) * 1000 = 4000 ms.
        If Now.Second > 55 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
        putIni("PARAM", "UploadTime", Format(Now, "HH:mm"))
        Dim tick = GetType(fmMainBak).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        mTick = New Threading.Thread(Sub() tick.Invoke(mForm, {Nothing, EventArgs.Empty})) With {.IsBackground = True}
        mTick.Start()
        Dim logDir = Path.Combine(App.Path, "Log")
        ' Two files, one for each merchant; today's TX4 is not packed.
        Assert.True(WaitFor(Function() Directory.GetFiles(logDir).Length = 2))
        ' An empty FtpDir shows that the uploaded files were moved out of it.
        Assert.Empty(Directory.GetFiles(Path.Combine(App.Path, "FtpDir")))
        Dim lines = File.ReadAllLines(Path.Combine(mServer.Root, "jkos", PackFile("M001")))
        ' M001's file holds a header, its two detail lines (TX1 and TX2) and a trailer.
        Assert.Equal(4, lines.Length)
        Assert.All(lines, Sub(l) Assert.Equal(348, l.Length))
        Assert.Matches("^H" & mToday & "\d{4} +$", lines(0))
        ' The record type and source name are padded to 21 characters, followed by the operating
        ' date twice, the time and the merchant.
        Assert.StartsWith("IJKOS                " & mYesterday & mYesterday & "093015M001", lines(1))
        Assert.Contains("000000800000000080000000000000 ", lines.Single(Function(l) l.Contains("TX2")))
        ' The trailer carries the detail count, 2, as eight digits.
        Assert.StartsWith("T00000002 ", lines(3))
        Assert.Equal(File.ReadAllText(Path.Combine(logDir, PackFile("M002"))), File.ReadAllText(Path.Combine(mServer.Root, "jkos", PackFile("M002"))))
        ' Only the rows that were packed get SEND and their file name; TX4 stays unsent.
        Assert.Equal({"M001 TX1 SEND " & PackFile("M001"), "M001 TX2 SEND " & PackFile("M001"), "M002 TX3 SEND " & PackFile("M002"), "M001 TX4"}, Rows().OrderBy(Function(r) r.Substring(5)))

        ' A resend the same day uploads files of the same names again, and moves them to Log too.
        Txn(mYesterday, "M001", "TX5", 5)
        Txn(mYesterday, "M002", "TX6", 6)
        ' Waits for TX5 and TX6 to be imported as rows 5 and 6 before pausing.
        Assert.True(WaitFor(Function() Rows().Length = 6))
        mForm.cmdExec.PerformClick()
        Notice()
        ' Arms the answer before the click, because resend shows a modal frmMsg that blocks this
        ' thread until it is closed.
        UiDriver.Answer(Of frmMsg)(Sub(f) f.cmdOK.PerformClick())
        mForm.cmdResend.PerformClick()
        Assert.Empty(Directory.GetFiles(Path.Combine(App.Path, "FtpDir")))
        ' Still two files: the resend writes the same names again, replacing the earlier ones.
        Assert.Equal(2, Directory.GetFiles(logDir).Length)
        Assert.Contains("TX5", File.ReadAllText(Path.Combine(mServer.Root, "jkos", PackFile("M001"))))
        Assert.Equal(File.ReadAllText(Path.Combine(logDir, PackFile("M002"))), File.ReadAllText(Path.Combine(mServer.Root, "jkos", PackFile("M002"))))
    End Sub

    <Fact>
    Public Sub ResendPacksEveryUnsentRowAndKeepsFilesWithoutFtpHost()
        ' The oldest row is dated three days back; no FTPHost is set, so the packed files stay in
        ' FtpDir.
        ThreeTransactions(Format(Now.AddDays(-3), "yyyyMMdd"))
        Txn(mToday, "M002", "TX4", 20)
        Start()
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "4"))
        mForm.cmdExec.PerformClick()
        Notice()
        Dim shown = ""
        UiDriver.Answer(Of frmMsg)(Sub(f)
                                       shown = f.lblMsg.Text
                                       f.cmdOK.PerformClick()
                                   End Sub)
        mForm.cmdResend.PerformClick()
        Assert.Equal("補傳工作完成", shown)
        Dim ftpDir = Path.Combine(App.Path, "FtpDir")
        Assert.Equal({PackFile("M001"), PackFile("M002")}, Directory.GetFiles(ftpDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
        ' Each detail line carries yesterday as its operating date, whatever the row's own.
        Dim lines = File.ReadAllLines(Path.Combine(ftpDir, PackFile("M001")))
        ' After the 21-character prefix come 16 characters: yesterday's date, then the row's own
        ' date, here three days back.
        Assert.Equal(mYesterday & Format(Now.AddDays(-3), "yyyyMMdd"), lines.Single(Function(l) l.Contains("TX1")).Substring(21, 16))
        Assert.Equal({"M001 TX1 SEND " & PackFile("M001"), "M001 TX2 SEND " & PackFile("M001"), "M002 TX3 SEND " & PackFile("M002"), "M002 TX4"}, Rows().OrderBy(Function(r) r.Substring(5)))

        ' A second resend the same day, before those files are uploaded: the merchant's file keeps
        ' its earlier rows along with the new one.
        mForm.cmdExec.PerformClick()
        Notice()
        Txn(mYesterday, "M001", "TX5", 5)
        Assert.True(WaitFor(Function() mForm.txtCount.Text = "5"))
        mForm.cmdExec.PerformClick()
        Notice()
        UiDriver.Answer(Of frmMsg)(Sub(f) f.cmdOK.PerformClick())
        mForm.cmdResend.PerformClick()
        lines = File.ReadAllLines(Path.Combine(ftpDir, PackFile("M001")))
        ' The filter keeps the listed order, so the result matches only if all three transactions
        ' are in the file.
        Assert.Equal({"TX1", "TX2", "TX5"}, {"TX1", "TX2", "TX5"}.Where(Function(t) lines.Any(Function(l) l.Contains(t))))
        ' The trailer now counts three detail lines.
        Assert.StartsWith("T00000003 ", lines.Last())
        Assert.Equal({"M001 TX1 SEND " & PackFile("M001"), "M001 TX2 SEND " & PackFile("M001"), "M002 TX3 SEND " & PackFile("M002"), "M002 TX4", "M001 TX5 SEND " & PackFile("M001")}, Rows().OrderBy(Function(r) r.Substring(5)))
    End Sub
End Class
