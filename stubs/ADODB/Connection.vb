' Stands in for ADO's Connection (ADODB.Connection). Every connection goes to an SQLite file through
' Mono.Data.Sqlite: the file is the connection string's Database= (ODBC style, e.g.
' Provider=MSDASQL;Driver={SQLite3 ODBC Driver};Database=pos.db) or Data Source= (OLE DB style, e.g.
' the Jet strings); a relative name is taken from the current folder. For the Jet provider the file
' must exist, and Jet's Now() is supplied as an SQL function.

Public Class Connection
    Private mCnt As SqliteConnection = Nothing
    Private Shared mbJetNow As Boolean = False

    Public Property ConnectionString As String = ""
    Public Property ConnectionTimeout As Integer = 15
    Public Property CommandTimeout As Integer = 30
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

    ''' <summary>
    ''' The provider the connection string names; MSDASQL (ODBC) when it names none, as in ADO.
    ''' </summary>
    Public ReadOnly Property Provider As String
        Get
            Dim lsProvider As String = Setting("Provider")
            If lsProvider = "" Then lsProvider = "MSDASQL"
            Return lsProvider
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            If mCnt Is Nothing Then Return ObjectStateEnum.adStateClosed
            Return ObjectStateEnum.adStateOpen
        End Get
    End Property

    Public Sub Open(Optional ByVal ConnectionString As String = "")
        If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
        If mCnt IsNot Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        Dim lsFile As String = Setting("Database")
        If lsFile = "" Then lsFile = Setting("Data Source")
        If lsFile = "" Then Throw New ArgumentException("The connection string names no database file: " & Me.ConnectionString)
        lsFile = IO.Path.GetFullPath(lsFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Dim lbJet As Boolean = Provider.StartsWith("Microsoft.Jet", StringComparison.OrdinalIgnoreCase)
        If lbJet AndAlso Not mbJetNow Then
            SqliteFunction.RegisterFunction(GetType(JetNow))
            mbJetNow = True
        End If
        Dim lCnt As New SqliteConnection("Data Source=" & lsFile & If(lbJet, ";FailIfMissing=True", ""))
        lCnt.Open()
        mCnt = lCnt
    End Sub

    Public Sub Close()
        If mCnt Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        mCnt.Dispose()
        mCnt = Nothing
    End Sub

    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Integer = 0,
                            Optional ByVal Options As Integer = -1) As Recordset
        Dim lRS As New Recordset
        RecordsAffected = lRS.Load(Me, CommandText, Nothing, CommandTimeout)
        Return lRS
    End Function

    Public Function BeginTrans() As Integer
        Execute("BEGIN")
        Return 1
    End Function

    Public Sub CommitTrans()
        Execute("COMMIT")
    End Sub

    Public Sub RollbackTrans()
        Execute("ROLLBACK")
    End Sub

    ''' <summary>
    ''' adSchemaTables: one row per table or view, with ADO's first columns TABLE_CATALOG,
    ''' TABLE_SCHEMA, TABLE_NAME and TABLE_TYPE (TABLE, VIEW, or SYSTEM TABLE for SQLite's own).
    ''' </summary>
    Public Function OpenSchema(ByVal Schema As SchemaEnum) As Recordset
        If Schema <> SchemaEnum.adSchemaTables Then Throw New NotSupportedException("OpenSchema " & Schema)
        Return Execute("select null as TABLE_CATALOG, null as TABLE_SCHEMA, name as TABLE_NAME," &
                       " case when name like 'sqlite!_%' escape '!' then 'SYSTEM TABLE'" &
                       " when type = 'view' then 'VIEW' else 'TABLE' end as TABLE_TYPE" &
                       " from sqlite_master where type in ('table', 'view') order by name")
    End Function

    Friend Function NewCommand(ByVal psSQL As String, ByVal piTimeout As Integer) As SqliteCommand
        If mCnt Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        Dim lCmd As SqliteCommand = mCnt.CreateCommand()
        lCmd.CommandText = psSQL
        If piTimeout > 0 Then lCmd.CommandTimeout = piTimeout
        Return lCmd
    End Function

    ''' <summary>
    ''' One key's value from the connection string (keys ignore case, braces around a value are
    ''' dropped), or "".
    ''' </summary>
    Private Function Setting(ByVal psKey As String) As String
        For Each lsPart As String In Me.ConnectionString.Split(";"c)
            Dim liEq As Integer = lsPart.IndexOf("="c)
            If liEq < 0 Then Continue For
            If String.Equals(lsPart.Substring(0, liEq).Trim(), psKey, StringComparison.OrdinalIgnoreCase) Then
                Return lsPart.Substring(liEq + 1).Trim().TrimStart("{"c).TrimEnd("}"c)
            End If
        Next
        Return ""
    End Function
End Class

''' <summary>
''' Jet's Now(): the local date and time.
''' </summary>
<SqliteFunction(Name:="now", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class JetNow
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class
