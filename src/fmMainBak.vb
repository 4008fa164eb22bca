' Runs a form that starts a background job on its own thread, counts and logs the notices that job
' raises, and once a day builds and uploads per-merchant transaction files. The job's Notify event
' feeds mCount and the mLogList queue, which Timer1 drains one entry per tick into the log. At the
' configured UploadTime, Timer1 calls GenTxnFile for the previous day and then SendFile; cmdResend
' calls the same pair with a sentinel date that packs every unsent row up to yesterday. Rows in
' txndata move from an empty sendflag to PACK while a file is written, then to SEND with that
' file's name.
Option Compare Text
Imports System.Threading

Public Class fmMainBak
    Dim _Handle As Thread
    Dim _Job As New CClientHandle
    ''' <summary>
    ''' mFilePath holds generated files waiting for upload; mLogPath receives each file once its
    ''' upload succeeds.
    ''' </summary>
    Dim mFilePath As String = ""
    Dim mLogPath As String = ""
    ''' <summary>
    ''' Counts AddRecord notices from the job; Timer1 copies it into txtCount.
    ''' </summary>
    Dim mCount As Int32 = 0
    ''' <summary>
    ''' Messages queued by NotifyEventHandler and written to the log by Timer1 one entry per tick,
    ''' oldest first.
    ''' </summary>
    Dim mLogList As New List(Of String)

    Private Sub fmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        mFilePath = App.Path & "\FtpDir"
        If Not bmBase.DirExists(mFilePath) Then
            System.IO.Directory.CreateDirectory(mFilePath)
        End If

        mLogPath = App.Path & "\Log"
        If Not bmBase.DirExists(mLogPath) Then
            System.IO.Directory.CreateDirectory(mLogPath)
        End If

        txtCount.Text = "0"
        mCount = 0
        _Handle = New Thread(AddressOf _Job.RunHandle)
        _Handle.SetApartmentState(ApartmentState.STA)
        ' The handler is attached before Start, so no notice raised as soon as the job begins is
        ' missed.
        AddHandler _Job.Notify, AddressOf NotifyEventHandler
        ' As a background thread it does not keep the process alive when the form exits.
        _Handle.IsBackground = True
        _Handle.Start()

    End Sub

    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        End
    End Sub

    Public Sub NotifyEventHandler(psMessage As String)
        On Error GoTo L1
        ' Any message other than the three known keywords is treated as log text and queued.
        Select Case psMessage
            Case "AddRecord"
                mCount += 1
                bmBase.DoEvents()
            Case "Stop"
                frmSure.ShowMsg("暫停轉入街口交易資訊服務", App.Title, False)
            Case "Start"
                frmSure.ShowMsg("開始轉入街口交易資訊服務", App.Title, False)
            Case Else
                mLogList.Add(psMessage)
        End Select
L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("NotifyEventHandler", "")
        Resume L0
    End Sub
    Private Sub cmdExec_Click(sender As Object, e As EventArgs) Handles cmdExec.Click
        On Error GoTo L1
        ' The caption is set from the state before the toggle, so it names the action the next
        ' click will take; cmdResend is shown only while the job is stopped.
        If _Job.StopJob Then
            cmdExec.Text = "暫停"
            cmdResend.Visible = False
        Else
            cmdExec.Text = "啟動"
            cmdResend.Visible = True
        End If
        _Job.StopJob = Not _Job.StopJob
L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("fmMain_cmdExec_Click", "")
        Resume L0

    End Sub
    ''' <summary>
    ''' Starts at -1, which no hour from 0 to 23 matches, so the first tick always logs the running
    ''' message.
    ''' </summary>
    Dim miHour As Int32 = -1
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        On Error GoTo L1
        txtCount.Text = mCount
        If mLogList.Count > 0 Then
            bmBase.WriteLog(mLogList(0))
            mLogList.RemoveAt(0)
        End If

        Dim iHour As Int32 = ValFS(Format(Now, "HH"))
        If iHour <> miHour Then
            bmBase.WriteLog("程式運作中...")
            miHour = iHour
        End If

        bmBase.DoEvents()
        Dim sUploadTime As String = bmBase.getIni("UploadTime")
        ' The comparison is by minute, so an UploadTime of 02:30 fires on the first tick inside
        ' 02:30.
        If bmBase.FormatFS(Now, "HH:mm") = sUploadTime Then
            '開始產生上傳檔案
            GenTxnFile(Now.AddDays(-1))
            SendFile()
        End If
        ' Staying in this handler until the minute changes keeps later ticks in the same minute
        ' from generating and sending a second time.
        Do While bmBase.FormatFS(Now, "HH:mm") = sUploadTime
            bmBase.Pause(5)
            bmBase.DoEvents()
        Loop
L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("fmMain_Timer1", "")
        Resume L0

    End Sub
    Private Sub GenTxnFile(pdOPDate As DateTime)
        On Error GoTo L3

        Dim sFile As String
        Dim sFitsConn As String
        Dim sSQL As String
        Dim sOPDate As String
        ' The Access database is reached through the Jet OLE DB provider; a missing file or a
        ' failed open ends the run before any row is marked.
        sFile = App.Path & "\JKOS.mdb"
        sOPDate = bmBase.FormatFS(pdOPDate, "yyyyMMdd")
        bmBase.WriteLog("開始產生上傳檔案*******************")
        If Not bmBase.FileExists(sFile) Then
            bmBase.WriteLog(sFile & "不存在")
            GoTo L0
        End If
        sFitsConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sFile & ";Persist Security Info=False"
        Dim fc As New FitsConnection(sFitsConn)
        If Not fc.IsOpen Then
            bmBase.WriteLog("無法開啟" & sFile)
            GoTo L0
        End If
        Dim rsTemp As FitsRS
        ' Only unsent rows with a merchant are marked PACK; rows already PACK from an interrupted
        ' run are picked up again by the later PACK queries.
        sSQL = "update txndata set sendflag = 'PACK'  where MerchantID <> ''and ( sendflag  = '' or sendflag is null )  "
        ' 20000101 is the resend sentinel: it packs every unsent row dated up to yesterday, and
        ' sOPDate becomes yesterday, which is then written into every detail record.
        If sOPDate <> "20000101" Then
            sSQL = sSQL & " and opdate = " & bmBase.QuotStr(sOPDate, False)
        Else
            sOPDate = bmBase.FormatFS(Now.AddDays(-1), "yyyyMMdd")
            sSQL = sSQL & " and opdate <= " & bmBase.QuotStr(sOPDate, False)
        End If
        fc.Execute(sSQL, 0)

        sSQL = "select distinct MerchantID from txndata where sendflag = 'PACK'"
        rsTemp = fc.Execute(sSQL, 0)
        If rsTemp.EOF Then
            bmBase.WriteLog("本次作業找不到要上傳的資料")
            GoTo L0
        End If
        Do Until rsTemp.EOF
            Dim sMerchantID = "" & rsTemp("MerchantID")
            If sMerchantID = "" Then
                Continue Do
            End If
            ' The file name uses today's date, not the operating date. A second run on the same
            ' day replaces that merchant's file; the rows of a file not yet uploaded go into the
            ' new one again.
            Dim sPackFile As String = bmBase.AddBackslash(mFilePath, "\") & "jkos_o2o_trx_" & sMerchantID & "_" & bmBase.FormatFS(Now, "yyyyMMdd") & "_S.txt"
            If bmBase.FileExists(sPackFile) Then
                Dim cmdRePack As New ADODB.Command With {.ActiveConnection = fc.Connection, .CommandText = "update txndata set sendflag = 'PACK' where sendflag = 'SEND' and sendFile = ?"}
                cmdRePack.Parameters.Append(cmdRePack.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, bmBase.GetFileName(sPackFile)))
                cmdRePack.Execute()
                System.IO.File.Delete(sPackFile)
            End If
            Dim sText As String
            sSQL = "select * from txndata " & _
                   " where sendflag = 'PACK' " & _
                   "  and MerchantID = " & bmBase.QuotStr(sMerchantID, False) & _
                   " order by rno "
            Dim rs1 As FitsRS = fc.Execute(sSQL, 0)
            sText = ""
            Dim iCount As Int32 = 0
            ' A merchant with no PACK rows gets no header, detail or file of its own from these
            ' writes.
            If Not rs1.EOF Then   '沒有資料就不上傳
                ' Header: H, the creation timestamp and 335 spaces, 348 characters when the
                ' timestamp has 12.
                sText = "H" & bmBase.FormatFS(Now, "yyyyMMddHHmm")
                sText = sText & New String(" ", 335)
                bmBase.WriteText(sText, sPackFile, Nothing)
            End If

            Do While Not rs1.EOF
                iCount += 1
                Dim sTradeDate As String = "" & rs1("TradeDate") '8
                Dim sTradeTime As String = "" & rs1("TradeTime") '6
                Dim sStoreID As String = "" & rs1("StoreID")        '32
                Dim sPOSID As String = "" & rs1("POSID")           '32
                Dim sTradeType As String = "" & rs1("TradeType")   '2
                Dim sTxnNo As String = "" & rs1("TxnNo") '60
                Dim sRTxnNO As String = "" & rs1("RTxnNO") '60
                Dim iTradeAmt As Int32 = ValFS("" & rs1("TradeAmt"))
                Dim iDebitAmt As Int32 = ValFS("" & rs1("DebitAmt"))
                Dim iRedeemAmt As Int32 = ValFS("" & rs1("RedeemAmt"))
                Dim sRemark As String = ValFS("" & rs1("Remark")) '60

                ' Detail widths add up to 1+20+8+8+6+20+32+32+1+2+60+60+10+10+10+68 = 348,
                ' matching header and trailer when each field fills its width.
                sText = "I"
                sText = sText & FixLenLeft("JKOS", 20)
                sText = sText & sOPDate '8
                sText = sText & sTradeDate
                sText = sText & sTradeTime  '6
                sText = sText & FixLenLeft(sMerchantID, 20)
                sText = sText & FixLenLeft(sStoreID, 32)
                sText = sText & FixLenLeft(sPOSID, 32)
                sText = sText & "2"
                sText = sText & FixLenLeft(sTradeType, 2) '2
                sText = sText & FixLenLeft(sTxnNo, 60)  '60

                sText = sText & FixLenLeft(sRTxnNO, 60) '60
                ' Math.Abs drops the sign, so an amount of -150 is written the same as 150,
                ' followed by two zero digits.
                sText = sText & FixLenRightWith0(Math.Abs(iTradeAmt), 8) & "00"
                sText = sText & FixLenRightWith0(Math.Abs(iDebitAmt), 8) & "00"
                sText = sText & FixLenRightWith0(Math.Abs(iRedeemAmt), 8) & "00"
                sText = sText & New String(" ", 68)
                bmBase.WriteText(sText, sPackFile, Nothing)
                rs1.MoveNext()
            Loop
            '要有這個計數是因為交易交換檔的編號
            sText = "T" & FixLenRightWith0(iCount, 8)
            sText = sText & New String(" ", 339)
            bmBase.WriteText(sText, sPackFile, Nothing)
            ' Marking SEND with the file name lets a later run on the same day find these rows
            ' through sendFile and pack them again.
            sSQL = "update txndata set sendflag = 'SEND' ,  sendDate =  " & bmBase.QuotStr(bmBase.FormatFS(Now, "yyyy/MM/dd HH:mm"), False) & _
                   ", sendFile = " & bmBase.QuotStr(bmBase.GetFileName(sPackFile), False) & _
                   " where sendflag = 'PACK'  " & _
                   " and MerchantID = " & bmBase.QuotStr(sMerchantID, False)
            fc.Execute(sSQL, 0)
            ' The merchant cursor advances only after the file is finished and its rows are
            ' marked.
            rsTemp.MoveNext()
            bmBase.WriteLog(bmBase.GetFileName(sPackFile) & "已轉出,筆數為:" & iCount)
        Loop
        bmBase.WriteLog("檔案轉出作業完成!")
L0:
        On Error GoTo 0
        Exit Sub
L3:
        ErrorSave("fmMain_GenTxnFile", "")
        Resume L0

    End Sub
    Private Sub SendFile()
        On Error GoTo L1
        bmBase.WriteLog("開始檔案上傳作業*******************")
        Dim sHost As String = bmBase.getIni("FTPHost")
        Dim sUser As String = bmBase.getIni("FTPUser")
        Dim sPassword As String = bmBase.getIni("FTPPassword")
        ' Without a host, or when opening or changing directory fails, nothing is uploaded and the
        ' files stay in FtpDir for the next run.
        If sHost = "" Then
            GoTo L0
        End If

        Dim ftp As New FitsFTP(sHost, sUser, sPassword, "", "")
        If Not ftp.Open() Then
            GoTo L0
        End If
        Dim sUploadDir = bmBase.getIni("UploadDir")
        If sUploadDir = "" Then
            sUploadDir = "."
        End If
        If Not ftp.ChDir(sUploadDir) Then
            ftp.Close()
            GoTo L0
        End If
        ' Every file in FtpDir is sent, including files left by earlier failed uploads. Only a
        ' successful upload moves the file to Log (over a copy sent earlier the same day), so
        ' failed files are tried again next time.
        Dim sFileList() As String = System.IO.Directory.GetFiles(mFilePath)
        ' A file is moved out of FtpDir only after PutFile reports success.
        For Each sFile In sFileList
            If ftp.PutFile(sFile, bmBase.GetFileName(sFile), "") Then
                bmBase.WriteLog(bmBase.GetFileName(sFile) & "上傳成功!")
                My.Computer.FileSystem.MoveFile(sFile, bmBase.AddBackslash(mLogPath, "\") & bmBase.GetFileName(sFile), True)
            Else
                bmBase.WriteLog(bmBase.GetFileName(sFile) & "上傳失敗!")
            End If
        Next
        ftp.Close()
        bmBase.WriteLog("檔案上傳作業完成!")
L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("fmMain_SendFile", "")
        ' Closes the connection when an error happens partway through, before SendFile returns.
        If ftp IsNot Nothing Then ftp.Close()
        Resume L0

    End Sub
    Private Sub cmdResend_Click(sender As Object, e As EventArgs) Handles cmdResend.Click
        On Error GoTo L1

        ' Passes the sentinel date that GenTxnFile reads as "all unsent rows up to yesterday"
        ' rather than as a real operating date.
        GenTxnFile(bmBase.CVDate("2000/01/01"))
        SendFile()
        frmMsg.ShowMsg("補傳工作完成", 10, False)
L0:
        On Error GoTo 0
        Exit Sub
L1:
        ErrorSave("fmMain_SendFile", "")
        Resume L0

    End Sub

End Class
