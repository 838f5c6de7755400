''' <summary>
''' Why a recording stops: manually, after a duration, at a set time, or on a device state change.
''' </summary>
Public Enum enumRecStopType
    Manually = 0
    ForDuration = 1
    AtTime = 2
    DeviceStateChanged = 3
End Enum
