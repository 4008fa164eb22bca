Public Class LogTests
    <Fact>
    Public Sub WriteLogAppendsTimestampedLines()
        Dim file = Path.Combine(Path.GetTempPath(), "autowb-log-" & Guid.NewGuid().ToString("N") & ".LOG")
        WriteLog("first", file)
        WriteLog("", file)
        WriteLog("second", file)
        Dim lines = System.IO.File.ReadAllLines(file, System.Text.Encoding.Default)
        Assert.Equal(2, lines.Length)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d => first$", lines(0))
        Assert.EndsWith(" => second", lines(1))
        System.IO.File.Delete(file)
    End Sub
End Class
