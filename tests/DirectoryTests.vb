''' <summary>
''' Checks how the directory is loaded and searched: the paged group directory through GetDirectory
''' and GetDirectory_Http, and the first-party load of common and personal entries, services, call
''' centres and profile. It also checks the call history built from calls placed through the stub.
''' Names turns a Directory event's Extensions into a string of comma-separated id=name pairs, so a
''' whole directory can be compared in one assertion.
''' </summary>
Public Class DirectoryTests
    Private Shared Function Names(pDirectory As dbPacket) As String
        ' Pairs keep the subpackets' order, e.g. "d200=Alice Archer,d201=Bob Baker".
        Return String.Join(",", pDirectory.SubPacket("Extensions").SubPackets.ConvertAll(Function(p) p.Name & "=" & CStr(p("Name"))))
    End Function

    <Fact>
    Public Sub GetDirectoryPagesTheGroupDirectoryIntoADirectoryEvent()
        Using h As New Host
            h.Connect()
            Assert.Equal("PENDING", h.Equipment.GetDirectory().Status)
            Dim pDirectory As dbPacket = h.WaitFor(Function(p) p("Event") = "Directory")
            Assert.Equal("d200=Alice Archer,d201=Bob Baker,d202=Carol Carter", Names(pDirectory))
            ' TelSearch lists the extension and the longer number forms for it, with a comma at
            ' each end as well as between them.
            Assert.Equal(",201,442071230201,447700900201,", pDirectory("Extensions\d201\TelSearch"))
            ' Exactly one request asks for the page starting at record 4, so the group directory
            ' is read in more than one page.
            Assert.Single(h.Requests("directories/GROUP?start=4"))
        End Using
    End Sub

    <Fact>
    Public Sub FirstPartyDirectoryLoadsCommonAndPersonalEntriesServicesCallCentresAndProfile()
        Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
            h.Connect()
            h.Equipment.GetDirectory()
            Dim dUntil As Date = Date.Now.AddSeconds(10)
            ' The profile arrives after the directory event, so the test polls for up to ten
            ' seconds until userId is filled in.
            While h.Equipment.GetProperty("PROFILE")("details\userId") = "" AndAlso Date.Now < dUntil
                Thread.Sleep(50)
            End While
            Assert.Equal("+44442071230200", h.Equipment.GetProperty("LOCATIONNUMBER"))
            Assert.Equal("1", h.Equipment.GetProperty("SERVICES")("CallCenter-Standard"))
            Dim pOutgoings As dbPacket = h.Equipment.GetProperty("OUTGOINGS")
            ' The first outgoing name keeps its trailing space, and only that entry has Primary
            ' set to 1.
            Assert.Equal("Sales Queue |1|Sales Main|Sales Offers", pOutgoings("#1\name") & "|" & pOutgoings("#1\Primary") & "|" & pOutgoings("#2\name") & "|" & pOutgoings("#3\name"))
            Assert.Equal("sales@example.com", pOutgoings("#2\CallCenter"))
            Dim rFound As dbResult = h.Feature("Feature=SEARCH,Filter\Who=taxi")
            Assert.Equal("Common", rFound.FirstEntity("Source"))
            Assert.Equal("442079460000", rFound.FirstEntity("ShortName"))
            Dim rPersonal As dbResult = h.Feature("Feature=SEARCH,Filter\Telephone=5550123")
            Assert.Equal("Personal|Eve Evans|Acme", rPersonal.FirstEntity("Source") & "|" & rPersonal.FirstEntity("Contact") & "|" & rPersonal.FirstEntity("Company"))
        End Using
    End Sub

    <Fact>
    Public Sub GetDirectoryHttpReadsTheDirectoryPages()
        Using h As New Host("DirectoryMode=Group")
            h.Connect()
            Assert.Equal("PENDING", h.Equipment.GetDirectory_Http().Status)
            Dim pDirectory As dbPacket = h.WaitFor(Function(p) p("Event") = "Directory")
            Assert.Equal("d200=Alice Archer,d201=Bob Baker,d202=Carol Carter", Names(pDirectory))
            Assert.Equal("Group", pDirectory("Extensions\d200\Source"))
        End Using
    End Sub

    <Fact>
    Public Sub GetDirectoryHttpReadsTheLastRecordAndStopsAtAFailedPage()
        ' A server of the test's own, one record a page of two: both pages, then the first page and an error.
        Dim aAnswers As String() = {"201|Bob|Baker", "202|Carol|Carter", "201|Bob|Baker", ""}
        Using lServer As New Net.HttpListener
            lServer.Prefixes.Add("http://127.0.0.1:80/")
            lServer.Start()
            Dim tServe As New Thread(Sub()
                                         Try
                                             For Each sAnswer As String In aAnswers
                                                 Dim cContext As Net.HttpListenerContext = lServer.GetContext()
                                                 ' Appending "||" guarantees three fields, so the
                                                 ' empty answer still yields a complete XML body with
                                                 ' blank fields.
                                                 Dim aEntry As String() = (sAnswer & "||").Split("|"c)
                                                 Dim aBody As Byte() = Text.Encoding.UTF8.GetBytes("<Group><totalAvailableRecords>2</totalAvailableRecords><numberOfRecords>1</numberOfRecords><groupDirectory><directoryDetails><firstName>" & aEntry(1) & "</firstName><lastName>" & aEntry(2) & "</lastName><extension>" & aEntry(0) & "</extension></directoryDetails></groupDirectory></Group>")
                                                 cContext.Response.StatusCode = If(sAnswer = "", 500, 200)
                                                 cContext.Response.OutputStream.Write(aBody, 0, aBody.Length)
                                                 cContext.Response.Close()
                                             Next
                                         Catch ex As Exception
                                         End Try
                                     End Sub)
            tServe.IsBackground = True
            tServe.Start()
            ' With bServer False, the stub server is not started, so the listener above is what
            ' answers on port 80.
            Using h As New Host("DirectoryMode=Group", bServer:=False)
                h.Equipment.Connect()
                h.Equipment.GetDirectory_Http()
                Assert.Equal("d201=Bob Baker,d202=Carol Carter", Names(h.WaitFor(Function(p) p("Event") = "Directory")))
                Dim iFirst As Integer = h.Events.Count
                h.Equipment.GetDirectory_Http()
                ' After the failed page, a Directory event is still raised, holding only the
                ' record read before the failure. iFirst skips the first call's event.
                Assert.Equal("d201=Bob Baker", Names(h.WaitFor(Function(p) p("Event") = "Directory", iFirst)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CallHistoryListsPlacedReceivedAndMissedCalls()
        Using h As Host = Host.Ready("", "200", "201")
            ' The first pass is answered and the second is not, giving Bob one received call and
            ' one missed call.
            For Each bAnswer As Boolean In {True, False}
                Dim iMark As Integer = h.Events.Count
                h.Command("Command=MAKECALL,Device=200,Destination=201")
                Dim sCaller As String = h.CallState("200", "DIALING", iAfter:=iMark)("Connection")
                Dim sRinging As String = h.CallState("201", "RINGING", iAfter:=iMark)("Connection")
                If bAnswer Then h.Command("Command=ANSWER,Device=201,Connection=" & sRinging)
                h.Command("Command=HANGUP,Device=200,Connection=" & sCaller)
                ' Waiting for Bob's connection to be removed ensures the next MAKECALL does not
                ' overlap the previous call.
                h.WaitFor(Function(p) p("Event") = "Remove" AndAlso p("Connection") = sRinging)
            Next
            Dim rReceived As dbResult = h.Feature("Feature=CALLHISTORY,Device=201")
            Assert.Equal("SUCCESS", rReceived.Status)
            Assert.Equal(2, rReceived.Entities.Count)
            Assert.Equal("200|Alice Archer|d200|IN", rReceived.FirstEntity("CallHistory\CallerTel") & "|" & rReceived.FirstEntity("CallerContact\Name") & "|" & rReceived.FirstEntity("CallerContact\Id") & "|" & rReceived.FirstEntity("Direction"))
            ' Sorting makes the check independent of entry order: exactly one of the two calls is
            ' marked missed.
            Assert.Equal({"0", "1"}, rReceived.Entities.Select(Function(p) CStr(p("CallHistory\Missed"))).OrderBy(Function(s) s).ToArray())
            ' With Enhanced=1, the placed calls are read once from the enhanced call logs, and the
            ' called party is matched to Bob's directory name.
            Dim rPlaced As dbResult = h.Feature("Feature=CALLHISTORY,Device=200,Enhanced=1")
            Assert.Equal("OUT,OUT", String.Join(",", rPlaced.Entities.Select(Function(p) CStr(p("Direction")))))
            Assert.Equal("Bob Baker", rPlaced.FirstEntity("CalledContact\Name"))
            Assert.Single(h.Requests("/directories/enhancedcalllogs"))
            ' Carol's log holds an entry with no time: the history fails rather than list it half-read.
            Assert.Equal("FAILURE", h.Feature("Feature=CALLHISTORY,Device=202").Status)
        End Using
    End Sub
End Class
