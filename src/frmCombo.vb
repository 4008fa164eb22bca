' A modal picker that lists code and description pairs in the fgCode grid and hands the clicked
' row back to the caller. Callers fill the grid by one of three routes: a record set (PickRST), an
' SQL string (PickItem, PickSQL), or repeated AddItem calls before PickF1, PickList or SelectItem.
' Each Pick method clears mbPicked, shows the form modally and, once it is hidden again, copies
' msF1 and msF2 into its ByRef arguments only if a row was clicked. Escape and cmdExit hide the
' form without setting mbPicked. Every path uses Hide rather than Close, so ShowDialog returns and
' the same instance can be shown again.
Option Compare Text

Public Class frmCombo
    ''' <summary>
    ''' Set only by fgCode_Click. Each Pick method clears it before showing the form, so a pick from
    ''' an earlier call is not reported again.
    ''' </summary>
    Private mbPicked As Boolean = False
    Private msF1 As String = ""
    ''' <summary>
    ''' Assigned only when the grid has more than one column, so a one-column pick leaves the value
    ''' from an earlier pick in place.
    ''' </summary>
    Private msF2 As String = ""


    Public Function PickRST(ByVal pRST As IRecordSetBase, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo L0

        ' On any error, ErrorProc runs and the function exits with this False.
        PickRST = False
        mbPicked = False

        GridFunc.FGLoad(fgCode, pRST)
        If psHead1 <> "" Then
            fgCode(0, 0) = psHead1
            ' Only column 0 is re-sized, so a long heading still fits in that column.
            fgCode.AutoSize(0)
        End If
        If psHead2 <> "" Then fgCode(0, 1) = psHead2

        Me.ShowDialog()

        ' When nothing was picked, the ByRef arguments keep whatever value the caller passed in.
        If mbPicked = False Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickRST = True
        Exit Function

L0:     Call ErrorProc("fmComBo_PickRST")
        Exit Function
        Resume Next
    End Function

    Public Function PickF1(ByRef psPickItem As String, Optional ByVal psHead1 As String = "") As Boolean
        On Error GoTo L1
        PickF1 = False
        mbPicked = False

        If psHead1 <> "" Then
            Me.fgCode(0, 0) = psHead1
        Else
            Me.fgCode(0, 0) = _T("請選取項目", "")
        End If

        ' The grid shows only codes here. The description column stays hidden while the dialog is
        ' open.
        Me.fgCode.ColHidden(1) = True
        Me.ShowDialog()

        If mbPicked = False Then GoTo L0
        psPickItem = msF1
        PickF1 = True
L0:     On Error Resume Next
        ' Runs on every way out, so the pickers after this one show the description column again.
        Me.fgCode.ColHidden(1) = False
        Exit Function
L1:     Call ErrorProc("PickF1") : GoTo L0
        Resume Next
    End Function

    ''' <summary> 從 'fgCode' 在使用者按下 'cmdExit' 前,連續傳回使用者選取的項目.</summary>
    ''' <param name="psPickF1">使用者選取的項目(欄1)</param>
    ''' <param name="psPickF2">使用者選取的項目(欄2)</param>
    ''' <param name="psHead1">欄1標題</param>
    ''' <param name="psHead2">欄2標題</param>
    ''' <returns>使用者選取一項目為 True. 使用者離開為 False </returns>
    Public Function PickList(ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo L1
        ' Unlike PickRST and PickSQL, this shows whatever rows AddItem has already put in the grid
        ' and loads nothing itself. SelectItem behaves the same way.
        PickList = False
        mbPicked = False

        If psHead1 <> "" Then Me.fgCode(0, 0) = psHead1
        If psHead2 <> "" Then Me.fgCode(0, 1) = psHead2

        Me.ShowDialog()

        If mbPicked = False Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickList = True
L0:     On Error Resume Next
        Exit Function
L1:     Call ErrorProc("PickList") : GoTo L0
        Resume Next
    End Function


    Public Sub AddItem(ByVal psItem As String, Optional ByVal psDscp As String = "")
        On Error GoTo L1
        Dim lsTxt As String
        lsTxt = psItem
        ' A classic FlexGrid AddItem splits its text on tabs into cells, so the description lands
        ' in column 1. With no description, only column 0 is filled.
        If psDscp <> "" Then lsTxt = lsTxt & vbTab & psDscp
        Me.fgCode.AddItem(lsTxt)
        Me.fgCode.AutoSize(0)
L0:     On Error Resume Next
        Exit Sub
L1:     Call ErrorProc("AddItem") : GoTo L0
        Resume Next
    End Sub

    Public Function SelectItem(ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo L1
        SelectItem = False
        mbPicked = False

        If psHead1 <> "" Then Me.fgCode(0, 0) = psHead1
        If psHead2 <> "" Then Me.fgCode(0, 1) = psHead2

        Me.ShowDialog()

        If mbPicked = False Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        SelectItem = True
L0:     On Error Resume Next
        Exit Function
L1:     Call ErrorProc("SelectItem") : GoTo L0
        Resume Next
    End Function


    Public Function PickItem(ByVal psSQL As String, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo L1
        PickItem = False
        mbPicked = False

        ' The headings are written after the load, so the caller's text replaces any heading the
        ' load put in row 0.
        GridFunc.FGLoad(fgCode, psSQL)
        If psHead1 <> "" Then Me.fgCode(0, 0) = psHead1
        If psHead2 <> "" Then Me.fgCode(0, 1) = psHead2

        Me.ShowDialog()

        If mbPicked = False Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickItem = True
L0:     On Error Resume Next
        Exit Function
L1:     Call ErrorProc("fmCombo_PickItem") : GoTo L0
        Resume Next
    End Function

    Public Function PickSQL(ByVal psSQL As String, ByRef psPickF1 As String, Optional ByRef psPickF2 As String = "", Optional ByVal psHead1 As String = "", Optional ByVal psHead2 As String = "") As Boolean
        On Error GoTo L1
        PickSQL = False
        mbPicked = False

        GridFunc.FGLoad(fgCode, psSQL)
        If psHead1 <> "" Then Me.fgCode(0, 0) = psHead1
        If psHead2 <> "" Then Me.fgCode(0, 1) = psHead2

        Me.ShowDialog()

        If mbPicked = False Then Exit Function
        psPickF1 = msF1
        psPickF2 = msF2
        PickSQL = True
L0:     On Error Resume Next
        Exit Function
L1:     Call ErrorProc("fmCombo_PickSQL") : GoTo L0
        Resume Next

    End Function

    Private Sub frmCombo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview, set in initForm, lets this handler see Escape even while the grid has focus.
        On Error Resume Next
        Select Case e.KeyCode
            Case Keys.Escape : Me.Hide()
        End Select
    End Sub

    Private Sub frmCombo_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo L0
        RBottomForm(Me)
        Exit Sub
L0:     Call ErrorProc("frmComBo_Load")
        Exit Sub
        Resume Next
    End Sub

    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        On Error Resume Next
        Dim liCurTopRow As Integer
        Dim liNum As Integer

        liCurTopRow = Me.fgCode.TopRow
        ' Gives one page as the number of rows that fit in the grid, minus one. For example, a
        ' height of 300 with rows of 20 gives 15 - 1 = 14. Math.Round rounds a half to the even
        ' number.
        liNum = Math.Round((Me.fgCode.Height) / (Me.fgCode.RowHeight(0)), 0) - 1
        ' If every row already fits on one page, there is nothing to scroll.
        If Me.fgCode.Rows < liNum Then Exit Sub
        ' With TopRow 1, 14 rows per page and 40 rows, the top row moves to 15. Once the next page
        ' would start past the last row, it wraps back to row 1, the first data row.
        If liCurTopRow + liNum < Me.fgCode.Rows Then
            Me.fgCode.TopRow = liCurTopRow + liNum
        Else
            Me.fgCode.TopRow = 1
        End If
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Me.Hide()
    End Sub

    Private Sub fgCode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgCode.Click
        On Error GoTo L1

        ' MouseRow is 0 on the header and negative below the last row, so those clicks pick
        ' nothing.
        If Me.fgCode.MouseRow < 1 Then Exit Sub

        mbPicked = True

        ' The values come from the current Row, which the click has just moved to the clicked
        ' line.
        msF1 = Me.fgCode(Me.fgCode.Row, 0)
        If Me.fgCode.Cols > 1 Then msF2 = Me.fgCode(Me.fgCode.Row, 1)

        Me.Hide()
L0:     On Error Resume Next
        Exit Sub
L1:     Call ErrorProc("fgCode_Click") : GoTo L0
        Resume Next
    End Sub

    Private Sub initForm()
        On Error GoTo L1

        ' The sizer is switched off while the grid is laid out. L0 switches it back on, on both
        ' the normal path and the error path.
        Me.C1SizerLight1.Enabled = False
        Me.Text = _T("選取項目輔助視窗", "")
        Me.fgCode(0, 0) = _T("代碼", "")
        Me.fgCode(0, 1) = _T("說明", "")
        Me.fgCode.Cols = 2
        Me.fgCode.ColWidth(0) = 120
        Me.fgCode.ColAlignment(0) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignLeftCenter
        Me.fgCode.ColAlignment(1) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignLeftCenter
        ' Keeps only the header row, so a new form starts with an empty list.
        Me.fgCode.Rows = 1

        Me.KeyPreview = True
L0:     On Error Resume Next
        Me.C1SizerLight1.Enabled = True
        Exit Sub
L1:     Call ErrorProc("initForm") : GoTo L0
        Resume Next
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Must run after InitializeComponent, because it sets up controls that the designer
        ' creates.
        Call initForm()
    End Sub
End Class
