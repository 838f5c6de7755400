Imports System.Runtime.InteropServices

Namespace Zenvitor.CommUtilities.Passport
''' <summary>
''' The browser's DWebBrowserEvents2 source interface, reduced to NavigateError, which
''' WebBrowser does not raise itself.
''' </summary>
<ComImport, Guid("34A715A0-6587-11D0-924A-0020AFC7AC4D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(TypeLibTypeFlags.FHidden)>
Public Interface DWebBrowserEvents2
    <DispId(271)>
    Sub NavigateError(<[In], MarshalAs(UnmanagedType.IDispatch)> pDisp As Object, <[In]> ByRef URL As Object, <[In]> ByRef frame As Object, <[In]> ByRef statusCode As Object, <[In], Out> ByRef cancel As Boolean)
End Interface

Public Class WebBrowserNavigateErrorEventArgs
    Inherits EventArgs

    Public Sub New(url As String, frame As String, statusCode As Integer, cancel As Boolean)
        Me.Url = url
        Me.Frame = frame
        Me.StatusCode = statusCode
        Me.Cancel = cancel
    End Sub

    Public ReadOnly Property Url As String
    Public ReadOnly Property Frame As String
    Public ReadOnly Property StatusCode As Integer
    Public Property Cancel As Boolean
End Class

Public Delegate Sub WebBrowserNavigateErrorEventHandler(sender As Object, e As WebBrowserNavigateErrorEventArgs)

''' <summary>
''' The status codes NavigateError reports: HTTP statuses and the browser's own INET_E codes.
''' </summary>
Public Enum ErrorStatusCodes
    HTTP_STATUS_BAD_REQUEST = 400
    HTTP_STATUS_DENIED = 401
    HTTP_STATUS_FORBIDDEN = 403
    HTTP_STATUS_NOT_FOUND = 404
    HTTP_STATUS_REQUEST_TIMEOUT = 408
    HTTP_STATUS_SERVER_ERROR = 500
    HTTP_STATUS_NOT_SUPPORTED = 501
    HTTP_STATUS_BAD_GATEWAY = 502
    HTTP_STATUS_SERVICE_UNAVAIL = 503
    HTTP_STATUS_GATEWAY_TIMEOUT = 504
    INET_E_INVALID_URL = &H800C0002
    INET_E_NO_SESSION = &H800C0003
    INET_E_CANNOT_CONNECT = &H800C0004
    INET_E_RESOURCE_NOT_FOUND = &H800C0005
    INET_E_OBJECT_NOT_FOUND = &H800C0006
    INET_E_DATA_NOT_AVAILABLE = &H800C0007
    INET_E_DOWNLOAD_FAILURE = &H800C0008
    INET_E_CONNECTION_TIMEOUT = &H800C000B
    INET_E_SECURITY_PROBLEM = &H800C000E
End Enum
End Namespace
