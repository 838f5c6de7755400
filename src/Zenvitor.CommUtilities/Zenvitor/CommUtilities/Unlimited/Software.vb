' Plain data holder of three settable string properties, with no logic or validation.
Namespace Zenvitor.CommUtilities.Unlimited
Public Class Software
    Public Property IconPath As String

    Public Property LancherPath As String

    Public Property Name As String
End Class
End Namespace
