' Lists three license kinds; typeAuto, declared first, has value zero.
Namespace Zenvitor.CommUtilities
''' <summary>
''' License类型
''' </summary>
Public Enum enumLicenseType
    typeAuto
    typeOrderLicense
    typeVolLicense
End Enum
End Namespace
