Public Class PrivateWindowTests
    <Fact>
    Public Sub ComponentWindowStartsAndTheLoggerWrites()
        Using window As New PrivateWindow()
            window.Show()
            window.Hide()
            Assert.Same(window.lblSpectrum, window.LabelSpectrum)
            Assert.Equal(AudioSoundRecorder.enumEncodingFormats.ENC_MP3, window.AudioSoundRecorder1.EncodeFormatForRecording)
            Assert.Equal(AudioSoundRecorder.enumMp3EncodeModes.MP3ENCODEMODE_CBR, window.AudioSoundRecorder1.EncodeFormats.MP3.EncodeMode)
        End Using
        Dim mark As String = Guid.NewGuid().ToString()
        Logger.Log.i(mark)
        Dim text As String = File.ReadAllText(Config.LogFile)
        Assert.Contains("Version: 20170223", text)
        Assert.Contains(mark, text)
    End Sub
End Class
