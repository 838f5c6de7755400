' Wraps the AudioSoundRecorder library as one shared recorder. Init wires the library's recorder
' events to private handlers. Start reads the shared Options object to set up silence detection,
' the encoder, visual feedback and capture devices, then begins writing to Options.OutputFile.
' Stop, Pause, Resume and Release drive the recorder afterwards. The handlers turn library
' callbacks into this class's shared events, throttle duration updates and apply the stop rules.
' When the library reports finalization, a handler may delete a too-short file, raises onStopped
' and, after a split, calls Start again for the next segment.
Imports Zenvitor.CommUtilities
Imports AudioSoundRecorder
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class Rec

    Private Shared className As String = "Rec"
    ''' <summary>
    ''' Set to Nothing at every Start and rebuilt only on the WASAPI path, so it stays Nothing when
    ''' recording goes through DirectSound.
    ''' </summary>
    Friend Shared Property CurrentRecordingDevices As Collections.ArrayList = Nothing

    ''' <summary>
    ''' Backing field for Options, created on first read and then kept for the life of the process,
    ''' so settings and the resolved output path carry over from one session to the next.
    ''' </summary>
    Private Shared Property _Options As [Option] = Nothing
    Public Shared ReadOnly Property Options As [Option]
        Get
            If Rec._Options Is Nothing Then
                Rec._Options = New [Option]()
            End If
            Return Rec._Options
        End Get
    End Property
    ''' <summary>
    ''' Written by Start, Stop, Pause and Resume; AudioRecordingDuration and the custom paint
    ''' handler read it to ignore callbacks that arrive while not recording.
    ''' </summary>
    Public Shared Property Status As enumRecState = enumRecState.STATE_STOPPED
    ''' <summary>
    ''' Tags the start and completion log lines of one session; a new value is made at every Start,
    ''' including automatic restarts after a split.
    ''' </summary>
    Private Shared SessionID As String = ""

    ''' <summary>
    ''' Recreated at each Start, stopped by Pause and Stop, and started again by
    ''' AudioRecordingResumed, so it counts recording time without paused spans.
    ''' </summary>
    Private Shared RecordingStopwatch As System.Diagnostics.Stopwatch = Nothing

    Public Shared Function GetError() As String
        Return ""
    End Function

#Region " Events "

    ''' <summary>
    ''' Shared events for the host. Some are raised from library callbacks and some from the
    ''' System.Timers.Timer below, which fires on thread-pool threads, so a listener that touches UI
    ''' controls must marshal to the UI thread itself.
    ''' </summary>
    Shared Event onError(ByVal erroCode As enumErrorCode, ByVal message As String)
    Shared Event onStart(ByVal outputFile As String)
    Shared Event onRecording(ByVal duration As Long, ByVal size As Long)
    Shared Event onPaused(ByVal millisecond As Long)
    Shared Event onResume()
    ''' <summary>
    ''' stopType is read from Options.StopType when the file is finalized; fileDeleted is True when
    ''' the small-file rule removed the output, and duration and size are then 0.
    ''' </summary>
    Shared Event onStopped(ByVal stopType As enumRecStopType, ByVal outputFile As String, _
                           ByVal fileDeleted As Boolean, ByVal duration As Long, ByVal size As Long)

    Shared Event onSilentDurationChanged(ByVal millisecond As Long)
    Shared Event onRecordingSilentData()
    Shared Event onRecordingAudibleData()

    Shared Event onAudioDisplaySpectrumChanged(ByVal table() As Short)
#End Region

#Region " Methods "


#Region " REC AUDIO "

    ''' <summary>
    ''' Must be called once before Start. It attaches the handlers with AddHandler, so a second call
    ''' would attach them twice and each event would run twice. It also starts the stopwatch that
    ''' throttles duration events.
    ''' </summary>
    Public Shared Sub Init()
        Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try
            RecAudio.Init()
            With RecAudio.Recorder
                AddHandler .RecordingDuration, AddressOf AudioRecordingDuration
                AddHandler .RecordingSize, AddressOf AudioRecordingSize
                AddHandler .RecordingSilentData, AddressOf AudioRecordingSilentData
                AddHandler .RecordingAudibleData, AddressOf AudioRecordingAudibleData
                AddHandler .RecordingPaused, AddressOf AudioRecordingPaused
                AddHandler .RecordingResumed, AddressOf AudioRecordingResumed
                AddHandler .RecordingFinalizationDone, AddressOf AudioRecordingFinalizationDone
                AddHandler .SpectrumValueChange, AddressOf AudioSpectrumValueChange
            End With

            ' Builds the path of engine_ag.dll under the local application data folder's Microsoft
            ' subfolder; only a zero-length file at that path is removed.
            Dim engineagFile = System.IO.Path.Combine(New String() _
                                    {System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Microsoft", "engine_ag.dll")})

            If IO.File.Exists(engineagFile) Then
                Logger.Log.i(String.Format("engine_ag file exist"))

                If My.Computer.FileSystem.GetFileInfo(engineagFile).Length = 0 Then
                    Logger.Log.i(String.Format("engine_ag file length = 0, we will delete it."))

                    Try
                        IO.File.Delete(engineagFile)
                    Catch ex As Exception
                        ''If the file is in use ex will throw
                    End Try

                End If
            End If

            ' Without this Start, ElapsedMilliseconds stays 0, the 200 ms check in
            ' AudioRecordingDuration never passes, and no duration events or stop rules are
            ' processed.
            m_recording_duration_stopwatch.Start()

        Catch ex As Exception
            Logger.Log.e(className, methodName, ex.ToString)
        End Try

    End Sub


    Public Shared Function Start() As enumErrorCode
        Return _Start()
    End Function

    ''' <summary>
    ''' Runs the whole start sequence: wait for readiness, reset per-session state, resolve and
    ''' check the output path, configure the recorder, open the devices, then set Status and raise
    ''' onRecording and onStart. A device or library failure returns an error code without changing
    ''' Status.
    ''' </summary>
    Private Shared Function _Start() As enumErrorCode
        Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        ' Blocks the calling thread for up to three one-second waits, about 3 s in total, before
        ' giving up with ERR_NOT_READY.
        If RecAudio.IsReady = False Then
            For i = 1 To 3
                System.Threading.Thread.Sleep(1000)
                If RecAudio.IsReady Then Exit For
            Next
            If RecAudio.IsReady = False Then Return enumErrorCode.ERR_NOT_READY
        End If

        ' Resets per-session counters so the small-file rule and onPaused only see values from the
        ' segment being started, not from the previous segment of a split.
        didSilentStop = False
        CurrentRecordingDevices = Nothing
        LastAudioRecordingDuration = 0
        LastAudioRecordingSize = 0
        m_recording_duration_list.Clear()

        Try

            SessionID = CommUtilities.Utils.GetUniqID()
        Catch ex As Exception
            ' If no unique ID can be made, the current UTC file time is used instead, converted to
            ' a string.
            SessionID = Now.ToFileTimeUtc
        End Try


        Try

            Logger.Log.i("############## Record session start -> " & SessionID)

            ' The resolved name is written back into the shared Options, so the finalization
            ' handler deletes, measures and reports this exact path. An automatic restart passes
            ' it through GetNoDuplicateName again.
            Options.OutputFile = CommUtilities.Utils.GetNoDuplicateName(Options.OutputFile)
            If CommUtilities.Utils.IsForderWritable(IO.Path.GetDirectoryName(Options.OutputFile)) = False Then
                Return enumErrorCode.ERR_FOLDER_NOT_WRITABLE
            End If


            If Options.PlaySoundTip Then
                Utils.PlayStartRecordingSound()
            End If

            Logger.Log.i(className, methodName, "Options::AudioInput: " & Options.AudioInput.ToString)
            Logger.Log.i(className, methodName, "Options::OutputFile: " & Options.OutputFile)


            'clean timer
            RecordingStopwatch = New System.Diagnostics.Stopwatch()
            RecordingStopwatch.Start()

            Try

                With RecAudio.Recorder
                    ' Select mode -> in this case capture
                    .SetRecordingMode(enumRecordingModes.CAPTURE)


                    'The silence threshold volume. You can in theory record in total silence by setting it as 0.
                    'When the sound is below that number, it is considered as silence, otherwise it is considered as being sound. 
                    'Adjust it according to the maximum volume of the sound signals you want to record. 
                    'Setting it too high may cause the pauses in a signal to trigger the "smart-recording" 
                    'even if the overall signal is normally considered as sound, while setting it too low will prevent the recording even if there are sounds. 
                    'Therefore, choose it carefully when you want to enable "smart-recording"; some test using the volume meter of the SDK may help. 
                    'Implicetely, the volume meter uses this thresold and its division by 1000 to calibrate its range.
                    If Options.AudioEnableSkipSilence Then
                        ' With skip-silence on, the VAD activation mode is used; otherwise SDS.
                        ' Both receive the same threshold, minimum length and Config.recAudioLog.
                        .SoundActivationSystemSet(enumSoundActivationSystemModes.ACTIVATIONSYSTEM_VAD, Options.AudioSileceThreshoud, Options.AudioSilenceMinLength, Config.recAudioLog)
                    Else
                        .SoundActivationSystemSet(enumSoundActivationSystemModes.ACTIVATIONSYSTEM_SDS, Options.AudioSileceThreshoud, Options.AudioSilenceMinLength, Config.recAudioLog)
                    End If

                    Logger.Log.i(className, methodName, "Options::EnableSkipSilence: " & Options.AudioEnableSkipSilence)
                    Logger.Log.i(className, methodName, String.Format("Options::EnableAutoSplitBySilence: {0} ->{1}", Options.AudioEnableAutoSplitBySilence, Options.AudioAutoSplitSilence))
                    Logger.Log.i(className, methodName, String.Format("Options::EnableAutoSplitByInterval: {0} ->{1}", Options.AudioEnableAutoSplitByInterval, Options.AudioAutoSplitInterval))
                    Logger.Log.i(className, methodName, String.Format("Options::EnableDeleteSmallFile: {0} ->{1}", Options.AudioEnableDeleteSmallFile, Options.AudioDeleteSamllFileSeconds))

                    Logger.Log.i(className, methodName, "Options::StopType: " & Options.StopType.ToString)
                    If Options.StopType = enumRecStopType.ForDuration Then
                        Logger.Log.i(className, methodName, "Options::StopForDuration: " & Options.StopForDuration.ToString)
                    ElseIf Options.StopType = enumRecStopType.AtTime Then
                        Logger.Log.i(className, methodName, "Options::StopAtTime: " & Options.StopAtTime.ToString)
                    End If

                    ' The format string is trimmed and lower-cased, so " MP3 " selects the mp3
                    ' branch. A format outside these six cases leaves the recorder's encoder
                    ' settings as they were.
                    Select Case Options.AudioFormat.ToLower.Trim
                        Case "mp3"
                            .EncodeFormats.ForRecording = enumEncodingFormats.ENC_MP3
                            .EncodeFormats.MP3.EncodeMode = enumMp3EncodeModes.MP3ENCODEMODE_PRESET
                            ' Presets map Low/Standard/High to 64K/128K/320K. Custom switches to
                            ' constant bitrate with AudioBitrate scaled by 1000, so the default
                            ' 320 becomes 320000.
                            Select Case Options.AudioQuality
                                Case enumAudioQuality.Low
                                    .EncodeFormats.MP3.Preset = enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_64K
                                Case enumAudioQuality.Standard
                                    .EncodeFormats.MP3.Preset = enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_128K
                                Case enumAudioQuality.High
                                    .EncodeFormats.MP3.Preset = enumMp3EncodePresets.MP3ENCODEPRESET_DEFAULT_320K

                                Case enumAudioQuality.Custom
                                    .EncodeFormats.MP3.EncodeMode = enumMp3EncodeModes.MP3ENCODEMODE_CBR
                                    .EncodeFormats.MP3.CBR = Options.AudioBitrate * 1000
                            End Select

                        Case "wav"
                            .EncodeFormatForRecording = enumEncodingFormats.ENC_WAV

                        Case "ogg"
                            .EncodeFormatForRecording = enumEncodingFormats.ENC_OGG
                            .EncodeFormats.OGG.EncodeMode = enumOggEncodeModes.OGGENCODEMODE_QUALITY
                            ' Quality values 40/70/100 follow the quality level. Custom switches
                            ' to the ABR mode with AudioBitrate times 1000 as its bitrate.
                            Select Case Options.AudioQuality
                                Case enumAudioQuality.Low
                                    .EncodeFormats.OGG.Quality = 40
                                Case enumAudioQuality.Standard
                                    .EncodeFormats.OGG.Quality = 70
                                Case enumAudioQuality.High
                                    .EncodeFormats.OGG.Quality = 100

                                Case enumAudioQuality.Custom
                                    .EncodeFormats.OGG.EncodeMode = enumOggEncodeModes.OGGENCODEMODE_ABR
                                    .EncodeFormats.OGG.Bitrate = Options.AudioBitrate * 1000
                            End Select

                        Case "wma"
                            .EncodeFormatForRecording = enumEncodingFormats.ENC_WMA
                            .EncodeFormats.WMA.EncodeMode = enumWmaEncodeModes.WMAENCODEMODE_CBR

                        Case "aac"
                            .EncodeFormatForRecording = enumEncodingFormats.ENC_AAC
                            .EncodeFormats.AAC.EncodeMode = enumAacEncodeModes.AACENCODEMODE_VBR
                            ' No Custom case here, so Custom quality keeps whatever AAC quality
                            ' the recorder already holds.
                            Select Case Options.AudioQuality
                                Case enumAudioQuality.Low
                                    .EncodeFormats.AAC.Quality = 40
                                Case enumAudioQuality.Standard
                                    .EncodeFormats.AAC.Quality = 70
                                Case enumAudioQuality.High
                                    .EncodeFormats.AAC.Quality = 100
                            End Select

                        Case "flac"
                            .EncodeFormatForRecording = enumEncodingFormats.ENC_FLAC

                            ' The compression levels run inversely to the quality labels: Low
                            ' gives level 8 and High gives level 0. Custom selects no mode.
                            Select Case Options.AudioQuality
                                Case enumAudioQuality.Low
                                    .EncodeFormats.FLAC.EncodeMode = enumFLACEncodeModes.ENCODE_MODE_COMPRESLEVEL_8
                                Case enumAudioQuality.Standard
                                    .EncodeFormats.FLAC.EncodeMode = enumFLACEncodeModes.ENCODE_MODE_COMPRESLEVEL_5
                                Case enumAudioQuality.High
                                    .EncodeFormats.FLAC.EncodeMode = enumFLACEncodeModes.ENCODE_MODE_COMPRESLEVEL_0
                            End Select

                    End Select

                    Logger.Log.i(className, methodName, String.Format("AudioModule::AudioFeedbackType ->{0}", Options.VisualFeedbackType.ToString))
                    Select Case Options.VisualFeedbackType
                        Case enumVisualFeedback.Spectrum
                            ' The spectrum and VU meter are drawn by the library straight into the
                            ' PictureBox handle. With no display box set, neither view is created.
                            If Options.VisualFeedbackDisplayBox IsNot Nothing Then
                                .DisplaySpectrum.UseLogarithmic = True

                                .DisplaySpectrum.CreateNew(Options.VisualFeedbackDisplayBox.Handle, 0, 0, Options.VisualFeedbackDisplayBox.Width, Options.VisualFeedbackDisplayBox.Height)

                                .DisplaySpectrum.SetNumberOfBands(CShort(Options.VisualFeedbackBandsCount))

                                ' Leaves about 1.5 px between bands. For example, width 320 with
                                ' 32 bands gives Ceiling(10 - 1.5) = 9.
                                .DisplaySpectrum.BandsWidth = CShort(Math.Ceiling((CDbl(Options.VisualFeedbackDisplayBox.Width) / CDbl(Options.VisualFeedbackBandsCount)) - 1.5))
                                .DisplaySpectrum.ColorBands = Options.VisualFeedbackBandsColor
                                .DisplaySpectrum.ColorPeaks = Options.VisualFeedbackPeaksColor
                                .DisplaySpectrum.ZoomPerc = CShort(Options.VisualFeedbackZoomPerc)
                                .DisplaySpectrum.ColorBackground = Options.VisualFeedbackDisplayBox.BackColor

                                If Options.VisualFeedbackDisplayBox IsNot Nothing AndAlso Options.VisualFeedbackDisplayBox.Image IsNot Nothing Then
                                    ' Uses the box's current image as the spectrum background
                                    ' through a GDI bitmap handle made from it.
                                    .DisplaySpectrum.SetBackPictureFromHandle(CType(Options.VisualFeedbackDisplayBox.Image, Bitmap).GetHbitmap())
                                End If

                                .DisplaySpectrum.Show(True)
                            End If

                        Case enumVisualFeedback.VUMeter
                            If Options.VisualFeedbackDisplayBox IsNot Nothing Then
                                .DisplayVUMeter.CreateNew(Options.VisualFeedbackDisplayBox.Handle, 0, 0, Options.VisualFeedbackDisplayBox.Width, Options.VisualFeedbackDisplayBox.Height)
                                .DisplayVUMeter.BandType = enumVuBandsMode.VUMETERBANDSMODE_BARS
                                .DisplayVUMeter.ColorBands = Options.VisualFeedbackBandsColor
                                .DisplayVUMeter.ColorPeaks = Options.VisualFeedbackPeaksColor
                                .DisplayVUMeter.ColorBackground = Options.VisualFeedbackDisplayBox.BackColor
                                .DisplayVUMeter.Show(True)
                            End If

                        Case enumVisualFeedback.Custom

                            .DisplaySpectrum.UseLogarithmic = True

                            ' In Custom mode the library's own spectrum runs on
                            ' RecAudio.LabelSpectrum with 42 bands. The display box is painted by
                            ' DrawCustomSDpectrumDisplayboxPaint, which reads band values from
                            ' that spectrum.
                            .DisplaySpectrum.CreateNew(RecAudio.LabelSpectrum.Handle, 0, 0, RecAudio.LabelSpectrum.Width, RecAudio.LabelSpectrum.Height)
                            .DisplaySpectrum.SetNumberOfBands(CShort(42))

                            .DisplaySpectrum.ZoomPerc = CShort(Options.VisualFeedbackZoomPerc)
                            .DisplaySpectrum.Show(True)

                            If Options.VisualFeedbackDisplayBox IsNot Nothing Then
                                ' Removing before adding keeps exactly one Paint subscription even
                                ' though Start runs again after every split restart.
                                RemoveHandler Options.VisualFeedbackDisplayBox.Paint, AddressOf DrawCustomSDpectrumDisplayboxPaint
                                AddHandler Options.VisualFeedbackDisplayBox.Paint, AddressOf DrawCustomSDpectrumDisplayboxPaint
                            End If

                    End Select

                    If Options.VisualFeedbackDisplayBox IsNot Nothing Then
                        ' Forces a repaint so the box shows the newly chosen feedback at once.
                        Options.VisualFeedbackDisplayBox.Invalidate()
                    End If

                    Dim result_code As enumErrorCodes = enumErrorCodes.RECAPI_NOERROR

                    ' With WASAPI support, the device comes from AudioInput. Otherwise the
                    ' DirectSound branch below always records the microphone option or the default
                    ' recording device, whatever AudioInput says.
                    If RecAudio.IsSupportWASAPI Then

                        CurrentRecordingDevices = New ArrayList()

                        Select Case Options.AudioInput
                            Case enumAudioInput.System
                                ' System audio is recorded as loopback of a playback device. A
                                ' missing device ends Start with ERR_NO_DEVICE before any
                                ' recording begins.
                                Dim device = RecAudio.GetValidDevice(enumAudioDeviceType.Playback, Options.AudioSystemDevice)
                                If device Is Nothing Then
                                    Logger.Log.e(className, methodName, "No any playback device found, exit.")
                                    Return enumErrorCode.ERR_NO_DEVICE
                                End If
                                RecAudio.StartWasapiDevice(device.Index, enumWasapiDeviceTypes.DEVICE_TYPE_LOOPBACK)

                                result_code = .StartFromWasapiLoopbackDevice(device.Index, Options.OutputFile)
                                Logger.Log.i(className, methodName, String.Format("AudioModule::StartFromWasapiLoopbackDevice ->{0}:{1}, {2}", device.Index, device.Name, result_code.ToString))
                                CurrentRecordingDevices.Add(device)


                            Case enumAudioInput.Microphone
                                Dim device = RecAudio.GetValidDevice(enumAudioDeviceType.Recording, Options.AudioMicrophoneDevice)
                                If device Is Nothing Then
                                    Logger.Log.e(className, methodName, "No any recording device found, exit.")
                                    Return enumErrorCode.ERR_NO_DEVICE
                                End If
                                RecAudio.StartWasapiDevice(device.Index, enumWasapiDeviceTypes.DEVICE_TYPE_INPUT)

                                result_code = .StartFromWasapiCaptureDevice(device.Index, Options.OutputFile)
                                Logger.Log.i(className, methodName, String.Format("AudioModule::StartWasapiDevice ->{0}:{1}, {2}", device.Index, device.Name, result_code.ToString))
                                CurrentRecordingDevices.Add(device)

                            ' Both devices are checked before either is started, so a missing
                            ' microphone doesn't leave the loopback device running.
                            Case enumAudioInput.Both

                                Dim enumSystemDevice = RecAudio.GetValidDevice(enumAudioDeviceType.Playback, Options.AudioSystemDevice)
                                If enumSystemDevice Is Nothing Then
                                    Logger.Log.e(className, methodName, "No any playback device found, exit.")
                                    Return enumErrorCode.ERR_NO_DEVICE
                                End If
                                Dim enumMicrophoneDevice = RecAudio.GetValidDevice(enumAudioDeviceType.Recording, Options.AudioMicrophoneDevice)
                                If enumMicrophoneDevice Is Nothing Then
                                    Logger.Log.e(className, methodName, "No any recording device found, exit.")
                                    Return enumErrorCode.ERR_NO_DEVICE
                                End If

                                CurrentRecordingDevices.Add(enumSystemDevice)
                                CurrentRecordingDevices.Add(enumMicrophoneDevice)

                                'Start first device ->System
                                RecAudio.StartWasapiDevice(enumSystemDevice.Index, enumWasapiDeviceTypes.DEVICE_TYPE_LOOPBACK)
                                ' The two attach results are only logged. Whether Start fails
                                ' depends on result_code from StartFromWasapiMixer alone.
                                Dim result_code_muxier_system = .WASAPI.MixerInputDeviceAttach(enumSystemDevice.Index, enumWasapiDeviceTypes.DEVICE_TYPE_LOOPBACK)
                                Logger.Log.i(className, methodName, String.Format("AudioModule::MixerInputDeviceAttach ->{0}, {1}:{2}, {3}", enumAudioDeviceType.Playback.ToString, enumSystemDevice.Index, enumSystemDevice.Name, result_code_muxier_system.ToString))

                                'Start scond device ->Microphone
                                RecAudio.StartWasapiDevice(enumMicrophoneDevice.Index, enumWasapiDeviceTypes.DEVICE_TYPE_INPUT)
                                Dim result_code_muxier_microphone As enumErrorCodes = .WASAPI.MixerInputDeviceAttach(enumMicrophoneDevice.Index, enumWasapiDeviceTypes.DEVICE_TYPE_INPUT)
                                Logger.Log.i(className, methodName, String.Format("AudioModule::MixerInputDeviceAttach ->{0}, {1}:{2}, {3}", enumAudioDeviceType.Recording.ToString, enumMicrophoneDevice.Index, enumMicrophoneDevice.Name, result_code_muxier_microphone.ToString))


                                'Start from mixer
                                result_code = .StartFromWasapiMixer(Options.OutputFile)
                                If result_code = enumErrorCodes.RECAPI_NOERROR Then
                                    Logger.Log.i(className, methodName, "AudioModule::StartFromWasapiMixer: Result ->" & result_code.ToString)
                                Else
                                    Logger.Log.e(className, methodName, "AudioModule::StartFromWasapiMixer: Result ->" & result_code.ToString)
                                End If


                        End Select

                    Else
                        'direct sound
                        Dim device = Options.AudioMicrophoneDevice
                        ' DirectSound needs both a device index and a channel index; both are
                        ' narrowed to Short for the call.
                        If device Is Nothing Then device = RecAudio.DefaultRecordingDevice
                        result_code = .StartFromDirectSoundDevice(CShort(device.Index), CShort(device.ChannelIndex), CStr(Options.OutputFile))
                        Logger.Log.i(className, methodName, String.Format("AudioModule::StartFromDirectSoundDevice ->{0}:{1} ({2}:{3}) ->{4}", device.Index, device.Name, device.ChannelIndex, device.ChannelName, result_code.ToString))
                    End If


                    ' Any library code other than RECAPI_NOERROR is reported once through onError
                    ' and returned as ERR_RECORDER_INTERNAL. Status stays unchanged.
                    If result_code <> enumErrorCodes.RECAPI_NOERROR Then
                        RaiseEvent onError(enumErrorCode.ERR_RECORDER_INTERNAL, "AudioModule::" & result_code.ToString)
                        Return enumErrorCode.ERR_RECORDER_INTERNAL
                    End If
                End With

            Catch ex As Exception
                Logger.Log.e(className, methodName, "RecordAudio ->" & ex.ToString)
                ' Rethrows into the outer Catch, which raises onError with ERR_EXCEPTION and
                ' returns that code.
                Throw
            End Try


            ' Status is set before the events so listeners, and the duration handler's gate,
            ' already see the recording state. onRecording(0, 0) resets listeners' duration and
            ' size displays.
            Status = enumRecState.STATE_RECORDING
            RaiseEvent onRecording(0, 0)

            Logger.Log.i(className, methodName, String.Format("** Start OK **"))
            RaiseEvent onStart(Options.OutputFile)

            Return enumErrorCode.ERR_NO_ERROR

        Catch ex As Exception

            Logger.Log.e(className, methodName, ex.ToString)
            RaiseEvent onError(enumErrorCode.ERR_EXCEPTION, ex.Message)
            Return enumErrorCode.ERR_EXCEPTION

        End Try

    End Function

    ''' <summary>
    ''' Only requests the stop. Deleting small files, raising onStopped and restarting after a split
    ''' happen later in AudioRecordingFinalizationDone, when the recorder raises
    ''' RecordingFinalizationDone.
    ''' </summary>
    Public Shared Sub [Stop](Optional ByVal byAudioDeviceStateChanged As Boolean = False)

        Status = enumRecState.STATE_STOPPED

        If byAudioDeviceStateChanged Then
            ' This overwrites the shared Options.StopType, so the value stays DeviceStateChanged
            ' for later sessions until the caller sets it again.
            Options.StopType = enumRecStopType.DeviceStateChanged
            Logger.Log.i(className, "Stop", "stopped by AudioDeviceStateChanged event")
        End If

        'stop timer
        If RecordingStopwatch IsNot Nothing Then RecordingStopwatch.Stop()

        ' Halts the silence measurement so a silence split can't fire again while the file is
        ' being finalized.
        StopSilentDurationTimer()

        RecAudio.Recorder.Stop()

    End Sub

    ''' <summary>
    ''' Relies on Start having created RecordingStopwatch. The library is paused only if it is
    ''' actually recording, but onPaused is raised either way with the last throttled duration.
    ''' </summary>
    Public Shared Sub Pause()

        Status = enumRecState.STATE_PAUSED

        'pause timer
        RecordingStopwatch.Stop()

        If RecAudio.Recorder.Status = enumRecorderStates.RECSTATE_RECORDING Then
            RecAudio.Recorder.Pause()
        End If

        RaiseEvent onPaused(LastAudioRecordingDuration)

    End Sub

    ''' <summary>
    ''' Status goes back to recording even when the library isn't paused. The stopwatch restart and
    ''' onResume come from AudioRecordingResumed, not from here.
    ''' </summary>
    Public Shared Sub [Resume]()

        Status = enumRecState.STATE_RECORDING

        If RecAudio.Recorder.Status = enumRecorderStates.RECSTATE_PAUSED Then


            RecAudio.Recorder.Resume()
        End If

    End Sub


    ''' <summary>
    ''' Stops the recorder only if this class thinks a session is active and the library was
    ''' initialized, then frees the recorded sound's memory and disposes the recorder. Stop errors
    ''' are swallowed so the disposal still runs.
    ''' </summary>
    Public Shared Sub Release()
        Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        Try

            If Status = enumRecState.STATE_RECORDING OrElse Status = enumRecState.STATE_PAUSED Then
                Try
                    If RecAudio.didInit Then
                        RecAudio.Recorder.Stop()
                    End If
                Catch ex As Exception

                End Try

            End If

            RecAudio.Recorder.RecordedSound.FreeMemory()
            RecAudio.Recorder.Dispose()

        Catch ex As Exception
            Logger.Log.e(className, methodName, ex.ToString)
        End Try

    End Sub

#End Region

#Region " AUDIO RECORDER EVENTS "

    ''' <summary>
    ''' Sums the durations held in m_recording_duration_list, which Start clears at every session.
    ''' </summary>
    Private Shared Function GetTotalDuration()
        Return (From x As Integer In m_recording_duration_list Select x).Sum
    End Function
    ''' <summary>
    ''' Latest duration accepted by the throttle. The interval split, stop-for-duration, small-file
    ''' and onPaused rules all compare against it.
    ''' </summary>
    Private Shared LastAudioRecordingDuration As Integer = 0
    ''' <summary>
    ''' Updated by every size event without throttling, so onRecording carries the newest size next
    ''' to the throttled duration.
    ''' </summary>
    Private Shared LastAudioRecordingSize As Integer = 0
    Private Shared m_recording_duration_list As New List(Of Integer)
    Private Shared m_recording_duration_stopwatch As New Stopwatch

    ''' <summary>
    ''' Only stores the size; AudioRecordingDuration reports it.
    ''' </summary>
    Private Shared Sub AudioRecordingSize(ByVal sender As Object, ByVal e As RecordingSizeEventArgs)
        LastAudioRecordingSize = e.nDataSize
    End Sub


    Private Shared Sub AudioRecordingDuration(ByVal sender As Object, ByVal e As RecordingDurationEventArgs)

        Try

            ' At most one update per 200 ms is processed. For example, an event 150 ms after the
            ' last one is dropped, while one at 210 ms is handled and restarts the stopwatch.
            If Status <> enumRecState.STATE_RECORDING Then Exit Sub
            If m_recording_duration_stopwatch.ElapsedMilliseconds < 200 Then Exit Sub
            m_recording_duration_stopwatch.Restart()

            LastAudioRecordingDuration = e.nDuration
            RaiseEvent onRecording(LastAudioRecordingDuration, LastAudioRecordingSize)


            ''''auto-segmentation -> Split recorded file into multiple files by time interval
            'The event is fired every 200 ms (when volume is changing -> lot of events, sometimes have to wait a bit to get...
            'and sometimes is skipping values;
            'got also values that go backwards and jump to 30 000 (because of jumps ... comes with quotes and spaces instead of numbers ...)

            If Options.AudioEnableAutoSplitByInterval Then
                ' AudioAutoSplitInterval is in seconds and the duration in milliseconds: an
                ' interval of 60 splits once the duration reaches 60000. The flag makes the
                ' finalization handler start a new segment, and Exit Sub skips the stop-type
                ' checks.
                If LastAudioRecordingDuration >= Options.AudioAutoSplitInterval * 1000 Then
                    restartedByInterval = True
                    [Stop]()
                    Exit Sub
                End If
            End If

            Select Case Options.StopType
                Case enumRecStopType.ForDuration
                    ' StopForDuration is compared with no scaling, so it is in the same unit as
                    ' the reported duration. A value of 0 disables this rule.
                    If Options.StopForDuration > 0 Then

                        If LastAudioRecordingDuration >= Options.StopForDuration Then
                            [Stop]()
                        End If

                    End If

                Case enumRecStopType.AtTime
                    ' StopAtTime defaults to DateTime.MaxValue, which Now never reaches, so this
                    ' rule only fires once a real time is set.
                    If Now.Ticks >= Options.StopAtTime.Ticks Then
                        [Stop]()
                    End If

            End Select

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each silent-data notification restarts the silence stopwatch from zero and keeps the 10 ms
    ''' timer running.
    ''' </summary>
    Private Shared Sub AudioRecordingSilentData(ByVal sender As Object, ByVal e As EventArgs)
        StartSilentDurationTimer()

        RaiseEvent onRecordingSilentData()
    End Sub

    ''' <summary>
    ''' Audible data ends the silence measurement and reports its final length through
    ''' onSilentDurationChanged.
    ''' </summary>
    Private Shared Sub AudioRecordingAudibleData(ByVal sender As Object, ByVal e As EventArgs)

        StopSilentDurationTimer()

        RaiseEvent onRecordingAudibleData()
    End Sub

    Private Shared Sub AudioRecordingPaused(ByVal sender As Object, ByVal e As EventArgs)

        StopSilentDurationTimer()
    End Sub

    Private Shared Sub AudioRecordingResumed(ByVal sender As Object, ByVal e As EventArgs)


        'resume timer
        RecordingStopwatch.Start()

        'did resumed
        RaiseEvent onResume()
    End Sub

    'end event
    Private Shared restartedBySilent As Boolean = False
    ''' <summary>
    ''' Set just before Stop by the silence and interval split rules. The finalization handler reads
    ''' both to decide whether to call Start again, then clears them.
    ''' </summary>
    Private Shared restartedByInterval As Boolean = False
    ''' <summary>
    ''' Runs after the recorder finishes the file. It applies the small-file rule, repaints the box,
    ''' reports onStopped with the final duration and size, then either restarts for the next split
    ''' segment or plays the stop sound.
    ''' </summary>
    Private Shared Sub AudioRecordingFinalizationDone(ByVal sender As Object, ByVal e As RecordingFinalizationDoneEventArgs)

        Try

            Dim isFiledeleted As Boolean = False

            If Options.AudioEnableDeleteSmallFile Then
                ' AudioDeleteSamllFileSeconds is in seconds: with 5, a segment whose last duration
                ' was 3200 ms is deleted. isFiledeleted becomes True even when the delete throws.
                If LastAudioRecordingDuration < Options.AudioDeleteSamllFileSeconds * 1000 Then
                    Try
                        IO.File.Delete(Options.OutputFile)
                    Catch ex As Exception

                    End Try
                    isFiledeleted = True
                End If
            End If


            If Options.VisualFeedbackDisplayBox IsNot Nothing Then
                Options.VisualFeedbackDisplayBox.Invalidate()
            End If

            Logger.Log.i("############## Record session complete -> " & SessionID)
            Dim total_duration_till_now As Integer = 0
            Dim total_size As Long = 0
            If isFiledeleted = False Then
                If IO.File.Exists(Options.OutputFile) Then
                    ' Duration comes from the library's recorded sound and size from the file on
                    ' disk. Both stay 0 when the file was deleted or is missing.
                    total_duration_till_now = RecAudio.Recorder.RecordedSound.GetDuration
                    total_size = (New IO.FileInfo(Options.OutputFile)).Length
                End If
            End If

            RaiseEvent onStopped(Options.StopType, Options.OutputFile, isFiledeleted, total_duration_till_now, total_size)


            ' A restart after a split reuses the same Options, so the next segment records with
            ' identical settings. The start sound plays again only if PlaySoundTip is set, but the
            ' stop sound is skipped.
            If restartedBySilent Then
                Logger.Log.i("** Restart recording by Silent")
                Start()

            ElseIf restartedByInterval Then
                Logger.Log.i("** Restart recording by Interval")
                Start()

            Else
                If Options.PlaySoundTip Then
                    Utils.PlayStopRecordingSound()
                End If
            End If
            ' Cleared after the restart so a later manual Stop finalizes normally instead of
            ' starting another segment.
            restartedBySilent = False
            restartedByInterval = False

        Catch ex As Exception
            Logger.Log.e(className, "AudioRecordingStopped", ex.Message)
        End Try


    End Sub

    'custom feedback handler
    Private Shared m_spectrumChangedStopWatch As Stopwatch = Nothing
    ''' <summary>
    ''' Only acts in Custom mode. With a display box set, it throttles repaints. Without one, it
    ''' hands the band values to the host through onAudioDisplaySpectrumChanged.
    ''' </summary>
    Private Shared Sub AudioSpectrumValueChange(ByVal sender As Object, ByVal e As EventArgs)
        If Options.VisualFeedbackType = enumVisualFeedback.Custom Then

            If Options.VisualFeedbackDisplayBox IsNot Nothing Then

                ' The first event creates the shared stopwatch and repaints at once. The stopwatch
                ' is never set back to Nothing, so this branch runs once per process.
                If m_spectrumChangedStopWatch Is Nothing Then
                    m_spectrumChangedStopWatch = New Stopwatch
                    m_spectrumChangedStopWatch.Start()

                    Options.VisualFeedbackDisplayBox.Invalidate()
                End If

                ' Repaints at most once per VisualFeedbackAnimateInterval ms. With the default
                ' 100, an event at 105 ms repaints and restarts the count.
                If m_spectrumChangedStopWatch.ElapsedMilliseconds > Options.VisualFeedbackAnimateInterval Then
                    Options.VisualFeedbackDisplayBox.Invalidate()
                    m_spectrumChangedStopWatch.Reset()
                    m_spectrumChangedStopWatch.Start()
                End If

            Else

                ' The array is sized to VisualFeedbackBandsCount, so 32 bands give indices 0 to
                ' 31.
                Dim _table(Options.VisualFeedbackBandsCount - 1) As Short
                RecAudio.Recorder.DisplaySpectrum.GetTable(_table, Options.VisualFeedbackBandsCount)
                RaiseEvent onAudioDisplaySpectrumChanged(_table)

            End If

        End If


    End Sub


#End Region


#Region " Silent duration timer "

    ''' <summary>
    ''' Created on first use and reused afterwards. The 10 ms Elapsed handler reads the stopwatch,
    ''' which StartSilentDurationTimer resets.
    ''' </summary>
    Private Shared stopwatchSilentDuration As Stopwatch = Nothing
    Private Shared timerSilentDuration As System.Timers.Timer = Nothing

    Private Shared didSilentStop As Boolean = False


    'start
    Private Shared Sub StartSilentDurationTimer()

        ' Created once with a 10 ms interval. Elapsed runs on thread-pool threads, so
        ' onSilentDurationChanged can be raised off the UI thread.
        If timerSilentDuration Is Nothing Then
            timerSilentDuration = New System.Timers.Timer()
            timerSilentDuration.Interval = 10
            AddHandler timerSilentDuration.Elapsed, AddressOf SilentDurationTick
        End If

        If stopwatchSilentDuration Is Nothing Then
            stopwatchSilentDuration = New Stopwatch
        End If


        timerSilentDuration.Start()
        stopwatchSilentDuration.Reset()
        stopwatchSilentDuration.Start()
    End Sub

    'stop
    Private Shared Sub StopSilentDurationTimer()

        ' Does nothing before the first silent-data event, since both objects are created lazily
        ' in StartSilentDurationTimer.
        If timerSilentDuration IsNot Nothing AndAlso stopwatchSilentDuration IsNot Nothing Then

            timerSilentDuration.Stop()
            stopwatchSilentDuration.Stop()
            RaiseEvent onSilentDurationChanged(stopwatchSilentDuration.ElapsedMilliseconds)
        End If

    End Sub


    ''' <summary>
    ''' Reports the running silence length every tick. With split-by-silence on, once it reaches
    ''' AudioAutoSplitSilence (in milliseconds) it stops the measurement, marks a silence restart
    ''' and stops the recorder. For example, a 3000 setting triggers on the first tick at or after
    ''' 3000 ms.
    ''' </summary>
    Private Shared Sub SilentDurationTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim methodName As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        If stopwatchSilentDuration IsNot Nothing Then
            RaiseEvent onSilentDurationChanged(stopwatchSilentDuration.ElapsedMilliseconds)

            ''auto-segmentation -> Split recorded file into multiple files by Silence
            If Options.AudioEnableAutoSplitBySilence Then
                If stopwatchSilentDuration.ElapsedMilliseconds >= Options.AudioAutoSplitSilence Then
                    StopSilentDurationTimer()
                    Logger.Log.i(className, methodName, String.Format("** Restart recording by silent ->Current: {0} ms, Setting: {1} ms", _
                                                                      stopwatchSilentDuration.ElapsedMilliseconds, Options.AudioAutoSplitSilence))
                    restartedBySilent = True
                    [Stop]()
                End If

            End If
        End If
    End Sub

#End Region

#Region " Custom Spectrum "
    'orientation 0 -> bottom -> top
    Private Shared Sub DrawCustomSDpectrumDisplayboxPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Paints the custom spectrum into the display box. Each band is a column of horizontal
        ' stripes: the full column in the background color, then an overlay in the bands color
        ' whose height follows the band's value. Nothing is drawn while stopped. Any exception,
        ' such as a zero band count or a box too narrow for one pixel per band, is swallowed, and
        ' the paint ends without drawing.
        Try

            If Status = enumRecState.STATE_STOPPED Then Exit Sub

            Dim _table(Options.VisualFeedbackBandsCount - 1) As Short
            RecAudio.Recorder.DisplaySpectrum.GetTable(_table, CShort(Options.VisualFeedbackBandsCount))

            Dim lineMargin = Options.VisualFeedbackBandLineMargin
            Dim n As Integer = _table.Length
            ' Width left after padding and per-band margins, split evenly and rounded down. For
            ' example, width 300, no padding, margins 2+2 and 32 bands give Floor((300 - 128) /
            ' 32) = 5.
            Dim bandWidth = CInt(Math.Floor((Options.VisualFeedbackDisplayBox.Width - (Options.VisualFeedbackDisplayBox.Padding.Left + Options.VisualFeedbackDisplayBox.Padding.Right) - ((lineMargin.Left + lineMargin.Right) * n)) / n))
            ' With the default top and bottom margins of 10, a box 100 px high gives 80 px
            ' columns.
            Dim bandHeight = Options.VisualFeedbackDisplayBox.Height - (lineMargin.Top + lineMargin.Bottom)

            Dim g As Graphics = e.Graphics
            g.CompositingQuality = CompositingQuality.HighSpeed
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
            g.TextRenderingHint = TextRenderingHint.SystemDefault

            Dim bandRectList = New List(Of Rectangle)
            Dim bandBackgroundBrush = New SolidBrush(Options.VisualFeedbackBandBackgroundColor)
            ' Tile pattern as tall as the top and bottom line heights together, 3 px by default.
            ' Only the top 2 px are filled, so tiling gives 2 px stripes separated by 1 px gaps.
            Dim backgroundTextureSource = New Bitmap(bandWidth, Options.VisualFeedbackBandLineTopHeight + Options.VisualFeedbackBandLineBottomHeight)
            Using bgGraphics As Graphics = Graphics.FromImage(backgroundTextureSource)
                bgGraphics.FillRectangle(bandBackgroundBrush, New Rectangle(0, 0, backgroundTextureSource.Width, Options.VisualFeedbackBandLineTopHeight))
            End Using
            ' The background and foreground textures share the same size and tile from the drawing
            ' surface's origin, so their stripes line up.
            Dim backgroundTextureBrush = New TextureBrush(backgroundTextureSource, WrapMode.Tile)


            Dim BandLeftList = New List(Of Integer)
            For i As Integer = 0 To n - 1
                Dim bandLeft = 0
                If i = 0 Then
                    bandLeft = lineMargin.Left + Options.VisualFeedbackDisplayBox.Padding.Left
                    BandLeftList.Add(bandLeft)
                Else
                    ' Each band starts one band width plus both side margins after the previous
                    ' one: with width 5 and margins 2+2, lefts are 2, 11, 20 and so on.
                    bandLeft = BandLeftList(i - 1) + bandWidth + lineMargin.Left + lineMargin.Right
                    BandLeftList.Add(bandLeft)
                End If

                Dim bandRect = New Rectangle(bandLeft, lineMargin.Top, bandWidth, bandHeight)
                bandRectList.Add(bandRect)

                g.FillRectangle(backgroundTextureBrush, bandRect)
            Next

            Dim bandBrush = New SolidBrush(Options.VisualFeedbackBandsColor)
            Dim textureSource = New Bitmap(bandWidth, Options.VisualFeedbackBandLineTopHeight + Options.VisualFeedbackBandLineBottomHeight)
            Using bandGraphics As Graphics = Graphics.FromImage(textureSource)
                bandGraphics.FillRectangle(bandBrush, New Rectangle(0, 0, textureSource.Width, Options.VisualFeedbackBandLineTopHeight))
            End Using
            Dim textureBrush = New TextureBrush(textureSource, WrapMode.Tile)


            For key As Integer = 0 To bandRectList.Count - 1
                ' Band values are read as percentages of the column height, and ZoomPerc scales
                ' them further.
                Dim percentage As Double = _table(key) / 100

                Dim bandRect = bandRectList.Item(key)

                ' For example, value 40, zoom 150 and column height 80 give Round(80 * 0.4 * 1.5)
                ' = 48. Anything above the column height is clipped to it.
                Dim percentageHeight = CInt(Math.Round(bandHeight * percentage * (Options.VisualFeedbackZoomPerc / 100)))
                If percentageHeight > bandHeight Then percentageHeight = bandHeight
                bandRect.Height = percentageHeight
                ' Moves the top down so the bar grows upward from the column's bottom: 80 - 48 +
                ' 10 = 42, so the bar spans 42 to 90.
                bandRect.Y = bandHeight - percentageHeight + bandRect.Y

                g.FillRectangle(textureBrush, bandRect)
            Next

            BandLeftList.Clear()
            bandRectList.Clear()

            ' The bitmaps, brushes and texture brushes are created on every paint and released
            ' here.
            backgroundTextureSource.Dispose()
            textureSource.Dispose()

            bandBackgroundBrush.Dispose()
            bandBrush.Dispose()

            backgroundTextureBrush.Dispose()
            textureBrush.Dispose()

        Catch ex As Exception

        End Try
    End Sub

#End Region


#End Region


    ''' <summary>
    ''' Settings read by Start and the handlers. Units differ: AudioAutoSplitInterval and
    ''' AudioDeleteSamllFileSeconds are seconds, AudioAutoSplitSilence and
    ''' VisualFeedbackAnimateInterval are milliseconds, and AudioBitrate is multiplied by 1000
    ''' before it reaches the encoder.
    ''' </summary>
    Public Class [Option]

        Public Property OutputFile As String = ""
        Public Property AudioInput As enumAudioInput = enumAudioInput.System
        Public Property AudioQuality As enumAudioQuality = enumAudioQuality.Standard
        Public Property AudioFormat As String = "mp3"
        ''' <summary>
        ''' When Nothing, RecAudio.GetValidDevice picks the device. The DirectSound path falls back
        ''' to RecAudio.DefaultRecordingDevice instead.
        ''' </summary>
        Public Property AudioSystemDevice As RecAudio.AudioDevice = Nothing
        Public Property AudioMicrophoneDevice As RecAudio.AudioDevice = Nothing
        Public Property AudioBitrate As Integer = 320

        'SoundFeedbackSpectrum
        Public Property VisualFeedbackDisplayBox As PictureBox = Nothing
        Public Property VisualFeedbackType As enumVisualFeedback = enumVisualFeedback.None
        ''' <summary>
        ''' A percentage multiplier on band heights: 150 draws a band value of 40 at 60 percent of
        ''' the column.
        ''' </summary>
        Public Property VisualFeedbackZoomPerc As Integer = 150
        Public Property VisualFeedbackPeaksColor As System.Drawing.Color = Color.Red
        Public Property VisualFeedbackBandsColor As System.Drawing.Color = Color.Green
        Public Property VisualFeedbackBandBackgroundColor As Color = Color.FromArgb(225, 231, 234)
        Public Property VisualFeedbackBandsCount As Integer = 32
        Public Property VisualFeedbackBandLineTopHeight As Integer = 2
        Public Property VisualFeedbackBandLineBottomHeight As Integer = 1
        ''' <summary>
        ''' Padding order is left, top, right, bottom, giving 2 px between neighbors on each side
        ''' and 10 px above and below each column.
        ''' </summary>
        Public Property VisualFeedbackBandLineMargin As Padding = New Padding(2, 10, 2, 10)

        Public Property VisualFeedbackAnimateInterval As Integer = 100


        'Silence
        Public Property AudioEnableSkipSilence As Boolean = False
        Public Property AudioDeleteSamllFileSeconds As Integer = 0
        Public Property AudioEnableDeleteSmallFile As Boolean = False

        Public Property AudioEnableAutoSplitByInterval As Boolean = False
        Public Property AudioEnableAutoSplitBySilence As Boolean = False

        Public Property AudioAutoSplitInterval As Integer = 0
        Public Property AudioAutoSplitSilence As Integer = 0
        ''' <summary>
        ''' Passed as the threshold and minimum length to SoundActivationSystemSet in both
        ''' activation modes.
        ''' </summary>
        Public Property AudioSileceThreshoud As Integer = 50
        Public Property AudioSilenceMinLength As Integer = 50

        Public Property StopType As enumRecStopType = enumRecStopType.Manually
        Public Property StopForDuration As Long = 0
        ''' <summary>
        ''' MaxValue keeps the AtTime rule from firing until a real time is set.
        ''' </summary>
        Public Property StopAtTime As DateTime = DateTime.MaxValue
        Public Property PlaySoundTip As Boolean = False
    End Class

End Class
