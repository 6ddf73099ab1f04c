''' <summary>
''' Serves a small HTTP interface for the codecs in collCodecs over the clsWinsock listener. Each
''' received request is parsed by hand for its GET or POST path and form fields, checked against the
''' per-IP login table, and answered with a page, file, redirect or message text. Pages come through
''' GetPage, which keeps a ring cache in the shared FileArray and FileLocationArray.
''' ReplaceDataInPage then fills their ***Name*** placeholders with the chosen codec's status and
''' settings. Logins recorded by VerifyLogin in collAuthentIPs are keyed by client IP, and UserOK
''' looks that IP up on every later request. Commands go to the codec object and are logged in its
''' collPendingCommands, while messages for a client are queued per IP and shown as script alerts on
''' statdata.htm.
''' </summary>
Friend Class clsWebServer
    ''' <summary>
    ''' Listener for the web port. Its DataReceived event drives every request through
    ''' Winsock1_DataReceived, and every reply goes back through its SendData with the caller's
    ''' socket.
    ''' </summary>
    Dim Winsock1 As clsWinsock
    ''' <summary>
    ''' Runs only in demo mode and fires every 15 seconds; timDemoTimer_tick turns its ticks into
    ''' the shutdown.
    ''' </summary>
    Dim timDemoTimer As New System.Timers.Timer
    ''' <summary>
    ''' Set once the demo tick count passes 120. From then on, each request queues a shutdown
    ''' warning for its client.
    ''' </summary>
    Dim boolDemoTimeout As Boolean
    ''' <summary>
    ''' Counts timer ticks, not seconds. Each tick is 15000 ms, so 121 ticks come 1815 seconds after
    ''' start.
    ''' </summary>
    Dim intDemoSeconds As Int32

    ''' <summary>
    ''' Handlers are attached before Listen, so the first incoming data already has a receiver. The
    ''' demo timer is started only if boolDemoMode is set at construction time.
    ''' </summary>
    Friend Sub New()
        Winsock1 = New clsWinsock
        AddHandler Winsock1.evntError, AddressOf Winsock1_Error
        AddHandler Winsock1.evntDataReceived, AddressOf Winsock1_DataReceived
        ' The port comes from the shared intMasterWebServeSocket, which must already hold its
        ' value here because Listen follows at once.
        Winsock1.LocalPort = intMasterWebServeSocket
        Winsock1.Listen()

        If boolDemoMode = True Then
            ' At 15000 ms per tick, the timeout flag arrives on tick 121 (about 30 minutes) and
            ' the stop on tick 122.
            timDemoTimer.Interval = 15000
            timDemoTimer.Enabled = True
            AddHandler timDemoTimer.Elapsed, AddressOf timDemoTimer_tick

        End If

    End Sub

    ''' <summary>
    ''' Closes the listening socket so no further requests are received.
    ''' </summary>
    Friend Sub Terminate()
        Winsock1.Close()
    End Sub

    ''' <summary>
    ''' Tick 121 sets the timeout flag (1815 s after start). Tick 122 (1830 s) resets the count,
    ''' disables the timer and calls ServiceStop, which leaves clients one 15-second interval of
    ''' warnings. The boolDemoMode check repeats the constructor's, so if the flag later becomes
    ''' False the count stops advancing.
    ''' </summary>
    Private Sub timDemoTimer_tick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If boolDemoMode = True Then
            intDemoSeconds += 1
            If intDemoSeconds > 120 Then
                boolDemoTimeout = True
            End If

            ' This test runs after the > 120 test, so on tick 122 both hold: the timeout flag
            ' stays set while the service is stopped.
            If intDemoSeconds > 121 Then
                intDemoSeconds = 0
                timDemoTimer.Enabled = False
                ServiceStop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Errors reported by the socket wrapper arrive here and leave all server state unchanged.
    ''' </summary>
    Private Sub Winsock1_Error(ByVal e As System.Exception)
    End Sub


    ''' <summary>
    ''' Handles one received request from start to finish. It finds the path and form fields,
    ''' decides access from the client IP, runs any command against the selected codec, and answers
    ''' through SendData on sockHandler. Text containing neither "GET " nor "POST " gets no reply at
    ''' all.
    ''' </summary>
    Private Sub Winsock1_DataReceived(ByVal lngDataLength As Long, ByRef sockHandler As System.Net.Sockets.Socket)
        Dim strData As String
        Dim InputIPAddress As System.Net.IPAddress
        Dim strArrayGet1, strArrayAmper1, strArrayAmper2 As String()
        Dim intStartPos, intEndPos, intGetStartPos As Int32
        Dim strCommand, strData2, strDataValue, strReturnPage, strPageData, strPWord, strUserName As String
        Dim byteData() As Byte
        Dim structPendCommand As modData.structPendCommands
        Dim strFileName, strFileType, strPath, strEachElement As String
        Dim Usercodec As modData.ICodec
        Dim strOutData As String
        Dim boolOkToSend As Boolean
        Dim intPostStartPos, intPostEndPos, x As Int32
        Dim enumRights As modData.enumUserRights

        ' The client's IP string is the only session key in this class. Login state, rights and
        ' queued messages all hang on it, so every browser behind one address shares a single
        ' login.
        InputIPAddress = Net.IPAddress.Parse(CType(sockHandler.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString)

        ' strData receives the raw request text. Later it is reused as the buffer for the page
        ' being sent.
        Winsock1.GetData(strData)
        ' InStr positions are 1-based and 0 means absent. Both method names are searched anywhere
        ' in the text, not only at its start.
        intGetStartPos = InStr(strData, "GET ")
        intPostStartPos = InStr(strData, "POST ")

        If intGetStartPos > 0 Then
            ' Skips the four characters of "GET "; the path runs to the next space, the one before
            ' the protocol version. Example: "GET /Studio1/main.htm?Command=hangup&Data=2
            ' HTTP/1.1" gives "Studio1/main.htm" once the leading slash is dropped, and strData2
            ' becomes "Command=hangup&Data=2".
            intStartPos = intGetStartPos + 4
            intEndPos = InStr(intStartPos, strData, " ")
            If intEndPos >= intStartPos Then
                strFileName = Mid(strData, intStartPos, intEndPos - intStartPos)
                If Left(strFileName, 1) = "/" Then strFileName = Right(strFileName, Len(strFileName) - 1)
                If InStr(strFileName, "?") > 0 Then
                    ' Only a single "?" splits the path. With two, the whole text stays as the
                    ' file name and no query is read.
                    strArrayGet1 = Split(strFileName, "?", , vbTextCompare)
                    If strArrayGet1.Length = 2 Then
                        strFileName = strArrayGet1(0)
                        strData2 = strArrayGet1(1)

                        strFileType = strArrayGet1(1)
                        ' Only %2F, %20 and + are decoded. Any other percent escape reaches the
                        ' command handlers and file paths as typed.
                        strData2 = Replace(strData2, "%2F", "/", , , vbTextCompare)
                        strData2 = Replace(strData2, "%20", " ", , , vbTextCompare)
                        strData2 = Replace(strData2, "+", " ", , , vbTextCompare)
                    End If
                End If
            End If
        End If

        If intPostStartPos > 0 Then
            ' "POST " is five characters, and the path is cut the same way as for GET. Only the
            ' body is parsed as fields here, so any query text stays part of the file name.
            intStartPos = intPostStartPos + 5
            intEndPos = InStr(intStartPos, strData, " ")
            If intEndPos >= intStartPos Then
                strFileName = Mid(strData, intStartPos, intEndPos - intStartPos)
                If Left(strFileName, 1) = "/" Then strFileName = Right(strFileName, Len(strFileName) - 1)
            End If

            ' InStr gives the 1-based position of the blank line's first CR, so its 0-based index
            ' is one less. The four-character CRLFCRLF therefore ends three places after the InStr
            ' value, so Substring(pos + 3) starts at the body. Example: a CR at 1-based 40 sits at
            ' 0-based 39, the separator fills 39 to 42, and the body starts at 43.
            intPostEndPos = InStr(strData, ControlChars.CrLf + ControlChars.CrLf)
            strData2 = strData.Substring(intPostEndPos + 3)
            ' Removes one trailing CRLF so the last field value carries no line ending.
            If strData2.EndsWith(ControlChars.CrLf) Then strData2 = strData2.Substring(0, Len(strData2) - 2)
            strData2 = Replace(strData2, "%2F", "/", , , vbTextCompare)
            strData2 = Replace(strData2, "%20", " ", , , vbTextCompare)
            strData2 = Replace(strData2, "+", " ", , , vbTextCompare)
        End If

        ' Requests that have neither method fall through here without any reply.
        If intGetStartPos > 0 Or intPostStartPos > 0 Then
            ' Once the demo flag is set, every request queues this warning for its IP. The client
            ' sees it the next time it loads statdata.htm.
            If boolDemoTimeout = True Then AddErrorMessageCue(InputIPAddress.ToString, "This program is running in Demo Mode.  The Server will shut down within the next 15 seconds!")

            ' The index page needs no login. An empty path, or index.htm in any letter case,
            ' returns Index.htm, with the demo placeholder blanked outside demo mode.
            If Trim(strFileName) = "" Or Trim(LCase(strFileName)) = "index.htm" Then
                GetPage(MasterWebPath + "Index.htm", strData)
                If boolDemoMode = False Then strData = Replace(strData, "***DEMOMODE***", " ")
                Winsock1.SendData(strData, sockHandler)
            Else
                ' Access needs a logged-in IP, except for the three images the login page shows.
                ' enumRights is filled only when UserOK succeeds.
                If UserOK(InputIPAddress.ToString, enumRights) = True Or LCase(strFileName) = "images/main.jpg" Or LCase(strFileName) = "images/username.gif" Or LCase(strFileName) = "images/password.gif" Then
                    boolOkToSend = False
                    ' The first path segment may name a codec, as in "Studio1/main.htm". Codec
                    ' names are compared ignoring case.
                    strArrayGet1 = Split(strFileName, "/")
                    'See If First Element Is A VALID CODEC Name
                    If strArrayGet1.Length > 0 Then
                        ' On a match, the codec's own page is rendered into strOutData, and
                        ' Usercodec stays set to that codec for the command handlers below. Exit
                        ' For stops at the first matching name.
                        For Each Usercodec In collCodecs
                            If LCase(Usercodec.Name) = LCase(strArrayGet1(0)) Then
                                GetPage(MasterWebPath + Usercodec.WebPageName, strData)
                                ReplaceDataInPage(strData, Usercodec, strFileName, InputIPAddress.ToString)
                                strOutData = strData
                                boolOkToSend = True
                                Exit For
                            End If
                        Next
                    End If

                    ' A codec name followed by more segments means a file under the web root, not
                    ' the codec page. For example, "Studio1/images/a.gif" becomes "/images/a.gif",
                    ' and boolOkToSend is cleared so the file is read from disk below while
                    ' Usercodec still names the codec.
                    If strArrayGet1.Length > 1 And boolOkToSend = True Then
                        strFileName = ""
                        For x = 1 To strArrayGet1.Length - 1
                            strFileName = strFileName + "/" + strArrayGet1(x)
                        Next
                        boolOkToSend = False
                    End If

                    ' Field names here are matched after LCase. A pair without exactly one "=" is
                    ' skipped, and a later duplicate name overwrites an earlier one.
                    If Len(strData2) > 0 Then
                        strArrayAmper1 = Split(strData2, "&")
                        For Each strEachElement In strArrayAmper1
                            strArrayAmper2 = Split(strEachElement, "=")
                            If strArrayAmper2.Length = 2 Then
                                Select Case LCase(strArrayAmper2(0))
                                    Case "command" : strCommand = strArrayAmper2(1)
                                    ' A returnpage field replaces any rendered codec page with a
                                    ' redirect, so a form can carry out a command and send the
                                    ' browser back to the named page.
                                    Case "returnpage" : strOutData = CreateRedirect(strArrayAmper2(1)) : boolOkToSend = True
                                    ' "data" and "autodiallist" fill the same variable, and the
                                    ' last one in the query wins.
                                    Case "data", "autodiallist" : strDataValue = strArrayAmper2(1)
                                    Case "pword" : strPWord = strArrayAmper2(1)
                                    Case "username" : strUserName = strArrayAmper2(1)
                                End Select
                            End If
                        Next

                        ' Each command checks enumRights first. A command refused for the account
                        ' only queues a message and still falls through to the normal reply below.
                        If strCommand <> "" Then
                            Select Case LCase(strCommand)
                                Case "autodialinternal"
                                    Select Case enumRights
                                        ' Full control and dial/hangup-only accounts may dial, and
                                        ' view-only accounts get a message. A rights value
                                        ' matching none of the cases does nothing.
                                        Case modData.enumUserRights.enmelFullControl, modData.enumUserRights.enmelDialHangupOnly
                                            ' The value must be longer than two characters, and
                                            ' its first two are read as the autodial number.
                                            ' Example: "07-Morning" gives Val("07") = 7, and
                                            ' Str(7) shows as " 7" in the announcement.
                                            If Len(strDataValue) > 2 Then
                                                Usercodec.SetAnnouncement(InputIPAddress.ToString, "AutoDial Requested")
                                                structPendCommand = Nothing
                                                ' The pending entry, with its number, time and
                                                ' requesting IP, is added to the codec's list before
                                                ' ActivateAutoDial is called.
                                                structPendCommand.CommandNumber = 4
                                                structPendCommand.DateTime = Now
                                                structPendCommand.RequestingIP = InputIPAddress.ToString
                                                Usercodec.collPendingCommands.Add(structPendCommand)
                                                Usercodec.SetAnnouncement(InputIPAddress.ToString, "AutoDial Requested - " + Str(Val(strDataValue.Substring(0, 2))))
                                                Usercodec.ActivateAutoDial(Val(strDataValue.Substring(0, 2)), InputIPAddress.ToString)
                                            End If
                                        Case modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to dial!")
                                    End Select
                                Case "dialline"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl, modData.enumUserRights.enmelDialHangupOnly
                                            ' In demo mode manual dialling is refused with two
                                            ' messages to the client, whatever the account's
                                            ' rights.
                                            If boolDemoMode = True Then
                                                AddErrorMessageCue(InputIPAddress.ToString, "Please contact Brightwater Labs for licensing information to gain full functionality!")
                                                AddErrorMessageCue(InputIPAddress.ToString, "This program is running in Demo Mode.  It may not manually dial lines!")
                                            Else
                                                Usercodec.SetAnnouncement(InputIPAddress.ToString, "Dial Requested")
                                                structPendCommand = Nothing
                                                structPendCommand.CommandNumber = 3
                                                structPendCommand.DateTime = Now
                                                structPendCommand.RequestingIP = InputIPAddress.ToString
                                                Usercodec.collPendingCommands.Add(structPendCommand)
                                                ' The dial string is passed trimmed, but otherwise
                                                ' as decoded above.
                                                Usercodec.DialLine(Trim(strDataValue))
                                            End If
                                        Case modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to dial lines!")
                                    End Select
                                Case "hangup"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl, modData.enumUserRights.enmelDialHangupOnly
                                            Usercodec.SetAnnouncement(InputIPAddress.ToString, "Hangup Line Requested")
                                            structPendCommand = Nothing
                                            ' A line number of zero, or text Val reads as 0, is
                                            ' logged as command 6, the same number hangupall uses,
                                            ' and DisconnectLines(0) is then called just as
                                            ' hangupall does. Any other number is logged as 5 and
                                            ' disconnects that line.
                                            If Val(Trim(strDataValue)) = 0 Then
                                                structPendCommand.CommandNumber = 6
                                            Else
                                                structPendCommand.CommandNumber = 5
                                            End If
                                            structPendCommand.DateTime = Now
                                            structPendCommand.RequestingIP = InputIPAddress.ToString
                                            Usercodec.collPendingCommands.Add(structPendCommand)
                                            Usercodec.DisconnectLines(Val(Trim(strDataValue)))
                                        Case modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to hangup lines!")
                                    End Select
                                Case "hangupall"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl, modData.enumUserRights.enmelDialHangupOnly
                                            Usercodec.SetAnnouncement(InputIPAddress.ToString, "Hangup All Lines Requested")
                                            structPendCommand = Nothing
                                            structPendCommand.CommandNumber = 6
                                            structPendCommand.DateTime = Now
                                            structPendCommand.RequestingIP = InputIPAddress.ToString
                                            Usercodec.collPendingCommands.Add(structPendCommand)
                                            Usercodec.SetAnnouncement(InputIPAddress.ToString, "Hangup All Lines Requested B")
                                            Usercodec.DisconnectLines(0)
                                        Case modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to hangup lines!")
                                    End Select

                                Case "login"
                                    ' Login needs no rights. On failure the refusal text replaces
                                    ' any rendered page; on success strOutData keeps whatever was
                                    ' built above.
                                    If VerifyLogin(strUserName, strPWord, InputIPAddress.ToString) = False Then strOutData = "<HTML><BODY>You are not authorized to use this system!</BODY></HTML>"
                                Case "codecselect"
                                    ' Sends the browser to the trimmed codec name given in the
                                    ' data field. CreateRedirect keeps the target to a page of
                                    ' this server.
                                    strOutData = CreateRedirect(Trim(strDataValue))
                                Case "changenetworksettings"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            ' The whole decoded query text is passed, not a single
                                            ' field.
                                            Usercodec.ChangeSettings(strData2, "Network", InputIPAddress.ToString)
                                        Case Else
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to change network settings!")
                                    End Select
                                Case "changeaudiosettings"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            Usercodec.ChangeSettings(strData2, "Audio", InputIPAddress.ToString)
                                        Case Else
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to change audio settings!")
                                    End Select

                                Case "changesystemsettings"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            Usercodec.ChangeSettings(strData2, "System", InputIPAddress.ToString)
                                        Case Else
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to change system settings!")
                                    End Select

                                Case "autodialinternaleditrequest"
                                    Usercodec.PullAutoDialInfo(strDataValue, InputIPAddress.ToString)
                                Case "getedit"
                                    ' Because of the codec match, strFileName starts with "/",
                                    ' which is stripped here. Slashes become backslashes, %20
                                    ' becomes a space, and the web root is prepended. Example:
                                    ' "/edit/ad.htm" gives MasterWebPath + "edit\ad.htm".
                                    strPath = ""
                                    strPath = strFileName
                                    If strPath.Substring(0, 1) = "/" Then strPath = strPath.Substring(1)
                                    strPath = Replace(strPath, "/", "\")
                                    strPath = Replace(strPath, "%20", " ")
                                    strPath = MasterWebPath + strPath
                                    ' Setting boolOkToSend makes strOutData, first filled by
                                    ' GetPage and then by the codec, the reply instead of a file
                                    ' from disk.
                                    boolOkToSend = True
                                    GetPage(strPath, strOutData)
                                    Usercodec.GetPendingAutoDialEdit(strDataValue, InputIPAddress.ToString, strOutData)
                                Case "changeinternalautodial"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            structPendCommand = Nothing
                                            ' Logged as command 17 before the full query text is
                                            ' stored.
                                            structPendCommand.CommandNumber = 17
                                            structPendCommand.DateTime = Now
                                            structPendCommand.RequestingIP = InputIPAddress.ToString
                                            Usercodec.collPendingCommands.Add(structPendCommand)
                                            Usercodec.StoreCodecAutoDial(strData2)
                                        Case modData.enumUserRights.enmelDialHangupOnly, modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to change autodial information!")
                                    End Select
                                Case "changeserverautodial", "addserverautodial"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            ' Both the change and the add command pass the full
                                            ' query text to StoreServerAutoDial.
                                            Usercodec.StoreServerAutoDial(strData2)
                                        Case modData.enumUserRights.enmelDialHangupOnly, modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to change autodial information!")
                                    End Select
                                Case "autodialservereditrequest"
                                    ' Maps the path the same way as getedit;
                                    ' FillServerAutoDialData then fills the page text.
                                    strPath = ""
                                    strPath = strFileName
                                    If strPath.Substring(0, 1) = "/" Then strPath = strPath.Substring(1)
                                    strPath = Replace(strPath, "/", "\")
                                    strPath = Replace(strPath, "%20", " ")
                                    strPath = MasterWebPath + strPath
                                    boolOkToSend = True
                                    GetPage(strPath, strOutData)
                                    Usercodec.FillServerAutoDialData(strDataValue, strOutData)
                                Case "autodialserverrequestremove"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl
                                            Usercodec.RemoveServerAutodial(strDataValue)
                                        Case modData.enumUserRights.enmelDialHangupOnly, modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to remove autodials!")
                                    End Select
                                Case "autodialserverdialrequest"
                                    Select Case enumRights
                                        Case modData.enumUserRights.enmelFullControl, modData.enumUserRights.enmelDialHangupOnly
                                            Usercodec.DialServerAutodial(strDataValue)
                                        Case modData.enumUserRights.enmelViewOnly
                                            AddErrorMessageCue(InputIPAddress.ToString, "This account is not authorized to dial!")
                                    End Select
                            End Select
                        End If
                    End If
                    ' Every authorized request reaches this point, with or without a command.
                    ' boolOkToSend decides between the reply built above and a file from disk.
                    strPath = ""
                    If boolOkToSend = False Then
                        ' strFileName here is either the whole path (no codec prefix) or the
                        ' "/rest" left after a codec name. The leading slash is removed and the
                        ' path is joined to MasterWebPath.
                        strPath = strFileName
                        If strPath.Substring(0, 1) = "/" Then strPath = strPath.Substring(1)
                        strPath = Replace(strPath, "/", "\")
                        strPath = Replace(strPath, "%20", " ")
                        strPath = MasterWebPath + strPath

                        Try
                            ' .htm and .html files are read as text and their placeholders filled.
                            ' Any other file is sent as raw bytes.
                            If (LCase(strPath.Substring(Len(strPath) - 4)) = ".htm" Or LCase(strPath.Substring(Len(strPath) - 5)) = ".html") Then
                                GetPage(strPath, strPageData)
                                ReplaceDataInPage(strPageData, Usercodec, strFileName, InputIPAddress.ToString)
                                ' The data field is HTML-encoded before it goes into the page, so
                                ' quotes and angle brackets in it appear as text.
                                strPageData = Replace(strPageData, "***EditPending***", Net.WebUtility.HtmlEncode(strDataValue), , , vbTextCompare)
                                ' Queued messages for this IP are added only to statdata.htm,
                                ' compared ignoring case against the full path.
                                If LCase(strPath) = LCase(MasterWebPath) + "statdata.htm" Then AppendErrorMessages(InputIPAddress.ToString, strPageData)
                                Winsock1.SendData(strPageData, sockHandler)
                            Else
                                GetPage(strPath, byteData)
                                Winsock1.SendData(byteData, sockHandler)
                            End If
                        Catch ex As IO.IOException
                            Winsock1.SendData("<HTML><BODY>File not found.</BODY></HTML>", sockHandler)
                        End Try
                    Else
                        ' Sends the codec page, redirect, refusal text or edit page built above.
                        Winsock1.SendData(strOutData, sockHandler)
                    End If
                Else
                    ' Without a login the default reply is a redirect to Index.htm, and only a
                    ' login command can change it.
                    strOutData = CreateRedirect("Index.htm")
                    If Len(strData2) > 0 Then
                        strArrayAmper1 = Split(strData2, "&")
                        For Each strEachElement In strArrayAmper1
                            strArrayAmper2 = Split(strEachElement, "=")
                            If strArrayAmper2.Length = 2 Then
                                ' Unlike the authorized branch, these field names are not passed
                                ' through LCase before comparison.
                                Select Case strArrayAmper2(0)
                                    Case "Command" : strCommand = strArrayAmper2(1)
                                    Case "ReturnPage"
                                        ' For a GET login, the current path is rendered as the
                                        ' return page. Usercodec is never assigned in this branch,
                                        ' so only the demo and codec-list placeholders are filled.
                                        ' For a POST, the ReturnPage value becomes a redirect.
                                        If intPostStartPos = 0 Then
                                            GetPage(MasterWebPath + strFileName, strReturnPage)
                                            ReplaceDataInPage(strReturnPage, Usercodec, strFileName, InputIPAddress.ToString)
                                        Else
                                            strReturnPage = CreateRedirect(strArrayAmper2(1))
                                        End If
                                        boolOkToSend = True
                                    Case "PWord" : strPWord = strArrayAmper2(1)
                                    Case "UserName" : strUserName = strArrayAmper2(1)
                                End Select
                            End If
                        Next

                        If strCommand <> "" Then
                            Select Case LCase(strCommand)
                                Case "login"
                                    ' A successful login sends the return page built above. A
                                    ' failed one sends the refusal text, and VerifyLogin has also
                                    ' dropped any earlier login of this IP.
                                    If VerifyLogin(strUserName, strPWord, InputIPAddress.ToString) = False Then strOutData = "<HTML><BODY>You are not authorized to use this system!</BODY></HTML>" Else strOutData = strReturnPage
                            End Select
                        End If
                    End If
                    ' Every request without a valid login ends with this single send.
                    Winsock1.SendData(strOutData, sockHandler)
                End If
            End If
        End If
    End Sub

    Private Function CreateRedirect(ByVal strRoot As String) As String
        Dim strOutData As String
        Dim strPageText As String = Trim(strRoot)

        If Left(strPageText, 1) = "/" Then strPageText = strPageText.Substring(1)
        ' Only a page of this server: a scheme, host or second slash sends the browser to Index.htm.
        If InStr(strPageText, ":") > 0 Or Left(strPageText, 1) = "/" Or Left(strPageText, 1) = "\" Then strPageText = "Index.htm"

        ' The target is HTML-encoded, so a quote in it becomes an entity instead of ending the
        ' content attribute. Chr(34) is the double quote, and Chr(62) is the ">" that closes the
        ' meta tag.
        strOutData = "<HTML><HEAD><meta http-equiv=" + Chr(34) + "refresh" + Chr(34) + " content=" + Chr(34) + "0;url=" + Net.WebUtility.HtmlEncode(strPageText) + Chr(34) + Chr(62)
        strOutData = strOutData + "</HEAD><BODY link=" + Chr(34) + "#FFFFFF" + Chr(34) + " vlink=" + Chr(34) + "#FFFFFF" + Chr(34) + " alink=" + Chr(34) + "#FFFFFF" + Chr(34) + " text=" + Chr(34) + "#FFFFFF" + Chr(34) + " bgcolor=" + Chr(34) + "#020132" + Chr(34) + ">" + "</BODY></HTML>"

        Return strOutData
    End Function

    ''' <summary>
    ''' Puts an alert script holding strMessage in double quotes at the front of the page. Each call
    ''' goes before the previous ones, so for messages A then B the page starts with B's script and
    ''' B's alert shows first.
    ''' </summary>
    Private Sub AddMessage(ByRef strPageData As String, ByVal strMessage As String)
        Dim strData As String

        strData = "<Script>" + "alert(" + Chr(34) + strMessage + Chr(34) + ");" + "</SCRIPT>"
        strPageData = strData + strPageData
    End Sub


    ''' <summary>
    ''' Text loader with a cache. A match in FileLocationArray, ignoring case, returns that slot's
    ''' strData without reading the disk. Otherwise the path must pass IsInsideWebPath, the file is
    ''' read whole, and its text is stored in the next ring slot.
    ''' </summary>
    Private Sub GetPage(ByVal strPageName As String, ByRef strData As String)
        Dim objFileStream As IO.FileStream
        Dim objReader As IO.StreamReader
        Dim strOutData As String
        Dim intCurFileLocation As Int32

        For intCurFileLocation = 0 To FileLocationArray.Length - 1
            If LCase(strPageName) = LCase(FileLocationArray(intCurFileLocation)) Then
                strData = FileArray(intCurFileLocation).strData
                Exit Sub
            End If
        Next

        ' The caller's IOException handler catches this exception just like a missing file.
        If IsInsideWebPath(strPageName) = False Then Throw New IO.FileNotFoundException("File not found.", strPageName)

        objFileStream = New IO.FileStream(strPageName, IO.FileMode.Open, IO.FileAccess.Read)
        objReader = New System.IO.StreamReader(objFileStream)
        strOutData = objReader.ReadToEnd
        objReader.Close()
        objFileStream.Close()
        strData = strOutData

        ' The counter moves forward before the write and wraps to 0 past the last index. With
        ' three slots, successive loads use 1, 2, 0, 1, so the slot written longest ago is the one
        ' replaced. The binary overload shares this counter.
        intRecentPageAdded += 1
        If intRecentPageAdded > FileArray.Length - 1 Then intRecentPageAdded = 0
        FileArray(intRecentPageAdded).CommonPath = strPageName
        FileArray(intRecentPageAdded).strData = strOutData
        FileLocationArray(intRecentPageAdded) = strPageName
    End Sub

    ''' <summary>
    ''' Binary counterpart that shares the cache arrays and counter. A hit returns the slot's
    ''' byteArrayData, which this code writes only when this overload loaded the file.
    ''' </summary>
    Private Sub GetPage(ByVal strPageName As String, ByRef arrayBytes() As Byte)
        Dim objFileStream As IO.FileStream
        Dim objReader As IO.BinaryReader
        Dim arrayOutBytes() As Byte
        Dim intCurFileLocation As Int32

        For intCurFileLocation = 0 To FileLocationArray.Length - 1
            If LCase(strPageName) = LCase(FileLocationArray(intCurFileLocation)) Then
                arrayBytes = FileArray(intCurFileLocation).byteArrayData
                Exit Sub
            End If
        Next

        If IsInsideWebPath(strPageName) = False Then Throw New IO.FileNotFoundException("File not found.", strPageName)

        objFileStream = New IO.FileStream(strPageName, IO.FileMode.Open, IO.FileAccess.Read)
        objReader = New System.IO.BinaryReader(objFileStream)
        ' An upper bound of Length - 1 allocates exactly Length bytes, so an empty file gives an
        ' empty array.
        ReDim arrayOutBytes(objFileStream.Length - 1)
        objReader.Read(arrayOutBytes, 0, objFileStream.Length)
        objReader.Close()
        objFileStream.Close()
        arrayBytes = arrayOutBytes

        intRecentPageAdded += 1
        If intRecentPageAdded > FileArray.Length - 1 Then intRecentPageAdded = 0
        FileArray(intRecentPageAdded).CommonPath = strPageName
        FileArray(intRecentPageAdded).byteArrayData = arrayOutBytes
        FileLocationArray(intRecentPageAdded) = strPageName
    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and compares them as lowercase prefixes. The base always
    ''' ends in a separator, so "C:\Web\" does not admit "C:\WebOld\a.htm". ".." is resolved first,
    ''' so "C:\Web\..\x.txt" becomes "C:\x.txt" and fails. An empty or unset MasterWebPath means the
    ''' current directory.
    ''' </summary>
    Private Function IsInsideWebPath(ByVal strPageName As String) As Boolean
        Dim strBase As String = MasterWebPath
        If strBase Is Nothing OrElse strBase = "" Then strBase = "."
        strBase = IO.Path.GetFullPath(strBase)
        If Not strBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then strBase = strBase + IO.Path.DirectorySeparatorChar.ToString
        Return IO.Path.GetFullPath(strPageName).ToLower().StartsWith(strBase.ToLower())
    End Function

    ''' <summary>
    ''' Fills the ***Name*** placeholders in strData, matching them ignoring case. Most blocks run
    ''' only when their marker appears, and codec values come from CodecHolder.StatCodec. With no
    ''' codec, only the demo and codec-list placeholders change. Any exception outside the two
    ''' autodial blocks replaces the whole page with an error page.
    ''' </summary>
    Private Sub ReplaceDataInPage(ByRef strData As String, ByRef CodecHolder As modData.ICodec, ByVal strReturnPage As String, ByVal strIPAdd As String)
        Dim arrayServerAutoNames() As String
        Dim LineHolder As clsLine
        Dim TestCodec As modData.ICodec
        Dim x, intFirstCodec As Int32
        Dim strReplace, strDigitString, strData2, strEachElement As String
        Dim intIx As Integer

        Try
            If InStr(strData, "***DEMOMODE***", vbTextCompare) > 0 Then
                If boolDemoMode = False Then strData = Replace(strData, "***DEMOMODE***", " ")
            End If

            If InStr(strData, "***CodecList***", vbTextCompare) > 0 Then

                ' intFirstCodec works as a flag: False stores 0 and True stores -1. Only the first
                ' codec in collCodecs gets SELECTED.
                intFirstCodec = False
                For Each TestCodec In collCodecs
                    If intFirstCodec = False Then strReplace = strReplace + "<OPTION SELECTED>" + TestCodec.Name + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + TestCodec.Name + "</OPTION>"
                    intFirstCodec = True
                Next

                intFirstCodec = False
                strData = Replace(strData, "***CodecList***", strReplace, , , vbTextCompare)
            End If

            If IsNothing(CodecHolder) = False Then
                If Trim(CodecHolder.Name) = "" Then
                    strData = Replace(strData, "***CodecName***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***CodecName***", CodecHolder.Name, , , vbTextCompare)
                End If

                ' Str gives a leading space for non-negative numbers, so the index appears as, for
                ' example, " 2".
                strData = Replace(strData, "***CodecIndex***", Str(CodecHolder.ChainIndex), , , vbTextCompare)

                If Trim(CodecHolder.StatCodec.clsGenNetworkMode.strValue) = "" Then
                    strData = Replace(strData, "***NetworkMode***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***NetworkMode***", CodecHolder.StatCodec.clsGenNetworkMode.strValue, , , vbTextCompare)
                End If

                If Trim(CodecHolder.StatCodec.strBitrate) = "" Then
                    strData = Replace(strData, "***Bitrate***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***Bitrate***", CodecHolder.StatCodec.strBitrate, , , vbTextCompare)
                End If

                ' Element 1 of these arrays feeds the status fields, while the select lists below
                ' use element 2.
                If Trim(CodecHolder.StatCodec.arrayAudioMode(1).strValue) = "" Then
                    strData = Replace(strData, "***AudioMode***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***AudioMode***", CodecHolder.StatCodec.arrayAudioMode(1).strValue, , , vbTextCompare)
                End If

                If Trim(CodecHolder.StatCodec.arrayCompressionTypes(1).strValue) = "" Then
                    strData = Replace(strData, "***Compress***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***Compress***", CodecHolder.StatCodec.arrayCompressionTypes(1).strValue, , , vbTextCompare)
                End If

                If Trim(CodecHolder.StatCodec.strSoftRevision) = "" Then
                    strData = Replace(strData, "***SoftRev***", "Unknown", , , vbTextCompare)
                Else
                    strData = Replace(strData, "***SoftRev***", CodecHolder.StatCodec.strSoftRevision, , , vbTextCompare)
                End If

                If InStr(strData, "***AlarmStatus***", vbTextCompare) > 0 Then
                    strData = Replace(strData, "***AlarmStatus***", CodecHolder.StatCodec.arrayDataSettings(17).strValue, , , vbTextCompare)
                End If

                If InStr(strData, "***Announcements***", vbTextCompare) > 0 Then
                    strData = Replace(strData, "***Announcements***", CodecHolder.GetAnnouncements(strIPAdd), , , vbTextCompare)
                End If

                ' Receives the request path as the caller passed it, for example
                ' "Studio1/main.htm" or "/status.htm".
                strData = Replace(strData, "***ReturnPage***", strReturnPage, , , vbTextCompare)

                If InStr(strData, "***LStat", vbTextCompare) > 0 Then
                    For x = 1 To CodecHolder.StatCodec.intNumLines
                        LineHolder = CodecHolder.StatCodec.arrayLines(x)
                        If x < 10 Then strReplace = "0" + Trim(Str(x)) Else strReplace = Trim(Str(x))
                        strReplace = "***LStat" + strReplace + "***"
                        If LineHolder.strStatus Is Nothing Then
                            strData = Replace(strData, strReplace, "Unknown", , , vbTextCompare)
                        Else
                            strData = Replace(strData, strReplace, LineHolder.strStatus, , , vbTextCompare)
                        End If
                    Next
                End If

                ' Each settings select starts with an unselected "Unknown" option, then lists the
                ' setting's collOptions, with SELECTED on the one equal to strValue ignoring case.
                ' If none matches, no option is marked.
                If InStr(strData, "***System***", vbTextCompare) > 0 Then
                    If InStr(strData, "***System_Embedded_AuxData***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(3)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_AuxData***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_Embedded_Timecode***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(4)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_Timecode***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_Embedded_Channel***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(5)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_Channel***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_Embedded_RemoteStat***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(6)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_RemoteStat***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_Embedded_RemoteStatIn***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(7)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_RemoteStatIn***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_Embedded_Contacts***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(8)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_Embedded_Contacts***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_DialTimeout***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(13)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_DialTimeout***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_ImuxMode***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(12)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_ImuxMode***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***System_RemoteStatusInput***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(9)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***System_RemoteStatusInput***", strReplace, , , vbTextCompare)
                    End If

                    With CodecHolder.StatCodec.arrayDataSettings(11)
                        strData = Replace(strData, "***System_SpeedDialRedial_FrontInputValue***", .strValue, , , vbTextCompare)
                    End With

                    ' Only "On" and "Off" fill these tokens: "On" gives Value = "ON" checked, and
                    ' "Off" gives Value = "Off". Any other value leaves the placeholder in the
                    ' page.
                    Select Case CodecHolder.StatCodec.arrayDataSettings(10).strValue
                        Case "On"
                            strData = Replace(strData, "***System_SpeedDialRedial_Redial***", "Value = " + Chr(34) + "ON" + Chr(34) + " checked", , , vbTextCompare)
                        Case "Off"
                            strData = Replace(strData, "***System_SpeedDialRedial_Redial***", "Value = " + Chr(34) + "Off" + Chr(34), , , vbTextCompare)
                    End Select

                    Select Case CodecHolder.StatCodec.arrayDataSettings(16).strValue
                        Case "On"
                            strData = Replace(strData, "***System_SendCallingNumber***", "Value = " + Chr(34) + "ON" + Chr(34) + " checked", , , vbTextCompare)
                        Case "Off"
                            strData = Replace(strData, "***System_SendCallingNumber***", "Value = " + Chr(34) + "Off" + Chr(34), , , vbTextCompare)
                    End Select

                    Select Case CodecHolder.StatCodec.arrayDataSettings(14).strValue
                        Case "On"
                            strData = Replace(strData, "***System_AutoSetup***", "Value = " + Chr(34) + "ON" + Chr(34) + " checked", , , vbTextCompare)
                        Case "Off"
                            strData = Replace(strData, "***System_AutoSetup***", "Value = " + Chr(34) + "Off" + Chr(34), , , vbTextCompare)
                    End Select
                End If

                ' For ISDN, X21 Slave or X21 Master, exactly one network-mode radio gets
                ' "Checked", and any other mode blanks all three. The two line-speed groups work
                ' the same way with 56k and 64k.
                If InStr(strData, "***Network***", vbTextCompare) > 0 Then
                    strData2 = CodecHolder.StatCodec.clsGenNetworkMode.strValue
                    Select Case strData2
                        Case "ISDN" : strData = Replace(strData, "***Network_NetworkModeX21Slave***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeX21Master***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeISDN***", "Checked", , , vbTextCompare)
                        Case "X21 Slave" : strData = Replace(strData, "***Network_NetworkModeX21Slave***", "Checked", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeX21Master***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeISDN***", " ", , , vbTextCompare)
                        Case "X21 Master" : strData = Replace(strData, "***Network_NetworkModeX21Slave***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeX21Master***", "Checked", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeISDN***", " ", , , vbTextCompare)
                        Case Else : strData = Replace(strData, "***Network_NetworkModeX21Slave***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeX21Master***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_NetworkModeISDN***", " ", , , vbTextCompare)
                    End Select

                    strData2 = CodecHolder.StatCodec.arrayDataSettings(1).strValue
                    Select Case strData2
                        Case "56k" : strData = Replace(strData, "***Network_CurrentLineSpeed56***", "Checked", , , vbTextCompare) : strData = Replace(strData, "***Network_CurrentLineSpeed64***", " ", , , vbTextCompare)
                        Case "64k" : strData = Replace(strData, "***Network_CurrentLineSpeed56***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_CurrentLineSpeed64***", "Checked", , , vbTextCompare)
                        Case Else : strData = Replace(strData, "***Network_CurrentLineSpeed56***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_CurrentLineSpeed64***", " ", , , vbTextCompare)
                    End Select

                    strData2 = CodecHolder.StatCodec.arrayDataSettings(2).strValue
                    Select Case strData2
                        Case "56k" : strData = Replace(strData, "***Network_DefaultLineSpeed56***", "Checked", , , vbTextCompare) : strData = Replace(strData, "***Network_DefaultLineSpeed64***", " ", , , vbTextCompare)
                        Case "64k" : strData = Replace(strData, "***Network_DefaultLineSpeed56***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_DefaultLineSpeed64***", "Checked", , , vbTextCompare)
                        Case Else : strData = Replace(strData, "***Network_DefaultLineSpeed56***", " ", , , vbTextCompare) : strData = Replace(strData, "***Network_DefaultLineSpeed64***", " ", , , vbTextCompare)
                    End Select

                    ' Uses the same two-digit numbering as the status lines to fill ***LSpidNN***
                    ' and ***LDNNumNN*** for each line.
                    For x = 1 To CodecHolder.StatCodec.intNumLines
                        LineHolder = CodecHolder.StatCodec.arrayLines(x)
                        If x < 10 Then strDigitString = "0" + Trim(Str(x)) Else strDigitString = Trim(Str(x))
                        strDigitString = "***LSpid" + strDigitString + "***"
                        If LineHolder.strSpid Is Nothing Then
                            strData = Replace(strData, strDigitString, "Unknown", , , vbTextCompare)
                        Else
                            strData = Replace(strData, strDigitString, LineHolder.strSpid, , , vbTextCompare)
                        End If

                        If x < 10 Then strDigitString = "0" + Trim(Str(x)) Else strDigitString = Trim(Str(x))
                        strDigitString = "***LDNNum" + strDigitString + "***"
                        If LineHolder.strLDN Is Nothing Then
                            strData = Replace(strData, strDigitString, "Unknown", , , vbTextCompare)
                        Else
                            strData = Replace(strData, strDigitString, LineHolder.strLDN, , , vbTextCompare)
                        End If
                    Next

                End If

                ' The audio selects are also filled on pages that carry the autodial-add marker.
                If InStr(strData, "***Audio***", vbTextCompare) > 0 Or InStr(strData, "***AutoDialServerAddEntry***", vbTextCompare) > 0 Then
                    If InStr(strData, "***Audio_Compression***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayCompressionTypes(2)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***Audio_Compression***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***Audio_AudioMode***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayAudioMode(2)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***Audio_AudioMode***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***Audio_Loopback***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayLoopback(1)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***Audio_Loopback***", strReplace, , , vbTextCompare)
                    End If

                    If InStr(strData, "***Audio_AutoSync***", vbTextCompare) > 0 Then
                        strReplace = ""
                        With CodecHolder.StatCodec.arrayDataSettings(15)
                            strReplace = strReplace + "<OPTION>" + "Unknown" + "</OPTION>"
                            For Each strEachElement In .collOptions
                                If LCase(.strValue) = LCase(strEachElement) Then strReplace = strReplace + "<OPTION SELECTED>" + strEachElement + "</OPTION>" Else strReplace = strReplace + "<OPTION>" + strEachElement + "</OPTION>"
                            Next
                        End With
                        strData = Replace(strData, "***Audio_AutoSync***", strReplace, , , vbTextCompare)
                    End If

                End If

                ' Errors in the two autodial blocks are swallowed so the rest of the page still
                ' goes out, and the marker then stays in the page. An empty name array also leaves
                ' the marker. Blank names are skipped but keep their position numbers: names "A",
                ' "", "C" give entries built from indexes 0 and 2.
                Try
                    If InStr(strData, "***Autodials***", vbTextCompare) > 0 Then
                        If CodecHolder.StatCodec.arrayCodecAutodialNames.Length > 0 Then
                            strReplace = ""
                            For intIx = 0 To CodecHolder.StatCodec.arrayCodecAutodialNames.Length - 1
                                strDigitString = CodecHolder.StatCodec.arrayCodecAutodialNames(intIx)
                                If Trim(strDigitString) <> "" Then
                                    strReplace = strReplace + "<Option><STRONG>" + ReturnDigitString(intIx, 2) + "- " + strDigitString + "</STRONG></OPTION>" + ControlChars.CrLf
                                End If
                            Next
                            strData = Replace(strData, "***Autodials***", strReplace, , , vbTextCompare)
                        End If
                    End If

                Catch ex As Exception

                End Try

                Try
                    If InStr(strData, "***AutodialsServer***", vbTextCompare) > 0 Then
                        ' Server-side names come from ReturnServerAutoDialNames for the codec's
                        ' list type and are listed the same way as the codec's own autodials.
                        arrayServerAutoNames = ReturnServerAutoDialNames(CodecHolder.StatCodec.AutoDialListType)
                        If arrayServerAutoNames.Length > 0 Then
                            strReplace = ""
                            For intIx = 0 To arrayServerAutoNames.Length - 1
                                strDigitString = arrayServerAutoNames(intIx)
                                If Trim(strDigitString) <> "" Then
                                    strReplace = strReplace + "<Option><STRONG>" + ReturnDigitString(intIx, 2) + "- " + strDigitString + "</STRONG></OPTION>" + ControlChars.CrLf
                                End If
                            Next
                            strData = Replace(strData, "***AutodialsServer***", strReplace, , , vbTextCompare)
                        End If
                    End If


                Catch ex As Exception

                End Try

            End If
        Catch
            ' Any failure above discards the partly filled page in favour of this fixed error
            ' text.
            strData = "<HTML><BODY>Error Generating Page</BODY></HTML>"
        End Try
    End Sub

    ''' <summary>
    ''' Compares the name ignoring case and the password exactly against collUsers. On the first
    ''' match, it records or refreshes this IP in collAuthentIPs with Count 0 and the user's rights.
    ''' If no user matches, any existing entry for this IP is removed, so a failed login also ends
    ''' that address's earlier login.
    ''' </summary>
    Private Function VerifyLogin(ByVal strUserName, ByVal strPassword, ByVal strIPAddress) As Boolean
        Dim strAuthentIP As modData.structAuthIP
        Dim boolFound As Boolean
        Dim usHolder As modData.structUser
        Dim i As Integer

        ' A wrong password does not stop the search, so a later user with the same name can still
        ' match.
        For Each usHolder In collUsers
            If LCase(usHolder.Name) = LCase(strUserName) Then
                If strPassword = usHolder.Password Then
                    ' collAuthentIPs is 1-based. When the IP is found, i holds that entry's index,
                    ' which ReplaceCollElement uses to write the changed entry back.
                    For i = 1 To collAuthentIPs.Count
                        strAuthentIP = collAuthentIPs.Item(i)
                        If strAuthentIP.IP = strIPAddress Then boolFound = True : Exit For
                    Next
                    If boolFound = True Then
                        strAuthentIP.Count = 0
                        strAuthentIP.Rights = usHolder.Rights
                        ReplaceCollElement(collAuthentIPs, strAuthentIP, i)
                    Else
                        strAuthentIP.Count = 0
                        strAuthentIP.IP = strIPAddress
                        strAuthentIP.Rights = usHolder.Rights
                        collAuthentIPs.Add(strAuthentIP)
                    End If
                    Return True
                End If
            End If
        Next

        ' Removes only the first entry carrying this IP.
        For i = 1 To collAuthentIPs.Count
            strAuthentIP = collAuthentIPs.Item(i)
            If strAuthentIP.IP = strIPAddress Then collAuthentIPs.Remove(i) : Exit For
        Next
        Return False

    End Function

    ''' <summary>
    ''' Searches collAuthentIPs from the last entry backwards, so the most recently added entry for
    ''' an IP wins if there are several. A hit resets its Count to 0, writes it back, and returns
    ''' its rights through enmRights. On a miss, enmRights is left as the caller passed it.
    ''' </summary>
    Private Function UserOK(ByVal strIPAddress As String, ByRef enmRights As modData.enumUserRights) As Boolean
        Dim x As Int32
        Dim strAuthentIP As modData.structAuthIP

        For x = collAuthentIPs.Count To 1 Step -1
            strAuthentIP = collAuthentIPs.Item(x)
            If strAuthentIP.IP = strIPAddress Then
                strAuthentIP.Count = 0
                ReplaceCollElement(collAuthentIPs, strAuthentIP, x)
                enmRights = strAuthentIP.Rights
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Turns each queued message for this IP into an alert script at the top of the page, then
    ''' removes the IP's entry so each message is shown once. Only the first entry for the IP is
    ''' used. Errors are swallowed, leaving the page as far as it got.
    ''' </summary>
    Private Function AppendErrorMessages(ByVal strIP As String, ByRef strPageData As String)
        Dim strEachMessage As String
        Dim x As Int32
        Dim structMessages As modData.structMsgError

        Try
            For x = 1 To collMessages.Count
                structMessages = collMessages.Item(x)
                If structMessages.strIPAddress = strIP Then
                    For Each strEachMessage In structMessages.collMessages
                        AddMessage(strPageData, strEachMessage)
                    Next
                    collMessages.Remove(x)
                    Exit For
                End If
            Next
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Appends strMessage to this IP's queue, creating the queue on first use. AppendErrorMessages
    ''' reads and clears the queue when statdata.htm is served. Any error is swallowed and the
    ''' message is lost.
    ''' </summary>
    Friend Sub AddErrorMessageCue(ByVal strIP As String, ByVal strMessage As String)
        Dim boolFound As Boolean
        Dim X As Integer
        Dim structMessages As modData.structMsgError

        Try
            For X = 1 To collMessages.Count
                structMessages = collMessages.Item(X)
                If structMessages.strIPAddress = strIP Then boolFound = True : Exit For
            Next

            ' After Exit For, X holds the found entry's index, and ReplaceCollElement writes the
            ' updated entry back at that index.
            If boolFound = True Then
                structMessages.collMessages.Add(strMessage)
                ReplaceCollElement(collMessages, structMessages, X)
            Else
                ' A new entry gets its own Collection before its first message is added.
                structMessages.strIPAddress = strIP
                structMessages.collMessages = New Collection
                structMessages.collMessages.Add(strMessage)
                collMessages.Add(structMessages)
            End If
        Catch

        End Try

    End Sub

End Class
