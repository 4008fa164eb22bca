''' <summary>
''' Parses a "name = value; name = value" string into a case-insensitive lookup: raw names go in
''' order into a list, and values go into a sorted dictionary keyed by lowercased name, which the
''' indexer reads and writes.
''' </summary>
Public Class ParamList
    Private _paramString As String = ""
    Private _paramList As List(Of String) = Nothing
    Private _paramValue As IDictionary(Of String, String) = Nothing

    Sub New()
        _paramList = New List(Of String)()
        _paramValue = New SortedDictionary(Of String, String)()
    End Sub
    Sub New(psParamString As String)
        Me.New()
        ParsingString(psParamString)
    End Sub
    Private Sub ParsingString(psParamString As String)
        Dim arr() As String = psParamString.Split(";"c)
        For i = 0 To arr.Length - 1
            ' Text after a second "=" is dropped, e.g. "b=2=3" gives value "2", and a piece with
            ' no "=" gets "".
            Dim arr2() As String = arr(i).Split("="c)
            Dim paramName As String = Trim(arr2(0))
            Dim paramValue As String = ""
            If arr2.Length > 1 Then paramValue = Trim(arr2(1))

            ' Every piece is listed with its original case, including duplicates and the empty
            ' piece left by a trailing ";".
            _paramList.Add(paramName)

            ' The first occurrence wins, so "A=1;a=9" stores a → "1".
            If _paramValue.ContainsKey(paramName.ToLower()) = False Then
                _paramValue.Add(paramName.ToLower(), paramValue)
            End If
        Next
    End Sub


    'parStrig的格式为：parameter_name = parameter_value[; parameter_name = parameter_value...]
    '书写顺序任意，名称不分大小写。

    Default Public Property Item(psParamName As String) As String
        '已经初始化了parStrig
        Get
            Dim key As String = psParamName.Trim().ToLower()
            If _paramValue.ContainsKey(key) Then
                Return _paramValue(key)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            '已经初始化了parStrig
            Dim key As String = psParamName.Trim().ToLower()
            ' The name list is not updated here; an existing value is replaced exactly as given,
            ' while a new one is trimmed.
            If _paramValue.ContainsKey(key) Then
                _paramValue(key) = value
            Else
                _paramValue.Add(key, value.Trim())
            End If
        End Set
    End Property

End Class
