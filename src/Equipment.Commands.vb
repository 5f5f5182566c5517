' Turns call-control command packets into XSI action requests sent as XML over the CTI TCP
' sessions, and splits the XML stream coming back from those sessions into packets.
' ConnectionCommand picks a URI and body for each command and passes them to SendCommand.
' SendCommand resolves the {USER} placeholder through m_EntDevices, wraps the request in an
' xsp:request envelope with the session id and credentials, and writes it under the mrSend lock.
' Text arriving on either session is collected in m_Buffer under EventSynch and cut into whole
' root elements; keep-alives are answered at once and all other valid packets go to m_Queue, whose
' NextEvent handler passes them to ProcessEvent. Session connect and disconnect events either open
' an event channel or close both sessions and clear their ids and subscriptions.
Imports UCClient
Imports System.Text
Imports System.Threading

Partial Public Class Equipment
	Implements UCClient.Interfaces.IEquipment

#Region "Commands"

    ''' <summary>
    ''' Returns PENDING for every handled command, because the outcome arrives later as events. It
    ''' returns FAILURE NOTHOSTED when Device is empty and FAILURE COMMANDNOTSUPPORTED for unknown
    ''' commands; SENDMESSAGE is accepted but sends nothing. Request ids start with "$", and some
    ''' also carry the device and call id, such as "$HANGUP-1001-call7".
    ''' </summary>
    Public Function ConnectionCommand(ByVal Packet As dbPacket) As dbResult Implements UCClient.Interfaces.IEquipment.ConnectionCommand
        On Error GoTo vbErrorHandler
        ' Destination is passed through DigitsOnly and then appended, with no further escaping, to
        ' the address= query strings below.
        Dim sDestination As String = DigitsOnly(Packet.Value("Destination"), False)
        Dim sConnection As String
        Dim sConsultation As String
        Dim sDevice As String
        sConnection = Packet.Value("Connection", "")
        sConsultation = Packet.Value("Consultation", "")
        sDevice = Packet.Value("Device")
        ' Keeps the text after the first colon, so "1001:call7" becomes "call7". Because ":" is
        ' appended before the search, a value with no colon yields Len+1, Mid starts past the end,
        ' and the id becomes empty: "call7" gives 6+1=7, and Mid("call7",7) is "".
        sConnection = Mid(sConnection, InStr(sConnection & ":", ":") + 1)
        sConsultation = Mid(sConsultation, InStr(sConsultation & ":", ":") + 1)
        ' Two encodings are kept. The XML-escaped ids go inside the Conference body, while the
        ' URI-escaped ids overwrite sConnection and sConsultation for use as path segments.
        Dim sConnectionXml As String = System.Security.SecurityElement.Escape(sConnection)
        Dim sConsultationXml As String = System.Security.SecurityElement.Escape(sConsultation)
        sConnection = Uri.EscapeDataString(sConnection)
        sConsultation = Uri.EscapeDataString(sConsultation)

        ' SendCommand needs the device to resolve {USER}, so nothing can be sent without it.
        If Len(sDevice) = 0 Then
            Return New UCClient.dbResult("FAILURE", "NOTHOSTED")
        End If

        Select Case UCase(Packet.Value("Command"))
            Case "RESET"
                ' RESET sends nothing to the server; it only posts a CLEARED connection event for
                ' the device with connection "*".
                Call PostConnectionEvent(Packet.Value("Device"), "*", "CLEARED", Nothing)
            Case "ANSWER"
                ' SendCommand fills in {USER}, matching it case-insensitively against "{User}".
                Call SendCommand("Talk", "$ANSWER-" & sDevice & "-" & sConnection, sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "CONFERENCECOMPLETE"
                Call SendCommand("Conference", "$CONFERENCE", sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/Conference/" & sConsultation, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><Conference xmlns=""http://schema.broadsoft.com/xsi""><conferenceParticipantList><conferenceParticipant><callId>" & sConnectionXml & "</callId></conferenceParticipant><conferenceParticipant><callId>" & sConsultationXml & "</callId></conferenceParticipant></conferenceParticipantList></Conference></payload>")
            Case "DEFLECT"
                Call SendCommand("BlindTransfer", "$DEFLECT", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/BlindTransfer?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "HANGUP"
                Call SendCommand("Hangup", "$HANGUP-" & sDevice & "-" & sConnection, sDevice, "DELETE", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "HOLD"
                Call SendCommand("Hold", "$HOLD", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Hold", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "MAKECALL", "FEATURE"
                ' With an empty destination nothing is sent, yet PENDING is still returned.
                If Len(sDestination) > 0 Then
                    ' m_AnswerDialback changes only the request id ("$DIALAUTO-" instead of
                    ' "$DIAL-" plus device); the URI and body are the same.
                    If m_AnswerDialback Then
                        Call SendCommand("Dial", "$DIALAUTO-" & sDevice, sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/new?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                    Else
                        Call SendCommand("Dial", "$DIAL-" & sDevice, sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/new?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                    End If
                End If
            Case "PICKUP"
                If m_AnswerDialback Then
                    Call SendCommand("DirectedCallPickup", "$PICKUPAUTO-" & sDevice, sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/DirectedCallPickup?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                Else
                    Call SendCommand("DirectedCallPickup", "$PICKUP", sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/DirectedCallPickup?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                End If

            Case "TRANSFERCANCEL"
                ' Equal ids mean there is no separate consultation call, so the call is just
                ' retrieved with Talk. Otherwise the consultation call is deleted, and 500 ms
                ' later the original call is resumed, keeping the two requests apart in time.
                If sConsultation = sConnection Then
                    Call SendCommand("Unhold", "$UNHOLD", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                Else
                    Call SendCommand("Hangup", "$CANCEL1", sDevice, "DELETE", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConsultation, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                    Thread.Sleep(500)
                    Call SendCommand("Talk", "$CANCEL2", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                End If
            Case "SETUPTRANSFER"
                ' A consultation is a hold of the current call followed, 500 ms later, by a new
                ' call to the destination, both on the same device.
                Call SendCommand("Hold", "$CONSULT1-" & sConnection, sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Hold", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                Thread.Sleep(500)
                Call SendCommand("Dial", "$CONSULT2", sDevice, "POST", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/new?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "UNHOLD"
                ' If a call is found as "#CONNECTED" on the device, it is held first with a 500 ms
                ' pause before the requested call is retrieved with Talk. With no such call, only
                ' the Talk request is sent.
                Dim cCon As Connection = GetConnection(sDevice, "#CONNECTED")
                If cCon IsNot Nothing Then
                    Call SendCommand("Hold", "$HOLD", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & cCon.Id & "/Hold", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
                    Thread.Sleep(500)
                End If
                Call SendCommand("Unhold", "$UNHOLD", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "SENDMESSAGE"
            Case "SENDDTMF"
                ' The DTMF digits are URI-escaped separately; a missing DTMF value gives an empty
                ' PlayDTMF parameter.
                Call SendCommand("transmitDTMF", "$DTMF", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/TransmitDTMF?PlayDTMF=" & Uri.EscapeDataString(Packet.Value("DTMF", "")), "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "TRANSFERBLIND"
                Call SendCommand("BlindTransfer", "$BLIND", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/BlindTransfer?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "TRANSFERCOMPLETE"
                Call SendCommand("ConsultTransfer", "$COMPLETE", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/ConsultTransfer/" & sConsultation, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "TRANSFERVM"
                Call SendCommand("VMTransfer", "$VM", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/vmtransfer?address=" & sDestination, "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "RECORDSUSPEND"
                Call SendCommand("pause", "$PAUSE", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/pauseRecording", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case "RECORDRESUME"
                Call SendCommand("resume", "$RESUME", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & sConnection & "/resumeRecording", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>")
            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        ' Reached for every handled command, even when SendCommand returned False because no
        ' session or user was found.
        Return New UCClient.dbResult("PENDING")

        Exit Function
vbErrorHandler:
        ' Resume Next continues at the statement after the one that failed, so an error inside a
        ' Case does not stop the rest of the function.
        Call Common.DealError(Err.Description & " @ ConnectionCommand")
        Resume Next
    End Function

#End Region
#Region "Subs n Funcs"

    Public Function FixUniName(ByVal sName As String) As String
        On Error GoTo vbErrorHandler

        ' Only text holding numeric character references is parsed. Wrapping it in an element lets
        ' the XML parser decode them, so "&#233;" becomes "é".
        If InStr(sName, "&#") = 0 Then Return sName

        ' Text that does not parse is returned as it is.
        Dim xName As dbPacket = UCClient.UCDatabase.StringToPacket("<Name>" & sName & "</Name>")
        If xName.Valid Then Return xName.InnerText
        Return sName

        Exit Function
vbErrorHandler:
        Call Common.DealError(Err.Description & " @ FixUniName")
        Resume Next
    End Function

    ''' <summary>
    ''' Compares case-insensitively and returns the ShortName of the first device whose UserId
    ''' equals the whole value or its part before "@". Returns "" for empty input or when no device
    ''' matches.
    ''' </summary>
    Public Function GetExtFromUser(ByVal sUser As String, Optional ByVal bAllowDDI As Boolean = False) As String
        Dim xDev As dbPacket
        On Error GoTo vbErrorHandler
        If Len(sUser) = 0 Then Return ""
        sUser = UCase(sUser)

        ' Appending "@" before the search means a value without "@" is kept whole as the user
        ' name.
        Dim sUserName As String = Left(sUser, InStr(sUser & "@", "@") - 1)


        ' m_EntDevices is locked while it is enumerated, as SendCommand also does when reading it;
        ' returning inside SyncLock releases the lock.
        SyncLock m_EntDevices
            For Each xDev In m_EntDevices
                If UCase(xDev.Value("UserId")) = sUser OrElse UCase(xDev.Value("UserId")) = sUserName Then
                    Return xDev.Value("ShortName")
                End If
            Next
        End SyncLock

        Return ""

        Exit Function
vbErrorHandler:
        Call Common.DealError(Err.Description & " @ GetExtFromUser")
        Resume Next
    End Function

    ''' <summary>
    ''' Compares ShortName exactly, so the match is case-sensitive; devices with an empty UserId are
    ''' skipped, the first match wins, and "" means none.
    ''' </summary>
    Public Function GetUserFromExt(ByVal sExt As String) As String
        Dim xDev As dbPacket
        On Error GoTo vbErrorHandler

        SyncLock m_EntDevices
            For Each xDev In m_EntDevices
                If xDev.Value("ShortName") = sExt AndAlso Len(xDev.Value("UserId")) > 0 Then
                    Return xDev.Value("UserId")
                End If
            Next
        End SyncLock

        Return ""

        Exit Function
vbErrorHandler:
        Call Common.DealError(Err.Description & " @ GetUserFromExt")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True once the request is written. It returns False, the default from Exit Function,
    ''' when no active session is found, and also when {User} resolves to an empty name. An empty
    ''' sCommand only sends a line break, with True as Send's second argument.
    ''' </summary>
    Public Function SendCommand(sCommand As String, sRequestId As String, ByVal sDevice As String, sMethod As String, sUri As String, sData As String, Optional ByVal iSession As Integer = 0) As Boolean
        On Error GoTo vbErrorHandler
        ' Static, so the value persists between calls; the first call with an empty request id
        ' gets "1", the next "2".
        Static _requestCounter As Integer

        Dim sThisCommand As New StringBuilder
        Dim esThis As ClientTcpSession = GetActiveSession(iSession)
        If esThis Is Nothing Then Exit Function

        If Len(sCommand) = 0 Then
            Call esThis.Send(vbNewLine, True)
            Exit Function
        End If

        ' The URI is also placed inside the XML <uri> element, which is why "&" in a looked-up
        ' user name becomes "&amp;". In MANUAL mode, the Name of the device whose ShortName equals
        ' sDevice is used instead.
        If InStr(sUri, "{User}", vbTextCompare) > 0 Then
            Dim sUser As String
            If m_DirectoryMode = "MANUAL" Then
                SyncLock m_EntDevices
                    sUser = m_EntDevices("ShortName", sDevice).Value("Name")
                End SyncLock
            Else
                sUser = Replace(GetUserFromExt(sDevice), "&", "&amp;")
            End If

            sUri = Replace(sUri, "{User}", sUser, , , vbTextCompare)
            ' The placeholder is replaced first, but nothing is sent when the name came back
            ' empty.
            If Len(sUser) = 0 Then Return False
        End If

        If Len(sRequestId) = 0 Then
            _requestCounter += 1
            sRequestId = _requestCounter
        End If

        If Left(sThisCommand.ToString, 6) <> "<?xml " Then
            sThisCommand.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            sThisCommand.Append("<xsp:request xmlns:xsp=""http://schema.broadsoft.com/XspXMLInterface"">")
            ' iSession 1 selects m_SessionId1; any other value, including the default 0, selects
            ' m_SessionId2.
            sThisCommand.Append("<requestId>" & sRequestId & "</requestId><sessionId>" & IIf(iSession = 1, m_SessionId1, m_SessionId2) & "</sessionId><credentials>" & m_Cred & "</credentials>")
            sThisCommand.Append("<xsp:payload><" & sCommand & " xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/CTI"">")
            sThisCommand.Append("<uri xmlns="""">" & sUri & "</uri><method xmlns="""">" & sMethod & "</method>")
            sThisCommand.Append(sData)
            sThisCommand.Append("</" & sCommand & "></xsp:payload></xsp:request>")
        End If

        ' mrSend serialises writes, so envelopes from concurrent callers cannot interleave on the
        ' stream. The debug copy shows *** in place of the credentials.
        SyncLock mrSend
            If m_Debug > 1 Then Common.DiagnosticsOutput("Out", Replace(sThisCommand.ToString, "<credentials>" & m_Cred & "</credentials>", "<credentials>***</credentials>"), "", "")
            Call esThis.Send(sThisCommand.ToString)
        End SyncLock
        Return True

        Exit Function
vbErrorHandler:
        Call Common.DealError(Err.Description & "  @  SendCommand")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns whatever m_SyncResp holds once m_Sync is signalled or 5000 ms pass, and Nothing if
    ''' the send fails or nothing was stored. Both are fields, so overlapping calls share one
    ''' response slot.
    ''' </summary>
    Public Function SendCommandSync(sCommand As String, sDevice As String, sMethod As String, sUri As String, sData As String, Optional ByVal iSession As Integer = 0) As UCClient.dbPacket
        On Error GoTo vbErrorHandler

        ' The event is reset before sending so that an old signal cannot end the wait early.
        m_Sync.Reset()
        m_SyncResp = Nothing
        If Not SendCommand(sCommand, "$SYNC", sDevice, sMethod, sUri, sData, iSession) Then Exit Function
        m_Sync.WaitOne(5000)

        Return m_SyncResp

        Exit Function
vbErrorHandler:
        Call Common.DealError(Err.Description & "  @  SendCommandSync")
        Resume Next
    End Function

    ''' <summary>
    ''' Each session's handler passes its own number, so keep-alive replies go back on the session
    ''' they came from.
    ''' </summary>
    Public Sub m_Session_AsyncText1(ByVal sText As String) Handles m_Session1.AsyncText
        On Error GoTo vbErrorHandler

        Call m_Session_AsyncText(1, sText)

        Exit Sub
vbErrorHandler:
        Call Common.DealError(Err.Description & "  @  m_Session_AsyncText1")
        Resume Next
    End Sub

    Public Sub m_Session_AsyncText2(ByVal sText As String) Handles m_Session2.AsyncText
        On Error GoTo vbErrorHandler

        Call m_Session_AsyncText(2, sText)

        Exit Sub
vbErrorHandler:
        Call Common.DealError(Err.Description & "  @  m_Session_AsyncText2")
        Resume Next
    End Sub

    Public Sub m_Session_AsyncText(ByVal iSession As Integer, sText As String)
        On Error GoTo vbErrorHandler

        ' Both sessions' handlers append to the one m_Buffer, so they are serialised here; Exit
        ' Sub inside the block releases the lock.
        SyncLock EventSynch

            Dim i As Integer
            Dim sEvent As String

            m_Buffer = m_Buffer & sText

            ' The "x" prefix lets an empty buffer be tested safely; parsing waits until the
            ' collected text ends with ">".
            If Right("x" & m_Buffer, 1) <> ">" Then Exit Sub
            ' At most 501 elements are taken per call; a pass exits early when no complete element
            ' remains.
            For i = 0 To 500

                ' Drops everything before the first "<?xml ". If there is none, Mid starts past
                ' the end and the buffer is emptied.
                m_Buffer = Mid(m_Buffer, InStr(m_Buffer & "<?xml ", "<?xml ", vbTextCompare))

                ' extract a single XML root node
                sText = Left(m_Buffer, InStr(4, m_Buffer & "    <?xml ", "<?xml ", CompareMethod.Text) - 1)
                ' The root name lies between "?><" and " xmlns": "<?xml version="1.0"?><xsp:Event
                ' xmlns=..." gives "xsp:Event". The candidate text ends at the next "<?xml " found
                ' from position 4, which skips the current declaration.
                Dim sRoot As String = Left(sText, InStr(sText & " xmlns", " xmlns") - 1)
                sRoot = Mid(sRoot, InStr(sRoot & "?><", "?><") + 3)

                ' No closing tag means the element is still incomplete, so the buffer is kept for
                ' the next chunk.
                If InStr(sText, "</" & sRoot & ">", vbTextCompare) = 0 Then Exit Sub
                ' Cuts right after the closing tag. "</xsp:Event>" is Len(sRoot)+3 = 12
                ' characters, so if it starts at 100 the element ends at 100+9+2 = 111.
                sText = Left(sText, InStr(sText, "</" & sRoot & ">", vbTextCompare) + Len(sRoot) + 2)
                ' Keeps the buffer from the element's last character, its ">"; the next pass's
                ' trim to "<?xml " removes it.
                m_Buffer = Mid(m_Buffer, Len(sText))

                ' Sanity check
                If Len(sText) = 0 Then Exit Sub

                Dim xPacket As dbPacket = Nothing
                If m_Debug > 1 Then Common.DiagnosticsOutput("In", sText, "", "")
                xPacket = UCClient.UCDatabase.StringToPacket(sText)
                If xPacket IsNot Nothing Then
                    If xPacket.Valid() Then
                        ' Keep-alives are answered here, on the session they came on, echoing their
                        ' requestId, instead of being queued. Every other valid packet goes to
                        ' m_Queue, and invalid ones are dropped.
                        If UCase(xPacket.Name) = "XSP:KEEPALIVE" Then
                            Call GetActiveSession(iSession).Send("<?xml version=""1.0""?><xsp:keepaliveResponse xmlns:xsp=""http://schema.broadsoft.com/XspXMLInterface"" version=""17.0""><requestId>" & xPacket.Value("requestId") & "</requestId></xsp:keepaliveResponse>")
                        Else
                            Call m_Queue.EnqueuePacket(xPacket)
                        End If
                    End If
                End If
            Next
        End SyncLock

        Exit Sub
vbErrorHandler:
        Call Common.DealError(Err.Description & "  @  m_Session_AsyncText")
        Resume Next
    End Sub

    ''' <summary>
    ''' Strips the "xsp:" prefix from the packet name and always passes session 1 to ProcessEvent,
    ''' whichever session the packet came from.
    ''' </summary>
    Private Sub m_Queue_NextEvent(pEvent As dbPacket) Handles m_Queue.NextEvent
        On Error GoTo vbErrorHandler

        Call ProcessEvent(1, Replace(pEvent.Name, "xsp:", ""), pEvent)

        Exit Sub
vbErrorHandler:
        Call Common.DealError(Err.Description & " @ GetPassword")
        Resume Next
    End Sub

    Private Sub m_Session_AsyncEvent(iSession As Integer, sEventCategory As String, sEvent As String, xPacket As dbPacket)
        On Error GoTo vbErrorHandler

        ' Static, so a disconnect is remembered until the next CONNECTED, which then posts
        ' "Reconnected".
        Static _reconnecting As Boolean = False

        Select Case sEvent

            Case "CONNECTED"

                If _reconnecting Then
                    Call PostEquipmentError("Reconnected")
                End If

                _reconnecting = False
                ' Pauses 500 ms, then asks for an event channel on the session that connected,
                ' tagged "$CHANNEL-1" or "$CHANNEL-2". The empty device is harmless because the
                ' channel URI has no {User}.
                Call Threading.Thread.Sleep(500)
                Call SendCommand("AddChannelRequest", "$CHANNEL-" & iSession, "", "POST", "/" & m_XsiEvents & "/v2.0/channel", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><Channel xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi""><channelSetId>" & m_ChannelSetId & "</channelSetId><priority>1</priority><weight>100</weight><expires>660</expires></Channel></payload>", iSession)

            Case "CONNECTIONFAILED"
                Dim iAnySession As Integer = 0
                ' A failure is ignored while GetActiveSession still returns a session; teardown
                ' runs only when none is left.
                If GetActiveSession(iAnySession) IsNot Nothing Then Exit Sub
                Call PostEquipmentError("Connection failed: " & xPacket.Value("Description"))
                Call PostEquipmentInformation("Connection failed: " & xPacket.Value("Description"))
                ' Jumps into the DISCONNECTED teardown so that both cases share it.
                GoTo ProcessDisconnected

            Case "DISCONNECTED"
                Dim iAnySession As Integer = 0
                If GetActiveSession(iAnySession) IsNot Nothing Then Exit Sub
                Call PostEquipmentError("Connection lost, reconnecting...")
                Call PostEquipmentInformation("Connection lost")

ProcessDisconnected:
                Call PostEquipmentState("DISCONNECTED")
                _reconnecting = True

                ' Both sessions are closed and every channel id, session id and the subscription
                ' list are cleared, so the next CONNECTED starts from empty state; m_mrLocal is
                ' reset as well.
                If m_Session1 IsNot Nothing Then Call m_Session1.Close()
                If m_Session2 IsNot Nothing Then Call m_Session2.Close()
                m_ChannelId1 = ""
                m_ChannelId2 = ""
                m_SessionId1 = ""
                m_SessionId2 = ""
                m_Subscriptions = ""

                Call m_mrLocal.Reset()

        End Select
        Exit Sub
vbErrorHandler:
        Call Common.DealError(Err.Description & " @ m_Session_AsyncEvent")
        Resume Next
    End Sub
#End Region
End Class
