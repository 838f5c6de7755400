Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports Zenvitor.Utils.Record
Imports RecordAudio = Zenvitor.RecordAudio

''' <summary>
''' Records the Xvfb screen through Rec as the program does: set Rec.Options, Start, then
''' Pause/Resume/Stop, and wait for onCompleted.
''' </summary>
Public Class RecTests
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), "RecTests")

    Public Sub New()
        Directory.CreateDirectory(m_folder)
        Rec.Options.AudioInput = enumAudioInput.None
        Rec.Options.StopType = enumRecStopType.StopByUser
        Rec.Options.VideoFramerate = 10
        Rec.Options.RecordType = enumRecType.Region
        Rec.Options.RecordRect = New Rectangle(0, 0, 200, 100)
        Rec.Options.MouseOptions = New Rec.MouseOption()
        Rec.Options.WatermarkImage = Nothing
        Rec.SetCaptureWatermark("", 0, 0)
    End Sub

    ''' <summary>
    ''' Runs action while recording and returns the MediaInfo of onCompleted and the stop type of
    ''' onStopped.
    ''' </summary>
    Private Function Record(ByVal file As String, ByVal action As Action, ByRef stopType As enumRecStopType) As MediaInfo
        Dim result As MediaInfo = Nothing
        Dim stopped As enumRecStopType = enumRecStopType.Cancel
        Dim done As New ManualResetEvent(False)
        Dim onStopped As Rec.onStoppedEventHandler = Sub(id, t, f) stopped = t
        Dim onCompleted As Rec.onCompletedEventHandler = Sub(id, mi)
                                                             result = mi
                                                             done.Set()
                                                         End Sub
        AddHandler Rec.onStopped, onStopped
        AddHandler Rec.onCompleted, onCompleted
        Try
            Rec.Options.OutputFile = Path.Combine(m_folder, file)
            Assert.Equal(enumErrorCode.NoError, Rec.Start())
            Assert.Equal(enumRecStatus.Recording, Rec.Status)
            action()
            Assert.True(done.WaitOne(30000), "onCompleted")
        Finally
            RemoveHandler Rec.onStopped, onStopped
            RemoveHandler Rec.onCompleted, onCompleted
        End Try
        stopType = stopped
        Assert.Equal(Rec.Options.OutputFile, result.FileName)
        Assert.True(result.SizeBytes > 0 AndAlso result.SizeBytes = New FileInfo(result.FileName).Length)
        Return result
    End Function

    Private Shared Function Probe(ByVal file As String, ByVal entries As String) As String
        Dim p = Process.Start(New ProcessStartInfo("ffprobe", "-v error " & entries & " -of csv=p=0 """ & file & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim size = p.StandardOutput.ReadToEnd().Trim()
        p.WaitForExit()
        Return size
    End Function

    Private Shared Function LastFrame(ByVal file As String) As Bitmap
        Dim png = Path.ChangeExtension(file, "png")
        Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y -sseof -0.3 -i """ & file & """ -frames:v 1 """ & png & """") With {.UseShellExecute = False}).WaitForExit()
        Using img = Image.FromFile(png)
            Return New Bitmap(img)
        End Using
    End Function

    Private Shared Function Filled(ByVal size As Integer, ByVal color As Color) As Bitmap
        Dim img As New Bitmap(size, size)
        Using g = Graphics.FromImage(img)
            g.Clear(color)
        End Using
        Return img
    End Function

    Private Shared Function IsColor(ByVal pixel As Color, ByVal color As Color) As Boolean
        Return Math.Abs(CInt(pixel.R) - color.R) < 60 AndAlso Math.Abs(CInt(pixel.G) - color.G) < 60 AndAlso Math.Abs(CInt(pixel.B) - color.B) < 60
    End Function

    ''' <summary>
    ''' A red hotspot of radius 30 marks the pointer in the frames.
    ''' </summary>
    Private Shared Sub MarkThePointer()
        With Rec.Options.MouseOptions
            .ShowMouseHotSpot = True
            .MouseHotSpotColor = Color.Red
            .MouseHotSpotOpacity = 1
            .MouseSpotRadius = 30
        End With
    End Sub

    <Fact>
    Public Sub FramesCarryTheCursorTheHotspotAndTheCaptureWatermark()
        Dim stopType As enumRecStopType
        MarkThePointer()
        Dim watermark = Path.Combine(m_folder, "watermark.png")
        Filled(10, Color.Blue).Save(watermark, Imaging.ImageFormat.Png)
        Rec.SetCaptureWatermark(watermark, 80, 0)
        Cursor.Position = New Point(150, 150)
        Rec.Options.RecordRect = New Rectangle(100, 100, 100, 100)
        Dim mi = Record("mouse.mp4", Sub()
                                         Thread.Sleep(1000)
                                         Rec.Stop(1)
                                     End Sub, stopType)
        Using frame = LastFrame(mi.FileName)
            Assert.True(IsColor(frame.GetPixel(35, 50), Color.Red), "hotspot")
            Dim cursor = Enumerable.Range(50, 12).SelectMany(Function(x) Enumerable.Range(50, 20).Select(Function(y) frame.GetPixel(x, y)))
            Assert.True(cursor.Count(Function(c) c.R < 100) > 10, "cursor")
            Assert.True(IsColor(frame.GetPixel(85, 5), Color.Blue), "capture watermark")
        End Using
    End Sub

    <Fact>
    Public Sub AClickOutsideTheProgramIsCircledInTheFrames()
        Dim stopType As enumRecStopType
        With Rec.Options.MouseOptions
            .AnimateMouseClicks = True
            .AnimationDuration = 60000
            .LeftClickAnimationColor = Color.Yellow
            .MouseAnimationRadius = 30
        End With
        Cursor.Position = New Point(150, 150)
        Rec.Options.RecordRect = New Rectangle(100, 100, 100, 100)
        Dim mi = Record("click.mp4", Sub()
                                         Thread.Sleep(300)
                                         Process.Start(New ProcessStartInfo("xdotool", "mousedown 1 sleep 0.3 mouseup 1") With {.UseShellExecute = False}).WaitForExit()
                                         Thread.Sleep(700)
                                         Rec.Stop(1)
                                     End Sub, stopType)
        Using frame = LastFrame(mi.FileName)
            Assert.True(IsColor(frame.GetPixel(35, 50), Color.Yellow))
        End Using
    End Sub

    <Fact>
    Public Sub MouseAreaFollowsThePointer()
        Dim stopType As enumRecStopType
        MarkThePointer()
        Rec.Options.RecordType = enumRecType.MouseArea
        Rec.Options.RecordRect = New Rectangle(0, 0, 100, 100)
        Cursor.Position = New Point(400, 300)
        Dim mi = Record("mousearea.mp4", Sub()
                                             Thread.Sleep(500)
                                             Cursor.Position = New Point(800, 600)
                                             Thread.Sleep(1000)
                                             Rec.Stop(1)
                                         End Sub, stopType)
        Assert.Equal("100,100", Probe(mi.FileName, "-select_streams v -show_entries stream=width,height"))
        Using frame = LastFrame(mi.FileName)
            Assert.True(IsColor(frame.GetPixel(35, 50), Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub FrameRateZeroRecordsAtTheDefaultRate()
        Dim stopType As enumRecStopType
        Rec.Options.VideoFramerate = 0
        Dim mi = Record("autorate.mp4", Sub()
                                            Thread.Sleep(1000)
                                            Rec.Stop(1)
                                        End Sub, stopType)
        Assert.Equal("24/1", Probe(mi.FileName, "-select_streams v -show_entries stream=r_frame_rate"))
    End Sub

    <Fact>
    Public Sub ScreenshotCarriesTheWatermarkInTheFormatOfItsName()
        Dim stopType As enumRecStopType
        Rec.Options.WatermarkImage = Filled(20, Color.Red)
        Dim shot As String = Nothing
        Record("shot.mp4", Sub()
                               Thread.Sleep(300)
                               Rec.TakeScreenshot(Path.Combine(m_folder, "shot.jpg"), "jpg", False, Sub(f) shot = f)
                               Rec.Stop(1)
                           End Sub, stopType)
        Assert.Equal(New Byte() {&HFF, &HD8}, File.ReadAllBytes(shot).Take(2))
        Using img As New Bitmap(shot)
            Assert.True(IsColor(img.GetPixel(10, 10), Color.Red))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsFullScreenAndRegionToVideoFile()
        Dim stopType As enumRecStopType
        Rec.Options.RecordType = enumRecType.FullScreen
        Dim mi = Record("full.mp4", Sub()
                                        Thread.Sleep(2000)
                                        Rec.Stop(1)
                                    End Sub, stopType)
        Assert.Equal(enumRecStopType.StopByUser, stopType)
        Assert.Equal(2L, mi.Duration)
        Dim screen = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        Assert.Equal(String.Format("{0},{1}", screen.Width, screen.Height), Probe(mi.FileName, "-select_streams v -show_entries stream=width,height"))

        Rec.Options.RecordType = enumRecType.Region
        Rec.Options.RecordRect = New Rectangle(10, 20, 320, 240)
        mi = Record("region.avi", Sub()
                                      Thread.Sleep(2000)
                                      Rec.Stop(1)
                                  End Sub, stopType)
        Assert.Equal(2L, mi.Duration)
        Assert.Equal("320,240", Probe(mi.FileName, "-select_streams v -show_entries stream=width,height"))
    End Sub

    Private Function Streams(ByVal file As String) As String
        Return Probe(file, "-show_entries stream=codec_type").Replace(vbCr, "").Replace(vbLf, ",")
    End Function

    ''' <summary>
    ''' As 005 starts a recording: AudioInput Both, and the level of each source not chosen 0.
    ''' </summary>
    <Fact>
    Public Sub MergesTheSoundSourcesWhoseLevelIsAboveZeroIntoTheVideo()
        Dim stopType As enumRecStopType
        Rec.Options.AudioInput = enumAudioInput.Both
        For Each choice In {enumAudioInput.System, enumAudioInput.Microphone, enumAudioInput.Both, enumAudioInput.None}
            Rec.Options.AudioSystemLevel = If((choice And enumAudioInput.System) <> 0, 80, 0)
            Rec.Options.AudioMicrophoneLevel = If((choice And enumAudioInput.Microphone) <> 0, 80, 0)
            Dim name = "sound" & choice.ToString()
            RecordAudio.Rec.Options.AudioInput = -1
            Dim mi = Record(name & ".mp4", Sub()
                                               Thread.Sleep(1000)
                                               Rec.Stop(1)
                                           End Sub, stopType)
            Assert.Equal(If(choice = enumAudioInput.None, -1, choice - 1), CInt(RecordAudio.Rec.Options.AudioInput))
            Assert.Equal(If(choice = enumAudioInput.None, "video", "video,audio"), Streams(mi.FileName))
            Assert.Equal({name & ".mp4"}, Directory.GetFiles(m_folder, name & ".*").Select(AddressOf Path.GetFileName))
        Next
    End Sub

    ''' <summary>
    ''' 005's scheduled and followed recordings choose the sources by the input's name.
    ''' </summary>
    <Fact>
    Public Sub AnInputIsNamedAs005ReadsIt()
        Assert.Equal({"None", "System", "Microphone", "Both"}, {enumAudioInput.El_None, enumAudioInput.va_system, enumAudioInput.AudioInput_Mic, enumAudioInput.va_2_input}.Select(Function(i) i.ToString()))
    End Sub

    <Fact>
    Public Sub WithOneSoundDeviceMissingTheOtherIsRecorded()
        Dim stopType As enumRecStopType
        Rec.InitAudio()
        Dim speakers = RecordAudio.RecAudio.DefaultPlaybackDevice
        speakers.IsDefault = False
        Try
            Rec.Options.AudioInput = enumAudioInput.Both
            Rec.Options.AudioSystemLevel = 80
            Rec.Options.AudioMicrophoneLevel = 80
            Dim mi = Record("nosystem.mp4", Sub()
                                                Thread.Sleep(1000)
                                                Rec.Stop(1)
                                            End Sub, stopType)
            Assert.Equal(RecordAudio.enumAudioInput.Microphone, RecordAudio.Rec.Options.AudioInput)
            Assert.Equal("video,audio", Streams(mi.FileName))
        Finally
            speakers.IsDefault = True
        End Try
    End Sub

    <Fact>
    Public Sub AWindowRecordingFollowsTheWindowAtItsStartSize()
        Dim stopType As enumRecStopType
        Dim form As New Form With {.Text = "RecTestsWindow", .BackColor = Color.Lime, .FormBorderStyle = FormBorderStyle.None,
                                   .StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(100, 100, 160, 120)}
        Dim ui As New Thread(Sub() Application.Run(form))
        ui.Start()
        Dim search = Process.Start(New ProcessStartInfo("xdotool", "search --sync --name RecTestsWindow") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim window = search.StandardOutput.ReadLine()
        Rec.Options.RecordType = enumRecType.Window
        Rec.Options.WindowHandleToRecord = New IntPtr(CLng(window))
        Cursor.Position = Point.Empty
        Try
            Dim mi = Record("window.mp4", Sub()
                                              Thread.Sleep(500)
                                              Process.Start(New ProcessStartInfo("xdotool", "windowmove " & window & " 600 400") With {.UseShellExecute = False}).WaitForExit()
                                              Thread.Sleep(1000)
                                              Rec.Stop(1)
                                          End Sub, stopType)
            Assert.Equal("160,120", Probe(mi.FileName, "-select_streams v -show_entries stream=width,height"))
            Using frame = LastFrame(mi.FileName)
                Assert.True(IsColor(frame.GetPixel(80, 60), Color.Lime))
            End Using
        Finally
            form.Invoke(Sub() form.Close())
        End Try
    End Sub

    <Fact>
    Public Sub PausedTimeIsLeftOutOfTheVideo()
        Dim stopType As enumRecStopType
        Dim events As New List(Of String)
        Dim onPaused As Rec.onPausedEventHandler = Sub(id, ms) events.Add("paused")
        Dim onResume As Rec.onResumeEventHandler = Sub(id) events.Add("resumed")
        AddHandler Rec.onPaused, onPaused
        AddHandler Rec.onResume, onResume
        Dim mi = Record("paused.mp4", Sub()
                                          Thread.Sleep(1000)
                                          Rec.Pause()
                                          Assert.Equal(enumRecStatus.Paused, Rec.Status)
                                          Thread.Sleep(2500)
                                          Rec.Resume()
                                          Thread.Sleep(1000)
                                          Rec.Stop(1)
                                      End Sub, stopType)
        RemoveHandler Rec.onPaused, onPaused
        RemoveHandler Rec.onResume, onResume
        Assert.Equal({"paused", "resumed"}, events)
        Assert.Equal(2L, mi.Duration)
    End Sub

    <Fact>
    Public Sub StopsItselfAfterStopForDuration()
        Dim stopType As enumRecStopType
        Rec.Options.StopType = enumRecStopType.Duration
        Rec.Options.StopForDuration = 1500
        Dim mi = Record("duration.mp4", Sub()
                                            Thread.Sleep(4000)
                                        End Sub, stopType)
        Assert.Equal(enumRecStopType.Duration, stopType)
        Assert.Equal(2L, mi.Duration)
    End Sub

    <Fact>
    Public Sub ReportsErrorsThroughErrorCode()
        Dim blocker = Path.Combine(m_folder, "not-a-folder")
        File.WriteAllText(blocker, "")
        Rec.Options.OutputFile = Path.Combine(blocker, "out.mp4")
        Assert.Equal(enumErrorCode.eFolderNotWritable, Rec.Start())

        Rec.Options.OutputFile = Path.Combine(m_folder, "webcam.mp4")
        Rec.Options.RecordType = enumRecType.Webcam
        Rec.Options.WebcamDevice = Nothing
        Assert.Equal(enumErrorCode.eNoDevice, Rec.Start())
        Rec.Options.RecordType = enumRecType.Game
        Assert.Equal(enumErrorCode.eNoDevice, Rec.Start())
        Assert.Equal(enumRecStatus.Stopped, Rec.Status)
    End Sub

    ''' <summary>
    ''' 005 reads its current record in onCreatFile, and clears it in onStopped: a file that was not
    ''' made is reported before onStopped (no output format for .xyz: none; GIF in MP4: empty).
    ''' </summary>
    <Fact>
    Public Sub AFileNotMadeIsReportedBeforeOnStopped()
        For Each c In {New With {.File = "bad.xyz", .Codec = "H264", .Code = enumCreatFileError.DoesNotExist},
                       New With {.File = "bad.mp4", .Codec = "GIF", .Code = enumCreatFileError.WriteFailed}}
            Dim events As New List(Of String)
            Dim done As New ManualResetEvent(False)
            Dim onCreatFile As Rec.onCreatFileEventHandler = Sub(code) events.Add(code.ToString())
            Dim onAdminRestart As Rec.onAdminRestartEventHandler = Sub() events.Add("restart")
            Dim onStopped As Rec.onStoppedEventHandler = Sub(id, t, f) events.Add("stopped")
            Dim onCompleted As Rec.onCompletedEventHandler = Sub(id, mi) done.Set()
            AddHandler Rec.onCreatFile, onCreatFile
            AddHandler Rec.onAdminRestart, onAdminRestart
            AddHandler Rec.onStopped, onStopped
            AddHandler Rec.onCompleted, onCompleted
            Rec.Options.OutputFile = Path.Combine(m_folder, c.File)
            Rec.Options.VideoCodec = c.Codec
            Try
                Assert.Equal(enumErrorCode.NoError, Rec.Start())
                Thread.Sleep(500)
                Rec.Stop(1)
                Assert.True(done.WaitOne(30000), "onCompleted")
            Finally
                Rec.Options.VideoCodec = "H264"
                RemoveHandler Rec.onCreatFile, onCreatFile
                RemoveHandler Rec.onAdminRestart, onAdminRestart
                RemoveHandler Rec.onStopped, onStopped
                RemoveHandler Rec.onCompleted, onCompleted
            End Try
            Assert.Equal({c.Code.ToString(), "restart", "stopped"}, events)
        Next
    End Sub

    <Fact>
    Public Sub CancelDeletesTheRecording()
        Dim stopped As New ManualResetEvent(False)
        Dim stopType As enumRecStopType = enumRecStopType.StopByUser
        Dim onStopped As Rec.onStoppedEventHandler = Sub(id, t, f)
                                                         stopType = t
                                                         stopped.Set()
                                                     End Sub
        AddHandler Rec.onStopped, onStopped
        Rec.Options.OutputFile = Path.Combine(m_folder, "cancelled.mp4")
        Assert.Equal(enumErrorCode.NoError, Rec.Start())
        Thread.Sleep(1000)
        Rec.Cancel()
        Assert.True(stopped.WaitOne(30000))
        RemoveHandler Rec.onStopped, onStopped
        Assert.Equal(enumRecStopType.Cancel, stopType)
        Assert.False(File.Exists(Rec.Options.OutputFile))
    End Sub

    ''' <summary>
    ''' 005 stops or splits an audio recording by size on the dataSize of onRecording: the
    ''' recorded file grows while it is recorded.
    ''' </summary>
    <Fact>
    Public Sub AnAudioRecordingReportsItsSizeAsItGrows()
        Dim stopType As enumRecStopType
        Dim size As Long = 0
        Dim onRecording As Rec.onRecordingEventHandler = Sub(id, ms, dataSize) size = dataSize
        Rec.Options.RecordType = enumRecType.Audio
        Rec.Options.AudioInput = enumAudioInput.Both
        Rec.Options.AudioQuality = enumAudioQuality.High
        AddHandler Rec.onRecording, onRecording
        File.Delete(Path.Combine(m_folder, "sound.mp3"))
        Dim mi = Record("sound.mp3", Sub()
                                         Thread.Sleep(3000)
                                         Assert.InRange(size, 40000, 160000)
                                         Rec.Stop(1)
                                     End Sub, stopType)
        RemoveHandler Rec.onRecording, onRecording
        Rec.Options.AudioQuality = enumAudioQuality.Standard
        Assert.Equal("audio", Streams(mi.FileName))
    End Sub

    ''' <summary>
    ''' Where the file exists, the sound is recorded under a free name, and that file is reported.
    ''' </summary>
    <Fact>
    Public Sub AnAudioRecordingToATakenNameReportsTheFileRecorded()
        Dim stopType As enumRecStopType
        Dim taken = Path.Combine(m_folder, "taken.mp3")
        File.WriteAllText(taken, "old")
        File.Delete(Path.Combine(m_folder, "taken(1).mp3"))
        Rec.Options.RecordType = enumRecType.Audio
        Rec.Options.AudioInput = enumAudioInput.Both
        Dim mi = Record("taken.mp3", Sub()
                                         Thread.Sleep(1000)
                                         Rec.Stop(1)
                                     End Sub, stopType)
        Assert.Equal(Path.Combine(m_folder, "taken(1).mp3"), mi.FileName)
        Assert.Equal("audio", Streams(mi.FileName))
        Assert.Equal("old", File.ReadAllText(taken))
    End Sub

    ''' <summary>
    ''' 005 passes its audio bitrate setting in bits per second (kbps times 1000); the sound
    ''' devices hear noise here.
    ''' </summary>
    <Fact>
    Public Sub TheSoundOfAVideoIsEncodedAtTheAudioBitrate()
        Dim stopType As enumRecStopType
        Dim noise = Path.Combine(m_folder, "noise.wav")
        Process.Start(New ProcessStartInfo("ffmpeg", "-v error -y -f lavfi -i anoisesrc=d=5:r=44100 -ac 2 -c:a pcm_s16le """ & noise & """") With {.UseShellExecute = False}).WaitForExit()
        AudioSoundRecorder.AudioSoundRecorder.SourceFile = noise
        Rec.Options.AudioInput = enumAudioInput.Both
        Rec.Options.AudioBitrate = 32000
        Try
            Dim mi = Record("bitrate.mp4", Sub()
                                               Thread.Sleep(2000)
                                               Rec.Stop(1)
                                           End Sub, stopType)
            Assert.InRange(CInt(Probe(mi.FileName, "-select_streams a -show_entries stream=bit_rate")), 24000, 40000)
        Finally
            AudioSoundRecorder.AudioSoundRecorder.SourceFile = Nothing
            Rec.Options.AudioBitrate = 128000
        End Try
    End Sub
End Class
