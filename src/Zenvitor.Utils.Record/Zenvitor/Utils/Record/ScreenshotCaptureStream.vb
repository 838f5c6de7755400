' Runs a background loop that captures CaptureRectangle at a target rate and raises onNewFrame
' with each image. The constructor turns fps into a millisecond interval and a sleep; Start starts
' the stopwatch and the worker; the loop uses the stopwatch to decide when to capture, and Stop
' sets the cancellation flag that the loop checks at the top of each pass.
Imports System.ComponentModel
Imports System.Drawing

Namespace Zenvitor.Utils.Record
Class ScreenshotCaptureStream
    Implements IScreenshotStream
    Public Event onNewFrame As IScreenshotStream.onNewFrameEventHandler Implements IScreenshotStream.onNewFrame
    Public Event onNewRawFrame As IScreenshotStream.onNewRawFrameEventHandler Implements IScreenshotStream.onNewRawFrame
    Public Property RawFrame As Boolean = False Implements IScreenshotStream.RawFrame
    Public Property CaptureRectangle As Rectangle = Rectangle.Empty Implements IScreenshotStream.CaptureRectangle

    Private m_fpsStopwatch As Stopwatch = Nothing
    Private m_fpsInterval As Integer = 30
    Private m_isFirstFrame As Boolean = True
    Private m_sleepMilliseconds As Integer = 0
    Private m_fps As Integer = 24

    Private m_backgrounder As BackgroundWorker = Nothing

    'Constructor
    Public Sub New(rect As Rectangle, Optional fps As Integer = 24, Optional sleepMilliseconds As Integer = 0)
        CaptureRectangle = rect
        m_fps = fps
        m_fpsStopwatch = New Stopwatch
        ' The division yields a Double that is rounded to Integer, so 24 fps gives 41.67, stored
        ' as 42 ms.
        m_fpsInterval = (1000 / fps)

        m_sleepMilliseconds = sleepMilliseconds

        'At greater than 10 fps you MUST have a value of more than zero for m_SleepMilliseconds!
        If m_fpsInterval < 100 Then
            'do nothing                
        Else
            ' Reached when the interval is 100 ms or more, that is 10 fps or lower; for example 5
            ' fps gives a 200 ms interval and a fixed 100 ms sleep between checks.
            m_sleepMilliseconds = 100
        End If
    End Sub

    'Start
    Public Sub Start() Implements IScreenshotStream.Start
        m_fpsStopwatch.Start()
        If m_backgrounder Is Nothing Then
            m_backgrounder = New BackgroundWorker
            m_backgrounder.WorkerSupportsCancellation = True
            AddHandler m_backgrounder.DoWork, AddressOf DoWorkCaptureScreen
        End If
        ' The worker is created once and reused, so Start must only be called again after the
        ' previous loop has exited.
        m_backgrounder.RunWorkerAsync()
    End Sub


    Private Sub DoWorkCaptureScreen(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            While True
                If m_backgrounder.CancellationPending Then
                    Logger.Log.i("Stopped")
                    Exit Try
                End If

                If m_sleepMilliseconds > 0 Then
                    Threading.Thread.Sleep(m_sleepMilliseconds)
                End If
                ' The first frame is taken at once. Restarting before the capture counts the
                ' capture time toward the next interval.
                If m_isFirstFrame = True OrElse m_fpsStopwatch.ElapsedMilliseconds >= m_fpsInterval Then
                    m_fpsStopwatch.Restart()
                    m_isFirstFrame = False
                    Dim newFrame As Image = ScreenCapture.CaptureScreen(CaptureRectangle)

                    RaiseEvent onNewFrame(Me, newFrame)
                End If
            End While
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub

    'Stop
    Public Sub [Stop]() Implements IScreenshotStream.Stop
        Try
            Logger.Log.i("Stopping...")
            ' This only sets the flag, so a sleep or capture already under way finishes first.
            m_backgrounder.CancelAsync()
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
    End Sub
End Class
End Namespace
