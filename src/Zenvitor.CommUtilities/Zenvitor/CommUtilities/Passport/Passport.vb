Imports NativePassport = Zenvitor.CommUtilities.Native.Passport.Passport

Namespace Zenvitor.CommUtilities.Passport
''' <summary>
''' The account and licence as this library's screens see them. The account service is
''' CommUtilities.Native's Passport: every state and request is handed on to it.
''' </summary>
Public Class Passport
    Public Shared ReadOnly Property Instance As New Passport()

    ''' <summary>
    ''' Raised when the service reports a change of the activation (licence) state.
    ''' </summary>
    Public Event OnPassportActivatedStatusChanged(sender As Passport, e As EventArgs)

    Private Sub New()
        AddHandler NativePassport.Instance.OnPassportActivatedStatusChanged, Sub(s, e) RaiseEvent OnPassportActivatedStatusChanged(Me, e)
    End Sub

    Public ReadOnly Property IsLogged As Boolean
        Get
            Return NativePassport.Instance.IsLogin
        End Get
    End Property

    Public ReadOnly Property IsActivated As Boolean
        Get
            Return NativePassport.Instance.IsActive
        End Get
    End Property

    ''' <summary>
    ''' No licence time left (a lifetime licence never expires).
    ''' </summary>
    Public ReadOnly Property IsExpired As Boolean
        Get
            Return Not NativePassport.Instance.IsLifeTime AndAlso NativePassport.Instance.RemainDays <= 0
        End Get
    End Property

    ''' <summary>
    ''' The account holds no bought licence, only the trial.
    ''' </summary>
    Public ReadOnly Property IsTrial As Boolean
        Get
            Return NativePassport.Instance.PassportLicenseType = Native.Passport.PassportInfo.PassportLicenseType.None
        End Get
    End Property

    ''' <summary>
    ''' No trial time is left.
    ''' </summary>
    Public ReadOnly Property IsNoTrial As Boolean
        Get
            Return NativePassport.Instance.RemainDays <= 0
        End Get
    End Property

    ''' <summary>
    ''' The trial dialog: what the trial is limited to, what buying or logging in gives, and the
    ''' buttons the appearance names. Evaluate goes on under the limits.
    ''' </summary>
    Public Sub DisplayPassportTrial(Limits As List(Of String), Benefits As List(Of String), Appearance As enumPassportTrialWindowAppearance, Topmost As Boolean)
        frmPassportTrial.ShowWindow(Limits, Benefits, Appearance, Topmost)
    End Sub

    ''' <summary>
    ''' The account window: logged out, the login window on the given page; logged in, the
    ''' account itself.
    ''' </summary>
    Public Sub DisplayPassportAccount(Optional InitWebPage As enumPassportAccountInitWebPage = enumPassportAccountInitWebPage.enumDefault)
        If IsLogged AndAlso InitWebPage = enumPassportAccountInitWebPage.enumDefault Then
            NativePassport.Instance.ShowAccountWindow(True)
        Else
            NativePassport.Instance.ShowLoginWindow(InitWebPage = enumPassportAccountInitWebPage.enumRegisterPage, InitWebPage = enumPassportAccountInitWebPage.enumActivatePage)
        End If
    End Sub

    ''' <summary>
    ''' The activation prompt: after paying, the user has the licence checked with the service.
    ''' </summary>
    Public Sub DisplayPassportActivate()
        Using form As New ActivationPrompts.ActivationForm()
            form.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Asks the service for the account's licence again; a change raises
    ''' OnPassportActivatedStatusChanged.
    ''' </summary>
    Public Sub RefreshPassportInfo()
        NativePassport.Instance.RefreshVipInfoFromServer()
    End Sub
End Class
End Namespace
