' Shows a modal window with an UpdateInfo's localized name and installed version, a success image
' and an OK button. ShowWindow stores the UpdateInfo in a shared field that the Load handler reads
' to build the text, so the field must be set before the form loads. If showing the form throws, a
' plain message box with the same data is used instead, and the form is disposed afterwards in
' either case.
Namespace Zenvitor.CommUtilities.PrivateUpdater
Friend Class frmMessagebox
    Private Shared m_Window As frmMessagebox = Nothing
    ''' <summary>
    ''' Set by ShowWindow and read by frmMessagebox_Load; it holds the last UpdateInfo passed in.
    ''' </summary>
    Private Shared m_UpdateInfo As UpdateInfo = Nothing
    Public Shared Sub ShowWindow(uInfo As UpdateInfo)
        m_UpdateInfo = uInfo
        Try
            If m_Window Is Nothing Then
                m_Window = New frmMessagebox()
                ' Ownership and TopMost are copied from the owner so the dialog stays above the
                ' owner window.
                If Updater.OwnerWindow IsNot Nothing Then
                    m_Window.Owner = Updater.OwnerWindow
                    m_Window.TopMost = Updater.OwnerWindow.TopMost
                End If
                If Updater.Icon IsNot Nothing Then
                    m_Window.Icon = Updater.Icon
                End If
            End If
            ' Blocks until the user closes the form with OK or the title bar.
            m_Window.ShowDialog()
        Catch ex As Exception
            ' The fallback shows the same version text in a plain message box, on the owner's UI
            ' thread when Updater.OwnerWindow is set.
            Dim str As String = String.Empty
            str = PrivateLang.GetLang("current_version") & String.Format(" ({0} V{1})", m_UpdateInfo.AppLocalizedName, Utils.GetVer(m_UpdateInfo.InstalledVersion))
            Dim showMessage As New Action(Sub()
                                              MsgBox(str, MsgBoxStyle.Information, PrivateLang.GetLang("software_update"))
                                          End Sub)
            If Updater.OwnerWindow IsNot Nothing Then
                ' Invoke runs the message box on the thread that owns the window and waits for it
                ' to finish.
                Updater.OwnerWindow.Invoke(showMessage)
            Else
                showMessage()
            End If
        Finally
            ' Disposing and clearing the instance, also after a failed show, means the next call
            ' always builds a fresh form.
            If m_Window IsNot Nothing Then
                m_Window.Dispose()
                m_Window = Nothing
            End If
        End Try

    End Sub
    Private Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Application.EnableVisualStyles()
    End Sub
    Private Sub frmMessagebox_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Me.Font = System.Drawing.SystemFonts.CaptionFont
            Me.Text = PrivateLang.GetLang("software_update")
            btnOK.Text = PrivateLang.GetLang("button_ok")
            picImage.Image = ResMgr.Table.ImageStateSuccess
            btnOK.Left = Me.ClientSize.Width - btnOK.Width - 20
            btnOK.Top = Me.ClientSize.Height - btnOK.Height - 10
            Dim str As String = String.Empty
            ' Two lines of text: the localized "current version" label, then the app name, a
            ' space, "V" and the formatted installed version.
            str = PrivateLang.GetLang("current_version") & vbCrLf & String.Format("{0} V{1}", m_UpdateInfo.AppLocalizedName, Utils.GetVer(m_UpdateInfo.InstalledVersion))
            lblContent.Text = str
            ' Centres the label vertically against the image: an image Top of 20 and Height of 64,
            ' with a label Height of 30, gives Top = 20 + 17 = 37.
            lblContent.Top = picImage.Top + (picImage.Height - lblContent.Height) / 2
            ' The label starts 30 pixels to the right of the image.
            lblContent.Left = picImage.Right + 30
            If Me.Owner IsNot Nothing Then
                Me.Left = Me.Owner.Left + (Me.Owner.Width - Me.Width) / 2
                Me.Top = Me.Owner.Top + (Me.Owner.Height - Me.Height) / 2
            Else
                m_Window.StartPosition = FormStartPosition.Manual
                Me.Left = (My.Computer.Screen.WorkingArea.Width - Me.Width) / 2
                Me.Top = (My.Computer.Screen.WorkingArea.Height - Me.Height) / 2
            End If
        Catch ex As Exception
            ' A layout error is reported to the user, and the form still opens.
            MsgBox(ex.Message, MsgBoxStyle.Critical, PrivateLang.GetLang("software_update"))
        End Try

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub frmMessagebox_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.BringToFront()
    End Sub
End Class
End Namespace
