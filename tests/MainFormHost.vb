Imports System.Reflection
Imports System.Windows.Forms
Imports Mono.Data.Sqlite

''' <summary>
''' Runs fmMain in the test process as the program runs it: AutoWB.ini in the program folder
''' (Application.StartupPath, where initForm reads it), GCNT on a fresh copy of pos.db, the order
''' hub and Nidin on the web stand-in, and the dialogs the window opens answered from a queue.
''' </summary>
Public Class MainFormHost
    Implements IDisposable

    Public Shared ReadOnly ProgramFolder As String = Application.StartupPath
    Public Shared ReadOnly IniFile As String = Path.Combine(ProgramFolder, "AutoWB.ini")
    Public Shared ReadOnly LogFile As String = Path.Combine(ProgramFolder, "AutoWB.LOG")
    Public Shared ReadOnly ErrFile As String = Path.Combine(ProgramFolder, "AutoWB.ERR")

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autowb-main-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DbFile As String = Path.Combine(Folder, "pos.db")
    Public Form As fmMain
    ''' <summary>The text of every dialog seen, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly _answers As New Queue(Of String)
    Private _timer As Timer

    ''' <summary>
    ''' psSettings: "Key=Value" lines that replace or add keys of the shipped [PARAM] section.
    ''' </summary>
    Shared Sub New()
        ' The Windows programs the window starts are found on PATH, as the start command sets it.
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "bin"))
        If Not Environment.GetEnvironmentVariable("PATH").Contains(stubs) Then
            Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        End If
    End Sub

    Sub New(web As WebApiFixture, ParamArray psSettings() As String)
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pos.db"), DbFile)
        Dim lines As New List(Of String)(File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoWB.ini")))
        Dim settings As New List(Of String)(psSettings)
        If Not settings.Exists(Function(x) x.StartsWith("GCNT=")) Then settings.Add("GCNT=Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=" & DbFile)
        If web IsNot Nothing Then settings.Add("WebURL=" & web.Url)
        For Each setting In settings
            Dim key As String = setting.Split("="c)(0) & "="
            Dim i As Integer = lines.FindIndex(Function(l) l.StartsWith(key, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then lines(i) = setting Else lines.Insert(1, setting)
        Next
        If web IsNot Nothing Then
            Dim i As Integer = lines.FindIndex(Function(l) l.StartsWith("WebUrl=http://127.0.0.1:8080/nidin/"))
            lines(i) = "WebUrl=" & web.Url & "nidin/"
        End If
        File.WriteAllLines(IniFile, lines)
        For Each f In {LogFile, ErrFile}
            If File.Exists(f) Then File.Delete(f)
        Next
        StartTimer()
        Form = New fmMain()
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The next dialog is answered with the button of this text, with a file name for a file
    ''' dialog, or with "!" stopped by an exception thrown through its caller (where the program
    ''' would end the process right after).
    ''' </summary>
    Public Sub Answer(ParamArray psAnswers() As String)
        For Each a In psAnswers
            _answers.Enqueue(a)
        Next
    End Sub

    Private Sub StartTimer()
        _timer = New Timer With {.Interval = 100}
        AddHandler _timer.Tick, AddressOf _timer_Tick
        _timer.Start()
    End Sub

    Private Sub _timer_Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is Form OrElse f.InvokeRequired OrElse Not f.Visible OrElse f.Modal = False Then Continue For
            ' A dialog still being laid out is answered on a later tick.
            If Not AllControls(f).OfType(Of Button)().Any() Then Continue For
            If f.GetType().Name = "DialogForm" AndAlso Not AllControls(f).OfType(Of ComboBox)().Any(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown) Then Continue For
            Dim text As String = f.Text
            Dim msg As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If msg IsNot Nothing Then text &= "|" & msg.GetValue(f)
            For Each c As Control In AllControls(f)
                If TypeOf c Is Label OrElse TypeOf c Is TextBox Then text &= "|" & c.Text
            Next
            Seen.Add(text)
            Dim answer As String = If(_answers.Count > 0, _answers.Dequeue(), "")
            If answer = "!" Then
                f.Close()
                ' The throw ends this timer under Mono; a new one answers the dialogs after.
                _timer.Stop()
                StartTimer()
                Throw New DialogStop(text)
            End If
            Dim buttons = AllControls(f).OfType(Of Button)().ToList()
            If f.GetType().Name = "DialogForm" Then
                If answer <> "" Then
                    AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = answer
                    buttons.First(Function(b) b.Text = "Open").PerformClick()
                Else
                    buttons.First(Function(b) b.Text = "Cancel").PerformClick()
                End If
            Else
                Dim button = buttons.FirstOrDefault(Function(b) b.Visible AndAlso b.Text.Contains(answer))
                If button Is Nothing OrElse answer = "" Then
                    f.Close()
                Else
                    button.PerformClick()
                End If
            End If
        Next
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>Calls one of fmMain's own (private) handlers or procedures.</summary>
    Public Function [Call](psName As String, ParamArray args() As Object) As Object
        Dim m = GetType(fmMain).GetMethod(psName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If m.GetParameters().Length = 2 AndAlso args.Length = 0 Then args = {Form, EventArgs.Empty}
        Try
            Return m.Invoke(Form, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function Field(psName As String) As Object
        Return GetType(fmMain).GetField(psName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    ''' <summary>The tooltips set on a control (ToolTip instances hook its MouseEnter).</summary>
    Public Shared Function ToolTips(c As Control) As List(Of String)
        Dim events = CType(GetType(System.ComponentModel.Component).GetProperty("Events", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(c), System.ComponentModel.EventHandlerList)
        Dim handlers = events(GetType(Control).GetField("MouseEnterEvent", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing))
        Return handlers.GetInvocationList().Select(Function(d) TryCast(d.Target, ToolTip)).Where(Function(t) t IsNot Nothing).Select(Function(t) t.GetToolTip(c)).ToList()
    End Function

    ''' <summary>The log grid's lines, columns joined by tabs.</summary>
    Public Function GridLines() As List(Of String)
        Dim lines As New List(Of String)
        For r = 1 To Form.fgList.Rows - 1
            lines.Add(Form.fgList.TextMatrix(r, 1) & vbTab & Form.fgList.TextMatrix(r, 2))
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Whether the Notepad stand-in (stubs/bin on PATH) was started on the file within 10 s; the
    ''' viewer found is ended by its process id.
    ''' </summary>
    Public Shared Function ViewerShown(psFile As String) As Boolean
        For i = 1 To 100
            For Each procDir In Directory.GetDirectories("/proc").Where(Function(d) Path.GetFileName(d).All(AddressOf Char.IsDigit))
                Dim args As String = ""
                Try
                    args = File.ReadAllText(Path.Combine(procDir, "cmdline")).Replace(ChrW(0), " ").Replace("\", "/")
                Catch ex As IOException
                End Try
                If args.Contains("Notepad.exe") AndAlso args.Contains(psFile) Then
                    Process.GetProcessById(CInt(Path.GetFileName(procDir))).Kill()
                    Return True
                End If
            Next
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Shared Function LogText() As String
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile, Text.Encoding.Default), "")
    End Function

    ''' <summary>Runs SQL with @p0, @p1, ... on pos.db and gives the rows as column → text.</summary>
    Public Function Rows(psSQL As String, ParamArray args() As Object) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        Using cn As SqliteConnection = OpenDb()
            Using cmd = Command(cn, psSQL, args)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For c = 0 To rd.FieldCount - 1
                            ' Dates are read as the text stored.
                            row(rd.GetName(c)) = If(rd.IsDBNull(c), "", If(rd.GetDataTypeName(c) = "datetime", rd.GetString(c), Convert.ToString(rd.GetValue(c), Globalization.CultureInfo.InvariantCulture)))
                        Next
                        result.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Sub Exec(psSQL As String, ParamArray args() As Object)
        Using cn As SqliteConnection = OpenDb()
            Using cmd = Command(cn, psSQL, args)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function OpenDb() As SqliteConnection
        OpenDb = New SqliteConnection("Data Source=" & DbFile)
        OpenDb.Open()
    End Function

    ''' <summary>The statement with its values as @p0, @p1, ...</summary>
    Private Shared Function Command(cn As SqliteConnection, psSQL As String, args() As Object) As SqliteCommand
        Command = New SqliteCommand(psSQL, cn)
        For i = 0 To args.Length - 1
            Command.Parameters.AddWithValue("@p" & i, args(i))
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        Form.Timer1.Enabled = False
        Form.TimerStart.Enabled = False
        Form.Dispose()
        ' A message box stopped by an exception is left half closed: the thread gets a new one.
        AutoWB.My.MyProject.Forms.frmMsg = Nothing
        If goFC IsNot Nothing Then goFC.Close()
        goFC = Nothing
        gCnt = Nothing
        For Each f In {IniFile, LogFile, ErrFile}
            If File.Exists(f) Then File.Delete(f)
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>Thrown from a dialog to stop the procedure that opened it.</summary>
Public Class DialogStop
    Inherits Exception
    Sub New(psText As String)
        MyBase.New(psText)
    End Sub
End Class
