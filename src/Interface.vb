''' <summary>
''' Declares the shared enums and the two data-access contracts. IConnection.Execute runs SQL and
''' returns an IRecordSetBase, a cursor that moves over result rows, reads fields by index or name,
''' reports field types and writes the rows to delimited files.
''' </summary>
Public Enum FormMode
    AddNew
    Update
    Delete
    Browse
    Print
    Init
End Enum

Public Enum FitsDataType
    Text
    Numeric
    DateTime
    Unknown
End Enum

''' <summary>
''' Values are fixed explicitly, and Unknow = 0 is also what an unassigned DBType variable holds.
''' </summary>
Public Enum DBType
    MSSQL = 1
    Access = 2
    Postgres = 3
    SQLite = 4
    Oracle = 5
    Unknow = 0
End Enum

Public Interface IRecordSetBase

    ReadOnly Property Item(ByVal Index As Integer) As String
    ReadOnly Property Item(ByVal FieldName As String) As String
    ''' <summary>
    ''' Because this is the Default member, rs(i) returns a field name, not a value; values need an
    ''' explicit Item call.
    ''' </summary>
    Default ReadOnly Property FieldName(ByVal Index As Integer) As String

    ReadOnly Property EOF() As Boolean
    Function MoveNext() As Boolean
    Function MovePrevious() As Boolean
    Function MoveLast() As Boolean
    Function MoveFirst() As Boolean

    ReadOnly Property FieldCount() As Integer
    ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType
    ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer
    ReadOnly Property IsNull() As Boolean

    ''' <summary>
    ''' By default the output is quoted, comma-separated and overwrites the file; the second
    ''' overload also lets the caller choose the text encoding.
    ''' </summary>
    Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", _
                         Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional ByVal psTableName As String = "", _
                         Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String
    Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean
End Interface

Public Interface IConnection
    ''' <summary>
    ''' Both arguments are optional, and piRecAffected is ByRef so that the implementation can hand
    ''' a count back to the caller.
    ''' </summary>
    Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase
End Interface
