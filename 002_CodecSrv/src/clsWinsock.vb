Friend Class clsWinsock
    ''' <summary>
    ''' Carries the length of the buffered text and the client socket the reply must be sent on.
    ''' </summary>
    Friend Event evntDataReceived(ByVal lngByteCount As Long, ByRef sockHandler As Net.Sockets.Socket)
    Friend Event evntError(ByVal e As Exception)
    Friend Event evntClose()


    ''' <summary>
    ''' Holds the text that NewDataReceived got on this thread, the socket callback's own, so the
    ''' handler's GetData there returns its own request while another callback runs.
    ''' </summary>
    <ThreadStatic()> Private Shared strDataBuffer As String
    Private ListeningSocket As thrdWinsock


#Region "Properties and Functions"

    ''' <summary>
    ''' Listen uses port 80 and a backlog of 100 unless LocalPort and AllowedConnections are set
    ''' before it is called.
    ''' </summary>
    Private intLocalPort As Integer = 80
    Private intConnectionsAllowed As Integer = 100
    ' Variables and function to handle the data

    Friend Property LocalPort() As Integer
        Get
            LocalPort = intLocalPort
        End Get
        Set(ByVal Value As Integer)
            intLocalPort = Value
        End Set
    End Property

    Friend Property AllowedConnections() As Integer
        Get
            AllowedConnections = intConnectionsAllowed
        End Get
        Set(ByVal Value As Integer)
            intConnectionsAllowed = Value
        End Set
    End Property


    Public Enum enmWinsockStates As Integer
        Closed
        Open
        Connecting
    End Enum

    Friend Property State() As enmWinsockStates
        Get
        End Get
        Set(ByVal Value As enmWinsockStates)

        End Set
    End Property


    Friend Sub Connect()
        'not to be used. but left in for compatibility
    End Sub

    ''' <summary>
    ''' The wait thread starts first. Both handlers are attached before StartListening, so events
    ''' from the first request reach this class.
    ''' </summary>
    Friend Sub Listen()
        ListeningSocket = New thrdWinsock
        ListeningSocket.SpinUp()
        AddHandler ListeningSocket.varWinsock.evntListenerRecData, AddressOf Me.NewDataReceived
        AddHandler ListeningSocket.varWinsock.evntErrCatch, AddressOf Me.WinsErrCatch
        ListeningSocket.varWinsock.StartListening(intLocalPort, intConnectionsAllowed)
    End Sub

    ''' <summary>
    ''' Hands out the buffered text and then clears it, so a second call before new data returns an
    ''' empty string.
    ''' </summary>
    Friend Sub GetData(ByRef strData As Object)
        strData = strDataBuffer
        strDataBuffer = ""
    End Sub

    ''' <summary>
    ''' The listener shuts down and closes the client socket once a send completes, so each request
    ''' gets exactly one reply.
    ''' </summary>
    Friend Sub SendData(ByVal strData As String, ByRef sockHandler As Net.Sockets.Socket)
        ListeningSocket.varWinsock.Send(sockHandler, strData)
    End Sub

    Friend Sub SendData(ByVal binaryData As Byte(), ByRef sockHandler As Net.Sockets.Socket)
        ListeningSocket.varWinsock.Send(sockHandler, binaryData)
    End Sub

    ''' <summary>
    ''' Closes the listening socket, then SpinDown stops and joins the wait thread. evntClose is
    ''' raised only after that thread has ended.
    ''' </summary>
    Friend Sub Close()
        ListeningSocket.varWinsock.Socket_Close()
        ListeningSocket.SpinDown()
        RaiseEvent evntClose()
    End Sub

    ''' <summary>
    ''' Called from a socket callback, so evntDataReceived handlers run on that callback thread.
    ''' </summary>
    Friend Sub NewDataReceived(ByVal strData As String, ByRef sockHandler As Net.Sockets.Socket)
        strDataBuffer = strData
        RaiseEvent evntDataReceived(Len(strDataBuffer), sockHandler)
    End Sub

    Friend Sub WinsErrCatch(ByVal e As Exception)
        RaiseEvent evntError(e)
    End Sub

    Public Sub New()
    End Sub


#End Region

End Class

Friend Class thrdWinsock

    Private _thread As Threading.Thread
    Friend varWinsock As New clsWinsock_SocketListener

    Private Sub Start()
        ' Runs on the named thread. It only waits on allDone, because accepting and reading happen
        ' in socket callbacks.
        varWinsock.ExistenceLoop()
    End Sub

    Friend Sub SpinUp()
        Dim ts As New Threading.ThreadStart(AddressOf Start)

        _thread = New Threading.Thread(ts)
        _thread.Name = "WinsockThread"
        _thread.Start()
    End Sub

    Friend Sub SpinDown()
        ' The cancel flag is set before signalling, so the woken loop sees it and exits. Join then
        ' blocks until it has.
        varWinsock.boolCancel = True
        varWinsock.allDone.Set()
        _thread.Join()
        _thread = Nothing
    End Sub


End Class 'thrdWinsock
