''' <summary>
''' 工具类
''' </summary>
Friend Class Utils
    Inherits Zenvitor.CommUtilities.Utils

    Public Shared Sub PlayStartRecordingSound()
        ' Background mode returns at once, so the caller does not wait for the start sound to
        ' finish.
        My.Computer.Audio.Play(My.Resources.sound_record_start, AudioPlayMode.Background)
    End Sub
    Public Shared Sub PlayStopRecordingSound()
    End Sub
End Class
