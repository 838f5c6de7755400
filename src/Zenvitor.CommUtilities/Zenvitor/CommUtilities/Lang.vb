Imports System.Xml
Imports V2 = Zenvitor.CommUtilities.Base.V2.Helpers

Namespace Zenvitor.CommUtilities
''' <summary>
''' One language file read by mLang.
''' </summary>
Public Class LangInfo
    Implements IComparable

    Public Property XMLDocument As XmlDocument
    Public Property File As String
    Public Property LanguageName As String
    Public Property DisplayName As String
    Public Property ImageFile As String
    Public Property ImageFile2x As String
    Public Property Image As Image
    Public Property Image2x As Image
    Public Property Attributes As Dictionary(Of String, String)
    Public Property Items As Dictionary(Of String, String)

    ''' <summary>
    ''' Sorted by language name.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(LanguageName, CType(obj, LangInfo).LanguageName, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>
''' The texts of this library's own screens, from the language files read by mLang: by default
''' the ones it ships, Lang\CommUtilities\*.xml beside the program, read on first use.
''' </summary>
Public Class Lang
    Private Shared m_lang As mLang = Nothing

    Public Shared Sub Init(Optional LangDir As String = "", Optional ReadImage As Boolean = True)
        m_lang = New mLang()
        Try
            m_lang.Init(LangDir, ReadImage)
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub

    Private Shared ReadOnly Property Current As mLang
        Get
            If m_lang Is Nothing Then Init(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Lang", "CommUtilities"))
            Return m_lang
        End Get
    End Property

    Public Shared ReadOnly Property LangInfos As LangInfo()
        Get
            Return Current.LangInfos
        End Get
    End Property

    Public Shared Property CurrentLanguageName As String
        Get
            Return Current.CurrentLanguageName
        End Get
        Set(value As String)
            Current.CurrentLanguageName = value
        End Set
    End Property

    Public Shared Function [Get](Key As String, Optional isAttrib As Boolean = False, Optional ReturnEnglishIfDoesnExist As Boolean = False) As String
        Return Current.Get(Key, isAttrib, ReturnEnglishIfDoesnExist)
    End Function

    ''' <summary>
    ''' The text of a key, in English where the current language lacks it, followed by the given
    ''' symbol (SymbolColon, SymbolExclamation).
    ''' </summary>
    Public Shared Function GetComm(Key As String, Optional Symbol As String = "") As String
        Return Current.Get(Key, False, True) & Symbol
    End Function

    Public Shared ReadOnly Property SymbolColon As String
        Get
            Return If(IsCurrentLanguageChinese(), "：", ":")
        End Get
    End Property

    Public Shared ReadOnly Property SymbolExclamation As String
        Get
            Return If(IsCurrentLanguageChinese(), "！", "!")
        End Get
    End Property

    ''' <summary>
    ''' Whether a language is Chinese: by default the current one. A language name
    ''' ("ChineseSimplified") is given unless IsLangCode is set ("zh-cn", "zh", "tw", "hk").
    ''' </summary>
    Public Shared Function IsCurrentLanguageChinese(Optional Language As String = Nothing, Optional IsLangCode As Boolean = False) As Boolean
        If Language Is Nothing Then
            Language = CurrentLanguageName
            IsLangCode = False
        End If
        If String.IsNullOrEmpty(Language) Then Return False
        If Not IsLangCode Then Language = V2.LangHelper.GetLangCode(Language)
        Dim code As String = Language.ToLower().Trim().Split("-"c)(0)
        Return code = "zh" OrElse code = "tw" OrElse code = "hk" OrElse code = "cn"
    End Function

    Public Shared Function GetLangCodes(LangCode As String) As String()
        Return V2.LangHelper.GetLangCodes(LangCode)
    End Function
End Class
End Namespace
