''' <summary>
''' Checks what GetProperty answers and what the licence and logging settings do. The capabilities
''' packet follows the PBXFullType given to Initialize, while AVAILABILITYTEXT keys add an
''' availability name after the colon (an empty name gives "None") and an unknown property gives
''' Nothing. A first-party host asks the OCI port for the softphone licence, and the port's refusal
''' comes back as FAILURE with NOPERMISSION plus an "Authentication failed" message. With
''' SERVICEPACK licensing and the DIAL licence required, monitoring the local device is refused with
''' INVALIDUSER and an error naming the licence and user. At DebugMode 2 nothing is written to the
''' log, but at 5 it writes DevAll.txt, one file per device and one per connection, with the
''' connection's ":" and "/" turned into "_", so "200:call/1" becomes Conn200_call_1.txt. The Log
''' directory is deleted first, so the existence check sees only this test's output; the last test
''' checks the version strings and the hash that GetPassword returns.
''' </summary>
Public Class PropertyTests
    <Fact>
    Public Sub GetPropertyAnswers()
        Dim oEquipment As New equBroadsoft2.Equipment
        oEquipment.Initialize(New dbPacket("Settings", "PBXFullType=4Com Hosted"))
        Dim pCapabilities As dbPacket = oEquipment.GetProperty("capabilities")
        Assert.Equal("Yes|No|No|", pCapabilities("BlindTransfer") & "|" & pCapabilities("Conference") & "|" & pCapabilities("Consult") & "|" & pCapabilities("Agent"))
        Assert.Equal("Away,Busy,Unavailable,DND", oEquipment.GetProperty("LOCKEDSTATES"))
        Assert.Equal("Available: Out of office", oEquipment.GetProperty("AVAILABILITYTEXT:AWAY"))
        Assert.Equal("None", oEquipment.GetProperty("AVAILABILITYTEXT:"))
        Assert.Equal("TODO", oEquipment.GetProperty("STATUS"))
        Assert.Null(oEquipment.GetProperty("NOSUCHPROPERTY"))
    End Sub

    <Fact>
    Public Sub SoftphoneLicenceIsAskedOfTheOciPortWhichRefuses()
        Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
            h.Connect()
            Dim rLicence As dbResult = h.Equipment.GetProperty("SOFTPHONELICENSE")
            Assert.Equal("FAILURE|NOPERMISSION", rLicence.Status & "|" & rLicence.Reason)
            h.WaitFor(Function(p) InStr(p("Values\Text"), "Authentication failed: [Error 4962] Access denied: AuthenticationRequest") > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ServicePackLicensingAsksTheOciPortAndRefusesTheDevice()
        Host.RestoringRegistry(Sub()
                                   Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
                                       h.Equipment.SetProperty("LICENSING", "SERVICEPACK")
                                       h.Equipment.SetProperty("LICENSE", "DIAL")
                                       h.Connect()
                                       h.Equipment.GetDirectory()
                                       Assert.Equal("INVALIDUSER", h.Equipment.Monitor("", "", "").Reason)
                                       h.WaitFor(Function(p) InStr(p("Values\Text"), "Authentication failed") > 0)
                                       h.WaitFor(Function(p) p("Event") = "Error" AndAlso p("Values\Text") = "The 'DIAL' license is required for this feature. (alice@example.com)")
                                   End Using
                               End Sub)
    End Sub

    <Fact>
    Public Sub DebugModeLogsPerDeviceAndTracesEachCall()
        Dim sLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
        If IO.Directory.Exists(sLog) Then IO.Directory.Delete(sLog, True)
        Using h As New Host(bServer:=False)
            h.Equipment.DebugMode = 2
            h.Equipment.PostEquipmentInformation("quiet")
            Assert.False(IO.File.Exists(IO.Path.Combine(sLog, "DevAll.txt")))
            h.Equipment.DebugMode = 5
            h.Equipment.PostEquipmentInformation("hello")
            h.Equipment.PostConnectionEvent("200", "200:call/1", "RINGING")
            Assert.Contains("Info: hello", IO.File.ReadAllText(IO.Path.Combine(sLog, "DevAll.txt")))
            Assert.Contains("<State>RINGING</State>", IO.File.ReadAllText(IO.Path.Combine(sLog, "Conn200_call_1.txt")))
            h.Equipment.PostDeviceEvent("Update", "200", New dbPacket("Values", "State=ONHOOK"))
            Assert.Contains("Update: <Values><State>ONHOOK", IO.File.ReadAllText(IO.Path.Combine(sLog, "Dev200.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub VersionAndOciPassword()
        Assert.Equal("3.0.13", equBroadsoft2.modVersion.GetVersion())
        Assert.Equal("3.0.13.18195", equBroadsoft2.modVersion.GetVersionFull())
        ' MD5 of "12:" and the SHA-1 of "secret", both in lower-case hex.
        Assert.Equal("9f10c240146fa78faeb0a29702131d66", New equBroadsoft2.Equipment().GetPassword("secret", "12"))
    End Sub
End Class
