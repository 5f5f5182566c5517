' Feature and agent commands: each reaches the platform, whose events come back as DEVICE updates.
Public Class FeatureTests
    <Fact>
    Public Sub DndAndForwardingComeBackAsDeviceState()
        ' Ready starts the server, connects, loads the directory and waits until device 201
        ' reports ONHOOK, so feature events for 201 can come back.
        Using h As Host = Host.Ready("", "201")
            ' FeatureCommand returns once the request is answered, and the device update arrives
            ' later from the platform's event, hence the WaitFor.
            Assert.Equal("SUCCESS", h.Feature("Feature=DND,Device=201,State=ON").Status)
            h.WaitFor(Function(p) p("Device") = "201" AndAlso p("DndState") = "ON")
            h.Feature("Feature=FORWARD,Device=201,State=0044 20 7123 0202")
            ' The spaces are stripped but the leading "00" is kept, unlike the "+" that EventTests
            ' sees dropped.
            h.WaitFor(Function(p) p("Device") = "201" AndAlso p("ForwardState") = "00442071230202")
            h.Feature("Feature=FORWARD,Device=201,State=OFF")
            h.WaitFor(Function(p) p("Device") = "201" AndAlso p("ForwardState") = "OFF")
        End Using
    End Sub

    <Fact>
    Public Sub AvailabilityAndOutgoingAsReachThePlatform()
        Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
            h.Connect()
            h.LoadDirectory()
            Assert.Equal("SUCCESS", h.Feature("Feature=AVAILABILITY,Device=200,Availability=WEBINAR").Status)
            Assert.Equal("SUCCESS", h.Feature("Feature=OUTGOINGAS,Device=200,Name=Sales Main,CallCenter=sales@example.com").Status)
            ' WaitForRequests waits up to 5 seconds for one matching request, and Assert.Single
            ' then fails on none or on more than one.
            Assert.Single(h.WaitForRequests("PUT /com.broadsoft.xsi-actions/v2.0/user/alice@example.com/services/commpilotexpress/profile", 1))
            Assert.Single(h.WaitForRequests("PUT /com.broadsoft.xsi-actions/v2.0/user/alice@example.com/Services/CallCenter", 1))
            ' PARK is refused on the spot with COMMANDNOTSUPPORTED.
            Assert.Equal("COMMANDNOTSUPPORTED", h.Feature("Feature=PARK,Device=200").Reason)
        End Using
    End Sub

    <Fact>
    Public Sub AgentCommandsSetTheAgentStateAndListTheGroups()
        Using h As Host = Host.Ready("ACD=1", "200")
            ' With ACD=1 the device update is expected to list the agent's call-center groups in
            ' ACDGroups.
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("ACDGroups") = "sales@example.com")
            Assert.Equal("SUCCESS", h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTLOGIN,Device=200")).Status)
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("AgentState") = "AVAILABLE")
            h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTSTATE,Device=200,Agent=WRAPUP"))
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("AgentState") = "WRAPUP")
            h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTSTATE,Device=200,Agent=BREAK,AcdGroup=sales@example.com,Reason=2"))
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("AgentState") = "BREAK")
            h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTLOGOUT,Device=200"))
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("AgentState") = "LOGGEDOUT")
            ' An agent state name the plug-in does not know is refused with WRONGSTATE.
            Assert.Equal("WRONGSTATE", h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTSTATE,Device=200,Agent=DANCING")).Reason)
            ' Without a Device the command fails with MISSINGPARAMETER.
            Assert.Equal("MISSINGPARAMETER", h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTLOGIN")).Reason)
            h.Equipment.AgentCommand(New dbPacket("Packet", "Command=AGENTGROUPS,Device=200"))
            ' Two call-center directory requests are expected in all since the host started,
            ' counting any made before ACDGroups appeared.
            Assert.Equal(2, h.WaitForRequests("/directories/callcenters?user=Agent", 2).Count)
        End Using
    End Sub
End Class
