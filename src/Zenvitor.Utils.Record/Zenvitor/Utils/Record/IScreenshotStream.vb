Namespace Zenvitor.Utils.Record
''' <summary>
''' A source of screen frames: Image frames (onNewFrame) or raw 32-bit BGRA buffers
''' (onNewRawFrame), as RawFrame says.
''' </summary>
Friend Interface IScreenshotStream
    Delegate Sub onNewFrameEventHandler(ByVal sender As Object, ByVal frame As Image)
    Delegate Sub onNewRawFrameEventHandler(ByVal sender As Object, ByVal frameData As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal timeStamp As Long)
    Event onNewFrame As onNewFrameEventHandler
    Event onNewRawFrame As onNewRawFrameEventHandler
    Property RawFrame As Boolean
    Property CaptureRectangle As Rectangle
    Sub Start()
    Sub [Stop]()
End Interface
End Namespace
