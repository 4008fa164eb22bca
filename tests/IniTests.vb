''' <summary>
''' Tests getIni, getIniDef, putIni and LoadRegFile on files in a fresh temporary folder per test,
''' removed in Dispose. The files are made with Path.Combine but passed through WinName with
''' backslashes and altered case, so lookups must resolve such names. Section and key names are
''' matched without regard to case.
''' </summary>
Public Class IniTests
    Implements IDisposable
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "autowb-ini-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(mDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    ' The program names its ini with backslashes and any letter case.
    Private Function WinName(psName As String) As String
        Return mDir & "\" & psName
    End Function

    <Fact>
    Public Sub GetIniReadsSectionsAndKeysIgnoringCase()
        File.WriteAllText(Path.Combine(mDir, "AutoWB.ini"),
            "[PARAM]" & vbCrLf & "GCNT = Database=pos.db " & vbCrLf & "Title=""外送 平台""" & vbCrLf & "Blank=" & vbCrLf &
            "[Nidin]" & vbCrLf & "WebUrl=http://127.0.0.1:8080/" & vbCrLf)
        Dim ini = WinName("autowb.INI")
        ' Spaces around the key and value are trimmed, and the = inside the value is kept.
        Assert.Equal("Database=pos.db", getIni(ini, "param", "gcnt"))
        ' Surrounding double quotes are removed from the value.
        Assert.Equal("外送 平台", getIni(ini, "Param", "TITLE"))
        Assert.Equal("http://127.0.0.1:8080/", getIni(ini, "NIDIN", "weburl"))
        ' A key that exists only in another section reads as empty.
        Assert.Equal("", getIni(ini, "Nidin", "GCNT"))
        Assert.Equal("", getIni(WinName("none.ini"), "PARAM", "GCNT"))
        ' getIniDef gives the default for a missing key and for a blank one.
        Assert.Equal("60", getIniDef(ini, "PARAM", "CycleTime", "60"))
        Assert.Equal("x", getIniDef(ini, "PARAM", "Blank", "x"))
        Assert.Equal("Database=pos.db", getIniDef(ini, "PARAM", "GCNT", "x"))
    End Sub

    <Fact>
    Public Sub PutIniCreatesAndReplaces()
        Dim ini = WinName("New.ini")
        putIni(ini, "PARAM", "GCNT", "Database=a.db")
        putIni(ini, "Nidin", "Account", "shop1")
        putIni(ini, "PARAM", "CycleTime", "30")
        putIni(ini, "param", "gcnt", "Database=b.db")
        ' A replaced key keeps its place and spelling. A new key goes to the end of its section,
        ' and a new section is appended at the end.
        Assert.Equal({"[PARAM]", "GCNT=Database=b.db", "CycleTime=30", "[Nidin]", "Account=shop1"},
                     File.ReadAllLines(Path.Combine(mDir, "New.ini")))
        Assert.Equal("shop1", getIni(ini, "Nidin", "Account"))
    End Sub

    <Fact>
    Public Sub GetIniCutsLongValueToTheBuffer()
        putIni(WinName("Long.ini"), "PARAM", "Remark", New String("a"c, 1500))
        ' A 1500-character value is read back at 1023 characters.
        Assert.Equal(1023, getIni(WinName("Long.ini"), "PARAM", "Remark").Length)
    End Sub

    <Fact>
    Public Sub LoadRegFileImportsThreeAndFourFieldLines()
        ' The value keeps everything after the third comma, so it is 9600,n,8,1. The three-field
        ' line sets an empty value.
        File.WriteAllText(Path.Combine(mDir, "reg.txt"), "AP7,IniTests,Port,9600,n,8,1" & vbCrLf & "AP7,IniTests,Blank" & vbCrLf)
        Try
            Assert.True(LoadRegFile(WinName("reg.txt")))
            Assert.Equal("", GetSetting("AP7", "IniTests", "Blank", "x"))
            Assert.Equal("9600,n,8,1", GetSetting("AP7", "IniTests", "Port"))
        Finally
            ' Removes the whole AP7 settings group even when an assertion fails.
            DeleteSetting("AP7")
        End Try
    End Sub
End Class
