' The platform's events and answers as the plug-in reads them, fed in directly.
Public Class EventTests
    ''' <summary>
    ''' Wraps an XML fragment in an eventData element and parses it into the packet that
    ''' ProcessCallEvent takes as its third argument here. An empty fragment, as sent with
    ''' SUBSCRIPTIONTERMINATEDEVENT, gives an empty eventData element.
    ''' </summary>
    Private Shared Function Data(sXml As String) As dbPacket
        Return UCDatabase.StringToPacket("<eventData>" & sXml & "</eventData>")
    End Function

    ''' <summary>
    ''' Builds one call element. The remote address carries a "tel:" prefix, and the tests expect
    ''' only the number after it (e.g. "201") back as CallerTel or CalledTel. Text in sMore is
    ''' appended inside the call element, which is how redirection details are added.
    ''' </summary>
    Private Shared Function CallData(sId As String, sPersonality As String, sState As String, Optional sRemote As String = "201", Optional sMore As String = "") As String
        Return "<call><callId>" & sId & "</callId><personality>" & sPersonality & "</personality><state>" & sState & "</state><remoteParty><address>tel:" & sRemote & "</address><name>Remote</name></remoteParty>" & sMore & "</call>"
    End Function

    ''' <summary>
    ''' Builds a host with no server (bServer False), so events are fed straight into Equipment. The
    ''' one-entry directory handed in as DEVICES lets the plug-in match party 201 by TelSearch or by
    ''' its UserId, and name it from the entry.
    ''' </summary>
    Private Shared Function HostWithDirectory() As Host
        Dim h As New Host(bServer:=False)
        Dim eDevices As New Entities
        Dim pBob As New dbPacket("d201", "Id=d201,Name=Bob Baker,ShortName=201,UserId=bob@example.com")
        pBob("TelSearch") = ",201,"
        eDevices.Add(pBob)
        h.Equipment.SetProperty("DEVICES", eDevices)
        Return h
    End Function

    <Fact>
    Public Sub CallEventsGiveTheConnectionStates()
        Using h As Host = HostWithDirectory()
            ' A subscription event lists the device's current calls. Each is reported under
            ' Connection device & ":" & callId (here "200:a" to "200:c"): Originator Alerting as
            ' RINGBACK, Held as HELD and Active as CONNECTED.
            h.Equipment.ProcessCallEvent("200", "CALLSUBSCRIPTIONEVENT", Data("<calls>" & CallData("a", "Originator", "Alerting") & CallData("b", "Terminator", "Held") & CallData("c", "Terminator", "Active") & "</calls>"))
            ' On the originator's ringback the remote party is the called number.
            Assert.Equal("201", h.CallState("200", "RINGBACK")("CalledTel"))
            ' On a Terminator call the remote party is the caller instead.
            Assert.Equal("200:b|201", h.CallState("200", "HELD")("Connection") & "|" & h.CallState("200", "HELD")("CallerTel"))
            Assert.Equal("200:c", h.CallState("200", "CONNECTED")("Connection"))
            h.Equipment.ProcessCallEvent("200", "CALLORIGINATINGEVENT", Data(CallData("d", "Click-to-Dial", "Alerting")))
            ' CallState waits up to 10 seconds and throws if no such event arrives, so the bare
            ' call is itself the check that a Click-to-Dial alerting call is reported as DIALBACK.
            h.CallState("200", "DIALBACK")
            ' An Active originated call to "*97" is expected to be reported as RINGING, not
            ' CONNECTED.
            h.Equipment.ProcessCallEvent("200", "CALLORIGINATEDEVENT", Data(CallData("e", "Originator", "Active", "*97")))
            Assert.Equal("200:e", h.CallState("200", "RINGING")("Connection"))
            h.Equipment.ProcessCallEvent("200", "CALLRELEASEDEVENT", Data(CallData("c", "Terminator", "Released")))
            ' A released call is reported with a Remove event, which CallState matches whatever
            ' its State is.
            Assert.Equal("200:c", h.CallState("200", "", "Remove")("Connection"))
            h.Equipment.ProcessCallEvent("200", "CALLUNKNOWNEVENT", Data(CallData("f", "Terminator", "Active")))
            h.Equipment.ProcessCallEvent("200", "CALLUPDATEDEVENT", Data(CallData("g", "Terminator", "Active")))
            ' The absence of an event cannot be waited for, so the sleep gives any posting time to
            ' arrive before the check that unknown and updated call events post nothing for their
            ' calls.
            Thread.Sleep(200)
            Assert.Empty(h.Events.FindAll(Function(p) p("Connection") = "200:f" OrElse p("Connection") = "200:g"))
        End Using
    End Sub

    <Fact>
    Public Sub ConferenceAndRedirectedCallsNameTheirParties()
        Using h As Host = HostWithDirectory()
            ' A conference start names its participants only by callId, and each is reported
            ' CONFERENCED under "200:" & callId.
            h.Equipment.ProcessCallEvent("200", "CONFERENCESTARTEDEVENT", Data("<conference><conferenceParticipantList><conferenceParticipant><callId>a</callId></conferenceParticipant><conferenceParticipant><callId>b</callId></conferenceParticipant></conferenceParticipantList></conference>"))
            h.WaitFor(Function(p) p("Connection") = "200:a" AndAlso p("State") = "CONFERENCED")
            h.WaitFor(Function(p) p("Connection") = "200:b" AndAlso p("State") = "CONFERENCED")
            ' A retrieved call that is conferenced stays so: nothing is posted.
            Dim iBefore As Integer = h.Events.Count
            h.Equipment.ProcessCallEvent("200", "CALLRETRIEVEDEVENT", Data(CallData("a", "Terminator", "Active")))
            ' The sleep lets any event reach the handler; an unchanged count then shows that
            ' nothing was posted.
            Thread.Sleep(200)
            Assert.Equal(iBefore, h.Events.Count)
            ' A call redirected from 201 reaches 200: the called party is 201, named from the directory.
            h.Equipment.ProcessCallEvent("200", "CALLRECEIVEDEVENT", Data(CallData("r", "Terminator", "Alerting", "202", "<redirections><redirection><reason>deflection</reason><party><address>tel:201</address></party></redirection></redirections>")))
            ' WaitFor returns the matching packet, so its fields can be checked directly.
            Dim pRinging As dbPacket = h.WaitFor(Function(p) p("Connection") = "200:r")
            ' The remote address 202 becomes CallerTel, while the redirecting party 201 becomes
            ' CalledTel and takes its CalledName from the directory entry built in
            ' HostWithDirectory.
            Assert.Equal("RINGING|202|201|Bob Baker", pRinging("State") & "|" & pRinging("CallerTel") & "|" & pRinging("CalledTel") & "|" & pRinging("CalledName"))
            ' A redirecting party given by its user id alone is found by it.
            h.Equipment.ProcessCallEvent("200", "CALLRECEIVEDEVENT", Data(CallData("s", "Terminator", "Alerting", "202", "<redirections><redirection><reason>deflection</reason><party><userId>bob@example.com</userId></party></redirection></redirections>")))
            ' Here the party has no address, yet CalledTel is still expected as "201", reached
            ' through the UserId of the same directory entry.
            Assert.Equal("201", h.WaitFor(Function(p) p("Connection") = "200:s")("CalledTel"))
        End Using
    End Sub

    <Fact>
    Public Sub FeatureEventsGiveTheDeviceState()
        Using h As New Host(bServer:=False)
            ' Each row holds the event name, its XML body, the device field it sets and the
            ' expected value. For example, forwarding to "+44 20 7123" is reported as "44207123",
            ' with the plus and spaces gone. A profile of "Lunch" gives AVAILABLE, and an empty
            ' info gives NONE. Zero new messages gives OFF, while any other count is reported as
            ' the count itself.
            Dim aCases As String()() = {
                ({"DONOTDISTURBEVENT", "<info><active>true</active></info>", "DndState", "ON"}),
                ({"CALLFORWARDINGALWAYSEVENT", "<info><active>true</active><forwardToPhoneNumber>+44 20 7123</forwardToPhoneNumber></info>", "ForwardState", "44207123"}),
                ({"CALLFORWARDINGALWAYSEVENT", "<info><active>false</active></info>", "ForwardState", "OFF"}),
                ({"COMMPILOTEXPRESSEVENT", "<info><profile>Available Out Of Office</profile></info>", "Availability", "AWAY"}),
                ({"COMMPILOTEXPRESSEVENT", "<info><profile>Lunch</profile></info>", "Availability", "AVAILABLE"}),
                ({"COMMPILOTEXPRESSEVENT", "<info />", "Availability", "NONE"}),
                ({"VOICEMAILMESSAGESUMMARYEVENT", "<messageSummary><newMessages>0</newMessages></messageSummary>", "MessageState", "OFF"}),
                ({"VOICEMAILMESSAGESUMMARYEVENT", "<messageSummary><newMessages>3</newMessages></messageSummary>", "MessageState", "3"}),
                ({"AGENTSTATEEVENT", "<agentStateInfo><state>Unavailable</state></agentStateInfo>", "AgentState", "BREAK"}),
                ({"AGENTSUBSCRIPTIONEVENT", "<stateInfo><state>Sign-Out</state></stateInfo>", "AgentState", "LOGGEDOUT"})}
            For i As Integer = 0 To aCases.Length - 1
                ' Each case uses its own device, "300" to "309", so WaitFor finds that case's
                ' update and not one left over from an earlier row.
                Dim sDevice As String = "30" & i
                h.Equipment.ProcessCallEvent(sDevice, aCases(i)(0), Data(aCases(i)(1)))
                Assert.Equal(aCases(i)(3), h.WaitFor(Function(p) p("Device") = sDevice)(aCases(i)(2)))
            Next
            ' The device is given an open call first, so the terminated subscription can be seen
            ' both to mark the device OFFLINE and to remove the call.
            h.Equipment.PostConnectionEvent("400", "400:x", "RINGING")
            h.Equipment.ProcessCallEvent("400", "SUBSCRIPTIONTERMINATEDEVENT", Data(""))
            h.WaitFor(Function(p) p("Device") = "400" AndAlso p("State") = "OFFLINE")
            h.CallState("400", "", "Remove")
        End Using
    End Sub

    <Fact>
    Public Sub CallTableRenamesReplacesAndClearsCalls()
        Using h As New Host(bServer:=False)
            Dim oEquipment As equBroadsoft2.Equipment = h.Equipment
            ' An UPDATE for a connection not in the table adds nothing, which is why GetConnection
            ' returns Nothing.
            oEquipment.PostConnectionEvent("200", "200:x", "UPDATE")
            Assert.Null(oEquipment.GetConnection("200", "200:x"))
            oEquipment.PostConnectionEvent("200", "200:a", "RINGING")
            ' PreviousConnection names the entry to replace: afterwards 200:a is gone and 200:b
            ' holds the CONNECTED state.
            oEquipment.PostConnectionEvent("200", "200:b", "CONNECTED", New dbPacket("Packet", "PreviousConnection=200:a"))
            Assert.Null(oEquipment.GetConnection("200", "200:a"))
            Assert.Equal("CONNECTED", oEquipment.GetConnection("200", "200:b")("State"))
            oEquipment.PostConnectionEvent("200", "200:c", "HELD")
            ' PreviousConnection "#HELD" names a state rather than a connection, and the new
            ' connection 200:d is expected to come out HELD.
            oEquipment.PostConnectionEvent("200", "200:d", "UPDATE", New dbPacket("Packet", "PreviousConnection=#HELD"))
            Assert.Equal("HELD", oEquipment.GetConnection("200", "200:d")("State"))
            ' ACTIVE holds the other connected call for transfer and reports this one connected.
            oEquipment.PostConnectionEvent("200", "200:d", "ACTIVE")
            Assert.Equal("HELDXFER", oEquipment.GetConnection("200", "200:b")("State"))
            ' The State <> "HELD" test skips 200:d's earlier HELD update, so this finds the update
            ' posted for ACTIVE.
            Assert.Equal("CONNECTED", h.WaitFor(Function(p) p("Connection") = "200:d" AndAlso p("Event") = "Update" AndAlso p("State") <> "HELD")("State"))
            ' ACTIVE on a call that is not held keeps its state.
            oEquipment.PostConnectionEvent("200", "200:d", "ACTIVE")
            Assert.Equal("CONNECTED", oEquipment.GetConnection("200", "200:d")("State"))
            oEquipment.PostConnectionEvent("200", "200:d", "_HELD")
            ' A state with a leading underscore is posted as a Private event, with the state under
            ' Private\State.
            Assert.Equal("HELD", h.WaitFor(Function(p) p("Event") = "Private")("Private\State"))
            ' A cleared slot is reused; a hidden call is removed and then ignored.
            Dim iSlots As Integer = oEquipment.Connections.Length
            oEquipment.PostConnectionEvent("200", "200:b", "CLEARED")
            oEquipment.PostConnectionEvent("200", "200:e", "HIDDEN")
            ' 200:b's slot, freed by CLEARED, takes 200:e, so the array does not grow.
            Assert.Equal(iSlots, oEquipment.Connections.Length)
            h.WaitFor(Function(p) p("Connection") = "200:e" AndAlso p("Event") = "Remove")
            oEquipment.PostConnectionEvent("200", "200:e", "CONNECTED")
            ' DontSend=1 stores the connection without posting an event; both parts are checked at
            ' the end of this test.
            oEquipment.PostConnectionEvent("200", "200:f", "CONNECTED", New dbPacket("Packet", "DontSend=1"))
            ' The sleep gives any wrongly posted event time to arrive before the absence is
            ' checked.
            Thread.Sleep(200)
            Assert.Empty(h.Events.FindAll(Function(p) (p("Connection") = "200:e" AndAlso p("Event") <> "Remove") OrElse p("Connection") = "200:f"))
            Assert.NotNull(oEquipment.GetConnection("200", "200:f"))
        End Using
    End Sub

    <Fact>
    Public Sub DialledDigitsBecomeTheCalledNumber()
        Using h As New Host(bServer:=False)
            h.Equipment.PostConnectionEvent("200", "200:a", "DIALING")
            For Each sDigit As String In {"1", "2", "3"}
                h.Equipment.PostConnectionEvent("200", "200:a", "DIALEDDIGIT", New dbPacket("Packet", "Digit=" & sDigit))
            Next
            ' Each DIALEDDIGIT appends its digit, so "1", "2", "3" give "123". The test also
            ' expects the first posted event carrying a CalledTel to hold all three digits
            ' already.
            Assert.Equal("123", h.WaitFor(Function(p) p("CalledTel") <> "")("CalledTel"))
            h.Equipment.PostConnectionEvent("200", "200:b", "DIALING")
            h.Equipment.PostConnectionEvent("200", "200:b", "DIALEDDIGIT", New dbPacket("Packet", "Digit=9"))
            h.Equipment.PostConnectionEvent("200", "200:b", "CONNECTED")
            ' Digits collected while DIALING carry over, so the call reported CONNECTED has
            ' CalledTel "9".
            Assert.Equal("9", h.CallState("200", "CONNECTED")("CalledTel"))
        End Using
    End Sub

    Private Shared Function Answer(sStatus As String, Optional sPayload As String = "") As dbPacket
        ' Builds a response packet from the status code, its reason text from Platform.ReasonOf,
        ' and the payload. CInt needs a numeric status, which every caller here passes.
        Return UCDatabase.StringToPacket("<xsp:response xmlns:xsp=""urn:x""><statusCode>" & sStatus & "</statusCode><reason>" & Platform.ReasonOf(CInt(sStatus)) & "</reason><xsp:payload>" & sPayload & "</xsp:payload></xsp:response>")
    End Function

    <Fact>
    Public Sub FailedAnswersClearOrMarkWhatTheyWereFor()
        Using h As New Host(bServer:=False)
            h.Equipment.PostConnectionEvent("200", "200:a", "RINGING")
            h.Equipment.PostConnectionEvent("200", "200:b", "RINGING")
            ' The tag names the request, device and call ("$ANSWER-200-a"). The two answers differ
            ' only in their error code, and only call b is then waited on for removal.
            h.Equipment.ProcessResponse("$ANSWER-200-a", Answer("400", "<ErrorInfo><errorCode>100001</errorCode></ErrorInfo>"))
            h.Equipment.ProcessResponse("$ANSWER-200-b", Answer("400", "<ErrorInfo><errorCode>101002</errorCode></ErrorInfo>"))
            h.WaitFor(Function(p) p("Connection") = "200:b" AndAlso p("Event") = "Remove")
            h.Equipment.ProcessResponse("$HANGUP-200-a", Answer("400"))
            ' A failed hang-up is expected to remove the call it was for.
            h.WaitFor(Function(p) p("Connection") = "200:a" AndAlso p("Event") = "Remove")
            h.Equipment.ProcessResponse("$SUBSCRIPTION-210", Answer("400", "<ErrorInfo><summaryEnglish>User is a virtual subscriber</summaryEnglish></ErrorInfo>"))
            h.Equipment.ProcessResponse("$SUBSCRIPTION-211", Answer("400", "<ErrorInfo><summaryEnglish>User is not a call center</summaryEnglish></ErrorInfo>"))
            ' Either refusal text marks the device NOMONITOR. The last check shows that neither
            ' raises a "Monitor failed" message.
            h.WaitFor(Function(p) p("Device") = "210" AndAlso p("State") = "NOMONITOR")
            h.WaitFor(Function(p) p("Device") = "211" AndAlso p("State") = "NOMONITOR")
            Assert.Empty(h.Events.FindAll(Function(p) InStr(p("Values\Text"), "Monitor failed") > 0))
        End Using
    End Sub

    <Fact>
    Public Sub UnauthorizedFirstPartyAnswerSetsPasswordFailAndDisconnects()
        ' A 401 answer is expected to write PasswordFail to the registry. RestoringRegistry
        ' deletes that value in its Finally block, so later tests start without it, even if this
        ' one fails.
        Host.RestoringRegistry(Sub()
                                   Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
                                       h.Connect()
                                       h.Equipment.ProcessResponse("$DIAL-200", Answer("401"))
                                       h.WaitFor(Function(p) p("Values\State") = "DISCONNECTED")
                                       ' Registry.GetValue returns its default "" when the value
                                       ' is missing, so the assertion fails rather than throws if
                                       ' nothing was written.
                                       Assert.Equal("1", Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", ""))
                                   End Using
                               End Sub)
    End Sub
End Class
