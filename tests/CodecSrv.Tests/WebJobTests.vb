''' <summary>
''' The service's jobs from a browser's request to the codec stand-in and back, with one service
''' started for the class. There is no licence key, so the service runs in demo mode.
''' </summary>
Public Class WebJobTests
    Implements IClassFixture(Of StartedService), IDisposable

    ''' <summary>
    ''' A single service, started once by the class fixture, whose codec and shared collections
    ''' every test here uses.
    ''' </summary>
    Private ReadOnly Service As StartedService

    Public Sub New(ByVal fixture As StartedService)
        Service = fixture
        ' Waits for the first status poll to bring a software revision, so no test runs before the
        ' codec has answered.
        Assert.True(ServiceFixture.WaitFor(Function() Service.Codec.StatCodec.strSoftRevision <> ""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sessions and queued alerts are cleared after each test, so that one test's login or
        ' alerts do not carry into the next.
        collAuthentIPs = New Collection
        collMessages = New Collection
    End Sub

    Private Function Line(ByVal intLine As Integer) As String
        Return Service.Codec.StatCodec.arrayLines(intLine).strStatus
    End Function

    Private Function PageHas(ByVal strUrl As String, ByVal strText As String) As Boolean
        ' The page is asked for again until it shows the text, since the codec status is updated
        ' by polling in the background.
        Return ServiceFixture.WaitFor(Function() Service.Request(strUrl).Contains(strText))
    End Function

    <Fact>
    Public Sub StartReadsTheConfigurationAndServesTheLoginPage()
        Assert.True(boolDemoMode)
        Assert.Equal("Studio1", Service.Codec.Name)
        Assert.Equal(1, Service.Codec.ChainIndex)
        Assert.Equal(3, collUsers.Count)
        ' The web path read from UserOptions.txt gets a trailing back-slash.
        Assert.EndsWith("Web\", MasterWebPath)
        ' The 0 in the connection column of Codecs.txt gives the codec type serial as its first
        ' connection.
        Assert.Equal(enumConnect.enmelSerial, CType(CType(collCodecTypes(1), clsCodecType).collConnectUsing(1), clsConnection).intConnection)

        Dim strPage As String = Service.Request("")
        Assert.Contains("name=""PWord""", strPage)
        Assert.Contains("***DEMOMODE***", strPage)
    End Sub

    <Fact>
    Public Sub PollingFillsTheCodecStatusAndReadsBackAChangedSetting()
        Dim Status As clsCodecStat = Service.Codec.StatCodec
        Assert.True(ServiceFixture.WaitFor(Function() Line(8) = "Ready" AndAlso Status.strBitrate <> ""))
        Assert.Equal("V1.23", Status.strSoftRevision)
        Assert.Equal("ISDN", Status.clsGenNetworkMode.strValue)
        Assert.Equal("apt-X16", Status.arrayCompressionTypes(1).strValue)
        Assert.Equal("Studio 1", Status.arrayCodecAutodialNames(0))

        ' ChangeSettings puts the requested text into the cached value at once; a later poll
        ' replaces it with the codec's own reading, Remote.
        Service.Codec.ChangeSettings("Audio_Loopback=Remote Loop", "Audio", "127.0.0.1")
        Assert.Equal("Remote Loop", Status.arrayLoopback(1).strValue)
        Assert.True(ServiceFixture.WaitFor(Function() Status.arrayLoopback(1).strValue = "Remote"))
    End Sub

    <Fact>
    Public Sub LoginAcceptsTheRightPasswordRefusesAWrongOneAndEndsAfterAMinute()
        ' Without a session, a codec page redirects to Index.htm.
        Assert.Contains("url=Index.htm", Service.Request("Studio1"))
        Assert.Contains("You are not authorized to use this system!", Service.Request("CodecSelect.htm?UserName=Admin&PWord=wrong&Command=Login&ReturnPage=CodecSelect.htm"))
        Assert.Contains("<OPTION SELECTED>Studio1</OPTION>", Service.Request("CodecSelect.htm?UserName=Admin&PWord=Admin&Command=Login&ReturnPage=CodecSelect.htm"))
        ' After login the same client is let through, and the page now shows the codec and its
        ' chain index.
        Assert.Contains("Studio1 (chain index  1)", Service.Request("Studio1"))

        Dim Session As structAuthIP = collAuthentIPs(1)
        ' The session's counter is set to 59 and written back into the collection, so the session
        ' ends within five seconds instead of after a minute.
        Session.Count = 59
        ReplaceCollElement(collAuthentIPs, Session, 1)
        Assert.True(ServiceFixture.WaitFor(Function() collAuthentIPs.Count = 0, 5))
        Assert.Contains("url=Index.htm", Service.Request("Studio1"))
    End Sub

    <Fact>
    Public Sub CodecSelectOpensTheCodecPageAndStatdataShowsTheQueuedAlerts()
        Service.Login("Admin")
        ' CodecSelect answers with a redirect to the chosen codec's page.
        Assert.Contains("url=Studio1""", Service.Request("CodecSelect.htm?Data=Studio1&Command=CodecSelect&ReturnPage=CodecSelect.htm"))
        Assert.True(PageHas("Studio1", "Line 1: Ready"))
        Dim strPage As String = Service.Request("Studio1")
        Assert.Contains("Network: ISDN &nbsp; Bitrate: 128", strPage)
        Assert.Contains("Revision: V1.23", strPage)
        ' The codec's speed dials appear in the page's list with their two-digit index.
        Assert.Contains("<Option><STRONG>01- Studio 2</STRONG></OPTION>", strPage)
        Assert.Contains("File not found.", Service.Request("Studio1/favicon.ico"))

        Service.Login("viewer")
        ' The viewer's hangup is refused, and the refusal is queued as an alert that the next
        ' statdata page shows at its very start.
        Service.Request("Studio1?Command=HangupAll&ReturnPage=Studio1")
        strPage = Service.Request("Studio1/statdata.htm")
        Assert.StartsWith("<Script>alert(""This account is not authorized to hangup lines!"");</SCRIPT><html>", strPage)
        Assert.Contains("<meta http-equiv=""refresh"" content=""5"">", strPage)
        ' An alert is shown only once, so a second statdata request has none.
        Assert.DoesNotContain("alert(", Service.Request("Studio1/statdata.htm"))
    End Sub

    <Fact>
    Public Sub HangingUpOneLineOrAllReachesTheCodec()
        Service.Login("dialer")
        ' Dialled directly on the codec object, bypassing the web rights and demo checks, to get
        ' two active lines.
        Service.Codec.DialLine("2_5550002")
        Service.Codec.DialLine("5_5550005")
        Assert.True(ServiceFixture.WaitFor(Function() Line(2) = "Active" AndAlso Line(5) = "Active"))

        Assert.Contains("url=Studio1", Service.Request("Studio1?Data=2&Command=Hangup&ReturnPage=Studio1"))
        Assert.True(ServiceFixture.WaitFor(Function() Line(2) = "Ready"))
        Assert.Equal("Active", Line(5))
        Assert.True(PageHas("Studio1", "Last message: Hanging Up Single Line!"))

        Service.Request("Studio1?Command=HangupAll&ReturnPage=Studio1")
        Assert.True(ServiceFixture.WaitFor(Function() Line(5) = "Ready"))
        Assert.True(PageHas("Studio1", "Last message: Hanging Up All Lines!"))
    End Sub

    <Fact>
    Public Sub RightsAndDemoModeRefuseTheirCommandsWithAlerts()
        Service.Login("Admin")
        Service.Request("Studio1?Data=3_5551234&Command=DialLine&ReturnPage=Studio1")
        Dim strPage As String = Service.Request("Studio1/statdata.htm")
        Assert.Contains("Brightwater Labs for licensing information", strPage)
        Assert.Contains("running in Demo Mode.  It may not manually dial lines!", strPage)
        Assert.NotEqual("Connecting", Line(3))

        Service.Login("viewer")
        ' Each refused viewer command queues its own alert, and all three appear together on one
        ' statdata page.
        Service.Request("Studio1?Data=3_5551234&Command=DialLine&ReturnPage=Studio1")
        Service.Request("Studio1?Data=00-+Studio+1&Command=AutodialInternal&ReturnPage=Studio1")
        Service.Request("Studio1?Data=1&Command=Hangup&ReturnPage=Studio1")
        strPage = Service.Request("Studio1/statdata.htm")
        Assert.Contains("This account is not authorized to dial lines!", strPage)
        Assert.Contains("This account is not authorized to dial!", strPage)
        Assert.Contains("This account is not authorized to hangup lines!", strPage)

        Service.Login("dialer")
        ' The dialer may dial and hang up but not change settings or autodials, so the autodial
        ' list file stays empty.
        Service.Request("Studio1?Audio_AudioMode=Dual+Mono&Command=ChangeAudioSettings&ReturnPage=Studio1")
        Service.Request("Studio1?System_DialTimeout=5&Command=ChangeSystemSettings&ReturnPage=Studio1")
        Service.Request("Studio1?EditName=X&Command=AddServerAutodial&ReturnPage=Studio1")
        strPage = Service.Request("Studio1/statdata.htm")
        Assert.Contains("This account is not authorized to change audio settings!", strPage)
        Assert.Contains("This account is not authorized to change system settings!", strPage)
        Assert.Contains("This account is not authorized to change autodial information!", strPage)
        Assert.Equal("", File.ReadAllText(Path.Combine(Service.strFolder, "APTAutoDial.txt")))
    End Sub

    <Fact>
    Public Sub SettingsChangesAreAcknowledgedAndReadBackFromTheCodec()
        Service.Login("Admin")
        ' Unknown values for the other audio fields travel with the one real change, and only the
        ' audio mode is acknowledged.
        Service.Request("Studio1?Audio_Compression=Unknown&Audio_AudioMode=Dual+Mono&Audio_Loopback=Unknown&Audio_AutoSync=Unknown&Command=ChangeAudioSettings&ReturnPage=Studio1")
        Assert.True(PageHas("Studio1", "Last message: Changed Audio Mode!"))
        Assert.True(PageHas("Studio1", "Audio: Dual Mono "))

        Service.Request("Studio1?UnitMode=ISDN&CurrentLineSpeed=56k&DefaultLineSpeed=64k&Command=ChangeNetworkSettings&ReturnPage=Studio1")
        Assert.True(PageHas("Studio1", "Last message: Line Speeds Changed!"))
        Assert.True(PageHas("Studio1", "Bitrate: 112"))

        ' The checkbox field is sent twice, false and then true; the codec reads back On.
        Service.Request("Studio1?System_DialTimeout=15&System_SendCallingNumber=false&System_SendCallingNumber=true&Command=ChangeSystemSettings&ReturnPage=Studio1")
        Assert.True(ServiceFixture.WaitFor(Function() Service.Codec.StatCodec.arrayDataSettings(16).strValue = "On"))
        Assert.True(PageHas("Studio1", "<OPTION SELECTED>15</OPTION>"))
        Assert.Contains("name=""System_SendCallingNumber"" value=""true"" Value = ""ON"" checked", Service.Request("Studio1"))
    End Sub

    <Fact>
    Public Sub CodecSpeedDialsAreDialledReadForEditingAndStored()
        Service.Login("Admin")
        Service.Request("Studio1?Data=00-+Studio+1&Command=AutodialInternal&ReturnPage=Studio1")
        Assert.True(ServiceFixture.WaitFor(Function() Line(1) = "Active" AndAlso Line(2) <> "Connecting"))
        Assert.True(PageHas("Studio1", "Last message: AutoDial Initiated!"))

        Assert.Contains("name=""DialNum01"" value=""5550101""", ReadSpeedDial("01- Studio 2", "5550101"))
        ' Quotes in an entry name come back HTML-escaped in the form value.
        Assert.Contains("value=""01- Say &quot;Hi&quot;""", Service.Request("Studio1/AutoDialWait.htm?Data=01-+Say+""Hi""&Command=AutodialInternalEditRequest"))

        ' Changing speed dial 01 writes to the codec; reading it back afterwards confirms the new
        ' name, number and line speed.
        Service.Request("Studio1/Milano.htm?EditIndex=01&EditName=News&LineSpeed=56k&Algorythm=apt-X16&AudioMode=Mono&AutoSync=Off&DialNum01=5559999&DialNum02=&ReturnPage=Milano.htm&Command=ChangeInternalAutodial")
        Assert.True(PageHas("Studio1/Milano.htm", "Last message: Speed Dial Modified!"))
        Dim strPage As String = ReadSpeedDial("01- News", "5559999")
        Assert.Contains("<Option Selected>56k</Option>", strPage)
        Assert.Contains("name=""EditName"" value=""News""", strPage)
    End Sub

    ' Asks for a codec speed dial as the wait page does, then fetches the edit page once the codec's
    ' reply had time to come; a request answered too early is asked again.
    Private Function ReadSpeedDial(ByVal strEntry As String, ByVal strExpected As String) As String
        Dim strPage As String = Nothing
        Dim strData As String = Replace(strEntry, " ", "+")
        Assert.True(ServiceFixture.WaitFor(
            Function()
                ' The wait page echoes the entry in its Data field, and the half-second pause
                ' gives the codec's reply time to arrive before the edit page is fetched.
                Assert.Contains("name=""Data"" value=""" & strEntry & """", Service.Request("Studio1/AutoDialWait.htm?Data=" & strData & "&Command=AutodialInternalEditRequest"))
                Threading.Thread.Sleep(500)
                strPage = Service.Request("Studio1/AutoDialEdit.htm?Data=" & strData & "&Command=GetEdit")
                ' An edit page without the expected number was answered too early, so WaitFor asks
                ' again.
                Return strPage.Contains(strExpected)
            End Function))
        Return strPage
    End Function

    <Fact>
    Public Sub ServerAutodialsAreAddedChangedDialledAndRemoved()
        Dim strList As String = Path.Combine(Service.strFolder, "APTAutoDial.txt")
        Service.Login("Admin")
        Service.Request("Studio1?EditName=Remote&LineSpeed=64k&Algorythm=apt-X16&AudioMode=Stereo&AutoSync=On&DialNum01=5551111&DialNum02=5552222&DialNum03=&Command=AddServerAutodial&ReturnPage=Studio1")
        ' The new line starts with -1, then name, speed and algorithm, an empty field, then mode,
        ' sync and the dial numbers, all tab-separated.
        Assert.StartsWith("-1" & vbTab & "Remote" & vbTab & "64k" & vbTab & "apt-X16" & vbTab & vbTab & "Stereo" & vbTab & "On" & vbTab & "5551111" & vbTab & "5552222" & vbTab,
                          File.ReadAllText(strList))
        ' The server autodial is listed at index 00 in bold.
        Assert.Contains("<Option><STRONG>00- Remote</STRONG></OPTION>", Service.Request("Studio1"))

        Dim strPage As String = Service.Request("Studio1/AutoDialEdit.htm?Data=00-+Remote&Command=AutodialServerEditRequest")
        Assert.Contains("name=""EditIndex"" value=""00""", strPage)
        Assert.Contains("name=""DialNum02"" value=""5552222""", strPage)
        Assert.Contains("<Option Selected>Stereo</Option>", strPage)
        Service.Request("Studio1/Milano.htm?EditIndex=00&EditName=Remote2&LineSpeed=56k&Algorythm=apt-X16&AudioMode=Stereo&AutoSync=On&DialNum01=5551111&DialNum02=5552222&ReturnPage=Milano.htm&Command=ChangeServerAutodial")
        Assert.Contains(vbTab & "Remote2" & vbTab & "56k" & vbTab, File.ReadAllText(strList))

        Service.Request("Studio1?Command=HangupAll&ReturnPage=Studio1")
        Assert.True(ServiceFixture.WaitFor(Function() Line(1) = "Ready" AndAlso Line(2) = "Ready"))
        Service.Request("Studio1?Data=00-+Remote2&Command=AutodialServerDialRequest&ReturnPage=Studio1")
        Assert.True(ServiceFixture.WaitFor(Function() Line(1) = "Active" AndAlso Line(2) = "Active", 20))
        ' After dialling, the codec's line speed reads 56k, the value of the changed entry.
        Assert.True(ServiceFixture.WaitFor(Function() Service.Codec.StatCodec.arrayDataSettings(2).strValue = "56k"))

        Service.Request("Studio1?Data=00-+Remote2&Command=AutodialServerRequestRemove&ReturnPage=Studio1")
        ' Removing the only entry leaves the file empty.
        Assert.Equal("", File.ReadAllText(strList))
        Assert.DoesNotContain("Remote2", Service.Request("Studio1"))
    End Sub
End Class
