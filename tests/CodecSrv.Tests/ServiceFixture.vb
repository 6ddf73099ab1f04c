<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A configuration folder with one Milano codec on COM1 (chain index 1), three users and the
''' repository's web pages, the codec stand-in on a pseudo-terminal named by COM1, and the
''' registry's ConfigFile pointing at the folder, as CodecControl leaves it. Start runs the
''' service's own ServiceStart.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Friend ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "codecsrv-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly intWebPort As Integer
    Private ReadOnly procCodec As Process
    Private ReadOnly objSavedConfig As Object
    Private Const RegKey As String = "SOFTWARE\Software Authority\CodecControl\Reg"

    Public Sub New()
        Dim strRoot As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(strRoot, "stubs"))
            strRoot = Path.GetDirectoryName(strRoot.TrimEnd("/"c))
        End While
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        intWebPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()

        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, "Codecs.txt"), "Studio1" & vbTab & "1" & vbTab & "0" & vbTab & "1" & vbTab & "19200,N,8,1" & vbTab & "1" & vbCrLf)
        File.WriteAllLines(Path.Combine(strFolder, "Security.txt"), {
            "Admin" & vbTab & PassEncode("Admin") & vbTab & "0",
            "viewer" & vbTab & PassEncode("viewer") & vbTab & "1",
            "dialer" & vbTab & PassEncode("dialer") & vbTab & "2"})
        File.WriteAllLines(Path.Combine(strFolder, "UserOptions.txt"), {
            "WebPageDirectory=" & Path.Combine(strRoot, "002_CodecSrv", "Web"), "MasterWebPort=" & intWebPort})
        File.WriteAllText(Path.Combine(strFolder, "ListLocation.txt"), "0" & vbTab & "(APT)" & vbTab & Path.Combine(strFolder, "APTAutoDial.txt") & vbCrLf)
        File.WriteAllText(Path.Combine(strFolder, "APTAutoDial.txt"), "")

        Dim strLine As String = Path.Combine(strFolder, "com1")
        procCodec = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(strRoot, "stubs", "milano", "milano.py") & """ """ & strLine & """") With {.UseShellExecute = False})
        WaitFor(Function() File.Exists(strLine))
        Environment.SetEnvironmentVariable("COM1", strLine)

        ReadRegistry(Microsoft.Win32.Registry.LocalMachine, RegKey, "ConfigFile", objSavedConfig)
        WriteRegistry(Microsoft.Win32.Registry.LocalMachine, RegKey, "ConfigFile", strFolder)
    End Sub

    Friend ReadOnly Property Codec() As clsZMilano
        Get
            Return CType(collCodecs(1), clsZMilano)
        End Get
    End Property

    ''' <summary>
    ''' Starts the service and lets the codec poll about ten times a second, so a whole cycle of
    ''' settings reads takes seconds rather than half a minute.
    ''' </summary>
    Friend Sub Start()
        ServiceStart(Nothing)
        Codec.SetStatTime = 100
    End Sub

    ''' <summary>
    ''' One request as a browser sends it; the server answers with bare HTML and closes.
    ''' </summary>
    Friend Function Request(ByVal strUrl As String) As String
        Using client As New TcpClient()
            client.Connect(Net.Dns.GetHostAddresses(Net.Dns.GetHostName()).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork), intWebPort)
            client.ReceiveTimeout = 5000
            Dim stream As NetworkStream = client.GetStream()
            Dim byteRequest() As Byte = Text.Encoding.ASCII.GetBytes("GET /" & strUrl & " HTTP/1.0" & vbCrLf & vbCrLf)
            stream.Write(byteRequest, 0, byteRequest.Length)
            Return New StreamReader(stream, Text.Encoding.ASCII).ReadToEnd()
        End Using
    End Function

    Friend Sub Login(ByVal strUser As String)
        Assert.DoesNotContain("not authorized", Request("CodecSelect.htm?UserName=" & strUser & "&PWord=" & strUser & "&Command=Login&ReturnPage=CodecSelect.htm"))
    End Sub

    Friend Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal intSeconds As Integer = 15) As Boolean
        Dim timeEnd As Date = Now.AddSeconds(intSeconds)
        While Now < timeEnd
            If condition() Then Return True
            Threading.Thread.Sleep(50)
        End While
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If collCodecs IsNot Nothing AndAlso collCodecs.Count > 0 Then ServiceStop()
        procCodec.Kill()
        procCodec.WaitForExit()
        WriteRegistry(Microsoft.Win32.Registry.LocalMachine, RegKey, "ConfigFile", If(objSavedConfig, ""))
        Directory.Delete(strFolder, True)
    End Sub
End Class

Public Class StartedService
    Inherits ServiceFixture

    Public Sub New()
        Start()
    End Sub
End Class
