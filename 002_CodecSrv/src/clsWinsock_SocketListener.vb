Option Explicit On 

Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


Friend Class clsWinsock_StateObject
    ' Class to represent the state object for an asynchronous client.
    Friend workSocket As Socket = Nothing
    ' Size of receive buffer.
    Friend Const BufferSize As Integer = 1024
    ' Receive buffer.
    Friend buffer(BufferSize) As Byte
    ' Received data string.
    Friend sb As New StringBuilder
End Class

Friend Class clsWinsock_SocketListener
    Friend Event evntErrCatch(ByVal e As Exception)
    Friend Event evntListenerRecData(ByVal strData As String, ByRef sockHandler As Net.Sockets.Socket)

    Friend data As String = Nothing

    Friend boolCancel As Boolean
    ' Thread signal.
    Friend allDone As ManualResetEvent = New ManualResetEvent(False)

    Dim ipHostInfo As IPHostEntry
    Dim ipAddress As IPAddress
    Dim LocalEndPoint As IPEndPoint
    Dim sockListener As Socket

    Public Sub New()
        Try
            boolCancel = False
            ' Only the first address the host name resolves to is kept. StartListening binds to
            ' that single address.
            ipHostInfo = Dns.Resolve(Dns.GetHostName())
            ipAddress = ipHostInfo.AddressList(0)
        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try

    End Sub

    Friend Sub ExistenceLoop()
        Try
            ' Each accepted connection wakes the loop once. It only ends when boolCancel is
            ' already True at the check after waking.
            While boolCancel = False
                ' Reset the event the main thread uses. 
                allDone.Reset()
                ' Wait until a connection is made before continuing 
                allDone.WaitOne()
            End While

        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try

    End Sub

    Friend Sub Socket_Close()
        Try
            sockListener.Close()
        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the next asynchronous accept so the listener keeps taking clients after each one.
    ''' </summary>
    Friend Sub ContinueListening()
        Try
            sockListener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), sockListener)
        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    Friend Sub StartListening(ByVal intPort As Integer, ByVal intConnections As Integer)
        Try
            ' Bind the socket to the local endpoint and listen for incoming connections.
            LocalEndPoint = New IPEndPoint(ipAddress, intPort)
            sockListener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            sockListener.Bind(LocalEndPoint)
            ' intConnections is the backlog of pending connections, not a limit on clients served.
            sockListener.Listen(intConnections)
            ' Only the first accept is posted here. Later accepts come from AcceptCallback through
            ' ContinueListening.
            sockListener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), sockListener)

        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try

    End Sub

    Friend Sub AcceptCallback(ByVal ar As IAsyncResult)
        Try
            ' Get the socket that handles the client request.
            If boolCancel = True Then
                Exit Sub
            End If
            ' The next accept is posted before this connection is handled, so other clients can
            ' connect meanwhile.
            ContinueListening()

            ' Wakes ExistenceLoop, which then resets the event and waits again.
            allDone.Set()

            Dim listener As Socket = CType(ar.AsyncState, Socket)
            Dim workSocket As Socket = listener.EndAccept(ar)

            ' Create the state object.
            Dim state As New clsWinsock_StateObject
            state.workSocket = workSocket
            ' Each connection gets its own state object and buffer. It reads up to 1024 bytes into
            ' that buffer.
            workSocket.BeginReceive(state.buffer, 0, clsWinsock_StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)

        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    Friend Sub ReadCallback(ByVal ar As IAsyncResult)
        Try

            Dim content As String = String.Empty
            Dim workSocket As Socket
            ' Retrieve the state object and the handler socket
            ' from the asynchronous state object.
            Dim state As clsWinsock_StateObject = CType(ar.AsyncState, clsWinsock_StateObject)
            workSocket = state.workSocket

            ' Read data from the client socket. 
            Dim bytesRead As Integer = workSocket.EndReceive(ar)

            ' Zero bytes means the client closed without sending; no event is raised and the socket
            ' is closed.
            If bytesRead > 0 Then
                ' Store the data received so far.
                state.sb.Append(Encoding.ASCII.GetString(state.buffer, 0, bytesRead))

                content = state.sb.ToString()

                ' No further receive is posted, so the event carries only what arrived in this
                ' single read.
                RaiseEvent evntListenerRecData(content, workSocket)
            Else
                workSocket.Close()
            End If

        Catch e As Exception
            ' Every failure in this class goes out through evntErrCatch, which clsWinsock forwards
            ' as evntError.
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    ''' <summary>
    ''' ASCII encoding sends each character outside the ASCII range as '?'.
    ''' </summary>
    Friend Sub Send(ByVal sockHandler As Socket, ByVal data As String)
        Try
            ' Convert the string data to byte data using ASCII encoding.
            Dim byteData() As Byte = System.Text.Encoding.ASCII.GetBytes(data)


            ' Begin sending the data to the remote device.
            sockHandler.BeginSend(byteData, 0, byteData.Length, 0, New AsyncCallback(AddressOf SendCallback), sockHandler)
        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    Friend Sub Send(ByVal sockHandler As Socket, ByVal data() As Byte)
        Try
            ' Begin sending the data to the remote device.
            sockHandler.BeginSend(data, 0, data.Length, 0, New AsyncCallback(AddressOf SendCallback), sockHandler)
        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the send finishes. It shuts down both directions and closes the socket, so a later
    ''' Send on the same socket fails and is reported through evntErrCatch.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            ' Retrieve the socket from the state object.
            Dim handler As Socket = CType(ar.AsyncState, Socket)

            ' Close the connection to the remote device.
            handler.Shutdown(SocketShutdown.Both)
            handler.Close()

        Catch e As Exception
            RaiseEvent evntErrCatch(e)
        End Try
    End Sub


End Class
