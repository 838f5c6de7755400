' Builds account, message-template, page, redirect and home URLs by filling format strings fetched
' from LocalizedStrings.mD5d3N2emX by index. A site postfix chosen from the language code goes
' into each URL. Every member is Shared, and deviceDataFileName is the only stored state. The
' directory properties combine Config paths with fixed folder names. Reading
' EnsureProgramDataDirectory also creates its folder on disk.
Imports System.IO
Imports Zenvitor.CommUtilities


Namespace PassportLinks
Class PassportUrlBuilder
    ''' <summary>
    ''' Loaded once when the type initializes. GetAppDataFolderName returns it unchanged.
    ''' </summary>
    Private Shared deviceDataFileName As String = LocalizedStrings.mD5d3N2emX(17870)

    ''' <summary>
    ''' Picks one of two postfixes: one when Lang.IsCurrentLanguageChinese accepts the code,
    ''' otherwise the same string that BuildHomeLink always uses.
    ''' </summary>
    Private Shared Function GetSitePostfix(language As String) As String
        If (Lang.IsCurrentLanguageChinese(language, True)) Then
            Return LocalizedStrings.mD5d3N2emX(17908)
        Else
            Return LocalizedStrings.mD5d3N2emX(4044)
        End If
    End Function

    Public Shared Function BuildAccountInitUrl(language As String, ByVal page As enumPassportAccountInitWebPage, ByVal reserved As String) As String
        ' The code is lowercased and trimmed before the postfix check and the URL, so " ZH " and
        ' "zh" give the same result. A Nothing language throws here.
        language = language.ToLower().Trim()

        Dim emailPostfix As String = GetSitePostfix(language)
        Dim url As String = String.Format(LocalizedStrings.mD5d3N2emX(17992), emailPostfix, language)

        Dim webPage As String = String.Empty

        ' enumDefault, or any value not listed, leaves webPage empty, so the base URL is returned
        ' as built.
        Select Case page
            Case enumPassportAccountInitWebPage.enumRegisterPage
                webPage = LocalizedStrings.mD5d3N2emX(18062)
            Case enumPassportAccountInitWebPage.enumLoginPage
                webPage = LocalizedStrings.mD5d3N2emX(18082)
            Case enumPassportAccountInitWebPage.enumActivatePage
                webPage = LocalizedStrings.mD5d3N2emX(18096)
            Case enumPassportAccountInitWebPage.enumDefault
        End Select
        If Not String.IsNullOrEmpty(webPage) Then
            ' A second format string joins the base URL and the page name, but only when a page
            ' was chosen.
            url = String.Format(LocalizedStrings.mD5d3N2emX(18116), url, webPage)
        End If

        Return url
    End Function

    Public Shared Function BuildMessageTemplateUrl(language As String, ByVal template As enumPassportMessageTemplate) As String

        language = language.ToLower().Trim()

        Dim emailPostfix As String = GetSitePostfix(language)
        ' Integer.Parse(CStr(CInt(template))) turns the enum's numeric value into text and back,
        ' so the URL gets that same integer.
        Return String.Format(LocalizedStrings.mD5d3N2emX(18138), emailPostfix, language, Integer.Parse(CStr(CInt(template))))
    End Function
    Public Shared Function BuildPageLink(language As String, page As String) As String
        language = language.ToLower().Trim()

        Dim emailPostfix As String = GetSitePostfix(language)
        ' The page text is inserted exactly as given, without encoding.
        Return String.Format(LocalizedStrings.mD5d3N2emX(18274), emailPostfix, language, page)
    End Function

    Public Shared Function BuildRedirectUrl(language As String, target As String) As String
        ' This method does not normalize the language. The code only picks the postfix and is then
        ' replaced by a fixed string, so every redirect carries the same language part. The target
        ' also has one substring swapped for another before insertion.
        Dim postfixStr As String = GetSitePostfix(language)

        language = LocalizedStrings.mD5d3N2emX(18346)
        Return String.Format(LocalizedStrings.mD5d3N2emX(18356), postfixStr, language, target.Replace(LocalizedStrings.mD5d3N2emX(5942), LocalizedStrings.mD5d3N2emX(18514)))
    End Function

    Friend Shared Function BuildHomeLink(page As String) As String
        ' Always uses the non-Chinese postfix, whatever language is current.
        Return String.Format(LocalizedStrings.mD5d3N2emX(18524), LocalizedStrings.mD5d3N2emX(4044), page)
    End Function

    Friend Shared ReadOnly Property GetAppDataFolderName As String
        Get
            Return deviceDataFileName
        End Get
    End Property

    Public Shared ReadOnly Property GetUserAppDataDirectory As String
        Get
            ' Recomputed on each read from Config.UserAppDataPath, and it never creates the
            ' folder.
            Return Path.Combine(Config.UserAppDataPath, GetAppDataFolderName)
        End Get
    End Property

    Public Shared ReadOnly Property EnsureProgramDataDirectory As String
        Get
            ' Reading this property creates the two nested folders under
            ' Config.UserCommProgramDataPath if they are missing, so it can fail on a read-only or
            ' inaccessible location.
            Dim directoryPath As String = Path.Combine(Path.Combine(Config.UserCommProgramDataPath, LocalizedStrings.mD5d3N2emX(18570)), LocalizedStrings.mD5d3N2emX(18590))
            If (Not Directory.Exists(directoryPath)) Then
                Directory.CreateDirectory(directoryPath)
            End If
            Return directoryPath
        End Get
    End Property


End Class
End Namespace
