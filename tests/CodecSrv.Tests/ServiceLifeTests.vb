' Covers the service's life cycle apart from the shared started service: each test builds its own
' ServiceFixture and starts, fails to start or stops the service itself. The results are judged
' from this process's open pseudo-terminals and from whether the web port still answers.
' SerialLinesOpen counts terminals by reading the /proc/self/fd links through libc readlink, and
' WebServerAnswers treats a socket error as a stopped server.
Imports System.Configuration.Install

''' <summary>
''' Installing, stopping and the demo time running out, each with a service of its own.
''' </summary>
Public Class ServiceLifeTests

    <Runtime.InteropServices.DllImport("libc")>
    Private Shared Function readlink(ByVal path As String, ByVal buffer As Text.StringBuilder, ByVal size As Integer) As Integer
    End Function

    ' Counts this process's open pseudo-terminals: the serial lines the kernel32 stand-in holds.
    Private Shared Function SerialLinesOpen() As Integer
        ' Each descriptor link whose target lies under /dev/pts is counted; readlink returns how
        ' many bytes it wrote, or -1 for an entry that cannot be read, and 255 keeps the result
        ' within the 256-character buffer.
        Return Directory.GetFiles("/proc/self/fd").Count(
            Function(f)
                Dim strTarget As New Text.StringBuilder(256)
                Return readlink(f, strTarget, 255) > 0 AndAlso strTarget.ToString().StartsWith("/dev/pts/")
            End Function)
    End Function

    Private Shared Function WebServerAnswers(ByVal Service As ServiceFixture) As Boolean
        Try
            ' Only a SocketException means there is no server; any other error propagates and
            ' fails the test.
            Service.Request("")
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub TheInstallerInstallsTheServiceUnderItsOwnName()
        Dim Installer As New ProjectInstaller
        Installer.Context = New InstallContext()
        Dim State As New Hashtable
        Installer.Install(State)
        Installer.Commit(State)

        Assert.Equal(New ServiceCodecSrv().ServiceName, Installer.ServiceInstaller1.ServiceName)
        Assert.Equal(ServiceProcess.ServiceStartMode.Automatic, Installer.ServiceInstaller1.StartType)
        Assert.Equal(ServiceProcess.ServiceAccount.LocalSystem, Installer.ServiceProcessInstaller1.Account)
        ' Uninstall is given the same state dictionary that Install filled, so it undoes that
        ' install.
        Installer.Uninstall(State)
    End Sub

    <Fact>
    Public Sub StopClosesTheWebServerAndTheSerialLine()
        Using Service As New ServiceFixture
            ' Counted before Start, so terminals already open in the process do not matter; the
            ' single codec should add exactly one line.
            Dim intBefore As Integer = SerialLinesOpen()
            Service.Start()
            Assert.Equal(intBefore + 1, SerialLinesOpen())
            Assert.True(WebServerAnswers(Service))

            ServiceStop()

            Assert.Equal(intBefore, SerialLinesOpen())
            Assert.False(WebServerAnswers(Service))
            Assert.Equal(0, collCodecs.Count)
        End Using
    End Sub

    <Fact>
    Public Sub AStartThatFailsIsReportedAndServesNothing()
        Using Service As New ServiceFixture
            ' Type X is not a valid codec type, so ServiceStart throws. Running it in a task makes
            ' Wait wrap the failure in an AggregateException and limits the wait to ten seconds.
            File.WriteAllText(Path.Combine(Service.strFolder, "Codecs.txt"), "Studio1" & vbTab & "X" & vbTab & "0" & vbTab & "1" & vbTab & "19200,N,8,1" & vbTab & "1")

            Assert.Throws(Of AggregateException)(Function() Threading.Tasks.Task.Run(Sub() ServiceStart(Nothing)).Wait(10000))
            Assert.False(WebServerAnswers(Service))
        End Using
    End Sub

    <Fact>
    Public Sub DemoModeWarnsAndStopsTheServiceWhenItsTimeIsUp()
        Using Service As New ServiceFixture
            Service.Start()
            Service.Login("Admin")
            ' Reflection reaches the private countdown and tick handler, so the test does not wait
            ' for the real timer.
            Dim fieldSeconds As Reflection.FieldInfo = GetType(clsWebServer).GetField("intDemoSeconds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim methodTick As Reflection.MethodInfo = GetType(clsWebServer).GetMethod("timDemoTimer_tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            ' With 120 seconds left, the first tick queues the 15-second warning while the server
            ' keeps answering, and the second tick stops the service.
            fieldSeconds.SetValue(ClientMaster, 120)

            methodTick.Invoke(ClientMaster, {Nothing, Nothing})
            Assert.Contains("The Server will shut down within the next 15 seconds!", Service.Request("Studio1/statdata.htm"))
            Assert.True(WebServerAnswers(Service))

            methodTick.Invoke(ClientMaster, {Nothing, Nothing})
            Assert.False(WebServerAnswers(Service))
            Assert.Equal(0, collCodecs.Count)
        End Using
    End Sub
End Class
