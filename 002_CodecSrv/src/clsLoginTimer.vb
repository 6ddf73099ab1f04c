Imports System.Timers

Public Class clsLoginTimer

    Private WithEvents timLogin As Timer

    Public Sub New()
        timLogin = New Timer
        ' Elapsed fires once per second, so 60 ticks is about one minute.
        timLogin.Interval = 1000
        ' Starts idle; setting Enabled to True starts the ticks.
        timLogin.Enabled = False
    End Sub

    Public Property Enabled() As Boolean
        Get
            Enabled = timLogin.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Select Case Value
                Case True
                    timLogin.Enabled = True
                Case Else
                    timLogin.Stop()
                    timLogin.Enabled = False
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Any exception ends this pass silently, and the next tick walks the whole collection again.
    ''' </summary>
    Private Sub timLogin_Tick(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles timLogin.Elapsed
        'Procedure to remove Authentication IP after 1 minute
        Try
            'Loop through collAuthentIPs and remove
            Dim i As Integer
            Dim UserIPInfo As structAuthIP
            ' Walks from the end so that Remove(i) does not shift entries not yet visited.
            For i = collAuthentIPs.Count To 1 Step -1
                UserIPInfo = collAuthentIPs.Item(i)
                UserIPInfo.Count = UserIPInfo.Count + 1
                ' The entry is dropped on the tick that takes Count from 60 to 61.
                If UserIPInfo.Count > MasterSecsAllow Then
                    collAuthentIPs.Remove(i)
                Else
                    ' Stores the incremented count back at the same index.
                    ReplaceCollElement(collAuthentIPs, UserIPInfo, i)
                End If
            Next
        Catch
        End Try
    End Sub

End Class
