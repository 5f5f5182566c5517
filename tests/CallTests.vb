''' <summary>
''' Drives call commands through Host against the stub server and checks the call-state events each
''' one produces. The commands covered are make, answer, hold, deflect, blind and consulted
''' transfer, pickup, conference, voicemail, DTMF, recording, reset and dial-back. The private
''' helpers build on one another: Dial places a call from 200 to 201 and returns both connection
''' ids, Talk has Bob answer it, and Consult puts it on hold for transfer and calls 202. Each test
''' carries on from the state those helpers leave. Where a state can appear more than once, a test
''' records Events.Count first and passes it as iAfter, so an earlier matching event cannot satisfy
''' the wait.
''' </summary>
Public Class CallTests
    ' Alice (200) calls Bob (201); gives the two connection ids once Bob's phone rings.
    Private Shared Function Dial(h As Host, Optional sFrom As String = "200", Optional sTo As String = "201") As String()
        ' MAKECALL only answers PENDING; the call's progress arrives later as events, so the
        ' connection ids are read from the DIALING and RINGING states rather than from this
        ' result.
        Assert.Equal("PENDING", h.Command("Command=MAKECALL,Device=" & sFrom & ",Destination=" & sTo).Status)
        ' Index 0 is always the caller's connection and index 1 the callee's; the other tests rely
        ' on this order when they address commands to 200 or 201.
        Return {h.CallState(sFrom, "DIALING")("Connection"), h.CallState(sTo, "RINGING")("Connection")}
    End Function

    <Fact>
    Public Sub CallRingsIsAnsweredHeldRetrievedAndReleased()
        Using h As Host = Host.Ready("", "200", "201")
            Dim aCall As String() = Dial(h)
            ' Looking up the RINGING state again gives its packet, whose caller fields carry
            ' Alice's number and her directory name.
            Dim pRinging As dbPacket = h.CallState("201", "RINGING")
            Assert.Equal("200", pRinging("CallerTel"))
            Assert.Equal("Alice Archer", pRinging("CallerName"))
            h.Command("Command=ANSWER,Device=201,Connection=" & aCall(1))
            h.CallState("200", "CONNECTED")
            h.CallState("201", "CONNECTED")
            h.Command("Command=HOLD,Device=201,Connection=" & aCall(1))
            h.CallState("201", "HELD")
            ' Bob already reported CONNECTED before the hold, so without this mark the wait after
            ' UNHOLD would be met at once by that older event.
            Dim iHeld As Integer = h.Events.Count
            h.Command("Command=UNHOLD,Device=201,Connection=" & aCall(1))
            h.CallState("201", "CONNECTED", iAfter:=iHeld)
            h.Command("Command=HANGUP,Device=200,Connection=" & aCall(0))
            ' A hangup from the caller's side ends both ends: each device gets a Remove event with
            ' an empty state.
            h.CallState("200", "", "Remove")
            h.CallState("201", "", "Remove")
        End Using
    End Sub

    ' Bob answers Alice's call; gives both connection ids.
    Private Shared Function Talk(h As Host) As String()
        Dim aCall As String() = Dial(h)
        h.Command("Command=ANSWER,Device=201,Connection=" & aCall(1))
        h.CallState("200", "CONNECTED")
        h.CallState("201", "CONNECTED")
        Return aCall
    End Function

    ' Alice holds the talking call for transfer and calls Carol (202), who answers when asked; gives the consultation's id.
    Private Shared Function Consult(h As Host, aCall As String(), bAnswer As Boolean) As String
        ' The events so far include 200's original DIALING state, so the consultation's DIALING is
        ' looked for only past this mark.
        Dim iSetup As Integer = h.Events.Count
        h.Command("Command=SETUPTRANSFER,Device=200,Connection=" & aCall(0) & ",Destination=202")
        h.CallState("200", "HELDXFER")
        ' The consultation gets its own connection id, separate from aCall(0); TRANSFERCOMPLETE,
        ' TRANSFERCANCEL and CONFERENCECOMPLETE then name both ids.
        Dim sConsult As String = h.CallState("200", "DIALING", iAfter:=iSetup)("Connection")
        ' With bAnswer False, Carol is left ringing, which is the state the cancel test drops.
        If bAnswer Then
            h.Command("Command=ANSWER,Device=202,Connection=" & h.CallState("202", "RINGING")("Connection"))
            h.CallState("202", "CONNECTED")
        End If
        Return sConsult
    End Function

    <Fact>
    Public Sub DeflectAndBlindTransferRingTheNewParty()
        Using h As Host = Host.Ready("", "200", "201", "202")
            Dim aCall As String() = Dial(h)
            ' Deflecting sends the still-ringing call on to 202, so Bob's connection is removed
            ' and Carol rings under a connection id of her own.
            h.Command("Command=DEFLECT,Device=201,Connection=" & aCall(1) & ",Destination=202")
            h.CallState("201", "", "Remove")
            Dim sCarol As String = h.CallState("202", "RINGING")("Connection")
            h.Command("Command=ANSWER,Device=202,Connection=" & sCarol)
            h.CallState("202", "CONNECTED")
            Dim iBefore As Integer = h.Events.Count
            h.Command("Command=TRANSFERBLIND,Device=202,Connection=" & sCarol & ",Destination=201")
            h.CallState("202", "", "Remove")
            ' Alice stays the caller through the blind transfer, so Bob rings again with CallerTel
            ' 200. The mark skips the RINGING event Bob had from Dial.
            Assert.Equal("200", h.CallState("201", "RINGING", iAfter:=iBefore)("CallerTel"))
        End Using
    End Sub

    <Fact>
    Public Sub PickupTakesTheCallRingingElsewhere()
        Using h As Host = Host.Ready("", "200", "201", "202")
            Dial(h)
            ' PICKUP names the ringing device as Destination and needs no connection id.
            h.Command("Command=PICKUP,Device=202,Destination=201")
            h.CallState("201", "", "Remove")
            Assert.Equal("200", h.CallState("202", "CONNECTED")("CallerTel"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultedTransferJoinsTheOtherParties()
        Using h As Host = Host.Ready("", "200", "201", "202")
            Dim aCall As String() = Talk(h)
            Dim sConsult As String = Consult(h, aCall, True)
            h.Command("Command=TRANSFERCOMPLETE,Device=200,Connection=" & aCall(0) & ",Consultation=" & sConsult)
            h.WaitFor(Function(p) p("Event") = "Remove" AndAlso p("Connection") = sConsult)
            h.WaitFor(Function(p) p("Event") = "Remove" AndAlso p("Connection") = aCall(0))
            ' Bob's connection survives the transfer and is refreshed with ForceUpdate=1, its far
            ' end now Carol (202).
            Assert.Equal("202", h.WaitFor(Function(p) p("Connection") = aCall(1) AndAlso p("ForceUpdate") = "1")("CallerTel"))
        End Using
    End Sub

    <Fact>
    Public Sub TransferCancelDropsTheConsultationAndRetrievesTheCall()
        Using h As Host = Host.Ready("", "200", "201", "202")
            Dim aCall As String() = Talk(h)
            Dim sConsult As String = Consult(h, aCall, False)
            Dim iBefore As Integer = h.Events.Count
            h.Command("Command=TRANSFERCANCEL,Device=200,Connection=" & aCall(0) & ",Consultation=" & sConsult)
            h.WaitFor(Function(p) p("Event") = "Remove" AndAlso p("Connection") = sConsult)
            h.CallState("202", "", "Remove")
            ' After the cancel, Alice's original connection returns to CONNECTED under the same id
            ' it had before the consultation.
            Assert.Equal(aCall(0), h.CallState("200", "CONNECTED", iAfter:=iBefore)("Connection"))
        End Using
    End Sub

    <Fact>
    Public Sub ConferenceCompleteConferencesBothCalls()
        Using h As Host = Host.Ready("", "200", "201", "202")
            Dim aCall As String() = Talk(h)
            Dim sConsult As String = Consult(h, aCall, True)
            h.Command("Command=CONFERENCECOMPLETE,Device=200,Connection=" & aCall(0) & ",Consultation=" & sConsult)
            ' Unlike a transfer, completing a conference keeps both of Alice's connections and
            ' marks each CONFERENCED.
            h.WaitFor(Function(p) p("Connection") = aCall(0) AndAlso p("State") = "CONFERENCED")
            h.WaitFor(Function(p) p("Connection") = sConsult AndAlso p("State") = "CONFERENCED")
        End Using
    End Sub

    <Fact>
    Public Sub TransferToVoiceMailEndsTheCallAndLeavesAMessage()
        Using h As Host = Host.Ready("", "200", "201")
            Dim aCall As String() = Dial(h)
            ' The call ends on both sides, and the voicemail box named as Destination then reports
            ' MessageState 1.
            h.Command("Command=TRANSFERVM,Device=201,Connection=" & aCall(1) & ",Destination=201")
            h.CallState("200", "", "Remove")
            h.CallState("201", "", "Remove")
            h.WaitFor(Function(p) p("Device") = "201" AndAlso p("MessageState") = "1")
        End Using
    End Sub

    <Fact>
    Public Sub DtmfAndRecordingReachTheCall()
        Using h As Host = Host.Ready("", "200", "201")
            Dim aCall As String() = Talk(h)
            h.Command("Command=SENDDTMF,Device=200,DTMF=12#,Connection=" & aCall(0))
            h.Command("Command=RECORDSUSPEND,Device=200,Connection=" & aCall(0))
            Assert.Equal("SUCCESS", h.WaitFor(Function(p) p("Event") = "RecordingPaused")("Result"))
            ' Resuming on an unknown connection id still produces a RecordingResumed event, with
            ' Result FAILED and the id quoted in Description.
            h.Command("Command=RECORDRESUME,Device=200,Connection=200:no-such-call")
            Dim pResumed As dbPacket = h.WaitFor(Function(p) p("Event") = "RecordingResumed")
            Assert.Equal("FAILED", pResumed("Result"))
            Assert.Contains("no-such-call", pResumed("Description"))
            ' Mid(…, 5) drops the four-character "200:" device prefix, leaving the server's call
            ' id, and the '#' in the digits reaches the server URL-encoded as %23.
            Assert.Single(h.WaitForRequests("/" & Mid(aCall(0), 5) & "/TransmitDTMF?PlayDTMF=12%23", 1))
        End Using
    End Sub

    <Fact>
    Public Sub ResetClearsLocallyAndEveryCommandNeedsADevice()
        Using h As Host = Host.Ready("", "200", "201")
            Dial(h)
            ' Requests("") counts every request the stub has seen, so an equal count afterwards
            ' shows RESET cleared the call without asking the server.
            Dim iRequests As Integer = h.Requests("").Count
            h.Command("Command=RESET,Device=201")
            h.CallState("201", "", "Remove")
            Assert.Equal(iRequests, h.Requests("").Count)
            ' A command without Device is refused with NOTHOSTED even when it names a connection.
            Assert.Equal("NOTHOSTED", h.Command("Command=HANGUP,Connection=" & "201:x").Reason)
            Assert.Equal("COMMANDNOTSUPPORTED", h.Command("Command=PARK,Device=201").Reason)
        End Using
    End Sub

    <Fact>
    Public Sub AnswerDialbackAnswersTheNewCallTwice()
        Using h As Host = Host.Ready("AnswerDialback=1", "200", "201")
            Dim sCall As String = Mid(Dial(h)(0), 5)
            ' With AnswerDialback=1, the call id taken from Alice's connection gets two Talk
            ' requests.
            Assert.Equal(2, h.WaitForRequests("/calls/" & sCall & "/Talk", 2).Count)
        End Using
    End Sub
End Class
