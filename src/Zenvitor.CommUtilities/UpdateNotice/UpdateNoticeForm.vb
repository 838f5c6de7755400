' Shows a dialog with an image, the localized upgrade_error text followed by a hint naming the app
' and its website, and an OK button that closes it. The shared Show method stores the update info,
' builds a new form and chooses the display call from Updater.ModalWindow. OnLoad then lays out
' the controls, and OnShown beeps and brings the form forward.
Imports Zenvitor.CommUtilities

Namespace UpdateNotice

Friend Class UpdateNoticeForm
    Inherits FormBase

    Private Shared m_Form As UpdateNoticeForm
    Private Shared m_args As UpdateModel.UpdateInfo

    ''' <summary>
    ''' Each call overwrites both shared fields. The form is disposed here only in the ShowModal
    ''' branch, after ShowModal returns.
    ''' </summary>
    Public Shared Shadows Sub Show(ByVal args As UpdateModel.UpdateInfo)
        m_args = args
        m_Form = New UpdateNoticeForm(CommInfo.WindowInfo)

        m_Form.TopMost = Updater.TopMost
        If Updater.ModalWindow Then
            m_Form.ShowModal()
            m_Form.Dispose()
        Else
            m_Form.ShowDialog(True)
        End If
    End Sub

    Public Sub New(ByVal windowInfo As CommWindowInfo)
        MyBase.New(windowInfo)

        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        Me.Font = System.Drawing.SystemFonts.CaptionFont

        Me.Text = Lang.GetComm("setup")
        btnOK.Text = Lang.GetComm("ok")
        picImage.Image = ResMgr.Instance.GetImage03()

        ' Places the button 20 pixels from the right edge, so a client width of 400 and a button
        ' width of 75 give Left 305. The bottom margin below is 20 when DpiHelper.Scaled is set
        ' and 10 otherwise.
        btnOK.Left = Me.ClientSize.Width - btnOK.Width - 20

        If DpiHelper.Scaled Then
            btnOK.Top = Me.ClientSize.Height - btnOK.Height - 20
        Else
            btnOK.Top = Me.ClientSize.Height - btnOK.Height - 10
        End If

        Dim content As String = Lang.GetComm("upgrade_error") + vbCrLf + String.Format(Lang.GetComm("hint_form_display"), CommInfo.AppInfo.LocalizedName, CommInfo.AppInfo.Website())
        lblContent.Text = content
        ' Centres the label on the picture's height. With picture Top 20, picture Height 64 and
        ' label Height 30, Top becomes 20 + 17 = 37. The / operator yields a Double, which VB
        ' rounds on assignment.
        lblContent.Top = picImage.Top + (picImage.Height - lblContent.Height) / 2
        lblContent.Left = picImage.Right + 30
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        Beep()
        BringToFront()
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class

End Namespace
