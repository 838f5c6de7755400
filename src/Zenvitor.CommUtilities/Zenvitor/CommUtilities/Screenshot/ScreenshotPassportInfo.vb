' Carries a user's identity and token as four independent string properties, each a plain get/set
' over its own private field, with no checks or shared state.
Namespace Zenvitor.CommUtilities.Screenshot
    Public Class ScreenshotPassportInfo
        Public Property UserId() As String
            Get
                Return m_userId
            End Get
            Set(ByVal value As String)
                m_userId = Value
            End Set
        End Property
        ''' <summary>
        ''' Each backing field starts as Nothing, so a property that was never set reads back as
        ''' Nothing, not an empty string.
        ''' </summary>
        Private m_userId As String
        Public Property UserEmail() As String
            Get
                Return m_userEmail
            End Get
            Set(ByVal value As String)
                m_userEmail = Value
            End Set
        End Property
        Private m_userEmail As String
        Public Property UserNickName() As String
            Get
                Return m_userNickName
            End Get
            Set(ByVal value As String)
                m_userNickName = Value
            End Set
        End Property
        Private m_userNickName As String
        Public Property UserToken() As String
            Get
                Return m_userToken
            End Get
            Set(ByVal value As String)
                m_userToken = Value
            End Set
        End Property
        ''' <summary>
        ''' The token is stored and returned unchanged; nothing here links it to the id or email.
        ''' </summary>
        Private m_userToken As String
    End Class
End Namespace
