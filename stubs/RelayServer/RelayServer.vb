' Stands in for the relay server that RMDB (src/RMDB.vb) sends its SQL to, which can't be had here.
' It runs every statement on an SQLite file through Mono.Data.Sqlite, on one connection kept open,
' so last_insert_rowid() after an insert gives that row's rno.
'
' Start:  mono RelayServer.exe [port=9100] [password=relay] [database=pos.db] [cmdlens=6]
' A setting left off the command line comes from RelayServer.exe.config (appSettings Port,
' Password, Database, CmdLens). It listens on 127.0.0.1 only, prints "listening on <port>" when
' ready and then one line per request (and one per error). RMDB's connection string for it:
' "host=127.0.0.1;Port=9100;Password=relay;CmdLens=6" (CmdLens as the server's).
'
' Framing, as RMDB and RMRST read it: one request per TCP connection, each way ended by byte 3,
' UTF-8 text.
' Request: APID (4) + verb (6) + "0" padding up to CmdLens + flag (2) + payload.
' Reply:   the request's APID and command field (4 + CmdLens) + code (2) + count (6) + data.
'          Code "00" is done; any other code has the error message as its data.
'   TCPCNT  with APID APHQ, payload the password; data: version (4) + "Y" (UTF-8) + the APID the
'           later requests carry (4) + the database type SQLITE. A wrong password gets code 01.
'   Select  data: field names ; "DBType_" + N, D or T per field ; "RECORD_" + row count ; one
'           segment per row. Names, types and values are tab-separated; count the rows.
'   Server  a statement without rows; count the rows it changed.
'   EXISTS  payload table[,field[,value]]; count 1 when the table (and its field) is there, or
'           with a value the number of rows whose field equals it.
'   GETNUM  payload code|noby; takes the next number of xxno (NoCode, NoBy, NoNext), a new code
'           starting at 1; data "next|" + noby + the number as -000 (0000 from 1000 on).
' Requests with an APID no login gave get code 02.
Module RelayServer
    Private Const ENDCHAR As Byte = 3
    Private Const VERSION As String = "1.00"
    Private mPassword As String = ""
    Private mCmdLens As Integer = 6
    Private mDb As SqliteConnection
    Private mApids As New HashSet(Of String)

    Sub Main(ByVal args() As String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each key As String In ConfigurationManager.AppSettings.AllKeys
            settings(key) = ConfigurationManager.AppSettings(key)
        Next
        For Each arg As String In args
            Dim i As Integer = arg.IndexOf("="c)
            If i > 0 Then settings(arg.Substring(0, i).Trim()) = arg.Substring(i + 1)
        Next
        Dim value As String = ""
        If settings.TryGetValue("Password", value) Then mPassword = value
        If settings.TryGetValue("CmdLens", value) Then mCmdLens = Math.Max(6, CInt(Val(value)))
        If Not settings.TryGetValue("Database", value) Then value = "pos.db"
        mDb = New SqliteConnection("Data Source=" & Path.GetFullPath(value) & ";Version=3")
        mDb.Open()
        If Not settings.TryGetValue("Port", value) Then value = "9100"
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(value))
        listener.Start()
        Console.WriteLine("listening on " & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client.GetStream())
                Catch ex As IOException
                    Console.WriteLine("client lost: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal ns As NetworkStream)
        Dim request As New MemoryStream
        Dim buffer(4095) As Byte
        Do
            Dim read As Integer = ns.Read(buffer, 0, buffer.Length)
            If read <= 0 Then Exit Sub
            Dim last As Integer = Array.IndexOf(buffer, ENDCHAR, 0, read)
            request.Write(buffer, 0, If(last < 0, read, last))
            If last >= 0 Then Exit Do
        Loop
        Dim reply() As Byte = Encoding.UTF8.GetBytes(Answer(Encoding.UTF8.GetString(request.ToArray())))
        ns.Write(reply, 0, reply.Length)
        ns.WriteByte(ENDCHAR)
    End Sub

    Private Function Answer(ByVal psRequest As String) As String
        Dim head As String = psRequest.PadRight(4 + mCmdLens).Substring(0, 4 + mCmdLens)
        Dim apid As String = head.Substring(0, 4)
        Dim verb As String = head.Substring(4, 6)
        Dim payload As String = If(psRequest.Length > head.Length + 2, psRequest.Substring(head.Length + 2), "")
        Console.WriteLine(apid & " " & verb & " " & Left(payload, 160))
        Dim code As String = "00"
        Dim count As Integer = 0
        Dim data As String = ""
        Try
            If verb = "TCPCNT" Then
                If apid <> "APHQ" OrElse payload <> mPassword Then
                    code = "01"
                    data = "login refused"
                Else
                    Dim newApid As String = "R" & (mApids.Count Mod 999 + 1).ToString("000")
                    mApids.Add(newApid)
                    data = VERSION & "Y" & newApid & "SQLITE"
                End If
            ElseIf Not mApids.Contains(apid) Then
                code = "02"
                data = "not logged in: APID " & apid
            ElseIf verb = "Select" Then
                data = RunSelect(payload, count)
            ElseIf verb = "Server" Then
                Using cmd As New SqliteCommand(payload, mDb)
                    count = cmd.ExecuteNonQuery()
                End Using
            ElseIf verb = "EXISTS" Then
                count = Exists(payload.Split(New Char() {","c}, 3))
            ElseIf verb = "GETNUM" Then
                data = NextNumber(payload & "|")
                count = 1
            Else
                code = "02"
                data = "unknown command " & verb
            End If
        Catch ex As Exception
            code = "99"
            count = 0
            data = ex.Message
        End Try
        If code <> "00" Then Console.WriteLine(code & " " & data)
        Return head & code & count.ToString("000000") & data
    End Function

    Private Function RunSelect(ByVal psSQL As String, ByRef piCount As Integer) As String
        Dim rows As New List(Of String)
        Using cmd As New SqliteCommand(psSQL, mDb), rd As SqliteDataReader = cmd.ExecuteReader()
            Dim names(rd.FieldCount - 1) As String
            Dim types(rd.FieldCount - 1) As String
            For i As Integer = 0 To rd.FieldCount - 1
                names(i) = rd.GetName(i)
                ' An expression has no declared type; the type of its value stands for it.
                Dim declared As String = rd.GetDataTypeName(i).ToUpperInvariant()
                If declared = "" Then declared = rd.GetFieldType(i).Name.ToUpperInvariant()
                If declared.Contains("DATE") OrElse declared.Contains("TIME") Then
                    types(i) = "D"
                ElseIf {"INT", "REAL", "NUM", "DEC", "FLOA", "DOUB", "MONEY"}.Any(Function(s) declared.Contains(s)) Then
                    types(i) = "N"
                Else
                    types(i) = "T"
                End If
            Next
            rows.Add(String.Join(vbTab, names))
            rows.Add("DBType_" & String.Join(vbTab, types))
            rows.Add("")
            While rd.Read()
                Dim values(rd.FieldCount - 1) As String
                For i As Integer = 0 To rd.FieldCount - 1
                    values(i) = ValueText(rd, i)
                Next
                rows.Add(String.Join(vbTab, values))
            End While
        End Using
        piCount = rows.Count - 3
        rows(2) = "RECORD_" & piCount
        Return String.Join(";", rows)
    End Function

    ' Dates go out as yyyy/MM/dd HH:mm:ss (the date alone at midnight), numbers in invariant form,
    ' nulls as "". A date column holding text that is no date gives the text.
    Private Function ValueText(ByVal rd As SqliteDataReader, ByVal i As Integer) As String
        If rd.IsDBNull(i) Then Return ""
        Dim value As Object
        Try
            value = rd.GetValue(i)
        Catch ex As FormatException
            Return rd.GetString(i)
        End Try
        If TypeOf value Is DateTime Then
            Dim d As DateTime = CType(value, DateTime)
            Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss"), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Function Exists(ByVal parts() As String) As Integer
        Dim table As String = parts(0).Trim()
        If Scalar("SELECT count(*) FROM sqlite_master WHERE type IN ('table', 'view') AND name = @p0 COLLATE NOCASE", table) = 0 Then Return 0
        If parts.Length = 1 Then Return 1
        Dim field As String = parts(1).Trim()
        If Scalar("SELECT count(*) FROM pragma_table_info(@p0) WHERE name = @p1 COLLATE NOCASE", table, field) = 0 Then Return 0
        If parts.Length = 2 Then Return 1
        Return Scalar("SELECT count(*) FROM " & Quoted(table) & " WHERE " & Quoted(field) & " = @p0", parts(2))
    End Function

    Private Function NextNumber(ByVal psPayload As String) As String
        Dim parts() As String = psPayload.Split("|"c)
        Dim nextNo As Long
        Using tx As SqliteTransaction = mDb.BeginTransaction()
            Dim noNext As Object = Command("SELECT NoNext FROM xxno WHERE NoCode = @p0 AND NoBy = @p1", parts(0), parts(1)).ExecuteScalar()
            If noNext Is Nothing OrElse IsDBNull(noNext) Then
                nextNo = 1
                Command("INSERT INTO xxno (NoCode, NoBy, NoNext) VALUES (@p0, @p1, 2)", parts(0), parts(1)).ExecuteNonQuery()
            Else
                nextNo = Convert.ToInt64(noNext)
                Command("UPDATE xxno SET NoNext = NoNext + 1 WHERE NoCode = @p0 AND NoBy = @p1", parts(0), parts(1)).ExecuteNonQuery()
            End If
            tx.Commit()
        End Using
        Return nextNo & "|" & parts(1) & nextNo.ToString(If(nextNo > 999, "0000", "-000"))
    End Function

    Private Function Command(ByVal psSQL As String, ByVal ParamArray values() As String) As SqliteCommand
        Dim cmd As New SqliteCommand(psSQL, mDb)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    Private Function Scalar(ByVal psSQL As String, ByVal ParamArray values() As String) As Integer
        Using cmd As SqliteCommand = Command(psSQL, values)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function Quoted(ByVal psName As String) As String
        Return """" & psName.Replace("""", """""") & """"
    End Function
End Module
