' Declares a read-only set of images that an implementing class must supply, grouped under
' general, purchase and activation, and window control-box headings. Nothing here can be set, so
' consumers only read what the implementation provides.
Imports System.Drawing

Namespace Zenvitor.CommUtilities
''' <summary>
''' Friend limits both implementers and consumers to this assembly.
''' </summary>
Friend Interface IResourceTable

    'Base
    ReadOnly Property ImageUpdate As Image
    ReadOnly Property ImageFeedback As Image
    ReadOnly Property ImageStateSuccess As Image
    'Buy and Active
    ReadOnly Property PassportLimit As Image
    ReadOnly Property PassportRight As Image
    ReadOnly Property PassportCry As Image
    ReadOnly Property UnlimitedLogo As Image
    'BaseUI
    ReadOnly Property BtnControlboxCloseNormal As Image
    ReadOnly Property BtnControlboxCloseDown As Image
    ReadOnly Property BtnControlboxCloseHover As Image
    ReadOnly Property BtnControlboxMinNormal As Image
    ReadOnly Property BtnControlboxMinDown As Image
    ReadOnly Property BtnControlboxMinHover As Image
    ReadOnly Property BtnControlboxMaxNormal As Image
    ReadOnly Property BtnControlboxMaxDown As Image
    ReadOnly Property BtnControlboxMaxHover As Image
    ReadOnly Property BtnControlboxRestoreNormal As Image
    ReadOnly Property BtnControlboxRestoreDown As Image
    ReadOnly Property BtnControlboxRestoreHover As Image
    ReadOnly Property BtnControlboxBackNormal As Image
    ReadOnly Property BtnControlboxBackDown As Image
    ReadOnly Property BtnControlboxBackHover As Image
    ''' <summary>
    ''' Loading stands alone, with no variants.
    ''' </summary>
    ReadOnly Property Loading As Image

End Interface
End Namespace
