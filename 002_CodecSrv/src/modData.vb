''' <summary>
''' Holds the codec server's shared state and the startup path that fills it. InitializeSystem reads
''' one codec per line from a tab-separated file under strMasterFilePath, builds a clsConnection and
''' an ICodec for each, then loads web options and user accounts. AddCheckConnection shares
''' communicators: it returns the existing one when connection kind, port and settings all match.
''' FillAutoListLocations fills collAutoLists, ReadAutoDialList loads each list, and
''' WriteAutoDialList saves one back; these locate entries by 1-based position, so
''' FillAutoListLocations must run first. Small helpers pad numbers, randomize timer lengths and
''' code the passwords kept in the security file.
''' </summary>
Public Module modData
    Friend Structure DataElement
        Friend CodecID As Int64
        Friend strData As String
    End Structure

    ''' <summary>
    ''' Each entry of collActiveConnections is used through this interface, but AddCheckConnection
    ''' also casts every entry to clsSerialDevice to read its CommSettings.
    ''' </summary>
    Public Interface ICommunicator
        Event evntDataReceived(ByVal collIndexes As Collection)

        ''' <summary>
        ''' Set once from fncGetIndex just before the object is added to collActiveConnections, and
        ''' returned to callers as the connection's handle.
        ''' </summary>
        Property InstanceIndex() As Int32

        Sub Connect()
        Sub Disconnect()
        Sub SendData(ByVal strData As String)
        Sub AnalyzeReceivedData()
        ReadOnly Property Item(ByVal intIndex As Integer) As String
    End Interface

    ''' <summary>
    ''' Codecs in collCodecs are used through this interface; InitializeSystem calls Initialize
    ''' before it sets Name.
    ''' </summary>
    Friend Interface ICodec
        Sub Initialize(ByVal ConnInfo As clsConnection, ByVal intChainID As Integer)
        Sub IncreaseStatCount(ByVal intAmount As Integer)
        Sub ActivateAutoDial(ByVal lngIndex As Int64, Optional ByVal strIPAddress As String = "0.0.0.0")
        Sub StoreCodecAutoDial(ByVal strParam As String)
        Sub DisconnectLines(ByVal intLineNum As Integer)
        Sub ChangeSettings(ByVal strData As String, ByVal strType As String, ByVal strCallingIP As String)
        Sub DialLine(ByVal strData As String)
        Sub PullAutoDialInfo(ByVal strData As String, ByVal RequestIP As String)
        Sub GetPendingAutoDialEdit(ByVal strData As String, ByVal RequestIP As String, ByRef strPageData As String)
        Function GetAnnouncements(ByVal strIPAddress) As String
        Sub SetAnnouncement(ByVal strIPAddress, ByVal strAnnouncement)
        Sub FillServerAutoDialData(ByVal strData As String, ByRef strPageData As String)
        Sub StoreServerAutoDial(ByVal strParam As String)
        Sub RemoveServerAutodial(ByVal strParam As String)
        Sub DialServerAutodial(ByVal strParam As String)
        Sub Destroy()
        Property Name() As String
        ReadOnly Property WebPageName() As String
        ReadOnly Property StatCodec() As clsCodecStat
        Property ChainIndex() As Integer
        Property collPendingCommands() As Collection
    End Interface

    Friend Enum enumAutoDialListType
        enmelAPTList
        enmelTelosList
    End Enum

    Friend Enum enumUserRights
        enmelFullControl
        enmelViewOnly
        enmelDialHangupOnly
    End Enum

    ''' <summary>
    ''' Codec types are read as integers from the second column of Codecs.txt, so the member order
    ''' fixes the file values: enmelUnknown is 0, enmelMilano 1 and so on.
    ''' </summary>
    Friend Enum enumCodecs
        enmelUnknown
        enmelMilano
        enmelZephyrClassic
        enmelZephyrXStream
    End Enum

    Friend Enum enumConnect
        enmelSerial
        enmelWinsock
        enmelUserWinsock
    End Enum

    Friend Enum enumConnectionStatus
        enmelClosed
        enmelOpen
        enmelConnected
        enmelConnecting
    End Enum

    Friend Structure structAuthIP
        Friend IP As String
        Friend Count As Int64
        Friend Rights As enumUserRights
    End Structure

    ''' <summary>
    ''' One line of an APT list file; DialNumber is sized to eight entries by ReadAutoDialList.
    ''' </summary>
    Friend Structure structAPTAutoDial
        Friend Index As Int64
        Friend Name As String
        Friend LineSpeed As String
        Friend Algorythm As String
        Friend APTX16Mode As String
        Friend AudioMode As String
        Friend AutoSync As String
        Friend DialNumber() As String
    End Structure

    Friend Structure structTelosAutoDial
        Friend Index As Int64
        Friend Name As String
        Friend TXMode As String
        Friend RXMode As String
        Friend Bitrate As String
        Friend ISDNNumber1 As String
        Friend ISDNNumber2 As String
    End Structure

    Friend Structure structMsgError
        Friend strIPAddress As String
        Friend collMessages As Collection
    End Structure

    Public Structure structFileData
        Friend URLPath As String
        Friend CommonPath As String
        Friend byteArrayData() As Byte
        Friend strData As String
    End Structure

    Friend Structure structPendCommands
        Friend CommandNumber As Int32
        Friend RequestingIP As String
        Friend DateTime As Date
    End Structure

    Public Structure structPendingEditAutodials
        Friend RequestingIP As String
        Friend intIndex As Int32
        Friend strName As String
        Friend DataArray() As String
        Friend NumberArray() As String
    End Structure

    ''' <summary>
    ''' Because this is a Structure, reading it from a Collection yields a copy, so a changed entry
    ''' must be written back with ReplaceCollElement to take effect.
    ''' </summary>
    Friend Structure structAutoDials
        Friend ListType As enumAutoDialListType
        Friend ListLocation As String
        Friend collDialList As Collection
    End Structure

    Friend Structure structUser
        Friend Name As String
        Friend Password As String
        Friend Rights As enumUserRights
    End Structure
    Friend boolDemoMode As Boolean
    Friend objStatCounter As New clsStatusCount
    Friend objLoginCounter As New clsLoginTimer
    Friend strMasterFilePath As String
    Friend collUsers As Collection
    Friend collAuthentIPs As New Collection
    Friend collActiveConnections As New Collection
    ''' <summary>
    ''' Overwritten by the masterwebport option; a zero or non-numeric value falls back to 80 in
    ''' RetrieveOptions.
    ''' </summary>
    Friend intMasterWebServeSocket As Int32 = 80
    ''' <summary>
    ''' Added to the current second in PassEncode, so the seed is always between 60 and 119.
    ''' </summary>
    Friend Const MasterSecsAllow As Int32 = 60
    Friend collCodecTypes As Collection
    Friend collCodecs As Collection
    Friend ClientMaster As clsWebServer
    ''' <summary>
    ''' Reset to -1 by InitializeSystem.
    ''' </summary>
    Friend intRecentPageAdded As Int32
    Friend FileArray(50) As structFileData
    Friend FileLocationArray(50) As String
    Friend MasterWebPath As String
    Friend collMessages As New Collection
    Friend collAutoLists As New Collection


    ''' <summary>
    ''' Returns the InstanceIndex of the communicator for ConnDetails and hands the object back
    ''' through SerialObject. A match needs equal connection kind, port and settings string. For
    ''' example, two codecs on port 2 with identical settings get the same communicator and the same
    ''' index.
    ''' </summary>
    Friend Function AddCheckConnection(ByVal ConnDetails As clsConnection, ByRef SerialObject As ICommunicator) As Int64
        Dim serCheck As ICommunicator
        Dim CommuniatorObject As ICommunicator

        If collActiveConnections.Count > 0 Then
            For Each serCheck In collActiveConnections
                ' The cast throws if an entry is not a clsSerialDevice.
                With CType(serCheck, clsSerialDevice).CommSettings
                    If .intConnection = ConnDetails.intConnection Then
                        If .intPort = ConnDetails.intPort Then
                            If .strSettings = ConnDetails.strSettings Then
                                SerialObject = serCheck
                                AddCheckConnection = serCheck.InstanceIndex
                                Exit Function
                            End If
                        End If
                    End If
                End With
            Next serCheck
        End If

        Select Case ConnDetails.intConnection
            Case enumConnect.enmelSerial
                CommuniatorObject = New clsSerialDevice(ConnDetails)
            Case enumConnect.enmelUserWinsock

        End Select

        ' The index is assigned before the object is stored, so a later matching request returns
        ' this same number.
        CommuniatorObject.InstanceIndex = fncGetIndex()
        collActiveConnections.Add(CommuniatorObject)

        SerialObject = CommuniatorObject
        AddCheckConnection = CommuniatorObject.InstanceIndex
        Exit Function

    End Function

    ''' <summary>
    ''' The Static counter keeps its value across calls, so the first call returns 1, the next 2,
    ''' and so on for the life of the process.
    ''' </summary>
    Private Function fncGetIndex() As Int64
        Static scnt As Int32

        scnt += 1

        fncGetIndex = scnt
        Exit Function

    End Function

    ''' <summary>
    ''' Rebuilds collCodecTypes from scratch; the Milano type is configured by InitMilanoType before
    ''' it is added.
    ''' </summary>
    Friend Sub InitializeCodecTypes()
        Dim typElement As New clsCodecType

        collCodecTypes = New Collection

        typElement = New clsCodecType
        InitMilanoType(typElement)

        collCodecTypes.Add(typElement)

        typElement = New clsCodecType

    End Sub

    ''' <summary>
    ''' Each line of Codecs.txt holds tab-separated fields: name, codec type, connection variant,
    ''' port, settings string and chain ID. GetUpperBound &gt; 4 requires at least six fields;
    ''' shorter lines are skipped. Only type 1 (Milano) builds a codec, and only variants 0 and 2
    ''' fill in ConnInfo.
    ''' </summary>
    Friend Sub InitializeSystem()
        ' OpenOrCreate makes an empty file when none exists, so the loop ends at once and
        ' collCodecs stays empty.
        Dim fsStream As New IO.FileStream(strMasterFilePath & "Codecs.txt", IO.FileMode.OpenOrCreate)
        Dim srRead As New IO.StreamReader(fsStream)
        Dim strData As String
        Dim strArray() As String
        Dim intCodecType As enumCodecs
        Dim ConnInfo As clsConnection
        Dim Codec As ICodec

        intRecentPageAdded = -1

        InitializeCodecTypes()

        collCodecs = New Collection

        Do
            strData = srRead.ReadLine
            If strData Is Nothing Then Exit Do
            strArray = Split(strData, vbTab)
            If strArray.GetUpperBound(0) > 4 Then
                ' CLng raises an exception for non-numeric text; it is not caught in this method.
                intCodecType = CLng(strArray(1))
                Select Case intCodecType
                    Case enumCodecs.enmelMilano
                        ConnInfo = New clsConnection
                        With ConnInfo
                            ' Variant 0 marks the settings as not user-editable and sets
                            ' RecieveFlag to 3; variant 2 allows the user to edit the settings and
                            ' leaves RecieveFlag untouched.
                            Select Case CLng(strArray(2))
                                Case 0
                                    .RecieveFlag = 3
                                    .intConnection = enumConnect.enmelSerial
                                    .boolIsChainable = True
                                    .boolPortUser = True
                                    .boolSettingsUser = False
                                    .CodecType = enumCodecs.enmelMilano
                                    .intPort = CInt(strArray(3))
                                    .strSettings = strArray(4)
                                    ' A chain ID of -1 marks the codec as unchainable. The same
                                    ' column is also passed to Initialize as the chain ID.
                                    If CInt(strArray(5)) = -1 Then .boolIsChainable = False
                                    .strSettingsCaption = "Serial Port Settings"

                                Case 1

                                Case 2
                                    .intConnection = enumConnect.enmelSerial
                                    .boolIsChainable = True
                                    .boolPortUser = True
                                    .boolSettingsUser = True
                                    .CodecType = enumCodecs.enmelMilano
                                    .intPort = CType(strArray(3), Int16)
                                    .strSettings = strArray(4)
                                    If CDbl(strArray(5)) = -1 Then .boolIsChainable = False
                                    .strSettingsCaption = "Serial Port Settings"
                            End Select
                        End With
                        Codec = New clsZMilano
                        Codec.Initialize(ConnInfo, CInt(strArray(5)))
                        Codec.Name = strArray(0)
                        collCodecs.Add(Codec)
                    Case enumCodecs.enmelUnknown
                    Case enumCodecs.enmelZephyrClassic
                    Case enumCodecs.enmelZephyrXStream
                End Select
            End If
        Loop
        srRead.Close()
        fsStream.Close()

        ' Options and users are loaded only after the codec list has been read.
        RetrieveOptions()
        RetrieveSecurity()

    End Sub

    ''' <summary>
    ''' Each line holds a name, a coded password and an optional numeric rights value, separated by
    ''' tabs. Lines with a single field are skipped.
    ''' </summary>
    Private Sub RetrieveSecurity()
        collUsers = New Collection

        Dim fsStream As New IO.FileStream(strMasterFilePath & "Security.txt", IO.FileMode.OpenOrCreate)
        Dim srRead As New IO.StreamReader(fsStream)
        Dim strData As String
        Dim strArray() As String
        ' User is reused for every line. A line without a third column therefore keeps the Rights
        ' of the previous line, or 0 (enmelFullControl) on the first line.
        Dim User As structUser

        Do
            strData = srRead.ReadLine
            If strData Is Nothing Then Exit Do
            strArray = Split(strData, vbTab)
            If strArray.Length > 1 Then
                User.Name = Trim(strArray(0))
                User.Password = PassDecode(Trim(strArray(1)))
                If strArray.Length > 2 Then
                    ' Val gives 0 for non-numeric text, which maps to enmelFullControl.
                    User.Rights = Val(Trim(strArray(2)))
                End If
                collUsers.Add(User)
            End If
        Loop

        ' Guarantees that collUsers is never empty after this call. The added account carries the
        ' Rights that User holds at this point, which is full control when the file is empty.
        If collUsers.Count = 0 Then
            User.Name = "Admin"
            User.Password = "Admin"
            collUsers.Add(User)
        End If

        srRead.Close()
        fsStream.Close()

    End Sub

    ''' <summary>
    ''' Reads key=value lines. Keys are matched case-insensitively but are not trimmed, and any line
    ''' with more or fewer than one "=" is ignored.
    ''' </summary>
    Private Sub RetrieveOptions()
        Dim fsStream As New IO.FileStream(strMasterFilePath & "UserOptions.txt", IO.FileMode.OpenOrCreate)
        Dim srRead As New IO.StreamReader(fsStream)
        Dim strLine As String
        Dim strArray() As String
        Dim strHeader As String

        Do
            strLine = srRead.ReadLine
            If strLine Is Nothing Then Exit Do
            strArray = Split(strLine, "=")
            If strArray.Length = 2 Then
                strHeader = LCase(strArray(0))
                Select Case strHeader
                    Case "webpagedirectory"
                        MasterWebPath = Trim(strArray(1))
                        ' Ensures a trailing backslash, so "D:\Web" becomes "D:\Web\" and file
                        ' names can be appended directly.
                        If MasterWebPath <> "" AndAlso MasterWebPath.Substring(Len(MasterWebPath) - 1) <> "\" Then MasterWebPath &= "\"

                    Case "masterwebport"
                        ' A non-numeric port gives 0, which is reset to 80 below.
                        intMasterWebServeSocket = Val(Trim(strArray(1)))
                End Select
            End If
        Loop

        If MasterWebPath = "" Then MasterWebPath = "C:\Program Files\CodecServer\Web\"
        If intMasterWebServeSocket = 0 Then intMasterWebServeSocket = 80

        srRead.Close()
        fsStream.Close()

    End Sub

    ''' <summary>
    ''' Replaces the item at 1-based intIndex while keeping its position. For example, with intIndex
    ''' 3, the old third item is removed and the new one is inserted after item 2, which puts it
    ''' back at position 3. An intIndex outside 1..Count makes Remove throw.
    ''' </summary>
    Friend Sub ReplaceCollElement(ByRef collCollection As Collection, ByVal objElement As Object, ByVal intIndex As Integer)

        collCollection.Remove(intIndex)

        Select Case intIndex
            Case 1
                collCollection.Add(objElement, , 1)
            Case Else
                collCollection.Add(objElement, , , intIndex - 1)
        End Select


    End Sub

    ''' <summary>
    ''' Returns a random value within ±25% of lngTime. For 100, the bounds are 125 and 75, and
    ''' Int(51 * Rnd + 75) gives 75 to 125 inclusive. CLng rounds halves to even, so 10 gives bounds
    ''' 12 and 8. On overflow, lngTime is returned unchanged.
    ''' </summary>
    Friend Function GenerateStatTime(ByVal lngTime As Int64) As Int64
        Dim lngUpper As Int64
        Dim lngLower As Int64

        Try
            lngUpper = lngTime + CLng(lngTime * 0.25)
            lngLower = lngTime - CLng(lngTime * 0.25)

            ' Reseeds from the system timer on every call.
            Randomize()
            GenerateStatTime = Int((lngUpper - lngLower + 1) * Rnd() + lngLower)
        Catch
            GenerateStatTime = lngTime
        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Left-pads a number with zeros to intLength characters. For example, 42 with length 5 gives
    ''' "00042"; a number already at or beyond the length is returned unpadded.
    ''' </summary>
    Friend Function ReturnDigitString(ByVal lngNumber As Int64, ByVal intLength As Int32) As String
        Dim strNumber As String
        Dim strString As String
        Dim intDif As Int32

        ' Str puts a leading space before non-negative numbers, which Trim removes.
        strNumber = Trim(Str(lngNumber))
        If Len(strNumber) < intLength Then
            intDif = intLength - Len(strNumber)
            Dim intIndex As Int32
            For intIndex = 1 To intDif
                ' strString starts as Nothing, which concatenation treats as an empty string.
                strString = strString & "0"
            Next

            strString = strString & strNumber
            ReturnDigitString = strString
        Else
            ReturnDigitString = strNumber
        End If


    End Function

    ''' <summary>
    ''' Produces a string whose first character holds the seed and whose remaining characters are
    ''' each shifted up by that seed. For example, at second 5 the seed is 65, and "a" (97) becomes
    ''' Chr(162). The same password therefore codes differently depending on the second at which it
    ''' is coded.
    ''' </summary>
    Friend Function PassEncode(ByVal Password As String) As String
        Dim intSeed As Int32
        Dim StringIndex As Int32
        Dim strEncoded As String

        'Get Modifier
        intSeed = Second(Now)
        intSeed = intSeed + MasterSecsAllow

        'Store Modifier
        strEncoded = Chr(intSeed)

        'Change every letter by intSeed
        For StringIndex = 1 To Len(Password)
            strEncoded += Chr(Asc(Mid(Password, StringIndex, 1)) + intSeed)
        Next StringIndex

        PassEncode = strEncoded

    End Function

    ''' <summary>
    ''' Reverses PassEncode: it reads the seed from the first character and shifts every later
    ''' character down by it. A one-character input returns Nothing.
    ''' </summary>
    Friend Function PassDecode(ByVal Password As String) As String
        Dim intSeed As Int32
        Dim strDecoded As String

        'Get intSeed
        intSeed = Asc(Left(Password, 1))

        ' Starts at 2 to skip the seed character.
        For StringIndex As Int32 = 2 To Len(Password)
            strDecoded += Chr(Asc(Mid(Password, StringIndex, 1)) - intSeed)
        Next

        PassDecode = strDecoded

    End Function

    ''' <summary>
    ''' Loads the file for the first collAutoLists entry of ListType. Count keeps that entry's
    ''' position for ReplaceCollElement. When no entry matches, strLoc stays empty and nothing is
    ''' read.
    ''' </summary>
    Friend Sub ReadAutoDialList(ByVal ListType As enumAutoDialListType)
        Dim strLoc As String = ""
        Dim Index As Int32
        Dim Count As Int32
        Dim strData As String
        Dim ListEntry As structAutoDials
        Dim Dial As structAPTAutoDial

        For Count = 1 To collAutoLists.Count
            ListEntry = collAutoLists(Count)
            If ListEntry.ListType = ListType Then
                strLoc = ListEntry.ListLocation
                Exit For
            End If
        Next Count

        If strLoc <> "" Then
            Select Case ListType
                Case enumAutoDialListType.enmelAPTList
                    Dim fsFileStream As IO.FileStream
                    Try
                        fsFileStream = New IO.FileStream(strLoc, IO.FileMode.OpenOrCreate)
                        Dim srFileData As New IO.StreamReader(fsFileStream)
                        Dim strArray() As String

                        ' ListEntry is a copy, so the new collection is not visible in
                        ' collAutoLists until the replacement below.
                        ListEntry.collDialList = New Collection

                        Do
                            strData = srFileData.ReadLine
                            If strData Is Nothing Then Exit Do
                            strArray = Split(strData, vbTab)
                            ' At least eight fields are required: index, name, five settings, then
                            ' up to eight dial numbers in columns 7 to 14.
                            If strArray.Length > 7 Then
                                ' A fresh array for each line is needed because Dial is reused.
                                ' Without it, every stored entry would share one DialNumber array.
                                ReDim Dial.DialNumber(7)
                                Dial.Index = Val(strArray(0))
                                Dial.Name = Trim(strArray(1))
                                Dial.LineSpeed = Trim(strArray(2))
                                Dial.Algorythm = Trim(strArray(3))
                                Dial.APTX16Mode = Trim(strArray(4))
                                Dial.AudioMode = Trim(strArray(5))
                                Dial.AutoSync = Trim(strArray(6))
                                For Index = 7 To 14
                                    ' For example, a ten-field line fills DialNumber(0) to
                                    ' DialNumber(2) from columns 7 to 9; the rest stay Nothing.
                                    If strArray.Length > Index Then Dial.DialNumber(Index - 7) = Trim(strArray(Index))
                                Next Index
                                ListEntry.collDialList.Add(Dial)
                            End If
                        Loop

                        srFileData.Close()
                        fsFileStream.Close()
                        ' Only a list read whole replaces the one held.
                        ReplaceCollElement(collAutoLists, ListEntry, Count)
                    Catch
                        If Not fsFileStream Is Nothing Then fsFileStream.Close()
                    End Try
                Case enumAutoDialListType.enmelTelosList
            End Select
        End If

    End Sub

    ''' <summary>
    ''' ListLocation.txt lines need exactly three tab-separated fields: list type, an unused middle
    ''' field, and the file location. After the locations are read, every listed file is loaded.
    ''' </summary>
    Friend Sub FillAutoListLocations()
        Dim fsStream As New IO.FileStream(strMasterFilePath & "ListLocation.txt", IO.FileMode.OpenOrCreate)
        Dim srRead As New IO.StreamReader(fsStream)
        Dim strData As String
        Dim strArray() As String
        Dim Count As Int32
        Dim ListEntry As structAutoDials

        collAutoLists = New Collection

        Do
            strData = srRead.ReadLine
            If strData Is Nothing Then Exit Do
            strArray = Split(strData, vbTab)
            If strArray.Length = 3 Then
                ListEntry.ListType = Val(strArray(0))
                ListEntry.ListLocation = strArray(2)
                ListEntry.collDialList = New Collection
                collAutoLists.Add(ListEntry)
            End If
        Loop

        srRead.Close()
        fsStream.Close()

        ' Lists are loaded by type, so when two entries share a type, each call reloads the first
        ' of them and later duplicates keep empty lists.
        For Count = 1 To collAutoLists.Count
            ListEntry = collAutoLists(Count)
            ReadAutoDialList(ListEntry.ListType)
        Next Count

    End Sub

    ''' <summary>
    ''' Returns the names of the matching list in stored order. It returns Nothing when no list of
    ''' that type exists, when the list is empty, or for the Telos type.
    ''' </summary>
    Friend Function ReturnServerAutoDialNames(ByVal ListType As enumAutoDialListType) As String()
        Dim boolSet As Boolean = False
        Dim ListEntry As structAutoDials

        ' After Exit For, ListEntry still holds the matching entry. Without a match it ends on the
        ' last entry, but boolSet stays False.
        For Each ListEntry In collAutoLists
            If ListEntry.ListType = ListType Then
                boolSet = True
                Exit For
            End If
        Next ListEntry

        If boolSet = True Then
            Select Case ListType
                Case enumAutoDialListType.enmelAPTList
                    If ListEntry.collDialList.Count > 0 Then
                        Dim Index As Int32
                        Dim AutoDial As structAPTAutoDial
                        Dim strArray() As String

                        ReDim strArray(ListEntry.collDialList.Count - 1)
                        For Index = 1 To ListEntry.collDialList.Count
                            AutoDial = ListEntry.collDialList(Index)
                            strArray(Index - 1) = AutoDial.Name
                        Next Index
                        ReturnServerAutoDialNames = strArray
                    End If

                Case enumAutoDialListType.enmelTelosList
            End Select
        End If

    End Function

    ''' <summary>
    ''' Saves the held list of ListType in the same tab-separated layout that ReadAutoDialList
    ''' parses, so a saved list can be read back unchanged.
    ''' </summary>
    Friend Sub WriteAutoDialList(ByVal ListType As enumAutoDialListType)
        Dim List As structAutoDials
        Dim Index As Int32
        Dim strLoc As String = ""

        For Index = 1 To collAutoLists.Count
            List = collAutoLists(Index)
            If List.ListType = ListType Then
                strLoc = List.ListLocation
                Exit For
            End If
        Next Index

        If strLoc <> "" Then
            Select Case ListType
                Case enumAutoDialListType.enmelTelosList
                Case enumAutoDialListType.enmelAPTList

                    ' The list is written to a new file first, which replaces the old one only once
                    ' it is whole.
                    Try
                        ' Removes any leftover file, since OpenOrCreate does not truncate and
                        ' stale longer content would otherwise remain. The error raised when no
                        ' file exists is ignored.
                        Kill(strLoc & ".new")
                    Catch

                    End Try

                    Dim fsStream As IO.FileStream
                    Try
                        fsStream = New IO.FileStream(strLoc & ".new", IO.FileMode.OpenOrCreate)
                        Dim swWrite As New IO.StreamWriter(fsStream)
                        Dim strWrite As String

                        Dim AutoDial As structAPTAutoDial


                        For Each AutoDial In List.collDialList
                            strWrite = Trim(Str(AutoDial.Index)) & vbTab
                            strWrite &= AutoDial.Name & vbTab
                            strWrite &= AutoDial.LineSpeed & vbTab
                            strWrite &= AutoDial.Algorythm & vbTab
                            strWrite &= AutoDial.APTX16Mode & vbTab
                            strWrite &= AutoDial.AudioMode & vbTab
                            strWrite &= AutoDial.AutoSync & vbTab

                            Dim intCnt1 As Int32
                            ' Every number except the last is followed by a tab. Eight dial
                            ' numbers from ReadAutoDialList give fifteen fields, matching columns
                            ' 0 to 14.
                            For intCnt1 = 0 To AutoDial.DialNumber.Length - 2
                                strWrite &= AutoDial.DialNumber(intCnt1) & vbTab
                            Next intCnt1
                            strWrite &= AutoDial.DialNumber(AutoDial.DialNumber.Length - 1)

                            swWrite.WriteLine(strWrite)
                        Next AutoDial


                        swWrite.Close()
                        fsStream.Close()
                        ' The original file is overwritten only after the new file has been fully
                        ' written and closed. A failure before this line leaves the original
                        ' untouched.
                        IO.File.Copy(strLoc & ".new", strLoc, True)
                        Kill(strLoc & ".new")
                    Catch
                        If Not fsStream Is Nothing Then fsStream.Close()
                    End Try
            End Select
        End If

    End Sub

End Module
