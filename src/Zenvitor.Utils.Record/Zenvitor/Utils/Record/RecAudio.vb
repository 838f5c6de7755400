Imports RecordAudio = Zenvitor.RecordAudio

Namespace Zenvitor.Utils.Record
''' <summary>
''' Sound devices and choices, read from the audio engine Zenvitor.RecordAudio.
''' </summary>
Public Class RecAudio
    Shared Event onMicrophoneVolumeChanged(ByVal volume As Integer)
    Shared Event SystemSoundVolumeMonitorValueChanged(ByVal volume As Integer)
    Shared Event MicrophoneVolumeMonitorValueChanged(ByVal volume As Integer)

    ''' <summary>
    ''' The device under the name that part of the callers use.
    ''' </summary>
    Public Class AudioDevice
        Inherits Record.AudioDevice
    End Class

    Public Class DefaultOption
        Public Property Input As enumAudioInput = CType(RecordAudio.RecAudio.DefaultOptions.Input + 1, enumAudioInput)
        Public Property Quality As enumAudioQuality = CType(RecordAudio.RecAudio.DefaultOptions.Quality, enumAudioQuality)
    End Class

    Public Shared ReadOnly Property DefaultOptions As New DefaultOption()

    ''' <summary>
    ''' The engine's devices; empty until Rec.InitAudio has run.
    ''' </summary>
    Public Shared ReadOnly Property AudioDevices As AudioDevice()
        Get
            Return (If(RecordAudio.RecAudio.AudioDevices, {})).Select(Function(d) New AudioDevice With {
                .Device = d, .GUID = d.Name, .Name = d.ToString(), .Index = d.Index, .IsDefault = d.IsDefault,
                .Type = If(d.Type = RecordAudio.enumAudioDeviceType.Playback, enumAudioDeviceType.Output, enumAudioDeviceType.Input)}).ToArray()
        End Get
    End Property

    Public Shared ReadOnly Property AudioInputs As String()
        Get
            Return {"None"}.Concat(RecordAudio.RecAudio.AudioInputs).ToArray()
        End Get
    End Property

    Public Shared ReadOnly Property AudioQualitys As String()
        Get
            Return RecordAudio.RecAudio.AudioQualitys
        End Get
    End Property

    Public Shared ReadOnly Property OutputFormats As String()
        Get
            Return RecordAudio.RecAudio.OutputFormats
        End Get
    End Property

    Public Shared ReadOnly Property AudioFrequencys As Integer() = {44100}

    Public Shared Function VolumeGet(ByVal deviceType As enumAudioDeviceType, Optional ByVal device As Record.AudioDevice = Nothing) As Integer
        Return RecordAudio.RecAudio.VolumeGet(CType(deviceType, RecordAudio.enumAudioDeviceType), device?.Device)
    End Function

    Public Shared Function VolumeSet(ByVal deviceType As enumAudioDeviceType, ByVal volume As Integer, Optional ByVal device As Record.AudioDevice = Nothing) As Boolean
        Return RecordAudio.RecAudio.VolumeSet(CType(deviceType, RecordAudio.enumAudioDeviceType), volume, device?.Device)
    End Function

    ''' <summary>
    ''' The level meters and voice activity detection belong to the native sound device; the
    ''' audio engine has none, so these do nothing and no level is reported.
    ''' </summary>
    Public Shared Sub StartMonitorDeviceVolume(ByVal device As Record.AudioDevice)
    End Sub

    Public Shared Sub StopMonitor()
    End Sub

    Public Shared Sub SetVoiceActivityDetection(ByVal enable As Boolean)
    End Sub
End Class
End Namespace
