''' <summary>
''' Connects the Windows service control manager to the start and stop routines in
''' modServiceHandlers.
''' </summary>
Public Class ServiceCodecSrv
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' Only one service runs in this process.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        'More than one user Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ServiceCodecSrv}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop on this instance.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'ServiceCodecSrv
        '
        Me.ServiceName = "CodecSrv"

    End Sub

#End Region

    ''' <summary>
    ''' The arguments from the start request are passed through unchanged. An error in ServiceStart
    ''' surfaces here, and the service host then reports that the service failed to start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ServiceStart(args)
    End Sub

    ''' <summary>
    ''' All teardown happens in ServiceStop, which does not let exceptions from its cleanup escape.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ServiceStop()
    End Sub
End Class
