Namespace Zenvitor.Utils.Record
''' <summary>
''' Why a recording stopped. Rec.Stop takes the value as an Integer (1 is StopByUser); the
''' cancel of a webcam recording or of the program's exit is a Cancel.
''' </summary>
Public Enum enumRecStopType
    Duration = 0
    StopByUser = 1
    AsManual = 1
    Cancel = 2
    WebCam = 2
    eRec = 2
End Enum
End Namespace
