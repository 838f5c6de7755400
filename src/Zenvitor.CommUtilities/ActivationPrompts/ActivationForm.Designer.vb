Namespace ActivationPrompts
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ActivationForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblMessageBefore = New System.Windows.Forms.Label()
        Me.lblMessageAfter = New System.Windows.Forms.Label()
        Me.btnComplete = New System.Windows.Forms.Button()
        Me.btnRetry = New System.Windows.Forms.Button()
        Me.panelTips = New System.Windows.Forms.Panel()
        Me.panelCheck = New System.Windows.Forms.Panel()
        Me.lblCountdown = New System.Windows.Forms.Label()
        Me.xloading = New LoadingSpinner()
        Me.lblChecking = New System.Windows.Forms.Label()
        Me.panelResultSuccess = New System.Windows.Forms.Panel()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblCongratulations = New System.Windows.Forms.Label()
        Me.panelResultFailed = New System.Windows.Forms.Panel()
        Me.lblFailed = New System.Windows.Forms.Label()
        Me.btnFailedRetry = New System.Windows.Forms.Button()
        Me.btnFailedContactUs = New System.Windows.Forms.Button()
        Me.panelTest = New System.Windows.Forms.Panel()
        Me.btnSwitchFailed = New System.Windows.Forms.Button()
        Me.btnSwitchSuccess = New System.Windows.Forms.Button()
        Me.btnSwitchChecking = New System.Windows.Forms.Button()
        Me.btnSwitchTips = New System.Windows.Forms.Button()
        Me.panelTips.SuspendLayout()
        Me.panelCheck.SuspendLayout()
        Me.panelResultSuccess.SuspendLayout()
        Me.panelResultFailed.SuspendLayout()
        Me.panelTest.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(87, 26)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(574, 24)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "Congratulations!  Your email address is successfully verified."
        '
        'lblMessageBefore
        '
        Me.lblMessageBefore.AutoSize = True
        Me.lblMessageBefore.Location = New System.Drawing.Point(70, 78)
        Me.lblMessageBefore.Name = "lblMessageBefore"
        Me.lblMessageBefore.Size = New System.Drawing.Size(682, 24)
        Me.lblMessageBefore.TabIndex = 1
        Me.lblMessageBefore.Text = "You have got the opportunity to use the fully-featured paid version for one day."
        '
        'lblMessageAfter
        '
        Me.lblMessageAfter.AutoSize = True
        Me.lblMessageAfter.Location = New System.Drawing.Point(32, 144)
        Me.lblMessageAfter.Name = "lblMessageAfter"
        Me.lblMessageAfter.Size = New System.Drawing.Size(886, 24)
        Me.lblMessageAfter.TabIndex = 2
        Me.lblMessageAfter.Text = "Just take the chance to explore more usages other than the trial! Enjoy it through" & _
    "out the day."
        '
        'btnComplete
        '
        Me.btnComplete.AutoSize = True
        Me.btnComplete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnComplete.Location = New System.Drawing.Point(91, 209)
        Me.btnComplete.Name = "btnComplete"
        Me.btnComplete.Size = New System.Drawing.Size(118, 36)
        Me.btnComplete.TabIndex = 3
        Me.btnComplete.Text = "Complete"
        Me.btnComplete.UseVisualStyleBackColor = True
        '
        'btnRetry
        '
        Me.btnRetry.AutoSize = True
        Me.btnRetry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRetry.Location = New System.Drawing.Point(259, 209)
        Me.btnRetry.Name = "btnRetry"
        Me.btnRetry.Size = New System.Drawing.Size(104, 36)
        Me.btnRetry.TabIndex = 4
        Me.btnRetry.Text = "Retry"
        Me.btnRetry.UseVisualStyleBackColor = True
        '
        'panelTips
        '
        Me.panelTips.Controls.Add(Me.lblTitle)
        Me.panelTips.Controls.Add(Me.btnRetry)
        Me.panelTips.Controls.Add(Me.lblMessageBefore)
        Me.panelTips.Controls.Add(Me.btnComplete)
        Me.panelTips.Controls.Add(Me.lblMessageAfter)
        Me.panelTips.Location = New System.Drawing.Point(67, 38)
        Me.panelTips.Name = "panelTips"
        Me.panelTips.Size = New System.Drawing.Size(978, 268)
        Me.panelTips.TabIndex = 5
        Me.panelTips.Tag = "Tips"
        '
        'panelCheck
        '
        Me.panelCheck.Controls.Add(Me.lblCountdown)
        Me.panelCheck.Controls.Add(Me.xloading)
        Me.panelCheck.Controls.Add(Me.lblChecking)
        Me.panelCheck.Location = New System.Drawing.Point(67, 340)
        Me.panelCheck.Name = "panelCheck"
        Me.panelCheck.Size = New System.Drawing.Size(977, 180)
        Me.panelCheck.TabIndex = 6
        Me.panelCheck.Tag = ""
        '
        'lblCountdown
        '
        Me.lblCountdown.AutoSize = True
        Me.lblCountdown.Location = New System.Drawing.Point(443, 111)
        Me.lblCountdown.Name = "lblCountdown"
        Me.lblCountdown.Size = New System.Drawing.Size(34, 24)
        Me.lblCountdown.TabIndex = 4
        Me.lblCountdown.Text = "60"
        '
        'xloading
        '
        Me.xloading.Active = False
        Me.xloading.Color = System.Drawing.Color.DarkGray
        Me.xloading.InnerCircleRadius = 28
        Me.xloading.Location = New System.Drawing.Point(408, 74)
        Me.xloading.Name = "xloading"
        Me.xloading.NumberSpoke = 20
        Me.xloading.OuterCircleRadius = 34
        Me.xloading.RotationSpeed = 100
        Me.xloading.Size = New System.Drawing.Size(100, 100)
        Me.xloading.SpokeThickness = 4
        Me.xloading.RotationDirection = LoadingSpinner.SpinDirection.Clockwise
        Me.xloading.TabIndex = 3
        Me.xloading.Text = ""
        '
        'lblChecking
        '
        Me.lblChecking.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblChecking.Location = New System.Drawing.Point(0, 0)
        Me.lblChecking.Name = "lblChecking"
        Me.lblChecking.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.lblChecking.Size = New System.Drawing.Size(977, 64)
        Me.lblChecking.TabIndex = 1
        Me.lblChecking.Text = "Regarding to a lot of users, we allow them to extend our try 1$ per month,We are " & _
    "trying to find your order,Checking your order status, please wait patiently."
        Me.lblChecking.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'panelResultSuccess
        '
        Me.panelResultSuccess.Controls.Add(Me.btnClose)
        Me.panelResultSuccess.Controls.Add(Me.lblCongratulations)
        Me.panelResultSuccess.Location = New System.Drawing.Point(67, 542)
        Me.panelResultSuccess.Name = "panelResultSuccess"
        Me.panelResultSuccess.Size = New System.Drawing.Size(977, 180)
        Me.panelResultSuccess.TabIndex = 7
        Me.panelResultSuccess.Tag = "Success"
        '
        'btnClose
        '
        Me.btnClose.AutoSize = True
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.Location = New System.Drawing.Point(356, 93)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(104, 36)
        Me.btnClose.TabIndex = 6
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lblCongratulations
        '
        Me.lblCongratulations.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCongratulations.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblCongratulations.Location = New System.Drawing.Point(0, 0)
        Me.lblCongratulations.Name = "lblCongratulations"
        Me.lblCongratulations.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.lblCongratulations.Size = New System.Drawing.Size(977, 90)
        Me.lblCongratulations.TabIndex = 5
        Me.lblCongratulations.Text = "Congratulations!"
        Me.lblCongratulations.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'panelResultFailed
        '
        Me.panelResultFailed.Controls.Add(Me.lblFailed)
        Me.panelResultFailed.Controls.Add(Me.btnFailedRetry)
        Me.panelResultFailed.Controls.Add(Me.btnFailedContactUs)
        Me.panelResultFailed.Location = New System.Drawing.Point(67, 768)
        Me.panelResultFailed.Name = "panelResultFailed"
        Me.panelResultFailed.Size = New System.Drawing.Size(977, 180)
        Me.panelResultFailed.TabIndex = 8
        Me.panelResultFailed.Tag = "Failed"
        '
        'lblFailed
        '
        Me.lblFailed.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblFailed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblFailed.Location = New System.Drawing.Point(0, 0)
        Me.lblFailed.Name = "lblFailed"
        Me.lblFailed.Padding = New System.Windows.Forms.Padding(0, 0, 0, 10)
        Me.lblFailed.Size = New System.Drawing.Size(977, 80)
        Me.lblFailed.TabIndex = 7
        Me.lblFailed.Text = "Failed! Please try our other CleanMyIPhone products."
        Me.lblFailed.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'btnFailedRetry
        '
        Me.btnFailedRetry.AutoSize = True
        Me.btnFailedRetry.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFailedRetry.Location = New System.Drawing.Point(338, 100)
        Me.btnFailedRetry.Name = "btnFailedRetry"
        Me.btnFailedRetry.Size = New System.Drawing.Size(104, 36)
        Me.btnFailedRetry.TabIndex = 6
        Me.btnFailedRetry.Text = "Retry"
        Me.btnFailedRetry.UseVisualStyleBackColor = True
        '
        'btnFailedContactUs
        '
        Me.btnFailedContactUs.AutoSize = True
        Me.btnFailedContactUs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnFailedContactUs.Location = New System.Drawing.Point(482, 100)
        Me.btnFailedContactUs.Name = "btnFailedContactUs"
        Me.btnFailedContactUs.Size = New System.Drawing.Size(142, 36)
        Me.btnFailedContactUs.TabIndex = 5
        Me.btnFailedContactUs.Text = "Contact Us"
        Me.btnFailedContactUs.UseVisualStyleBackColor = True
        '
        'panelTest
        '
        Me.panelTest.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.panelTest.Controls.Add(Me.btnSwitchFailed)
        Me.panelTest.Controls.Add(Me.btnSwitchSuccess)
        Me.panelTest.Controls.Add(Me.btnSwitchChecking)
        Me.panelTest.Controls.Add(Me.btnSwitchTips)
        Me.panelTest.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panelTest.Location = New System.Drawing.Point(0, 971)
        Me.panelTest.Name = "panelTest"
        Me.panelTest.Size = New System.Drawing.Size(1174, 40)
        Me.panelTest.TabIndex = 8
        '
        'btnSwitchFailed
        '
        Me.btnSwitchFailed.AutoSize = True
        Me.btnSwitchFailed.Location = New System.Drawing.Point(390, 2)
        Me.btnSwitchFailed.Name = "btnSwitchFailed"
        Me.btnSwitchFailed.Size = New System.Drawing.Size(104, 34)
        Me.btnSwitchFailed.TabIndex = 3
        Me.btnSwitchFailed.Tag = "Failed"
        Me.btnSwitchFailed.Text = "SwitchFailed"
        Me.btnSwitchFailed.UseVisualStyleBackColor = True
        '
        'btnSwitchSuccess
        '
        Me.btnSwitchSuccess.AutoSize = True
        Me.btnSwitchSuccess.Location = New System.Drawing.Point(268, 2)
        Me.btnSwitchSuccess.Name = "btnSwitchSuccess"
        Me.btnSwitchSuccess.Size = New System.Drawing.Size(104, 34)
        Me.btnSwitchSuccess.TabIndex = 2
        Me.btnSwitchSuccess.Tag = "Success"
        Me.btnSwitchSuccess.Text = "SwitchSuccess"
        Me.btnSwitchSuccess.UseVisualStyleBackColor = True
        '
        'btnSwitchChecking
        '
        Me.btnSwitchChecking.AutoSize = True
        Me.btnSwitchChecking.Location = New System.Drawing.Point(134, 2)
        Me.btnSwitchChecking.Name = "btnSwitchChecking"
        Me.btnSwitchChecking.Size = New System.Drawing.Size(116, 34)
        Me.btnSwitchChecking.TabIndex = 1
        Me.btnSwitchChecking.Tag = ""
        Me.btnSwitchChecking.Text = "SwitchChecking"
        Me.btnSwitchChecking.UseVisualStyleBackColor = True
        '
        'btnSwitchTips
        '
        Me.btnSwitchTips.AutoSize = True
        Me.btnSwitchTips.Location = New System.Drawing.Point(12, 2)
        Me.btnSwitchTips.Name = "btnSwitchTips"
        Me.btnSwitchTips.Size = New System.Drawing.Size(104, 34)
        Me.btnSwitchTips.TabIndex = 0
        Me.btnSwitchTips.Tag = "Tips"
        Me.btnSwitchTips.Text = "SwitchTips"
        Me.btnSwitchTips.UseVisualStyleBackColor = True
        '
        'LicenseActivationUserEmailVerifyResultForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1174, 1011)
        Me.Controls.Add(Me.panelTest)
        Me.Controls.Add(Me.panelResultFailed)
        Me.Controls.Add(Me.panelResultSuccess)
        Me.Controls.Add(Me.panelCheck)
        Me.Controls.Add(Me.panelTips)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseActivationUserEmailVerifyResultForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Zenvitor"
        Me.panelTips.ResumeLayout(False)
        Me.panelTips.PerformLayout()
        Me.panelCheck.ResumeLayout(False)
        Me.panelCheck.PerformLayout()
        Me.panelResultSuccess.ResumeLayout(False)
        Me.panelResultSuccess.PerformLayout()
        Me.panelResultFailed.ResumeLayout(False)
        Me.panelResultFailed.PerformLayout()
        Me.panelTest.ResumeLayout(False)
        Me.panelTest.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents lblMessageBefore As System.Windows.Forms.Label
    Friend WithEvents lblMessageAfter As System.Windows.Forms.Label
    Friend WithEvents btnComplete As System.Windows.Forms.Button
    Friend WithEvents btnRetry As System.Windows.Forms.Button
    Friend WithEvents panelTips As System.Windows.Forms.Panel
    Friend WithEvents panelCheck As System.Windows.Forms.Panel
    Friend WithEvents panelResultSuccess As System.Windows.Forms.Panel
    Friend WithEvents panelResultFailed As System.Windows.Forms.Panel
    Friend WithEvents lblChecking As System.Windows.Forms.Label
    Friend WithEvents xloading As LoadingSpinner
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblCongratulations As System.Windows.Forms.Label
    Friend WithEvents lblFailed As System.Windows.Forms.Label
    Friend WithEvents btnFailedRetry As System.Windows.Forms.Button
    Friend WithEvents btnFailedContactUs As System.Windows.Forms.Button
    Friend WithEvents panelTest As System.Windows.Forms.Panel
    Friend WithEvents btnSwitchFailed As System.Windows.Forms.Button
    Friend WithEvents btnSwitchSuccess As System.Windows.Forms.Button
    Friend WithEvents btnSwitchChecking As System.Windows.Forms.Button
    Friend WithEvents btnSwitchTips As System.Windows.Forms.Button
    Friend WithEvents lblCountdown As System.Windows.Forms.Label
End Class
End Namespace
