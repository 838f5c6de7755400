Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Recording through Rec and the recorder component's stand-in, whose devices hear a tone written
''' here (or silence).
''' </summary>
Public Class RecTests
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "RecTests" & Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly Tone As String = WriteTone()

    Shared Sub New()
        Directory.CreateDirectory(Dir)
        Rec.Init()
    End Sub

    ''' <summary>
    ''' Five seconds of a 440 Hz tone, 44.1 kHz 16-bit stereo.
    ''' </summary>
    Private Shared Function WriteTone() As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        Dim frames As Integer = 44100 * 5
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + frames * 4) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(2)) : w.Write(44100) : w.Write(44100 * 4) : w.Write(CShort(4)) : w.Write(CShort(16))
            w.Write("data".ToCharArray()) : w.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                Dim s As Short = CShort(12000 * Math.Sin(2 * Math.PI * 440 * i / 44100))
                w.Write(s) : w.Write(s)
            Next
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Records for the given time and waits for onStopped; gives its stop type and file.
    ''' </summary>
    Private Shared Function RecordFor(file As String, format As String, quality As enumAudioQuality, ms As Integer, ByRef stoppedFile As String, ByRef deleted As Boolean) As enumRecStopType
        Dim stopped As New ManualResetEventSlim()
        Dim stopType As enumRecStopType = enumRecStopType.Manually
        Dim outFile As String = Nothing, wasDeleted As Boolean
        Dim handler As Rec.onStoppedEventHandler = Sub(t, f, d, duration, size)
                                                       stopType = t : outFile = f : wasDeleted = d
                                                       stopped.Set()
                                                   End Sub
        AddHandler Rec.onStopped, handler
        Try
            With Rec.Options
                .OutputFile = file
                .AudioInput = enumAudioInput.Microphone
                .AudioFormat = format
                .AudioQuality = quality
                .StopType = enumRecStopType.ForDuration
                .StopForDuration = ms
            End With
            Assert.Equal(enumErrorCode.ERR_NO_ERROR, Rec.Start())
            Assert.Equal(enumRecState.STATE_RECORDING, Rec.Status)
            Assert.True(stopped.Wait(ms + 15000))
        Finally
            RemoveHandler Rec.onStopped, handler
        End Try
        stoppedFile = outFile
        deleted = wasDeleted
        Return stopType
    End Function

    <Fact>
    Public Sub RecordsTheDeviceToAFileOfTheChosenQualityAndStopsAfterTheDuration()
        AudioSoundRecorder.AudioSoundRecorder.SourceFile = Tone
        Rec.Options.AudioEnableDeleteSmallFile = False
        Dim low As String = Nothing, high As String = Nothing, deleted As Boolean
        Assert.Equal(enumRecStopType.ForDuration, RecordFor(Path.Combine(Dir, "low.mp3"), "mp3", enumAudioQuality.Low, 2000, low, deleted))
        Assert.Equal(enumRecState.STATE_STOPPED, Rec.Status)
        Assert.False(deleted)
        ' 64 kbit/s for about two seconds: some 16 KB.
        Dim lowSize As Long = New FileInfo(low).Length
        Assert.InRange(lowSize, 12000, 24000)

        ' The same name again gets a free one; 320 kbit/s makes it about five times larger.
        Assert.Equal(enumRecStopType.ForDuration, RecordFor(Path.Combine(Dir, "low.mp3"), "mp3", enumAudioQuality.High, 2000, high, deleted))
        Assert.Equal(Path.Combine(Dir, "low(1).mp3"), high)
        Assert.InRange(New FileInfo(high).Length, lowSize * 4, lowSize * 6)
    End Sub

    <Fact>
    Public Sub ARecordingShorterThanTheMinimumIsDeleted()
        AudioSoundRecorder.AudioSoundRecorder.SourceFile = Nothing
        Rec.Options.AudioEnableDeleteSmallFile = True
        Rec.Options.AudioDeleteSamllFileSeconds = 5
        Try
            Dim file As String = Nothing, deleted As Boolean
            RecordFor(Path.Combine(Dir, "short.wav"), "wav", enumAudioQuality.Standard, 1000, file, deleted)
            Assert.True(deleted)
            Assert.False(IO.File.Exists(file))
        Finally
            Rec.Options.AudioEnableDeleteSmallFile = False
        End Try
    End Sub

    <Fact>
    Public Sub StartReportsItsErrors()
        Dim errors As New List(Of enumErrorCode)
        Dim handler As Rec.onErrorEventHandler = Sub(code, message) errors.Add(code)
        AddHandler Rec.onError, handler
        Try
            ' A folder that cannot be made (below a file).
            Rec.Options.OutputFile = Path.Combine(Tone, "x", "a.mp3")
            Assert.Equal(enumErrorCode.ERR_FOLDER_NOT_WRITABLE, Rec.Start())
            Assert.Equal(enumRecState.STATE_STOPPED, Rec.Status)

            ' The device cannot capture its source: the recorder's own error.
            Dim broken As String = Path.Combine(Dir, "broken.wav")
            IO.File.WriteAllText(broken, "not a wave file")
            AudioSoundRecorder.AudioSoundRecorder.SourceFile = broken
            Rec.Options.OutputFile = Path.Combine(Dir, "b.mp3")
            Assert.Equal(enumErrorCode.ERR_RECORDER_INTERNAL, Rec.Start())
            Assert.Equal(enumErrorCode.ERR_RECORDER_INTERNAL, errors.Single())
            Assert.Equal(enumRecState.STATE_STOPPED, Rec.Status)
        Finally
            RemoveHandler Rec.onError, handler
            AudioSoundRecorder.AudioSoundRecorder.SourceFile = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub WithoutWasapiTheVolumeIsSetAndAStartWithNoMicrophoneFails()
        Dim mic As RecAudio.AudioDevice = RecAudio.DefaultRecordingDevice
        RecAudio.IsSupportWASAPI = False
        Try
            Assert.True(RecAudio.VolumeSet(enumAudioDeviceType.Recording, 100, mic))

            ' No microphone chosen and none is the default: nothing can record.
            mic.IsDefault = False
            Rec.Options.AudioMicrophoneDevice = Nothing
            Rec.Options.OutputFile = Path.Combine(Dir, "none.mp3")
            Assert.Equal(enumErrorCode.ERR_EXCEPTION, Rec.Start())
            Assert.Equal(enumRecState.STATE_STOPPED, Rec.Status)
        Finally
            mic.IsDefault = True
            RecAudio.IsSupportWASAPI = True
        End Try
    End Sub
End Class
