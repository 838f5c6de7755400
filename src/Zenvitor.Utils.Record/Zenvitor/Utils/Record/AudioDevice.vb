Namespace Zenvitor.Utils.Record
''' <summary>
''' A sound device of the audio engine (Zenvitor.RecordAudio). The virtual devices stand for
''' the engine's default device of their kind.
''' </summary>
Public Class AudioDevice
    Public Property GUID As String = ""
    Public Property Name As String = ""
    Public Property Index As Integer = 0
    Public Property Type As enumAudioDeviceType = enumAudioDeviceType.Input
    Public Property IsDefault As Boolean = False
    Friend Property Device As Zenvitor.RecordAudio.RecAudio.AudioDevice = Nothing

    Public Shared ReadOnly Property VirtualAllPlaybackDevice As New AudioDevice With {.GUID = "VirtualAllPlayback", .Type = enumAudioDeviceType.Output}
    Public Shared ReadOnly Property VirtualConfPlaybackDevice As New AudioDevice With {.GUID = "VirtualConfPlayback", .Type = enumAudioDeviceType.Output}
    Public Shared ReadOnly Property VirtualAllRecordingDevice As New AudioDevice With {.GUID = "VirtualAllRecording", .Type = enumAudioDeviceType.Input}
    Public Shared ReadOnly Property VirtualConfRecordingDevice As New AudioDevice With {.GUID = "VirtualConfRecording", .Type = enumAudioDeviceType.Input}

    ''' <summary>
    ''' Opens the playback devices, which a recording of the system sound listens to.
    ''' </summary>
    Public Sub Open()
        If Type = enumAudioDeviceType.Output Then Zenvitor.RecordAudio.RecAudio.StartDevice()
    End Sub

    Public Overrides Function ToString() As String
        Return If(Device IsNot Nothing, Device.ToString(), GUID)
    End Function
End Class
End Namespace
