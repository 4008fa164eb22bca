''' <summary>
''' A temporary folder holding fresh copies of the empty databases the build puts beside the tests
''' (pos.db and JKOS_Empty.mdb), removed on Dispose.
''' </summary>
Public Class DatabaseFiles
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "autowb-db-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' Copies the built empty database to the folder under the given name and returns its path.
    ''' </summary>
    Public Function Copy(ByVal psBuilt As String, ByVal psName As String) As String
        Dim lsPath As String = Path.Combine(Folder, psName)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, psBuilt), lsPath)
        Return lsPath
    End Function

    ''' <summary>
    ''' The connection string of a fresh copy of pos.db, as AutoWB.ini's GCNT names the POS database.
    ''' </summary>
    Public Function PosConnectionString(Optional ByVal psName As String = "pos.db") As String
        Return "Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=" & Copy("pos.db", psName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
