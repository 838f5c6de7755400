Namespace Zenvitor.Utils.Record
''' <summary>
''' Stand-in for a camera of the native capture engine (a device): the managed engine finds no
''' camera, so none of these is created by the program and a preview never starts. A recording
''' of a camera encodes the frames that its NewFrame event delivers (32-bit BGRA).
''' </summary>
Public Class WebCamDevice
    Public Class DeviceProperty
        Public Property Index As Integer = 0
        Public Property FrameSize As Size = Size.Empty
        Public Property AverageFPS As Integer = 30
    End Class

    Public Delegate Sub NewFrameEventHandler(ByVal sender As Object, ByVal buff As IntPtr, ByVal width As Integer, ByVal height As Integer)
    Public Event NewFrame As NewFrameEventHandler
    Public Event onDeviceReady(ByVal device As WebCamDevice)

    Public Property Name As String = ""
    Public Property GUID As String = ""
    Public Property Index As Integer = 0
    Public Property DeviceProperties As DeviceProperty() = New DeviceProperty() {}
    Public Property SelectedProperty As DeviceProperty = Nothing
    Public Property ResumeAfterRecording As Boolean = False
    Public ReadOnly Property IsRunning As Boolean = False

    Public Function PreviewStart(ByVal drawWinHandle As IntPtr) As Boolean
        Return False
    End Function

    Public Function PreviewStart(ByVal show As Boolean) As Boolean
        Return False
    End Function

    Public Function PreviewStartWithSink() As Boolean
        Return False
    End Function

    Public Sub PreviewStop()
    End Sub

    Public Sub SetHorizontalFlip(ByVal flip As Boolean)
    End Sub

    Public Sub ChangeResolution(ByVal propertyIndex As Integer)
    End Sub

    Public Sub DisplayPropertyPage(ByVal owner As IntPtr)
    End Sub
End Class
End Namespace
