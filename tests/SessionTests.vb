' Staying connected: the 30-second timer (called directly), keep-alives and channel events.
Public Class SessionTests
    ''' <summary>
    ''' A single platform keep-alive must produce exactly one keepaliveResponse request.
    ''' </summary>
    <Fact>
    Public Sub PlatformKeepAlivesAreAnswered()
        Using h As New Host
            h.Connect()
            h.Server.Platform.SendKeepAlives()
            Assert.Single(h.WaitForRequests("keepaliveResponse keepalive-", 1))
        End Using
    End Sub

    <Fact>
    Public Sub ASecondChannelAnswersItsOwnKeepAlivesAndIsRenewed()
        ' With two channels, the second one opens only after a timer tick, so its own "Session
        ' started" is awaited after that tick.
        Using h As New Host("Channels=2")
            h.Connect()
            h.WaitFor(Function(p) p("Values\Text") = "Session started")
            ' The count of events seen so far is passed to the second wait, so the first channel's
            ' earlier "Session started" cannot satisfy it.
            Dim iFirst As Integer = h.Events.Count
            h.Equipment.NopTimer_Tick(Nothing)
            h.WaitFor(Function(p) p("Values\Text") = "Session started", iFirst)
            h.Server.Platform.SendKeepAlives()
            Dim lAnswers As List(Of String) = h.WaitForRequests("keepaliveResponse keepalive-", 2)
            ' The third space-separated field must differ between the two answers, showing that
            ' each channel answered its own keep-alive.
            Assert.Equal(2, lAnswers.Select(Function(s) s.Split(" "c)(2)).Distinct().Count())
            For i As Integer = 2 To 10
                h.Equipment.NopTimer_Tick(Nothing)
            Next
            Assert.Equal(2, h.WaitForRequests("PUT /com.broadsoft.xsi-events/v2.0/channel/", 2).Count)
            ' Renewal reuses the channels: only the two original POSTs exist, one per channel.
            Assert.Equal(2, h.Requests("POST /com.broadsoft.xsi-events/v2.0/channel").Count)
        End Using
    End Sub

    <Fact>
    Public Sub EveryTenthTickRenewsTheChannelThenTheSubscriptionsOfMonitoredDevices()
        Using h As Host = Host.Ready("", "200", "201")
            h.Equipment.Unmonitor("201", "")
            ' Ten ticks renew only the channel; subscription renewal follows on the eleventh tick.
            For i As Integer = 1 To 10
                h.Equipment.NopTimer_Tick(Nothing)
            Next
            Assert.Single(h.WaitForRequests("PUT /com.broadsoft.xsi-events/v2.0/channel/", 1))
            Assert.Empty(h.Requests("/subscription/"))
            ' Five requests are awaited but four expected, so a subscription PUT for 201 would
            ' fail the count.
            h.Equipment.NopTimer_Tick(Nothing)
            ' Device 200 renews its four subscriptions; unmonitored 201 renews none.
            Assert.Equal(4, h.WaitForRequests("PUT /com.broadsoft.xsi-events/v2.0/subscription/", 5).Count)
        End Using
    End Sub

    <Fact>
    Public Sub ALostSessionIsReopenedOnTheNextTick()
        Using h As New Host
            h.Connect()
            h.Server.CloseConnections()
            h.WaitFor(Function(p) p("Values\Text") = "Connection lost, reconnecting...")
            ' Counting events here means the later waits only consider what the tick triggers.
            Dim iLost As Integer = h.Events.Count
            h.Equipment.NopTimer_Tick(Nothing)
            h.WaitFor(Function(p) p("Values\Text") = "Session lost", iLost)
            h.WaitFor(Function(p) p("Values\Text") = "Reconnected", iLost)
            h.WaitFor(Function(p) p("Values\State") = "CONNECTED", iLost)
        End Using
    End Sub

    <Fact>
    Public Sub ATerminatedChannelDisconnectsOnTheNextTick()
        Using h As New Host
            h.Connect()
            h.Server.Platform.TerminateChannels()
            h.WaitFor(Function(p) InStr(p("Values\Text"), "Channel terminated: $CHANNEL-1") > 0)
            ' The termination itself changes nothing visible; the next tick reports the loss and
            ' disconnects.
            h.Equipment.NopTimer_Tick(Nothing)
            h.WaitFor(Function(p) p("Values\Text") = "Channel lost")
            h.WaitFor(Function(p) p("Values\State") = "DISCONNECTED")
        End Using
    End Sub
End Class
