Namespace Zenvitor.Utils.Record
Public Class RecWebcam
    ''' <summary>
    ''' The cameras found by Rec.InitCamera.
    ''' </summary>
    Public Shared Property WebCamDevices As WebCamDevice() = New WebCamDevice() {}
    ''' <summary>
    ''' The pixel format asked of the cameras ("rgb32").
    ''' </summary>
    Public Shared Property ImageDataType As String = "rgb32"
End Class
End Namespace
