' Fills C1FlexGridClassic grids: it appends timestamped log lines, lists the files in a folder,
' builds headers from a format string with alignment prefixes, and loads query results from
' goFC.Execute. Query results can replace the whole grid (FGLoad), be inserted below the current
' row (FGAddRow), or replace the current row (FGLoadRow). Each row is built as one tab-separated
' string and passed to AddItem, which splits it into cells from the first column. Rows added by
' FGAddRow and FGLoadRow get FGROWQUERY in RowData. Loading turns Redraw off and restores it at
' the exit label, so the grid is repainted once at the end.
Option Compare Text

Imports C1.Win.C1FlexGrid.Classic
Imports C1.Win.C1FlexGrid

Module GridFunc
    Public Const FGROWQUERY = 9
    Public Const FGROWADDNEW = 1
    Public Const FGROWUPDATE = 2
    Public Const FGROWDELETE = -1

    ''' <summary>
    ''' Passing an empty type and an empty message clears the grid down to its header row. Otherwise
    ''' three cells are appended, time, type and message, and the cursor moves to the new row so the
    ''' newest entry is selected.
    ''' </summary>
    Public Sub writeFGLog(ByRef pFG As C1FlexGridClassic, ByVal psType As String, ByVal psMessage As String)
        On Error GoTo ErrorHandler
        Dim lsLine As String
        If psType = "" And psMessage = "" Then
            pFG.Rows = 1
            Return
        End If

        lsLine = Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & psType & vbTab & psMessage
        pFG.AddItem(lsLine)
        pFG.Row = pFG.Rows - 1
        WriteLog(psType & ":" & psMessage)

ExitHandler:
        On Error Resume Next
        Return

ErrorHandler:
        ErrorSave("writeFGLog", "")
        Resume Next
    End Sub

    ''' <summary>
    ''' Clears the grid to the header before checking the folder, so a missing folder leaves an
    ''' empty list. psFileType is a GetFiles search pattern such as "*.txt"; column 0 shows the file
    ''' name, and RowData keeps the full path so a selected row can be turned back into a file.
    ''' </summary>
    Public Sub FGListDirFiles(ByVal pvDir As String, ByVal pFG As C1FlexGridClassic, ByVal psFileType As String)
        On Error GoTo ErrorHandler
        Dim di As System.IO.DirectoryInfo
        Dim files() As System.IO.FileInfo
        Dim file As System.IO.FileInfo
        Dim lsLine As String

        pFG.Rows = 1
        If DirExists(pvDir) = False Then Return
        di = New System.IO.DirectoryInfo(pvDir)
        files = di.GetFiles(psFileType)

        For Each file In files
            lsLine = ""
            lsLine &= file.Name & vbTab
            If lsLine Is Nothing Then lsLine = ""
            pFG.AddItem(lsLine)
            pFG.RowData(pFG.Rows - 1) = file.FullName
        Next file

ExitHandler:
        On Error Resume Next
        Return

ErrorHandler:
        ErrorProc("FGListDirFiles")
        Resume Next
    End Sub

    ''' <summary>
    ''' Example: "&lt;Name|^Qty|&gt;Price" gives 3 columns captioned Name, Qty and Price, aligned
    ''' left, center and right, while the header cells are always centered. A field without a prefix
    ''' keeps its whole text as the caption and is left-aligned. An empty string only makes sure one
    ''' fixed row exists.
    ''' </summary>
    Public Sub FGSetHeader(ByRef pFG As C1FlexGridClassic, ByVal psFormatString As String)
        '定義Header, 語法<header1|^header2|>header3, <aleft ^center >right
        On Error GoTo ErrorHandler
        Dim lvFieldList As String()
        Dim liIdx As Integer
        Dim lsAlign As String
        If pFG.Rows = 0 Then pFG.Rows = 1
        pFG.FixedRows = 1
        If psFormatString = "" Then Exit Sub
        lvFieldList = psFormatString.Split("|")
        pFG.Cols = lvFieldList.Length

        For liIdx = 0 To lvFieldList.Length - 1
            pFG.ColumnCollection(liIdx).TextAlignFixed = TextAlignEnum.CenterCenter
            lsAlign = Mid(lvFieldList(liIdx), 1, 1)
            Select Case lsAlign
                Case "<"
                    lvFieldList(liIdx) = Mid(lvFieldList(liIdx), 2)
                    pFG.ColumnCollection(liIdx).TextAlign = TextAlignEnum.LeftCenter
                Case ">"
                    lvFieldList(liIdx) = Mid(lvFieldList(liIdx), 2)
                    pFG.ColumnCollection(liIdx).TextAlign = TextAlignEnum.RightCenter
                Case "^"
                    lvFieldList(liIdx) = Mid(lvFieldList(liIdx), 2)
                    pFG.ColumnCollection(liIdx).TextAlign = TextAlignEnum.CenterCenter
                Case Else
                    pFG.ColumnCollection(liIdx).TextAlign = TextAlignEnum.LeftCenter
            End Select
            pFG.ColumnCollection(liIdx).Caption = lvFieldList(liIdx)
        Next

ExitHandler:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("FGSetHeader")
        Resume Next
    End Sub

    ''' <summary>
    ''' Inserts each record just below the current row, in query order, and leaves the cursor on the
    ''' last one. For example, with Row 3 in a 10-row grid, 2 records go to rows 4 and 5, and Row
    ''' ends at 5.
    ''' </summary>
    Public Sub FGAddRow(ByVal pFG As C1FlexGridClassic, ByVal psSQL As String, Optional ByRef piRecCount As Integer = 0)
        On Error GoTo ErrorHandler
        Dim lhRs As FitsRS = Nothing
        Dim lsLine As String
        Dim liIdx As Integer
        Dim liColCount As Integer
        Dim liRow As Integer
        Dim liCount As Integer
        ' A negative Row means no current row to insert after; piRecCount is set only after a full
        ' load, so it keeps its old value on every early exit.
        If pFG.Row < 0 Then GoTo ExitHandler

        lhRs = goFC.Execute(psSQL, 0)
        If lhRs Is Nothing Then GoTo ExitHandler

        pFG.Redraw = RedrawSettings.flexRDNone
        If lhRs.EOF Then GoTo ExitHandler
        liRow = pFG.Row
        liCount = 0
        liColCount = lhRs.FieldCount - 1
        Do Until lhRs.EOF
            lsLine = ""
            For liIdx = 0 To liColCount
                lsLine = lsLine & lhRs(liIdx) & vbTab
            Next liIdx
            '由目前Row,insert新的一行,正在新增時
            If liRow = pFG.Rows - 1 Then
                '原來一筆沒有時, 就@#
                pFG.AddItem(lsLine)
                '可以Focus到新的row的subitem
                pFG.Row = pFG.Rows - 1
            Else
                pFG.AddItem(lsLine, liRow + 1)
                pFG.Row = liRow + 1
            End If
            pFG.RowData(pFG.Row) = FGROWQUERY
            liCount = liCount + 1
            liRow = liRow + 1
            lhRs.MoveNext()
        Loop
        piRecCount = liCount

ExitHandler:
        On Error Resume Next
        ' On Error Resume Next lets Close be skipped quietly when Execute returned Nothing.
        lhRs.Close()
        pFG.Redraw = RedrawSettings.flexRDDirect
        Return

ErrorHandler:
        ErrorProc("FGAddRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' Replaces the current row with the query result. For example, with Row 4 and 1 record, row 4
    ''' is rewritten and Row stays 4; with 2 records they take rows 4 and 5 and Row ends at 5. An
    ''' empty result exits before RemoveItem, so the row is kept unchanged.
    ''' </summary>
    Public Sub FGLoadRow(ByVal pFG As C1FlexGridClassic, ByVal psSQL As String, Optional ByRef piRecCount As Integer = 0)
        '與FGLoad不同是Select一Row
        On Error GoTo ErrorHandler
        Dim lhRs As FitsRS = Nothing, liIdx
        Dim liColCount, liRow
        Dim liCount As Integer
        Dim lsLine
        If pFG.Row < 0 Then GoTo ExitHandler

        lhRs = goFC.Execute(psSQL, 0)
        If lhRs Is Nothing Then GoTo ExitHandler

        pFG.Redraw = RedrawSettings.flexRDNone
        If lhRs.EOF Then GoTo ExitHandler
        liRow = pFG.Row
        liCount = 0
        '將此行清除
        pFG.RemoveItem(liRow)

        liColCount = lhRs.FieldCount - 1
        Do Until lhRs.EOF
            lsLine = ""
            For liIdx = 0 To liColCount
                ' Appending "" makes each field a string before the tab is added.
                lsLine = lsLine & lhRs.Item(liIdx) & "" & vbTab
            Next liIdx
            pFG.AddItem(lsLine, liRow)
            pFG.RowData(liRow) = FGROWQUERY
            liCount = liCount + 1
            liRow = liRow + 1
            lhRs.MoveNext()
        Loop
        piRecCount = liCount
        '修正#1
        pFG.Row = liRow - 1

ExitHandler:
        On Error Resume Next
        lhRs.Close()
        pFG.Redraw = RedrawSettings.flexRDDirect
        Return

ErrorHandler:
        ErrorProc("FGLoadRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs the query and hands the record set to the RS overload. This overload closes the record
    ''' set afterwards, while the RS overload leaves that to its caller.
    ''' </summary>
    Public Sub FGLoad(ByRef pFG As C1FlexGridClassic, ByVal psSQL As String)
        On Error GoTo ErrorHandler
        Dim lhRs As FitsRS = Nothing
        lhRs = goFC.Execute(psSQL, 0)
        pFG.Redraw = RedrawSettings.flexRDNone
        FGLoad(pFG, lhRs)
        pFG.Redraw = RedrawSettings.flexRDBuffered

ExitHandler:
        On Error Resume Next
        lhRs.Close()
        Return

ErrorHandler:
        ErrorProc("FGLoad(SQL)")
        Resume Next
    End Sub

    ''' <summary>
    ''' Cuts the grid back to its fixed rows and sets the column count to the field count. A Nothing
    ''' or empty record set leaves only the header and the old column count. Fields are joined with
    ''' tabs and no trailing tab, so each field lands in its own column.
    ''' </summary>
    Public Sub FGLoad(ByRef pFG As C1FlexGridClassic, ByVal pRS As IRecordSetBase)
        On Error GoTo ErrorHandler
        Dim lsLine As String, liIdx As Integer

        '先保留Fix Rows
        pFG.Rows = pFG.FixedRows
        If pRS Is Nothing OrElse pRS.EOF Then Exit Sub

        pFG.Cols = pRS.FieldCount
        Do Until pRS.EOF
            lsLine = ""
            For liIdx = 0 To pRS.FieldCount - 1
                If liIdx = 0 Then
                    lsLine = pRS.Item(liIdx)
                Else
                    lsLine = lsLine & vbTab & pRS.Item(liIdx)
                End If
            Next

            pFG.AddItem(lsLine)
            pRS.MoveNext()
        Loop

ExitHandler:
        On Error Resume Next
        Return

ErrorHandler:
        ErrorProc("FGLoad(RS)")
        Resume Next
    End Sub

End Module
