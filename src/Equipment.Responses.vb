' Handles each reply to an asynchronous request, choosing the handler by the tag before the first
' hyphen of the request id. The text after that hyphen carries context such as a paging offset, a
' channel number, a device id or a call center id. Startup replies form a chain: directory mode,
' then the main directory, then common and personal directory pages, then services, optional call
' centers, and finally the profile, which sets m_mrLocal. Directory entries go into the shared
' m_EntDevices under SyncLock, numbered from m_NextId with prefixes "d", "c" or "p". Other tags
' handle channel setup, subscriptions, sync waits and call-control results.
Imports System.Threading
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    Public Sub ProcessResponse(sRequestId As String, xPacket As dbPacket) Implements UCClient.Interfaces.IEquipment.ProcessResponse

        ' A runtime error, such as a missing subpacket, jumps to oops. That handler logs the error
        ' and resumes at the statement after the one that failed, so a case can finish with
        ' partial data.
        On Error GoTo oops

        ' Appending "-" ensures InStr always finds a hyphen. "$DIRECTORY2-51" gives "51", while
        ' "$PROFILE" with no hyphen gives "". Only the first hyphen splits, so "$ANSWER-201-abc"
        ' leaves "201-abc" for the answer case to split again.
        Dim sId As String = Mid(sRequestId, InStr(sRequestId & "-", "-") + 1)

        ' The first common and personal directory pages use this as their start value and request
        ' suffix.
        Dim n As Integer = 1
        Dim sNewId As String
        sRequestId = Left(sRequestId, InStr(sRequestId & "-", "-") - 1)

        Select Case sRequestId

            Case "$AUTODIRECTORY"

                ' The profile's enterprise flag picks ENTERPRISE or GROUP. A common mode of "AUTO"
                ' follows the same choice, so the common directory path becomes "<mode>Common".
                m_DirectoryMode = IIf(IsTrue(xPacket.SubPacket("xsp:payload\Profile\details\serviceProvider").Attribute("isEnterprise")), "ENTERPRISE", "GROUP")
                If m_CommonMode = "AUTO" Then m_CommonMode = m_DirectoryMode
                GetDirectory()

            Case "$DIRECTORY"

                ' The Directory event is posted only when ProcessDirectory accepts the node named
                ' by the mode. Extensions then collects only entries whose names start with "d",
                ' which leaves out the "c" and "p" entries from the common and personal
                ' directories.
                If ProcessDirectory(xPacket.SubPacket("xsp:payload\" & m_DirectoryMode, True)) Then
                    Dim p As New dbPacket("Directory")
                    Dim px As dbPacket = p.SubPacket("Extensions", True)

                    For Each p1 As dbPacket In m_EntDevices.Packet.SubPackets
                        If Left(p1.Name, 1) = "d" Then px.Append(p1)
                    Next

                    PostEquipmentEvent("Directory", p)

                    ' Only first-party mode continues to the common directory. Otherwise the chain
                    ' stops here, with no services or profile request from this branch.
                    If m_FirstParty Then SendCommand("Directory", "$DIRECTORY2-" & n, "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & m_CommonMode & "Common", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                End If

            Case "$DIRECTORY2"
                ' The lock covers the m_NextId increment together with the Add, so every entry
                ' gets its own id.
                SyncLock m_EntDevices
                    For Each p As dbPacket In xPacket.SubPacket("xsp:payload\" & m_CommonMode & "Common").SubPackets
                        ' Records without a number are skipped and use up no id.
                        If Len(p.Value("number")) Then
                            m_NextId += 1
                            sNewId = "c" & m_NextId
                            Dim xEntry As New dbPacket(sNewId)
                            xEntry.Value("Id") = sNewId
                            xEntry.Value("ShortName") = p.Value("number")
                            Dim sName As String = p.Value("name")
                            xEntry.Value("Name") = FixUniName(sName)
                            xEntry.Value("Contact") = FixUniName(sName)
                            xEntry.Value("Telephone\Phone") = xEntry.Value("ShortName")
                            ' For the name "Ann Lee" and number "201", Search is built from
                            ' ",Ann,Lee,201" and TelSearch from ",201,".
                            xEntry.Value("Search") = RemoveBrackets("," & Replace(xEntry.Value("Name"), " ", ",") & "," & xEntry.Value("ShortName"))
                            xEntry.Value("TelSearch") = "," & DigitsOnly(xEntry.Value("ShortName"), False) & ","
                            xEntry.Value("Source") = "Common"
                            xEntry.Value("Ignore") = "1"

                            m_EntDevices.Add(xEntry)
                        End If
                    Next
                End SyncLock

                ' A page reporting 50 or more records requests the next page at sId + 50. For
                ' example, the reply to "$DIRECTORY2-1" leads to "$DIRECTORY2-51?start=51", then
                ' 101. Val of a missing count is 0, which ends the paging. Exit Sub makes sure the
                ' personal directory is requested only after the last common page.
                If Val(xPacket.Value("xsp:payload\" & m_CommonMode & "Common\NumberOfRecords")) >= 50 Then
                    n = Val(sId) + 50
                    SendCommand("Directory", "$DIRECTORY2-" & n, "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & m_CommonMode & "Common?start=" & n, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                    Exit Sub
                End If

                ' n is still 1 here, because the paging branch exits before this point.
                SendCommand("Directory", "$DIRECTORY3-" & n, "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & "Personal", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            Case "$DIRECTORY3"
                SyncLock m_EntDevices
                    For Each p As dbPacket In xPacket.SubPacket("xsp:payload\" & "Personal").SubPackets
                        If Len(p.Value("number")) Then
                            m_NextId += 1
                            sNewId = "p" & m_NextId
                            Dim xEntry As New dbPacket(sNewId)
                            xEntry.Value("Id") = sNewId
                            xEntry.Value("ShortName") = p.Value("number")
                            Dim sName As String = p.Value("name")
                            sName = FixUniName(sName)
                            xEntry.Value("Name") = FixUniName(sName)
                            ' Splits at the first "; ". "Ann Lee; Sales" gives Contact "Ann Lee"
                            ' and Company "Sales". A name without "; " goes entirely into Contact,
                            ' and Company becomes "", because Mid starts past the end.
                            xEntry.Value("Contact", True) = Left(sName, InStr(sName & "; ", "; ") - 1)
                            xEntry.Value("Company", True) = Mid(sName, InStr(sName & "; ", "; ") + 2)
                            xEntry.Value("Telephone\Phone1") = xEntry.Value("ShortName")
                            xEntry.Value("Search") = RemoveBrackets("," & Replace(xEntry.Value("Name"), " ", ",") & "," & xEntry.Value("ShortName"))
                            xEntry.Value("TelSearch") = "," & DigitsOnly(xEntry.Value("ShortName"), False) & ","
                            xEntry.Value("Source") = "Personal"
                            xEntry.Value("Ignore") = "1"

                            m_EntDevices.Add(xEntry)
                        End If
                    Next
                End SyncLock
                If Val(xPacket.Value("xsp:payload\Personal\NumberOfRecords")) >= 50 Then
                    n = Val(sId) + 50
                    SendCommand("Directory", "$DIRECTORY3-" & n, "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & "Personal?start=" & n, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                    Exit Sub
                End If
                ' Sorting waits until every common and personal page has been added. The services
                ' request then carries the last page's offset as sId.
                m_EntDevices.FastSort("Name", True)
                SendCommand("services", "$SERVICES", sId, "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/services", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            ' Adds one "d" entry built from a single user profile and posts it as the Directory.
            ' This replaces the directory chain, going straight on to services.
            Case "$SINGLE"
                Dim xp As dbPacket = xPacket.SubPacket("xsp:payload\Profile")
                SyncLock m_EntDevices
                    m_NextId += 1
                    sNewId = "d" & m_NextId
                    Dim xEntry As New dbPacket(sNewId)
                    xEntry.Value("Id") = sNewId
                    xEntry.Value("ShortName") = xp.Value("details\extension")
                    ' Falls back to the full number when the profile has no extension.
                    If Len(xEntry.Value("ShortName")) = 0 Then xEntry.Value("ShortName") = xp.Value("details\number")
                    Dim sName As String = xp.Value("details\firstName")
                    ' The last name is added only when it differs from the first name, so equal
                    ' fields give "Ann" rather than "Ann Ann". Trim drops the leading space when
                    ' the first name is empty.
                    If sName <> xp.Value("details\lastName") Then sName = Trim(sName & " " & xp.Value("details\lastName"))
                    xEntry.Value("Name") = FixUniName(sName)
                    xEntry.Value("Contact") = FixUniName(sName)
                    xEntry.Value("UserId") = xp.Value("details\UserId")
                    xEntry.Value("Telephone\Phone") = xEntry.Value("ShortName")
                    xEntry.Value("Search") = RemoveBrackets("," & Replace(xEntry.Value("Name"), " ", ",") & "," & xEntry.Value("ShortName"))
                    xEntry.Value("TelSearch") = "," & DigitsOnly(xEntry.Value("ShortName"), False) & ","
                    xEntry.Value("Source") = "Single"
                    xEntry.Value("Ignore") = "1"
                    m_EntDevices.Add(xEntry)
                End SyncLock

                Dim p As New dbPacket("Directory")
                Dim px As dbPacket = p.SubPacket("Extensions", True)

                For Each p1 As dbPacket In m_EntDevices.Packet.SubPackets
                    If Left(p1.Name, 1) = "d" Then px.Append(p1)
                Next

                PostEquipmentEvent("Directory", p)
                SendCommand("services", "$SERVICES", sId, "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/services", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            Case "$SERVICES"
                ' Rebuilt on every reply. Keys are service names with spaces and slashes removed,
                ' so "Call Center - Basic" becomes "CallCenter-Basic".
                m_Services = New dbPacket
                Dim sName As String
                For Each p As dbPacket In xPacket.SubPacket("xsp:payload\services").SubPackets
                    sName = Replace(Replace(p.Value("Name"), " ", ""), "/", "")
                    m_Services.Value(sName) = "1"
                Next

                If Not m_Minimal Then
                    ' Unless m_Minimal is set, any one of these five call center services leads to
                    ' the call center lookup. Exit Sub skips the profile request below, because
                    ' $CALLCENTERS sends it itself.
                    If IsTrue(m_Services.Value("CallCenterStandardUser", "0")) _
                        Or IsTrue(m_Services.Value("CallCenterProUser", "0")) _
                        Or IsTrue(m_Services.Value("CallCenter-Basic", "0")) _
                        Or IsTrue(m_Services.Value("CallCenter-Standard", "0")) _
                        Or IsTrue(m_Services.Value("CallCenter-Premium", "0")) Then
                        SendCommand("callcenters", "$CALLCENTERS", sId, "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/callcenters?user=Agent", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                        Exit Sub
                    End If
                End If
                SendCommand("profile", "$PROFILE", sId, "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/profile", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            Case "$CALLCENTERS"
                m_CallCenters = xPacket.SubPacket("xsp:payload\CallCenters")
                ' Cleared before the per-center DNIS requests are sent. The profile request
                ' follows at once without waiting for those replies, so m_Outgoings may still be
                ' filling after the profile arrives.
                m_Outgoings = New dbPacket
                For Each p As dbPacket In m_CallCenters.SubPackets("callCenter")
                    ' The tag suffix is the call center's serviceUserId, which becomes sId in the
                    ' $CALLCENTER reply.
                    SendCommand("callcenter", "$CALLCENTER-" & p.Value("serviceUserId"), sId, "GET", "/" & m_XsiActions & "/v2.0/callcenter/" & p.Value("serviceUserId") & "/profile/dnis", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                Next
                SendCommand("profile", "$PROFILE", sId, "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/profile", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            Case "$CALLCENTER"
                Dim bPrime As Boolean = False
                For Each p As dbPacket In xPacket.SubPacket("xsp:payload\ACDDNIS\dnisInfoList").SubPackets
                    ' An entry ending in "(Primary)" always loses that 9-character suffix and is
                    ' flagged Primary. An entry without the suffix is flagged only if no earlier
                    ' entry was flagged, so the first entry is always flagged.
                    If Right(p.Value("Name"), 9) = "(Primary)" Then
                        p.Value("Name") = Left(p.Value("Name"), Len(p.Value("Name")) - 9)
                        p.Value("Primary") = "1"
                        bPrime = True
                    ElseIf Not bPrime Then
                        p.Value("Primary") = "1"
                        bPrime = True
                    End If
                    ' Entries whose number equals the call center id are left out of m_Outgoings,
                    ' but only after the Primary flagging above.
                    If p.Value("phoneNumber") = sId Then Continue For
                    p.Value("CallCenter") = sId
                    m_Outgoings.Append(p)
                Next

            Case "$PROFILE"
                m_Profile = xPacket.SubPacket("xsp:payload\Profile")
                Dim sUser As String = m_Profile.Value("details\userId")
                If Len(sUser) > 0 Then
                    ' The extension is overwritten only when the user id resolves to a non-empty
                    ' extension.
                    sUser = GetExtFromUser(sUser, False)
                    If Len(sUser) > 0 Then m_Profile.Value("details\extension") = sUser
                End If
                ' Releases code waiting on m_mrLocal once the startup chain is complete.
                m_mrLocal.Set()

            ' Accepted with no action, so these replies never reach the unauthorized check in Case
            ' Else.
            Case "$OUTGOINGAS"

            Case "$CHANNEL"

                If xPacket.Value("Reason") = "OK" Then
                    ' sId "1" or "2" picks which channel and session slot to fill. Any other value
                    ' stores nothing but still reports CONNECTED.
                    Select Case sId
                        Case "1"
                            m_ChannelId1 = xPacket.Value("xsp:payload\Channel\ChannelId")
                            m_SessionId1 = xPacket.Value("SessionId")
                        Case "2"
                            m_ChannelId2 = xPacket.Value("xsp:payload\Channel\ChannelId")
                            m_SessionId2 = xPacket.Value("SessionId")
                    End Select
                    If m_FirstParty Then
                        PostEquipmentState("CONNECTED")
                    Else
                        PostEquipmentState("CONNECTED")
                        PostEquipmentError("Session started")
                    End If
                Else
                    PostEquipmentState("DISCONNECTED")
                    If m_FirstParty Then
                        ' A first-party unauthorized reply records PasswordFail in the registry
                        ' and exits, skipping the generic channel error below.
                        If UCase(xPacket.Value("Reason")) = "UNAUTHORIZED" Then
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "1")
                            PostEquipmentError("Invalid login details or account disabled.")
                            Exit Sub
                        End If
                    End If
                    PostEquipmentError("Could not connect channel: " & xPacket.Value("Reason"))
                End If

            Case "$SUBSCRIPTION"
                If xPacket.HasValue("xsp:Payload\Subscription\subscriptionId") Then
                    ' Stored under "S" plus sId, with "+" replaced by "_".
                    m_xSubscriptions.Value("S" & Replace(sId, "+", "_")) = xPacket.Value("xsp:Payload\Subscription\subscriptionId")
                End If
                ' Ids ending in "_" only record the subscription id; no device update follows.
                If Right(sId, 1) = "_" Then Exit Sub
                Dim p1 As New dbPacket("Values")
                ' For "LOCAL-" ids, the prefix is stripped and the id is stored again without the
                ' "+" replacement. A match requires the upper-cased ShortName to equal sId
                ' exactly. If nothing matches, p1 stays the empty "Values" packet.
                If Left(sId, 6) = "LOCAL-" Then
                    sId = Mid(sId, 7)
                    m_xSubscriptions.Value("S" & sId) = xPacket.Value("xsp:Payload\Subscription\subscriptionId")
                    SyncLock m_EntDevices
                        For Each p As dbPacket In m_EntDevices
                            If UCase(p.Value("ShortName")) = sId Then
                                p1 = p.Clone("")
                                Exit For
                            End If
                        Next
                    End SyncLock
                    p1.Value("ShortName") = sId
                    PostEquipmentEvent("READY", p1)
                End If

                If xPacket.Value("StatusCode") = "200" Then
                    p1.Value("State") = "ONHOOK"
                    PostEquipmentInformation("Monitor started: " & sId)
                Else
                    ' A virtual subscriber is subscribed again for Call Center Queue events, with
                    ' an expiry of 11 minutes (660 seconds). The device is marked NOMONITOR, and
                    ' Exit Sub leaves advancing to the next monitor until that new subscription
                    ' replies.
                    If UCase(xPacket.Value("xsp:payload\ErrorInfo\summaryEnglish")) = "USER IS A VIRTUAL SUBSCRIBER" Then
                        Dim cData As String = "<params xmlns=""""></params><payload xmlns="""">"
                        cData &= "<Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">"
                        cData &= "<event>Call Center Queue</event>"
                        cData &= "<expires>" & 60 * 11 & "</expires>"
                        cData &= "<channelSetId>" & m_ChannelSetId & "</channelSetId>"
                        cData &= "<applicationId>" & m_AppId & "</applicationId>"
                        cData &= "</Subscription></payload>"
                        SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sId, sId, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", cData, 0)
                        p1.Value("State") = "NOMONITOR"
                        PostDeviceEvent("Update", sId, p1)
                        Exit Sub
                    End If

                    If UCase(xPacket.Value("xsp:payload\ErrorInfo\summaryEnglish")) = "USER IS NOT A CALL CENTER" Then
                        p1.Value("State") = "NOMONITOR"
                    Else
                        ' The failure text uses summaryEnglish, falling back to the reply's
                        ' reason.
                        p1.Value("State") = IIf(m_FirstParty, "NOMONITOR", "FAILED")
                        PostEquipmentInformation("Monitor failed: " & sId & ", " & xPacket.Value("xsp:payload\ErrorInfo\summaryEnglish", xPacket.Value("reason")))
                    End If
                End If
                PostDeviceEvent("Update", sId, p1)

                ' Moves on to the next device. First-party mode calls Monitor directly, while
                ' third-party mode queues NextMonitor on the thread pool so this handler returns
                ' first.
                If m_FirstParty Then
                    Monitor("#Next", "", "")
                Else
                    ThreadPool.QueueUserWorkItem(AddressOf NextMonitor)
                End If

            Case "$AGENTGROUPS"
                Dim sAgents As String = ""
                For Each v1 In xPacket.SubPacket("xsp:payload\CallCenters").SubPackets
                    ' Builds a comma list and drops the leading comma, so groups "a" and "b" give
                    ' "a,b", and none gives "".
                    sAgents &= "," & v1("serviceUserID")
                Next
                Dim p1 As New dbPacket
                p1.Value("ACDGroups") = Mid(sAgents, 2)
                PostDeviceEvent("Update", sId, p1)

            Case "$SYNC"
                ' The response is stored before the signal, so the waiting thread reads this
                ' reply.
                m_SyncResp = xPacket
                m_Sync.Set()

            Case "$DIALAUTO", "$PICKUPAUTO"
                ' Runs DialAuto on a pool thread, passing the tag suffix and the new call id in
                ' one object array.
                ThreadPool.QueueUserWorkItem(AddressOf DialAuto, New Object() {sId, xPacket.Value("xsp:payload\CallStartInfo\callId")})

            Case "$ANSWER"
                ' sId has the form "<device>-<session>", so "201-abc" reports connection "201:abc"
                ' on device "201". Only status 400 with error code 101002 is reported as CLEARED.
                Dim sSession As String = Mid(sId, InStr(sId & "-", "-") + 1)
                sId = Left(sId, InStr(sId & "-", "-") - 1)
                If xPacket.Value("statusCode") = "400" And xPacket.Value("xsp:payload\ErrorInfo\errorCode") = "101002" Then
                    PostConnectionEvent(sId, sId & ":" & sSession, "CLEARED", Nothing)
                End If

            Case "$HANGUP"
                Dim sSession As String = Mid(sId, InStr(sId & "-", "-") + 1)
                sId = Left(sId, InStr(sId & "-", "-") - 1)
                ' On hangup, any 400 status is reported as CLEARED.
                If xPacket.Value("statusCode") = "400" Then
                    PostConnectionEvent(sId, sId & ":" & sSession, "CLEARED", Nothing)
                End If

            Case "$CONSULT1"
                If UCase(xPacket.Value("Reason")) = "OK" Then
                    ' Keeps a comma-delimited list with no duplicates by removing ",id," before
                    ' appending "id,". For example, ",5," plus "7" gives ",5,7,", and adding "5"
                    ' to ",5," leaves ",5,".
                    m_Transfers = Replace(m_Transfers, "," & sId & ",", ",") & sId & ","
                End If

            Case "$PAUSE"
                Dim p1 As New dbPacket
                p1.Value("Entity") = "Device"
                p1.Value("Event") = "RecordingPaused"
                If xPacket.Value("StatusCode") = "200" Then
                    p1.Value("Result") = "SUCCESS"
                Else
                    p1.Value("Result") = "FAILED"
                    p1.Value("Description") = xPacket.Value("xsp:payload\ErrorInfo\summary")
                End If
                ' Pause and resume results are raised directly as EquipmentEvent packets with
                ' Entity, Event and Result fields.
                RaiseEvent EquipmentEvent(p1)

            Case "$RESUME"
                Dim p1 As New dbPacket
                p1.Value("Entity") = "Device"
                p1.Value("Event") = "RecordingResumed"
                If xPacket.Value("StatusCode") = "200" Then
                    p1.Value("Result") = "SUCCESS"
                Else
                    p1.Value("Result") = "FAILED"
                    p1.Value("Description") = xPacket.Value("xsp:payload\ErrorInfo\summary")
                End If
                RaiseEvent EquipmentEvent(p1)

            Case Else
                ' Other tags are ignored, except that a first-party unauthorized reply sets
                ' PasswordFail and disconnects.
                If m_FirstParty AndAlso UCase(xPacket.Value("Reason")) = "UNAUTHORIZED" Then
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "1")
                    Disconnect()
                End If
        End Select
        Exit Sub
oops:
        DealError(Err.Description & " @ ProcessResponse")
        ' Execution continues after the failing statement, so the rest of the case still runs.
        Resume Next
    End Sub

End Class
