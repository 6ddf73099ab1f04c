''' <summary>
''' On every 10 ms tick, moves to the next codec in collCodecs and calls IncreaseStatCount(10) on
''' it, cycling round.
''' </summary>
Public Class clsStatusCount

    Private WithEvents timStatus As New Timers.Timer
    Private lngIncreasing As Long

    Public Sub New()

        timStatus.Interval = 10
        timStatus.Enabled = False

    End Sub

    Public Property Enabled() As Boolean
        ' --- Returns the state of the timer, true is enabled, false is disabled
        Get
            Enabled = timStatus.Enabled
        End Get
        ' --- Lets caller set the timer to enabled/disabled
        Set(ByVal Value As Boolean)
            If Value = True Then
                timStatus.Enabled = True
            Else
                timStatus.Stop()
                timStatus.Enabled = False
            End If

        End Set
    End Property

    Private Sub timStatus_Tick(ByVal Sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles timStatus.Elapsed

        Dim lngIndex As Long
        ' Ticks on pool threads may overlap, so each takes its own index under the lock.
        SyncLock Me
            lngIncreasing += 1
            ' Wraps after the last codec; with three codecs the ticks visit 1, 2, 3, 1. An empty
            ' collCodecs still yields 1, and the lookup then fails.
            If lngIncreasing > modData.collCodecs.Count Then lngIncreasing = 1
            lngIndex = lngIncreasing
        End SyncLock

        Dim objCodecInfo As ICodec = collCodecs(lngIndex)
        objCodecInfo.IncreaseStatCount(10)

    End Sub

End Class
