Imports System.Runtime.InteropServices

Namespace Zenvitor.Utils.Record
''' <summary>
''' The GDI and user32 calls of ScreenCapture (Windows only), and the X11 calls that read the
''' mouse buttons and a window's place under Mono.
''' </summary>
Friend Class WinAPI
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    <DllImport("user32.dll")> Public Shared Function GetWindowDC(ByVal hWnd As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As Boolean
    End Function
    <DllImport("user32.dll")> Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function
    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)> Public Shared Function CreateDC(ByVal driver As String, ByVal device As String, ByVal output As String, ByVal initData As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Public Shared Function CreateCompatibleBitmap(ByVal hDC As IntPtr, ByVal width As Integer, ByVal height As Integer) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Public Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Public Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal width As Integer, ByVal height As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal rop As Integer) As Boolean
    End Function
    <DllImport("gdi32.dll")> Public Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
    End Function
    <DllImport("gdi32.dll")> Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function

    <DllImport("libX11")> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XDefaultRootWindow(ByVal display As IntPtr) As IntPtr
    End Function
    <DllImport("libX11")> Private Shared Function XQueryPointer(ByVal display As IntPtr, ByVal window As IntPtr, ByRef root As IntPtr, ByRef child As IntPtr, ByRef rootX As Integer, ByRef rootY As Integer, ByRef winX As Integer, ByRef winY As Integer, ByRef mask As UInteger) As Boolean
    End Function

    <DllImport("libX11")> Private Shared Function XGetGeometry(ByVal display As IntPtr, ByVal drawable As IntPtr, ByRef root As IntPtr, ByRef x As Integer, ByRef y As Integer, ByRef width As UInteger, ByRef height As UInteger, ByRef border As UInteger, ByRef depth As UInteger) As Integer
    End Function
    <DllImport("libX11")> Private Shared Function XTranslateCoordinates(ByVal display As IntPtr, ByVal source As IntPtr, ByVal destination As IntPtr, ByVal sourceX As Integer, ByVal sourceY As Integer, ByRef x As Integer, ByRef y As Integer, ByRef child As IntPtr) As Boolean
    End Function

    Private Shared m_display As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' The window's rectangle on the screen (GetWindowRect). Off Windows, handle is an X window
    ''' and its place is read from the X server.
    ''' </summary>
    Public Shared Function WindowRect(ByVal handle As IntPtr) As Rectangle
        Dim r As New RECT()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            GetWindowRect(handle, r)
            Return Rectangle.FromLTRB(r.left, r.top, r.right, r.bottom)
        End If
        Dim root, child As IntPtr, x, y As Integer, width, height, border, depth As UInteger
        SyncLock GetType(WinAPI)
            If m_display = IntPtr.Zero Then m_display = XOpenDisplay(IntPtr.Zero)
            If m_display <> IntPtr.Zero AndAlso XGetGeometry(m_display, handle, root, x, y, width, height, border, depth) <> 0 Then XTranslateCoordinates(m_display, handle, root, 0, 0, x, y, child)
        End SyncLock
        Return New Rectangle(x, y, CInt(width), CInt(height))
    End Function

    ''' <summary>
    ''' The mouse buttons held now, wherever the pointer is. Off Windows, Mono's
    ''' Control.MouseButtons knows only the buttons pressed over the program's own windows, so
    ''' they are read from the X server (Button1Mask, Button2Mask, Button3Mask).
    ''' </summary>
    Public Shared Function MouseButtons() As Windows.Forms.MouseButtons
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return Windows.Forms.Control.MouseButtons
        Dim root, child As IntPtr, x, y, winX, winY As Integer, mask As UInteger
        SyncLock GetType(WinAPI)
            If m_display = IntPtr.Zero Then m_display = XOpenDisplay(IntPtr.Zero)
            If m_display = IntPtr.Zero OrElse Not XQueryPointer(m_display, XDefaultRootWindow(m_display), root, child, x, y, winX, winY, mask) Then Return Windows.Forms.Control.MouseButtons
        End SyncLock
        Return If((mask And &H100UI) <> 0, Windows.Forms.MouseButtons.Left, 0) Or If((mask And &H200UI) <> 0, Windows.Forms.MouseButtons.Middle, 0) Or If((mask And &H400UI) <> 0, Windows.Forms.MouseButtons.Right, 0)
    End Function
End Class
End Namespace
