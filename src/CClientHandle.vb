Option Compare Text
Imports System.IO
Public Class CClientHandle
    Implements IDisposable
    Public Event Notify(ByVal psMessage As String)
    Public StopJob As Boolean = False
    Private disposedValue As Boolean    ' 偵測多餘的呼叫
    Private Const Version As String = "1.0"
    Private mDataPath As String = ""
    Private mLogFile As String = ""
    Private mErrFile As String = ""
    ''' <summary>
    ''' Reads DataPath from the ini and creates that folder if it is missing, or falls back to
    ''' App.Path when the setting is empty. Any error goes to ErrorSave and the constructor returns,
    ''' so a field set after the failing step keeps its empty default.
    ''' </summary>
    Public Sub New()
        On Error GoTo L1
        mDataPath = getIni("DataPath")
        If mDataPath <> "" Then
            If (DirExists(mDataPath) = False) Then
                Directory.CreateDirectory(mDataPath)
            End If
        Else
            mDataPath = App.Path
        End If
        ' Log and error files are named by year and month, Log_yyyyMM.log and Log_yyyyMM.err, in
        ' App.Path and not in the data path.
        mLogFile = App.Path & "\Log_" & FormatFS(Now, "yyyyMM") & ".log"
        mErrFile = App.Path & "\Log_" & FormatFS(Now, "yyyyMM") & ".err"
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorSave("CClientHandle_New", "")
        GoTo L0
        Resume Next
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If

        disposedValue = True
    End Sub

    ' 加入這個 Code 以正確實作可處置的模式。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' 請勿變更這個 Code。請將清除 Code 放入上述的 Dispose(ByVal disposing As Boolean) 中。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The loop has no exit, so this call never returns. StopJob only pauses the work, and DoEvents
    ''' lets the host keep processing messages and set StopJob between passes.
    ''' </summary>
    Public Sub RunHandle()
        Dim lastStopJob As Boolean = False
        Do While (True)
            DoEvents()
            ' The log name is rebuilt on every pass, so logging moves to the new month's file
            ' while the loop runs.
            mLogFile = App.Path & "\Log_" & FormatFS(Now, "yyyyMM") & ".log"
            If StopJob = True Then
                ' Notify fires only when StopJob changes. Because lastStopJob starts False, a job
                ' that begins running raises no "Start" until it has been stopped once.
                If lastStopJob <> StopJob Then
                    RaiseEvent Notify("Stop")
                    lastStopJob = StopJob
                End If
            Else
                If lastStopJob <> StopJob Then
                    RaiseEvent Notify("Start")
                    lastStopJob = StopJob
                End If
                Dim lDBFile As String = GetDBFile()
                ' With no database file, the pass does nothing and the loop tries again straight
                ' away.
                If lDBFile <> "" Then
                    Dim DbConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & lDBFile & ";Persist Security Info=False"
                    Dim Conn As FitsConnection = New FitsConnection(DbConn)
                    ' The connection is opened and closed once per pass over the folder.
                    If Conn.IsOpen = True Then
                        ' Only the first line of each file is read. Every file in the folder is
                        ' treated as one record, whatever its name.
                        For Each File As String In Directory.GetFiles(mDataPath)
                            Dim lsData As String = ""
                            Try
                                Dim sr As StreamReader = New StreamReader(File, System.Text.Encoding.Default)
                                lsData = sr.ReadLine
                                sr.Close()
                            Catch ex As Exception
                                ' A file its writer still holds is read on a later pass.
                                Continue For
                            End Try
                            ' A file with an empty first line is never deleted, so it is read
                            ' again on every pass.
                            If lsData <> "" Then
                                ' The line is a value list: 'text' (with '' for a quote) or numbers, split on the
                                ' commas outside quotes; each value goes in as a parameter.
                                Dim saValues() As String = System.Text.RegularExpressions.Regex.Split(lsData, ",(?=(?:[^']*'[^']*')*[^']*$)")
                                Dim msg As String = "insert into TxnData ( OPDate, TradeDate, TradeTime,MerchantID, StoreID, POSID, TradeType,TxnNo, RTxnNo, TradeNo, RefundTradeNo,TradeAmt, DebitAmt, RedeemAmt, PaymentType,AvailableAmt, RedeemName, IsRep ,FileDate ) values ("
                                ' There is one "?" per value, and FileDate is appended as a
                                ' literal from Conn.GetDateString. For example, three values give
                                ' "?,?,?,<date>". The value count must match the eighteen columns
                                ' before FileDate, or the insert fails.
                                msg = msg & String.Join(",", saValues.Select(Function(v) "?")) & "," & Conn.GetDateString & ")"
                                WriteLog(msg & " " & lsData, mLogFile)
                                ' The row is committed only once its file is deleted, so a file that stays is not imported twice.
                                Conn.BeginTrans()
                                Try
                                    Dim cmd As New ADODB.Command With {.ActiveConnection = Conn.Connection, .CommandText = msg}
                                    For Each lsValue As String In saValues
                                        lsValue = lsValue.Trim
                                        ' A value in quotes such as 'O''Neil' becomes O'Neil.
                                        ' Anything else goes through CDbl, so a bare word throws,
                                        ' the row is rolled back and the file stays in place.
                                        Dim lValue As Object = If(lsValue Like "'*'", CObj(Mid(lsValue, 2, lsValue.Length - 2).Replace("''", "'")), CDbl(lsValue))
                                        ' The size is at least 1, so an empty '' value still gets
                                        ' a positive parameter size.
                                        cmd.Parameters.Append(cmd.CreateParameter("", If(TypeOf lValue Is String, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adDouble), ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(lValue)), lValue))
                                    Next
                                    cmd.Execute()
                                    WriteLog(File, mLogFile)
                                    ' The file is deleted before the commit. If the delete throws,
                                    ' the insert is rolled back, so the data is neither lost nor
                                    ' imported twice.
                                    System.IO.File.Delete(File)
                                    Conn.CommitTrans()
                                    RaiseEvent Notify("AddRecord")
                                    DoEvents()
                                Catch ex As Exception
                                    ' The file is left in place, so the same error is retried and
                                    ' logged on each later pass.
                                    Conn.RollbackTrans()
                                    WriteLog("寫入資料庫錯誤:" & ex.Message, mErrFile)
                                End Try
                            End If
                        Next
                        Conn.Close()
                    End If
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Both names are relative, so they resolve against the current directory. A missing JKOS.mdb
    ''' is created by copying the empty template, and "" is returned when neither exists. On an
    ''' error the function returns Nothing, which the caller's &lt;&gt; "" test treats like an empty
    ''' string.
    ''' </summary>
    Private Function GetDBFile() As String
        On Error GoTo L1
        Dim EmptyDbFile As String = "JKOS_Empty.mdb"
        Dim DbFile As String = "JKOS.mdb"
        If FileExists(DbFile) = False Then
            If FileExists(EmptyDbFile) = False Then
                Return ""
            Else
                File.Copy(EmptyDbFile, DbFile)
            End If
        End If
        Return DbFile

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorSave("CClientHandle_GetDBFile", "")
        GoTo L0
        Resume Next
    End Function
End Class
