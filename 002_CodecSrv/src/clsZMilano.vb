Option Strict Off
Option Explicit On
''' <summary>
''' Drives one Milano codec on the serial chain. Every frame it sends is STX (ChrW(2)), a
''' three-digit chain number, a three-digit command code, a three-digit payload length and the
''' payload, closed by ETX (ChrW(3)). Replies come back in the same shape and end with ChrW(6) (ACK)
''' when accepted. For most settings an even code reads the value and is cycled by the status poll.
''' The following odd code writes the value, and its acknowledgement becomes a message for the web
''' client that asked for the change.
''' </summary>
Friend Class clsZMilano
    Inherits clsZGeneric

    ''' <summary>
    ''' Holds the System form values parsed in ChangeSettings. The str fields keep the text written
    ''' back into CodecStatus after a change; the comp fields and CompEmbed keep the digits that go
    ''' into the command payload. Every member is Object, so a form key that is absent leaves its
    ''' member as Nothing.
    ''' </summary>
    Private Structure structSystemSettings
        Dim strEmbedChannel, strEmbedContacts, strEmbedTimeCode, strEmbedRemoteStatIn, strEmbedAuxData, strEmbedRemoteStat, CompEmbed As Object
        Dim strDialTimeout, compRemoteStatIn, strAutoSetup, compAutoSetup, strImuxMode, compImuxMode, strSendCalling, compSendCalling, strRedialRedial, compRedialRedial, compRedialValue As Object
    End Structure

    ''' <summary>
    ''' Holds the Audio form values parsed in ChangeSettings. Each Integer is the digit sent to the
    ''' codec, and its str twin is the text stored in CodecStatus afterwards. Text that matches no
    ''' option leaves the Integer at 0.
    ''' </summary>
    Private Structure structAudioSettings
        Dim CompAlg As Integer
        Dim strCompAlg As String
        Dim AudioMode As Integer
        Dim strAudioMode As String
        Dim Loopback As Integer
        Dim strLoopback As String
        Dim Autosync As Integer
        Dim strAutoSync As String
    End Structure

    ''' <summary>
    ''' Holds the Network form values. Mode, CLSpeed and DLSpeed are the digits sent, and the str
    ''' twins keep the submitted text. arraySpids and arrayLineNum are resized to 0..9 in
    ''' ChangeSettings and filled at indexes 1 to 8 from keys such as "spid03" or "ldn03".
    ''' </summary>
    Private Structure structNetSettings
        Dim Mode As Integer
        Dim strMode As String
        Dim CLSpeed As Integer
        Dim strCLSpeed As String
        Dim DLSpeed As Integer
        Dim strDLSpeed As String
        Dim arraySpids() As String
        Dim arrayLineNum() As String
    End Structure

    ''' <summary>
    ''' One queue of result messages per client address. DateTime is set when the entry is created
    ''' and refreshed by CheckResponseAnnouncements. The purge timer drops the whole entry, with
    ''' every message in it, once it is more than 10 seconds old.
    ''' </summary>
    Private Structure structPendAnnouncements
        Dim collAnnouncement As Collection
        Dim SendToIP As String
        Dim Count As Integer
        Dim DateTime As Date
    End Structure

    ''' <summary>
    ''' Fires every 10 seconds once CodecSpecificInit enables it. Its handler purges pending
    ''' commands and announcement queues older than 10 seconds, so an entry lives between about 10
    ''' and 20 seconds depending on where it falls in the tick.
    ''' </summary>
    Private WithEvents timPendingCommandsClear As System.Timers.Timer = New System.Timers.Timer

    ''' <summary>
    ''' Returns the object to an idle state. Status and every queue are replaced with empty ones and
    ''' the serial link is closed. Both timers are stopped so that no later tick sends data or walks
    ''' the discarded collections.
    ''' </summary>
    Friend Overrides Sub Destroy()
        CodecStatus = New clsCodecStat
        collPendingAutodialEdits = New Collection
        collPendCommands = New Collection
        CommObject.Disconnect()
        collStatLoops = New Collection
        collTimedCommands = New Collection
        timPendingCommandsClear.Stop()
        timTimedCommands.Stop()

        timPendingCommandsClear.Enabled = False
        timTimedCommands.Enabled = False
    End Sub

    ''' <summary>
    ''' Purges stale bookkeeping: commands whose acknowledgement never came and announcements no
    ''' client collected are dropped after 10 seconds. Both loops run from the last index down to 1,
    ''' so removing an item does not shift the items still to be visited.
    ''' </summary>
    Friend Sub timPendingCommandsClear_tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timPendingCommandsClear.Elapsed
        Dim i As Integer
        Dim holder As structPendAnnouncements
        For i = collPendingCommands.Count To 1 Step -1
            Dim tempPendCommand As structPendCommands
            tempPendCommand = collPendCommands.Item(i)
            If DateDiff(DateInterval.Second, tempPendCommand.DateTime, Now) > 10 Then
                collPendCommands.Remove(i)
            End If
        Next
        For i = collPendingAnnouncements.Count To 1 Step -1
            holder = collPendingAnnouncements.Item(i)
            If DateDiff(DateInterval.Second, holder.DateTime, Now) > 10 Then
                collPendingAnnouncements.Remove(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Frame markers, set in CodecSpecificInit. Both start markers are STX, and every outgoing
    ''' frame is closed with strCommandSendEnd (ETX).
    ''' </summary>
    Dim strCommandStart As String
    Dim strCommandEnd As String
    Dim strCommandSendStart As String
    Dim strCommandSendEnd As String
    ''' <summary>
    ''' Three-digit chain address placed after STX in every outgoing frame. CodecSpecificInit builds
    ''' it from intChainInstance.
    ''' </summary>
    Dim strChainNumber As String
    ''' <summary>
    ''' Read codes that StatOccurred cycles through between status polls. intStatLoopCount is the
    ''' 1-based position of the last code sent, and it is 0 before the first.
    ''' </summary>
    Dim collStatLoops As New Collection
    Dim intStatLoopCount As Integer
    ''' <summary>
    ''' Set once the poll has asked for the software revision, so that request goes out only once
    ''' per initialisation.
    ''' </summary>
    Dim boolFirstRequest As Boolean
    ''' <summary>
    ''' Queue of complete frames built by DialServerAutodial. timTimedCommands_tick sends them one
    ''' per tick, oldest first.
    ''' </summary>
    Dim collTimedCommands As New Collection
    ''' <summary>
    ''' Per-client message queues of structPendAnnouncements. SetAnnouncement and
    ''' CheckResponseAnnouncements fill them, GetAnnouncements reads them, and the 10-second timer
    ''' purges them.
    ''' </summary>
    Dim collPendingAnnouncements As New Collection


    ''' <summary>
    ''' Prepares the instance for polling and must run before StatOccurred, which uses the chain
    ''' number, markers and collStatLoops set here. It also asks once for the speed-dial names; code
    ''' 014 is answered by reply case 14. It starts the purge timer and wires the 500 ms queue timer
    ''' without starting it, because DialServerAutodial enables that one when it has frames to send.
    ''' </summary>
    Friend Overrides Sub CodecSpecificInit()
        strCommandStart = ChrW(2)
        strCommandEnd = ChrW(6) & ChrW(3)
        strCommandSendStart = ChrW(2)
        strCommandSendEnd = ChrW(3)
        ' A chain instance of -1 addresses the codec as "000". Otherwise the number is left-padded
        ' to three digits, so 7 becomes "007" and 42 becomes "042"; numbers of three digits pass
        ' through as they are.
        If intChainInstance = -1 Then
            strChainNumber = "000"
        Else
            ' With Option Strict Off the integer is converted implicitly to its decimal text
            ' before it is padded.
            strChainNumber = intChainInstance
            Select Case Len(strChainNumber)
                Case 1
                    strChainNumber = "00" & strChainNumber
                Case 2
                    strChainNumber = "0" & strChainNumber
            End Select
        End If
        ' Starting at 0 makes the first cycled read item 1 of collStatLoops, "020".
        intStatLoopCount = 0
        FillStatLoops()
        InitializeCollectionSettings()
        CommObject.SendData(strCommandStart & strChainNumber & "014000" & strCommandSendEnd)
        timPendingCommandsClear.Interval = 10000
        timPendingCommandsClear.Enabled = True
        timTimedCommands.Interval = 500
        AddHandler timTimedCommands.Elapsed, AddressOf timTimedCommands_tick
    End Sub

    ''' <summary>
    ''' Sends the frames queued by DialServerAutodial 500 ms apart. Its own handler stops it once
    ''' the queue is empty.
    ''' </summary>
    Dim timTimedCommands As New Timers.Timer

    ''' <summary>
    ''' Counts the consecutive ticks the queue has spent waiting for every line to leave the
    ''' Connecting state.
    ''' </summary>
    Dim intRecursionCount As Integer
    ''' <summary>
    ''' Sends at most one queued frame per tick. Nothing is sent while any of the eight lines
    ''' reports Connecting, so each dial waits for the previous one to settle. Only the status poll,
    ''' decoded in AnalyzeStatus, moves a line out of Connecting, so this queue depends on polling
    ''' continuing.
    ''' </summary>
    Friend Sub timTimedCommands_tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If collTimedCommands.Count > 0 Then
            Dim i As Integer
            For i = 1 To 8
                If CodecStatus.arrayLines(i).strStatus = "Connecting" Then
                    ' Gives up on a stuck queue. The counter reaches 21 after 21 waiting ticks; on
                    ' the 22nd tick the whole queue is discarded, about 11 seconds at 500 ms. The
                    ' next tick finds the queue empty and stops the timer.
                    If intRecursionCount > 20 Then
                        intRecursionCount = 0
                        collTimedCommands = New Collection
                    End If
                    intRecursionCount += 1
                    Exit Sub
                End If
            Next
            ' A line is free, so the wait counter starts again from zero and the oldest frame is
            ' taken off the front of the queue.
            intRecursionCount = 0
            Dim holder As String
            holder = collTimedCommands.Item(1)
            collTimedCommands.Remove(1)
            ' Recognises a dial frame. STX, the three chain digits and code "003" fill the first
            ' seven characters, the three length digits follow, and character 11 is the line
            ' digit. That line is marked Connecting before the frame goes out, which makes the
            ' next tick wait until the poll reports the line's real state.
            If Len(holder) > 11 And Left(holder, 7) = strCommandSendStart & strChainNumber & "003" Then
                Dim lineNumber As Integer
                lineNumber = Val(Mid(holder, 11, 1))
                CodecStatus.arrayLines(lineNumber).strStatus = "Connecting"
            End If
            CommObject.SendData(holder)
        Else
            ' With the queue empty the timer stops itself, and the wait counter is cleared so the
            ' next batch starts fresh.
            timTimedCommands.Stop()
            timTimedCommands.Enabled = False
            intRecursionCount = 0
        End If

    End Sub

    ''' <summary>
    ''' Set by the first call of StatOccurred, which returns without sending anything.
    ''' </summary>
    Dim boolFirstEmbeddedOccurred As Boolean
    ''' <summary>
    ''' Flips on every poll so that line status requests alternate with the cycled settings reads.
    ''' </summary>
    Dim boolTogglePoll As Boolean

    ''' <summary>
    ''' Called once per poll cycle. After the skipped first call, the next call asks for the
    ''' software revision (code 000). From then on, calls alternate between the line status request
    ''' (001) and the next read code from collStatLoops. Trace: call 2 sends 000, call 3 "020", call
    ''' 4 001, call 5 "026"; after the fourteenth code the cycle wraps, so each setting is refreshed
    ''' every 28 polls.
    ''' </summary>
    Friend Overrides Sub StatOccurred()
        If Not boolFirstEmbeddedOccurred Then
            boolFirstEmbeddedOccurred = True
            Exit Sub
        End If
        boolTogglePoll = Not boolTogglePoll
        If Not boolFirstRequest Then
            boolFirstRequest = True
            CommObject.SendData(strCommandStart & strChainNumber & "000000" & strCommandSendEnd)
        Else
            If boolTogglePoll = True Then
                CommObject.SendData(strCommandSendStart & strChainNumber & "001000" & strCommandSendEnd)
            Else
                ' Advances to the next read code, wrapping from the last one back to the first.
                intStatLoopCount += 1
                If intStatLoopCount > collStatLoops.Count Then
                    intStatLoopCount = 1
                End If
                ' Read requests carry no payload, so their length field is "000".
                CommObject.SendData(strCommandSendStart & strChainNumber & collStatLoops.Item(intStatLoopCount) & "000" & strCommandSendEnd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes everything waiting in the comm buffer for this chain instance. The buffer is split
    ''' on ETX, so one call can handle several replies. Each reply is stripped of STX and its
    ''' trailing status and terminator characters, then dispatched on the three-digit code in
    ''' characters 4 to 6. Read replies update CodecStatus. Acknowledgements of write commands go to
    ''' CheckResponseAnnouncements, which tells the requesting client whether the codec accepted the
    ''' change.
    ''' </summary>
    Friend Overrides Sub AnalyzeCodecSerialData()
        Dim arrayIncomingData() As String
        arrayIncomingData = Split(CommObject.Item(Me.intChainInstance), ChrW(3))
        For Each strHandle As String In arrayIncomingData
            ' Removes the leading STX so that character positions count from the chain digits.
            If Left(strHandle, 1) = ChrW(2) Then
                strHandle = Right(strHandle, Len(strHandle) - 1)
            End If
            ' Replies addressed to other chain instances are skipped. Val turns "007" into 7 for
            ' the comparison.
            If Val(Left(strHandle, 3)) = Me.intChainInstance Then
                Dim NoErrorsOccurred As Boolean
                ' A reply ending in ChrW(6) counts as accepted; any other last character makes the
                ' acknowledgement cases report failure.
                If strHandle.Substring(Len(strHandle) - 1) = ChrW(6) Then
                    NoErrorsOccurred = True
                Else
                    NoErrorsOccurred = False
                End If
                ' Strips the status character, ChrW(6) or ChrW(15), then a single trailing CR or
                ' NUL, so payload fields read from character 10 carry no control characters.
                If strHandle.Substring(Len(strHandle) - 1) = ChrW(6) Or strHandle.Substring(Len(strHandle) - 1) = ChrW(15) Then
                    strHandle = strHandle.Substring(0, Len(strHandle) - 1)
                End If
                If strHandle.Substring(Len(strHandle) - 1) = ChrW(13) Or strHandle.Substring(Len(strHandle) - 1) = ChrW(0) Then
                    strHandle = strHandle.Substring(0, Len(strHandle) - 1)
                End If
                ' Characters 1 to 3 are the chain number, 4 to 6 the command code and 7 to 9 the
                ' payload length. The payload therefore starts at character 10 for Mid and at
                ' index 9 for Substring.
                Select Case Val(Mid(strHandle, 4, 3))
                    Case 0
                        ' Code 000 answers the revision request sent on the second poll. The whole
                        ' payload after the nine header characters is kept, trimmed of spaces.
                        If Len(strHandle) > 9 Then
                            Dim intLen As Integer
                            intLen = Len(strHandle) - 9
                            CodecStatus.strSoftRevision = Trim(Mid(strHandle, 10, intLen))
                        End If
                    ' Code 001 is the line status reply requested on every other poll.
                    Case 1
                        AnalyzeStatus(strHandle)
                    ' Acknowledgement cases like this one only report back. The reply's final
                    ' status character picks the success or failure text, and
                    ' CheckResponseAnnouncements delivers it to every client holding a pending
                    ' command with this code.
                    Case 2
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(2, "Rebooting Milano!")
                        Else
                            CheckResponseAnnouncements(2, "Milano Reboot Failed!")
                        End If
                    Case 3
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(3, "Manual Dial Initiated!")
                        Else
                            CheckResponseAnnouncements(3, "Manual Dial Initiation Failed!")
                        End If
                    Case 4
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(4, "AutoDial Initiated!")
                        Else
                            CheckResponseAnnouncements(4, "AutoDial Initiation Failed!")
                        End If
                    Case 5
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(5, "Hanging Up Single Line!")
                        Else
                            CheckResponseAnnouncements(5, "Hang Up Of Single Line Failed!")
                        End If
                    Case 6
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(6, "Hanging Up All Lines!")
                        Else
                            CheckResponseAnnouncements(6, "Hang Up of All Lines Failed!")
                        End If
                    Case 7
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(7, "Changed Network Mode!")
                        Else
                            CheckResponseAnnouncements(7, "Changing Network Mode Failed!")
                        End If
                    ' Embedded-data read reply, polled as "008".
                    Case 8
                        FillEmbeddedSettings(strHandle)
                    Case 9
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(9, "Changed Embedded Settings!")
                        Else
                            CheckResponseAnnouncements(9, "Change Embedded Settings Failed!")
                        End If
                    ' Two payload digits. Val and Str drop the leading zero and Trim removes the
                    ' sign space that Str adds, so "05" is stored as "5".
                    Case 10
                        If Len(strHandle) > 9 Then
                            Dim strSetting As String
                            strSetting = Trim(Str(Val(Mid(strHandle, 10, 2))))
                            CodecStatus.arrayDataSettings(9).strValue = strSetting
                        End If
                    Case 11
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(11, "Changed Remote Status Inputs Settings!")
                        Else
                            CheckResponseAnnouncements(11, "Change Remote Status Inputs Settings Failed!")
                        End If
                    Case 12
                        ' The redial flag is character 10 and the front input value is characters
                        ' 11 and 12. The value is written even when the payload is shorter. Str
                        ' keeps a leading space, so "03" is stored as " 3"; ChangeSettings trims
                        ' both sides before comparing.
                        If Len(strHandle) > 10 Then
                            Dim sngHolder As Double
                            sngHolder = Val(Mid(strHandle, 10, 1))
                            If sngHolder = 0 Then
                                CodecStatus.arrayDataSettings(10).strValue = "Off"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayDataSettings(10).strValue = "On"
                            End If
                        End If
                        CodecStatus.arrayDataSettings(11).strValue = Str(Val(Mid(strHandle, 11, 2)))
                    Case 13
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(13, "Changed SpeedDial Redial Settings!")
                        Else
                            CheckResponseAnnouncements(13, "Change SpeedDial Redial Settings Failed!")
                        End If
                    Case 14
                        ' Speed-dial names, answering the request sent at start-up. The payload
                        ' has one name per CR-separated field and is stored as an array in
                        ' CodecStatus.
                        If Len(strHandle) > 9 Then
                            Dim strNames As String
                            Dim intLoops As Integer
                            intLoops = Len(strHandle) - 9
                            strNames = Mid(strHandle, 10, intLoops)
                            CodecStatus.arrayCodecAutodialNames = Split(strNames, ChrW(13))
                        End If
                    Case 15
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(15, "All SpeedDials Have Been Cleared!")
                        Else
                            CheckResponseAnnouncements(15, "SpeedDial Clear Failed!")
                        End If
                    Case 16
                        ' Reply to the code 016 request sent by PullAutoDialInfo for one entry.
                        ' Field 0 holds the nine header characters followed by the name. Field 1
                        ' holds six setting characters (speed, algorithm, apt-X16 mode, autosync,
                        ' then a two-digit audio mode code) followed by the first dial number.
                        ' Fields 2 to 8 are dial numbers 2 to 8, the same layout
                        ' StoreCodecAutoDial writes with code 017.
                        Dim ArrayAutoDialInfo() As String
                        Dim StructPending As structPendingEditAutodials
                        If Len(strHandle) > 15 Then
                            ArrayAutoDialInfo = Split(strHandle, ChrW(13))
                            ' At least nine CR-separated fields are needed: the name field and
                            ' eight fields carrying numbers. A shorter reply is ignored.
                            If ArrayAutoDialInfo.Length > 8 Then
                                If Len(ArrayAutoDialInfo(0)) > 9 Then
                                    StructPending.strName = ArrayAutoDialInfo(0).Substring(9)
                                    If StructPending.strName.Substring(Len(StructPending.strName)) = ChrW(13) Then
                                        StructPending.strName = StructPending.strName.Substring(1, Len(StructPending.strName) - 1)
                                    End If
                                End If
                                ' Sized like the arrays StoreCodecAutoDial builds; slots 0 to 4
                                ' and 0 to 7 are the ones read back.
                                StructPending.DataArray = New String(5) {}
                                StructPending.NumberArray = New String(8) {}
                                ' Splits the six setting characters of field 1. Substring(4, 2)
                                ' takes the two-digit audio mode code, and everything from index 6
                                ' onwards is dial number 1.
                                If Len(ArrayAutoDialInfo(1)) > 6 Then
                                    StructPending.DataArray(0) = ArrayAutoDialInfo(1).Substring(0, 1)
                                    StructPending.DataArray(1) = ArrayAutoDialInfo(1).Substring(1, 1)
                                    StructPending.DataArray(2) = ArrayAutoDialInfo(1).Substring(2, 1)
                                    StructPending.DataArray(3) = ArrayAutoDialInfo(1).Substring(3, 1)
                                    StructPending.DataArray(4) = ArrayAutoDialInfo(1).Substring(4, 2)
                                    StructPending.NumberArray(0) = ArrayAutoDialInfo(1).Substring(6)
                                End If
                                Dim i As Integer
                                For i = 2 To 8
                                    ' Fields shorter than two characters count as empty and leave
                                    ' that number unset.
                                    If Len(ArrayAutoDialInfo(i)) > 1 Then
                                        StructPending.NumberArray(i - 1) = ArrayAutoDialInfo(i)
                                    End If
                                Next i
                                For i = 0 To 7
                                    If Len(StructPending.NumberArray(i)) > 0 Then
                                        If StructPending.NumberArray(i).Substring(Len(StructPending.NumberArray(i))) = ChrW(13) Then
                                            StructPending.NumberArray(i) = StructPending.NumberArray(i).Substring(1, Len(StructPending.NumberArray(i)) - 1)
                                        End If
                                    End If
                                Next i
                                Dim j As Integer
                                Dim tempPendingAutodial As structPendingEditAutodials
                                ' The reply carries no client address, so it is matched to every
                                ' pending edit request by name, trimmed and ignoring case. Each
                                ' match receives the decoded fields but keeps its own requesting
                                ' address and index. ReplaceCollElement is needed because the
                                ' collection holds copies of the structure.
                                For j = 1 To collPendingEditAutodials.Count
                                    tempPendingAutodial = collPendingEditAutodials.Item(j)
                                    If LCase(Trim(tempPendingAutodial.strName)) = LCase(Trim(StructPending.strName)) Then
                                        StructPending.RequestingIP = tempPendingAutodial.RequestingIP
                                        StructPending.intIndex = tempPendingAutodial.intIndex
                                        ReplaceCollElement(collPendingEditAutodials, StructPending, j)
                                    End If
                                Next j
                            End If
                        End If
                    Case 17
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(17, "Speed Dial Modified!")
                        Else
                            CheckResponseAnnouncements(17, "Speed Dial Modification Failed!")
                        End If
                    ' Imux reply digit: 0 is Clear Mode and 1 is Imux On, the same texts
                    ' ChangeSettings compares against before sending code 019.
                    Case 18
                        If Len(strHandle) > 9 Then
                            Dim sngAnalyzed As Double
                            sngAnalyzed = Val(Mid(strHandle, 10, 1))
                            If sngAnalyzed = 0 Then
                                CodecStatus.arrayDataSettings(12).strValue = "Clear Mode"
                            ElseIf sngAnalyzed = 1 Then
                                CodecStatus.arrayDataSettings(12).strValue = "Imux On"
                            End If
                        End If
                    Case 19
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(19, "Imux Mode Changed!")
                        Else
                            CheckResponseAnnouncements(19, "Imux Mode Change Failed!")
                        End If
                    Case 20
                        If Len(strHandle) > 9 Then
                            Dim strBChannelBitrate As String
                            ' Character 10 is the current B-channel speed and character 11 the
                            ' default. "0" means 56k and "1" or "+" means 64k; any other character
                            ' leaves the stored value unchanged.
                            strBChannelBitrate = Mid(strHandle, 10, 1)
                            If strBChannelBitrate = "0" Then
                                CodecStatus.arrayDataSettings(1).strValue = "56k"
                            ElseIf strBChannelBitrate = "1" Then
                                CodecStatus.arrayDataSettings(1).strValue = "64k"
                            ElseIf strBChannelBitrate = "+" Then
                                CodecStatus.arrayDataSettings(1).strValue = "64k"
                            End If
                            strBChannelBitrate = Mid(strHandle, 11, 1)
                            If strBChannelBitrate = "0" Then
                                CodecStatus.arrayDataSettings(2).strValue = "56k"
                            ElseIf strBChannelBitrate = "1" Then
                                CodecStatus.arrayDataSettings(2).strValue = "64k"
                            ElseIf strBChannelBitrate = "+" Then
                                CodecStatus.arrayDataSettings(2).strValue = "64k"
                            End If
                        End If
                    Case 21
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(21, "Line Speeds Changed!")
                        Else
                            CheckResponseAnnouncements(21, "Line Speed Change Failed!")
                        End If
                    Case 22
                        If Len(strHandle) > 9 Then
                            ' Dial timeout is two payload digits, stored without the leading zero,
                            ' so "07" becomes "7".
                            CodecStatus.arrayDataSettings(13).strValue = Trim(Str(Val(strHandle.Substring(9, 2))))
                        End If
                    Case 23
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(23, "Dial Timeout Changed!")
                        Else
                            CheckResponseAnnouncements(23, "Dial Timeout Change Failed!")
                        End If
                    Case 24
                        ' The LDN reply (024) and the SPID reply (026) share one parser, which
                        ' writes eight CR-separated values into the eight lines.
                        FillLineNumbers(strHandle, False)
                    Case 25
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(25, "Line Numbers Changed Successfully!")
                        Else
                            CheckResponseAnnouncements(25, "Line Numbers Change Failed!")
                        End If
                    Case 26
                        FillLineNumbers(strHandle, True)
                    Case 27
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(27, "Spid Numbers Changed Successfully!")
                        Else
                            CheckResponseAnnouncements(27, "Spid Numbers Change Failed!")
                        End If
                    ' Send calling number flag: 0 is Off and 1 is On, the texts ChangeSettings
                    ' writes back after code 029.
                    Case 28
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                CodecStatus.arrayDataSettings(16).strValue = "Off"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayDataSettings(16).strValue = "On"
                            End If
                        End If
                    Case 29
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(29, "Changed Send Calling Number Setting!")
                        Else
                            CheckResponseAnnouncements(29, "Change Send Calling Number Setting Failed!")
                        End If
                    Case 30
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                ' Compression digit 0 to 3, numbered as ChangeSettings sends it
                                ' with code 031. Other digits leave the stored value as it was.
                                CodecStatus.arrayCompressionTypes(2).strValue = "apt-X16"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayCompressionTypes(2).strValue = "Eapt-X16"
                            ElseIf sngHolder = 2 Then
                                CodecStatus.arrayCompressionTypes(2).strValue = "Eapt-X20"
                            ElseIf sngHolder = 3 Then
                                CodecStatus.arrayCompressionTypes(2).strValue = "Eapt-X24"
                            End If
                        End If
                    Case 31
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(31, "Changed Compression Algorythm!")
                        Else
                            CheckResponseAnnouncements(31, "Change Compression Algorythm Failed!")
                        End If
                    Case 32
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                ' Audio mode digit, numbered as ChangeSettings sends it with code
                                ' 033: 0 Stereo, 1 Worldnet monofill, 2 Dual Mono.
                                CodecStatus.arrayAudioMode(2).strValue = "Stereo"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayAudioMode(2).strValue = "Worldnet monofill"
                            ElseIf sngHolder = 2 Then
                                CodecStatus.arrayAudioMode(2).strValue = "Dual Mono"
                            End If
                        End If
                    Case 33
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(33, "Changed Audio Mode!")
                        Else
                            CheckResponseAnnouncements(33, "Change Audio Mode Failed!")
                        End If
                    Case 34
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                ' Loopback digit 0 to 3. ChangeSettings sends 3 for both "apt
                                ' loop" and "pcm loop", and this reply reads 3 back as "APT".
                                CodecStatus.arrayLoopback(1).strValue = "Off"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayLoopback(1).strValue = "Local"
                            ElseIf sngHolder = 2 Then
                                CodecStatus.arrayLoopback(1).strValue = "Remote"
                            ElseIf sngHolder = 3 Then
                                CodecStatus.arrayLoopback(1).strValue = "APT"
                            End If
                        End If
                    Case 35
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(35, "Loopback Mode Changed!")
                        Else
                            CheckResponseAnnouncements(35, "Loopback Mode Change Failed!")
                        End If
                    ' The AutoSync flag (setting 15) here and the AutoSetup flag (setting 14) in
                    ' the code 038 reply decode the same way: 0 is Off and 1 is On.
                    Case 36
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                CodecStatus.arrayDataSettings(15).strValue = "Off"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayDataSettings(15).strValue = "On"
                            End If
                        End If
                    Case 37
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(37, "AutoSync Mode Changed!")
                        Else
                            CheckResponseAnnouncements(37, "AutoSync Mode Change Failed!")
                        End If
                    Case 38
                        If Len(strHandle) > 9 Then
                            Dim sngHolder As Double
                            sngHolder = Val(strHandle.Substring(9, 1))
                            If sngHolder = 0 Then
                                CodecStatus.arrayDataSettings(14).strValue = "Off"
                            ElseIf sngHolder = 1 Then
                                CodecStatus.arrayDataSettings(14).strValue = "On"
                            End If
                        End If
                    Case 39
                        If NoErrorsOccurred = True Then
                            CheckResponseAnnouncements(39, "AutoSetup Mode Changed!")
                        Else
                            CheckResponseAnnouncements(39, "AutoSetup Mode Change Failed!")
                        End If
                End Select
            End If
        Next
    End Sub


    ''' <summary>
    ''' Decodes the line status reply. After the nine header characters, character 10 is the network
    ''' mode digit and characters 11 and 12 are the alarm field. Next comes a space-separated text
    ''' of compression, audio mode words and bitrate, then one separator character, then the last
    ''' eight characters, one status digit per line. Replies of 19 characters or fewer are ignored
    ''' entirely.
    ''' </summary>
    Private Sub AnalyzeStatus(ByVal strCommand As String)
        If Len(strCommand) > 19 Then
            Dim intNumBytesBC As Integer
            intNumBytesBC = Len(strCommand) - 21
            If intNumBytesBC > 0 And Len(strCommand) > intNumBytesBC + 13 Then
                Dim strHolder As String
                strHolder = Mid(strCommand, 13, intNumBytesBC)
                ' Collapses runs of spaces to one, then drops the empty pieces that leading or
                ' trailing spaces still leave, so every remaining token is a word.
                While InStr(strHolder, "  ") <> 0
                    strHolder = Replace(strHolder, "  ", " ")
                End While
                Dim arrayLooseData() As String
                arrayLooseData = Split(strHolder, " ")
                Dim strChar As String
                Dim intNumEmpty As Integer
                intNumEmpty = 0
                For Each strChar In arrayLooseData
                    If strChar = "" Then
                        intNumEmpty = intNumEmpty + 1
                    End If
                Next
                ' Sized to the number of non-empty tokens counted in the first pass. The second
                ' pass reuses the counter as the write position.
                Dim arrayTrueData(arrayLooseData.Length - intNumEmpty - 1) As String
                intNumEmpty = 0
                For Each strChar In arrayLooseData
                    If strChar <> "" Then
                        arrayTrueData(intNumEmpty) = Trim(strChar)
                        intNumEmpty = intNumEmpty + 1
                    End If
                Next
                ' At least three tokens are needed. The first is the compression type, the last is
                ' the bitrate, and everything between is joined, each word followed by a space,
                ' into the audio mode. Example: "A B C 128" gives compression "A", audio mode "B C
                ' " and bitrate "128".
                If arrayTrueData.Length > 2 Then
                    CodecStatus.strBitrate = arrayTrueData(arrayTrueData.Length - 1)
                    CodecStatus.arrayAudioMode(1).strValue = ""
                    Dim i As Integer
                    For i = 1 To arrayTrueData.Length - 2
                        If arrayTrueData(i) <> "" Then
                            CodecStatus.arrayAudioMode(1).strValue = CodecStatus.arrayAudioMode(1).strValue & arrayTrueData(i) & " "
                        End If
                    Next
                    CodecStatus.arrayCompressionTypes(1).strValue = arrayTrueData(0)
                End If
            End If
            ' Network mode digit: 0 ISDN, 1 X21 Slave, 2 X21 Master. These are the three strings
            ' InitializeCollectionSettings adds as options.
            Dim sngStatFirst As Double
            sngStatFirst = Val(Mid(strCommand, 10, 1))
            If sngStatFirst = 0 Then
                CodecStatus.clsGenNetworkMode.strValue = "ISDN"
            ElseIf sngStatFirst = 1 Then
                CodecStatus.clsGenNetworkMode.strValue = "X21 Slave"
            ElseIf sngStatFirst = 2 Then
                CodecStatus.clsGenNetworkMode.strValue = "X21 Master"
            End If
            ' The two alarm characters are stored raw, without decoding.
            CodecStatus.arrayDataSettings(17).strValue = Mid(strCommand, 11, 2)
            Dim strTargetData As String
            ' Line statuses: 0 Inactive, 1 Ready, 2 Active, 3 Connecting. A Connecting line holds
            ' back timTimedCommands_tick. Any other digit leaves that line's status as it was.
            strTargetData = Right(strCommand, 8)
            Dim j As Integer
            For j = 1 To 8
                Dim sngHolder As Double
                sngHolder = Val(Mid(strTargetData, j, 1))
                If sngHolder = 0 Then
                    CodecStatus.arrayLines(j).strStatus = "Inactive"
                ElseIf sngHolder = 1 Then
                    CodecStatus.arrayLines(j).strStatus = "Ready"
                ElseIf sngHolder = 2 Then
                    CodecStatus.arrayLines(j).strStatus = "Active"
                ElseIf sngHolder = 3 Then
                    CodecStatus.arrayLines(j).strStatus = "Connecting"
                End If
            Next
        End If
    End Sub

    Friend Overrides Sub ActivateAutoDial(ByVal lngIndex As Long, Optional ByVal strIPAddress As String = "0.0.0.0")
        Dim strNumber As String
        If lngIndex > 9 Then
            strNumber = Trim(Str(lngIndex))
        Else
            strNumber = "0" & Trim(Str(lngIndex))
        End If
        If strIPAddress <> "0.0.0.0" Then
            SetAnnouncement(strIPAddress, "Activate Auto Dial Routine Reached - " & Str(lngIndex))
        End If
        Try
            CommObject.SendData(strCommandSendStart & strChainNumber & "004002" & strNumber & strCommandSendEnd)
        Catch
        End Try
        If strIPAddress <> "0.0.0.0" Then
            SetAnnouncement(strIPAddress, "Activate Auto Dial Routine Reached and sent - " & Str(lngIndex))
        End If
        Dim i As Integer
        For i = 1 To 8
            CodecStatus.arrayLines(i).strStatus = "Connecting"
        Next
    End Sub

    ''' <summary>
    ''' Writes a speed-dial entry into the codec (code 017) from a web form query of key=value pairs
    ''' joined by "&amp;". Text choices are turned into setting digits. GetAudioMode then combines
    ''' the audio mode text with the count of dial numbers to give a two-digit mode code.
    ''' VerifyAutoDialToStore forces the other digits to agree with that code before the frame is
    ''' built.
    ''' </summary>
    Friend Overrides Sub StoreCodecAutoDial(ByVal strParam As String)
        Dim arrayOuterSplit(), arrayInnerSplit() As String
        Dim PendingEditAutoDialHolder As structPendingEditAutodials
        ' Sized to match the arrays the code 016 reply decoder fills, so both paths hand
        ' ReplaceAutoEditData the same shape.
        PendingEditAutoDialHolder.DataArray = New String(5) {}
        PendingEditAutoDialHolder.NumberArray = New String(8) {}
        ' Keys are compared in lower case, and pairs without "=" are skipped. For a value that
        ' itself contains "=", only the part before the second "=" is kept.
        arrayOuterSplit = Split(strParam, "&", , vbTextCompare)
        Dim strHandle As String
        For Each strHandle In arrayOuterSplit
            arrayInnerSplit = Split(strHandle, "=", , vbTextCompare)
            If arrayInnerSplit.Length > 1 Then
                Select Case LCase(arrayInnerSplit(0))
                    Case "editindex"
                        PendingEditAutoDialHolder.intIndex = arrayInnerSplit(1)
                    Case "editname"
                        PendingEditAutoDialHolder.strName = arrayInnerSplit(1)
                    ' An unrecognised speed falls back to "1" (64k), an unrecognised autosync to
                    ' "0" (off), and an unrecognised algorithm to "0", the apt-X16 digit.
                    Case "linespeed"
                        Select Case LCase(arrayInnerSplit(1))
                            Case "56k"
                                PendingEditAutoDialHolder.DataArray(0) = "0"
                            Case "64k"
                                PendingEditAutoDialHolder.DataArray(0) = "1"
                            Case Else
                                PendingEditAutoDialHolder.DataArray(0) = "1"
                        End Select
                    Case "algorythm"
                        Select Case LCase(arrayInnerSplit(1))
                            Case "apt-x16"
                                PendingEditAutoDialHolder.DataArray(1) = "0"
                            Case "eapt-x16"
                                PendingEditAutoDialHolder.DataArray(1) = "1"
                            Case "eapt-x20"
                                PendingEditAutoDialHolder.DataArray(1) = "2"
                            Case "eapt-x24"
                                PendingEditAutoDialHolder.DataArray(1) = "3"
                            Case Else
                                PendingEditAutoDialHolder.DataArray(1) = "0"
                        End Select
                    ' DataArray(4) holds the raw audio mode text only until GetAudioMode replaces
                    ' it with the numeric code.
                    Case "audiomode"
                        PendingEditAutoDialHolder.DataArray(4) = arrayInnerSplit(1)
                    Case "autosync"
                        Select Case LCase(arrayInnerSplit(1))
                            Case "off"
                                PendingEditAutoDialHolder.DataArray(3) = "0"
                            Case "on"
                                PendingEditAutoDialHolder.DataArray(3) = "1"
                            Case Else
                                PendingEditAutoDialHolder.DataArray(3) = "0"
                        End Select
                    Case "dialnum01"
                        PendingEditAutoDialHolder.NumberArray(0) = arrayInnerSplit(1)
                    Case "dialnum02"
                        PendingEditAutoDialHolder.NumberArray(1) = arrayInnerSplit(1)
                    Case "dialnum03"
                        PendingEditAutoDialHolder.NumberArray(2) = arrayInnerSplit(1)
                    Case "dialnum04"
                        PendingEditAutoDialHolder.NumberArray(3) = arrayInnerSplit(1)
                    Case "dialnum05"
                        PendingEditAutoDialHolder.NumberArray(4) = arrayInnerSplit(1)
                    Case "dialnum06"
                        PendingEditAutoDialHolder.NumberArray(5) = arrayInnerSplit(1)
                    Case "dialnum07"
                        PendingEditAutoDialHolder.NumberArray(6) = arrayInnerSplit(1)
                    Case "dialnum08"
                        PendingEditAutoDialHolder.NumberArray(7) = arrayInnerSplit(1)
                End Select
            End If
        Next
        ' The count of non-blank dial numbers is the B-channel count used by the mode code tables.
        Dim intNumB As Integer
        Dim i As Integer
        intNumB = 0
        For i = 0 To 7
            If Trim(PendingEditAutoDialHolder.NumberArray(i)) <> "" Then
                intNumB = intNumB + 1
            End If
        Next
        ' Example: one number, 64k ("1"), apt-X16 ("0") and "mono" make GetAudioMode return 3,
        ' stored as "03". VerifyAutoDialToStore then sets speed "1" and apt-X16 mode "0", and
        ' keeps autosync because the algorithm is "0". A mode text with no table entry gives code
        ' 0, which matches no verify case and leaves DataArray(2) unset, so that slot adds nothing
        ' to the payload.
        PendingEditAutoDialHolder.DataArray(4) = ReturnDigitString(GetAudioMode(PendingEditAutoDialHolder.DataArray(0), PendingEditAutoDialHolder.DataArray(1), PendingEditAutoDialHolder.DataArray(4), intNumB), 2)
        VerifyAutoDialToStore(PendingEditAutoDialHolder, intNumB)
        Dim strDataToSend As String
        ' Payload layout: two-digit index, name, CR, the setting characters, then each of the
        ' eight numbers followed by CR. This matches the fields the code 016 reply is decoded
        ' from. Example: index 3, name "News", settings "100103" and one number "1234" give
        ' 2+4+1+6+5+7 = 25 characters, so the length field is "025".
        strDataToSend = ReturnDigitString(PendingEditAutoDialHolder.intIndex, 2) & PendingEditAutoDialHolder.strName & ChrW(13)
        For i = 0 To 4
            strDataToSend = strDataToSend & PendingEditAutoDialHolder.DataArray(i)
        Next
        For i = 0 To 7
            strDataToSend = strDataToSend & PendingEditAutoDialHolder.NumberArray(i) & ChrW(13)
        Next
        Dim intLengthOfStream As Integer
        Dim strLengthOfStream As String
        intLengthOfStream = Len(strDataToSend)
        ' The length counts only the payload, not the header or the ETX.
        strLengthOfStream = ReturnDigitString(intLengthOfStream, 3)
        strDataToSend = strCommandSendStart & strChainNumber & "017" & strLengthOfStream & strDataToSend & strCommandSendEnd
        CommObject.SendData(strDataToSend)
    End Sub

    ''' <summary>
    ''' Hangs up lines: 0 sends code 006 for all lines, and 1 to 8 sends code 005 with that single
    ''' line digit. Any other number leaves the frame unset, which compares equal to "" in VB, so
    ''' nothing is sent.
    ''' </summary>
    Friend Overrides Sub DisconnectLines(ByVal intLineNum As Integer)
        Dim strDataToSend As String
        Select Case intLineNum
            Case 0
                strDataToSend = strCommandSendStart & strChainNumber & "006000" & strCommandSendEnd
            Case 1 To 8
                strDataToSend = strCommandSendStart & strChainNumber & "005001" & Trim(Str(intLineNum)) & strCommandSendEnd
        End Select
        If strDataToSend <> "" Then
            CommObject.SendData(strDataToSend)
        End If
    End Sub

    ''' <summary>
    ''' Decodes the embedded-data reply (code 008). Characters 10 to 15 are one digit each, for aux
    ''' data rate, timecode, channel assignment, remote status, remote status input and contacts.
    ''' They are stored into data settings 3 to 8 in the same order as the six positions of
    ''' CompEmbed in ChangeSettings. Digits outside a field's mapping leave that setting unchanged,
    ''' and replies of 14 characters or fewer are skipped.
    ''' </summary>
    Private Sub FillEmbeddedSettings(ByVal strData As String)
        If Len(strData) > 14 Then
            Dim i As Integer
            For i = 10 To 15
                Dim holder As Integer
                holder = Val(Mid(strData, i, 1))
                Select Case i
                    Case 10
                        With CodecStatus.arrayDataSettings(3)
                            Select Case holder
                                Case 0
                                    .strValue = "Off"
                                Case 1
                                    .strValue = "1200"
                                Case 2
                                    .strValue = "2400"
                                Case 3
                                    .strValue = "4800"
                                Case 4
                                    .strValue = "9600"
                            End Select
                        End With
                    Case 11
                        With CodecStatus.arrayDataSettings(4)
                            Select Case holder
                                Case 0
                                    .strValue = "Off"
                                Case 1
                                    .strValue = "Normal"
                                Case 2
                                    .strValue = "Compressed"
                            End Select
                        End With
                    Case 12
                        With CodecStatus.arrayDataSettings(5)
                            Select Case holder
                                Case 0
                                    .strValue = "AuxRight-TCLeft"
                                Case 1
                                    .strValue = "AuxLeft-TCRight"
                            End Select
                        End With
                    Case 13
                        With CodecStatus.arrayDataSettings(6)
                            Select Case holder
                                Case 0
                                    .strValue = "Off"
                                Case 1
                                    .strValue = "On"
                            End Select
                        End With
                    Case 14
                        With CodecStatus.arrayDataSettings(7)
                            Select Case holder
                                Case 0
                                    .strValue = "Rear"
                                Case 1
                                    .strValue = "Front"
                            End Select
                        End With
                    Case 15
                        With CodecStatus.arrayDataSettings(8)
                            Select Case holder
                                Case 0
                                    .strValue = "NO"
                                Case 1
                                    .strValue = "NC"
                            End Select
                        End With
                End Select
            Next
        End If
    End Sub

    Private Sub FillLineNumbers(ByVal strData As String, ByVal boolSpids As Boolean)
        If Len(strData) > 15 Then
            Dim arrayHandle As String()
            Dim intHolder As Integer
            intHolder = Len(strData) - 9
            Dim strHolder As String
            strHolder = Mid(strData, 10, intHolder)
            arrayHandle = Split(strHolder, ChrW(13))
            Dim recordLow As Integer
            Dim recordHigh As Integer
            recordLow = 0
            recordHigh = 7
            Dim nodeNum As Integer
            nodeNum = 0
            If arrayHandle.Length >= recordHigh + 1 Then
                Dim i As Integer
                For i = recordLow To recordHigh
                    nodeNum = nodeNum + 1
                    If boolSpids = True Then
                        CodecStatus.arrayLines(nodeNum).strSpid = arrayHandle(i)
                    Else
                        CodecStatus.arrayLines(nodeNum).strLDN = arrayHandle(i)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read codes that StatOccurred polls in turn, rebuilt from scratch on each initialisation.
    ''' Each reply is decoded by the matching case in AnalyzeCodecSerialData: speeds, SPIDs, line
    ''' numbers, embedded data, remote status inputs, redial, Imux, dial timeout, send calling
    ''' number, AutoSetup, compression, audio mode, loopback and AutoSync. The order only sets the
    ''' refresh sequence.
    ''' </summary>
    Private Sub FillStatLoops()
        collStatLoops = New Collection
        collStatLoops.Add("020")
        collStatLoops.Add("026")
        collStatLoops.Add("024")
        collStatLoops.Add("008")
        collStatLoops.Add("010")
        collStatLoops.Add("012")
        collStatLoops.Add("018")
        collStatLoops.Add("022")
        collStatLoops.Add("028")
        collStatLoops.Add("038")
        collStatLoops.Add("030")
        collStatLoops.Add("032")
        collStatLoops.Add("034")
        collStatLoops.Add("036")
    End Sub

    ''' <summary>
    ''' Builds the settings entries the web interface lists, each with a heading, a title and an
    ''' option list. The lists come from the codec type entry matching CodecStatus.enmCodecType. It
    ''' must run before replies are decoded, because the decoders write strValue on these entries.
    ''' If no codec type matches, the method returns before creating any entry.
    ''' </summary>
    Private Sub InitializeCollectionSettings()
        Dim boolHolder As Boolean
        Dim CodecTypeHolder As clsCodecType
        For Each CodecTypeHolder In collCodecTypes
            If CodecTypeHolder.lngCodecType = CodecStatus.enmCodecType Then
                boolHolder = True
                Exit For
            End If
        Next
        ' Without this guard, CodecTypeHolder would be whatever the loop last held rather than a
        ' match.
        If boolHolder = False Then Exit Sub
        CodecStatus.AutoDialListType = CodecTypeHolder.AutoDialListType

        ' Slot 1 holds the value decoded from the status reply, and slot 2 the value from the
        ' dedicated read; both share one option list. Compression types use the same pairing.
        CodecStatus.arrayAudioMode(1) = New clsGeneralInfo
        CodecStatus.arrayAudioMode(1).MasterHeading = "Audio"
        CodecStatus.arrayAudioMode(1).strTitle = "Audio Mode from Stat"
        CodecStatus.arrayAudioMode(2) = New clsGeneralInfo
        CodecStatus.arrayAudioMode(2).MasterHeading = "Audio"
        CodecStatus.arrayAudioMode(2).strTitle = "Audio Mode"
        Dim tempCodecType As clsGeneralInfo
        ' Audio modes take their options from the second codec type entry, while compression types
        ' below take theirs from the first.
        tempCodecType = CodecTypeHolder.collAudioModes(2)
        CodecStatus.arrayAudioMode(1).collOptions = tempCodecType.collOptions
        CodecStatus.arrayAudioMode(2).collOptions = tempCodecType.collOptions

        CodecStatus.arrayCompressionTypes(1) = New clsGeneralInfo
        CodecStatus.arrayCompressionTypes(1).MasterHeading = "Audio"
        CodecStatus.arrayCompressionTypes(1).strTitle = "Compression Algorythm from Stat"
        CodecStatus.arrayCompressionTypes(2) = New clsGeneralInfo
        CodecStatus.arrayCompressionTypes(2).MasterHeading = "Audio"
        CodecStatus.arrayCompressionTypes(2).strTitle = "Compression Algorythm"
        tempCodecType = CodecTypeHolder.collCompressionAlgorythms(1)

        CodecStatus.arrayCompressionTypes(1).collOptions = tempCodecType.collOptions
        CodecStatus.arrayCompressionTypes(2).collOptions = tempCodecType.collOptions

        CodecStatus.arrayLoopback(1) = New clsGeneralInfo
        CodecStatus.arrayLoopback(1).MasterHeading = "Audio"
        CodecStatus.arrayLoopback(1).strTitle = "Loopback"
        CodecStatus.arrayLoopback(1).collOptions = CodecTypeHolder.collLoopbackModes

        ' Data settings 1 to 17 are always created, including the alarm entry, which gets no
        ' option list. Index map: 1 and 2 speeds, 3 to 8 embedded fields, 9 remote status inputs,
        ' 10 and 11 redial, 12 Imux, 13 dial timeout, 14 AutoSetup, 15 AutoSync, 16 send calling
        ' number, 17 alarms. The decoders and ChangeSettings address these by number, so moving
        ' one breaks both.
        Dim i As Integer
        For i = 1 To 17
            CodecStatus.arrayDataSettings(i) = New clsGeneralInfo
        Next

        ' The current speed uses the second bitrate list and the default speed the first.
        CodecStatus.arrayDataSettings(1).MasterHeading = "Network"
        CodecStatus.arrayDataSettings(1).strTitle = "CurrentLineSpeed"
        tempCodecType = CodecTypeHolder.collBitrates(2)
        CodecStatus.arrayDataSettings(1).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(2).MasterHeading = "Network"
        CodecStatus.arrayDataSettings(2).strTitle = "DefaultLineSpeed"
        tempCodecType = CodecTypeHolder.collBitrates(1)
        CodecStatus.arrayDataSettings(2).collOptions = tempCodecType.collOptions

        CodecStatus.arrayDataSettings(3).MasterHeading = "System"
        CodecStatus.arrayDataSettings(3).strTitle = "EmbeddedSettings_AuxData"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(1)
        CodecStatus.arrayDataSettings(3).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(4).MasterHeading = "System"
        CodecStatus.arrayDataSettings(4).strTitle = "EmbeddedSettings_Timecode"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(2)
        CodecStatus.arrayDataSettings(4).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(5).MasterHeading = "System"
        CodecStatus.arrayDataSettings(5).strTitle = "EmbeddedSettings_Channel"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(3)
        CodecStatus.arrayDataSettings(5).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(6).MasterHeading = "System"
        CodecStatus.arrayDataSettings(6).strTitle = "EmbeddedSettings_RemoteStatus"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(4)
        CodecStatus.arrayDataSettings(6).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(7).MasterHeading = "System"
        CodecStatus.arrayDataSettings(7).strTitle = "EmbeddedSettings_RemoteStatusInput"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(5)
        CodecStatus.arrayDataSettings(7).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(8).MasterHeading = "System"
        CodecStatus.arrayDataSettings(8).strTitle = "EmbeddedSettings_Contacts"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(6)
        CodecStatus.arrayDataSettings(8).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(9).MasterHeading = "System"
        CodecStatus.arrayDataSettings(9).strTitle = "RemoteStatusInputs"
        ' Option lists are not taken in order. Settings 9 to 11 use additional data types 12 to
        ' 14, and settings 12 to 16 use types 7, 8, 11, 10 and 9.
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(12)
        CodecStatus.arrayDataSettings(9).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(10).MasterHeading = "System"
        CodecStatus.arrayDataSettings(10).strTitle = "SpeedDialRedial_Redial"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(13)
        CodecStatus.arrayDataSettings(10).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(11).MasterHeading = "System"
        CodecStatus.arrayDataSettings(11).strTitle = "SpeedDialRedial_FrontInputValue"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(14)
        CodecStatus.arrayDataSettings(11).collOptions = tempCodecType.collOptions

        CodecStatus.arrayDataSettings(12).MasterHeading = "System"
        CodecStatus.arrayDataSettings(12).strTitle = "ImuxMode"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(7)
        CodecStatus.arrayDataSettings(12).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(13).MasterHeading = "System"
        CodecStatus.arrayDataSettings(13).strTitle = "DialTimeout"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(8)
        CodecStatus.arrayDataSettings(13).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(14).MasterHeading = "System"
        CodecStatus.arrayDataSettings(14).strTitle = "AutoSetup"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(11)
        CodecStatus.arrayDataSettings(14).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(15).MasterHeading = "System"
        CodecStatus.arrayDataSettings(15).strTitle = "AutoSync"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(10)
        CodecStatus.arrayDataSettings(15).collOptions = tempCodecType.collOptions
        CodecStatus.arrayDataSettings(16).MasterHeading = "System"
        CodecStatus.arrayDataSettings(16).strTitle = "SendCallingNumber"
        tempCodecType = CodecTypeHolder.collAdditionalDataTypes(9)
        CodecStatus.arrayDataSettings(16).collOptions = tempCodecType.collOptions

        CodecStatus.arrayDataSettings(17).MasterHeading = "Alarms"
        CodecStatus.arrayDataSettings(17).strTitle = "Alarms"

        ' These are the same three strings AnalyzeStatus writes as the network mode value.
        CodecStatus.clsGenNetworkMode.collOptions.Add("ISDN")
        CodecStatus.clsGenNetworkMode.collOptions.Add("X21 Slave")
        CodecStatus.clsGenNetworkMode.collOptions.Add("X21 Master")

    End Sub

    ''' <summary>
    ''' Applies a settings form for one page, "Network", "Audio" or "System", given as key=value
    ''' pairs joined by "&amp;". Each setting is compared with CodecStatus, and only changed ones
    ''' are sent. Every send first records a pending command (code, time, client address) so
    ''' CheckResponseAnnouncements can route the codec's acknowledgement back to that client.
    ''' CodecStatus is updated right after sending, before any acknowledgement; the next poll of the
    ''' matching read code overwrites it with the codec's own value.
    ''' </summary>
    Friend Overrides Sub ChangeSettings(ByVal strData As String, ByVal strType As String, ByVal strCallingIP As String)
        Dim tempAudioSettings As structAudioSettings
        Dim tempNetSettings As structNetSettings
        Dim tempSystemSettings As structSystemSettings


        Dim tempCommand As structPendCommands
        tempCommand = New structPendCommands

        Select Case strType
            Case "Network"
                Dim arrayHandles() As String
                Dim strHold() As String
                Dim boolSpidsReceived As Boolean
                Dim boolLinesReceived As Boolean
                Dim boolSpeedChanged As Boolean
                Dim boolLinesChanged As Boolean
                Dim boolSpidsChanged As Boolean
                boolSpidsReceived = False
                boolLinesReceived = False
                boolSpeedChanged = False
                boolLinesChanged = False
                boolSpidsChanged = False
                ' Keys outside the listed names are ignored, as are pairs that do not split into
                ' exactly two parts.
                With tempNetSettings
                    ReDim .arraySpids(9)
                    ReDim .arrayLineNum(9)
                    arrayHandles = Split(strData, "&")
                    Dim strHandle As String
                    For Each strHandle In arrayHandles
                        strHold = Split(strHandle, "=")
                        If strHold.Length = 2 Then
                            Select Case LCase(strHold(0))
                                Case "unitmode"
                                    ' Mode text matching none of the three choices keeps Mode at
                                    ' 0.
                                    .strMode = Trim(strHold(1))
                                    Select Case LCase(strHold(1))
                                        Case "x21 master"
                                            .Mode = 1
                                        Case "x21 slave"
                                            .Mode = 2
                                        Case "isdn"
                                            .Mode = 0
                                    End Select
                                Case "currentlinespeed"
                                    .strCLSpeed = Trim(strHold(1))
                                    Select Case LCase(strHold(1))
                                        Case "56k"
                                            .CLSpeed = 0
                                        Case "64k"
                                            .CLSpeed = 1
                                    End Select
                                Case "defaultlinespeed"
                                    .strDLSpeed = Trim(strHold(1))
                                    Select Case LCase(strHold(1))
                                        Case "56k"
                                            .DLSpeed = 0
                                        Case "64k"
                                            .DLSpeed = 1
                                    End Select
                                ' The digits after the key name pick the array slot:
                                ' "spid03".Substring(5) is "3" and "ldn03".Substring(4) is "3".
                                Case "spid01", "spid02", "spid03", "spid04", "spid05", "spid06", "spid07", "spid08"
                                    boolSpidsReceived = True
                                    Dim tempnum As Integer
                                    tempnum = Val(strHold(0).Substring(5))
                                    .arraySpids(tempnum) = strHold(1)
                                Case "ldn01", "ldn02", "ldn03", "ldn04", "ldn05", "ldn06", "ldn07", "ldn08"
                                    boolLinesReceived = True
                                    Dim tempnum As Integer
                                    tempnum = Val(strHold(0).Substring(4))
                                    .arrayLineNum(tempnum) = strHold(1)
                            End Select
                        End If
                    Next
                    ' A change of network mode is refused with an error message to the client, and
                    ' no frame is sent for it.
                    If LCase(.strMode) <> LCase(CodecStatus.clsGenNetworkMode.strValue) Then
                        If LCase(.strMode) <> "unknown" And Not LCase(.strMode) = "undefined" Then
                            ClientMaster.AddErrorMessageCue(strCallingIP, "Changing the Network Mode is currently not allowed by this software")
                        End If
                    End If
                    ' Either speed differing sets the one flag, because both speeds travel
                    ' together in a single code 021 command.
                    boolSpeedChanged = False
                    If LCase(.strCLSpeed) <> LCase(CodecStatus.arrayDataSettings(1).strValue) Then
                        If LCase(.strCLSpeed) <> "unknown" And Not LCase(.strCLSpeed) = "undefined" Then
                            boolSpeedChanged = True
                        End If
                    End If
                    If LCase(.strDLSpeed) <> LCase(CodecStatus.arrayDataSettings(2).strValue) Then
                        If LCase(.strDLSpeed) <> "unknown" And Not LCase(.strDLSpeed) = "undefined" Then
                            boolSpeedChanged = True
                        End If
                    End If
                    ' Stops at the first line whose number differs. Only that line is copied into
                    ' CodecStatus, but the command below sends all eight submitted numbers. The
                    ' SPID block works the same way.
                    If boolLinesReceived = True Then
                        Dim i As Integer
                        For i = 1 To 8
                            If .arrayLineNum(i) <> CodecStatus.arrayLines(i).strLDN Then
                                If LCase(.arrayLineNum(i)) <> "unknown" And Not LCase(.arrayLineNum(i)) = "undefined" Then
                                    CodecStatus.arrayLines(i).strLDN = .arrayLineNum(i)
                                    boolLinesChanged = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If boolSpidsReceived = True Then
                        Dim i As Integer
                        For i = 1 To 8
                            If .arraySpids(i) <> CodecStatus.arrayLines(i).strSpid Then
                                If LCase(.arraySpids(i)) <> "unknown" And Not LCase(.arraySpids(i)) = "undefined" Then
                                    CodecStatus.arrayLines(i).strSpid = .arraySpids(i)
                                    boolSpidsChanged = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End With
                ' A pending command expires after 10 seconds in the purge timer, so an
                ' acknowledgement that arrives later produces no message.
                Dim strDataToSend As String
                If boolSpeedChanged Then
                    tempCommand = Nothing
                    tempCommand.CommandNumber = 21
                    tempCommand.DateTime = Now
                    tempCommand.RequestingIP = strCallingIP
                    collPendCommands.Add(tempCommand)
                    ' The payload is the default speed digit followed by the current one; for
                    ' example, default 64k with current 56k gives "10".
                    strDataToSend = Trim(Str(tempNetSettings.DLSpeed)) & Trim(Str(tempNetSettings.CLSpeed))

                    CommObject.SendData(strCommandSendStart & strChainNumber & "021002" & strDataToSend & strCommandSendEnd)
                    CodecStatus.arrayDataSettings(1).strValue = tempNetSettings.strCLSpeed
                    CodecStatus.arrayDataSettings(2).strValue = tempNetSettings.strDLSpeed
                End If
                If boolLinesChanged Then
                    tempCommand = Nothing
                    tempCommand.CommandNumber = 25
                    tempCommand.DateTime = Now
                    tempCommand.RequestingIP = strCallingIP
                    collPendCommands.Add(tempCommand)
                    Dim holder As String
                    Dim strLen As String
                    holder = ""
                    strLen = ""
                    Dim i As Integer
                    ' The payload is the eight numbers, each ended by CR, and its length goes in a
                    ' three-digit field. Eight 10-character numbers give 88 characters, "088".
                    For i = 1 To 8
                        holder = holder & tempNetSettings.arrayLineNum(i) & ChrW(13)
                    Next
                    strLen = ReturnDigitString(Len(holder), 3)
                    CommObject.SendData(strCommandSendStart & strChainNumber & "025" & strLen & holder & strCommandSendEnd)
                End If
                If boolSpidsChanged Then
                    tempCommand = Nothing
                    tempCommand.CommandNumber = 27
                    tempCommand.DateTime = Now
                    tempCommand.RequestingIP = strCallingIP
                    collPendCommands.Add(tempCommand)
                    Dim holder As String
                    Dim strLen As String
                    holder = ""
                    strLen = ""
                    Dim i As Integer
                    For i = 1 To 8
                        holder = holder & tempNetSettings.arraySpids(i) & ChrW(13)
                    Next
                    strLen = ReturnDigitString(Len(holder), 3)
                    CommObject.SendData(strCommandSendStart & strChainNumber & "027" & strLen & holder & strCommandSendEnd)
                End If
            Case "Audio"
                Dim arrayHandles() As String
                Dim strHold() As String
                ' Compression, audio mode, loopback and AutoSync each have their own write code
                ' (031, 033, 035, 037) with a one-digit payload. These mirror the read codes 030
                ' to 036 polled through collStatLoops.
                arrayHandles = Split(strData, "&")
                For Each holder As String In arrayHandles
                    strHold = Split(holder, "=")
                    If strHold.Length = 2 Then
                        Select Case LCase(strHold(0))
                            Case "audio_compression"
                                tempAudioSettings.strCompAlg = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "apt-x16"
                                        tempAudioSettings.CompAlg = 0
                                    Case "eapt-x16"
                                        tempAudioSettings.CompAlg = 1
                                    Case "eapt-x20"
                                        tempAudioSettings.CompAlg = 2
                                    Case "eapt-x24"
                                        tempAudioSettings.CompAlg = 3
                                End Select
                            Case "audio_audiomode"
                                tempAudioSettings.strAudioMode = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "stereo"
                                        tempAudioSettings.AudioMode = 0
                                    Case "worldnet monofill"
                                        tempAudioSettings.AudioMode = 1
                                    Case "dual mono"
                                        tempAudioSettings.AudioMode = 2
                                End Select
                            Case "audio_loopback"
                                tempAudioSettings.strLoopback = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "off"
                                        tempAudioSettings.Loopback = 0
                                    Case "local loop"
                                        tempAudioSettings.Loopback = 1
                                    Case "remote loop"
                                        tempAudioSettings.Loopback = 2
                                    Case "apt loop"
                                        tempAudioSettings.Loopback = 3
                                    ' "apt loop" and "pcm loop" both send loopback digit 3.
                                    Case "pcm loop"
                                        tempAudioSettings.Loopback = 3
                                End Select
                            Case "audio_autosync"
                                tempAudioSettings.strAutoSync = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "off"
                                        tempAudioSettings.Autosync = 0
                                    Case "on"
                                        tempAudioSettings.Autosync = 1
                                End Select
                        End Select
                    End If
                Next
                ' Each audio setting is sent only when its text differs from the stored value,
                ' ignoring case and surrounding spaces.
                If LCase(Trim(tempAudioSettings.strCompAlg)) <> LCase(Trim(CodecStatus.arrayCompressionTypes(2).strValue)) Then
                    If LCase(Trim(tempAudioSettings.strCompAlg)) <> "unknown" And Not LCase(Trim(tempAudioSettings.strCompAlg)) = "undefined" Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 31
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = ""
                        strDataToSend = Trim(Str(tempAudioSettings.CompAlg))
                        CommObject.SendData(strCommandSendStart & strChainNumber & "031001" & strDataToSend & strCommandSendEnd)
                        ' Stores the submitted text as it was written on the form. The next code
                        ' 030 reply replaces it with the reply's own wording.
                        CodecStatus.arrayCompressionTypes(2).strValue = tempAudioSettings.strCompAlg
                    End If
                End If
                If LCase(Trim(tempAudioSettings.strAudioMode)) <> LCase(Trim(CodecStatus.arrayAudioMode(2).strValue)) Then
                    If LCase(Trim(tempAudioSettings.strAudioMode)) <> "unknown" And Not LCase(Trim(tempAudioSettings.strAudioMode)) = "undefined" Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 33
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = ""
                        strDataToSend = Trim(Str(tempAudioSettings.AudioMode))
                        CommObject.SendData(strCommandSendStart & strChainNumber & "033001" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayAudioMode(2).strValue = tempAudioSettings.strAudioMode
                    End If
                End If
                If LCase(Trim(tempAudioSettings.strLoopback)) <> LCase(Trim(CodecStatus.arrayLoopback(1).strValue)) Then
                    If LCase(Trim(tempAudioSettings.strLoopback)) <> "unknown" And Not LCase(Trim(tempAudioSettings.strLoopback)) = "undefined" Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 35
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = ""
                        strDataToSend = Trim(Str(tempAudioSettings.Loopback))
                        CommObject.SendData(strCommandSendStart & strChainNumber & "035001" & strDataToSend & strCommandSendEnd)
                        ' The submitted text, such as "Local Loop", stays in place until the next
                        ' code 034 reply writes its own wording, such as "Local".
                        CodecStatus.arrayLoopback(1).strValue = tempAudioSettings.strLoopback
                    End If
                End If
                If LCase(Trim(tempAudioSettings.strAutoSync)) <> LCase(Trim(CodecStatus.arrayDataSettings(15).strValue)) Then
                    If LCase(Trim(tempAudioSettings.strAutoSync)) <> "unknown" And Not LCase(Trim(tempAudioSettings.strAutoSync)) = "undefined" Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 37
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = ""
                        strDataToSend = Trim(Str(tempAudioSettings.Autosync))
                        CommObject.SendData(strCommandSendStart & strChainNumber & "037001" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(15).strValue = tempAudioSettings.strAutoSync
                    End If
                End If
            Case "System"
                Dim arrayHandles() As String
                Dim strHold() As String
                Dim boolRedialChanged As Boolean
                arrayHandles = Split(strData, "&")
                ' CompEmbed starts as "099999". Each embedded field replaces its own position with
                ' a digit, so any 9 left afterwards means a field was missing or not recognised.
                ' Position 1, aux data, starts at 0, so a missing aux data key means Off rather
                ' than an error.
                tempSystemSettings.CompEmbed = "099999"
                For Each holder As String In arrayHandles
                    strHold = Split(holder, "=")
                    If strHold.Length = 2 Then
                        Select Case LCase(strHold(0))
                            Case "system_dialtimeout"
                                tempSystemSettings.strDialTimeout = Trim(strHold(1))
                            Case "system_remotestatusinput"
                                tempSystemSettings.compRemoteStatIn = Trim(strHold(1))
                            Case "system_embedded_channel"
                                tempSystemSettings.strEmbedChannel = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "auxright-tcleft"
                                        ' The Mid statement overwrites one character in place;
                                        ' positions 1 to 6 are aux data, timecode, channel, remote
                                        ' status, remote status input and contacts.
                                        Mid(tempSystemSettings.CompEmbed, 3, 1) = "0"
                                    Case "auxleft-tcright"
                                        Mid(tempSystemSettings.CompEmbed, 3, 1) = "1"
                                End Select
                            Case "system_embedded_contacts"
                                tempSystemSettings.strEmbedContacts = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "no"
                                        Mid(tempSystemSettings.CompEmbed, 6, 1) = "0"
                                    Case "nc"
                                        Mid(tempSystemSettings.CompEmbed, 6, 1) = "1"
                                End Select
                            Case "system_embedded_timecode"
                                tempSystemSettings.strEmbedTimeCode = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "off"
                                        Mid(tempSystemSettings.CompEmbed, 2, 1) = "0"
                                    Case "normal"
                                        Mid(tempSystemSettings.CompEmbed, 2, 1) = "1"
                                    Case "compressed"
                                        Mid(tempSystemSettings.CompEmbed, 2, 1) = "2"
                                End Select
                            Case "system_embedded_remotestatin"
                                tempSystemSettings.strEmbedRemoteStatIn = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "rear"
                                        Mid(tempSystemSettings.CompEmbed, 5, 1) = "0"
                                    Case "front"
                                        Mid(tempSystemSettings.CompEmbed, 5, 1) = "1"
                                End Select
                            Case "system_embedded_auxdata"
                                tempSystemSettings.strEmbedAuxData = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "off"
                                        Mid(tempSystemSettings.CompEmbed, 1, 1) = "0"
                                    Case "1200"
                                        Mid(tempSystemSettings.CompEmbed, 1, 1) = "1"
                                    Case "2400"
                                        Mid(tempSystemSettings.CompEmbed, 1, 1) = "2"
                                    Case "4800"
                                        Mid(tempSystemSettings.CompEmbed, 1, 1) = "3"
                                    Case "9600"
                                        Mid(tempSystemSettings.CompEmbed, 1, 1) = "4"
                                End Select
                            Case "system_embedded_remotestat"
                                tempSystemSettings.strEmbedRemoteStat = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "off"
                                        Mid(tempSystemSettings.CompEmbed, 4, 1) = "0"
                                    Case "on"
                                        Mid(tempSystemSettings.CompEmbed, 4, 1) = "1"
                                End Select
                            ' AutoSetup, send calling number and redial arrive as "true" or
                            ' "false" and are stored as "On" or "Off", the texts the reply
                            ' decoders write.
                            Case "system_autosetup"
                                Select Case LCase(Trim(strHold(1)))
                                    Case "false"
                                        tempSystemSettings.strAutoSetup = "Off"
                                        tempSystemSettings.compAutoSetup = "0"
                                    Case "true"
                                        tempSystemSettings.strAutoSetup = "On"
                                        tempSystemSettings.compAutoSetup = "1"
                                End Select
                            Case "system_imuxmode"
                                tempSystemSettings.strImuxMode = Trim(strHold(1))
                                Select Case LCase(Trim(strHold(1)))
                                    Case "clear mode"
                                        tempSystemSettings.compImuxMode = "0"
                                    Case "imux on"
                                        tempSystemSettings.compImuxMode = "1"
                                End Select
                            Case "system_sendcallingnumber"
                                Select Case LCase(Trim(strHold(1)))
                                    Case "false"
                                        tempSystemSettings.compSendCalling = "0"
                                        tempSystemSettings.strSendCalling = "Off"
                                    Case "true"
                                        tempSystemSettings.compSendCalling = "1"
                                        tempSystemSettings.strSendCalling = "On"
                                End Select
                            Case "system_speeddialredial_redial"
                                Select Case LCase(Trim(strHold(1)))
                                    Case "false"
                                        tempSystemSettings.compRedialRedial = "0"
                                        tempSystemSettings.strRedialRedial = "Off"
                                    Case "true"
                                        tempSystemSettings.compRedialRedial = "1"
                                        tempSystemSettings.strRedialRedial = "On"
                                End Select
                            ' Only the first character's numeric value is kept: "7" stays "7",
                            ' "12" becomes "1", and a value starting with a non-digit becomes "0".
                            Case "system_speeddialredial_frontinputvalue"
                                tempSystemSettings.compRedialValue = Trim(strHold(1))
                                If Len(tempSystemSettings.compRedialValue) <> 0 Then
                                    tempSystemSettings.compRedialValue = Trim(Str(Val(Left(tempSystemSettings.compRedialValue, 1))))
                                End If
                        End Select
                    End If
                Next
                ' Each System setting below is sent only when it is present, is not "unknown" or
                ' "undefined", and differs from the stored value. The comparison with Nothing also
                ' rules out an empty value.
                If Trim(LCase(tempSystemSettings.strDialTimeout)) <> "unknown" And Not Trim(tempSystemSettings.strDialTimeout) = "undefined" And tempSystemSettings.strDialTimeout <> Nothing Then
                    If Trim(LCase(tempSystemSettings.strDialTimeout)) <> Trim(LCase(CodecStatus.arrayDataSettings(13).strValue)) Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 23
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        ' The dial timeout goes under code 023 in a two-character field.
                        strDataToSend = ReturnDigitString(Val(tempSystemSettings.strDialTimeout), 2)
                        CommObject.SendData(strCommandSendStart & strChainNumber & "023002" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(13).strValue = tempSystemSettings.strDialTimeout
                    End If
                End If
                ' Remote status inputs use code 011 with the same two-character field as the dial
                ' timeout.
                If LCase(tempSystemSettings.compRemoteStatIn) <> "unknown" And LCase(tempSystemSettings.compRemoteStatIn) <> "undefined" And LCase(tempSystemSettings.compRemoteStatIn) <> Nothing Then
                    If Trim(LCase(tempSystemSettings.compRemoteStatIn)) <> Trim(LCase(CodecStatus.arrayDataSettings(9).strValue)) Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 11
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = ReturnDigitString(Val(tempSystemSettings.compRemoteStatIn), 2)
                        CommObject.SendData(strCommandSendStart & strChainNumber & "011002" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(9).strValue = tempSystemSettings.compRemoteStatIn
                    End If
                End If
                If LCase(tempSystemSettings.strAutoSetup) <> "unknown" And LCase(tempSystemSettings.strAutoSetup) <> "undefined" And LCase(tempSystemSettings.strAutoSetup) <> Nothing Then
                    If Trim(LCase(tempSystemSettings.strAutoSetup)) <> Trim(LCase(CodecStatus.arrayDataSettings(14).strValue)) Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 39
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = tempSystemSettings.compAutoSetup
                        CommObject.SendData(strCommandSendStart & strChainNumber & "039001" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(14).strValue = tempSystemSettings.strAutoSetup
                    End If
                End If
                If LCase(tempSystemSettings.strImuxMode) <> "unknown" And LCase(tempSystemSettings.strImuxMode) <> "undefined" And LCase(tempSystemSettings.strImuxMode) <> Nothing Then
                    If Trim(LCase(tempSystemSettings.strImuxMode)) <> Trim(LCase(CodecStatus.arrayDataSettings(12).strValue)) Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 19
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = tempSystemSettings.compImuxMode
                        CommObject.SendData(strCommandSendStart & strChainNumber & "019001" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(12).strValue = tempSystemSettings.strImuxMode
                    End If
                End If
                If Trim(LCase(tempSystemSettings.strSendCalling)) <> "unknown" And Trim(LCase(tempSystemSettings.strSendCalling)) <> "undefined" And Trim(LCase(tempSystemSettings.strSendCalling)) <> Nothing Then
                    If Trim(LCase(tempSystemSettings.strSendCalling)) <> Trim(LCase(CodecStatus.arrayDataSettings(16).strValue)) Then
                        tempCommand = Nothing
                        tempCommand.CommandNumber = 29
                        tempCommand.DateTime = Now
                        tempCommand.RequestingIP = strCallingIP
                        collPendCommands.Add(tempCommand)
                        Dim strDataToSend As String
                        strDataToSend = tempSystemSettings.compSendCalling
                        CommObject.SendData(strCommandSendStart & strChainNumber & "029001" & strDataToSend & strCommandSendEnd)
                        CodecStatus.arrayDataSettings(16).strValue = tempSystemSettings.strSendCalling
                    End If
                End If
                ' The redial flag and the front input value share code 013, so a change to either
                ' sends both: the flag digit followed by the value digit. For example, On with 3
                ' gives "13".
                If Trim(LCase(tempSystemSettings.strRedialRedial)) <> "unknown" And Trim(LCase(tempSystemSettings.strRedialRedial)) <> "undefined" And LCase(tempSystemSettings.strRedialRedial) <> Nothing Then
                    If LCase(tempSystemSettings.strRedialRedial) <> LCase(CodecStatus.arrayDataSettings(10).strValue) Then
                        boolRedialChanged = True
                    End If
                End If
                If LCase(tempSystemSettings.compRedialValue) <> "unknown" And LCase(tempSystemSettings.compRedialValue) <> "undefined" And LCase(tempSystemSettings.compRedialValue) <> Nothing Then
                    If LCase(Trim(tempSystemSettings.compRedialValue)) <> LCase(Trim(CodecStatus.arrayDataSettings(11).strValue)) Then
                        boolRedialChanged = True
                    End If
                End If
                If boolRedialChanged = True Then
                    tempCommand = Nothing
                    tempCommand.CommandNumber = 13
                    tempCommand.DateTime = Now
                    tempCommand.RequestingIP = strCallingIP
                    collPendCommands.Add(tempCommand)
                    Dim strDataToSend As String
                    strDataToSend = tempSystemSettings.compRedialRedial & tempSystemSettings.compRedialValue
                    CommObject.SendData(strCommandSendStart & strChainNumber & "013002" & strDataToSend & strCommandSendEnd)
                    CodecStatus.arrayDataSettings(10).strValue = tempSystemSettings.strRedialRedial
                    CodecStatus.arrayDataSettings(11).strValue = tempSystemSettings.compRedialValue
                End If
                ' Embedded settings travel together as one six-digit code 009 command. If any
                ' position is still 9, the form was incomplete and only an error message goes
                ' back. Otherwise the current CodecStatus values are encoded the same way, and the
                ' command is sent only if the two codes differ. Example: Off, Normal,
                ' AuxLeft-TCRight, On, Front, NC give "011111".
                If LCase(tempSystemSettings.CompEmbed) <> "unknown" And LCase(tempSystemSettings.CompEmbed) <> "undefined" Then
                    If InStr(CStr(tempSystemSettings.CompEmbed), "9") > 0 Then
                        ClientMaster.AddErrorMessageCue(strCallingIP, "Embedded Settings are not Valid!")
                    Else
                        Dim strDataToSend As String
                        ' A current value matching no option encodes as 0, the same digit as the
                        ' first option.
                        Select Case LCase(CodecStatus.arrayDataSettings(3).strValue)
                            Case "off"
                                strDataToSend = "0"
                            Case "1200"
                                strDataToSend = "1"
                            Case "2400"
                                strDataToSend = "2"
                            Case "4800"
                                strDataToSend = "3"
                            Case "9600"
                                strDataToSend = "4"
                            Case Else
                                strDataToSend = "0"
                        End Select
                        Select Case LCase(CodecStatus.arrayDataSettings(4).strValue)
                            Case "off"
                                strDataToSend = strDataToSend & "0"
                            Case "normal"
                                strDataToSend = strDataToSend & "1"
                            Case "compressed"
                                strDataToSend = strDataToSend & "2"
                            Case Else
                                strDataToSend = strDataToSend & "0"
                        End Select
                        Select Case LCase(CodecStatus.arrayDataSettings(5).strValue)
                            Case "auxright-tcleft"
                                strDataToSend = strDataToSend & "0"
                            Case "auxleft-tcright"
                                strDataToSend = strDataToSend & "1"
                            Case Else
                                strDataToSend = strDataToSend & "0"
                        End Select
                        Select Case LCase(CodecStatus.arrayDataSettings(6).strValue)
                            Case "off"
                                strDataToSend = strDataToSend & "0"
                            Case "on"
                                strDataToSend = strDataToSend & "1"
                            Case Else
                                strDataToSend = strDataToSend & "0"
                        End Select
                        Select Case LCase(CodecStatus.arrayDataSettings(7).strValue)
                            Case "rear"
                                strDataToSend = strDataToSend & "0"
                            Case "front"
                                strDataToSend = strDataToSend & "1"
                            Case Else
                                strDataToSend = strDataToSend & "0"
                        End Select
                        Select Case LCase(CodecStatus.arrayDataSettings(8).strValue)
                            Case "no"
                                strDataToSend = strDataToSend & "0"
                            Case "nc"
                                strDataToSend = strDataToSend & "1"
                            Case Else
                                strDataToSend = strDataToSend & "0"
                        End Select
                        If tempSystemSettings.CompEmbed <> strDataToSend Then
                            tempCommand = Nothing
                            tempCommand.CommandNumber = 9
                            tempCommand.DateTime = Now
                            tempCommand.RequestingIP = strCallingIP
                            collPendCommands.Add(tempCommand)
                            strDataToSend = tempSystemSettings.CompEmbed
                            CommObject.SendData(strCommandSendStart & strChainNumber & "009006" & strDataToSend & strCommandSendEnd)
                            ' All six embedded texts are copied back together, matching the six
                            ' digits just sent.
                            CodecStatus.arrayDataSettings(3).strValue = tempSystemSettings.strEmbedAuxData
                            CodecStatus.arrayDataSettings(4).strValue = tempSystemSettings.strEmbedTimeCode
                            CodecStatus.arrayDataSettings(5).strValue = tempSystemSettings.strEmbedChannel
                            CodecStatus.arrayDataSettings(6).strValue = tempSystemSettings.strEmbedRemoteStat
                            CodecStatus.arrayDataSettings(7).strValue = tempSystemSettings.strEmbedRemoteStatIn
                            CodecStatus.arrayDataSettings(8).strValue = tempSystemSettings.strEmbedContacts
                        End If
                    End If
                End If
        End Select
    End Sub

    Friend Overrides Sub DialLine(ByVal strData As String)
        If Len(strData) > 2 Then
            Dim arrayHandle() As String
            ' Only the part between the first and second "_" is dialled, so "3_12_34" dials "12".
            arrayHandle = Split(strData, "_")
            If arrayHandle.Length > 1 Then
                Dim lineNum As Integer
                lineNum = Val(arrayHandle(0))
                If lineNum > 0 And lineNum < 9 Then
                    Dim strDataToSend As String
                    strDataToSend = Trim(Str(lineNum))
                    strDataToSend = strDataToSend & arrayHandle(1) & Chr(13)
                    Dim strLen As String
                    strLen = ReturnDigitString(Len(strDataToSend), 3)
                    strDataToSend = strCommandSendStart & strChainNumber & "003" & strLen & strDataToSend & strCommandSendEnd
                    CommObject.SendData(strDataToSend)
                    CodecStatus.arrayLines(lineNum).strStatus = "Connecting"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requests one codec speed-dial entry for editing, from text of the form "NN-name" where NN is
    ''' a two-digit index from 0 to 24. A pending record keyed by client address and index is added
    ''' unless one already exists, and then code 016 is sent. AnalyzeCodecSerialData fills the
    ''' record from the reply by matching the name, and GetPendingAutoDialEdit later renders and
    ''' removes it. The name after "-" must equal the codec's stored name, ignoring case and
    ''' surrounding spaces, or the record stays unfilled.
    ''' </summary>
    Friend Overrides Sub PullAutoDialInfo(ByVal strData As String, ByVal RequestIP As String)
        Dim arrayLooseData() As String
        arrayLooseData = Split(strData, "-")
        If arrayLooseData.Length > 1 Then
            If Len(arrayLooseData(0)) = 2 Then
                Dim index As Integer
                Dim strIndex As String
                strIndex = arrayLooseData(0)
                index = Val(strIndex)
                If index >= 0 And index < 25 Then
                    Dim boolFound As Boolean
                    Dim PendingAutoDialHandle As structPendingEditAutodials
                    ' Looks for an existing record for the same client and index, so repeated
                    ' requests do not add duplicates.
                    For Each PendingAutoDialHandle In collPendingEditAutodials
                        If PendingAutoDialHandle.RequestingIP = RequestIP And PendingAutoDialHandle.intIndex = index Then
                            boolFound = True
                            Exit For
                        End If
                    Next
                    ' A new record starts with empty setting and number arrays, so the page can
                    ' still be rendered if the reply has not yet arrived.
                    If boolFound = False Then
                        ReDim PendingAutoDialHandle.DataArray(5)
                        ReDim PendingAutoDialHandle.NumberArray(8)
                        PendingAutoDialHandle.RequestingIP = RequestIP
                        PendingAutoDialHandle.strName = arrayLooseData(1)
                        PendingAutoDialHandle.intIndex = index
                        collPendingEditAutodials.Add(PendingAutoDialHandle)
                    End If
                    Dim strDataToSend As String
                    ' The two index digits are sent as received, so "07" addresses entry 7.
                    strDataToSend = strCommandSendStart & strChainNumber & "016002" & strIndex & strCommandSendEnd
                    CommObject.SendData(strDataToSend)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders the pending edit record for this client and index into strPageData, then removes it
    ''' whether or not the codec's reply has filled it. Each PullAutoDialInfo request is therefore
    ''' answered at most once. The input uses the same "NN-name" form.
    ''' </summary>
    Friend Overrides Sub GetPendingAutoDialEdit(ByVal strData As String, ByVal RequestIP As String, ByRef strPageData As String)
        Dim arrayLooseData() As String
        arrayLooseData = Split(strData, "-")
        If arrayLooseData.Length > 1 Then
            If Len(arrayLooseData(0)) = 2 Then
                Dim strHolder As String
                Dim intHolder As Integer
                Dim tempPendingAutodial As structPendingEditAutodials
                Dim boolFound As Boolean
                strHolder = arrayLooseData(0)
                intHolder = Val(strHolder)
                If intHolder >= 0 And intHolder < 25 Then
                    Dim x As Integer
                    For x = 1 To collPendingEditAutodials.Count
                        tempPendingAutodial = collPendingEditAutodials.Item(x)
                        If tempPendingAutodial.RequestingIP = RequestIP And tempPendingAutodial.intIndex = intHolder Then
                            boolFound = True
                            Exit For
                        End If
                    Next
                    ' x still holds the position of the match, because the loop was left with Exit
                    ' For.
                    If boolFound = True Then
                        ReplaceAutoEditData(strPageData, tempPendingAutodial)
                        collPendingEditAutodials.Remove(x)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders an entry of the server-side APT speed-dial list in collAutoLists into the edit page.
    ''' Stored texts are translated into the same setting digits the codec uses, and the audio mode
    ''' code is computed from them and the number count. The shared verify and render steps are then
    ''' reused. In the "NN-..." input, index 0 is collection item 1.
    ''' </summary>
    Friend Overrides Sub FillServerAutoDialData(ByVal strData As String, ByRef strPageData As String)
        Dim AutoDialStructureToModify As structPendingEditAutodials
        ReDim AutoDialStructureToModify.DataArray(5)
        ReDim AutoDialStructureToModify.NumberArray(8)
        Dim arrayLooseData() As String
        Dim AutoDialData As structAPTAutoDial
        Dim boolFound As Boolean
        Dim HoldAutoDials As structAutoDials

        boolFound = False
        For Each HoldAutoDials In collAutoLists
            If HoldAutoDials.ListType = enumAutoDialListType.enmelAPTList Then
                boolFound = True
                Exit For
            End If
        Next
        If boolFound = True Then
            arrayLooseData = Split(strData, "-")
            If arrayLooseData.Length > 1 Then
                Dim index As Integer
                Dim intcount As Integer
                index = Val(arrayLooseData(0))
                If HoldAutoDials.collDialList.Count > index Then
                    AutoDialData = HoldAutoDials.collDialList.Item(index + 1)
                    AutoDialStructureToModify.intIndex = index
                    AutoDialStructureToModify.strName = AutoDialData.Name
                    Select Case LCase(AutoDialData.LineSpeed)
                        Case "56k"
                            AutoDialStructureToModify.DataArray(0) = "0"
                        Case "64k"
                            AutoDialStructureToModify.DataArray(0) = "1"
                    End Select
                    Select Case LCase(AutoDialData.Algorythm)
                        Case "apt-x16"
                            AutoDialStructureToModify.DataArray(1) = "0"
                        Case "eapt-x16"
                            AutoDialStructureToModify.DataArray(1) = "1"
                        Case "eapt-x20"
                            AutoDialStructureToModify.DataArray(1) = "2"
                        Case "eapt-x24"
                            AutoDialStructureToModify.DataArray(1) = "3"
                    End Select
                    ' DataArray(2) carries the apt-X16 mode digit. With apt-X16 ("0") it is "1"
                    ' for dual destination and "2" for clear mode; in every other case it is "0".
                    Select Case LCase(AutoDialData.AudioMode)
                        Case "mono"
                            If AutoDialStructureToModify.DataArray(1) = "0" Then
                                AutoDialStructureToModify.DataArray(2) = "0"
                            Else
                                AutoDialStructureToModify.DataArray(2) = "0"
                            End If
                        Case "dual destination"
                            If AutoDialStructureToModify.DataArray(1) = "0" Then
                                AutoDialStructureToModify.DataArray(2) = "1"
                            Else
                                AutoDialStructureToModify.DataArray(2) = "0"
                            End If
                        Case "stereo"
                            If AutoDialStructureToModify.DataArray(1) = "0" Then
                                AutoDialStructureToModify.DataArray(2) = "0"
                            Else
                                AutoDialStructureToModify.DataArray(2) = "0"
                            End If
                        Case "clear mode"
                            If AutoDialStructureToModify.DataArray(1) = "0" Then
                                AutoDialStructureToModify.DataArray(2) = "2"
                            Else
                                AutoDialStructureToModify.DataArray(2) = "0"
                            End If
                    End Select
                    ' Holds the stored mode text only until GetAudioMode replaces it with the
                    ' two-digit code below.
                    AutoDialStructureToModify.DataArray(4) = AutoDialData.AudioMode
                    For intcount = 0 To 7
                        AutoDialStructureToModify.NumberArray(intcount) = AutoDialData.DialNumber(intcount)
                    Next
                    Dim holderval As Integer
                    Dim intHolder As Integer
                    holderval = 0
                    For intHolder = 0 To 7
                        If Trim(AutoDialStructureToModify.NumberArray(intHolder)) <> "" Then
                            holderval = holderval + 1
                        End If
                    Next
                    AutoDialStructureToModify.DataArray(4) = ReturnDigitString(GetAudioMode(AutoDialStructureToModify.DataArray(0), AutoDialStructureToModify.DataArray(1), AutoDialStructureToModify.DataArray(4), holderval), 2)
                    VerifyAutoDialToStore(AutoDialStructureToModify, holderval)
                    ' AutoSync is applied after verification, so the stored value shows even where
                    ' VerifyAutoDialToStore would have cleared it. ReplaceAutoEditData displays it
                    ' only when the algorithm digit is "0".
                    Select Case LCase(AutoDialData.AutoSync)
                        Case "off"
                            AutoDialStructureToModify.DataArray(3) = "0"
                        Case "on"
                            AutoDialStructureToModify.DataArray(3) = "1"
                    End Select
                    ReplaceAutoEditData(strPageData, AutoDialStructureToModify)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves an edit form into the server-side APT speed-dial list and writes the list out with
    ''' WriteAutoDialList. Values are stored as the submitted text, not converted into digits. An
    ''' index of -1, the value when the form has no "editindex", appends a new entry. Otherwise the
    ''' entry at collection position Index + 1 is replaced. If no APT list exists, nothing is
    ''' stored.
    ''' </summary>
    Friend Overrides Sub StoreServerAutoDial(ByVal strParam As String)
        Dim AutoDialData As structAPTAutoDial
        Dim arrayOuterSplit(), arrayInnerSplit() As String
        AutoDialData.Index = -1
        AutoDialData.DialNumber = New String(8) {}
        arrayOuterSplit = Split(strParam, "&", , vbTextCompare)

        For Each strHandle As String In arrayOuterSplit
            arrayInnerSplit = Split(strHandle, "=", , vbTextCompare)
            If arrayInnerSplit.Length > 1 Then
                Select Case LCase(arrayInnerSplit(0))
                    Case "editindex"
                        AutoDialData.Index = arrayInnerSplit(1)
                    Case "editname"
                        AutoDialData.Name = arrayInnerSplit(1)
                    Case "linespeed"
                        AutoDialData.LineSpeed = arrayInnerSplit(1)
                    Case "algorythm"
                        AutoDialData.Algorythm = arrayInnerSplit(1)
                    Case "aptx16mode"
                        AutoDialData.APTX16Mode = arrayInnerSplit(1)
                    Case "audiomode"
                        AutoDialData.AudioMode = arrayInnerSplit(1)
                    Case "autosync"
                        AutoDialData.AutoSync = arrayInnerSplit(1)
                    Case "dialnum01"
                        AutoDialData.DialNumber(0) = arrayInnerSplit(1)
                    Case "dialnum02"
                        AutoDialData.DialNumber(1) = arrayInnerSplit(1)
                    Case "dialnum03"
                        AutoDialData.DialNumber(2) = arrayInnerSplit(1)
                    Case "dialnum04"
                        AutoDialData.DialNumber(3) = arrayInnerSplit(1)
                    Case "dialnum05"
                        AutoDialData.DialNumber(4) = arrayInnerSplit(1)
                    Case "dialnum06"
                        AutoDialData.DialNumber(5) = arrayInnerSplit(1)
                    Case "dialnum07"
                        AutoDialData.DialNumber(6) = arrayInnerSplit(1)
                    Case "dialnum08"
                        AutoDialData.DialNumber(7) = arrayInnerSplit(1)
                End Select
            End If
        Next
        Dim boolGot As Boolean
        Dim tempCollAutos As structAutoDials
        boolGot = False
        For Each tempCollAutos In collAutoLists
            If tempCollAutos.ListType = enumAutoDialListType.enmelAPTList Then
                boolGot = True
                Exit For
            End If
        Next
        If boolGot = True Then
            If AutoDialData.Index = -1 Then
                tempCollAutos.collDialList.Add(AutoDialData)
            Else
                ReplaceCollElement(tempCollAutos.collDialList, AutoDialData, CInt(AutoDialData.Index + 1))
            End If
            WriteAutoDialList(enumAutoDialListType.enmelAPTList)
        End If
    End Sub

    ''' <summary>
    ''' Removes entry "NN-..." from the server-side APT list, at collection position NN + 1, and
    ''' writes the list back.
    ''' </summary>
    Friend Overrides Sub RemoveServerAutodial(ByVal strParam As String)
        Dim AutoDialHoldingObject As structAutoDials
        Dim arrayDataHolder() As String
        arrayDataHolder = Split(strParam, "-", , vbTextCompare)
        If arrayDataHolder.Length > 1 Then
            Dim index As Integer
            Dim boolHold As Boolean
            index = Val(arrayDataHolder(0))
            boolHold = False
            For Each AutoDialHoldingObject In collAutoLists
                If AutoDialHoldingObject.ListType = enumAutoDialListType.enmelAPTList Then
                    boolHold = True
                    Exit For
                End If
            Next
            If boolHold = True Then
                AutoDialHoldingObject.collDialList.Remove(index + 1)
                WriteAutoDialList(enumAutoDialListType.enmelAPTList)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dials a server-side APT entry by queueing a fixed sequence of frames: line speed (021),
    ''' compression (031), Imux (019), audio mode (033), AutoSync (037), then one dial (003) on line
    ''' i + 1 for each non-empty number. The frames are only queued here. timTimedCommands sends one
    ''' every 500 ms, so the setup commands go out before the dials and each dial waits for the
    ''' previous line to leave Connecting. No pending commands are recorded, so their
    ''' acknowledgements produce no client messages.
    ''' </summary>
    Friend Overrides Sub DialServerAutodial(ByVal strParam As String)
        Dim strDatahandle As String
        Dim tempDialObject As structAutoDials
        Dim arrayDataHolder() As String
        arrayDataHolder = Split(strParam, "-", , vbTextCompare)
        If arrayDataHolder.Length > 1 Then
            Dim index As Integer
            Dim boolHold As Boolean
            index = Val(arrayDataHolder(0))
            boolHold = False
            For Each tempDialObject In collAutoLists
                If tempDialObject.ListType = enumAutoDialListType.enmelAPTList Then
                    boolHold = True
                    Exit For
                End If
            Next
            If boolHold = True Then
                Dim DialData As structAPTAutoDial
                Dim i As Integer
                DialData = tempDialObject.collDialList.Item(index + 1)
                Select Case LCase(DialData.LineSpeed)
                    Case "56k"
                        ' Both speed digits, default and current, are set to the same value.
                        strDatahandle = strCommandSendStart & strChainNumber & "02100200" & strCommandSendEnd
                    Case "64k"
                        strDatahandle = strCommandSendStart & strChainNumber & "02100211" & strCommandSendEnd
                End Select
                collTimedCommands.Add(strDatahandle)
                Select Case LCase(DialData.Algorythm)
                    Case "apt-x16"
                        strDatahandle = strCommandSendStart & strChainNumber & "0310010" & strCommandSendEnd
                    Case "eapt-x16"
                        strDatahandle = strCommandSendStart & strChainNumber & "0310011" & strCommandSendEnd
                    Case "eapt-x20"
                        strDatahandle = strCommandSendStart & strChainNumber & "0310012" & strCommandSendEnd
                    Case "eapt-x24"
                        strDatahandle = strCommandSendStart & strChainNumber & "0310013" & strCommandSendEnd
                End Select
                collTimedCommands.Add(strDatahandle)
                ' Clear mode sends Imux digit 0; any other mode sends 1.
                If LCase(DialData.AudioMode) = "clear mode" Then
                    strDatahandle = strCommandSendStart & strChainNumber & "0190010" & strCommandSendEnd
                Else
                    strDatahandle = strCommandSendStart & strChainNumber & "0190011" & strCommandSendEnd
                End If
                collTimedCommands.Add(strDatahandle)
                ' Audio mode digit: stereo 0, mono and clear mode 1, and dual destination 2 with
                ' apt-X16 or 1 otherwise.
                Select Case LCase(DialData.AudioMode)
                    Case "mono"
                        strDatahandle = strCommandSendStart & strChainNumber & "0330011" & strCommandSendEnd
                    Case "stereo"
                        strDatahandle = strCommandSendStart & strChainNumber & "0330010" & strCommandSendEnd
                    Case "dual destination"
                        If LCase(DialData.Algorythm) = "apt-x16" Then
                            strDatahandle = strCommandSendStart & strChainNumber & "0330012" & strCommandSendEnd
                        Else
                            strDatahandle = strCommandSendStart & strChainNumber & "0330011" & strCommandSendEnd
                        End If
                    Case "clear mode"
                        strDatahandle = strCommandSendStart & strChainNumber & "0330011" & strCommandSendEnd
                End Select
                collTimedCommands.Add(strDatahandle)
                ' AutoSync is sent as stored only for apt-X16; every other algorithm sends 0.
                If LCase(DialData.Algorythm) = "apt-x16" Then
                    Select Case LCase(DialData.AutoSync)
                        Case "off"
                            strDatahandle = strCommandSendStart & strChainNumber & "0370010" & strCommandSendEnd
                        Case "on"
                            strDatahandle = strCommandSendStart & strChainNumber & "0370011" & strCommandSendEnd
                    End Select
                Else
                    strDatahandle = strCommandSendStart & strChainNumber & "0370010" & strCommandSendEnd
                End If
                collTimedCommands.Add(strDatahandle)
                For i = 0 To 7
                    strDatahandle = Trim(DialData.DialNumber(i))
                    If strDatahandle <> Nothing And Not strDatahandle = "" Then
                        ' Example: number "1234" in slot 2 gives the payload "3", "1234", CR, six
                        ' characters, so the frame carries code 003 with length "006".
                        strDatahandle = Trim(Str(i + 1)) & strDatahandle & ChrW(13)
                        Dim strLen As String
                        strLen = ReturnDigitString(Len(strDatahandle), 3)
                        strDatahandle = strCommandSendStart & strChainNumber & "003" & strLen & strDatahandle & strCommandSendEnd
                        collTimedCommands.Add(strDatahandle)
                    End If
                Next
                ' Starts the 500 ms sends; the tick handler stops the timer again when the queue
                ' runs empty.
                timTimedCommands.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the speed-dial edit page template by replacing its ***AutoEdit_...*** placeholders,
    ''' matched ignoring case. They become the index, the escaped name, select-option lists with the
    ''' stored choice marked, and the escaped dial numbers. The ***DEMOMODE*** marker is removed
    ''' only outside demo mode.
    ''' </summary>
    Private Sub ReplaceAutoEditData(ByRef strPage As String, ByVal DialData As structPendingEditAutodials)
        If boolDemoMode = False Then
            strPage = Replace(strPage, "***DEMOMODE***", "")
        End If
        Dim holderval As Integer
        Dim intHolder As Integer
        holderval = 0
        ' Counts the non-blank numbers, which DetermineAudioMode uses as the B-channel count.
        For intHolder = 0 To DialData.NumberArray.Length - 1
            If Trim(DialData.NumberArray(intHolder)) <> "" Then
                holderval = holderval + 1
            End If
        Next
        ' The index is rendered as two digits, the form PullAutoDialInfo and
        ' GetPendingAutoDialEdit expect back.
        strPage = Replace(strPage, "***AutoEdit_Index***", ReturnDigitString(DialData.intIndex, 2), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_Name***", HtmlText(DialData.strName), , , vbTextCompare)
        Dim strSelectedOption As String
        Dim strStoredOption As String
        strSelectedOption = ""
        strStoredOption = DialData.DataArray(0)
        Select Case strStoredOption
            Case "0"
                strSelectedOption = "<Option Selected>56k</Option><Option>64k</Option>"
            Case "1"
                strSelectedOption = "<Option>56k</Option><Option Selected>64k</Option>"
            Case Else
                strSelectedOption = "<Option Selected>56k</Option><Option>64k</Option>"
        End Select
        strPage = Replace(strPage, "***AutoEdit_LSpeed***", strSelectedOption, , , vbTextCompare)
        strSelectedOption = ""
        strStoredOption = DialData.DataArray(1)
        ' Algorithm digits 0 to 3 select their option; anything else, including an unset digit,
        ' selects "Unknown".
        Select Case strStoredOption
            Case "0"
                strSelectedOption = "<Option Selected>apt-X16</Option><Option>Eapt-X16</Option><Option>Eapt-X20</Option><Option>Eapt-X24</Option><Option>Unknown</Option>"
            Case "1"
                strSelectedOption = "<Option>apt-X16</Option><Option Selected>Eapt-X16</Option><Option>Eapt-X20</Option><Option>Eapt-X24</Option><Option>Unknown</Option>"
            Case "2"
                strSelectedOption = "<Option>apt-X16</Option><Option>Eapt-X16</Option><Option Selected>Eapt-X20</Option><Option>Eapt-X24</Option><Option>Unknown</Option>"
            Case "3"
                strSelectedOption = "<Option>apt-X16</Option><Option>Eapt-X16</Option><Option>Eapt-X20</Option><Option Selected>Eapt-X24</Option><Option>Unknown</Option>"
            Case Else
                strSelectedOption = "<Option>apt-X16</Option><Option>Eapt-X16</Option><Option>Eapt-X20</Option><Option>Eapt-X24</Option><Option Selected>Unknown</Option>"
        End Select
        strPage = Replace(strPage, "***AutoEdit_Algorythm***", strSelectedOption, , , vbTextCompare)
        strSelectedOption = ""
        ' Code "00" is what GetAudioMode yields when no table entry fits. The option is then
        ' chosen from the apt-X16 mode digit alone: 0 Mono, 1 Dual Destination, 2 Clear Mode, 3
        ' Stereo. Any other digit shows a combined "Mono/Stereo" entry plus "Unknown". All other
        ' codes are decoded by DetermineAudioMode.
        If DialData.DataArray(4) = "00" Then
            Dim strAPTX16Mode As String
            strAPTX16Mode = DialData.DataArray(2)
            Select Case strAPTX16Mode
                Case "0"
                    strSelectedOption = "<Option Selected>Mono</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option>"
                Case "1"
                    strSelectedOption = "<Option>Mono</Option><Option>Stereo</Option><Option Selected>Dual Destination</Option><Option>Clear Mode</Option>"
                Case "2"
                    strSelectedOption = "<Option>Mono</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option Selected>Clear Mode</Option>"
                Case "3"
                    strSelectedOption = "<Option>Mono</Option><Option Selected>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option>"
                Case Else
                    strSelectedOption = "<Option Selected>Mono/Stereo</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option><Option>Unknown</Option>"
            End Select
        Else
            Dim strTempAudio As String
            strTempAudio = DetermineAudioMode(Val(DialData.DataArray(1)), Val(DialData.DataArray(2)), Val(DialData.DataArray(4)), holderval)
            Select Case strTempAudio
                Case "Mono"
                    strSelectedOption = "<Option Selected>Mono</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option>"
                Case "Stereo"
                    strSelectedOption = "<Option>Mono</Option><Option Selected>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option>"
                Case "Dual Destination"
                    strSelectedOption = "<Option>Mono</Option><Option>Stereo</Option><Option Selected>Dual Destination</Option><Option>Clear Mode</Option>"
                Case "Clear Mode"
                    strSelectedOption = "<Option>Mono</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option Selected>Clear Mode</Option>"
                Case Else
                    strSelectedOption = "<Option Selected>Mono</Option><Option>Stereo</Option><Option>Dual Destination</Option><Option>Clear Mode</Option>"
            End Select
        End If
        strPage = Replace(strPage, "***AutoEdit_AudioMode***", strSelectedOption, , , vbTextCompare)
        strSelectedOption = ""
        Dim strSyncData As String
        ' AutoSync is shown only for apt-X16 ("0"); for every other algorithm Off is selected.
        If DialData.DataArray(1) = "0" Then
            strSyncData = DialData.DataArray(3)
            Select Case strSyncData
                Case "0"
                    strSelectedOption = "<Option Selected>Off</Option><Option>On</Option>"
                Case "1"
                    strSelectedOption = "<Option>Off</Option><Option Selected>On</Option>"
                Case Else
                    strSelectedOption = "<Option Selected>Off</Option><Option>On</Option>"
            End Select
        Else
            strSelectedOption = "<Option Selected>Off</Option><Option>On</Option>"
        End If
        strPage = Replace(strPage, "***AutoEdit_AutoSync***", strSelectedOption, , , vbTextCompare)
        ' Numbers go through HtmlText, so an unset slot renders as an empty value.
        strPage = Replace(strPage, "***AutoEdit_DialNum01***", HtmlText(DialData.NumberArray(0)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum02***", HtmlText(DialData.NumberArray(1)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum03***", HtmlText(DialData.NumberArray(2)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum04***", HtmlText(DialData.NumberArray(3)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum05***", HtmlText(DialData.NumberArray(4)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum06***", HtmlText(DialData.NumberArray(5)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum07***", HtmlText(DialData.NumberArray(6)), , , vbTextCompare)
        strPage = Replace(strPage, "***AutoEdit_DialNum08***", HtmlText(DialData.NumberArray(7)), , , vbTextCompare)
    End Sub

    ''' <summary>
    ''' Escapes text for HTML. The ampersand is replaced first so the entities added afterwards are
    ''' not escaped again, and Nothing becomes "". Example: a&lt;b &amp; "c" becomes a&amp;lt;b
    ''' &amp;amp; &amp;quot;c&amp;quot;.
    ''' </summary>
    Private Function HtmlText(ByVal strValue As String) As String
        If strValue Is Nothing Then
            Return ""
        End If
        strValue = Replace(strValue, "&", "&amp;")
        strValue = Replace(strValue, "<", "&lt;")
        strValue = Replace(strValue, ">", "&gt;")
        strValue = Replace(strValue, """", "&quot;")
        strValue = Replace(strValue, "'", "&#39;")
        Return strValue
    End Function

    ''' <summary>
    ''' Queues a message for one client address. If the address already has a queue, the message is
    ''' added to its collection, which the stored entry shares, and the queue's time is not
    ''' refreshed; the purge timer therefore still measures from when the queue was created.
    ''' Otherwise a new queue is created with the current time.
    ''' </summary>
    Friend Overrides Sub SetAnnouncement(ByVal strIPAddress As Object, ByVal strAnnouncement As Object)
        Dim AnnouncementHandler As structPendAnnouncements
        For Each AnnouncementHandler In collPendingAnnouncements
            If AnnouncementHandler.SendToIP = strIPAddress Then
                If AnnouncementHandler.collAnnouncement Is Nothing Then
                    AnnouncementHandler.collAnnouncement = New Collection
                End If
                AnnouncementHandler.collAnnouncement.Add(strAnnouncement)
                Exit Sub
            End If
        Next
        Dim tempStructure As structPendAnnouncements
        tempStructure = Nothing
        With tempStructure
            .SendToIP = strIPAddress
            .collAnnouncement = New Collection
            .DateTime = Now
            .collAnnouncement.Add(strAnnouncement)
            collPendingAnnouncements.Add(tempStructure)
        End With
    End Sub

    ''' <summary>
    ''' Goes through every queued message for the address and returns the last one reached, or a
    ''' single space when there is none. Nothing is removed here. Queues disappear only through the
    ''' 10-second purge, so repeated calls can return the same message.
    ''' </summary>
    Friend Overrides Function GetAnnouncements(ByVal strIPAddress As Object) As String
        Dim AnnouncementHandler As structPendAnnouncements
        Dim AnnouncementData As String
        AnnouncementData = ""
        Dim strHolder As String
        For Each AnnouncementHandler In collPendingAnnouncements
            If AnnouncementHandler.SendToIP = strIPAddress Then
                If AnnouncementHandler.collAnnouncement Is Nothing = False Then
                    For Each strHolder In AnnouncementHandler.collAnnouncement
                        AnnouncementData = strHolder
                    Next
                End If
            End If
        Next
        If AnnouncementData = "" Then
            AnnouncementData = " "
        End If
        GetAnnouncements = AnnouncementData
    End Function

    ''' <summary>
    ''' Turns a codec acknowledgement into a client message. Every pending command with this code,
    ''' newest first, sends strMessage to its requesting address. The message is added to that
    ''' address's queue, whose time is refreshed, or a new queue is created, and the command is then
    ''' removed. An acknowledgement with no pending command, such as one for the frames queued by
    ''' DialServerAutodial, produces no message.
    ''' </summary>
    Private Sub CheckResponseAnnouncements(ByVal intCommandNum As Integer, ByVal strMessage As String)
        Dim boolAdded As Boolean
        Dim i As Integer
        Dim tempAnnouncement As structPendAnnouncements
        ' Walks backwards because matched commands are removed inside the loop.
        For i = collPendCommands.Count To 1 Step -1
            Dim tempPendCommand As structPendCommands
            tempPendCommand = collPendCommands.Item(i)
            If tempPendCommand.CommandNumber = intCommandNum Then
                boolAdded = False
                Dim x As Integer
                For x = 1 To collPendingAnnouncements.Count
                    tempAnnouncement = collPendingAnnouncements.Item(x)
                    If tempAnnouncement.SendToIP = tempPendCommand.RequestingIP Then
                        boolAdded = True
                        Exit For
                    End If
                Next
                If boolAdded = False Then
                    tempAnnouncement = Nothing
                    With tempAnnouncement
                        .SendToIP = tempPendCommand.RequestingIP
                        .collAnnouncement = New Collection
                        .DateTime = Now
                        .collAnnouncement.Add(strMessage)
                        collPendingAnnouncements.Add(tempAnnouncement)
                    End With
                Else
                    ' The structure taken from the collection is a copy, so the refreshed time
                    ' takes effect only once ReplaceCollElement puts it back.
                    tempAnnouncement.collAnnouncement.Add(strMessage)
                    tempAnnouncement.DateTime = Now
                    ReplaceCollElement(collPendingAnnouncements, tempAnnouncement, x)
                End If
                collPendCommands.Remove(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a two-digit mode code back into the label shown on the edit page. Codes come in pairs,
    ''' even for 56k and odd for 64k, with the same meaning. For the dual-destination pairs the
    ''' label also depends on the B-channel count and on the algorithm being apt-X16 (0). Example:
    ''' code 5 with one number and algorithm 0 gives "Dual Destination", and with two numbers
    ''' "Stereo". Codes above 31 return Nothing, which ReplaceAutoEditData renders as Mono.
    ''' </summary>
    Private Function DetermineAudioMode(ByVal intAlgorythm As Integer, ByVal intaptX16Mode As Integer, ByVal intAudioMode As Integer, ByVal intNumBChannels As Integer) As String
        Select Case intAudioMode
            Case 0, 1
                Return "Mono"
            Case 2, 3
                If intAlgorythm = 0 Then
                    ' For codes 2 and 3, an apt-X16 mode digit of 1 marks clear mode.
                    ' VerifyAutoDialToStore stores the clear mode codes 42 and 43 in exactly this
                    ' form.
                    If intaptX16Mode = 1 Then
                        Return "Clear Mode"
                    Else
                        Return "Mono"
                    End If
                Else
                    Return "Mono"
                End If
            Case 4, 5
                Select Case intNumBChannels
                    Case 1
                        If intAlgorythm = 0 Then
                            Return "Dual Destination"
                        Else
                            Return "Mono"
                        End If
                    Case 2
                        Return "Stereo"
                    Case Else
                        Return "Mono"
                End Select
            Case 6, 7
                Return "Mono"
            Case 8, 9
                Return "Stereo"
            Case 10, 11
                Return "Mono"
            Case 12, 13
                ' Pairs 12/13 and 14/15 work like 4/5 but at larger channel counts: 2 or 3 for the
                ' first pair, 3 or 6 for the second.
                Select Case intNumBChannels
                    Case 2
                        If intAlgorythm = 0 Then
                            Return "Dual Destination"
                        Else
                            Return "Mono"
                        End If
                    Case 3
                        Return "Stereo"
                    Case Else
                        Return "Mono"
                End Select
            Case 14, 15
                Select Case intNumBChannels
                    Case 3
                        If intAlgorythm = 0 Then
                            Return "Dual Destination"
                        Else
                            Return "Mono"
                        End If
                    Case 6
                        Return "Stereo"
                    Case Else
                        Return "Mono"
                End Select
            Case 16, 17
                Return "Mono"
            Case 18, 19
                Return "Stereo"
            Case 20, 21
                Return "Mono"
            Case 22, 23
                Return "Stereo"
            Case 24, 25
                Return "Mono"
            Case 26, 27
                Return "Stereo"
            Case 28, 29
                Return "Mono"
            Case 30, 31
                Return "Stereo"
        End Select
    End Function

    ''' <summary>
    ''' Computes the mode code from the B-channel count (non-blank numbers), the algorithm digit,
    ''' the audio mode text and the speed digit. Speed "0" (56k) picks the lower code of each pair
    ''' in most branches. Counts of 5 or 7, other counts, and combinations without an entry give 0.
    ''' Example: three numbers, algorithm "2" and 64k give 17; one number with apt-X16 clear mode at
    ''' 56k gives 42.
    ''' </summary>
    Private Function GetAudioMode(ByVal strLineSpeed As String, ByVal strAlgorythm As String, ByVal strAudioMode As String, ByVal intNumBChannels As Integer) As Integer
        Dim intReturnVal As Integer
        intReturnVal = 0
        Select Case intNumBChannels
            Case 1
                Select Case strAlgorythm
                    Case "0"
                        Select Case LCase(strAudioMode)
                            Case "mono"
                                If strLineSpeed = "0" Then
                                    intReturnVal = 2
                                Else
                                    intReturnVal = 3
                                End If
                            Case "clear mode"
                                If strLineSpeed = "0" Then
                                    intReturnVal = 42
                                Else
                                    intReturnVal = 43
                                End If
                            Case "dual destination"
                                If strLineSpeed = "0" Then
                                    intReturnVal = 4
                                Else
                                    intReturnVal = 5
                                End If
                        End Select
                    Case "1"
                        If strLineSpeed = "0" Then
                            intReturnVal = 2
                        Else
                            intReturnVal = 3
                        End If
                End Select
            Case 2
                Select Case LCase(strAudioMode)
                    Case "mono"
                        If strLineSpeed = "0" Then
                            intReturnVal = 6
                        Else
                            intReturnVal = 7
                        End If
                    Case "stereo"
                        If strLineSpeed = "0" Then
                            intReturnVal = 4
                        Else
                            intReturnVal = 5
                        End If
                    Case "dual destination"
                        ' Here the 56k code 12 also requires apt-X16; any other algorithm gets 13
                        ' whatever the speed.
                        If strLineSpeed = "0" And strAlgorythm = "0" Then
                            intReturnVal = 12
                        Else
                            intReturnVal = 13
                        End If
                End Select
            Case 3
                Select Case strAlgorythm
                    Case "0", "1"
                        Select Case LCase(strAudioMode)
                            Case "mono"
                                If strLineSpeed = "0" Then
                                    intReturnVal = 10
                                Else
                                    intReturnVal = 11
                                End If
                            Case "stereo"
                                If strLineSpeed = "0" Then
                                    intReturnVal = 8
                                Else
                                    intReturnVal = 9
                                End If
                            Case "dual destination"
                                If strLineSpeed = "0" And strAlgorythm = "0" Then
                                    intReturnVal = 14
                                Else
                                    intReturnVal = 15
                                End If
                        End Select
                    Case "2"
                        If strLineSpeed = "0" Then
                            intReturnVal = 16
                        Else
                            intReturnVal = 17
                        End If
                    Case "3"
                        If strLineSpeed = "0" Then
                            intReturnVal = 24
                        Else
                            intReturnVal = 25
                        End If
                End Select
            Case 4
                Select Case strAlgorythm
                    Case "0", "1"
                        If strLineSpeed = "0" Then
                            intReturnVal = 12
                        Else
                            intReturnVal = 13
                        End If
                    Case "2"
                        If strLineSpeed = "0" Then
                            intReturnVal = 20
                        Else
                            intReturnVal = 21
                        End If
                    Case "3"
                        If strLineSpeed = "0" Then
                            intReturnVal = 28
                        Else
                            intReturnVal = 29
                        End If
                End Select
            ' Five or seven numbers have no code, so such entries fall back to 0.
            Case 5
                intReturnVal = 0
            Case 6
                Select Case strAlgorythm
                    Case "0", "1"
                        If strLineSpeed = "0" Then
                            intReturnVal = 14
                        Else
                            intReturnVal = 15
                        End If
                    Case "2"
                        If strLineSpeed = "0" Then
                            intReturnVal = 18
                        Else
                            intReturnVal = 19
                        End If
                    Case "3"
                        If strLineSpeed = "0" Then
                            intReturnVal = 26
                        Else
                            intReturnVal = 27
                        End If
                End Select
            Case 7
                intReturnVal = 0
            Case 8
                ' With eight numbers, only algorithms "2" and "3" have codes.
                Select Case strAlgorythm
                    Case "2"
                        If strLineSpeed = "0" Then
                            intReturnVal = 22
                        Else
                            intReturnVal = 23
                        End If
                    Case "3"
                        If strLineSpeed = "0" Then
                            intReturnVal = 30
                        Else
                            intReturnVal = 31
                        End If
                End Select
            Case Else
                intReturnVal = 0
        End Select
        Return intReturnVal
    End Function

    ''' <summary>
    ''' Normalises the setting digits so they agree with the mode code in DataArray(4). The code's
    ''' parity fixes the speed digit: even codes give "0", odd codes "1". Low codes allow only
    ''' algorithms "0" and "1" and clear AutoSync unless the algorithm is "0". Codes 16 to 31 force
    ''' algorithm "2" (16 to 23) or "3" (24 to 31), with apt-X16 mode and AutoSync set to 0. Codes
    ''' not listed, including "00", are left untouched.
    ''' </summary>
    Private Sub VerifyAutoDialToStore(ByRef DialHolder As structPendingEditAutodials, ByVal intNumBChannels As Integer)
        Select Case DialHolder.DataArray(4)
            Case "02"
                DialHolder.DataArray(0) = "0"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                DialHolder.DataArray(2) = "0"
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            Case "03"
                DialHolder.DataArray(0) = "1"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                DialHolder.DataArray(2) = "0"
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            ' Clear mode codes 42 and 43 are rewritten as 02 and 03. For apt-X16 they are also
            ' marked with apt-X16 mode digit 1, which DetermineAudioMode reads back as Clear Mode.
            Case "42"
                DialHolder.DataArray(4) = "02"
                DialHolder.DataArray(0) = "0"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                If DialHolder.DataArray(1) = "0" Then
                    DialHolder.DataArray(2) = "1"
                End If
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            Case "43"
                DialHolder.DataArray(4) = "03"
                DialHolder.DataArray(0) = "1"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                If DialHolder.DataArray(1) = "0" Then
                    DialHolder.DataArray(2) = "1"
                End If
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            ' Dual destination at the smallest channel count forces apt-X16 and sets the mode
            ' digit to 2 when the first number is present, or 3 when it is blank. The larger count
            ' gets the same treatment as codes 06 to 11, and counts not listed leave the digits as
            ' they were.
            Case "04"
                DialHolder.DataArray(0) = "0"
                Select Case intNumBChannels
                    Case 1
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 2
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                End Select
            Case "05"
                DialHolder.DataArray(0) = "1"
                Select Case intNumBChannels
                    Case 1
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 2
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                End Select
            ' Mono and stereo codes without a dual-destination variant keep a valid algorithm,
            ' clear the apt-X16 mode, and clear AutoSync for any algorithm other than apt-X16.
            Case "06", "08", "10"
                DialHolder.DataArray(0) = "0"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                DialHolder.DataArray(2) = "0"
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            Case "07", "09", "11"
                DialHolder.DataArray(0) = "1"
                If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                    DialHolder.DataArray(1) = "0"
                End If
                DialHolder.DataArray(2) = "0"
                If DialHolder.DataArray(1) <> "0" Then
                    DialHolder.DataArray(3) = "0"
                End If
            Case "12"
                DialHolder.DataArray(0) = "0"
                Select Case intNumBChannels
                    Case 2
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 4
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                    Case 3
                End Select
            Case "13"
                DialHolder.DataArray(0) = "1"
                Select Case intNumBChannels
                    Case 2
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 4
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                    Case 3
                End Select
            Case "14"
                DialHolder.DataArray(0) = "0"
                Select Case intNumBChannels
                    Case 3
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 6
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                    Case 4, 5
                End Select
            Case "15"
                DialHolder.DataArray(0) = "1"
                Select Case intNumBChannels
                    Case 3
                        DialHolder.DataArray(1) = "0"
                        If Trim(DialHolder.NumberArray(0)) <> "" Then
                            DialHolder.DataArray(2) = "2"
                        Else
                            DialHolder.DataArray(2) = "3"
                        End If
                    Case 6
                        If DialHolder.DataArray(1) <> "0" And DialHolder.DataArray(1) <> "1" Then
                            DialHolder.DataArray(1) = "0"
                        End If
                        DialHolder.DataArray(2) = "0"
                        If DialHolder.DataArray(1) <> "0" Then
                            DialHolder.DataArray(3) = "0"
                        End If
                    Case 4, 5
                End Select
            Case "16", "18", "20", "22"
                DialHolder.DataArray(0) = "0"
                DialHolder.DataArray(1) = "2"
                DialHolder.DataArray(2) = "0"
                DialHolder.DataArray(3) = "0"
            Case "17", "19", "21", "23"
                DialHolder.DataArray(0) = "1"
                DialHolder.DataArray(1) = "2"
                DialHolder.DataArray(2) = "0"
                DialHolder.DataArray(3) = "0"
            Case "24", "26", "28", "30"
                DialHolder.DataArray(0) = "0"
                DialHolder.DataArray(1) = "3"
                DialHolder.DataArray(2) = "0"
                DialHolder.DataArray(3) = "0"
            Case "25", "27", "29", "31"
                DialHolder.DataArray(0) = "1"
                DialHolder.DataArray(1) = "3"
                DialHolder.DataArray(2) = "0"
                DialHolder.DataArray(3) = "0"
        End Select
    End Sub

    ''' <summary>
    ''' Applies the same normalisation to a server-side entry. Its text fields are copied into a
    ''' temporary record's setting slots, the main overload runs, and the results are copied back
    ''' into the entry.
    ''' </summary>
    Private Sub VerifyAutoDialToStore(ByRef DialHolder As structAPTAutoDial, ByVal intNumBChannels As Integer)
        Dim PendingAutoDial As structPendingEditAutodials
        PendingAutoDial.DataArray = New String(5) {}
        PendingAutoDial.DataArray(0) = DialHolder.LineSpeed
        PendingAutoDial.DataArray(1) = DialHolder.Algorythm
        PendingAutoDial.DataArray(2) = DialHolder.APTX16Mode
        PendingAutoDial.DataArray(3) = DialHolder.AutoSync
        PendingAutoDial.DataArray(4) = DialHolder.AudioMode
        VerifyAutoDialToStore(PendingAutoDial, intNumBChannels)
        DialHolder.LineSpeed = PendingAutoDial.DataArray(0)
        DialHolder.Algorythm = PendingAutoDial.DataArray(1)
        DialHolder.APTX16Mode = PendingAutoDial.DataArray(2)
        DialHolder.AutoSync = PendingAutoDial.DataArray(3)
        DialHolder.AudioMode = PendingAutoDial.DataArray(4)
    End Sub

End Class
