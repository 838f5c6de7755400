' Wraps one shared recorder component, hosted on a hidden window, to list the machine's recording
' and playback devices and to read or set their mute state and volume. Init must run first. It
' picks the WASAPI driver, or falls back to DirectSound when the environment rejects WASAPI. It
' then fills the shared device array and, under WASAPI, subscribes to device default and state
' events. Mute and volume calls match the requested device against that array through
' GetValidDevice, start the WASAPI device if needed, and then query or change it. Under
' DirectSound only volume is handled, per input channel.
Imports System.Runtime.InteropServices
Imports Zenvitor.CommUtilities

Public Class RecAudio
    ''' <summary>
    ''' 设备变化
    ''' </summary>
    Public Shared Event onDeviceChanged()

    ''' <summary>
    ''' Used only as the starting value of the local deviceIndex variables below, which are
    ''' overwritten with a real index before any device call is made.
    ''' </summary>
    Friend Const InvalidDeviceIndex As Integer = -99

    ''' <summary>
    ''' Set to True only at the end of a successful Init, so it stays False if any step of Init
    ''' throws.
    ''' </summary>
    Friend Shared Property didInit As Boolean = False

    ''' <summary>
    ''' Reflection resolves the enclosing type of the running shared initializer, so this holds the
    ''' class name used as the log source in every Logger call.
    ''' </summary>
    Private Shared className As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name

    '系统是否支持WASAPI, Win7以上
    Friend Shared Property IsSupportWASAPI As Boolean = True

    ''' <summary>
    ''' Backing field for Recorder; it stays Nothing until the first read of that property creates
    ''' the hidden host window.
    ''' </summary>
    Private Shared _Recorder As AudioSoundRecorder.AudioSoundRecorder = Nothing

    ''' <summary>
    ''' Filled together with _Recorder, from the label on the hidden window, when Recorder is first
    ''' read.
    ''' </summary>
    Friend Shared Property LabelSpectrum As Label = Nothing

    Friend Shared ReadOnly Property Recorder As AudioSoundRecorder.AudioSoundRecorder
        Get
            ' Lazy creation: the first caller builds a hidden window whose component becomes the
            ' shared recorder, and later calls reuse it.
            If _Recorder Is Nothing Then
                Dim hiddenWindow As New PrivateWindow
                ' Showing and then hiding the form makes WinForms create its window and the
                ' handles of its controls, while leaving nothing visible on screen.
                hiddenWindow.Show()
                hiddenWindow.Hide()

                LabelSpectrum = hiddenWindow.lblSpectrum
                _Recorder = hiddenWindow.AudioSoundRecorder1
            End If

            Return _Recorder
        End Get
    End Property

    Private Shared _AudioDevices As AudioDevice() = Nothing

    ''' <summary>
    ''' 系统的所有录音设备
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property AudioDevices() As AudioDevice()
        Get
            Return _AudioDevices
        End Get
    End Property

    ''' <summary>
    ''' 音频输入默认设备
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property DefaultRecordingDevice() As AudioDevice
        Get
            ' AudioDevices is Nothing until Init has enumerated devices, so this returns Nothing
            ' before then.
            If AudioDevices IsNot Nothing Then
                For Each dev In AudioDevices
                    ' Returns the first default recording entry in array order. Under DirectSound
                    ' only one entry is normally flagged, but if several channels match, the
                    ' earliest one wins.
                    If dev.Type = enumAudioDeviceType.Recording AndAlso dev.IsDefault Then
                        Return dev
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' 音频输出默认设备
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property DefaultPlaybackDevice() As AudioDevice
        Get
            If AudioDevices IsNot Nothing Then
                For Each dev In AudioDevices
                    ' Playback entries exist only in the WASAPI enumeration, so under DirectSound
                    ' this always ends with Nothing.
                    If dev.Type = enumAudioDeviceType.Playback AndAlso dev.IsDefault Then
                        Return dev
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' 质量
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property AudioQualitys() As String()
        Get
            ' A new array is built on each read, so a caller that changes the returned array
            ' cannot affect later callers.
            Return New String() {"High", "Standard", "Low", "Custom"}
        End Get
    End Property

    ''' <summary>
    ''' 码率
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property AudioBitrates() As Integer()
        Get
            ' Listed from highest to lowest; like the other lists here, it is rebuilt on every
            ' read.
            Return New Integer() {320, 256, 192, 128, 96, 64, 32}
        End Get
    End Property

    ''' <summary>
    ''' 自定义质量的支持格式
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property AudioCustomQualityFormats() As List(Of String)
        Get
            Return New List(Of String)() From {"ogg", "mp3"}
        End Get
    End Property

    ''' <summary>
    ''' 输入方式
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property AudioInputs() As String()
        Get
            ' Only the WASAPI path can capture system playback, so DirectSound offers only the
            ' microphone option.
            If IsSupportWASAPI Then
                Return New String() {"System", "Microphone", "Both"}
            End If
            Return New String() {"Microphone"}
        End Get
    End Property

    ''' <summary>
    ''' 输出格式
    ''' </summary>
    Public Shared ReadOnly Property OutputFormats As String()
        Get
            Return New String() {"MP3", "AAC", "OGG", "WMA", "WAV", "FLAC"}
        End Get
    End Property

    ''' <summary>
    ''' 默认的录制设置
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property DefaultOptions() As DefaultOption
        Get
            ' Each read returns a new instance; its values are constant, so instances never
            ' differ.
            Return New DefaultOption
        End Get
    End Property

    ''' <summary>
    ''' Cleared at the start of Init and set again only when Init completes; if Init throws, it
    ''' stays False.
    ''' </summary>
    Friend Shared Property IsReady As Boolean = True

    ''' <summary>
    ''' 初始化设备列表
    ''' </summary>
    Public Shared Sub Init()
        ' Marks the recorder as not ready while the driver and device list are rebuilt.
        IsReady = False

        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Try
            Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK

            Logger.Log.i(className, currentMethod, "Audio Recorder version: " & Recorder.ProductVersion)

            ' WASAPI is always tried first; the returned code decides which branch below runs.
            ret = Recorder.InitDriversType(AudioSoundRecorder.enumDriverTypes.WASAPI)

            ' Only the specific WASAPI_NOT_SUPPORTED_ENV code counts as unsupported; any other
            ' result, including other errors, keeps the WASAPI path.
            IsSupportWASAPI = Not (ret = AudioSoundRecorder.enumErrorCodes.WASAPI_NOT_SUPPORTED_ENV)

            Logger.Log.i(className, currentMethod, "IsSupportWASAPI: " & IsSupportWASAPI)

            If Not IsSupportWASAPI Then
                ' DirectSound fallback: each initialisation error is logged, but the steps still
                ' continue so the device list gets built.
                ret = Recorder.InitDriversType(AudioSoundRecorder.enumDriverTypes.DirectSound)
                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    Logger.Log.e(className, currentMethod, "InitDriversType, DirectSound -> " & ret.ToString())
                Else
                    Logger.Log.i(className, currentMethod, "InitDriversType, DirectSound -> " & ret.ToString())
                End If

                'Step 3 - Initialise Recording system
                ret = Recorder.InitRecordingSystem()
                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    Logger.Log.e(className, currentMethod, "InitRecordingSystem, DirectSound  -> " & ret.ToString())
                Else
                    Logger.Log.i(className, currentMethod, "InitRecordingSystem, DirectSound -> " & ret.ToString())
                End If

                ' Sync-mode threading is switched on after the recording system is initialised and
                ' before the devices are enumerated, on both paths.
                Recorder.UseThreadsInSyncMode(True)

                ' DirectSound enumerates input channels only, so no playback entries are added on
                ' this path.
                InitDirectSoundDevices()
            Else
                IsSupportWASAPI = True

                ' Step 2 - Initialise Recording system
                ret = Recorder.InitRecordingSystem()
                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    Logger.Log.e(className, currentMethod, "InitRecordingSystem, ErrorCode -> " & ret.ToString())
                End If

                Recorder.UseThreadsInSyncMode(True)

                ' The list must be filled before the handlers below are attached, since both
                ' handlers read or rebuild it.
                InitWASAPIDevices()

                ' Subscribe to event CoreAudioDeviceStateChange
                AddHandler Recorder.CoreAudioDeviceStateChange, AddressOf CoreAudioDeviceStateChange

                ' Subscribe to event CoreAudioDeviceDefaultChange. Only under Win7 or later
                AddHandler Recorder.CoreAudioDeviceDefaultChange, AddressOf CoreAudioDeviceDefaultChange
            End If

            didInit = True

            IsReady = True
        Catch ex As Exception
            ' Any exception leaves IsReady and didInit False; the exception is logged and not
            ' rethrown.
            Logger.Log.e(className, currentMethod, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' 初始化DirectSound录音设备 For Win7 Lower
    ''' </summary>
    Private Shared Sub InitDirectSoundDevices()
        Try
            Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim i As Int32 = 0

            ' Step 2 - Get input device count
            Dim nCount As Integer = Recorder.GetInputDevicesCount()
            Logger.Log.i(className, currentMethod, "DirectSound, InputDevicesCount ->" & nCount)

            ' Get Inputs device description & channels count
            Do While (i < nCount)
                Dim nDeviceIndex As Integer = i
                Dim devName As String = Recorder.GetInputDeviceDesc(CShort(i))
                devName = GetValidDeviceName(devName)
                ' Read but not used further in this method.
                Dim nDefaultInputChannel = Recorder.GetInputDeviceChannelDefault(CShort(nDeviceIndex))

                ' The upper bound is evaluated once, when the loop starts; with zero channels the
                ' device adds no entries.
                For j As Integer = 0 To Recorder.GetInputDeviceChannelsCount(CShort(nDeviceIndex)) - 1
                    Dim channelName As String = GetValidDeviceName(Recorder.GetInputDeviceChannelDesc(CShort(nDeviceIndex), CShort(j)))
                    Dim channelType As AudioSoundRecorder.enumInputChannelTypes = Recorder.GetInputDeviceChannelType(CShort(nDeviceIndex), CShort(j))

                    Dim audioDevice As New AudioDevice With {
                        .Index = i,
                        .Name = devName,
                        .Type = enumAudioDeviceType.Recording,
                        .ChannelIndex = j,
                        .ChannelName = channelName,
                        .ChannelType = channelType,
                        .IsDefault = (channelType = AudioSoundRecorder.enumInputChannelTypes.Microphone AndAlso i = 0)
                    }

                    ' Growing the array by one: n is its current length, and ReDim to upper bound
                    ' n gives length n+1. Example: Nothing gives n=0 and then one slot; a
                    ' 3-element array gives n=3 and then four slots, with the new entry at index
                    ' 3.
                    Dim n = 0
                    If _AudioDevices IsNot Nothing Then
                        n = _AudioDevices.Length
                    End If

                    ReDim Preserve _AudioDevices(n)
                    _AudioDevices(n) = audioDevice

                    Logger.Log.i(className, currentMethod, String.Format("All device: CAPTURE  ->{0}, {1}; Channel->{2}, {3}, {4}, isDefault ->{5}", audioDevice.Index, audioDevice.Name, audioDevice.ChannelIndex, audioDevice.ChannelName, audioDevice.ChannelType.ToString(), audioDevice.IsDefault))
                Next

                i += 1
            Loop

            ' Fallback: if no channel qualified as a default, the first entry is flagged, so
            ' DefaultRecordingDevice still finds a device whenever any channel exists.
            If AudioDevices IsNot Nothing AndAlso AudioDevices.Length > 0 Then
                Dim isDefault As Boolean = False
                For Each dev In AudioDevices
                    If dev.IsDefault Then
                        isDefault = True
                    End If
                Next
                If Not isDefault Then
                    AudioDevices(0).IsDefault = True
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 初始化WASAPI录音设备 For Win7 Upper
    ''' </summary>
    Private Shared Sub InitWASAPIDevices()
        Try
            Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK

            Dim i As Integer = 0
            ' Clearing the array first means repeated calls, for example from the default-change
            ' handler, rebuild the list instead of appending to it.
            _AudioDevices = Nothing

            ' Step 2 - Get number of Captures
            Dim nInputCount As Integer = 0
            ' On failure nInputCount keeps its preset 0 unless the call writes it, and the error
            ' is logged.
            ret = Recorder.WASAPI.DeviceGetCount(AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, nInputCount)
            If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                Logger.Log.e(className, currentMethod, "WASAPI.DeviceGetCount, ErrorCode -> " & ret.ToString())
            End If

            Dim CoreAudioIndex As Integer = 0
            ' Fetches the core-audio index of the default capture device; each capture entry below
            ' is compared against it to set IsDefault.
            Recorder.CoreAudioDevices.DefaultGet(AudioSoundRecorder.enumCoreAudioDataFlows.CaptureDevices, AudioSoundRecorder.enumCoreAudioRoles.Default, CoreAudioIndex)

            Do While (i < nInputCount)
                Dim devName As String = Recorder.WASAPI.DeviceGetDesc(i, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE)
                devName = GetValidDeviceName(devName)
                Dim Index As Integer = i
                ' Maps the WASAPI position to a core-audio index. Index is preset to i, so i is
                ' kept unless the call overwrites it.
                Recorder.WASAPI.DeviceCoreAudioIndexGet(i, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, Index)

                Dim audioDevice As New AudioDevice With {
                    .Index = i,
                    .Name = devName,
                    .Type = enumAudioDeviceType.Recording,
                    .CoreAudioIndex = Index,
                    .IsDefault = (Index = CoreAudioIndex)
                }
                Logger.Log.i(className, currentMethod, String.Format("All device: CAPTURE  ->{0}, {1}, isDefault ->{2}", audioDevice.Index, audioDevice.Name, audioDevice.IsDefault))

                Dim n = 0
                If _AudioDevices IsNot Nothing Then
                    n = _AudioDevices.Length
                End If
                ReDim Preserve _AudioDevices(n)
                _AudioDevices(n) = audioDevice

                i += 1
            Loop

            Dim outputicount As Integer = 0
            ret = Recorder.WASAPI.DeviceGetCount(AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, outputicount)

            Dim OutputCoreAudioIndex As Integer = 0
            Recorder.CoreAudioDevices.DefaultGet(AudioSoundRecorder.enumCoreAudioDataFlows.RenderDevices, AudioSoundRecorder.enumCoreAudioRoles.Default, OutputCoreAudioIndex)

            ' Playback entries restart their Index at 0, so a capture entry and a playback entry
            ' can share an Index; Type tells them apart in GetValidDevice and the default lookups.
            i = 0
            Do While (i < outputicount)
                Dim devName As String = Recorder.WASAPI.DeviceGetDesc(i, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                devName = GetValidDeviceName(devName)
                Dim Index As Integer = i
                Recorder.WASAPI.DeviceCoreAudioIndexGet(i, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, Index)

                ' ChannelIndex and ChannelType are left at their defaults on WASAPI entries.
                Dim audioDevice As New AudioDevice With {
                    .Index = i,
                    .CoreAudioIndex = Index,
                    .Name = devName,
                    .Type = enumAudioDeviceType.Playback,
                    .IsDefault = (Index = OutputCoreAudioIndex)
                }
                Logger.Log.i(className, currentMethod, String.Format("All device: PLAYBACK ->{0}, {1}, isDefault ->{2}", audioDevice.Index, audioDevice.Name, audioDevice.IsDefault))

                Dim n = 0
                If _AudioDevices IsNot Nothing Then
                    n = _AudioDevices.Length
                End If
                ReDim Preserve _AudioDevices(n)
                _AudioDevices(n) = audioDevice

                i += 1
            Loop

            ' Only logs a warning; an empty enumeration leaves _AudioDevices as Nothing.
            If nInputCount = 0 AndAlso outputicount = 0 Then
                Logger.Log.w(className, currentMethod, "No capture and lookback device detected")
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 打开设备
    ''' </summary>
    Public Shared Sub StartDevice()
        Try
            If IsSupportWASAPI Then
                '打开输出设备
                For Each dev In AudioDevices
                    If dev.Type = enumAudioDeviceType.Playback Then
                        ' The Boolean result is ignored; StartWasapiDevice returns early for
                        ' devices that are already started.
                        StartWasapiDevice(dev.Index, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' 关闭设备
    ''' </summary>
    Public Shared Sub StopDevice()
        Try
            If IsSupportWASAPI Then
                '只关闭输出设备，输入设备开始时需要处理 InitWASAPIDevices
                For Each dev In AudioDevices
                    If dev.Type = enumAudioDeviceType.Playback Then
                        StopWasapiDevice(dev.Index, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when DeviceStop reports an error code. An exception, or WASAPI not being
    ''' supported, still ends with True.
    ''' </summary>
    Friend Shared Function StopWasapiDevice(ByVal nDeviceIndex As Integer, ByVal nDeviceType As AudioSoundRecorder.enumWasapiDeviceTypes) As Boolean
        Try
            If IsSupportWASAPI Then
                Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
                Dim devName As String = ""
                If nDeviceType = AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE Then
                    devName = Recorder.WASAPI.DeviceGetDesc(nDeviceIndex, nDeviceType)
                Else
                    devName = Recorder.WASAPI.DeviceGetDesc(nDeviceIndex, nDeviceType)
                End If
                devName = GetValidDeviceName(devName)

                ' The device description is read before stopping so that the log message can name
                ' the device.
                Dim ret As AudioSoundRecorder.enumErrorCodes = Recorder.WASAPI.DeviceStop(nDeviceIndex, nDeviceType, True)

                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    Logger.Log.e(className, currentMethod, String.Format("DeviceStopShared Error: ({0}:{1}:{2})->{3}", nDeviceIndex, nDeviceType, devName, ret.ToString()))
                    Return False
                End If
            End If
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Starts a WASAPI device in shared mode with a latency kept per device in the config file,
    ''' then stores the latency the device actually reports. Returns True if the device was already
    ''' running or starts with OK, and False otherwise.
    ''' </summary>
    Friend Shared Function StartWasapiDevice(ByVal nDeviceIndex As Integer, ByVal nDeviceType As AudioSoundRecorder.enumWasapiDeviceTypes) As Boolean
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Try
            If IsSupportWASAPI Then
                Dim devName As String = Recorder.WASAPI.DeviceGetDesc(nDeviceIndex, nDeviceType)
                devName = GetValidDeviceName(devName)

                'Check if device is already started
                If Recorder.WASAPI.DeviceIsStarted(nDeviceIndex, nDeviceType) = True Then
                    Return True
                End If

                Dim nLatencyMS As Integer = 1
                ' The INI section name is an MD5 of name, device type and index, so each device
                ' and type pair keeps its own stored latency.
                Dim Key As String = Utils.MD5(devName & nDeviceType.ToString() & nDeviceIndex.ToString(), 32S)
                Try
                    nLatencyMS = Utils.INI.GetINI(Key, "LatencyMs", 1, Config.ConfigFile)
                    ' The stored latency is capped at 50 ms. Example: a saved value of 80 starts
                    ' the device with 50; a missing value gives the default of 1.
                    If nLatencyMS > 50 Then
                        nLatencyMS = 50
                    End If
                Catch ex As Exception
                    nLatencyMS = 1
                End Try

                Logger.Log.i(String.Format("Saved WASAPI Device Latency => {0}, {1}, {2}, [{3}]", nDeviceIndex, nDeviceType.ToString(), devName, nLatencyMS))
                ' The start result is checked only after the latency has been read back and saved,
                ' so the INI section is written even when the start failed.
                Dim ret As AudioSoundRecorder.enumErrorCodes = Recorder.WASAPI.DeviceStartShared(nDeviceIndex, nDeviceType, AudioSoundRecorder.enumWasapiChannelModes.WASAPI_CHANMODE_ALL, nLatencyMS, 1)
                If nLatencyMS <= 0 Then
                    nLatencyMS = 20
                End If
                ' Overwrites nLatencyMS with the value the device reports, so the number logged
                ' and saved below is the detected one, not the requested one.
                Recorder.WASAPI.DeviceLatencyGet(nDeviceIndex, nDeviceType, nLatencyMS)
                Logger.Log.i(String.Format("Detected WASAPI Device Latency => {0}, {1}, {2}, [{3}]", nDeviceIndex, nDeviceType.ToString(), devName, nLatencyMS))
                Try
                    ' Write failures are ignored so that a config-file problem does not change the
                    ' start result.
                    Utils.INI.WriteINI(Key, "LatencyMS", nLatencyMS, Config.ConfigFile)
                    Utils.INI.WriteINI(Key, "DeviceType", nDeviceType.ToString(), Config.ConfigFile)
                    Utils.INI.WriteINI(Key, "DeviceIndex", nDeviceIndex.ToString(), Config.ConfigFile)
                    Utils.INI.WriteINI(Key, "DeviceName", devName, Config.ConfigFile)
                    Utils.INI.WriteINI(Key, "DetectTime", Now.ToString(), Config.ConfigFile)
                Catch ex As Exception
                End Try

                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    Logger.Log.e(className, currentMethod, String.Format("DeviceStartShared Error: ({0}:{1}:{2})->{3}", nDeviceIndex, nDeviceType, devName, ret.ToString()))
                    Return False
                End If

                Return True
            End If
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
        End Try

        Return False
    End Function

    'a pointer to a label control on a form (The label control controls the position of the spectrum bars)
    'return's the pointer to the created spectrum bars band (0 on error)
    Friend Shared Function CreateSpectrumBand(ctrlPosition As Label) As IntPtr
        Try
            Dim Hwnd As IntPtr = ctrlPosition.Handle

            'Step 1 - Create bands
            Dim nBandIndex As Integer = 0 'Band index (where 0 is the first band)
            Dim hSpectrum As IntPtr = Recorder.GraphicBarsManager.Create(Hwnd, nBandIndex, ctrlPosition.Top, ctrlPosition.Width, ctrlPosition.Height) 'Create a spectrum type band


            'Step 2 - Set band range
            Recorder.GraphicBarsManager.SetRange(hSpectrum, 0, 100)

            'Step 3 - Set band custom settings
            Dim Settings As New AudioSoundRecorder.GRAPHIC_BAR_SETTINGS()
            ' The current settings are read first so that only automatic drop and orientation
            ' change and every other default stays.
            Recorder.GraphicBarsManager.GetGraphicalSettings(hSpectrum, Settings)

            Settings.bAutomaticDrop = False
            Settings.nOrientation = AudioSoundRecorder.enumGraphicBarOrientations.Vertical
            'Change settings (override defaults)
            Recorder.GraphicBarsManager.SetGraphicalSettings(hSpectrum, Settings)

            Return hSpectrum
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' 获取录音或者回放设备，传入的设备若不在设备列表中则返回默认设备，若设备列表为空则返回Nothing
    ''' </summary>
    ''' <param name="device"></param>
    ''' <returns></returns>
    Friend Shared Function GetValidDevice(ByVal type As enumAudioDeviceType, Optional device As AudioDevice = Nothing) As AudioDevice
        Try
            ' With no device given, the default for the requested type is checked against the
            ' list, which always matches because it came from the list.
            If device Is Nothing Then
                If type = enumAudioDeviceType.Playback Then
                    device = DefaultPlaybackDevice
                Else
                    device = DefaultRecordingDevice
                End If
            End If

            If device IsNot Nothing AndAlso AudioDevices IsNot Nothing Then
                For Each dev In AudioDevices
                    ' Matching uses the device's own Type, not the type argument. A stale device
                    ' whose name no longer matches after a rebuild falls through to the default.
                    If dev.Type = device.Type AndAlso dev.Index = device.Index AndAlso dev.Name = device.Name Then
                        Return device
                    End If
                Next
            End If

            ' Fallback. Example: asking for a recording device whose name changed returns
            ' DefaultRecordingDevice, and if no default is flagged, Nothing.
            If type = enumAudioDeviceType.Playback Then
                device = DefaultPlaybackDevice
            Else
                device = DefaultRecordingDevice
            End If

            Return device
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' 获取录音或者回放设备的名称
    ''' </summary>
    ''' <param name="devName"></param>
    ''' <returns></returns>
    Private Shared Function GetValidDeviceName(ByVal devName As String) As String
        Try
            ' Converts the name with the system default code page so that trailing zero bytes left
            ' by the native call can be found and cut off.
            Dim buf As Byte() = System.Text.Encoding.[Default].GetBytes(devName)
            Dim len As Integer = buf.Length - 1

            'Find the real end of the string
            While buf(len) = 0 : len = len - 1 : End While

            Dim nameBuf = New Byte(len) {}
            ' Copies bytes 0 through len. Example: 6 bytes whose last 2 are zero give len=3, so 4
            ' bytes are kept.
            Array.Copy(buf, nameBuf, len + 1)

            Dim ret As String = System.Text.Encoding.[Default].GetString(nameBuf)
            ret = ret.Trim()

            ' If trimming leaves nothing visible, the original string is returned rather than an
            ' empty one.
            If String.IsNullOrWhiteSpace(ret) Then
                ret = devName
            End If

            Return ret
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try

        Return devName
    End Function

    ''' <summary>
    ''' 默认设备变化: the device list is read again (the defaults come from it) and listeners are
    ''' told. Windows raises one event per role, so events in the same second as the last are ignored.
    ''' </summary>
    Private Shared Sub CoreAudioDeviceDefaultChange(ByVal sender As Object, ByVal e As AudioSoundRecorder.CoreAudioDeviceDefaultChangeEventArgs)
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        ' Events are grouped by the second they arrive in, using the yyyyMMddHHmmss stamp; a
        ' repeat within the same second returns before any work is done.
        If Date.Now.ToString("yyyyMMddHHmmss") = CoreAudioDeviceDefaultChange_EventSession Then
            Exit Sub
        End If
        CoreAudioDeviceDefaultChange_EventSession = Date.Now.ToString("yyyyMMddHHmmss")

        Try
            ' Rebuilding runs on the event's thread, and listeners of onDeviceChanged are called
            ' on that same thread.
            InitWASAPIDevices()
            RaiseEvent onDeviceChanged()
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Stops an active or paused recording when the device whose state changed is one of the
    ''' devices being recorded, matched by core-audio index.
    ''' </summary>
    Private Shared Sub CoreAudioDeviceStateChange(ByVal sender As Object, ByVal e As AudioSoundRecorder.CoreAudioDeviceStateChangeEventArgs)
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name

        ' The stamp is compared here, but this handler never assigns
        ' CoreAudioDeviceStateChange_EventSession, so the comparison is against its initial value.
        If Date.Now.ToString("yyyyMMddHHmmss") = CoreAudioDeviceStateChange_EventSession Then
            Exit Sub
        End If

        Try
            If (Rec.Status = enumRecState.STATE_RECORDING OrElse Rec.Status = enumRecState.STATE_PAUSED) AndAlso Rec.CurrentRecordingDevices IsNot Nothing Then
                For Each dev As AudioDevice In Rec.CurrentRecordingDevices
                    ' The event's nDeviceIndex is compared with CoreAudioIndex, not Index, because
                    ' core-audio numbering is what the device events use.
                    If dev.CoreAudioIndex = e.nDeviceIndex Then
                        Rec.Stop(True)
                        ' One match is enough, because the recording is stopped as a whole.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' 静音状态
    ''' </summary>
    ''' <param name="deviceType"></param>
    ''' <param name="device">若不传，则默认使用默认设备</param>
    ''' <returns></returns>
    Public Shared Function MuteGet(ByVal deviceType As enumAudioDeviceType, Optional device As AudioDevice = Nothing) As Boolean
        ' Mute state is read only through WASAPI; under DirectSound this always reports not muted.
        If Not IsSupportWASAPI Then
            Return False
        End If

        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Try
            Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK
            Dim deviceIndex As Integer = InvalidDeviceIndex

            ' The device is resolved against the current list, so a Nothing or stale argument
            ' falls back to the default device of the given type.
            device = GetValidDevice(deviceType, device)
            If Not device Is Nothing Then
                deviceIndex = device.Index
            Else
                Return False
            End If

            Dim isMuted As Boolean = False

            If deviceType = enumAudioDeviceType.Playback Then
                ' The device is started, or found already running, before its mute state is read;
                ' the start result is not checked.
                StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                ret = Recorder.WASAPI.DeviceMuteGet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, isMuted)
            Else
                StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE)
                ret = Recorder.WASAPI.DeviceMuteGet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, isMuted)
            End If

            ' On an error code the logged error is the only sign of failure, and isMuted keeps its
            ' initial False.
            If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                If device IsNot Nothing Then
                    Logger.Log.e(className, currentMethod, String.Format("{0}: {1} ->{2}", deviceType.ToString(), device.ToString(), ret.ToString()))
                Else
                    Logger.Log.e(className, currentMethod, String.Format("{0} ->{1}", deviceType.ToString(), ret.ToString()))
                End If
            Else
                If device IsNot Nothing Then
                    Logger.Log.i(className, currentMethod, String.Format("{0}: {1} ->isMuted: {2}", deviceType.ToString(), device.ToString(), isMuted))
                Else
                    Logger.Log.i(className, currentMethod, String.Format("{0} ->isMuted: {1}", deviceType.ToString(), isMuted))
                End If
            End If

            Return isMuted
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 设置静音状态
    ''' </summary>
    ''' <param name="deviceType"></param>
    ''' <param name="mute"></param>
    ''' <param name="device">若不传，则默认使用默认设备</param>
    ''' <returns></returns>
    Public Shared Function MuteSet(ByVal deviceType As enumAudioDeviceType, mute As Boolean, Optional device As AudioDevice = Nothing) As Boolean
        If Not IsSupportWASAPI Then
            Return False
        End If

        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Try
            Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK
            Dim deviceIndex As Integer = InvalidDeviceIndex

            ' The same device resolution as MuteGet; with no matching or default device, nothing
            ' is changed and False is returned.
            device = GetValidDevice(deviceType, device)
            If Not device Is Nothing Then
                deviceIndex = device.Index
            Else
                Return False
            End If

            If deviceType = enumAudioDeviceType.Playback Then
                StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                ret = Recorder.WASAPI.DeviceMuteSet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, mute)
            Else
                StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE)
                ret = Recorder.WASAPI.DeviceMuteSet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, mute)
            End If

            If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                If device IsNot Nothing Then
                    Logger.Log.e(className, currentMethod, String.Format("{0}: {1} ->{2}", deviceType.ToString(), device.ToString(), ret.ToString()))
                Else
                    Logger.Log.e(className, currentMethod, String.Format("{0} ->{1}", deviceType.ToString(), ret.ToString()))
                End If
            Else
                If device IsNot Nothing Then
                    Logger.Log.i(className, currentMethod, String.Format("{0}: {1} ->Muted: {2}", deviceType.ToString(), device.ToString(), mute))
                Else
                    Logger.Log.i(className, currentMethod, String.Format("{0} ->Muted: {1}", deviceType.ToString(), mute))
                End If
            End If

            ' True only when the recorder component reports OK for the mute change.
            Return ret = AudioSoundRecorder.enumErrorCodes.OK
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 恢复到默认状态
    ''' </summary>
    ''' <param name="deviceType"></param>
    ''' <param name="device">若不传，则默认使用默认设备</param>
    Private Shared Sub VolumeReset(ByVal deviceType As enumAudioDeviceType, Optional device As AudioDevice = Nothing)
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Try
            ' The mute is cleared before the volume is set to 100; each call resolves the device
            ' on its own, and their results are not checked.
            MuteSet(deviceType, False, device)
            VolumeSet(deviceType, 100, device)
        Catch ex As Exception
            Logger.Log.e(className, currentMethod, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' 获取声音大小
    ''' </summary>
    ''' <param name="deviceType"></param>
    ''' <param name="device">若不传，则默认使用默认设备</param>
    ''' <returns></returns>
    Public Shared Function VolumeGet(ByVal deviceType As enumAudioDeviceType, Optional device As AudioDevice = Nothing) As Integer
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        ' 100 is the value returned on paths that never read a device volume, for example a
        ' Nothing device under DirectSound or an exception before the read.
        Dim volume As Single = 100.0F

        If IsSupportWASAPI Then
            Try
                Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK
                Dim deviceIndex As Integer = InvalidDeviceIndex

                device = GetValidDevice(deviceType, device)
                If Not device Is Nothing Then
                    deviceIndex = device.Index
                Else
                    ' Under WASAPI, a missing device yields 0, unlike the DirectSound path, which
                    ' yields 100.
                    Return 0
                End If

                If deviceType = enumAudioDeviceType.Playback Then
                    StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                    ' The volume is read on the scalar scale into a Single, and the value is
                    ' passed on without any range conversion.
                    ret = Recorder.WASAPI.DeviceVolumeGet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, AudioSoundRecorder.enumVolumeScales.VolumeScalarScaler, volume)
                Else
                    StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE)
                    ret = Recorder.WASAPI.DeviceVolumeGet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, AudioSoundRecorder.enumVolumeScales.VolumeScalarScaler, volume)
                End If

                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    If device IsNot Nothing Then
                        Logger.Log.e(className, currentMethod, String.Format("{0}: {1} ->{2}", deviceType.ToString(), device.ToString(), ret.ToString()))
                    Else
                        Logger.Log.e(className, currentMethod, String.Format("{0} ->{1}", deviceType.ToString(), ret.ToString()))
                    End If
                Else
                    If device IsNot Nothing Then
                        Logger.Log.i(className, currentMethod, String.Format("{0}: {1} ->Volume: {2}", deviceType.ToString(), device.ToString(), volume))
                    Else
                        Logger.Log.i(className, currentMethod, String.Format("{0} ->Volume: {1}", deviceType.ToString(), volume))
                    End If
                End If

                ' CInt rounds half to even. Example: 49.5 becomes 50 and 50.5 also becomes 50.
                Return CInt(volume)
            Catch ex As Exception
                Logger.Log.e(className, currentMethod, ex.ToString())
            End Try
        Else
            Try
                If device IsNot Nothing Then
                    ' DirectSound volume belongs to one channel of one input device, so the
                    ' entry's Index and ChannelIndex are both needed; no default lookup is done
                    ' here.
                    volume = Recorder.GetInputDeviceChannelVolume(CShort(device.Index), CShort(device.ChannelIndex))
                End If
            Catch ex As Exception
                Logger.Log.e(className, currentMethod, ex.ToString())
            End Try
        End If

        Return CInt(volume)
    End Function

    ''' <summary>
    ''' 设置声音大小
    ''' </summary>
    ''' <param name="deviceType"></param>
    ''' <param name="volume"></param>
    ''' <param name="device">若不传，则默认使用默认设备</param>
    ''' <returns></returns>
    Public Shared Function VolumeSet(ByVal deviceType As enumAudioDeviceType, volume As Integer, Optional device As AudioDevice = Nothing) As Boolean
        Dim currentMethod As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim ret As AudioSoundRecorder.enumErrorCodes = AudioSoundRecorder.enumErrorCodes.OK

        If IsSupportWASAPI Then
            Try
                Dim deviceIndex As Integer = InvalidDeviceIndex

                ' WASAPI volume is set on a resolved device, falling back to the default of the
                ' type just as the getters do.
                device = GetValidDevice(deviceType, device)
                If Not device Is Nothing Then
                    deviceIndex = device.Index
                Else
                    Return False
                End If

                If deviceType = enumAudioDeviceType.Playback Then
                    StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK)
                    ' The Integer volume is passed as it is, on the same scalar scale that
                    ' VolumeGet reads.
                    ret = Recorder.WASAPI.DeviceVolumeSet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_PLAYBACK, AudioSoundRecorder.enumVolumeScales.VolumeScalarScaler, volume)
                Else
                    StartWasapiDevice(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE)
                    ret = Recorder.WASAPI.DeviceVolumeSet(deviceIndex, AudioSoundRecorder.enumWasapiDeviceTypes.WASAPI_DEVICE_CAPTURE, AudioSoundRecorder.enumVolumeScales.VolumeScalarScaler, volume)
                End If

                If ret <> AudioSoundRecorder.enumErrorCodes.OK Then
                    If device IsNot Nothing Then
                        Logger.Log.e(className, currentMethod, String.Format("{0}: {1} ->{2}", deviceType.ToString(), device.ToString(), ret.ToString()))
                    Else
                        Logger.Log.e(className, currentMethod, String.Format("{0} ->{1}", deviceType.ToString(), ret.ToString()))
                    End If
                End If

                Return ret = AudioSoundRecorder.enumErrorCodes.OK
            Catch ex As Exception
                Logger.Log.e(className, currentMethod, ex.ToString())
                Return False
            End Try
        Else
            Try
                ' With no device given under DirectSound, nothing is set, and execution reaches
                ' the final Return False.
                If device IsNot Nothing Then
                    ' CShort throws OverflowException for a volume above 32767 or below -32768;
                    ' that exception is caught and gives False.
                    ret = Recorder.SetInputDeviceChannelVolume(CShort(device.Index), CShort(device.ChannelIndex), CShort(volume))
                    Return ret = AudioSoundRecorder.enumErrorCodes.OK
                End If
            Catch ex As Exception
                Logger.Log.e(className, currentMethod, ex.ToString())
                Return False
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Each field holds the yyyyMMddHHmmss stamp of the last handled event for its handler, and
    ''' starts out empty.
    ''' </summary>
    Private Shared CoreAudioDeviceDefaultChange_EventSession As String = ""
    Private Shared CoreAudioDeviceStateChange_EventSession As String = ""
    Private Shared TimerEnumDevices As Timer = Nothing

    ''' <summary>
    ''' One entry of the device list: under WASAPI a whole capture or playback device, under
    ''' DirectSound one channel of an input device.
    ''' </summary>
    Public Class AudioDevice
        ''' <summary>
        ''' Position within its own type's enumeration; this is the index passed to the recorder's
        ''' WASAPI and DirectSound calls.
        ''' </summary>
        Public Property Index As Integer = 0
        ''' <summary>
        ''' Set only by the WASAPI enumeration and compared with the indexes carried by core-audio
        ''' events.
        ''' </summary>
        Public Property CoreAudioIndex As Integer = 0
        Public Property Name As String = ""
        Public Property Type As enumAudioDeviceType = enumAudioDeviceType.Recording
        Public Property IsDefault As Boolean = False

        Public Property ChannelName As String = ""
        Public Property ChannelIndex As Integer = 0
        Friend Property ChannelType As AudioSoundRecorder.enumInputChannelTypes = AudioSoundRecorder.enumInputChannelTypes.Unknown

        ''' <summary>
        ''' Example: Name "Line In" with ChannelName "Mic" gives "Line In (Mic)"; WASAPI entries
        ''' have no channel name, so they show Name alone.
        ''' </summary>
        Public Overrides Function ToString() As String
            If ChannelName <> "" Then
                Return String.Format("{0} ({1})", Name, ChannelName)
            End If

            Return Name
        End Function

        Friend Function IsStereoMixDevice() As Boolean
            Dim devList As New List(Of String)(New String() {"Stereo Mix", "立体声混音", "立體聲混音", "Stéréo Mix", "Stereomix"})

            ' Both the channel type and an exact, case-sensitive name match are required. WASAPI
            ' entries keep ChannelType Unknown, so this check fails for them.
            If Me.ChannelType = AudioSoundRecorder.enumInputChannelTypes.Stereo_Mix AndAlso devList.IndexOf(Me.ChannelName) >= 0 Then
                Return True
            End If

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Fixed recording defaults handed out by DefaultOptions; both values are constant.
    ''' </summary>
    Public Class DefaultOption
        Public ReadOnly Property Quality As enumAudioQuality
            Get
                Return enumAudioQuality.Standard
            End Get
        End Property

        Public ReadOnly Property Input As enumAudioInput
            Get
                Return enumAudioInput.System
            End Get
        End Property
    End Class
End Class
