Imports Zenvitor.CommUtilities

Namespace AccountSupport
    Class PassportMessages
        Private Shared _cachedPath As String = "userList.json"

        Private Shared Function GetAccountUrl(ByVal email As Object) As String
            Dim url As String

            If Lang.IsCurrentLanguageChinese(DirectCast(email, String), True) Then
                url = "http://account.zenvitor.com/web/"
            Else
                url = "http://account.zenvitor.com/web/en/"
            End If

            Return url
        End Function

        Public Shared Function BuildPassportMessage(ByVal email As Object, ByVal initWebpage As enumPassportAccountInitWebPage, ByVal params As Object) As String
            email = DirectCast(email, String).ToLower.Trim
            Dim initURL As String = String.Format("{0}initWebpage?email={1}", GetAccountUrl(email), email)
            Dim initPage As String = String.Empty
            Select Case initWebpage
                Case enumPassportAccountInitWebPage.enumRegisterPage
                    initPage = "RegisterPage"
                Case enumPassportAccountInitWebPage.enumLoginPage
                    initPage = "LoginPage"
                Case enumPassportAccountInitWebPage.enumActivatePage
                    initPage = "ActivatePage"
                Case enumPassportAccountInitWebPage.enumDefault
            End Select

            If Not String.IsNullOrEmpty(initPage) Then
                initURL = String.Format("{0}&initPage={1}", initURL, initPage)
            End If

            Return initURL
        End Function

        Public Shared Function FormatTemplateMessage(ByVal email As Object, ByVal tplType As enumPassportMessageTemplate) As String
            email = DirectCast(email, String).ToLower.Trim
            Return String.Format("/api.php?json=0&act=sendMessage&height=auto&width=auto&email={1}&page={0}&short_doc=zh-cn&tplType={2}", GetAccountUrl(email), email, CType(tplType, Integer))
        End Function

        Public Shared Function FormatLabeledMessage(ByVal email As Object, ByVal aes As Object) As String
            email = DirectCast(email, String).ToLower.Trim

            Return String.Format("/api.php?json=0&act=sendMessage&height=auto&width=auto&initWebPage=1&initPage=%2Faccount&email={1}&page={0}&short_doc=zh-cn&src={2}", GetAccountUrl(email), email, aes)

        End Function

        Public Shared Function FormatReplacedMessage(ByVal email As Object, ByVal pwd As Object) As String
            Dim accountURL As String = GetAccountUrl(email)

            Dim initPage As String = "%2Faccount"
            Return String.Format("/api.php?act=sendMessage&height=auto&width=auto&initWebpage=2&initPage={1}&email={3}&page={0}&password={2}", accountURL, initPage, Uri.EscapeDataString(DirectCast(pwd, String)), email)
        End Function

        Friend Shared Function FormatWrappedMessage(ByVal product_pcode As Object) As String
            Return String.Format("{0}/{1}/", "http://account.zenvitor.com/web/en/", product_pcode)
        End Function

        Friend Shared ReadOnly Property CachedPath() As String
            Get
                Return _cachedPath
            End Get
        End Property

        Public Shared ReadOnly Property AppCacheFolder() As String
            Get
                Return System.IO.Path.Combine(Config.UserAppDataPath, CachedPath)
            End Get
        End Property

        Public Shared ReadOnly Property EnsureCacheDirectory() As String
            Get
                Dim passportToolkitAppDataPath As String = System.IO.Path.Combine(Config.UserCommProgramDataPath, "Lib.PassportToolkit")
                Dim dir As String = System.IO.Path.Combine(passportToolkitAppDataPath, "Lib_Passport_DBData")

                If Not System.IO.Directory.Exists(dir) Then
                    System.IO.Directory.CreateDirectory(dir)
                End If

                Return dir
            End Get
        End Property
    End Class
End Namespace
