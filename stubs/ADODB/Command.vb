' Stands in for ADO's Command, Parameters and Parameter (ADODB.Command, ADODB.Parameters,
' ADODB.Parameter): an SQL statement run on a Connection with its parameters bound in order to the
' statement's ? marks. SQLite has no stored procedures, so a stored-procedure command fails.

Public Class Command
    Public Property ActiveConnection As Connection
    Public Property CommandText As String = ""
    Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnknown
    Public Property CommandTimeout As Integer = 30
    Public ReadOnly Property Parameters As New Parameters

    Public Function CreateParameter(Optional ByVal Name As String = "",
                                    Optional ByVal Type As DataTypeEnum = DataTypeEnum.adEmpty,
                                    Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput,
                                    Optional ByVal Size As Integer = 0,
                                    Optional ByVal Value As Object = Nothing) As Parameter
        Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
    End Function

    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing,
                            Optional ByRef Parameters As Object = Nothing,
                            Optional ByVal Options As Integer = -1) As Recordset
        If CommandType = CommandTypeEnum.adCmdStoredProc Then
            Throw New NotSupportedException("SQLite has no stored procedures: " & CommandText)
        End If
        Dim lRS As New Recordset
        RecordsAffected = lRS.Load(ActiveConnection, CommandText, Me.Parameters, CommandTimeout)
        Return lRS
    End Function
End Class

Public Class Parameters
    Private mList As New List(Of Parameter)

    Public ReadOnly Property Count As Integer
        Get
            Return mList.Count
        End Get
    End Property

    ''' <summary>
    ''' By position, or by name ignoring case.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Parameter
        Get
            If TypeOf Index Is String Then
                Return mList.First(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            End If
            Return mList(CInt(Index))
        End Get
    End Property

    Public Sub Append(ByVal Parameter As Parameter)
        mList.Add(Parameter)
    End Sub

    ''' <summary>
    ''' Asks the provider for the command's parameters. SQLite describes none (it has no stored
    ''' procedures), so the collection is left empty.
    ''' </summary>
    Public Sub Refresh()
        mList.Clear()
    End Sub
End Class

Public Class Parameter
    Public Property Name As String = ""
    Public Property Type As DataTypeEnum = DataTypeEnum.adEmpty
    Public Property Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput
    Public Property Size As Integer = 0
    Public Property Value As Object
End Class
