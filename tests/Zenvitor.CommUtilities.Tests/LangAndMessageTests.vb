Imports System.IO
Imports System.Web

''' <summary>
''' The language tables read from a folder, and the account request that carries a new password.
''' </summary>
Public Class LangAndMessageTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly configured As String = Config.GetLang()

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Config.SetLang(configured)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub LanguagesWithoutAFlagLoadAndAConfiguredLanguageWithoutAFileFallsBackToEnglish()
        File.WriteAllText(Path.Combine(dir, "English.xml"), "<lang LangName=""English""><x name=""OK"">OK</x></lang>")
        File.WriteAllText(Path.Combine(dir, "French.xml"), "<lang LangName=""Français""><x name=""OK"">D'accord</x></lang>")
        Config.SetLang("German")
        Dim lang As New mLang()
        lang.Init(dir)
        Assert.Equal({"English", "French"}, lang.LangInfos.Select(Function(i) i.LanguageName))
        Assert.Equal("English", lang.Get("LangName", True, True))
    End Sub

    <Fact>
    Public Sub AFolderWithoutLanguageFilesGivesEmptyTexts()
        File.WriteAllText(Path.Combine(dir, "Readme.xml"), "<readme/>")
        Dim lang As New mLang()
        lang.Init(dir)
        Assert.Equal("", lang.Get("OK", False, True))
    End Sub

    <Fact>
    Public Sub ThePasswordMessageNamesTheAccountAndKeepsThePassword()
        Dim url As String = AccountSupport.PassportMessages.FormatReplacedMessage("user@example.com", "a&b+c=d%")
        Dim query = HttpUtility.ParseQueryString(url.Substring(url.IndexOf("?"c)))
        Assert.Equal("user@example.com", query("email"))
        Assert.Equal("a&b+c=d%", query("password"))
    End Sub

    <Fact>
    Public Sub TheAccountPageLinkStartsAtTheSiteAndNamesTheAccount()
        Assert.Equal("http://account.zenvitor.com/web/en/initWebpage?email=user@example.com&initPage=LoginPage",
                     AccountSupport.PassportMessages.BuildPassportMessage(" User@Example.com", enumPassportAccountInitWebPage.enumLoginPage, Nothing))
        Dim url As String = AccountSupport.PassportMessages.FormatTemplateMessage("user@example.com", enumPassportMessageTemplate.enumDefault)
        Assert.Equal("user@example.com", HttpUtility.ParseQueryString(url.Substring(url.IndexOf("?"c)))("email"))
    End Sub
End Class
