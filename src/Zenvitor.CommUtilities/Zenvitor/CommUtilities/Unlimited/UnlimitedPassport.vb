' Holds a passport's login and expiry flags plus the user's email, and signals status changes
' through an event. Setting properties raises nothing, so callers set the fields first, then call
' UpdatePassportStatus.
Namespace Zenvitor.CommUtilities.Unlimited
    Public Class UnlimitedPassport
        Public Property IsExpired() As Boolean
            Get
                Return m_IsExpired
            End Get
            Set(ByVal value As Boolean)
                m_IsExpired = Value
            End Set
        End Property
        ''' <summary>
        ''' Both flags read False until set.
        ''' </summary>
        Private m_IsExpired As Boolean

        Public Property IsLogged() As Boolean
            Get
                Return m_IsLogged
            End Get
            Set(ByVal value As Boolean)
                m_IsLogged = Value
            End Set
        End Property
        Private m_IsLogged As Boolean

        Public Property UserEmail() As String
            Get
                Return m_UserEmail
            End Get
            Set(ByVal value As String)
                m_UserEmail = Value
            End Set
        End Property
        Private m_UserEmail As String

        Public Sub UpdatePassportStatus()
            ' With no handler attached, RaiseEvent does nothing.
            RaiseEvent OnPassportActivatedStatusChanged()
        End Sub
        ''' <summary>
        ''' Friend lets only code in the same assembly attach handlers.
        ''' </summary>
        Friend Event OnPassportActivatedStatusChanged()
    End Class
End Namespace
