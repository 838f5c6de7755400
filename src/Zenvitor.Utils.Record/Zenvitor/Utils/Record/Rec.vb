Imports System.IO
Imports System.Windows.Forms
Imports RecordAudio = Zenvitor.RecordAudio

Namespace Zenvitor.Utils.Record
''' <summary>
''' The recording engine. All state is Shared, so one recording runs at a time. Screen frames
''' come from ScreenshotCaptureStream (webcam frames from the device) and are encoded by ffmpeg
''' (VideoUtils.VideoWriter); sound is recorded by the audio engine Zenvitor.RecordAudio; when
''' both are recorded, VideoProcessHelper merges them and reports the MediaInfo.
''' </summary>
Public Class Rec

    Public Delegate Sub TakeScreenshotCompleteCallback(ByVal filePath As String)

    ''' <summary>
    ''' Read when Start runs, so changes during a recording apply to the next one.
    ''' </summary>
    Public Shared ReadOnly Property Options As New [Option]()
    Public Shared Property Status As enumRecStatus = enumRecStatus.Stopped
    Public Shared Property SupportHarewareCoding As Boolean = False

    ''' <summary>
    ''' Free space below this many bytes on the output drive refuses a start (eLowDiskSpace).
    ''' </summary>
    Friend Const MinFreeSpace As Long = 100L * 1024 * 1024

    Private Shared SessionID As String = ""
    Private Shared m_stream As IScreenshotStream = Nothing
    Private Shared m_webcam As WebCamDevice = Nothing
    Private Shared m_writer As VideoUtils.VideoWriter = Nothing
    Private Shared m_stopwatch As New Stopwatch()
    Private Shared WithEvents m_timer As New System.Timers.Timer(200)
    Private Shared m_tempVideoFile As String = ""
    Private Shared m_tempAudioFile As String = ""
    Private Shared m_audioInit As Boolean = False
    Private Shared m_audioStopped As New Threading.ManualResetEvent(True)
    Private Shared m_lastAudioRecordingDuration As Long = 0
    Private Shared m_followMouse As Boolean = False
    Private Shared m_followWindow As IntPtr = IntPtr.Zero
    Private Shared m_clickButtons As MouseButtons = MouseButtons.None
    Private Shared m_clickTick As Integer = 0

    ''' <summary>
    ''' The image drawn over every frame at CaptureWatermarkLocation (SetCaptureWatermark).
    ''' </summary>
    Friend Shared CaptureWatermark As Image = Nothing
    Friend Shared CaptureWatermarkLocation As Point = Point.Empty

#Region " Events "
    Shared Event onStart(ByVal sessionID As String)
    Shared Event onRecording(ByVal sessionID As String, ByVal millisecond As Long, ByVal dataSize As Long)
    Shared Event onError(ByVal sessionID As String, ByVal erroCode As enumErrorCode, ByVal message As String)
    Shared Event onPaused(ByVal sessionID As String, ByVal millisecond As Long)
    Shared Event onResume(ByVal sessionID As String)
    Shared Event onStopping(ByVal sessionID As String, ByVal stopType As enumRecStopType, ByVal outputFile As String, ByVal millisecond As Long)
    Shared Event onStopped(ByVal sessionID As String, ByVal stopType As enumRecStopType, ByVal outputFile As String)
    Shared Event onProcessing(ByVal sessionID As String, ByVal percent As Integer, ByVal videoFile As String, ByVal audioFile As String, ByVal outputFile As String)
    Shared Event onCompleted(ByVal sessionID As String, ByVal mi As MediaInfo)
    Shared Event onCreatFile(ByVal code As enumCreatFileError)
    Shared Event onAdminRestart()
    Shared Event AudioDeviceError(ByVal deviceName As String, ByVal isMicrophone As Boolean, ByVal recStopped As Boolean)
    Shared Event RecordingGameLost(ByVal sessionID As String, ByVal lostTime As Long)
    Shared Event onGameInit()
    Shared Event onHarewareCode()
    Shared Event RegionResetCallBack()
    Shared Event RegionDrawCallBack(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
#End Region

#Region " Init "
    Public Shared Sub Init(ByVal audio As Boolean, ByVal video As Boolean, ByVal webcam As Boolean, Optional ByVal autoDump As Boolean = False)
        If audio Then InitAudio()
        If webcam Then InitCamera()
    End Sub

    ''' <summary>
    ''' Starts the audio engine once and follows its end of file.
    ''' </summary>
    Public Shared Sub InitAudio()
        If m_audioInit Then Return
        m_audioInit = True
        RecordAudio.Rec.Init()
        AddHandler RecordAudio.Rec.onStopped, Sub(stopType, outputFile, fileDeleted, duration, size)
                                                  m_lastAudioRecordingDuration = duration
                                                  m_audioStopped.Set()
                                              End Sub
    End Sub

    ''' <summary>
    ''' The cameras are native devices that the managed engine does not enumerate (see WebCamDevice).
    ''' </summary>
    Public Shared Sub InitCamera()
    End Sub

    Public Shared Sub InitGame()
        RaiseEvent onGameInit()
    End Sub

    ''' <summary>
    ''' Encoding runs on ffmpeg's software encoders, so no hardware encoder is offered.
    ''' </summary>
    Public Shared Sub InitHarewareCoding()
        SupportHarewareCoding = False
        RaiseEvent onHarewareCode()
    End Sub

    ''' <summary>
    ''' The native engine's crash dump settings; the managed engine writes no dump.
    ''' </summary>
    Public Shared Sub SaveStructFile(ByVal save As Boolean)
    End Sub

    Public Shared Sub SetCrashInfo(ByVal crashReportExe As String, ByVal info As String)
    End Sub

    Public Shared Sub Release()
        If Status <> enumRecStatus.Stopped Then [Stop]()
        If m_audioInit Then RecordAudio.Rec.Release()
    End Sub
#End Region

#Region " Start "
    Public Shared Function Start() As enumErrorCode
        If Status <> enumRecStatus.Stopped Then Return enumErrorCode.eException
        SessionID = DateTime.Now.Ticks.ToString()
        Logger.Log.i("############## Record session start -> " & SessionID)

        Dim folder As String
        Try
            folder = Path.GetDirectoryName(Path.GetFullPath(Options.OutputFile))
            Directory.CreateDirectory(folder)
            Dim probe = Path.Combine(folder, SessionID & ".tmp")
            File.WriteAllBytes(probe, New Byte() {})
            File.Delete(probe)
        Catch ex As Exception
            Logger.Log.e(ex)
            Return enumErrorCode.eFolderNotWritable
        End Try

        Dim drive = DriveInfo.GetDrives().Where(Function(d) folder.StartsWith(d.RootDirectory.FullName, StringComparison.OrdinalIgnoreCase)).OrderByDescending(Function(d) d.RootDirectory.FullName.Length).FirstOrDefault()
        If drive IsNot Nothing AndAlso drive.AvailableFreeSpace < MinFreeSpace Then
            RaiseEvent onError(SessionID, enumErrorCode.eLowDiskSpace, drive.Name)
            Return enumErrorCode.eLowDiskSpace
        End If

        Dim rect As Rectangle = Options.RecordRect
        Select Case Options.RecordType
            Case enumRecType.Audio
                Return StartAudioOnly()
            Case enumRecType.Webcam
                If Options.WebcamDevice Is Nothing Then Return enumErrorCode.eNoDevice
                If rect.IsEmpty Then rect = New Rectangle(Point.Empty, Options.WebcamDevice.SelectedProperty.FrameSize)
            Case enumRecType.Game
                If Not RecGame.IsHookedGameInfoValid Then Return enumErrorCode.eNoDevice
            Case enumRecType.Window
                rect = WinAPI.WindowRect(Options.WindowHandleToRecord)
            Case enumRecType.FullScreen
                Dim scr = Screen.AllScreens.FirstOrDefault(Function(s) s.DeviceName = Options.FullScreenDevice)
                rect = If(scr, Screen.PrimaryScreen).Bounds
            Case enumRecType.MouseArea
                rect = AroundMouse(rect.Size)
        End Select
        m_followMouse = Options.RecordType = enumRecType.MouseArea
        m_followWindow = If(Options.RecordType = enumRecType.Window, Options.WindowHandleToRecord, IntPtr.Zero)
        If Options.RecordType <> enumRecType.Webcam Then rect.Intersect(SystemInformation.VirtualScreen)
        If rect.Width < 2 OrElse rect.Height < 2 Then Return enumErrorCode.eNoDevice

        ' With sound, the video and the sound go to temporary files that VideoProcessHelper
        ' merges into OutputFile; without it the video is encoded into OutputFile itself.
        m_tempVideoFile = Options.OutputFile
        m_tempAudioFile = ""
        Dim audioError As String = Nothing
        If ChosenAudioInput() <> enumAudioInput.None Then
            Dim code = StartAudio(Path.ChangeExtension(Options.OutputFile, "audio.wav"))
            If code = enumErrorCode.NoError Then
                m_tempAudioFile = RecordAudio.Rec.Options.OutputFile
                m_tempVideoFile = Path.ChangeExtension(Options.OutputFile, "video" & Path.GetExtension(Options.OutputFile))
            Else
                audioError = code.ToString()
            End If
        End If

        Try
            m_writer = New VideoUtils.VideoWriter(m_tempVideoFile, rect.Size, Options)
        Catch ex As Exception
            Logger.Log.e(ex)
            If m_tempAudioFile <> "" Then RecordAudio.Rec.Stop()
            RaiseEvent onCreatFile(enumCreatFileError.CreateFailed)
            Return enumErrorCode.eException
        End Try

        m_stopwatch.Reset()
        Status = enumRecStatus.Recording
        If Options.RecordType = enumRecType.Webcam Then
            m_webcam = Options.WebcamDevice
            AddHandler m_webcam.NewFrame, AddressOf OnWebcamFrame
        Else
            m_stream = New ScreenshotCaptureStream(rect, CInt(Math.Max(1, Options.FrameRate)), 10)
            AddHandler m_stream.onNewFrame, AddressOf OnNewFrame
            m_stream.Start()
        End If
        m_stopwatch.Start()
        m_timer.Start()

        RaiseEvent onStart(SessionID)
        If audioError IsNot Nothing Then
            RaiseEvent AudioDeviceError(audioError, ChosenAudioInput() = enumAudioInput.Microphone, False)
        End If
        Return enumErrorCode.NoError
    End Function

    Private Shared Function StartAudioOnly() As enumErrorCode
        m_tempVideoFile = ""
        m_tempAudioFile = Options.OutputFile
        If ChosenAudioInput() = enumAudioInput.None Then Return enumErrorCode.eNoDevice
        Dim code = StartAudio(Options.OutputFile)
        If code <> enumErrorCode.NoError Then Return code
        ' Where the file exists, the audio engine records under a free name: that is the recording.
        Options.OutputFile = RecordAudio.Rec.Options.OutputFile
        m_tempAudioFile = Options.OutputFile
        m_stopwatch.Reset()
        m_stopwatch.Start()
        Status = enumRecStatus.Recording
        m_timer.Start()
        RaiseEvent onStart(SessionID)
        Return enumErrorCode.NoError
    End Function

    ''' <summary>
    ''' The inputs of AudioInput whose level is above 0: 005 always asks for both and sets the
    ''' level of an input the user did not choose to 0.
    ''' </summary>
    Private Shared Function ChosenAudioInput() As enumAudioInput
        Return Options.AudioInput And (If(Options.AudioSystemLevel > 0, enumAudioInput.System, enumAudioInput.None) Or If(Options.AudioMicrophoneLevel > 0, enumAudioInput.Microphone, enumAudioInput.None))
    End Function

    ''' <summary>
    ''' Records the chosen inputs into file through the audio engine; of both, when one device is
    ''' missing, the other alone.
    ''' </summary>
    Private Shared Function StartAudio(ByVal file As String) As enumErrorCode
        Try
            InitAudio()
            Dim input = ChosenAudioInput()
            With RecordAudio.Rec.Options
                .OutputFile = file
                .AudioFormat = Path.GetExtension(file).TrimStart("."c)
                .AudioInput = CType(input - 1, RecordAudio.enumAudioInput)
                .AudioQuality = CType(Options.AudioQuality, RecordAudio.enumAudioQuality)
                .AudioSystemDevice = Options.AudioSystemDevice?.Device
                .AudioMicrophoneDevice = Options.AudioMicrophoneDevice?.Device
                .PlaySoundTip = Options.PlaySoundTip
            End With
            m_audioStopped.Reset()
            Dim result = RecordAudio.Rec.Start()
            For Each one In {enumAudioInput.System, enumAudioInput.Microphone}
                If input <> enumAudioInput.Both OrElse result <> RecordAudio.enumErrorCode.ERR_NO_DEVICE Then Exit For
                RecordAudio.Rec.Options.PlaySoundTip = False
                RecordAudio.Rec.Options.AudioInput = CType(one - 1, RecordAudio.enumAudioInput)
                result = RecordAudio.Rec.Start()
            Next
            Select Case result
                Case RecordAudio.enumErrorCode.ERR_NO_ERROR
                    Return enumErrorCode.NoError
                Case RecordAudio.enumErrorCode.ERR_NO_DEVICE, RecordAudio.enumErrorCode.ERR_NOT_READY
                    m_audioStopped.Set()
                    Return enumErrorCode.eNoDevice
                Case RecordAudio.enumErrorCode.ERR_FOLDER_NOT_WRITABLE
                    m_audioStopped.Set()
                    Return enumErrorCode.eFolderNotWritable
            End Select
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        m_audioStopped.Set()
        Return enumErrorCode.eException
    End Function
#End Region

#Region " Frames "
    ''' <summary>
    ''' The mouse is drawn on each screen frame; in a mouse-area recording the next frame is
    ''' taken around where the cursor is now, in a window recording where the window is now.
    ''' </summary>
    Private Shared Sub OnNewFrame(ByVal sender As Object, ByVal frame As Image)
        If frame Is Nothing Then Return
        Dim stream = CType(sender, IScreenshotStream)
        DrawMouseOn(frame, stream.CaptureRectangle, Options.MouseOptions, Options.MouseOptions.Enable)
        If m_followMouse Then stream.CaptureRectangle = AroundMouse(stream.CaptureRectangle.Size)
        If m_followWindow <> IntPtr.Zero Then stream.CaptureRectangle = OnScreens(WinAPI.WindowRect(m_followWindow).Location, stream.CaptureRectangle.Size)
        Dim writer = m_writer
        If writer IsNot Nothing Then writer.WriteFrame(frame, m_stopwatch.ElapsedMilliseconds)
        frame.Dispose()
    End Sub

    ''' <summary>
    ''' A rectangle of size centred on the cursor, moved inside the screens where it would leave
    ''' them.
    ''' </summary>
    Private Shared Function AroundMouse(ByVal size As Size) As Rectangle
        Dim p = Cursor.Position
        Return OnScreens(New Point(p.X - size.Width \ 2, p.Y - size.Height \ 2), size)
    End Function

    ''' <summary>
    ''' A rectangle of size at location, moved inside the screens where it would leave them.
    ''' </summary>
    Private Shared Function OnScreens(ByVal location As Point, ByVal size As Size) As Rectangle
        Dim screens = SystemInformation.VirtualScreen
        Return New Rectangle(Math.Max(screens.Left, Math.Min(location.X, screens.Right - size.Width)),
                             Math.Max(screens.Top, Math.Min(location.Y, screens.Bottom - size.Height)), size.Width, size.Height)
    End Function

    ''' <summary>
    ''' Draws on an image of rect (screen coordinates) what mouse asks for: the hotspot circle,
    ''' the click circle (for AnimationDuration ms after a button was down, or while it is held
    ''' with AnimateMouseButtons) and, with drawCursor, the cursor.
    ''' </summary>
    Private Shared Sub DrawMouseOn(ByVal image As Image, ByVal rect As Rectangle, ByVal mouse As MouseOption, ByVal drawCursor As Boolean)
        Dim p = Cursor.Position
        p.Offset(-rect.X, -rect.Y)
        Dim buttons = WinAPI.MouseButtons()
        If buttons <> MouseButtons.None Then
            m_clickButtons = buttons
            m_clickTick = Environment.TickCount
        End If
        Using g = Graphics.FromImage(image)
            If mouse.ShowMouseHotSpot Then FillCircle(g, mouse.MouseHotSpotColor, mouse.MouseHotSpotOpacity, p, mouse.MouseSpotRadius)
            If m_clickButtons <> MouseButtons.None AndAlso (mouse.AnimateMouseClicks AndAlso Environment.TickCount - m_clickTick < mouse.AnimationDuration OrElse
                                                            mouse.AnimateMouseButtons AndAlso buttons <> MouseButtons.None) Then
                FillCircle(g, If(m_clickButtons = MouseButtons.Right, mouse.RightClickAnimationColor, mouse.LeftClickAnimationColor), mouse.ClickAnimationOpacity, p, mouse.MouseAnimationRadius)
            End If
            If drawCursor Then
                Dim arrow = Cursors.Default
                arrow.Draw(g, New Rectangle(p.X - arrow.HotSpot.X, p.Y - arrow.HotSpot.Y, arrow.Size.Width, arrow.Size.Height))
            End If
        End Using
    End Sub

    Private Shared Sub FillCircle(ByVal g As Graphics, ByVal color As Color, ByVal opacity As Single, ByVal center As Point, ByVal radius As Integer)
        Using brush As New SolidBrush(Color.FromArgb(CInt(Math.Max(0, Math.Min(1, opacity)) * color.A), color))
            g.FillEllipse(brush, center.X - radius, center.Y - radius, radius * 2, radius * 2)
        End Using
    End Sub

    Private Shared Sub OnWebcamFrame(ByVal sender As Object, ByVal buff As IntPtr, ByVal width As Integer, ByVal height As Integer)
        Using frame As New Bitmap(width, height, width * 4, Imaging.PixelFormat.Format32bppRgb, buff)
            Dim writer = m_writer
            If writer IsNot Nothing Then writer.WriteFrame(frame, m_stopwatch.ElapsedMilliseconds)
        End Using
    End Sub

    ''' <summary>
    ''' Every 200 ms: reports the recorded time and size, and ends a recording that has reached
    ''' StopForDuration (ms; 0 never stops).
    ''' </summary>
    Private Shared Sub m_timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_timer.Elapsed
        If Status = enumRecStatus.Stopped Then Return
        Dim ms = m_stopwatch.ElapsedMilliseconds
        Dim file = If(m_tempVideoFile <> "", m_tempVideoFile, m_tempAudioFile)
        RaiseEvent onRecording(SessionID, ms, If(IO.File.Exists(file), New FileInfo(file).Length, 0))
        If Options.StopType = enumRecStopType.Duration AndAlso Options.StopForDuration > 0 AndAlso ms >= Options.StopForDuration Then
            StopRecording(enumRecStopType.Duration)
        End If
    End Sub
#End Region

#Region " Pause, Resume, Stop "
    Public Shared Sub Pause()
        If Status <> enumRecStatus.Recording Then Return
        Status = enumRecStatus.Paused
        m_stopwatch.Stop()
        If m_tempAudioFile <> "" Then RecordAudio.Rec.Pause()
        RaiseEvent onPaused(SessionID, m_stopwatch.ElapsedMilliseconds)
    End Sub

    Public Shared Sub [Resume]()
        If Status <> enumRecStatus.Paused Then Return
        Status = enumRecStatus.Recording
        If m_tempAudioFile <> "" Then RecordAudio.Rec.Resume()
        m_stopwatch.Start()
        RaiseEvent onResume(SessionID)
    End Sub

    ''' <summary>
    ''' stopType is an enumRecStopType value (1 is StopByUser).
    ''' </summary>
    Public Shared Sub [Stop](Optional ByVal stopType As Integer = enumRecStopType.StopByUser)
        StopRecording(CType(stopType, enumRecStopType))
    End Sub

    ''' <summary>
    ''' Stops and deletes what was recorded.
    ''' </summary>
    Public Shared Sub Cancel()
        StopRecording(enumRecStopType.Cancel)
    End Sub

    ''' <summary>
    ''' onStopping is raised here; the files are closed, onStopped raised and the recording
    ''' processed (onProcessing, onCompleted) on another thread.
    ''' </summary>
    Private Shared Sub StopRecording(ByVal stopType As enumRecStopType)
        SyncLock Options
            If Status = enumRecStatus.Stopped Then Return
            Status = enumRecStatus.Stopped
        End SyncLock
        m_timer.Stop()
        m_stopwatch.Stop()
        Dim ms = m_stopwatch.ElapsedMilliseconds
        Dim id = SessionID
        Dim opts = Options.Clone()
        Dim videoFile = m_tempVideoFile
        Dim audioFile = m_tempAudioFile
        RaiseEvent onStopping(id, stopType, opts.OutputFile, ms)

        If m_stream IsNot Nothing Then
            RemoveHandler m_stream.onNewFrame, AddressOf OnNewFrame
            m_stream.Stop()
            m_stream = Nothing
        End If
        If m_webcam IsNot Nothing Then
            RemoveHandler m_webcam.NewFrame, AddressOf OnWebcamFrame
            m_webcam = Nothing
        End If
        Dim writer = m_writer
        m_writer = Nothing
        If audioFile <> "" Then RecordAudio.Rec.Stop()

        Dim finish As New Threading.Thread(
            Sub()
                If writer IsNot Nothing Then writer.Close(ms)
                m_audioStopped.WaitOne(5000)
                If stopType = enumRecStopType.Cancel Then
                    For Each f In {videoFile, audioFile, opts.OutputFile}
                        If f <> "" AndAlso File.Exists(f) Then File.Delete(f)
                    Next
                    RaiseEvent onStopped(id, stopType, opts.OutputFile)
                    Return
                End If
                ' A file not made is reported before onStopped: 005's handler reads the record
                ' that its onStopped clears.
                Dim recorded = If(videoFile <> "", videoFile, audioFile)
                If Not File.Exists(recorded) OrElse New FileInfo(recorded).Length = 0 Then
                    RaiseEvent onCreatFile(If(File.Exists(recorded), enumCreatFileError.WriteFailed, enumCreatFileError.DoesNotExist))
                    RaiseEvent onAdminRestart()
                End If
                RaiseEvent onStopped(id, stopType, opts.OutputFile)
                If audioFile = "" Then m_lastAudioRecordingDuration = ms
                Dim helper As New VideoProcessHelper(id, opts, videoFile, audioFile, m_lastAudioRecordingDuration)
                AddHandler helper.onProcessing, Sub(s, percent, v, a, o) RaiseEvent onProcessing(s, percent, v, a, o)
                AddHandler helper.onCompleted, Sub(s, mi) RaiseEvent onCompleted(s, mi)
                helper.Process()
            End Sub)
        finish.Start()
    End Sub
#End Region

#Region " Region "
    ''' <summary>
    ''' Records another part of the screen from now on; frames are scaled to the size the
    ''' recording started with.
    ''' </summary>
    Public Shared Sub ChangeRegion(ByVal rect As Rectangle)
        Dim stream = m_stream
        If stream IsNot Nothing Then stream.CaptureRectangle = rect
    End Sub

    Public Shared Sub ChangeRegionSynchronized(ByVal rect As Rectangle)
        ChangeRegion(rect)
    End Sub

    Public Shared Sub MoveRegionLocation(ByVal x As Integer, ByVal y As Integer)
        Dim stream = m_stream
        If stream IsNot Nothing Then stream.CaptureRectangle = New Rectangle(New Point(x, y), stream.CaptureRectangle.Size)
    End Sub

    ''' <summary>
    ''' Saves the region being recorded as an image file (format: png, jpg, bmp, gif or tiff),
    ''' with the mouse when drawMouse and the watermarks the frames carry, then calls callback
    ''' with its path.
    ''' </summary>
    Public Shared Sub TakeScreenshot(ByVal file As String, ByVal format As String, ByVal drawMouse As Boolean, ByVal callback As TakeScreenshotCompleteCallback)
        Dim stream = m_stream
        Dim rect = If(stream IsNot Nothing, stream.CaptureRectangle, Options.RecordRect)
        Using img = ScreenCapture.CaptureScreen(rect)
            If img Is Nothing Then Return
            If drawMouse Then DrawMouseOn(img, rect, Options.MouseOptions, True)
            Using g = Graphics.FromImage(img)
                VideoUtils.DrawWatermarks(g, Options)
            End Using
            If String.Equals(format, "jpg", StringComparison.OrdinalIgnoreCase) Then format = "jpeg"
            Dim fmt = Array.Find({Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Gif, Imaging.ImageFormat.Tiff},
                                 Function(f) f.ToString().StartsWith(format, StringComparison.OrdinalIgnoreCase))
            img.Save(file, If(fmt, Imaging.ImageFormat.Png))
        End Using
        If callback IsNot Nothing Then callback(file)
    End Sub
#End Region

    ''' <summary>
    ''' From now on, draws the image file over every frame with its top-left corner at x,y (in
    ''' the frame); "" or a file that cannot be read draws none.
    ''' </summary>
    Public Shared Sub SetCaptureWatermark(ByVal imageFile As String, ByVal x As Integer, ByVal y As Integer)
        Dim image As Image = Nothing
        Try
            If IO.File.Exists(imageFile) Then
                Using img = Image.FromFile(imageFile)
                    image = New Bitmap(img)
                End Using
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        CaptureWatermark = image
        CaptureWatermarkLocation = New Point(x, y)
    End Sub

    Public Class MouseOption
        Public Property Enable As Boolean = True
        Public Property AnimateMouseButtons As Boolean = False
        Public Property AnimateMouseClicks As Boolean = False
        Public Property AnimationDuration As Integer = 0
        Public Property LeftClickAnimationColor As Color = Color.Yellow
        Public Property RightClickAnimationColor As Color = Color.Red
        Public Property ClickAnimationOpacity As Single = 1
        Public Property MouseHotSpotColor As Color = Color.Yellow
        Public Property MouseHotSpotOpacity As Single = 1
        Public Property MouseSpotRadius As Integer = 0
        Public Property MouseAnimationRadius As Integer = 0
        Public Property ShowMouseHotSpot As Boolean = False
    End Class

    Public Class [Option]
        Public Property OutputFile As String = ""
        Public Property RecordType As enumRecType = enumRecType.Region
        ''' <summary>
        ''' Screen coordinates of the region; for a webcam, the frame size.
        ''' </summary>
        Public Property RecordRect As Rectangle = Rectangle.Empty
        Public Property FullScreenDevice As String = ""
        Public Property WindowHandleToRecord As IntPtr = IntPtr.Zero
        Public Property WebcamDevice As WebCamDevice = Nothing

        Public Property AudioInput As enumAudioInput = enumAudioInput.None
        Public Property AudioFormat As String = "mp3"
        Public Property AudioQuality As enumAudioQuality = enumAudioQuality.Standard
        Public Property AudioSystemDevice As AudioDevice = Nothing
        Public Property AudioSystemLevel As Integer = 100
        Public Property AudioMicrophoneDevice As AudioDevice = Nothing
        Public Property AudioMicrophoneLevel As Integer = 100
        Public Property AudioMicrophoneBoost As Boolean = False
        Public Property AudioMicrophoneDenoise As Boolean = False
        Public Property AudioBitrate As Integer = 128000
        Public Property AudioFrequency As Integer = 44100

        ''' <summary>
        ''' VideoCodec is one of RecVideo.GetVideoCodecs; VideoBitrate is in kbps (0: the
        ''' encoder's own rate).
        ''' </summary>
        Public Property VideoCodec As String = "H264"
        Public Property VideoBitrate As Integer = 0
        Public Property VideoFramerate As Single = 24

        ''' <summary>
        ''' The rate recorded: VideoFramerate, or RecVideo's default rate for 0 ("AutoAdapt").
        ''' </summary>
        Friend ReadOnly Property FrameRate As Single
            Get
                Return If(VideoFramerate > 0, VideoFramerate, RecVideo.DefaultOptions.FrameRate)
            End Get
        End Property
        Public Property Priority As enumPriority = enumPriority.Balance
        Public Property MouseOptions As New MouseOption()

        Public Property WatermarkText As String = ""
        Public Property WatermarkTextFont As Font = Nothing
        Public Property WatermarkTextPosition As Point = Point.Empty
        Public Property WatermarkTextColor As Color = Color.White
        Public Property WatermarkStyle As Integer = 0
        Public Property WatermarkFontSize As Integer = 0
        Public Property WatermarkImage As Image = Nothing
        Public Property WatermarkImageBounds As Rectangle = Rectangle.Empty

        Public Property StopType As enumRecStopType = enumRecStopType.StopByUser
        ''' <summary>
        ''' StopForDuration is in ms.
        ''' </summary>
        Public Property StopForDuration As Long = 0

        Public Property HideScreenSaver As Boolean = False
        Public Property HideDesktop As Boolean = False
        Public Property HideTaskBar As Boolean = False
        Public Property PlaySoundTip As Boolean = False
        Public Property SetTemp As Boolean = False
        Public Property CaptureBlt As Boolean = False
        Public Property ForceHDC As Boolean = False
        Public Property ForceFps As Boolean = False
        Public Property AntiAliasing As Boolean = False
        Public Property UseHardwareCoding As Boolean = False
        Public Property UseDxgi As Boolean = False
        Public Property GameLostAutoStop As Boolean = False

        ''' <summary>
        ''' A copy, so a recording keeps the options it started with.
        ''' </summary>
        Friend Function Clone() As [Option]
            Return CType(MemberwiseClone(), [Option])
        End Function
    End Class
End Class
End Namespace
