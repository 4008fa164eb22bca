' An on-screen keypad dialog collects digits, uppercase letters and a few symbols into one text
' box, txtKey. Callers open it modally through ShowInput, ShowInput2 or EnterPWD: each resets the
' accepted flag, preloads the box and blocks on ShowDialog. Every character button goes through
' KeyIn, which appends only when the result still fits txtKey.MaxLength. OK and Exit hide the form
' rather than close it, which ends ShowDialog and leaves the instance reusable. The caller then
' reads the text through a ByRef argument and gets True only when OK was pressed. Option Compare
' Text makes string comparisons in this file case-insensitive.
Option Compare Text

Public Class frmANumKey
    ''' <summary>
    ''' Text supplied by the latest Show call; initForm copies it into txtKey, but the Show
    ''' functions also set txtKey directly.
    ''' </summary>
    Private msDefault As String = ""
    ''' <summary>
    ''' Tells the Show functions, after ShowDialog returns, whether the dialog ended through OK
    ''' (True) or Exit (False).
    ''' </summary>
    Private mbInputOK As Boolean = False

    '切換【英數鍵盤】//Copy from Kernel KeyBoard
    Private Const KL_NAMELENGTH = 9
    Private Const HKL_NEXT As Integer = 1
    Private Const HKL_PREV As Integer = 0
    Private Declare Function ActivateKeyboardLayout Lib "user32" (ByVal HKL As Integer, ByVal flags As Integer) As Integer
    Private Declare Function GetKeyboardLayout Lib "user32" (ByVal dwLayout As Integer) As Integer
    Private Declare Function GetKeyboardLayoutName Lib "user32" Alias "GetKeyboardLayoutNameA" (ByVal pwszKLID As String) As Integer

    ''' <summary>
    ''' Reads the current keyboard layout handle and its name through user32, then tests whether the
    ''' name starts with "0000"; any error is logged through ErrorProc.
    ''' </summary>
    Private Sub SwitchKB()
        On Error GoTo L1

        Dim KID As Integer
        Dim KBName As String = ""

        KID = GetKeyboardLayout(0)
        GetKeyboardLayoutName(KBName)


        If LeftFS(KBName, 4) = "0000" Then 'English 
        Else 'Tranditional Chinese
        End If

L0:
        On Error Resume Next

        Exit Sub
L1:
        ' Logs under this method's name, then leaves through L0, where On Error Resume Next
        ' replaces the active handler before Exit Sub.
        ErrorProc("frmANumKey_SwitchKB")
        GoTo L0
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs once from New, when msDefault is still "", so the box starts empty with the flag False,
    ''' the form centered by CCenterForm and the caption blank.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo L1

        Me.Cursor = Cursors.WaitCursor

        Me.txtKey.Text = msDefault
        ' Puts the caret after the last character, e.g. "12" gives 2, so typed keys continue at
        ' the end.
        Me.txtKey.SelectionStart = Len(txtKey.Text)
        Me.mbInputOK = False

        CCenterForm(Me)

        Me.Text = ""

        Me.Cursor = Cursors.Default

L0:
        On Error Resume Next

        Exit Sub
L1:
        ErrorSave("initForm", "")
        GoTo L0
        Resume Next
    End Sub

    ''' <summary>
    ''' Enter on the form acts as OK: it accepts the text and hides the dialog.
    ''' </summary>
    Private Sub fmKB_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            Me.cmdOK.PerformClick()
        End If
    End Sub

    Private Sub frmANumKey_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub


    ''' <summary>
    ''' Clears the flag and hides, which ends ShowDialog; the calling Show function still copies
    ''' txtKey.Text into its ByRef argument but returns False.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        On Error Resume Next
        mbInputOK = False
        Me.txtKey.Focus()
        Me.Hide()
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        txtKey.Text = ""
        txtKey.Focus()
    End Sub

    ''' <summary>
    ''' Drops the last character: "A12" has length 3, so Mid(…, 1, 2) gives "A1"; an empty box stays
    ''' unchanged.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Dim lsTemp As String = txtKey.Text
        Dim lnLen As Integer = txtKey.TextLength
        If lnLen > 0 Then
            lsTemp = Mid(lsTemp, 1, lnLen - 1)
            txtKey.Text = lsTemp
        End If

        ' Focus and caret return to the end of the box so later key presses append after the last
        ' character.
        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub


    ''' <summary>
    ''' Builds the candidate string first and commits it only if it fits MaxLength: with MaxLength 4
    ''' and "1234", pressing 5 makes 5 characters, so the text stays "1234". Focus and caret move to
    ''' the end either way.
    ''' </summary>
    Private Sub KeyIn(psKey As String)
        Dim lsText As String = ""

        lsText = txtKey.Text & psKey
        If Len(lsText) <= txtKey.MaxLength Then
            txtKey.Text = lsText
        End If

        txtKey.Focus()
        txtKey.SelectionStart = txtKey.Text.Length
    End Sub

    ''' <summary>
    ''' Each digit button passes its own digit to KeyIn.
    ''' </summary>
    Private Sub cmdNum0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum0.Click
        KeyIn("0")
    End Sub

    Private Sub cmdNum1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum1.Click
        KeyIn("1")
    End Sub

    Private Sub cmdNum2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum2.Click
        KeyIn("2")
    End Sub

    Private Sub cmdNum3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum3.Click
        KeyIn("3")
    End Sub

    Private Sub cmdNum4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum4.Click
        KeyIn("4")
    End Sub

    Private Sub cmdNum5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum5.Click
        KeyIn("5")
    End Sub

    Private Sub cmdNum6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum6.Click
        KeyIn("6")
    End Sub

    Private Sub cmdNum7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum7.Click
        KeyIn("7")
    End Sub

    Private Sub cmdNum8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum8.Click
        KeyIn("8")
    End Sub

    Private Sub cmdNum9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNum9.Click
        KeyIn("9")
    End Sub

    ''' <summary>
    ''' mbInputOK is set True only here. Exit and each opening of the keypad set it False.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        On Error Resume Next
        mbInputOK = True
        txtKey.Focus()
        Hide()
    End Sub

    ''' <summary>
    ''' Result is an Object holding a Boolean. Clears label and caption, preloads psDefault, removes
    ''' masking and shows modally; an exception from ShowDialog is caught and ignored, after which
    ''' psInputText still gets the box's current text and the result reflects mbInputOK.
    ''' </summary>
    Public Function ShowInput(ByRef psInputText As String, Optional psDefault As String = "") As Object
        ShowInput = False
        msDefault = psDefault
        mbInputOK = False

        lblMsg.Text = ""
        Me.Text = ""
        txtKey.Text = psDefault

        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        Try
            ' Masking must be cleared here because EnterPWD sets "*" on the same instance.
            txtKey.PasswordChar = vbNullChar
            Me.ShowDialog()
        Catch ex As Exception

        End Try
        psInputText = txtKey.Text

        If mbInputOK Then ShowInput = True
    End Function

    ''' <summary>
    ''' Works like ShowInput, except that psLabel becomes both the label text and the window
    ''' caption.
    ''' </summary>
    Public Function ShowInput2(ByRef psInputText As String, psLabel As String, Optional psDefault As String = "") As Object
        ShowInput2 = False
        msDefault = psDefault
        mbInputOK = False

        lblMsg.Text = psLabel
        txtKey.Text = psDefault

        Me.Text = psLabel
        txtKey.Focus()
        txtKey.SelectionStart = Len(txtKey.Text)

        Try
            txtKey.PasswordChar = vbNullChar
            Me.ShowDialog()
        Catch ex As Exception

        End Try
        psInputText = txtKey.Text

        If mbInputOK Then ShowInput2 = True
    End Function

    ''' <summary>
    ''' Always starts with an empty box; psDefault only goes to msDefault. Input is masked with "*".
    ''' Label and caption keep whatever an earlier call left. If an error occurs before the flag is
    ''' checked, ErrorProc logs it and the result stays False.
    ''' </summary>
    Public Function EnterPWD(ByRef psInputText As String, Optional psDefault As String = "") As Object
        On Error GoTo L1
        EnterPWD = False
        mbInputOK = False
        txtKey.Text = ""
        msDefault = psDefault
        txtKey.PasswordChar = "*"

        Me.ShowDialog()

        psInputText = txtKey.Text

        If mbInputOK Then EnterPWD = True

L0:
        On Error Resume Next


        Exit Function
L1:
        ErrorProc("EnterPWD")
        GoTo L0
        Resume Next
    End Function

    ''' <summary>
    ''' Each letter button passes its uppercase letter to KeyIn.
    ''' </summary>
    Private Sub cmdKeyA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKeyA.Click
        KeyIn("A")
    End Sub

    Private Sub pnlKey_Paint(sender As Object, e As PaintEventArgs) Handles pnlKey.Paint

    End Sub

    Private Sub cmdKeyQ_Click(sender As Object, e As EventArgs) Handles cmdKeyQ.Click
        KeyIn("Q")
    End Sub

    Private Sub cmdKeyZ_Click(sender As Object, e As EventArgs) Handles cmdKeyZ.Click
        KeyIn("Z")
    End Sub

    Private Sub cmdKeyW_Click(sender As Object, e As EventArgs) Handles cmdKeyW.Click
        KeyIn("W")
    End Sub

    Private Sub cmdKeyE_Click(sender As Object, e As EventArgs) Handles cmdKeyE.Click
        KeyIn("E")
    End Sub

    Private Sub cmdKeyR_Click(sender As Object, e As EventArgs) Handles cmdKeyR.Click
        KeyIn("R")
    End Sub

    Private Sub cmdKeyT_Click(sender As Object, e As EventArgs) Handles cmdKeyT.Click
        KeyIn("T")
    End Sub

    Private Sub cmdKeyY_Click(sender As Object, e As EventArgs) Handles cmdKeyY.Click
        KeyIn("Y")
    End Sub

    Private Sub cmdKeyU_Click(sender As Object, e As EventArgs) Handles cmdKeyU.Click
        KeyIn("U")
    End Sub

    Private Sub cmdKeyI_Click(sender As Object, e As EventArgs) Handles cmdKeyI.Click
        KeyIn("I")
    End Sub

    Private Sub cmdKeyO_Click(sender As Object, e As EventArgs) Handles cmdKeyO.Click
        KeyIn("O")
    End Sub

    Private Sub cmdKeyP_Click(sender As Object, e As EventArgs) Handles cmdKeyP.Click
        KeyIn("P")
    End Sub

    ''' <summary>
    ''' cmdKey1 through cmdKey7 enter symbols (%, /, ., -, :, _, +), not digits; the digits come
    ''' from cmdNum0 to cmdNum9.
    ''' </summary>
    Private Sub cmdKey1_Click(sender As Object, e As EventArgs) Handles cmdKey1.Click
        KeyIn("%")
    End Sub

    Private Sub cmdKeyS_Click(sender As Object, e As EventArgs) Handles cmdKeyS.Click
        KeyIn("S")
    End Sub

    Private Sub cmdKeyD_Click(sender As Object, e As EventArgs) Handles cmdKeyD.Click
        KeyIn("D")
    End Sub

    Private Sub cmdKeyF_Click(sender As Object, e As EventArgs) Handles cmdKeyF.Click
        KeyIn("F")
    End Sub

    Private Sub cmdKeyG_Click(sender As Object, e As EventArgs) Handles cmdKeyG.Click
        KeyIn("G")
    End Sub

    Private Sub cmdKeyH_Click(sender As Object, e As EventArgs) Handles cmdKeyH.Click
        KeyIn("H")
    End Sub

    Private Sub cmdKeyJ_Click(sender As Object, e As EventArgs) Handles cmdKeyJ.Click
        KeyIn("J")
    End Sub

    Private Sub cmdKeyK_Click(sender As Object, e As EventArgs) Handles cmdKeyK.Click
        KeyIn("K")
    End Sub

    Private Sub cmdKeyL_Click(sender As Object, e As EventArgs) Handles cmdKeyL.Click
        KeyIn("L")
    End Sub

    Private Sub cmdKeyX_Click(sender As Object, e As EventArgs) Handles cmdKeyX.Click
        KeyIn("X")
    End Sub

    Private Sub cmdKeyC_Click(sender As Object, e As EventArgs) Handles cmdKeyC.Click
        KeyIn("C")
    End Sub

    Private Sub cmdKeyV_Click(sender As Object, e As EventArgs) Handles cmdKeyV.Click
        KeyIn("V")
    End Sub

    Private Sub cmdKeyB_Click(sender As Object, e As EventArgs) Handles cmdKeyB.Click
        KeyIn("B")
    End Sub

    Private Sub cmdKeyN_Click(sender As Object, e As EventArgs) Handles cmdKeyN.Click
        KeyIn("N")
    End Sub

    Private Sub cmdKeyM_Click(sender As Object, e As EventArgs) Handles cmdKeyM.Click
        KeyIn("M")
    End Sub

    Private Sub cmdKey3_Click(sender As Object, e As EventArgs) Handles cmdKey3.Click
        KeyIn(".")
    End Sub

    Private Sub cmdKey2_Click(sender As Object, e As EventArgs) Handles cmdKey2.Click
        KeyIn("/")
    End Sub

    Private Sub cmdKey4_Click(sender As Object, e As EventArgs) Handles cmdKey4.Click
        KeyIn("-")
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first, because initForm reads txtKey and centers the already
    ''' built form.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'init Form
        InitializeComponent()

        initForm()

    End Sub

    Private Sub cmdKey5_Click(sender As Object, e As EventArgs) Handles cmdKey5.Click
        KeyIn(":")
    End Sub

    Private Sub cmdKey6_Click(sender As Object, e As EventArgs) Handles cmdKey6.Click
        KeyIn("_")
    End Sub

    Private Sub cmdKey7_Click(sender As Object, e As EventArgs) Handles cmdKey7.Click
        KeyIn("+")
    End Sub
End Class
