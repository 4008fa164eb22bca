' Collects general helpers for the bmBase module: number-to-Chinese-numeral text, starting and
' finding processes, cutting strings by byte position, recursively clearing, locking or unlocking
' form controls by name prefix, reading yes/no strings, a simple HTTP call, Unix timestamps, and
' Win32 interop layouts. Option Compare Text makes the VB string comparisons here
' case-insensitive, so a control named "TXTName" matches the "txt" cases. Most routines share one
' error pattern: jump to a handler, report through ErrorProc or ErrorSave, then Resume at the exit
' label so the caller gets the default result.
Option Compare Text

Imports System.Runtime.InteropServices

Partial Module bmBase

  'asc转8大写汉字
  Public Function Num2Cstr8(ByVal psNum As String) As String
    ' An empty or non-numeric string yields "". Otherwise CInt converts the text, which rounds a
    ' fraction such as "12.5" to 12 and throws on values beyond Integer range.
    If psNum = "" Then Return ""

    If Not IsNumeric(psNum) Then Return ""
    Return Num2Cstr8(CInt(psNum))
  End Function

  '8大写汉字（不足8位前面加“零”）

  Public Function Num2Cstr8(ByVal piNum As Integer) As String
    Dim Num As String
    Num = CStr(piNum)

    Dim a As String
    a = ""
    ' Pads with the zero numeral up to eight characters. For 305 that is five padding characters,
    ' then the numerals for 3, 0 and 5. More than eight characters of digits and sign makes the
    ' count negative, which throws.
    a = New String(CChar(_T("零", "")), 8 - Len(Num))


    Dim i As Integer
    For i = 1 To Len(Num)
      Dim b As String
      b = Mid(Num, i, 1)
      ' Any character other than a digit, such as a leading "-", adds nothing but still counts
      ' toward the padding length.
      Select Case b

        Case "1"
          a = a & _T("壹", "")
        Case "2"
          a = a & _T("貳", "")
        Case "3"
          a = a & _T("參", "")
        Case "4"
          a = a & _T("肆", "")
        Case "5"
          a = a & _T("伍", "")
        Case "6"
          a = a & _T("陸", "")
        Case "7"
          a = a & _T("柒", "")
        Case "8"
          a = a & _T("捌", "")
        Case "9"
          a = a & _T("玖", "")
        Case "0"
          a = a & _T("零", "")
      End Select
    Next

    Return a

  End Function

  Public Function KillProcessFS(ByVal psFileName As String) As Boolean
    On Error GoTo L1

    Dim lsArg As String
    Dim lsCmd As String
    Dim FileName As String
    Dim FileName2 As String
    KillProcessFS = False
    FileName = psFileName
    FileName2 = UCase(FileName)
    ' This is a .NET ordinal Contains, but the name was uppercased first, so "app.exe" still
    ' matches.
    If FileName2.Contains(".EXE") Then
    Else
      FileName2 = FileName2 & ".EXE"
    End If
    FileName2 = Replace(FileName2, """", "")
    lsCmd = "taskkill"
    ' The /F switch forces termination. /IM selects every process with that image name.
    lsArg = " /F /IM """ & FileName2 & """"
    WriteLog("Kill CMD:" & lsCmd)
    StartProg(lsCmd, lsArg, vbHide)
    ' True only means taskkill was launched, not that any process ended. Any failure reaches L1
    ' and returns False.
    KillProcessFS = True


L0:
    On Error Resume Next
    Exit Function
L1:
    On Error GoTo 0

    ErrorProc("KillProcessFS")
    Resume L0
    Resume Next

  End Function

  Public Function IsProcessRunning(ByVal FileName As String) As Boolean
    On Error GoTo L2

    Dim p() As System.Diagnostics.Process
    IsProcessRunning = False
    ' GetProcessesByName matches names without the extension, so the bare name is tried first,
    ' then the name with ".exe" appended.
    p = System.Diagnostics.Process.GetProcessesByName(FileName)
    If p.Length > 0 Then
      Return True
    End If
    p = System.Diagnostics.Process.GetProcessesByName(FileName & ".exe")
    If p.Length > 0 Then
      Return True
    End If
    Dim a() As System.Diagnostics.Process
    a = System.Diagnostics.Process.GetProcesses
    For Each b As System.Diagnostics.Process In a
      ' Last resort: a case-insensitive substring match against every running process name. For
      ' example, "note" matches "notepad".
      If InStr(b.ProcessName, FileName, CompareMethod.Text) > 0 Then
        Return True
      End If

    Next


L1:
    On Error Resume Next
    Exit Function
L2:
    On Error GoTo 0

    ErrorProc("IsProcessRunning")
    Resume L1
    Resume Next

  End Function

  Public Sub ListProcessRunning()
    On Error GoTo L1


    WriteLog("ListProcessRunning")
    Dim a() As System.Diagnostics.Process
    a = System.Diagnostics.Process.GetProcesses
    For Each b As System.Diagnostics.Process In a
      WriteLog(b.ProcessName)
      Console.WriteLine("ProcessName=>" & b.ProcessName)
    Next


L0:
    On Error Resume Next
    Exit Sub
L1:
    On Error GoTo 0

    ErrorProc("ListProcessRunning")
    Resume L0
    Resume Next

  End Sub

  Public Function CutField(ByVal psText As String, ByVal piStart As Integer, ByVal piLen As Integer) As String
    If psText = "" Then Return ""

    Dim aa() As Byte
    Dim bb() As Byte
    Dim cc() As Byte
    ' Offsets count bytes in the system default encoding, not characters, to suit fixed-width
    ' fields. piStart is 1-based and must be at least 1.
    aa = System.Text.Encoding.Unicode.GetBytes(psText)
    bb = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, aa)
    ' Clamps the length to the bytes left. With 6 bytes, piStart 5 and piLen 10, piLen becomes 2.
    If piLen > bb.Length - piStart + 1 Then piLen = bb.Length - piStart + 1
    If piLen < 1 Then Return ""
    ReDim cc(piLen - 1)
    Dim i As Integer
    For i = 0 To piLen - 1
      cc(i) = bb(piStart + i - 1)
    Next
    ' A cut through the middle of a multi-byte character decodes to whatever the default decoder
    ' produces for the partial bytes.
    aa = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, cc)
    Return System.Text.Encoding.Unicode.GetString(aa)
  End Function

  Public Sub ClearForm(ByRef container As System.Windows.Forms.Control)
    On Error GoTo L1


    Dim oc As System.Windows.Forms.Control
    For Each oc In container.Controls
      Select Case LeftFS(oc.Name, 3)
        Case "txt", "cbo"
          oc.Text = ""
      End Select
      ' Recursion reaches controls nested inside panels and group boxes.
      If oc.Controls.Count > 0 Then
        ClearForm(oc)
      End If
    Next


L0:
    On Error Resume Next
    Exit Sub
L1:
    On Error GoTo 0

    ErrorProc("ClearForm")
    Resume L0
    Resume Next

  End Sub

  Public Sub LockForm(ByRef container As System.Windows.Forms.Control)
    On Error GoTo L1

    Dim oc As System.Windows.Forms.Control
    For Each oc In container.Controls
      Select Case LeftFS(oc.Name, 3)
        Case "chk", "opt"
          oc.Enabled = False
        Case "txt", "cbo"
          oc.Enabled = False
          ' The grey background marks a locked text box or combo box.
          oc.BackColor = Color.WhiteSmoke
      End Select
      If oc.Controls.Count > 0 Then
        LockForm(oc)
      End If
    Next


L0:
    On Error Resume Next
    Exit Sub
L1:
    On Error GoTo 0

    ErrorProc("LockForm")
    Resume L0
    Resume

  End Sub

  Public Sub UnlockForm(ByRef container As System.Windows.Forms.Control)
    On Error GoTo L1

    Dim oc As System.Windows.Forms.Control
    Dim ocx As System.Windows.Forms.TextBox
    For Each oc In container.Controls
      Select Case LeftFS(oc.Name, 3)
        Case "chk", "opt"
          ' TabStop acts as the editable flag. Controls without it keep their current Enabled
          ' state.
          If oc.TabStop Then
            oc.Enabled = True
          End If
        Case "cbo"
          If oc.TabStop = False Then
            oc.Enabled = False
            oc.BackColor = Color.WhiteSmoke
          Else
            oc.Enabled = True
            oc.BackColor = Color.LemonChiffon
          End If
        Case "txt"
          If oc.TabStop = False Then
            oc.Enabled = True
            ' This cast requires every "txt"-prefixed control to be a TextBox. Otherwise the
            ' handler is reached and the remaining controls are skipped.
            ocx = oc
            ' A text box without TabStop stays enabled, so it can still be selected and copied,
            ' but it is made read-only.
            ocx.ReadOnly = True
            oc.BackColor = Color.WhiteSmoke
          Else
            oc.Enabled = True
            oc.BackColor = Color.LemonChiffon
          End If
      End Select
      If oc.Controls.Count > 0 Then
        UnlockForm(oc)
      End If
    Next


L0:
    On Error Resume Next
    Exit Sub
L1:
    On Error GoTo 0

    ErrorProc("UnlockForm")
    Resume L0
    Resume

  End Sub

  Public Function StringToBool(ByVal Value As String, Optional ByVal DefValue As Boolean = False) As Boolean
    Value = Trim(Value)
    If Value = "" Then Return DefValue
    ' Only a first character of y or Y gives True, so "true" or "1" give False.
    If LeftFS(Value, 1).ToLower = "y" Then Return True
    Return False
  End Function

  Public Function CallHttp(ByVal URL As String, Optional ByVal POSTdata As String = "") As String
    On Error GoTo L1

    CallHttp = ""
    Dim strRet As String
    strRet = ""
    Dim request As System.Net.HttpWebRequest
    request = Net.WebRequest.Create(URL)
    request.Accept = "*/*"
    ' A three-second timeout, with no proxy.
    request.Timeout = 3000
    request.Proxy = Nothing
    If POSTdata = "" Then
      request.Method = "GET"
    Else
      request.Method = "POST"
    End If

    Dim resp As System.Net.HttpWebResponse
    If request.Method = "POST" Then
      request.ContentType = "application/x-www-form-urlencoded"
      Dim encoding As New System.Text.UTF8Encoding()
      Dim data() As Byte
      data = encoding.GetBytes(POSTdata)
      request.ContentLength = data.Length

      Dim newStream As System.IO.Stream
      newStream = request.GetRequestStream()
      newStream.Write(data, 0, data.Length)
      newStream.Close()
    End If
    ' GetResponse throws on error statuses, so those reach the handler and return "". Success
    ' codes other than 200 also return "".
    resp = request.GetResponse()

    If resp.StatusCode = System.Net.HttpStatusCode.OK Then
      Dim reader As System.IO.StreamReader
      reader = New System.IO.StreamReader(resp.GetResponseStream())
      strRet = reader.ReadToEnd()

    End If
    resp.Close()
    CallHttp = strRet


L0:
    On Error Resume Next
    ' Under Resume Next, this second Close is harmless when resp is already closed or was never
    ' set.
    resp.Close()
    Exit Function
L1:
    On Error GoTo 0

    ErrorSave("CallHttp", "")
    Resume L0
    Resume Next

  End Function

  Public Function DateTimeToUnixTimestamp(Optional ByVal TheTime As Date = #12:00:00 AM#, Optional ByVal UseMillisecond As Boolean = False) As Long
    ' Only the date-less midnight default, the first day of year 1, stands for "now"; any real
    ' date is kept.
    If TheTime = #12:00:00 AM# Then TheTime = Now

    Dim t As Long
    Dim BaseTime As Date
    BaseTime = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    If UseMillisecond Then
      ' A local or unspecified time is converted to UTC first. Storing the Double in Long rounds,
      ' so 1970-01-01 00:00:01.6 UTC gives 2 seconds or 1600 milliseconds.
      t = (TheTime.ToUniversalTime - BaseTime).TotalMilliseconds
    Else
      t = (TheTime.ToUniversalTime - BaseTime).TotalSeconds
    End If

    Return t
  End Function

  ''' <summary>
  ''' The field order and widths must match the native Win32 layout, since these structures are
  ''' marshalled field by field.
  ''' </summary>
  Private Structure COMMTIMEOUTS
    Public ReadIntervalTimeout As Integer
    Public ReadTotalTimeoutMultiplier As Integer
    Public ReadTotalTimeoutConstant As Integer
    Public WriteTotalTimeoutMultiplier As Integer
    Public WriteTotalTimeoutConstant As Integer
  End Structure

  Public Enum DBTYPE As Integer
    MSSQL = 1
    MDB = 2
    POSTGRES = 3
    SQLITE = 4
    ''' <summary>
    ''' OTHER is 0, so an unassigned DBTYPE variable defaults to OTHER.
    ''' </summary>
    OTHER = 0
  End Enum

  Private Structure DCB
    Public DCBlength As Integer
    Public BaudRate As Integer
    ''' <summary>
    ''' A single Integer carries the native structure's packed flag bits.
    ''' </summary>
    Public fBitFields As Integer
    Public wReserved As Short
    Public XonLim As Short
    Public XoffLim As Short
    Public ByteSize As Byte
    Public Parity As Byte
    Public StopBits As Byte
    Public XonChar As Byte
    Public XoffChar As Byte
    Public ErrorChar As Byte
    Public EofChar As Byte
    Public EvtChar As Byte
    Public wReserved1 As Short
  End Structure

  ''' <summary>
  ''' Sequential Unicode layout, with each string marshalled as a pointer to a wide string.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Public Structure DOCINFOW
    <MarshalAs(UnmanagedType.LPWStr)>
    Public pDocName As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public pOutputFile As String
    <MarshalAs(UnmanagedType.LPWStr)>
    Public pDataType As String
  End Structure

  Private Structure FILETIME
    ''' <summary>
    ''' Together the two halves form one 64-bit value: low part first, then high part.
    ''' </summary>
    Public dwLowDateTime As Integer
    Public dwHighDateTime As Integer
  End Structure

  Private Structure WIN32_FIND_DATA
    Public dwFileAttributes As Integer
    Public ftCreationTime As FILETIME
    Public ftLastAccessTime As FILETIME
    Public ftLastWriteTime As FILETIME
    Public nFileSizeHigh As Integer
    Public nFileSizeLow As Integer
    Public dwReserved0 As Integer
    Public dwReserved1 As Integer
    ''' <summary>
    ''' Fixed-length inline buffers of 260 and 14 characters, matching the native array sizes.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
    Public cFileName As String
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
    Public cAlternate As String
  End Structure

End Module
