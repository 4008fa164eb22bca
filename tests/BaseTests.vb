''' <summary>
''' The helper modules' functions the jobs rest on (bmBase): text and byte cuts, colours, dates,
''' the socket command exchange and starting a document.
''' </summary>
Public Class BaseTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets its own temporary folder, named with a fresh GUID. The constructor
    ''' creates it and Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "autowb-base-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(mDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the note file written by the StartDoc test.
        Directory.Delete(mDir, True)
    End Sub

    <Fact>
    Public Sub TextAndBytesAreCutAtWholeCharacters()
        Dim lsText As String = "AB"
        ' StrToHex is expected to give each character as a space-led VB hex literal, so "AB"
        ' (0x41, 0x42) becomes " &H41 &H42". The next assertion checks that the argument is left
        ' unchanged.
        Assert.Equal(" &H41 &H42", StrToHex(lsText))
        Assert.Equal("AB", lsText)
        ' A field running past the end of the text gives what is there.
        Assert.Equal("DE", CutField("ABCDE", 4, 5))
        Dim line1 As String = "", line2 As String = ""
        ' The cut point is the byte count of the first two characters in the default encoding.
        ' SplitFS must therefore cut by bytes and still keep the multi-byte third character whole
        ' in line2.
        SplitFS("中文字", Text.Encoding.Default.GetByteCount("中文"), line1, line2)
        Assert.Equal({"中文", "字"}, {line1, line2})
        ' Round trip: whatever IDCryptB produces, DecryptPWD must give back the original text.
        Assert.Equal("pass123", DecryptPWD(IDCryptB("pass123")))
    End Sub

    <Fact>
    Public Sub ColoursAndDatesTakeTheirFullForms()
        ' A VB6 colour literal &H00BBGGRR holds blue, green and red from the high byte down. So
        ' &H00FF8040 means red &H40, green &H80 and blue &HFF, with alpha 255.
        Dim expected As Integer = Drawing.Color.FromArgb(255, &H40, &H80, &HFF).ToArgb()
        Assert.Equal(expected, ColorFromVB6("&H00FF8040").ToArgb())
        Assert.Equal(expected, TransLateColor("&H00FF8040", Drawing.Color.White).ToArgb())
        Assert.Equal(expected, TranlateColor("&H00FF8040", Drawing.Color.White, True).ToArgb())
        ' gQuotDateChar is shared global state read by QuotDate. It is saved here and restored in
        ' Finally so other tests see the old value.
        Dim lsOld As String = gQuotDateChar
        Try
            gQuotDateChar = "TO_DATE"
            ' With the TO_DATE prefix, QuotDate is expected to emit an Oracle-style call with a
            ' 24-hour format mask.
            Assert.Equal("TO_DATE('2026/12/15 13:45:30','yyyy/mm/dd hh24:mi:ss')", QuotDate(New Date(2026, 12, 15, 13, 45, 30)))
        Finally
            gQuotDateChar = lsOld
        End Try
    End Sub

    <Fact>
    Public Sub SocketCommandIsFramedByEtxAndAFailedReplyIsFalse()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim received As New List(Of String)
        ' The peer reads one command up to its ETX, then answers with OK and ETX, or closes.
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                ' Three connections are served in order. The first is answered with OK and ETX
                ' (Chr(3)); the other two are closed with no reply.
                For Each reply In {"OK" & Chr(3), "", ""}
                    Using peer = listener.AcceptTcpClient(), s = peer.GetStream()
                        Dim msg As New List(Of Byte)
                        Dim b As Integer = s.ReadByte()
                        While b <> -1 AndAlso b <> 3
                            msg.Add(CByte(b))
                            b = s.ReadByte()
                        End While
                        ' Each message is stored with the way it ended, so the last assertion
                        ' proves the client sent ETX rather than just closing the socket.
                        received.Add(Text.Encoding.ASCII.GetString(msg.ToArray()) & If(b = 3, "<ETX>", "<EOF>"))
                        If reply <> "" Then s.Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                    End Using
                Next
            End Sub)
        Try
            Dim lsReply As String = ""
            Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                Dim ns = c.GetStream()
                ' The reply is expected to come back without its ETX.
                Assert.True(SockSendRecv(ns, "HELLO", lsReply, "N", 5))
                Assert.Equal("OK", lsReply)
            End Using
            Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                Dim ns = c.GetStream()
                Assert.True(SockSendData(ns, "PING"))
            End Using
            Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                Dim ns = c.GetStream()
                ' The third peer closes without answering, so SockSendRecv must return False.
                Assert.False(SockSendRecv(ns, "BYE", lsReply, "N", 5))
            End Using
            ' Waiting for the server task ensures all three messages are recorded before received
            ' is compared.
            Assert.True(server.Wait(10000))
            Assert.Equal({"HELLO<ETX>", "PING<ETX>", "BYE<ETX>"}, received)
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StartDocStartsAProgramOnAFilePath()
        Dim lsFile As String = Path.Combine(mDir, "note.txt")
        File.WriteAllText(lsFile, "note")
        ' MainFormHost puts the Notepad stand-in on PATH; a failed start shows its error in a
        ' message box, closed while StartDoc runs so the test goes on.
        Assert.True(Directory.Exists(MainFormHost.ProgramFolder))
        Using tm As New Windows.Forms.Timer With {.Interval = 50}
            ' The timer ticks on the UI thread and closes any modal form, so a failed start cannot
            ' keep StartDoc waiting.
            AddHandler tm.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(f) f.Modal AndAlso Not f.InvokeRequired)?.Close()
            tm.Start()
            StartDoc("Notepad.Exe """ & lsFile.Replace("/", "\") & """")
        End Using
        Assert.True(MainFormHost.ViewerShown(lsFile))
    End Sub
End Class
