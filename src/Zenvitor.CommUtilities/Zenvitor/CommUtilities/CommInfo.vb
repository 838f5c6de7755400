Namespace Zenvitor.CommUtilities
''' <summary>
''' What the host program tells this library about itself: product, links and main window.
''' </summary>
Public Class CommInfo
    Public Shared Property AppInfo As New CommAppInfo
    Public Shared Property UrlInfo As New CommUrlInfo
    Public Shared Property WindowInfo As New CommWindowInfo
End Class

Public Class CommAppInfo
    Public Property AppID As CommProduct.enumProductID = CommProduct.enumProductID.None
    Public Property LocalizedName As String = ""
    Public Property PackageType As enumPackageType = enumPackageType.NormalPackage
    ''' <summary>
    ''' Edition tag; ad-supported editions start with "ads-".
    ''' </summary>
    Public Property AppType As String = ""

    ''' <summary>
    ''' The product's home page in the current language, from the product catalogue.
    ''' </summary>
    Public Function Website() As String
        Dim info = CommProduct.GetProductInfo(AppID, Base.V2.Helpers.LangHelper.GetLangCode(Lang.CurrentLanguageName))
        Return If(info Is Nothing, String.Empty, info.HomeUrl)
    End Function
End Class

Public Class CommUrlInfo
    Public Property Order As String = ""
    Public Property Renew As String = ""
    Public Property Support As String = ""
End Class

''' <summary>
''' The host's main window: its icon, where it stands and its handle.
''' </summary>
Public Class CommWindowInfo
    Public Property Icon As Icon = Nothing
    Public Property Rectangle As Rectangle = Screen.PrimaryScreen.WorkingArea
    Public Property Handle As IntPtr = IntPtr.Zero
End Class

Public Enum enumPackageType
    NormalPackage = 0
    PromotionPackage = 1
    AffiliatePackage = 2
End Enum

''' <summary>
''' Which buttons the trial dialog offers, named by the button on the left, then the others.
''' </summary>
Public Enum enumPassportTrialWindowAppearance
    Login____Evaluate_Order
    Login____Activate_Order
    Login____Order
    Activate____Evaluate_Order
    Activate____Order
    Evaluate____Order
    Login____Evaluate
    Login____Activate__Evaluate_Order
    Order
End Enum

''' <summary>
''' The page the account window opens on.
''' </summary>
Public Enum enumPassportAccountInitWebPage
    enumDefault = 0
    enumRegisterPage = 1
    enumLoginPage = 2
    enumActivatePage = 3
End Enum

''' <summary>
''' Message templates of the account server; only their numbers are sent.
''' </summary>
Public Enum enumPassportMessageTemplate
    enumDefault = 0
End Enum
End Namespace
