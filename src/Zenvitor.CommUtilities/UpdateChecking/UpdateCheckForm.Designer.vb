Namespace UpdateChecking
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateCheckForm
    Inherits BaseForms.UIBase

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
        Me.lblChecking = New System.Windows.Forms.Label()
        Me.progressbarChecking = New System.Windows.Forms.ProgressBar()
        Me.buttonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblChecking
        '
        Me.lblChecking.AutoSize = True
        Me.lblChecking.Location = New System.Drawing.Point(27, 26)
        Me.lblChecking.Name = "lblChecking"
        Me.lblChecking.Size = New System.Drawing.Size(117, 13)
        Me.lblChecking.TabIndex = 0
        Me.lblChecking.Text = "Checking for updates"
        '
        'progressbarChecking
        '
        Me.progressbarChecking.Location = New System.Drawing.Point(31, 64)
        Me.progressbarChecking.MarqueeAnimationSpeed = 10
        Me.progressbarChecking.Name = "progressbarChecking"
        Me.progressbarChecking.Size = New System.Drawing.Size(473, 23)
        Me.progressbarChecking.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.progressbarChecking.TabIndex = 1
        '
        'buttonCancel
        '
        Me.buttonCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.buttonCancel.AutoSize = True
        Me.buttonCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.buttonCancel.Location = New System.Drawing.Point(384, 118)
        Me.buttonCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(120, 28)
        Me.buttonCancel.TabIndex = 12
        Me.buttonCancel.Text = "Cancel"
        Me.buttonCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'UpdatingDetectForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(538, 166)
        Me.Controls.Add(Me.buttonCancel)
        Me.Controls.Add(Me.progressbarChecking)
        Me.Controls.Add(Me.lblChecking)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UpdatingDetectForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "UpdatingDetectForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblChecking As System.Windows.Forms.Label
    Friend WithEvents progressbarChecking As System.Windows.Forms.ProgressBar
    Private WithEvents buttonCancel As System.Windows.Forms.Button
End Class
End Namespace
