Namespace Zenvitor.CommUtilities
''' <summary>
''' Scales layout values by the system DPI (96 DPI = 100%). Where the DPI cannot be read, as on a
''' system without user32, nothing is scaled.
''' </summary>
Public Class DpiHelper
    Public Enum ScaleXY
        X
        Y
    End Enum

    Public Shared Property Scaled As Boolean = False
    Public Shared Property DpiScaleFactorX As Single = 1.0F
    Public Shared Property DpiScaleFactorY As Single = 1.0F
    Private Shared m_dpiAware As Boolean = False

    Shared Sub New()
        SetDpiAware()
        Try
            Dim hdc As IntPtr = User32.GetDC(IntPtr.Zero)
            If hdc <> IntPtr.Zero Then
                Try
                    DpiScaleFactorX = User32.GetDeviceCaps(hdc, User32.LOGPIXELSX) / 96.0F
                    DpiScaleFactorY = User32.GetDeviceCaps(hdc, User32.LOGPIXELSY) / 96.0F
                    Scaled = DpiScaleFactorX > 1
                Finally
                    User32.ReleaseDC(IntPtr.Zero, hdc)
                End Try
            End If
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the process DPI aware (Windows Vista and later), once.
    ''' </summary>
    Public Shared Sub SetDpiAware()
        If m_dpiAware Then Return
        m_dpiAware = True
        Try
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 Then
                User32.SetProcessDPIAware()
            End If
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Truncated, e.g. 15 at 125% gives 18.
    ''' </summary>
    Public Shared Function GetScaledValue(val As Integer, xy As ScaleXY) As Integer
        If Not Scaled Then Return val
        Return CInt(Math.Truncate(val * If(xy = ScaleXY.X, DpiScaleFactorX, DpiScaleFactorY)))
    End Function

    Public Shared Function GetScaledSize(size As Size) As Size
        Return GetScaledSize(size.Width, size.Height)
    End Function

    Public Shared Function GetScaledSize(width As Integer, height As Integer) As Size
        Return New Size(GetScaledValue(width, ScaleXY.X), GetScaledValue(height, ScaleXY.Y))
    End Function

    Public Shared Function GetScaledPoint(pt As Point) As Point
        Return New Point(GetScaledValue(pt.X, ScaleXY.X), GetScaledValue(pt.Y, ScaleXY.Y))
    End Function
End Class

''' <summary>
''' Shared fonts of the screens; the number is the pixel size at 96 DPI (points = px × 72 / 96).
''' They are shared instances: never dispose them.
''' </summary>
Public Class Fonts
    Public Shared ReadOnly DefaultFontFamily As FontFamily = SystemFonts.CaptionFont.FontFamily
    Public Shared ReadOnly Font11 As New Font(DefaultFontFamily, 8.25F)
    Public Shared ReadOnly Font14 As New Font(DefaultFontFamily, 10.5F)
    Public Shared ReadOnly Font14Bold As New Font(DefaultFontFamily, 10.5F, FontStyle.Bold)
    Public Shared ReadOnly Font16 As New Font(DefaultFontFamily, 12.0F)
    Public Shared ReadOnly Font22Bold As New Font(DefaultFontFamily, 16.5F, FontStyle.Bold)
End Class

''' <summary>
''' Where a screen reports an error it caught: the library log.
''' </summary>
Public Class ErrorReporter
    Public Shared ReadOnly Property Instance As New ErrorReporter

    Public Sub Report(ex As Exception)
        Logger.e(ex)
    End Sub
End Class
End Namespace
