' Captures screen frames through a native recorder library and passes them on as raw frames at a
' throttled rate. A one-time shared initialization registers a single static native callback and
' starts the native recorder with a config directory. That callback raises a shared event, and
' each instance subscribes to it between Start and Stop. Start applies the monitor index chosen by
' SetMonitor and turns recording on. Frames are forwarded through onNewRawFrame only when the
' frame interval has elapsed, and the handled flag returned to native code reports whether a frame
' was taken.
Imports System.Drawing.Rectangle
Imports System.Drawing.Imaging.BitmapData
Imports System.Drawing.Imaging.PropertyItem
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Zenvitor.Utils.Record
Friend Class DirectXCaptureStream
    Implements IScreenshotStream


    ''' <summary>
    ''' An instance of this class serves as the shared lock target that guards native
    ''' initialization.
    ''' </summary>
    Public Class DataObject
        Public value As Integer
    End Class

    ''' <summary>
    ''' fps must be positive, since zero makes the division infinite and CInt then throws. For
    ''' example, fps 24 gives CInt(41.67) = 42 ms between frames. fps 10 gives 100 ms, which also
    ''' overrides the passed sleep value with 100.
    ''' </summary>
    Public Sub New(ByVal rect As Rectangle, ByVal Optional fps As Integer = 24, ByVal Optional sleepMilliseconds As Integer = 0)
        ' The flag is read outside the lock, but Initialize checks it again inside, so only the
        ' first caller starts the native side.
        If Not initialized Then
            SyncLock mutexObj
                Initialize()
            End SyncLock
        End If
        CaptureRectangle = rect
        m_fps = fps
        m_fpsStopwatch = New Stopwatch()
        m_fpsInterval = CInt(1000.0 / fps)
        m_sleepMilliseconds = sleepMilliseconds
        If m_fpsInterval >= 100 Then
            'Under very low frame rates, our display encoder cannot encode captured screen in realtime
            'We have to sleep for a while
            m_sleepMilliseconds = 100
        End If

    End Sub

    ''' <summary>
    ''' Maps the Screen to its position in AllScreens by DeviceName, and the native side receives
    ''' that index at the next Start. A null screen or an unmatched name falls back to index 0.
    ''' </summary>
    Public Sub SetMonitor(ByVal screen As Screen)
        If screen Is Nothing Then
            m_monitorIndex = 0
            Return
        End If

        Dim itemIndex As Integer = -1
        For i As Integer = 0 To System.Windows.Forms.Screen.AllScreens.Length - 1

            If System.Windows.Forms.Screen.AllScreens(i) IsNot Nothing AndAlso System.Windows.Forms.Screen.AllScreens(i).DeviceName = screen.DeviceName Then
                itemIndex = i
                Exit For
            End If
        Next

        If itemIndex = -1 Then
            Logger.Log.w("Monitor device not found: " & screen.DeviceName)
            m_monitorIndex = 0
            Return
        End If

        m_monitorIndex = itemIndex
    End Sub

    Public Event onNewFrame As IScreenshotStream.onNewFrameEventHandler Implements IScreenshotStream.onNewFrame
    Public Event onNewRawFrame As IScreenshotStream.onNewRawFrameEventHandler Implements IScreenshotStream.onNewRawFrame

    Public Property RawFrame As Boolean = True Implements IScreenshotStream.RawFrame
    Public Property CaptureRectangle As Rectangle = Rectangle.Empty Implements IScreenshotStream.CaptureRectangle

    Public Sub Start() Implements IScreenshotStream.Start
        ModifyMonitorSetting(m_monitorIndex)
        m_fpsStopwatch.Start()
        ' The handler is attached before recording is enabled, so frames that arrive right after
        ' SetRecording(1) reach this instance.
        AddHandler ObsReportFrameData, AddressOf OnObsReportFrameData
        SetRecording(1)
    End Sub

    Public Sub [Stop]() Implements IScreenshotStream.Stop
        Try
            Logger.Log.i("Stopping...")
            ' Recording is disabled before the handler is detached. Exceptions are logged and not
            ' rethrown.
            SetRecording(0)
            RemoveHandler ObsReportFrameData, AddressOf OnObsReportFrameData

        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    Private m_fpsStopwatch As Stopwatch = Nothing
    Private m_fpsInterval As Integer = 30

    Private m_isFirstFrame As Boolean = True

    Private m_sleepMilliseconds As Integer = 0

    Private m_fps As Integer = 24
    Private m_monitorIndex As Integer = 0

    Private Sub OnObsReportFrameData(ByVal frameData As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal timeStamp As Long, ByRef handled As Integer)

        ' With a 42 ms interval, a frame 30 ms after the last one is skipped and handled stays 0.
        ' A frame at 45 ms is forwarded, and the stopwatch restarts from that frame.
        If m_isFirstFrame OrElse m_fpsStopwatch.ElapsedMilliseconds >= m_fpsInterval Then
            m_fpsStopwatch.Restart()
            m_isFirstFrame = False
            RaiseEvent onNewRawFrame(Nothing, frameData, width, height, timeStamp)
            handled = 1

        End If

    End Sub

#Region "OBS"

    ''' <summary>
    ''' Passed by reference to the native init call, so the field order and Unicode string
    ''' marshaling must match the native structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure OBSDataStruct
        Public OnObsReportFrameDataCallback As ObsCallbackReportFrameData
        Public ConfigDir As String
    End Structure

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function ObsCallbackReportFrameData(ByVal frameData As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal timeStamp As Long) As Integer

    <DllImport("libwxrecorder.dll", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode, EntryPoint:="?InitAndStartOBS@@YAHPBUOBSDataStruct@@@Z")>
    Private Shared Function InitAndStartOBS(ByRef obsData As OBSDataStruct) As Integer
    End Function

    <DllImport("libwxrecorder.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?StopOBS@@YAXXZ")>
    Private Shared Sub StopOBS()
    End Sub

    <DllImport("libwxrecorder.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?ModifyMonitorSetting@@YAXH@Z")>
    Private Shared Sub ModifyMonitorSetting(ByVal value As Integer)
    End Sub

    <DllImport("libwxrecorder.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?SetRecording@@YAXH@Z")>
    Private Shared Sub SetRecording(ByVal status As Integer)
    End Sub

    Private Shared mutexObj As New DataObject()
    Private Shared initialized As Boolean = False
    ''' <summary>
    ''' Holding the delegate in a shared field keeps it reachable, so the garbage collector cannot
    ''' reclaim it while native code still holds the function pointer.
    ''' </summary>
    Private Shared ObsCallbackReportFrameDataHandler As ObsCallbackReportFrameData = Nothing

    Private Delegate Sub ObsReportFrameDataEventHandler(ByVal frameData As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal timeStamp As Long, ByRef handled As Integer)
    Private Shared Event ObsReportFrameData As ObsReportFrameDataEventHandler
    ''' <summary>
    ''' Null frame pointers are ignored and return 0. Otherwise the ByRef handled value is shared
    ''' across all subscribers, and any one of them setting it to 1 returns 1.
    ''' </summary>
    Private Shared Function ObsReportFrameDataCallBack(ByVal frameData As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal timeStamp As Long) As Integer
        Dim handled As Integer = 0
        If Not frameData.Equals(IntPtr.Zero) Then
            RaiseEvent ObsReportFrameData(frameData, width, height, timeStamp, handled)
        End If
        Return handled
    End Function

    Private Shared Sub Initialize()
        If Not initialized Then

            ObsCallbackReportFrameDataHandler = AddressOf ObsReportFrameDataCallBack
            Dim m_obsDataStruct As New OBSDataStruct()
            m_obsDataStruct.OnObsReportFrameDataCallback = ObsCallbackReportFrameDataHandler

            ' The recorder uses the parent of the per-user app data folder when it holds a
            ' "config" subfolder, and otherwise the current directory.
            Dim parent = IO.Directory.GetParent(Application.UserAppDataPath).ToString()

            If IO.Directory.Exists(IO.Path.Combine(parent, "config")) Then
                m_obsDataStruct.ConfigDir = parent
            Else
                m_obsDataStruct.ConfigDir = "."
            End If
            InitAndStartOBS(m_obsDataStruct)
        End If
        initialized = True
    End Sub
#End Region


End Class
End Namespace
