Namespace Zenvitor.Utils.Record
''' <summary>
''' 录制类型. Aliases share one value; the region-like kinds that the engine does not tell
''' apart are recorded as a region.
''' </summary>
Public Enum enumRecType
    FullScreen = 0
    Rec_FullScreen = 0
    Region = 1
    Rec_Region = 1
    rectangle = 1
    Window = 2
    ActiveWindow = 2
    Webcam = 3
    Camera = 3
    Rec_Webcam = 3
    Audio = 4
    Rec_Audio = 4
    OnlyAudio = 4
    Game = 5
    GameFall = 6
    FixedArea = 1
    MouseArea = 8
    Custom = 9
    Gif = 10
    RegionScreenshot = 11
    INTERVAL_SCREENSHOT = 12
    LONG_BACKGROUND_GIF = 13
    REC_COM_REGION_AV = 14
    REC_COM_CAPTURE_AV = 15
End Enum
End Namespace
