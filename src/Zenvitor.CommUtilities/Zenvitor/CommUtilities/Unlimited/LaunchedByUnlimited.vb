Namespace Zenvitor.CommUtilities.Unlimited
''' <summary>
''' Whether the Unlimited launcher started this program, as Base.V2's UnlimitedClient found it.
''' </summary>
Public Module UnlimitedLaunch
    Public ReadOnly Property LaunchedByUnlimited As Boolean
        Get
            Return Base.V2.Unlimited.UnlimitedClient.LaunchedByUnlimited
        End Get
    End Property
End Module
End Namespace
