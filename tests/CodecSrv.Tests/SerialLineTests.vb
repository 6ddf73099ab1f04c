''' <summary>
''' clsRS232 on the kernel32 stand-in: a frame written with OutPut reaches the codec stand-in on
''' its pseudo-terminal, and its reply comes back through commEvent and Input.
''' </summary>
Public Class SerialLineTests

    <Fact>
    Public Sub AFrameGoesOutAndTheReplyComesBackThroughCommEvent()
        Using Line As New ServiceFixture
            Dim Port As New clsRS232
            Dim strReceived As String = ""
            AddHandler Port.commEvent, Sub(intEvent) strReceived &= Port.Input
            Port.CommPort = 1
            Port.Settings = "19200,N,8,1"
            Port.SetReceiveEventChar = 3
            Port.PortOpen = True

            Port.OutPut = ChrW(2) & "001000000" & ChrW(3)

            Assert.True(ServiceFixture.WaitFor(Function() strReceived.EndsWith(ChrW(3)), 5))
            Assert.Equal(ChrW(2) & "001000005V1.23" & ChrW(3), strReceived)
            Port.PortOpen = False
            Assert.False(Port.PortOpen)

            ' A line whose far end never reads keeps the worker writing past the four seconds the close
            ' waits; the port then opens again with a worker of its own.
            Dim strDeadLine As String = Path.Combine(Line.strFolder, "dead")
            Dim procDeadLine As Process = Process.Start(New ProcessStartInfo("python3", "-c ""import os, pty, time; m, s = pty.openpty(); os.symlink(os.ttyname(s), '" & strDeadLine & "'); time.sleep(30)""") With {.UseShellExecute = False})
            Assert.True(ServiceFixture.WaitFor(Function() File.Exists(strDeadLine)))
            Environment.SetEnvironmentVariable("COM2", strDeadLine)
            Port.CommPort = 2
            Port.PortOpen = True
            Port.OutPut = New String("x"c, 1000000)
            Threading.Thread.Sleep(500)
            Port.PortOpen = False
            procDeadLine.Kill()
            Threading.Thread.Sleep(500)
            strReceived = ""
            Port.CommPort = 1
            Port.PortOpen = True
            Port.OutPut = ChrW(2) & "001000000" & ChrW(3)
            Assert.True(ServiceFixture.WaitFor(Function() strReceived.EndsWith(ChrW(3)), 10))
            Port.PortOpen = False

            Port.CommPort = 2
            Environment.SetEnvironmentVariable("COM2", Path.Combine(Line.strFolder, "none"))
            Assert.Equal("Port Open Failed: CreateFile API Failed - Port may not exist!", Assert.Throws(Of ApplicationException)(Sub() Port.PortOpen = True).Message)
        End Using
    End Sub
End Class
