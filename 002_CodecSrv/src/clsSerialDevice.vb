Option Explicit On
Option Strict On

Imports CodecSrv.modData.enumCodecs

''' <summary>
''' Wraps a clsRS232 port. Incoming text is buffered and split into per-codec DataElement entries in
''' collDataReceived, and evntDataReceived reports which codec IDs got data. Callers then read
''' strBuffer for each ID to collect that codec's data.
''' </summary>
Public Class clsSerialDevice
    Implements ICommunicator

    Public Event evntDataReceived(ByVal collDataReceived As Collection) Implements ICommunicator.evntDataReceived

    Private WithEvents SerialDevice As New clsRS232
    ''' <summary>
    ''' Holds received text that has not yet ended in a delimiter; it is kept between comm events
    ''' until the rest of the message arrives.
    ''' </summary>
    Private strReceivedData As String
    Private intIndex As Integer
    Private Commdata As clsConnection
    ''' <summary>
    ''' Holds at most one DataElement per codec ID in each branch of AnalyzeBuffer, with strData
    ''' growing until strBuffer drains it.
    ''' </summary>
    Private collDataReceived As New Collection
    Private DataElHolder As DataElement

    ' --- This routine sets the properties of the RS-232 device
    Friend Sub New(ByVal ConnectInfo As clsConnection)
        ' Must be assigned before SetSerialPort, which reads the port, settings and receive flag
        ' from it.
        Commdata = ConnectInfo
        SetSerialPort()
    End Sub

    Private Sub SerialDevice_OnComm(ByVal intEvent As Integer) Handles SerialDevice.commEvent

        ' Only event code 2 is acted on; every other code is ignored.
        Select Case intEvent
            Case 2
                strReceivedData = strReceivedData & SerialDevice.Input
                AnalyzeBuffer()
        End Select

    End Sub

    ' --- Error handler used to catch communication problems
    Private Sub SerialDevice_OnErr(ByVal strMessage As String) Handles SerialDevice.commError

    End Sub

    ' --- This routine sets the communication settings for the RS-232 connection
    Private Sub SetSerialPort()

        With SerialDevice
            .CommPort = Commdata.intPort
            .Settings = Commdata.strSettings
            .SetReceiveEventChar = Commdata.RecieveFlag
        End With

    End Sub

    ''' <summary>
    ''' Setting this replaces Commdata and hands its port, settings and event character to the
    ''' port, which uses them when it next opens.
    ''' </summary>
    Friend Property CommSettings() As clsConnection
        Get
            Return Commdata
        End Get
        Set(ByVal Value As clsConnection)
            Commdata = Value
            SetSerialPort()
        End Set

    End Property

    Public Property InstanceIndex() As Integer Implements ICommunicator.InstanceIndex
        Get
            Return intIndex
        End Get
        Set(ByVal Value As Integer)
            intIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading is destructive: the codec's pieces are joined in collection order and then removed,
    ''' so a second read returns nothing new. The parameter hides the intIndex field.
    ''' </summary>
    Public ReadOnly Property strBuffer(ByVal intIndex As Integer) As String Implements ICommunicator.Item
        Get
            Dim DataElHolder As DataElement
            Dim intIdx As Integer
            Dim strReturn As String

            On Error GoTo lErrors

            If collDataReceived.Count > 0 Then
                ' --- This for-next checks if there is outstanding data that should be sent to a codec
                For Each DataElHolder In collDataReceived
                    If DataElHolder.CodecID = intIndex Then
                        strReturn = strReturn & DataElHolder.strData
                    End If
                Next

                ' --- This for-next will clear out any data for this particular codec now that we are returning it
                For intIdx = collDataReceived.Count To 1 Step -1
                    DataElHolder = CType(collDataReceived.Item(intIdx), DataElement)
                    If DataElHolder.CodecID = intIndex Then
                        collDataReceived.Remove(intIdx)
                    End If
                Next intIdx
            End If

            strBuffer = strReturn

            Exit Property

lErrors:
            ' On any error, an empty collection is raised and the property returns Nothing.
            RaiseEvent evntDataReceived(New Collection())

        End Get
    End Property

    ' --- Public routine for sending data directly to the serial device
    Friend Sub SendData(ByVal strData As String) Implements ICommunicator.SendData
        Try
            ' Data is written only while the port is open; otherwise, or if the write throws, it
            ' is silently dropped.
            If SerialDevice.PortOpen = True Then
                Try
                    SerialDevice.OutPut = strData
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try

    End Sub

    ' --- Public routine for opening the serial port
    Friend Sub Connect() Implements ICommunicator.Connect

        Try
            If Not SerialDevice.PortOpen Then
                SerialDevice.PortOpen = True
            End If
        Catch ex As Exception
            ' Opening failures are reported only through this message box; the port stays closed.
            MsgBox("Error Opening Serial Port! - " & ex.Message)
        End Try

    End Sub

    ' --- Public routine for closing the serial port
    Friend Sub Disconnect() Implements ICommunicator.Disconnect
        Try
            If SerialDevice.PortOpen = True Then
                SerialDevice.PortOpen = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' --- This routine is used to handle any codec information that is being fed back to the codecserver
    Friend Sub AnalyzeBuffer() Implements ICommunicator.AnalyzeReceivedData
        Dim blnIsTerminated As Boolean
        Dim strSplitTerm As String
        Dim strSplitLeft As String
        Dim strRemainder As String
        Dim collReturn As New Collection
        Dim intLocalCodecID As Integer       ' --- This is the instance of a particular codec that communicated

        Dim intDivider As Long
        Dim intCntr2 As Integer
        Dim intLength As Long
        Dim intCntr As Integer
        Dim blnElExists As Boolean
        Dim strPieces() As String
        Dim strData As String
        Dim strItem As String


        ' Chainable lines carry several codecs, so replies are split and routed by codec ID;
        ' otherwise everything is filed under codec 0.
        If Commdata.boolIsChainable = True Then
            Select Case Commdata.CodecType
                Case enmelMilano
                    strSplitTerm = Chr(2)
                    strSplitLeft = Chr(3)
                    intDivider = 4
                    intLocalCodecID = 1
                    strData = strReceivedData
                    blnIsTerminated = False
                    ' A buffer ending in Chr(3) is fully delimited. For example, "A"+Chr(3)+"B"
                    ' splits to {"A","B"}, is not terminated, keeps "B" as remainder and processes
                    ' index 0 only. "A"+Chr(3) splits to {"A",""} and processes both, the empty
                    ' piece being skipped below.
                    If Right(strReceivedData, Len(strSplitLeft)) = strSplitLeft Then
                        blnIsTerminated = True
                    End If

                    strPieces = Split(strReceivedData, strSplitLeft, -1, CompareMethod.Text)

                    If Not blnIsTerminated Then
                        strRemainder = strPieces(strPieces.Length - 1)
                        intLength = strPieces.Length - 2
                    Else
                        intLength = strPieces.Length - 1
                        strRemainder = ""
                    End If

                    For intCntr = 0 To CInt(intLength)
                        strItem = strPieces(intCntr)
                        ' Pieces of four or fewer characters are dropped. A piece starting with
                        ' Chr(9) sets the codec ID from its fourth character. Other pieces reuse
                        ' the last ID seen in this call, starting at 1.
                        If Len(strItem) > intDivider Then
                            If Left(strItem, 1) = Chr(9) Then
                                intLocalCodecID = CInt(Mid(strItem, 4, 1))
                            End If
                            blnElExists = False
                            For intCntr2 = 1 To collDataReceived.Count
                                DataElHolder = CType(collDataReceived(intCntr2), DataElement)
                                If DataElHolder.CodecID = intLocalCodecID Then
                                    blnElExists = True
                                    ' The delimiter removed by Split is put back, so the stored
                                    ' data keeps its message boundaries.
                                    DataElHolder.strData = DataElHolder.strData & strItem & strSplitLeft
                                    ReplaceCollElement(collDataReceived, DataElHolder, intCntr2)
                                    Exit For
                                End If
                            Next
                            If Not blnElExists Then
                                DataElHolder.CodecID = intLocalCodecID
                                DataElHolder.strData = strItem & strSplitLeft
                                collDataReceived.Add(DataElHolder)
                            End If
                            ' An ID is added once per piece, so the raised collection can list the
                            ' same codec several times.
                            collReturn.Add(intLocalCodecID)
                        End If


                    Next intCntr

                ' These types parse nothing; strRemainder stays unset, so the buffered input is
                ' discarded below.
                Case enmelUnknown

                Case enmelZephyrClassic

                Case enmelZephyrXStream

            End Select

            strReceivedData = strRemainder

            ' Caps the pending text: past 8000 characters, only the last 1000 are kept.
            If Len(strReceivedData) > 8000 Then
                strReceivedData = strReceivedData.Substring(Len(strReceivedData) - 1000)
            End If

            RaiseEvent evntDataReceived(collReturn)
        Else
            ' Keeps a single element: the first one is taken, the collection is reset, and the new
            ' text is appended to it.
            If collDataReceived.Count > 0 Then
                DataElHolder = CType(collDataReceived.Item(1), DataElement)
                collDataReceived = New Collection
                DataElHolder.strData = DataElHolder.strData & strReceivedData
            Else
                DataElHolder.CodecID = 0
                DataElHolder.strData = strReceivedData
            End If
            strReceivedData = ""
            ' Uses the same 8000/1000 cap as the chainable branch, here on the stored data.
            If Len(DataElHolder.strData) > 8000 Then
                DataElHolder.strData = DataElHolder.strData.Substring(Len(DataElHolder.strData) - 1000)
            End If
            collDataReceived.Add(DataElHolder)
            ' Always reports codec 0, even if strReceivedData was empty.
            collReturn.Add(0)
            RaiseEvent evntDataReceived(collReturn)

        End If
    End Sub

End Class
