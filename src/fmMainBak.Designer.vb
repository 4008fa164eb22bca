<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmMainBak
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意:  以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.cmdExec = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtCount = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.cmdResend = New System.Windows.Forms.Button()
        CType(Me.C1SizerLight1,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(125, 111)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(97, 34)
        Me.cmdExit.TabIndex = 0
        Me.cmdExit.Text = "結束"
        Me.cmdExit.UseVisualStyleBackColor = true
        '
        'cmdExec
        '
        Me.cmdExec.Location = New System.Drawing.Point(13, 111)
        Me.cmdExec.Name = "cmdExec"
        Me.cmdExec.Size = New System.Drawing.Size(97, 34)
        Me.cmdExec.TabIndex = 1
        Me.cmdExec.Text = "暫停"
        Me.cmdExec.UseVisualStyleBackColor = true
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.Location = New System.Drawing.Point(9, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 19)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "轉入筆數"
        '
        'txtCount
        '
        Me.txtCount.Location = New System.Drawing.Point(100, 26)
        Me.txtCount.Name = "txtCount"
        Me.txtCount.Size = New System.Drawing.Size(161, 30)
        Me.txtCount.TabIndex = 3
        Me.txtCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Timer1
        '
        Me.Timer1.Enabled = true
        Me.Timer1.Interval = 1000
        '
        'cmdResend
        '
        Me.cmdResend.Location = New System.Drawing.Point(249, 111)
        Me.cmdResend.Name = "cmdResend"
        Me.cmdResend.Size = New System.Drawing.Size(97, 34)
        Me.cmdResend.TabIndex = 4
        Me.cmdResend.Text = "補傳"
        Me.cmdResend.UseVisualStyleBackColor = true
        Me.cmdResend.Visible = false
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.SetAutoResize(Me, true)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(370, 187)
        Me.Controls.Add(Me.cmdResend)
        Me.Controls.Add(Me.txtCount)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdExec)
        Me.Controls.Add(Me.cmdExit)
        Me.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136,Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = false
        Me.Name = "fmMain"
        Me.Text = "fmMain"
        CType(Me.C1SizerLight1,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents cmdExec As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCount As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents cmdResend As System.Windows.Forms.Button
End Class
