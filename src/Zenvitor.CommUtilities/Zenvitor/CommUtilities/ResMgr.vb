Namespace Zenvitor.CommUtilities
''' <summary>
''' The images of this library's screens. None ships with the checkout, so each is a blank
''' placeholder of the size its screen lays out.
''' </summary>
Friend Module ImageAssets
    Friend Function Placeholder(Optional size As Integer = 64) As Bitmap
        Return New Bitmap(size, size)
    End Function

    Friend ReadOnly Property update As Image = Placeholder()
    Friend ReadOnly Property feedback As Image = Placeholder()
    Friend ReadOnly Property stateSuccess As Image = Placeholder()
    Friend ReadOnly Property account_limit As Image = Placeholder(16)
    Friend ReadOnly Property account_right As Image = Placeholder(16)
    Friend ReadOnly Property account_trial As Image = Placeholder()
    Friend ReadOnly Property unlimited_logo As Image = Placeholder(96)
    Friend ReadOnly Property control_box As Image = Placeholder(24)
End Module

''' <summary>
''' Hands out the image table of the screens and the numbered image provider.
''' </summary>
Friend Class ResMgr
    Public Shared ReadOnly Property Table As IResourceTable = New ResourceTable()
    Public Shared ReadOnly Property Instance As New Images.ImageProvider()

    Private Class ResourceTable
        Implements IResourceTable
        Public ReadOnly Property ImageUpdate As Image = ImageAssets.update Implements IResourceTable.ImageUpdate
        Public ReadOnly Property ImageFeedback As Image = ImageAssets.feedback Implements IResourceTable.ImageFeedback
        Public ReadOnly Property ImageStateSuccess As Image = ImageAssets.stateSuccess Implements IResourceTable.ImageStateSuccess
        Public ReadOnly Property PassportLimit As Image = ImageAssets.account_limit Implements IResourceTable.PassportLimit
        Public ReadOnly Property PassportRight As Image = ImageAssets.account_right Implements IResourceTable.PassportRight
        Public ReadOnly Property PassportCry As Image = ImageAssets.account_trial Implements IResourceTable.PassportCry
        Public ReadOnly Property UnlimitedLogo As Image = ImageAssets.unlimited_logo Implements IResourceTable.UnlimitedLogo
        Public ReadOnly Property BtnControlboxCloseNormal As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxCloseNormal
        Public ReadOnly Property BtnControlboxCloseDown As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxCloseDown
        Public ReadOnly Property BtnControlboxCloseHover As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxCloseHover
        Public ReadOnly Property BtnControlboxMinNormal As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMinNormal
        Public ReadOnly Property BtnControlboxMinDown As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMinDown
        Public ReadOnly Property BtnControlboxMinHover As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMinHover
        Public ReadOnly Property BtnControlboxMaxNormal As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMaxNormal
        Public ReadOnly Property BtnControlboxMaxDown As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMaxDown
        Public ReadOnly Property BtnControlboxMaxHover As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxMaxHover
        Public ReadOnly Property BtnControlboxRestoreNormal As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxRestoreNormal
        Public ReadOnly Property BtnControlboxRestoreDown As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxRestoreDown
        Public ReadOnly Property BtnControlboxRestoreHover As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxRestoreHover
        Public ReadOnly Property BtnControlboxBackNormal As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxBackNormal
        Public ReadOnly Property BtnControlboxBackDown As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxBackDown
        Public ReadOnly Property BtnControlboxBackHover As Image = ImageAssets.control_box Implements IResourceTable.BtnControlboxBackHover
        Public ReadOnly Property Loading As Image = ImageAssets.update Implements IResourceTable.Loading
    End Class
End Class

''' <summary>
''' Base of the image providers.
''' </summary>
Friend MustInherit Class ImageProviderBase
End Class

Friend Interface IImageResourceProvider
    ReadOnly Property GetUpdateImage As Image
    ReadOnly Property GetFeedbackImage As Image
    ReadOnly Property GetStateSuccessImage As Image
    ReadOnly Property GetAccountLimitImage As Image
    ReadOnly Property GetAccountRightImage As Image
    ReadOnly Property GetAccountTrialImage As Image
End Interface
End Namespace

Namespace Images
''' <summary>
''' The numbered images behind ImageProvider (03 is the update dialogs' picture).
''' </summary>
Friend Module ImageResources
    Public ReadOnly Property Image01 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image02 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image03 As Image = ImageAssets.update
    Public ReadOnly Property Image04 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image05 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image06 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image07 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image08 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image09 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image10 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image11 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image12 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image13 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image14 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image15 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image16 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image17 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image18 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image19 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image20 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image21 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image22 As Image = ImageAssets.Placeholder()
    Public ReadOnly Property Image23 As Image = ImageAssets.Placeholder()
End Module
End Namespace

Namespace UpdateNotice
''' <summary>
''' The picture of the update notice.
''' </summary>
Friend Module ImageResources
    Public Function LogoImage() As Image
        Return ImageAssets.update
    End Function
End Module
End Namespace

Namespace My.Resources
''' <summary>
''' The resources the screens name: blank placeholders (the share menu scales its icons to 24).
''' </summary>
<HideModuleName>
Friend Module Resources
    Friend ReadOnly Property stateSuccess As Bitmap = ImageAssets.Placeholder()
    Friend ReadOnly Property share_facebook As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_twitter As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_google As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_tumblr As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_myspace As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_stumbleupon As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_linkedin As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_pinterest As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_digg As Bitmap = ImageAssets.Placeholder(24)
    Friend ReadOnly Property share_bebo As Bitmap = ImageAssets.Placeholder(24)
End Module
End Namespace
