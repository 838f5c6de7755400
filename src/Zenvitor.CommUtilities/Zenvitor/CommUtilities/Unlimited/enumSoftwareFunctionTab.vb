' Lists three software function tabs with fixed values 0, 1 and 2.
Namespace Zenvitor.CommUtilities.Unlimited
Public Enum enumSoftwareFunctionTab
    enumHome = 0
    enumInstalled = 1
    enumNews = 2
End Enum
End Namespace
