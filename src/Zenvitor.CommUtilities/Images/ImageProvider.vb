' Exposes a fixed, numbered set of images through instance getters, each of which forwards to the
' ImageResources member with the same number and returns its result unchanged.
Namespace Images

''' <summary>
''' Declares no fields beyond whatever ImageProviderBase holds, so the getters can be called in any
''' order and as often as needed. Whether a call yields a new Image or a shared one is decided by
''' ImageResources, not here.
''' </summary>
Friend Class ImageProvider
    Inherits ImageProviderBase

    ''' <summary>
    ''' Getter numbers map one to one onto resource members, so GetImage01 returns Image01 and
    ''' GetImage23 returns Image23. A new image needs both a resource member and a getter with the
    ''' next free number.
    ''' </summary>
    Public Function GetImage01() As Image
        Return ImageResources.Image01()
    End Function

    Public Function GetImage02() As Image
        Return ImageResources.Image02()
    End Function

    Public Function GetImage03() As Image
        Return ImageResources.Image03()
    End Function

    Public Function GetImage04() As Image
        Return ImageResources.Image04()
    End Function

    Public Function GetImage05() As Image
        Return ImageResources.Image05()
    End Function

    Public Function GetImage06() As Image
        Return ImageResources.Image06()
    End Function

    Public Function GetImage07() As Image
        Return ImageResources.Image07()
    End Function

    Public Function GetImage08() As Image
        Return ImageResources.Image08()
    End Function

    Public Function GetImage09() As Image
        Return ImageResources.Image09()
    End Function

    Public Function GetImage10() As Image
        Return ImageResources.Image10()
    End Function

    Public Function GetImage11() As Image
        Return ImageResources.Image11()
    End Function

    Public Function GetImage12() As Image
        Return ImageResources.Image12()
    End Function

    Public Function GetImage13() As Image
        Return ImageResources.Image13()
    End Function

    Public Function GetImage14() As Image
        Return ImageResources.Image14()
    End Function

    Public Function GetImage15() As Image
        Return ImageResources.Image15()
    End Function

    Public Function GetImage16() As Image
        Return ImageResources.Image16()
    End Function

    Public Function GetImage17() As Image
        Return ImageResources.Image17()
    End Function

    Public Function GetImage18() As Image
        Return ImageResources.Image18()
    End Function

    Public Function GetImage19() As Image
        Return ImageResources.Image19()
    End Function

    Public Function GetImage20() As Image
        Return ImageResources.Image20()
    End Function

    Public Function GetImage21() As Image
        Return ImageResources.Image21()
    End Function

    Public Function GetImage22() As Image
        Return ImageResources.Image22()
    End Function

    Public Function GetImage23() As Image
        ' Numbering runs from 01 to 23 with no gaps.
        Return ImageResources.Image23()
    End Function

End Class

End Namespace
