''' <summary>
''' Starts the stubs/WebApi server (built beside the tests through the project reference) on a free
''' 127.0.0.1 port, serving a copy of its sample data, and stops it by its process id.
''' </summary>
Public Class WebApiFixture
    Implements IDisposable

    Private ReadOnly _process As Process

    Public ReadOnly Property Port As Integer
    ''' <summary>The served folder; order files written here are served at once.</summary>
    Public ReadOnly Property DataFolder As String

    ''' <summary>http://127.0.0.1:port/</summary>
    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    Public Sub New()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        DataFolder = Path.Combine(Path.GetTempPath(), "autowb-webapi-" & Guid.NewGuid().ToString("N"))
        For Each file In Directory.GetFiles(Path.Combine(bin, "data"), "*", SearchOption.AllDirectories)
            Dim target As String = DataFolder & file.Substring(Path.Combine(bin, "data").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            System.IO.File.Copy(file, target)
        Next

        Port = FreePort()

        Dim args As String = Port & " """ & DataFolder & """"
        Dim exe As String = Path.Combine(bin, "WebApi.exe")
        Dim info As ProcessStartInfo
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            info = New ProcessStartInfo("mono", """" & exe & """ " & args)
        Else
            info = New ProcessStartInfo(exe, args)
        End If
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _process = Process.Start(info)
        AddHandler _process.OutputDataReceived, Sub(s, e) Return
        _process.BeginOutputReadLine()

        If WaitForListener(Port) Then Return
        Dispose()
        Throw New InvalidOperationException("WebApi did not start on port " & Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then
            _process.Kill()
            _process.WaitForExit(5000)
        End If
        If Directory.Exists(DataFolder) Then Directory.Delete(DataFolder, True)
    End Sub
End Class

''' <summary>
''' Test classes that use the Nidin settings (gINIFile, the Fits\Nidin registry keys) join this
''' collection, so that they do not run at the same time.
''' </summary>
<CollectionDefinition("Nidin")>
Public Class NidinCollection
End Class
