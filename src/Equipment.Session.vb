' Keeps two client TCP sessions to the event server alive and handles the traffic they carry.
' Async events from both sessions go to one shared handler, tagged with the session number. A
' timer reconnects lost sessions, recreates or refreshes the channels and works through pending
' resubscriptions. ProcessEvent answers keepalive and event packets and tracks channel loss.
' FetchDirectory and ProcessDirectory form a paging loop: each page that is read is added to
' m_EntDevices, and m_DirectoryRow is advanced before the next page is requested.
Imports System.Web
Imports System.Xml
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    Private Sub m_Session1_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket) Handles m_Session1.AsyncEvent
        ' The handler sits between GoTo SkipError and the body, so it only runs on error; it logs
        ' the error and Resume Next continues at the statement after the one that failed.
        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ m_Session_AsyncEvent1")
        Resume Next

SkipError:
        ' The session is closed before the shared handler sees the DISCONNECTED event, so the
        ' handler runs with session 1 already shut.
        If sEvent = "DISCONNECTED" Then m_Session1.Close()
        m_Session_AsyncEvent(1, sEventCategory, sEvent, xPacket)
    End Sub

    Private Sub m_Session2_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket) Handles m_Session2.AsyncEvent
        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ m_Session_AsyncEvent2")
        Resume Next

SkipError:
        ' This does the same as the session 1 handler, but closes session 2 and passes 2 as the
        ' session number.
        If sEvent = "DISCONNECTED" Then m_Session2.Close()
        m_Session_AsyncEvent(2, sEventCategory, sEvent, xPacket)
    End Sub

    Public Sub NopTimer_Tick(state As Object)
        Dim oSession As ClientTcpSession
        Dim sMessage As String
        Dim iPtr As Integer
        Dim sSub As String
        Dim sSubscriptionId As String
        Dim sXml As String

        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ BroadSession.NopTimer")
        Resume Next

SkipError:
        ' Both statics keep their values across ticks. iCount runs 1 to 9 and then resets to 0 on
        ' every tenth tick, so the channel refresh and resubscription branch below runs on ticks
        ' 10, 20, 30 and so on.
        Static iCount As Integer = 0
        Static bBusy As Boolean = False

        ' Static flag stops a tick from starting while an earlier tick is still running. Every
        ' path after this point must reach ClearBusy to clear it.
        If bBusy Then Exit Sub
        bBusy = True

        oSession = GetActiveSession(1)
        iCount += 1
        If iCount = 10 Then
            iCount = 0
        End If

        ' With no active session 1, all channel, session and subscription state is cleared and a
        ' new session is created. Because the channel id is now empty, later ticks take the
        ' channel-lost branch until a channel id is stored again.
        If oSession Is Nothing Then
            PostEquipmentInformation("Session lost")
            If Not m_Session1 Is Nothing Then m_Session1.Close()
            m_ChannelId1 = ""
            m_ChannelId2 = ""
            m_SessionId1 = ""
            m_SessionId2 = ""
            m_Subscriptions = ""
            m_mrLocal.Reset()
            ' IIf chooses the TLS or clear session type from m_UseTls.
            m_Session1 = New ClientTcpSession(m_Ip, m_Port, "Connect", IIf(m_UseTls, TcpSession.ClientSessionType.TLS, TcpSession.ClientSessionType.Clear), False)

        ElseIf Len(m_ChannelId1) = 0 Then
            ' The session is only disconnected when IsFalse accepts the PasswordFail registry
            ' value, which is read with "0" as its default.
            If IsFalse(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "0")) Then
                PostEquipmentInformation("Channel lost")
                Disconnect()
            End If
        Else

            ' Each tick takes up to 20 entries from the front of the comma-separated
            ' m_SubscriptionsTodo. The one-second sleep comes before the empty check, so this loop
            ' always lasts about 20 seconds; bBusy stops other ticks from overlapping it.
            If Len(m_SubscriptionsTodo) > 0 Then
                For iPtr = 1 To 20
                    Threading.Thread.Sleep(1000)
                    sMessage = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">"
                    ' For example, "1001,1002" gives sSub "1001" and leaves "1002". The next pass
                    ' gives "1002" and leaves "", and every pass after that gets an empty sSub and
                    ' skips.
                    sSub = Left$(m_SubscriptionsTodo, InStr(m_SubscriptionsTodo & ",", ",") - 1)
                    ' The '+' is swapped for '_' to build the key name. "S" plus the id holds the
                    ' main subscription id, and the suffixes A_ to E_ hold the optional extra
                    ' event subscriptions for the same user.
                    sSubscriptionId = Replace(sSub, "+", "_")
                    m_SubscriptionsTodo = Mid$(m_SubscriptionsTodo, InStr(m_SubscriptionsTodo & ",", ",") + 1)
                    If Len(sSub) = 0 Then Continue For
                    ' The extra subscriptions are only refreshed when the main subscription id
                    ' exists.
                    If Len(m_xSubscriptions.Value("S" & sSubscriptionId)) = 0 Then Continue For

                    sXml = sMessage & "<event>Advanced Call</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                    ' Each request id carries the user and the suffix letter, so the response for
                    ' each separate subscription can be told apart. The expiry of 660 matches the
                    ' one used for the channels.
                    SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub, sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId), sXml, 0)

                    If Len(m_xSubscriptions.Value("S" & sSubscriptionId & "A_")) > 0 Then

                        sXml = sMessage & "<event>Do Not Disturb</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                        SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub & "A_", sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId & "A_"), sXml, 0)
                    End If

                    If Len(m_xSubscriptions.Value("S" & sSubscriptionId & "B_")) > 0 Then
                        sXml = sMessage & "<event>Call Forwarding Always</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                        SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub & "B_", sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId & "B_"), sXml, 0)
                    End If

                    If Len(m_xSubscriptions.Value("S" & sSubscriptionId & "C_")) > 0 Then
                        sXml = sMessage & "<event>Voice Mail Message Summary</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                        SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub & "C_", sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId & "C_"), sXml, 0)
                    End If

                    ' Availability and call center subscriptions are only refreshed when
                    ' m_HasAvailability or m_Agent is set.
                    If m_HasAvailability And Len(m_xSubscriptions.Value("S" & sSubscriptionId & "D_")) > 0 Then
                        sXml = sMessage & "<event>CommPilot Express</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                        SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub & "D_", sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId & "D_"), sXml, 0)
                    End If

                    If m_Agent And Len(m_xSubscriptions.Value("S" & sSubscriptionId & "E_")) > 0 Then
                        sXml = sMessage & "<event>Call Center Agent</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"
                        SendCommand("UpdateSubscriptionRequest", "$RESUBSCRIPTION-" & sSub & "E_", sSub, "PUT", "/" & m_XsiEvents & "/v2.0/subscription/" & m_xSubscriptions.Value("S" & sSubscriptionId & "E_"), sXml, 0)
                    End If

                Next
            End If

            If iCount = 0 Then
                ' If there are no subscriptions but directory devices are loaded, the state is
                ' posted as disconnected and the jump to ClearBusy also skips the second channel
                ' check.
                If Len(m_Subscriptions) = 0 And m_EntDevices.Count > 0 Then
                    PostEquipmentState("DISCONNECTED")
                    PostEquipmentError("Disconnected")
                    GoTo ClearBusy
                Else
                    ' This refreshes channel 1 with the same 660 expiry.
                    SendCommand("UpdateChannelRequest", "$RECHANNEL-1", "", "PUT", "/" & m_XsiEvents & "/v2.0/channel/" & m_ChannelId1, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><Channel xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi""><channelSetId>" & m_ChannelSetId & "</channelSetId><priority>1</priority><weight>100</weight><expires>660</expires></Channel></payload>", 1)
                    ' The to-do list is refilled only once it is empty, so every subscription is
                    ' queued for renewal at each refresh cycle.
                    If Len(m_SubscriptionsTodo) = 0 Then m_SubscriptionsTodo = m_Subscriptions
                End If
            Else
                ' On the nine ticks between refreshes, a bare newline is sent on session 1.
                oSession.Send(vbNewLine, True)
            End If

        End If

        ' ensure 2nd channel is active
        If Val(m_Config.Value("Channels", "1")) <> 1 Then
            ' The second channel is handled unless the Channels config value evaluates to 1. If
            ' there is no session, one is created; if there is no channel id, a channel is
            ' created; and on refresh ticks the channel is renewed.
            oSession = GetActiveSession(2)
            If oSession Is Nothing Then
                m_Session2 = New ClientTcpSession(m_Ip, m_Port, "Connect", IIf(m_UseTls, TcpSession.ClientSessionType.TLS, TcpSession.ClientSessionType.Clear), False)

            ElseIf Len(m_ChannelId2) = 0 Then
                ' A new channel is posted under request id "$CHANNEL-2", the prefix that
                ' ProcessEvent matches when that channel is terminated.
                SendCommand("AddChannelRequest", "$CHANNEL-2", "", "POST", "/" & m_XsiEvents & "/v2.0/channel", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><Channel xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi""><channelSetId>" & m_ChannelSetId & "</channelSetId><priority>1</priority><weight>100</weight><expires>660</expires></Channel></payload>", 2)
            ElseIf iCount = 0 Then
                SendCommand("UpdateChannelRequest", "$RECHANNEL-2", "", "PUT", "/" & m_XsiEvents & "/v2.0/channel/" & m_ChannelId2, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><Channel xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi""><channelSetId>" & m_ChannelSetId & "</channelSetId><priority>1</priority><weight>100</weight><expires>660</expires></Channel></payload>", 2)

            End If
        End If

' This label is reached by falling through or by the jump from the disconnected branch; bBusy must
' be cleared here or every later tick would exit at once.
ClearBusy:
        bBusy = False

    End Sub

    Public Sub FetchDirectory(sType As String, iStart As Integer, iRows As Integer)

        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ FetchDirectory")
        Resume Next
SkipError:
        ' "SINGLE" requests the profile of m_SysUser. Any other value is used as the directory
        ' type path for m_DirUser, starting at row iStart.
        If sType = "SINGLE" Then
            SendCommand("profile", "$SINGLE", "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_SysUser & "/profile", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
        Else
            SendCommand("Directory", "$DIRECTORY", "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & sType & "?start=" & iStart, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
        End If

    End Sub

    Public Sub ProcessEvent(iSession As Integer, sEvent As String, xPacket As dbPacket)
        Dim sXml As String
        Dim xCall As dbPacket
        Dim oSession As ClientTcpSession
        Dim sType As String
        Dim sRequestId As String
        Dim sUser As String

        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ ProcessEvent")
        Resume Next
SkipError:
        ' The session is looked up by number, so replies go out on the session that received the
        ' packet.
        oSession = GetActiveSession(iSession)

        Select Case UCase$(sEvent)
            Case "KEEPALIVE"
                ' A keepalive is answered by echoing its requestId.
                oSession.Send("<?xml version=""1.0""?><xsp:keepaliveResponse xmlns:xsp=""http://schema.broadsoft.com/XspXMLInterface"" version=""17.0""><requestId>" & xPacket.Value("requestId") & "</requestId></xsp:keepaliveResponse>", True)

            Case "RESPONSE"
                ProcessResponse(xPacket.Value("RequestId"), xPacket)

            Case "EVENT"
                ' Every EVENT is first acknowledged with status 200 and its eventID, and only then
                ' is its type examined.
                sXml = "<?xml version=""1.0""?><xsp:eventResponse xmlns:xsp=""http://schema.broadsoft.com/XspXMLInterface"">"
                sXml = sXml & "<requestId>" & xPacket.Value("requestId") & "</requestId><xsp:payload><xsi:EventResponse xmlns:xsi=""http://schema.broadsoft.com/xsi"">"
                sXml = sXml & "<xsi:eventID>" & xPacket.Value("xsp:payload\xsi:event\xsi:eventID") & "</xsi:eventID><xsi:statusCode>200</xsi:statusCode><xsi:reason>OK</xsi:reason></xsi:EventResponse></xsp:payload></xsp:eventResponse>"
                ' The lock on mrSend keeps this reply from interleaving with other sends that lock
                ' the same object.
                SyncLock mrSend
                    oSession.Send(sXml, True)
                End SyncLock

                sRequestId = xPacket.Value("RequestId")
                sType = UCase(xPacket.SubPacket("xsp:payload\xsi:event").Attribute("xsi1:type"))

                Select Case sType
                    Case "XSI:CHANNELTERMINATEDEVENT"
                        PostEquipmentInformation("Channel terminated: " & sRequestId)
                        ' The first 10 characters exactly cover "$CHANNEL-1" or "$CHANNEL-2", so
                        ' for example "$CHANNEL-1abc" clears channel 1. Clearing the id makes the
                        ' timer recreate that channel.
                        Select Case Left$(sRequestId, 10)
                            Case "$CHANNEL-1"
                                m_ChannelId1 = ""
                            Case "$CHANNEL-2"
                                m_ChannelId2 = ""
                        End Select

                    Case "XSI:SUBSCRIPTIONEVENT"
                        ' The targetId is preferred, with userId used as a fallback when it is
                        ' empty.
                        sUser = xPacket.Value("xsp:payload\xsi:event\xsi:targetId")
                        If Len(sUser) = 0 Then sUser = xPacket.Value("xsp:payload\xsi:event\xsi:userId")

                        ' Stripping the "xsi:" prefixes lets ProcessCallEvent read the event data
                        ' by bare element names. The "xsi1:type" attribute prefix is not touched
                        ' and is still read from it.
                        xCall = StringToPacket(Replace(xPacket.SubPacket("xsp:payload\xsi:event\xsi:eventData").OuterXml, "xsi:", ""))
                        sType = UCase(xCall.Attribute("xsi1:type"))
                        sUser = GetExtFromUser(sUser, False)
                        ProcessCallEvent(sUser, sType, xCall)

                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Returns True when the page holds no records, which ends the paging loop. Otherwise it adds
    ''' one device per usable entry, requests the next page and returns False.
    ''' </summary>
    Public Function ProcessDirectory(xPacket As dbPacket) As Boolean
        Dim Ent As dbPacket
        Dim xDevice As dbPacket
        Dim sName As String
        Dim sUserId As String
        Dim xDirectoryDetails As dbPacket
        Dim sDomain As String
        Dim sExt As String
        Dim sKey As String

        On Error GoTo ErrorHandler
        GoTo SkipError

ErrorHandler:
        DealError(Err.Description & " @ ProcessDirectory")
        Resume Next
SkipError:
        Ent = New dbPacket("Directory")

        If Val(xPacket.Value("numberOfRecords")) = 0 Then Return True

        Dim xExtensions As dbPacket = Ent.SubPacket("Extensions", True)

        sDomain = Mid$(m_SysUser, InStr(m_SysUser & "@", "@") + 1)

        ' The enterprise directory is renamed so that both directory types are read from the
        ' groupDirectory path.
        xPacket.SubPacket("enterpriseDirectory").Rename("groupDirectory")

        For Each xDirectoryDetails In xPacket.SubPacket("groupDirectory").SubPackets
            If UCase(xDirectoryDetails.Name) <> "DIRECTORYDETAILS" Then Continue For
            ' An entry with no extension borrows its number, but only when DigitsOnly leaves the
            ' number unchanged; otherwise the entry is skipped.
            If Len(xDirectoryDetails.Value("extension")) = 0 Then
                If xDirectoryDetails.Value("number") <> DigitsOnly(xDirectoryDetails.Value("number"), True) Then Continue For
                xDirectoryDetails.Value("extension") = xDirectoryDetails.Value("number")
            End If

            sExt = xDirectoryDetails.Value("extension")

            ' For example, "12-345" becomes "345" when m_NoPrefix is set. Without m_NoPrefix and
            ' without first party it becomes "12345".
            If InStr(sExt, "-") > 0 Then
                If m_NoPrefix Then sExt = Mid$(sExt, InStr(sExt, "-") + 1)
                If Not m_FirstParty Then sExt = Replace$(sExt, "-", "")
            End If
            ' For example, the extension "+4412" gives the key and Id "d4412".
            sKey = "d" & Replace$(sExt, "+", "")
            xDevice = New dbPacket(sKey)
            xDevice.Value("Id") = sKey
            xDevice.Value("ShortName") = sExt

            sName = xDirectoryDetails.Value("firstName")
            ' The names are only joined when they differ, so matching first and last names give
            ' "Ann" rather than "Ann Ann". Trim removes the space when either part is empty.
            If sName <> xDirectoryDetails.Value("lastName") Then
                sName = Trim$(sName & " " & xDirectoryDetails.Value("lastName"))
            End If

            xDevice.Value("Name") = FixUniName(sName)

            sUserId = xDirectoryDetails.Value("userId")

            ' A bare userId gets the domain of m_SysUser appended.
            If InStr(sUserId, "@") = 0 Then
                sUserId = sUserId & "@" & sDomain
            End If

            xDevice.Value("UserId") = sUserId

            xDevice.Value("Department") =
                IIf(
                    m_GroupAsDept,
                    xDirectoryDetails.Value("GroupId"),
                    xDirectoryDetails.Value("additionalDetails\department")
                )

            ' Tenant always takes GroupId, while Department takes it only when m_GroupAsDept is
            ' set.
            xDevice.Value("Tenant") = xDirectoryDetails.Value("GroupId")
            xDevice.Value("DDI") = xDirectoryDetails.Value("number")
            xDevice.Value("Mobile") = xDirectoryDetails.Value("additionalDetails\mobile")
            xDevice.Value("Location\DisplayName") = xDirectoryDetails.Value("additionalDetails\location")
            xDevice.Value("Email") = xDirectoryDetails.Value("additionalDetails\emailAddress")

            xDevice.Value("Contact") = xDevice.Value("Name")

            xDevice.Value("Telephone\Extension") = xDevice.Value("ShortName")
            xDevice.Value("Telephone\DDI") = xDevice.Value("DDI")
            xDevice.Value("Telephone\Mobile") = xDevice.Value("Mobile")

            ' For example, "Ann Lee" with extension 345 gives ",Ann,Lee,345" before
            ' RemoveBrackets, so each word can be matched between commas.
            xDevice.Value("Search") = RemoveBrackets(
                    "," & Replace(xDevice.Value("Name"), " ", ",") & "," &
                    xDevice.Value("ShortName")
                )
            ' Commas wrap every digits-only number, so a search for ",345," matches whole numbers
            ' only.
            xDevice.Value("TelSearch") =
                "," &
                DigitsOnly(xDevice.Value("ShortName"), False) & "," &
                DigitsOnly(xDevice.Value("DDI"), False) & "," &
                DigitsOnly(xDevice.Value("Mobile"), False) &
                ","
            xDevice.Value("Source") = Proper(m_DirectoryMode, False)

            ' The lock keeps the add from clashing with other code that locks m_EntDevices.
            SyncLock m_EntDevices
                m_EntDevices.Add(xDevice)
            End SyncLock
        Next
        ' The next page request starts at the running row total, and the loop stops when a page
        ' returns zero records.
        m_DirectoryRow += Val(xPacket.Value("numberOfRecords"))
        FetchDirectory(m_DirectoryMode, m_DirectoryRow, 50)

        Return False
    End Function

End Class
