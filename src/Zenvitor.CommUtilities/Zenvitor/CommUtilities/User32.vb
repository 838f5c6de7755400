' Win32 declarations for reading display DPI: a device context from GetDC is passed to
' GetDeviceCaps with LOGPIXELSX or LOGPIXELSY, then given back through ReleaseDC.
Imports System.Runtime.InteropServices

Namespace Zenvitor.CommUtilities
Public Class User32

    ''' <summary>
    ''' Each device context from GetDC must be released here with the same window handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
    Public Shared Function ReleaseDC(hWnd As IntPtr, hDc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll", EntryPoint:="GetDeviceCaps", SetLastError:=True)>
    Public Shared Function GetDeviceCaps(hdc As IntPtr, nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetDC", SetLastError:=True)>
    Public Shared Function GetDC(ptr As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Call this before querying, or GetDeviceCaps may report scaled DPI.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetProcessDPIAware", SetLastError:=True)>
    Public Shared Function SetProcessDPIAware() As Boolean
    End Function

    Public Const LOGPIXELSX As Integer = 88

    Public Const LOGPIXELSY As Integer = 90
End Class
End Namespace
