''' <summary>
''' Runs monitors against the started server and checks how they queue and how they fail. A first
''' monitor answers SUCCESS and a second PENDING, yet both end ONHOOK, and four subscription POSTs
''' are expected under the path of one user. An unknown device is refused at once with
''' NODESTINATION, while a directory entry whose user the platform lacks ends FAILED with a "Monitor
''' failed" text. A first-party monitor of the local device without a licence is refused with
''' INVALIDUSER and an error event, sends no subscription, and does not hold up the next monitor.
''' RestoringRegistry removes the registry values that refusal may write, and Snapshot is always
''' answered COMMANDNOTSUPPORTED.
''' </summary>
Public Class MonitorTests
    <Fact>
    Public Sub MonitorsWaitInTurnAndEachReportsOnHook()
        Using h As New Host
            h.Connect()
            h.LoadDirectory()
            Assert.Equal("SUCCESS", h.Equipment.Monitor("200", "", "").Status)
            Assert.Equal("PENDING", h.Equipment.Monitor("201", "", "").Status)
            h.WaitFor(Function(p) p("Device") = "200" AndAlso p("State") = "ONHOOK")
            h.WaitFor(Function(p) p("Device") = "201" AndAlso p("State") = "ONHOOK")
            Assert.Equal(4, h.Requests("POST /com.broadsoft.xsi-events/v2.0/user/bob@example.com").Count)
        End Using
    End Sub

    <Fact>
    Public Sub MonitorFailsWithoutAUserAndWhenThePlatformRefuses()
        Using h As New Host
            h.Connect()
            h.LoadDirectory()
            Assert.Equal("NODESTINATION", h.Equipment.Monitor("999", "", "").Reason)
            Dim eDevices As New Entities
            eDevices.Add(New dbPacket("d299", "Id=d299,ShortName=299,UserId=ghost@example.com"))
            h.Equipment.SetProperty("DEVICES", eDevices)
            h.Equipment.Monitor("299", "", "")
            h.WaitFor(Function(p) p("Device") = "299" AndAlso p("State") = "FAILED")
            h.WaitFor(Function(p) p("Values\Text") = "Monitor failed: 299, User not found: ghost@example.com")
        End Using
    End Sub

    <Fact>
    Public Sub FirstPartyLocalDeviceIsRefusedWithoutALicence()
        Host.RestoringRegistry(Sub()
                                   Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
                                       h.Connect()
                                       h.Equipment.GetDirectory()
                                       Assert.Equal("INVALIDUSER", h.Equipment.Monitor("", "", "").Reason)
                                       h.WaitFor(Function(p) p("Event") = "Error" AndAlso InStr(p("Values\Text"), "You are not licensed to use CLIENT,CRM integrations") > 0)
                                       Assert.Empty(h.Requests("POST /com.broadsoft.xsi-events/v2.0/user/"))
                                       ' The refusal does not hold up the monitors that follow.
                                       Assert.Equal("SUCCESS", h.Equipment.Monitor("201", "", "").Status)
                                   End Using
                               End Sub)
    End Sub

    <Fact>
    Public Sub SnapshotIsNotSupported()
        Assert.Equal("COMMANDNOTSUPPORTED", New equBroadsoft2.Equipment().Snapshot("200").Reason)
    End Sub
End Class
