' Stands in for ADO's Recordset, Fields and Field (ADODB.Recordset, ADODB.Fields, ADODB.Field): the
' rows of one SQL statement read from SQLite into memory (a client-side static cursor). AddNew, or
' setting values on the current row, then Update writes the row into the table the statement reads
' from.

Public Class Recordset
    Private mFields As New Fields
    Private mRows As New List(Of Object())
    Private miPos As Integer = 0
    Private mCnt As Connection = Nothing
    Private msSource As String = ""
    ''' <summary>
    ''' The row being edited: a new row after AddNew, or a copy of the current row once a value is
    ''' set; Nothing when no edit is pending.
    ''' </summary>
    Private mEdit() As Object = Nothing
    Private mbNew As Boolean = False
    Private mChanged() As Boolean = Nothing

    ''' <summary>
    ''' Nothing reads this value, so the rows are always held in memory; in ADO, adUseClient or
    ''' adUseServer decides where the cursor lives.
    ''' </summary>
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection,
                    Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                    Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified,
                    Optional ByVal Options As Integer = -1)
        ' CursorType, LockType and Options are ignored, so every Open gives a static in-memory
        ' snapshot that Update can write to. In ADO they pick the cursor, and a recordset opened
        ' with adLockReadOnly rejects Update.
        Load(ActiveConnection, Source, Nothing, ActiveConnection.CommandTimeout)
    End Sub

    ''' <summary>
    ''' Runs the statement with the parameters (bound in order to its ? marks) and keeps its rows;
    ''' returns the records affected.
    ''' </summary>
    Friend Function Load(ByVal pCnt As Connection, ByVal psSQL As String, ByVal pParams As Parameters,
                         ByVal piTimeout As Integer) As Integer
        mCnt = pCnt
        msSource = psSQL
        mFields = New Fields
        mRows.Clear()
        miPos = 0
        mEdit = Nothing
        Using lCmd As SqliteCommand = pCnt.NewCommand(psSQL, piTimeout)
            If pParams IsNot Nothing Then
                For i As Integer = 0 To pParams.Count - 1
                    lCmd.Parameters.Add(New SqliteParameter With {.Value = If(pParams(i).Value, DBNull.Value)})
                Next
            End If
            Using lReader As SqliteDataReader = lCmd.ExecuteReader()
                For i As Integer = 0 To lReader.FieldCount - 1
                    mFields.Add(New Field(Me, i, lReader.GetName(i), TypeOfDeclared(lReader.GetDataTypeName(i))))
                Next
                Do While lReader.Read()
                    Dim lRow(lReader.FieldCount - 1) As Object
                    For i As Integer = 0 To lReader.FieldCount - 1
                        lRow(i) = ReadValue(lReader, i)
                    Next
                    mRows.Add(lRow)
                Loop
                Return lReader.RecordsAffected
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The ADO type of an SQLite declared type, by SQLite's affinity rules (NTEXT, SQL Server's long
    ''' national text, as ADO reports it); Nothing for a column without one (an expression), whose
    ''' type then follows its values.
    ''' </summary>
    Private Shared Function TypeOfDeclared(ByVal psDeclared As String) As DataTypeEnum?
        Dim s As String = psDeclared.ToUpperInvariant()
        If s = "" Then Return Nothing
        If s.Contains("INT") Then Return DataTypeEnum.adInteger
        If s = "NTEXT" Then Return DataTypeEnum.adLongVarWChar
        If s.Contains("CHAR") OrElse s.Contains("CLOB") OrElse s.Contains("TEXT") Then Return DataTypeEnum.adVarWChar
        If s.Contains("DATE") OrElse s.Contains("TIME") Then Return DataTypeEnum.adDBTimeStamp
        If s.Contains("REAL") OrElse s.Contains("FLOA") OrElse s.Contains("DOUB") Then Return DataTypeEnum.adDouble
        If s.Contains("BLOB") Then Return DataTypeEnum.adLongVarBinary
        Return DataTypeEnum.adNumeric
    End Function

    Private Function ReadValue(ByVal pReader As SqliteDataReader, ByVal i As Integer) As Object
        If pReader.IsDBNull(i) Then Return DBNull.Value
        Dim lValue As Object
        Try
            lValue = pReader.GetValue(i)
        Catch ex As Exception
            ' Text the declared type cannot take (e.g. 2024/01/31 in a DATETIME column) is read as text.
            lValue = pReader.GetString(i)
        End Try
        Dim lField As Field = mFields(i)
        If lField.DeclaredType Is Nothing Then Return lValue
        Select Case lField.Type
            Case DataTypeEnum.adDBTimeStamp
                Dim ldDate As Date
                If TypeOf lValue Is String AndAlso
                    Date.TryParse(lValue, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ldDate) Then
                    Return ldDate
                End If
            Case DataTypeEnum.adInteger
                If TypeOf lValue Is Long AndAlso CLng(lValue) >= Integer.MinValue AndAlso CLng(lValue) <= Integer.MaxValue Then
                    Return CInt(lValue)
                End If
            Case DataTypeEnum.adNumeric
                If TypeOf lValue Is Long OrElse TypeOf lValue Is Double Then Return CDec(lValue)
            Case DataTypeEnum.adDouble
                If TypeOf lValue Is Long Then Return CDbl(lValue)
        End Select
        Return lValue
    End Function

    Public ReadOnly Property Fields As Fields
        Get
            Return mFields
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return mFields(Index)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            If mbNew Then Return False
            Return mRows.Count = 0 OrElse miPos >= mRows.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            If mbNew Then Return False
            Return mRows.Count = 0 OrElse miPos < 0
        End Get
    End Property

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        ' A pending AddNew or edit is dropped here and in the other Move methods. ADO instead
        ' saves it with an implicit Update when the cursor leaves the record.
        CancelEdit()
        miPos += 1
    End Sub

    Public Sub MovePrevious()
        If BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        CancelEdit()
        miPos -= 1
    End Sub

    Public Sub MoveFirst()
        CancelEdit()
        miPos = 0
    End Sub

    Public Sub MoveLast()
        CancelEdit()
        miPos = Math.Max(mRows.Count - 1, 0)
    End Sub

    Public Sub AddNew()
        mEdit = New Object(mFields.Count - 1) {}
        For i As Integer = 0 To mEdit.Length - 1
            mEdit(i) = DBNull.Value
        Next
        mChanged = New Boolean(mFields.Count - 1) {}
        mbNew = True
    End Sub

    ''' <summary>
    ''' Writes the pending row: a new row is inserted with the values set on it; an edited row is
    ''' updated in the first table row matching its other values as read (dates left out).
    ''' </summary>
    Public Sub Update()
        If mEdit Is Nothing Then Exit Sub
        Dim lsTable As String = SourceTable()
        Dim lsSQL As String
        Dim lValues As New List(Of Object)
        Dim lsCols As New List(Of String)
        For i As Integer = 0 To mEdit.Length - 1
            If mChanged(i) Then
                lsCols.Add(mFields(i).Name)
                lValues.Add(mEdit(i))
            End If
        Next
        If mbNew AndAlso lsCols.Count = 0 Then
            lsSQL = "insert into " & lsTable & " default values"
        ElseIf mbNew Then
            lsSQL = "insert into " & lsTable & " (" & String.Join(", ", lsCols) & ") values (" &
                    String.Join(", ", lsCols.Select(Function(c) "?")) & ")"
        Else
            Dim lsWhere As New List(Of String)
            Dim lRow() As Object = mRows(miPos)
            For i As Integer = 0 To lRow.Length - 1
                If mFields(i).Type = DataTypeEnum.adDBTimeStamp Then Continue For
                lsWhere.Add(mFields(i).Name & " is ?")
                lValues.Add(lRow(i))
            Next
            lsSQL = "update " & lsTable & " set " & String.Join(", ", lsCols.Select(Function(c) c & " = ?")) &
                    " where rowid = (select rowid from " & lsTable & " where " & String.Join(" and ", lsWhere) & " limit 1)"
        End If
        Dim lParams As New Parameters
        For Each lValue As Object In lValues
            If TypeOf lValue Is Date Then lValue = CDate(lValue).ToString("yyyy-MM-dd HH:mm:ss")
            lParams.Append(New Parameter With {.Value = lValue})
        Next
        Dim lRS As New Recordset
        lRS.Load(mCnt, lsSQL, lParams, mCnt.CommandTimeout)
        If mbNew Then
            mRows.Add(mEdit)
            miPos = mRows.Count - 1
        Else
            mRows(miPos) = mEdit
        End If
        CancelEdit()
    End Sub

    Public Sub Close()
        mRows.Clear()
        mFields = New Fields
        CancelEdit()
    End Sub

    Private Sub CancelEdit()
        mEdit = Nothing
        mChanged = Nothing
        mbNew = False
    End Sub

    ''' <summary>
    ''' The table the statement reads from: the name after its first FROM.
    ''' </summary>
    Private Function SourceTable() As String
        Dim lMatch = Text.RegularExpressions.Regex.Match(msSource, "\bfrom\s+([^\s,;()]+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not lMatch.Success Then Throw New InvalidOperationException("No table to update in: " & msSource)
        Return lMatch.Groups(1).Value
    End Function

    Friend Function GetValue(ByVal piIndex As Integer) As Object
        If mEdit IsNot Nothing Then Return mEdit(piIndex)
        If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return mRows(miPos)(piIndex)
    End Function

    Friend Sub SetValue(ByVal piIndex As Integer, ByVal pValue As Object)
        If mEdit Is Nothing Then
            If EOF OrElse BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            mEdit = CType(mRows(miPos).Clone(), Object())
            mChanged = New Boolean(mEdit.Length - 1) {}
        End If
        mEdit(piIndex) = If(pValue, DBNull.Value)
        mChanged(piIndex) = True
    End Sub

    ''' <summary>
    ''' The ADO type of a column without a declared type, from its first value that is not NULL.
    ''' </summary>
    Friend Function ValueType(ByVal piIndex As Integer) As DataTypeEnum
        For Each lRow As Object() In mRows
            Select Case True
                Case TypeOf lRow(piIndex) Is DBNull
                    Continue For
                Case TypeOf lRow(piIndex) Is Long, TypeOf lRow(piIndex) Is Integer
                    Return DataTypeEnum.adInteger
                Case TypeOf lRow(piIndex) Is Double
                    Return DataTypeEnum.adDouble
                Case TypeOf lRow(piIndex) Is Decimal
                    Return DataTypeEnum.adNumeric
                Case TypeOf lRow(piIndex) Is Date
                    Return DataTypeEnum.adDBTimeStamp
                Case TypeOf lRow(piIndex) Is Byte()
                    Return DataTypeEnum.adLongVarBinary
                Case Else
                    Return DataTypeEnum.adVarWChar
            End Select
        Next
        Return DataTypeEnum.adVarWChar
    End Function
End Class

Public Class Fields
    Private mList As New List(Of Field)

    Friend Sub Add(ByVal pField As Field)
        mList.Add(pField)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mList.Count
        End Get
    End Property

    ''' <summary>
    ''' By position, or by name ignoring case.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                For Each lField As Field In mList
                    If String.Equals(lField.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return lField
                Next
                Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
            End If
            Return mList(CInt(Index))
        End Get
    End Property
End Class

Public Class Field
    Private mRS As Recordset
    Private miIndex As Integer
    Private msName As String
    Friend ReadOnly DeclaredType As DataTypeEnum?

    Friend Sub New(ByVal pRS As Recordset, ByVal piIndex As Integer, ByVal psName As String, ByVal pType As DataTypeEnum?)
        mRS = pRS
        miIndex = piIndex
        msName = psName
        DeclaredType = pType
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Type As DataTypeEnum
        Get
            If DeclaredType IsNot Nothing Then Return DeclaredType.Value
            Return mRS.ValueType(miIndex)
        End Get
    End Property

    Public Property Value As Object
        Get
            Return mRS.GetValue(miIndex)
        End Get
        Set(ByVal value As Object)
            mRS.SetValue(miIndex, value)
        End Set
    End Property
End Class
