' Turns call event packets for one monitored device into connection state updates.
' ProcessCallEvent maps each event name to a state, and it handles list events by calling itself
' once per listed call or conference participant, with "2" added to the event name. Feature and
' agent events go to ProcessFeatureEvent. For call events it works out the local and remote
' parties, can replace the local number through a directory search, and assigns caller and called
' by the call's personality. It then posts the result through PostConnectionEvent, keyed
' "device:callId", and uses the shared m_Transfers list and the m_SuppressDndRinging flag.
Imports UCClient

Partial Public Class Equipment
      Implements UCClient.Interfaces.IEquipment

    Public Sub ProcessCallEvent(ByVal sDevice As String, ByVal sEvent As String, ByVal xEvent As dbPacket)
        ' The GoTo skips the handler block on normal entry. On any error the handler reports it
        ' and Resume Next continues at the next statement, so the rest of the method runs with
        ' whatever values were set before the failure.
        On Error GoTo ErrHandler
        GoTo ErrSkip
ErrHandler:
        DealError(Err.Description & " @ ProcessCallEvent")
        Resume Next
ErrSkip:
        ' With no device there is no connection key to post under, so nothing happens.
        If Len(sDevice) = 0 Then Exit Sub
        Dim ePrefix As String = "call\"
        ' ACD and RoutePoint events carry their call data under queueEntry instead of call, and
        ' every later field read uses this prefix.
        If Left(sEvent, 3) = "ACD" Then ePrefix = "queueEntry\"
        If Left(sEvent, 10) = "RoutePoint" Then ePrefix = "queueEntry\"
        Dim sCallId As String = xEvent.Value(ePrefix & "callId")
        ' Events that do not set a state are posted as UPDATE.
        Dim sState As String = "UPDATE"

        Dim xProps As New dbPacket
        Select Case UCase(sEvent)
            Case "CALLSUBSCRIPTIONEVENT", "CALLREDIRECTEDEVENT"
                Dim xCall As dbPacket
                ' Each listed call is wrapped under a Call subpacket and handed to the matching
                ' "...2" branch, so one event posts one update per call.
                For Each xCall In xEvent.SubPacket("calls").SubPackets
                    Dim xPack As New dbPacket
                    xPack.SubPacket("Call") = xCall
                    If xEvent.HasSubPacket("Conference") Then
                        ' Each wrapper gets its own clone of the conference data, and its presence
                        ' alone turns that call into CONFERENCED.
                        xPack.SubPacket("Conference") = xEvent.SubPacket("Conference").Clone
                    End If
                    ProcessCallEvent(sDevice, sEvent & "2", xPack)
                Next
                Exit Sub
            Case "CALLSUBSCRIPTIONEVENT2"
                sState = "CONNECTED"
                If xEvent.HasSubPacket("Conference") Then
                    sState = "CONFERENCED"
                End If
                ' The call's own state wins over the default. For example, a conferenced call
                ' whose State is ALERTING ends as RINGING, not CONFERENCED.
                Select Case UCase(xEvent.Value("Call\State"))
                    Case "ALERTING"
                        sState = "RINGING"
                    Case "HELD"
                        sState = "HELD"
                End Select
            Case "CALLREDIRECTEDEVENT2"
                sState = "CLEARED"
            Case "CALLBARGEDINEVENT"
                sState = "CONFERENCED"
            Case "CALLMONITOREDEVENT"
                sState = "CONFERENCED"
            Case "CONFERENCESTARTEDEVENT", "CONFERENCEUPDATEDEVENT"
                Dim xCon As dbPacket
                For Each xCon In xEvent.SubPacket("conference\conferenceParticipantList").SubPackets
                    Dim xPack As New dbPacket
                    xPack.SubPacket("Call") = xCon
                    ' Personality Conference makes the caller/called block below set no parties,
                    ' so participants only update state and tracking fields.
                    xPack.Value("Call\Personality") = "Conference"
                    ProcessCallEvent(sDevice, sEvent & "2", xPack)
                Next
                Exit Sub
            Case "CONFERENCESTARTEDEVENT2", "CONFERENCEUPDATEDEVENT2"
                sState = "CONFERENCED"
            Case "CALLRELEASEDEVENT", "CONFERENCERELEASEDEVENT"
                sState = "CLEARED"
            Case "CALLRECEIVEDEVENT"
                sState = "RINGING"
                ' When the flag is set, a new incoming call is posted as cleared rather than
                ' ringing.
                If m_SuppressDndRinging Then
                    sState = "CLEARED"
                End If
            Case "ACDCALLOFFEREDTOAGENTEVENT"
                sState = "RINGING"
            Case "CALLANSWEREDEVENT"
                sState = "CONNECTED"
            Case "CALLRELEASINGEVENT"
                sState = "DISCONNECTED"
                Select Case UCase(xEvent.Value("call\internalReleaseCause"))
                    ' An internal release cause of -1 turns DISCONNECTED into BUSY.
                    Case -1
                        sState = "BUSY"
                End Select
            Case "CALLHELDEVENT", "CONFERENCEHELDEVENT"
                Select Case UCase(xEvent.Value("Call\State"))
                    Case "HELD"
                        sState = "HELD"
                        ' m_Transfers is a comma-delimited list with commas at both ends, so
                        ' ",id," matches only a whole id. Holding a listed call reports HELDXFER.
                        If InStr(m_Transfers, "," & sCallId & ",", CompareMethod.Text) Then
                            sState = "HELDXFER"
                        End If
                        ' The id is removed even when it was not present. For example, ",12,34,"
                        ' with id 12 becomes ",34,", which keeps the delimiters for later matches.
                        m_Transfers = Replace(m_Transfers, "," & sCallId & ",", ",")

                End Select
            Case "CALLORIGINATEDEVENT", "ROUTEPOINTOUTGOINGCALLORIGINATEDEVENT"
                sState = "DIALING"
            Case "ACDCALLADDEDEVENT", "ROUTEPOINTCALLADDEDEVENT", "ROUTEPOINTCALLBOUNCEDEVENT", "ROUTEPOINTOUTGOINGCALLANSWEREDEVENT"
                sState = "RINGING"
            Case "CALLPARKRETRIEVEDEVENT"
                sState = "CONNECTED"
            Case "CALLRETRIEVEDEVENT"
                sState = "CONNECTED"
                Dim eConn As Connection = GetConnection(sDevice, sDevice & ":" & xEvent.Value("call\callId"))
                ' A retrieved call whose connection is already CONFERENCED keeps that state.
                ' Leaving here stops it from being downgraded to CONNECTED.
                If eConn IsNot Nothing AndAlso eConn.Value("State") = "CONFERENCED" Then Exit Sub

            Case "CONFERENCERETRIEVEDEVENT"
                sState = "CONNECTED"
            Case "CALLCOLLECTINGEVENT"
                sState = "DIALTONE"
            Case "CALLORIGINATINGEVENT"
                ' If the call is already alerting while it originates, it is reported as DIALBACK,
                ' otherwise as DIALTONE.
                sState = IIf(UCase(xEvent.Value("Call\State")) = "ALERTING", "DIALBACK", "DIALTONE")
            Case "CALLTRANSFERREDEVENT"
                sState = "UPDATE"
                ' Transfers keep the current state but flag ForceUpdate, so the new party details
                ' are posted.
                xProps.Value("ForceUpdate") = "1"
            Case "ACDCALLUPDATEDEVENT", "ROUTEPOINTCALLUPDATEDEVENT", "ACDCALLABANDONEDEVENT", "ACDCALLESCAPEDEVENT", "ACDCALLRELEASEDEVENT", "ACDCALLSTRANDEDEVENT", "ROUTEPOINTCALLABANDONEDEVENT", "ROUTEPOINTCALLRELEASEDEVENT", "ROUTEPOINTFAILEDEVENT", "ROUTEPOINTHOLIDAYPOLICYAPPLIEDEVENT", "ROUTEPOINTNIGHTPOLICYAPPLIEDEVENT"
                sState = "CLEARED"
            Case "ACDCALLBOUNCEDEVENT"
                sState = "RINGING"
            Case "CALLFORWARDEDEVENT"
                sState = "UPDATE"
                xProps.Value("ForceUpdate") = "1"

            Case "CALLPICKED-UPEVENT", "ACDCALLANSWEREDBYAGENTEVENT", "ACDCALLFORWARDEDEVENT", "ACDCALLOVERFLOWEDEVENT", "ACDCALLTRANSFERREDEVENT", "ACDHOLIDAYPOLICYAPPLIEDEVENT", "ACDNIGHTPOLICYAPPLIEDEVENT", "ROUTEPOINTCALLANSWEREDBYAGENTEVENT", "ROUTEPOINTCALLFAILEDEVENT", "ROUTEPOINTCALLFORWARDEDEVENT", "ROUTEPOINTCALLOVERFLOWEDEVENT", "ROUTEPOINTCALLTRANSFERREDEVENT"
                sState = "CLEARED"

            Case "DONOTDISTURBEVENT", "CALLFORWARDINGALWAYSEVENT", "COMMPILOTEXPRESSEVENT", "VOICEMAILMESSAGESUMMARYEVENT"
                ProcessFeatureEvent(sDevice, sEvent, xEvent)
                Exit Sub
            Case "AGENTSUBSCRIPTIONEVENT", "AGENTSTATEEVENT"
                ProcessFeatureEvent(sDevice, sEvent, xEvent)
                Exit Sub
            Case "CALLUPDATEDEVENT"
                Dim eConn As Connection = GetConnection(sDevice, sDevice & ":" & xEvent.Value("call\callId"))
                ' Nothing is posted for this event. If the device is the stored caller, a
                ' TERMINATOR personality in the passed packet is rewritten to ORIGINATOR.
                If eConn Is Nothing Then Exit Sub
                If UCase(eConn.Value("CallerTel")) = sDevice Then
                    If UCase(xEvent.Value(ePrefix & "personality")) = "TERMINATOR" Then
                        xEvent.Value((ePrefix & "personality")) = "ORIGINATOR"
                    End If
                End If
                Exit Sub
            ' Hook status falls through with state UPDATE and is posted like any call event.
            Case "HOOKSTATUSEVENT"
            Case "SUBSCRIPTIONTERMINATEDEVENT"
                ' The "*" connection id covers all of the device's connections before the device
                ' is marked OFFLINE.
                PostConnectionEvent(sDevice, "*", "CLEARED")
                PostConnectionEvent(sDevice, "*", "CLEARED")
                PostDeviceEvent("UPDATE", sDevice, New dbPacket("Event", "State=OFFLINE"))
                Exit Sub
            Case Else
                ' Event names that are not listed are ignored.
                Exit Sub
        End Select

        Dim sDialTel As String = ""
        Dim eConnection As Connection = GetConnection(sDevice, sDevice & ":" & sCallId)
        ' With no existing connection, a missing local number falls back to the device. Otherwise
        ' it stays empty here and is filled in further down.
        If eConnection Is Nothing Then sDialTel = sDevice

        Dim sLocalNumber As String = xEvent.Value(ePrefix & "localNumber", sDialTel)
        Dim sLocalName As String = xEvent.Value(ePrefix & "localName", sDevice)
        ' A name that only repeats the number is dropped so the number is not shown twice.
        If sLocalName = sLocalNumber Then sLocalName = ""


        Dim sRemoteNumber As String = DigitsOnly(xEvent.Value(ePrefix & "remoteParty\Address"), True)
        Dim sRemoteName As String = xEvent.Value(ePrefix & "remoteParty\name")
        If sRemoteName = sRemoteNumber Then sRemoteName = ""
        ' A remote name of "Transfer" is a label, not a party name, so it is cleared.
        If UCase(sRemoteName) = "TRANSFER" Then
            sRemoteName = ""
        End If

        ' When a hunt group redirected the call, the hunt group's number and name become the local
        ' party.
        If UCase(xEvent.Value(ePrefix & "redirectFromReason")) = "HUNT-GROUP" Then
            sRemoteName = ""
            sLocalNumber = xEvent.Value(ePrefix & "redirectFromNumber")
            sLocalName = xEvent.Value(ePrefix & "redirectFromName")
        ElseIf Len(xEvent.Value(ePrefix & "redirections\redirection\reason")) > 0 And InStr(Command(), "-acdtel", CompareMethod.Text) = 0 Then
            sRemoteName = ""
            Dim s As String = ""
            Dim user As String = ""
            If Len(xEvent.Value(ePrefix & "redirections\redirection\party\Name")) = 0 Then
                user = xEvent.Value(ePrefix & "redirections\redirection\party\userId")
                s = GetExtFromUser(user, False)
            End If
            If Len(s) = 0 Then
                s = xEvent.Value(ePrefix & "redirections\redirection\party\address")
            End If
            user = xEvent.Value(ePrefix & "redirections\redirection\party\name")
            If Len(s) > 0 Then
                sLocalNumber = s
                sLocalName = user
            End If

        ElseIf xEvent.HasValue(ePrefix & "acdCallInfo\acdNumber") Then
            sLocalNumber = xEvent.Value(ePrefix & "acdCallInfo\acdNumber")
            sLocalName = xEvent.Value(ePrefix & "acdCallInfo\acdName")
            ' The ACD number replaces the local number and is also recorded as AcdGroup.
            xProps.Value("AcdGroup") = sLocalNumber
        ElseIf xEvent.HasValue(ePrefix & "huntGroupUserId") Then
            sLocalNumber = GetExtFromUser(xEvent.Value(ePrefix & "huntGroupUserId"), True)
            sLocalName = ""
        End If
        sLocalNumber = DigitsOnly(sLocalNumber, True)

        ' An empty local number falls back to the device itself.
        If Len(sLocalNumber) = 0 Then sLocalNumber = sDevice
        If sLocalNumber <> sDevice Then
            Dim dPack As New dbPacket("", "Feature=Search")
            dPack.Value("Filter\Telephone") = sLocalNumber
            ' A number other than the device is looked up by telephone. The first match supplies
            ' its DDI (with -fulltel) or its ShortName, plus its name.
            Dim xResult As dbResult = FeatureCommand(dPack)
            If xResult.Success AndAlso xResult.Entities.Count > 0 Then
                If InStr(Command(), "-fulltel", CompareMethod.Text) > 0 Then
                    sLocalNumber = xResult.FirstEntity.Value("DDI")
                Else
                    sLocalNumber = xResult.FirstEntity.Value("ShortName")
                End If
                sLocalName = xResult.FirstEntity.Value("Name")
            End If
        End If

        'Set Source & Destination
        Select Case UCase(xEvent.Value(ePrefix & "personality"))
            Case "CONFERENCE"
            ' For calls placed from this side the local party is the caller. Ringing is shown as
            ' RINGBACK, except that dialling *97 or *98 is reported as RINGING.
            Case "ORIGINATOR", "CLICK-TO-DIAL"
                xProps.Value("CallerTel") = sLocalNumber
                xProps.Value("CallerName") = FixUniName(sLocalName)
                xProps.Value("CalledTel") = sRemoteNumber
                xProps.Value("CalledName") = FixUniName(sRemoteName)
                If sState = "RINGING" Then sState = "RINGBACK"
                If sState = "DIALBACK" Or sState = "DIALING" Then
                    Select Case Left(sRemoteNumber, 3)
                        Case "*97", "*98" ' RECALL/CALLBACK
                            sState = "RINGING"
                    End Select
                End If
            Case Else
                ' All other personalities, including a missing one, treat the remote party as the
                ' caller.
                xProps.Value("CallerTel") = sRemoteNumber
                xProps.Value("CallerName") = FixUniName(sRemoteName)
                xProps.Value("CalledTel") = sLocalNumber
                xProps.Value("CalledName") = FixUniName(sLocalName)
        End Select


        ' The external tracking id is posted as Call, next to the private appearance and call
        ' type.
        xProps.Value("Call") = xEvent.Value(ePrefix & "extTrackingId")
        xProps.Value("Private\Appearance") = xEvent.Value(ePrefix & "appearance")
        xProps.Value("Private\CallType") = xEvent.Value(ePrefix & "callType")
        ' Without a call id the key would be just "device:", so nothing is posted.
        If Len(sCallId) = 0 Then Exit Sub
        PostConnectionEvent(sDevice, sDevice & ":" & sCallId, sState, xProps)

    End Sub

End Class
