Friend Class clsZGeneric
    Implements ICodec

    'Mediator Design Pattern

    Friend strCodecName As String
    ''' <summary>
    ''' Status record handed out through StatCodec. Destroy replaces it with a fresh instance, so a
    ''' caller still holding the old reference keeps stale data.
    ''' </summary>
    Friend CodecStatus As New clsCodecStat

    Friend ConnectionInfo As clsConnection
    Friend intConnInstance As Long
    Friend CommObject As ICommunicator                  'Allows me to get a copy of the Comm data
    ''' <summary>
    ''' NewDataReceived compares this against the chain indexes reported with new data. It decides
    ''' whether incoming data is analyzed by this codec.
    ''' </summary>
    Friend intChainInstance As Integer                  'Which codec am I in the chain
    ''' <summary>
    ''' IncreaseStatCount adds to this count and resets it to 0 when it passes StatTime.
    ''' </summary>
    Friend lngStatCount As Long
    ''' <summary>
    ''' Stays 1000 if Initialize finds no codec type matching the connection's CodecType.
    ''' </summary>
    Friend StatTime As Long = 1000
    Private strWebPageName As String

    Friend collPendingAutodialEdits As New Collection

    Friend collPendCommands As New Collection


    ''' <summary>
    ''' The status and both pending collections are replaced and the data handler detached before
    ''' Disconnect runs, so they are already cleared even if Disconnect throws.
    ''' </summary>
    Friend Overridable Sub Destroy() Implements ICodec.Destroy
        CodecStatus = New clsCodecStat
        collPendingAutodialEdits = New Collection
        collPendCommands = New Collection
        RemoveHandler CommObject.evntDataReceived, AddressOf Me.NewDataReceived

        CommObject.Disconnect()
    End Sub

    Friend Sub Initialize(ByVal ConnInfo As clsConnection, ByVal intChainID As Integer) Implements ICodec.Initialize
        ' Has two elements (indexes 0 and 1). It becomes the autodial name list of the status when
        ' a codec type matches.
        Dim ArrayAutodialnames(1) As String

        ConnectionInfo = ConnInfo
        ' The handler and Connect below use CommObject directly, so it must refer to a
        ' communicator once this call returns.
        intConnInstance = modData.AddCheckConnection(ConnectionInfo, CommObject)
        If intConnInstance = 0 Then
        End If

        intChainInstance = intChainID
        ' Attached before Connect so data that arrives as soon as the connection opens still
        ' reaches NewDataReceived.
        AddHandler CommObject.evntDataReceived, AddressOf Me.NewDataReceived

        'set the name of the codec
        For Each ctName As clsCodecType In modData.collCodecTypes
            ' The first codec type whose lngCodecType matches is used. With no match, the status
            ' keeps its defaults, StatTime keeps its current value and the web page name stays
            ' Nothing.
            If ctName.lngCodecType = ConnInfo.CodecType Then
                'set the basic items
                CodecStatus.enmCodecType = ConnInfo.CodecType
                CodecStatus.intNumLines = ctName.intLines
                ' CShort throws an OverflowException for a chain index outside the Short range.
                CodecStatus.intSharingIndex = CShort(intChainInstance)
                CodecStatus.arrayCodecAutodialNames = ArrayAutodialnames
                StatTime = modData.GenerateStatTime(ctName.lngStatCountTime)
                Me.strWebPageName = ctName.strWebPageName

                ' Line objects are created from index 1 up to intNumLines. A type with zero lines
                ' creates none.
                For i As Integer = 1 To CodecStatus.intNumLines
                    CodecStatus.arrayLines(i) = New clsLine
                Next i

                Exit For
            End If
        Next


        CommObject.Connect()

        ' Runs last, so overrides already see the connection, chain index, line objects and
        ' StatTime.
        CodecSpecificInit()

    End Sub

    Friend Property collPendingCommands() As Collection Implements ICodec.collPendingCommands
        Get
            ' Returns the same collection object, not a copy. The setter swaps in the caller's
            ' collection.
            Return collPendCommands
        End Get
        Set(ByVal Value As Collection)
            collPendCommands = Value
        End Set
    End Property

    Friend ReadOnly Property WebPageName() As String Implements ICodec.WebPageName
        Get
            WebPageName = strWebPageName
        End Get
    End Property

    Friend ReadOnly Property StatCodec() As clsCodecStat Implements ICodec.StatCodec
        Get
            StatCodec = CodecStatus
        End Get
    End Property

    Friend Property Name() As String Implements ICodec.Name
        Get
            Name = strCodecName
        End Get
        Set(ByVal Value As String)
            strCodecName = Value
        End Set
    End Property

    Friend Property ChainIndex() As Integer Implements ICodec.ChainIndex
        Get
            ChainIndex = intChainInstance
        End Get
        Set(ByVal Value As Integer)
            intChainInstance = Value
        End Set
    End Property

    Friend Property collPendingEditAutodials() As Collection
        Get
            collPendingEditAutodials = collPendingAutodialEdits
        End Get
        Set(ByVal Value As Collection)
            collPendingAutodialEdits = Value
        End Set
    End Property

    'Looking for a call from the inner codec to continue here
    Private Sub NewDataReceived(ByVal collIndexes As Collection)
        Dim lngCStat As Long        'Current chain index looped thru

        If collIndexes.Count > 0 Then
            ' The collection lists the chain positions that have new data on a communicator that
            ' may be shared. If this codec's index appears twice, AnalyzeCodecSerialData runs
            ' twice.
            For Each lngCStat In collIndexes
                If lngCStat = intChainInstance Then
                    AnalyzeCodecSerialData()
                End If
            Next
        End If

    End Sub     'NewDataReceived

    Friend Property SetStatTime() As Long
        Get
            SetStatTime = StatTime
        End Get
        Set(ByVal Value As Long)
            StatTime = Value
        End Set
    End Property


    ''' <summary>
    ''' The threshold test is strictly greater, and any excess is dropped on reset. With StatTime
    ''' 1000 and steps of 300, the count goes 300, 600, 900, then 1200, which resets it to 0 and
    ''' fires StatOccurred once. A count of exactly 1000 would not fire.
    ''' </summary>
    Friend Sub IncreaseStatCount(ByVal intAmount As Integer) Implements ICodec.IncreaseStatCount
        lngStatCount = lngStatCount + intAmount
        If lngStatCount > StatTime Then
            lngStatCount = 0
            StatOccurred()
        End If

    End Sub

#Region "Virtual methods"

#Region "Vitals"
    ''' <summary>
    ''' The base does nothing. It is called from IncreaseStatCount each time the count passes
    ''' StatTime.
    ''' </summary>
    Friend Overridable Sub StatOccurred()
        'used for polling type devices.
    End Sub


    ''' <summary>
    ''' The base does nothing. It is called from NewDataReceived when this codec's chain index is
    ''' among the reported ones.
    ''' </summary>
    Friend Overridable Sub AnalyzeCodecSerialData()
        ' Response to the incoming data
    End Sub

    Friend Overridable Sub CodecSpecificInit()
        'Called from the initialize.  Use this to do codecspecific items
    End Sub
#End Region

#Region "Connections with socket"

    Friend Overridable Sub ActivateAutoDial(ByVal lngIndex As Long, Optional ByVal strIPAddress As String = "0.0.0.0") Implements ICodec.ActivateAutoDial

    End Sub

    Friend Overridable Sub DisconnectLines(ByVal intLineNum As Integer) Implements ICodec.DisconnectLines
        'You only want to disconnect one line at the time.
    End Sub

    Friend Overridable Sub ChangeSettings(ByVal strData As String, ByVal strType As String, ByVal strCallingIP As String) Implements ICodec.ChangeSettings

    End Sub


    'All the functions below should expose the entire codec's features

    Friend Overridable Sub DialLine(ByVal strData As String) Implements ICodec.DialLine
    End Sub

    Friend Overridable Sub PullAutoDialInfo(ByVal strData As String, ByVal RequestIP As String) Implements ICodec.PullAutoDialInfo

    End Sub

    Friend Overridable Sub GetPendingAutoDialEdit(ByVal strData As String, ByVal RequestIP As String, ByRef strPageData As String) Implements ICodec.GetPendingAutoDialEdit

    End Sub

    Friend Overridable Sub StoreCodecAutoDial(ByVal strParam As String) Implements ICodec.StoreCodecAutoDial

    End Sub

    ''' <summary>
    ''' The base assigns no value, so it returns Nothing.
    ''' </summary>
    Friend Overridable Function GetAnnouncements(ByVal strIPAddress As Object) As String Implements ICodec.GetAnnouncements

    End Function

    Friend Overridable Sub FillServerAutoDialData(ByVal strData As String, ByRef strPageData As String) Implements ICodec.FillServerAutoDialData

    End Sub

    Friend Overridable Sub StoreServerAutoDial(ByVal strParam As String) Implements ICodec.StoreServerAutoDial

    End Sub

    Friend Overridable Sub RemoveServerAutodial(ByVal strParam As String) Implements ICodec.RemoveServerAutodial

    End Sub

    Friend Overridable Sub DialServerAutodial(ByVal strParam As String) Implements ICodec.DialServerAutodial

    End Sub

    Friend Overridable Sub SetAnnouncement(ByVal strIPAddress As Object, ByVal strAnnouncement As Object) Implements ICodec.SetAnnouncement

    End Sub

#End Region

#End Region

End Class
