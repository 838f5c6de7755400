' Shows a small window while an update check runs and lets the user stop it. ShowUpdateCheck
' clears a shared cancel flag and shows one shared instance, modally or not as Updater.ModalWindow
' says. CloseCheckingForm closes it on its UI thread. Other code polls the flag through
' IsCancelRequested. The Cancel button and a user close set the flag, but a close from code does
' not.
Imports Zenvitor.CommUtilities

Namespace UpdateChecking

Partial Friend Class UpdateCheckForm
    Inherits BaseForms.UIBase

    Private Shared uodf As UpdateCheckForm = Nothing

    Private Shared checkingCanceled As Boolean = False
    Private closingFromCode As Boolean = False

    Public Shared Function IsCancelRequested() As Boolean
        Return checkingCanceled
    End Function

    Public Shared Sub SetCancelRequested(value As Boolean)
        checkingCanceled = value
    End Sub

    Public Shared Sub ShowUpdateCheck()
        Try
            uodf = New UpdateCheckForm(CommInfo.WindowInfo)
            uodf.TopMost = Updater.TopMost

            SetCancelRequested(False)

            If Updater.ModalWindow Then
                ' ShowDialog_ blocks until the form closes, and Using then disposes it.
                Using form As UpdateCheckForm = uodf
                    form.ShowDialog_()
                End Using
            Else
                uodf.ShowInternal(False)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub CloseCheckingForm()
        Try
            If uodf IsNot Nothing Then
                ' Invoke runs the close on the thread that owns the form, so a worker thread can
                ' call this.
                uodf.Invoke(Sub()
                                uodf.Top = Short.MinValue
                                ' Set before Close so that OnFormClosing leaves the cancel flag
                                ' unchanged.
                                uodf.closingFromCode = True
                                uodf.Close()
                                uodf = Nothing
                            End Sub)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New(window As CommWindowInfo)
        MyBase.New(window)
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Me.Text = Lang.GetComm("update_display_name")
        Me.Font = SystemFonts.CaptionFont

        lblChecking.Text = Lang.GetComm("checking_updating") + "..."

        buttonCancel.Text = Lang.GetComm("Cancel")
        ' Keeps the button 20 pixels from the right edge. For a client width of 300 and a button
        ' width of 75, Left is 205.
        buttonCancel.Left = ClientSize.Width - buttonCancel.Width - 20
        If DpiHelper.Scaled Then
            buttonCancel.Top = ClientSize.Height - buttonCancel.Height - 20
        Else
            buttonCancel.Top = ClientSize.Height - buttonCancel.Height - 10
        End If

        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The title bar's close box and Alt+F4 cancel the check as the Cancel button does.
        If Not closingFromCode Then SetCancelRequested(True)
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Me.BringToFront()
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As EventArgs) Handles buttonCancel.Click
        ' Set here because the close from code below does not set it.
        SetCancelRequested(True)
        CloseCheckingForm()
    End Sub
End Class

End Namespace
