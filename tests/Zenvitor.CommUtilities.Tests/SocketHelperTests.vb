Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports Zenvitor.CommUtilities.SocketHelper

''' <summary>The loopback message server and its client: one message and its reply per connection.</summary>
Public Class SocketHelperTests
    Private Shared ReadOnly Port As Integer = StartServer()

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function StartServer() As Integer
        Dim listening As New ManualResetEventSlim()
        AddHandler AsynchronousServer.OnDebug, Sub(data) listening.Set()
        Dim p As Integer = FreePort()
        AsynchronousServer.Start(p)
        Assert.True(listening.Wait(5000))
        Return p
    End Function

    ''' <summary>Sends one message and returns the reply, or Nothing when none comes within 5 seconds.</summary>
    Private Shared Function Exchange(text As String) As String
        Dim reply As String = Nothing
        Dim replied As New ManualResetEventSlim()
        Dim onReply As AsynchronousClient.OnDataReceivedEventHandler = Sub(s, data)
                                                                           reply = data
                                                                           replied.Set()
                                                                       End Sub
        AddHandler AsynchronousClient.OnDataReceived, onReply
        Try
            AsynchronousClient.Connect(Port)
            AsynchronousClient.Send(text)
            replied.Wait(5000)
        Finally
            RemoveHandler AsynchronousClient.OnDataReceived, onReply
            AsynchronousClient.Disconnect()
        End Try
        Return reply
    End Function

    <Fact>
    Public Sub TheClientGetsTheReplyAndNonAsciiTextStaysWhole()
        Dim received As String = Nothing
        AddHandler AsynchronousServer.OnDataReceived, Sub(s, data) received = data
        ' Over 1024 bytes in UTF-8, so a character is split between two reads.
        Dim text As String = "Gr" & ChrW(&HFC) & "n " & New String(ChrW(&H4E2D), 400)
        Dim reply As String = Exchange(text)
        Assert.Equal(text, received)
        Assert.EndsWith("Data : " & text, reply)
    End Sub

    <Fact>
    Public Sub ConnectReturnsWhenNoServerListensAndWaitsForEachLaterConnection()
        Dim connecting As Task = Task.Run(Sub() AsynchronousClient.Connect(FreePort()))
        Assert.True(connecting.Wait(5000))
        ' Each Connect waits for its own connection, the second too.
        For Each text As String In {"one", "two"}
            Assert.EndsWith("Data : " & text, Exchange(text))
        Next
    End Sub
End Class
