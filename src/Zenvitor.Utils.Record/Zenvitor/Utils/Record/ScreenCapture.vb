Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Namespace Zenvitor.Utils.Record
''' <summary>
''' Both methods return Nothing instead of throwing on failure, so callers must check the result.
''' </summary>
Class ScreenCapture
    'You must add a reference to System.Drawing.dll to get this class to compile!

    Public Shared Function CaptureWindow(ByVal handle As IntPtr, ByVal rect As Rectangle) As Bitmap
        Try
            ' get te hDC of the target window
            Dim hdcSrc As IntPtr = WinAPI.GetWindowDC(handle.ToInt32())
            Dim hBitmap As IntPtr ' handle to the bitmap
            Dim hdcMem As IntPtr ' handle to a device context
            ' get the size
            Dim windowRect As New WinAPI.RECT()
            WinAPI.GetWindowRect(handle, windowRect)
            Dim width As Integer = windowRect.[right] - windowRect.left
            Dim height As Integer = windowRect.bottom - windowRect.top
            ' An empty rect means the whole window; otherwise rect is relative to the window's
            ' top-left corner, e.g. left 100 and right 740 give width 640.
            If rect.IsEmpty Then
                rect = New Rectangle(0, 0, width, height)
            End If
            ' create a device context we can copy to
            hdcMem = WinAPI.CreateCompatibleDC(hdcSrc)
            ' create a bitmap we can copy it to
            hBitmap = WinAPI.CreateCompatibleBitmap(hdcSrc, rect.Width, rect.Height)
            ' select the bitmap object
            Dim hOld As IntPtr = WinAPI.SelectObject(hdcMem, hBitmap)
            ' bitblt over (SRCCOPY)
            WinAPI.BitBlt(hdcMem, 0, 0, rect.Width, rect.Height, hdcSrc, rect.X, rect.Y, &HCC0020)
            ' restore selection
            WinAPI.SelectObject(hdcMem, hOld)
            ' clean up 
            WinAPI.DeleteDC(hdcMem)
            ' A DC from GetWindowDC is freed with ReleaseDC, one from CreateCompatibleDC with
            ' DeleteDC.
            WinAPI.ReleaseDC(handle, hdcSrc)
            ' get a .NET image object for it
            Dim img As Bitmap = Bitmap.FromHbitmap(hBitmap)
            ' free up the Bitmap object
            WinAPI.DeleteObject(hBitmap)
            Return img
        Catch e As Exception
            ' close dvp or with mutil monitor, ex:parent for secondMonitor
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Source is in virtual-desktop coordinates and may span monitors; parts outside every monitor
    ''' stay white.
    ''' </summary>
    Public Shared Function CaptureScreen(ByVal Source As Rectangle) As Bitmap
        Try
            Dim hdcSrc As IntPtr = WinAPI.CreateDC("DISPLAY", Nothing, Nothing, IntPtr.Zero)
            Dim hdcDest As IntPtr = WinAPI.CreateCompatibleDC(hdcSrc)
            Dim hBitmap As IntPtr = WinAPI.CreateCompatibleBitmap(hdcSrc, Source.Width, Source.Height)
            WinAPI.SelectObject(hdcDest, hBitmap)
            ' fill the whole bitmap with white (WHITENESS)
            WinAPI.BitBlt(hdcDest, 0, 0, Source.Width, Source.Height, IntPtr.Zero, 0, 0, &HFF0062)
            ' Each monitor lands at its offset from Source, e.g. with Source at X -1280, the
            ' monitor at X 0 starts at X 1280 in the bitmap.
            For Each scr As Screen In Screen.AllScreens
                If Not scr.Bounds.IntersectsWith(Source) Then
                    Continue For
                End If
                Dim bounds As Rectangle = Rectangle.Intersect(scr.Bounds, Source)
                ' copy the screen (SRCCOPY)
                WinAPI.BitBlt(hdcDest, bounds.Left - Source.Left, bounds.Top - Source.Top, bounds.Width, bounds.Height, hdcSrc, bounds.Left, bounds.Top, &HCC0020)
            Next
            Dim img As Bitmap = Bitmap.FromHbitmap(hBitmap)
            WinAPI.DeleteDC(hdcSrc)
            WinAPI.DeleteDC(hdcDest)
            WinAPI.DeleteObject(hBitmap)

            Return img
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' No GDI display device (Mono on X11): the screen is copied through System.Drawing.
            Dim img As New Bitmap(Source.Width, Source.Height)
            Using g As Graphics = Graphics.FromImage(img)
                g.CopyFromScreen(Source.Location, Point.Empty, Source.Size)
            End Using
            Return img
        Catch ex As Exception
            Logger.Log.e(ex)
        End Try
        Return Nothing
    End Function
End Class
End Namespace
