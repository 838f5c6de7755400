Namespace Zenvitor.CommUtilities
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPassportTrial
    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnLogin = New System.Windows.Forms.Button
        Me.btnEvaluate = New System.Windows.Forms.Button
        Me.btnOrder = New System.Windows.Forms.Button
        Me.lblBenefitsTitle = New System.Windows.Forms.Label
        Me.lblLimitTitle = New System.Windows.Forms.Label
        Me.lblTitle = New System.Windows.Forms.Label
        Me.panelBenefits = New System.Windows.Forms.Panel
        Me.panelLimits = New System.Windows.Forms.Panel
        Me.btnActivate = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnLogin
        '
        Me.btnLogin.AutoSize = True
        Me.btnLogin.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.btnLogin.FlatAppearance.BorderSize = 0
        Me.btnLogin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLogin.ForeColor = System.Drawing.Color.White
        Me.btnLogin.Location = New System.Drawing.Point(16, 474)
        Me.btnLogin.Margin = New System.Windows.Forms.Padding(8)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(195, 37)
        Me.btnLogin.TabIndex = 22
        Me.btnLogin.Text = "Log in && Sign up"
        Me.btnLogin.UseVisualStyleBackColor = False
        '
        'btnEvaluate
        '
        Me.btnEvaluate.AutoSize = True
        Me.btnEvaluate.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnEvaluate.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnEvaluate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnEvaluate.FlatAppearance.BorderSize = 0
        Me.btnEvaluate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnEvaluate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnEvaluate.ForeColor = System.Drawing.Color.Black
        Me.btnEvaluate.Location = New System.Drawing.Point(381, 472)
        Me.btnEvaluate.Margin = New System.Windows.Forms.Padding(8)
        Me.btnEvaluate.Name = "btnEvaluate"
        Me.btnEvaluate.Size = New System.Drawing.Size(135, 39)
        Me.btnEvaluate.TabIndex = 21
        Me.btnEvaluate.Text = "Evaluate"
        Me.btnEvaluate.UseVisualStyleBackColor = False
        '
        'btnOrder
        '
        Me.btnOrder.AutoSize = True
        Me.btnOrder.BackColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(190, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.btnOrder.FlatAppearance.BorderSize = 0
        Me.btnOrder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOrder.ForeColor = System.Drawing.Color.White
        Me.btnOrder.Location = New System.Drawing.Point(562, 472)
        Me.btnOrder.Margin = New System.Windows.Forms.Padding(8)
        Me.btnOrder.Name = "btnOrder"
        Me.btnOrder.Size = New System.Drawing.Size(169, 39)
        Me.btnOrder.TabIndex = 20
        Me.btnOrder.Text = "Buy now"
        Me.btnOrder.UseVisualStyleBackColor = False
        '
        'lblBenefitsTitle
        '
        Me.lblBenefitsTitle.AutoSize = True
        Me.lblBenefitsTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.lblBenefitsTitle.Location = New System.Drawing.Point(111, 262)
        Me.lblBenefitsTitle.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.lblBenefitsTitle.Name = "lblBenefitsTitle"
        Me.lblBenefitsTitle.Size = New System.Drawing.Size(229, 13)
        Me.lblBenefitsTitle.TabIndex = 16
        Me.lblBenefitsTitle.Text = "You can enjoy the following benefits after login:"
        '
        'lblLimitTitle
        '
        Me.lblLimitTitle.AutoSize = True
        Me.lblLimitTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.lblLimitTitle.Location = New System.Drawing.Point(111, 143)
        Me.lblLimitTitle.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.lblLimitTitle.Name = "lblLimitTitle"
        Me.lblLimitTitle.Size = New System.Drawing.Size(390, 13)
        Me.lblLimitTitle.TabIndex = 15
        Me.lblLimitTitle.Text = "You can continue to evaluate the trial version without login, but with limit fea" & _
            "tures."
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(245, Byte), Integer), CType(CType(103, Byte), Integer), CType(CType(88, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(301, 88)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(137, 13)
        Me.lblTitle.TabIndex = 14
        Me.lblTitle.Text = "You have not logged in yet!"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'panelBenefits
        '
        Me.panelBenefits.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.panelBenefits.Location = New System.Drawing.Point(106, 297)
        Me.panelBenefits.Margin = New System.Windows.Forms.Padding(0)
        Me.panelBenefits.Name = "panelBenefits"
        Me.panelBenefits.Size = New System.Drawing.Size(625, 138)
        Me.panelBenefits.TabIndex = 25
        '
        'panelLimits
        '
        Me.panelLimits.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.panelLimits.Location = New System.Drawing.Point(114, 166)
        Me.panelLimits.Margin = New System.Windows.Forms.Padding(0)
        Me.panelLimits.Name = "panelLimits"
        Me.panelLimits.Size = New System.Drawing.Size(617, 78)
        Me.panelLimits.TabIndex = 26
        '
        'btnActivate
        '
        Me.btnActivate.AutoSize = True
        Me.btnActivate.BackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnActivate.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnActivate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnActivate.FlatAppearance.BorderSize = 0
        Me.btnActivate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(214, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.btnActivate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnActivate.ForeColor = System.Drawing.Color.Black
        Me.btnActivate.Location = New System.Drawing.Point(230, 472)
        Me.btnActivate.Margin = New System.Windows.Forms.Padding(8)
        Me.btnActivate.Name = "btnActivate"
        Me.btnActivate.Size = New System.Drawing.Size(135, 39)
        Me.btnActivate.TabIndex = 27
        Me.btnActivate.Text = "Activate"
        Me.btnActivate.UseVisualStyleBackColor = False
        Me.btnActivate.Visible = False
        '
        'frmPassportTrial
        '
        Me.AcceptButton = Me.btnLogin
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(769, 540)
        Me.Controls.Add(Me.btnActivate)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.btnEvaluate)
        Me.Controls.Add(Me.btnOrder)
        Me.Controls.Add(Me.panelLimits)
        Me.Controls.Add(Me.panelBenefits)
        Me.Controls.Add(Me.lblBenefitsTitle)
        Me.Controls.Add(Me.lblLimitTitle)
        Me.Controls.Add(Me.lblTitle)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPassportTrial"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPassportTrial"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents btnEvaluate As System.Windows.Forms.Button
    Friend WithEvents btnOrder As System.Windows.Forms.Button
    Friend WithEvents lblBenefitsTitle As System.Windows.Forms.Label
    Friend WithEvents lblLimitTitle As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents panelBenefits As System.Windows.Forms.Panel
    Friend WithEvents panelLimits As System.Windows.Forms.Panel
    Friend WithEvents btnActivate As System.Windows.Forms.Button
End Class
End Namespace
