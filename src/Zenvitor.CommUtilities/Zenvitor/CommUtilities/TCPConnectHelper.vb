' Declares a public class with no members, so it holds no state and defines no behaviour.
Imports System.Net.Sockets

Namespace Zenvitor.CommUtilities
Public Class TCPConnectHelper


End Class
End Namespace
