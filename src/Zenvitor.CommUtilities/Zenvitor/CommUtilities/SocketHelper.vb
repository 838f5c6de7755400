Imports System
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel

Namespace Zenvitor.CommUtilities
Public Class SocketHelper
    ''' <summary>
    ''' Holds one connection's receive state; each accepted or client socket gets its own instance.
    ''' The VB array bound makes buffer 1025 bytes, and reads fill at most the first 1024.
    ''' </summary>
    Public Class StateObject
        ' Client  socket.
        Public workSocket As Socket = Nothing
        ' Size of receive buffer.
        Public Const BufferSize As Integer = 1024
        ' Receive buffer.
        Public buffer As Byte() = New Byte(BufferSize) {}
        ' Received data string.
        Public sb As New StringBuilder()
        ' Keeps the bytes of a UTF-8 character split between two reads.
        Public decoder As Decoder = Encoding.UTF8.GetDecoder()

        ' Appends the text of the bytes just read to sb.
        Public Sub AppendReceived(bytesRead As Integer)
            Dim chars(decoder.GetCharCount(buffer, 0, bytesRead) - 1) As Char
            decoder.GetChars(buffer, 0, bytesRead, chars, 0)
            sb.Append(chars)
        End Sub
    End Class

    Public Class AsynchronousServer
        Public Shared Event OnClientConnected(ByVal sender As Socket, ByVal e As EventArgs)
        Public Shared Event OnDataReceived(ByVal sender As Socket, ByVal data As String)
        Public Shared Event OnDataSent(ByVal sender As Socket, ByVal data As String)
        Public Shared Event OnClientDisconnected(ByVal sender As Socket, ByVal e As EventArgs)
        Public Shared Event OnDebug(ByVal data As String)
        Private Shared m_listener As Socket = Nothing

        ' Thread signal.
        Public Shared allDone As New ManualResetEvent(False)

        ''' <summary>
        ''' Returns at once: binding, listening and the accept loop run on a BackgroundWorker
        ''' thread. Loopback binding accepts only connections from this machine.
        ''' </summary>
        Public Shared Sub Start(ByVal port As Integer)
            Dim worker As New BackgroundWorker()

            AddHandler worker.DoWork, Sub(ss, ee)
                                          ' Establish the local endpoint for the socket.
                                          Dim localEndPoint As New IPEndPoint(IPAddress.Loopback, port)

                                          ' Create a TCP/IP socket.
                                          m_listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                                          ' Bind the socket to the local endpoint and listen for incoming connections.
                                          m_listener.Bind(localEndPoint)
                                          ' Up to 100 pending connections can queue before the
                                          ' loop accepts them.
                                          m_listener.Listen(100)

                                          ' Only one accept is pending at a time: the event is
                                          ' reset before BeginAccept, and WaitOne blocks until a
                                          ' callback sets it.
                                          While True
                                              ' Set the event to nonsignaled state.
                                              allDone.Reset()

                                              ' Start an asynchronous socket to listen for connections.
                                              RaiseEvent OnDebug("Waiting for a connection...")
                                              m_listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), m_listener)

                                              ' Wait until a connection is made before continuing.
                                              allDone.WaitOne()
                                          End While
                                      End Sub

            AddHandler worker.RunWorkerCompleted, Sub(ss, ee)
                                                      If ee.Error IsNot Nothing Then
                                                          RaiseEvent OnDebug(ee.Error.Message)
                                                      End If
                                                  End Sub

            worker.RunWorkerAsync()
        End Sub

        Public Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
            ' Get the socket that handles the client request.
            Dim listener As Socket = CType(ar.AsyncState, Socket)
            ' Each accepted client gets a new StateObject below, so partial messages from
            ' different clients never mix.
            Dim handler As Socket = listener.EndAccept(ar)

            ' Signal the main thread to continue.
            allDone.[Set]()

            ' Raised on the callback's thread, before any data from this client is read.
            RaiseEvent OnClientConnected(handler, EventArgs.Empty)

            ' Create the state object.
            Dim state As New StateObject()
            state.workSocket = handler
            handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)
        End Sub

        Public Shared Sub ReadCallback(ByVal ar As IAsyncResult)
            Dim content As String = String.Empty
            ' Retrieve the state object and the handler socket
            ' from the asynchronous state object.
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim handler As Socket = state.workSocket

            ' Read data from the client socket. 
            Dim bytesRead As Integer
            Try
                bytesRead = handler.EndReceive(ar)
            Catch ex As SocketException
                bytesRead = 0
            End Try

            ' A zero byte count means the client closed its side; nothing more is read or replied.
            If bytesRead > 0 Then
                ' There  might be more data, so store the data received so far.
                state.AppendReceived(bytesRead)

                ' Check for end-of-file tag. If it is not there, read 
                ' more data.
                content = state.sb.ToString()
                ' The marker is tested on the whole accumulated text, so it is found even when
                ' split across two reads.
                If content.EndsWith("<EOF>") Then
                    ' All the data has been read from the 
                    ' client. Raise it to the listeners.
                    content = content.Substring(0, content.Length - 5)
                    ' Removing the last 5 characters strips "<EOF>": "hello<EOF>" gives "hello",
                    ' reported as 5 characters. The count is characters, not bytes.
                    Dim reply As String = String.Format("Read {0} bytes from socket. " & ControlChars.Lf & " Data : {1}", content.Length, content)
                    ' No further receive is started after a complete message, so each connection
                    ' handles one message and one reply.
                    RaiseEvent OnDataReceived(handler, content)
                    ' Reply to the client.
                    Send(handler, reply)
                Else
                    ' Not all data received. Get more.
                    handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)
                End If
            Else
                handler.Close()
                RaiseEvent OnClientDisconnected(handler, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' The reply goes out as UTF-8 with no end marker.
        ''' </summary>
        Public Shared Sub Send(ByVal handler As Socket, ByVal data As String)
            ' Convert the string data to byte data using UTF-8 encoding.
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(data)

            ' Begin sending the data to the remote device.
            handler.BeginSend(byteData, 0, byteData.Length, 0, New AsyncCallback(AddressOf SendCallback), handler)
            ' Raised once the send has started; completion is handled in SendCallback.
            RaiseEvent OnDataSent(handler, data)
        End Sub

        Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
            ' Retrieve the socket from the state object.
            Dim handler As Socket = CType(ar.AsyncState, Socket)

            ' Complete sending the data to the remote device.
            Dim bytesSent As Integer = handler.EndSend(ar)
            handler.Close()
            RaiseEvent OnClientDisconnected(handler, EventArgs.Empty)
        End Sub

    End Class
    Public Class AsynchronousClient
        Public Shared Event OnConnected(ByVal sender As Socket, ByVal e As EventArgs)
        Public Shared Event OnDataReceived(ByVal sender As Socket, ByVal data As String)
        Public Shared Event OnDisconnected(ByVal sender As Socket, ByVal e As EventArgs)
        Public Shared Event OnDataSent(ByVal sender As Socket, ByVal data As String)

        ''' <summary>
        ''' Used only until Connect overwrites it with its argument.
        ''' </summary>
        Private Shared m_port As Integer = 11000
        Private Shared m_client As Socket = Nothing


        Private Shared connectDone As New ManualResetEvent(False)
        Private Shared sendDone As New ManualResetEvent(False)
        Private Shared receiveDone As New ManualResetEvent(False)

        ''' <summary>
        ''' Blocks the caller until ConnectCallback sets connectDone.
        ''' </summary>
        Public Shared Sub Connect(ByVal port As Integer)
            m_port = port

            ' Establish the remote endpoint for the socket.
            Dim remoteEP As New IPEndPoint(IPAddress.Loopback, m_port)

            ' Create a TCP/IP  socket.
            m_client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' Connect to the remote endpoint.
            connectDone.Reset()
            m_client.BeginConnect(remoteEP, New AsyncCallback(AddressOf ConnectCallback), m_client)
            connectDone.WaitOne()
        End Sub

        Public Shared Sub Disconnect()
            If m_client IsNot Nothing Then
                If m_client.Connected Then
                    m_client.Shutdown(SocketShutdown.Both)
                End If
                m_client.Close()
            End If

            ' Raised even when there was no open connection, in which case sender may be Nothing.
            RaiseEvent OnDisconnected(m_client, EventArgs.Empty)
        End Sub

        Private Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
            ' Retrieve the socket from the state object.
            Dim client As Socket = CType(ar.AsyncState, Socket)

            ' Complete the connection.
            Try
                client.EndConnect(ar)
            Catch ex As SocketException
                Return
            Finally
                connectDone.[Set]()
            End Try

            ' Handlers run after connectDone is set, so Connect may already have returned.
            RaiseEvent OnConnected(client, EventArgs.Empty)
        End Sub

        Private Shared Sub Receive(ByVal client As Socket)
            ' Create the state object.
            Dim state As New StateObject()
            state.workSocket = client

            ' Begin receiving the data from the remote device.
            client.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReceiveCallback), state)
        End Sub

        Private Shared Sub ReceiveCallback(ByVal ar As IAsyncResult)
            ' Retrieve the state object and the client socket 
            ' from the asynchronous state object.
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim client As Socket = state.workSocket

            ' Read data from the remote device. Disconnect closes the socket under a pending read.
            Dim bytesRead As Integer
            Try
                bytesRead = client.EndReceive(ar)
            Catch ex As SocketException
                bytesRead = 0
            Catch ex As ObjectDisposedException
                bytesRead = 0
            End Try

            ' Keeps reading until the server closes the connection, so the whole reply is raised
            ' at once.
            If bytesRead > 0 Then
                ' There might be more data, so store the data received so far.
                state.AppendReceived(bytesRead)

                ' Get the rest of the data.
                client.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReceiveCallback), state)
            Else
                ' All the data has arrived; put it in response.

                If state.sb.Length > 1 Then
                    ' Replies of zero or one character are not raised.
                    RaiseEvent OnDataReceived(client, state.sb.ToString())
                End If
                ' Signal that all bytes have been received.
                receiveDone.[Set]()
            End If
        End Sub

        ''' <summary>
        ''' Appends the server's end marker: "hi" becomes "hi&lt;EOF&gt;", 7 bytes in UTF-8.
        ''' Requires Connect to have created m_client first.
        ''' </summary>
        Public Shared Sub Send(ByVal data As String)
            ' Convert the string data to byte data using UTF-8 encoding.
            data += "<EOF>"
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(data)

            ' Begin sending the data to the remote device.
            m_client.BeginSend(byteData, 0, byteData.Length, 0, New AsyncCallback(AddressOf SendCallback), m_client)
            ' Handlers receive the text with the marker already appended.
            RaiseEvent OnDataSent(m_client, data)
        End Sub

        Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
            ' Retrieve the socket from the state object.
            Dim client As Socket = CType(ar.AsyncState, Socket)

            ' Complete sending the data to the remote device.
            Dim bytesSent As Integer = client.EndSend(ar)

            ' Signal that all bytes have been sent.
            sendDone.[Set]()

            ' Read the server's reply.
            Receive(client)
        End Sub

    End Class
End Class
End Namespace
