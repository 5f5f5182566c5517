''' <summary>
''' Checks how the equipment opens and closes its session with the stub server. Covered cases are
''' copying the settings, opening the event channel, refusing while the PasswordFail registry value
''' is set, reporting bad credentials, disconnecting, parsing the server address and choosing the
''' TLS port. Outcomes are read from result packets, the events Host collects and the HTTP requests
''' it records. Tests that read or write the PasswordFail value under HKEY_CURRENT_USER\Software\UC
''' run their body inside Host.RestoringRegistry.
''' </summary>
Public Class ConnectTests
    <Fact>
    Public Sub InitializeKeepsACopyOfTheSettings()
        Dim oEquipment As New equBroadsoft2.Equipment
        Dim pSettings As New dbPacket("Settings", "User=alice@example.com")
        Assert.Equal("SUCCESS", oEquipment.Initialize(pSettings).Status)
        ' Changing the caller's packet after Initialize leaves the equipment's CONFIGURATION
        ' unchanged, so Initialize must hold its own copy.
        pSettings.Value("User") = "changed"
        Assert.Equal("alice@example.com", oEquipment.GetProperty("CONFIGURATION")("User"))
    End Sub

    <Fact>
    Public Sub ConnectOpensTheSessionAndAddsTheChannel()
        Using h As New Host
            h.Connect()
            h.WaitFor(Function(p) p("Values\Text") = "Session started")
            Assert.Single(h.Requests("POST /com.broadsoft.xsi-events/v2.0/channel"))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectIsRefusedWhilePasswordFailIsSet()
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "1")
        Host.RestoringRegistry(Sub()
                                   Using h As New Host
                                       Dim rResult As dbResult = h.Equipment.Connect()
                                       Assert.Equal("NOPERMISSION", rResult.Reason)
                                       h.WaitFor(Function(p) p("Event") = "Error" AndAlso InStr(p("Values\Text"), "Password failure") > 0)
                                       ' The refusal happens before any network use, so the server
                                       ' has recorded no request at all.
                                       Assert.Empty(h.Requests(""))
                                   End Using
                               End Sub)
    End Sub

    <Fact>
    Public Sub BadCredentialsAreReported()
        Using h As New Host("Password=wrong")
            h.Equipment.Connect()
            h.WaitFor(Function(p) p("Values\Text") = "Could not connect channel: Unauthorized")
            h.WaitFor(Function(p) p("Values\State") = "DISCONNECTED")
        End Using
    End Sub

    <Fact>
    Public Sub BadFirstPartyCredentialsSetPasswordFail()
        Host.RestoringRegistry(Sub()
                                   Using h As New Host("FirstParty=1,User=alice@example.com,Password=wrong")
                                       h.Equipment.Connect()
                                       h.WaitFor(Function(p) p("Values\Text") = "Invalid login details or account disabled.")
                                       ' A first-party login failure writes PasswordFail, which
                                       ' makes later Connect calls fail with NOPERMISSION as
                                       ' tested above.
                                       Assert.Equal("1", Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", ""))
                                   End Using
                               End Sub)
    End Sub

    <Fact>
    Public Sub DisconnectClosesTheSession()
        Using h As New Host
            h.Connect()
            h.LoadDirectory()
            Assert.Equal("SUCCESS", h.Equipment.Disconnect().Status)
            h.WaitFor(Function(p) p("Values\State") = "DISCONNECTED")
            Dim iRequests As Integer = h.Requests("").Count
            ' After Disconnect, Monitor must send nothing; the 300 ms pause gives any stray
            ' request time to reach the server before the count is compared.
            h.Equipment.Monitor("200", "", "")
            Thread.Sleep(300)
            Assert.Equal(iRequests, h.Requests("").Count)
        End Using
    End Sub

    ' The address gives the scheme, host, port and the actions path; the events path is derived from it.
    <Theory>
    <InlineData("http://127.0.0.1:8011/com.example.xsi-actions/", "/com.example.xsi-events/v2.0/channel", "/com.example.xsi-actions/v2.0/user/")>
    <InlineData("127.0.0.1:8011/com.example.xsi-events", "/com.example.xsi-events/v2.0/channel", "/com.example.xsi-actions/v2.0/user/")>
    <InlineData("127.0.0.1", "/com.broadsoft.xsi-events/v2.0/channel", "/com.broadsoft.xsi-actions/v2.0/user/")>
    Public Sub ConnectParsesTheServerAddress(sServer As String, sChannel As String, sActions As String)
        Using h As New Host("Server=" & sServer)
            h.Connect()
            h.Equipment.GetDirectory()
            h.WaitFor(Function(p) p("Event") = "Directory")
            Assert.Single(h.Requests("POST " & sChannel))
            Assert.NotEmpty(h.Requests("GET " & sActions))
        End Using
    End Sub

    <Fact>
    Public Sub TlsTakesItsPortFromXsiPortNotFromTheAddress()
        ' This listener sits on the port the TLS connection should reach; a pending connection on
        ' 8013 shows the port came from XsiPort.
        Dim tListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8013)
        tListener.Start()
        Try
            Using h As New Host("Tls=1,XsiPort=8013")
                h.Equipment.Connect()
                Dim dUntil As Date = Date.Now.AddSeconds(5)
                While Not tListener.Pending() AndAlso Date.Now < dUntil
                    Thread.Sleep(50)
                End While
                Assert.True(tListener.Pending())
            End Using
        Finally
            ' Stopping in Finally frees port 8013 even when an assertion fails.
            tListener.Stop()
        End Try
    End Sub
End Class
