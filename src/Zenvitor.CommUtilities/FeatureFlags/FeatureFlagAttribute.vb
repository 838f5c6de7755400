' Defines an attribute that can be applied any number of times to assemblies, types, members,
' parameters and delegates, and that derived types and overriding members do not inherit. It holds
' three true/false switches and a text label.
Imports System.Runtime.InteropServices

Namespace FeatureFlags
<ComVisible(True)>
<AttributeUsage(
     AttributeTargets.[Assembly] Or
     AttributeTargets.Class Or
     AttributeTargets.Struct Or
     AttributeTargets.Enum Or
     AttributeTargets.Method Or
     AttributeTargets.[Property] Or
     AttributeTargets.Field Or
     AttributeTargets.[Event] Or
     AttributeTargets.Interface Or
     AttributeTargets.Parameter Or
     AttributeTargets.Delegate,
    AllowMultiple:=True,
    Inherited:=False)>
Friend NotInheritable Class FeatureFlagAttribute
    Inherits Attribute

    ''' <summary>
    ''' All three switches default to True, so an element marked without naming any of them counts
    ''' as enabled, visible and active.
    ''' </summary>
    Public Property Enabled As Boolean = True

    Public Property Visible As Boolean = True

    Public Property Active As Boolean = True

    Public Property Label As String = ""
End Class
End Namespace
