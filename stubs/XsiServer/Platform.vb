' Stands in for the phone platform (which can't be had): its users, services, calls, channels and
' subscriptions, kept in memory from users.xml, and the answers and events of its XSI interface.
Imports System.Collections.Generic
Imports System.Security
Imports System.Text

''' <summary>
''' Answers each XSI request from the XML document loaded at start and keeps every change in memory
''' only, with all work done under one lock. Events that a request causes are queued and sent only
''' after that request's response has gone out. The expires value of a channel or subscription is
''' only echoed back, and nothing here ends either one when that time passes, whereas the real XSI
''' interface drops a channel or subscription that is not refreshed before it expires.
''' </summary>
Public Class Platform
    Public Const XspNs As String = "http://schema.broadsoft.com/XspXMLInterface"
    Public Const XsiNs As String = "http://schema.broadsoft.com/xsi"
    Private Const PageSize As Integer = 50

    Private ReadOnly m_Data As New XmlDocument
    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Channels As New List(Of Channel)
    Private ReadOnly m_Subscriptions As New List(Of Subscription)
    Private ReadOnly m_Calls As New List(Of CallHalf)
    Private ReadOnly m_NextIds As New Dictionary(Of String, Integer)
    ' Events wait here until the answer to the request that caused them has been sent.
    Private ReadOnly m_Pending As New List(Of KeyValuePair(Of XsiConnection, String))

    ''' <summary>Each request received, as "METHOD uri".</summary>
    Public ReadOnly Requests As New List(Of String)

    Private Class Channel
        Public Connection As XsiConnection
        Public Id, SetId, RequestId As String
    End Class

    Private Class Subscription
        Public Id, UserId, EventPackage, SetId, AppId As String
    End Class

    Private Class CallHalf
        Public Id, TrackingId, Personality, State As String
        Public User As XmlElement
        Public Other As CallHalf
        Public Answered, Recording As Boolean
        Public Digits As String = ""
    End Class

    Public Sub New(sDataFile As String)
        m_Data.Load(sDataFile)
    End Sub

    Private ReadOnly Property Root As XmlElement
        Get
            Return m_Data.DocumentElement
        End Get
    End Property

    Private ReadOnly Property SystemLogin As XmlElement
        Get
            Return DirectCast(Root.SelectSingleNode("System"), XmlElement)
        End Get
    End Property

    ' Each kind of id counts from 1: callhalf-1, channel-1, keepalive-1...
    Private Function NewId(sPrefix As String) As String
        m_NextIds(sPrefix) = If(m_NextIds.ContainsKey(sPrefix), m_NextIds(sPrefix), 0) + 1
        Return sPrefix & m_NextIds(sPrefix)
    End Function

#Region "Users"
    Private Function Users() As List(Of XmlElement)
        Dim lUsers As New List(Of XmlElement)
        For Each xUser As XmlElement In Root.SelectNodes("User")
            lUsers.Add(xUser)
        Next
        Return lUsers
    End Function

    Private Function FindUser(sUserId As String) As XmlElement
        For Each xUser As XmlElement In Users()
            If String.Equals(xUser.GetAttribute("userId"), sUserId, StringComparison.OrdinalIgnoreCase) Then Return xUser
        Next
        Return Nothing
    End Function

    ''' <summary>The user an address names: its extension, number, mobile or userId.</summary>
    Private Function FindByAddress(sAddress As String) As XmlElement
        sAddress = Replace(sAddress, "tel:", "")
        For Each xUser As XmlElement In Users()
            For Each sField As String In {"extension", "number", "userId"}
                If Len(sAddress) > 0 AndAlso String.Equals(xUser.GetAttribute(sField), sAddress, StringComparison.OrdinalIgnoreCase) Then Return xUser
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function HasService(xUser As XmlElement, sService As String) As Boolean
        For Each xService As XmlElement In xUser.SelectNodes("Service")
            If xService.InnerText.StartsWith(sService, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Shared Function FullName(xUser As XmlElement) As String
        Return Trim(xUser.GetAttribute("firstName") & " " & xUser.GetAttribute("lastName"))
    End Function

    ''' <summary>True when "user:password" names the system login or a user.</summary>
    Public Function Authorized(sUser As String, sPassword As String) As Boolean
        If SystemLogin IsNot Nothing AndAlso SystemLogin.GetAttribute("userId") = sUser AndAlso SystemLogin.GetAttribute("password") = sPassword Then Return True
        Dim xUser As XmlElement = FindUser(sUser)
        Return xUser IsNot Nothing AndAlso xUser.GetAttribute("password") = sPassword
    End Function
#End Region

#Region "XSI requests"
    ''' <summary>Answers one xsp:request document received on the connection, then sends the events it caused.</summary>
    Public Sub HandleRequest(xConnection As XsiConnection, xRequest As XmlElement)
        Dim sResponse As String
        SyncLock m_Lock
            sResponse = Answer(xConnection, xRequest)
            xConnection.Send(sResponse)
            SendPending()
        End SyncLock
    End Sub

    Private Sub SendPending()
        For Each kEvent As KeyValuePair(Of XsiConnection, String) In m_Pending
            kEvent.Key.Send(kEvent.Value)
        Next
        m_Pending.Clear()
    End Sub

    Private Function Answer(xConnection As XsiConnection, xRequest As XmlElement) As String
        Dim sRequestId As String = Child(xRequest, "requestId")
        Dim xCommand As XmlElement = FirstElement(DirectCast(xRequest.SelectSingleNode("*[local-name()='payload']"), XmlElement))
        If xCommand Is Nothing Then Return Response(sRequestId, 400, "Bad Request", xConnection.SessionId, ErrorInfo("No command"))
        Dim sUri As String = Child(xCommand, "uri")
        Dim sMethod As String = UCase(Child(xCommand, "method"))
        Dim xBody As XmlElement = FirstElement(DirectCast(xCommand.SelectSingleNode("*[local-name()='payload']"), XmlElement))
        SyncLock Requests
            Requests.Add(sMethod & " " & sUri)
        End SyncLock

        Dim sLogin As String = ""
        Try
            sLogin = Encoding.UTF8.GetString(Convert.FromBase64String(Child(xRequest, "credentials")))
        Catch ex As FormatException
        End Try
        If Not Authorized(Left(sLogin, InStr(sLogin & ":", ":") - 1), Mid(sLogin, InStr(sLogin & ":", ":") + 1)) Then
            Return Response(sRequestId, 401, "Unauthorized", xConnection.SessionId, ErrorInfo("Invalid credentials"))
        End If

        Dim iCode As Integer = 200
        Dim sPayload As String = Route(xConnection, sRequestId, sMethod, sUri, xBody, iCode)
        Return Response(sRequestId, iCode, ReasonOf(iCode), xConnection.SessionId, sPayload)
    End Function

    ''' <summary>Answers an HTTP GET as the XSI-CTI request of the same uri.</summary>
    Public Function HandleHttp(sUri As String, ByRef iCode As Integer) As String
        SyncLock m_Lock
            HandleHttp = Route(Nothing, "", "GET", Uri.UnescapeDataString(sUri), Nothing, iCode)
            SendPending()
        End SyncLock
    End Function

    Private Function Route(xConnection As XsiConnection, sRequestId As String, sMethod As String, sUri As String, xBody As XmlElement, ByRef iCode As Integer) As String
        Dim sQuery As String = Mid(sUri, InStr(sUri & "?", "?") + 1)
        Dim aPath As String() = Left(sUri, InStr(sUri & "?", "?") - 1).Trim("/"c).Split("/"c)
        If aPath.Length < 3 Then iCode = 404 : Return ErrorInfo("Unknown resource")
        Dim sRest As String = LCase(String.Join("/", aPath, Math.Min(4, aPath.Length), Math.Max(0, aPath.Length - 4)))

        Select Case LCase(aPath(2))
            Case "channel"
                If sMethod = "POST" Then
                    Dim cChannel As New Channel With {.Connection = xConnection, .Id = NewId("channel-"), .SetId = Child(xBody, "channelSetId"), .RequestId = sRequestId}
                    m_Channels.Add(cChannel)
                    Return "<Channel xmlns=""" & XsiNs & """><channelId>" & cChannel.Id & "</channelId><expires>" & Child(xBody, "expires") & "</expires></Channel>"
                End If
                ' Any other method on an existing channel, such as a refresh or a DELETE, changes
                ' nothing here and its body is ignored: the channel stays until TerminateChannels,
                ' unlike the real interface, where a DELETE ends the channel and a PUT sets a new
                ' expiry.
                If m_Channels.Exists(Function(c) c.Id = aPath(aPath.Length - 1)) Then Return ""
                iCode = 404 : Return ErrorInfo("Channel not found")
            Case "subscription"
                ' Any method on an existing subscription only answers with success: the
                ' subscription is never removed or renewed here, unlike the real interface, where
                ' a DELETE ends it.
                If m_Subscriptions.Exists(Function(s) s.Id = aPath(aPath.Length - 1)) Then Return ""
                iCode = 404 : Return ErrorInfo("Subscription not found")
            Case "callcenter"
                Return CallCenterDnis(Uri.UnescapeDataString(aPath(3)), iCode)
            Case "user"
        End Select

        Dim sUserId As String = If(aPath.Length > 3, Uri.UnescapeDataString(aPath(3)), "")
        Dim xUser As XmlElement = FindUser(sUserId)
        Dim bSystem As Boolean = xUser Is Nothing AndAlso SystemLogin IsNot Nothing AndAlso sUserId = SystemLogin.GetAttribute("userId")
        If xUser Is Nothing AndAlso Not (bSystem AndAlso (sRest = "profile" OrElse sRest.StartsWith("directories/"))) Then
            iCode = 404 : Return ErrorInfo("User not found: " & sUserId)
        End If

        If InStr(aPath(0), "events", CompareMethod.Text) > 0 Then Return Subscribe(xUser, xBody, iCode)
        If sRest = "profile" Then Return Profile(If(xUser, SystemLogin), bSystem)
        If sRest.StartsWith("directories/") Then Return Directory(xUser, LCase(aPath(5)), sMethod, sQuery, aPath, xBody, iCode)
        If sRest = "services" Then Return Services(xUser)
        If sRest.StartsWith("services/") Then Return SetService(xUser, Mid(sRest, 10), xBody, iCode)
        If sRest.StartsWith("calls/") Then Return CallCommand(xUser, aPath, sMethod, sQuery, xBody, iCode)
        iCode = 404
        Return ErrorInfo("Unknown resource")
    End Function

    Private Function Subscribe(xUser As XmlElement, xBody As XmlElement, ByRef iCode As Integer) As String
        Dim sEvent As String = Child(xBody, "event")
        If sEvent = "Call Center Queue" Then iCode = 400 : Return ErrorInfo("User is not a call center")
        Dim sSubscription As New Subscription With {.Id = Guid.NewGuid.ToString, .UserId = xUser.GetAttribute("userId"), .EventPackage = sEvent, .SetId = Child(xBody, "channelSetId"), .AppId = Child(xBody, "applicationId")}
        m_Subscriptions.Add(sSubscription)
        Return "<Subscription xmlns=""" & XsiNs & """><subscriptionId>" & sSubscription.Id & "</subscriptionId><expires>" & Child(xBody, "expires") & "</expires></Subscription>"
    End Function
#End Region

#Region "Directories and profile"
    Private Function Profile(xUser As XmlElement, bSystem As Boolean) As String
        Dim sDetails As String = X("userId", xUser.GetAttribute("userId")) & X("groupId", Root.GetAttribute("groupId")) &
            "<serviceProvider isEnterprise=""" & LCase(Root.GetAttribute("isEnterprise")) & """>" & Esc(Root.GetAttribute("serviceProvider")) & "</serviceProvider>"
        If Not bSystem Then sDetails &= X("firstName", xUser.GetAttribute("firstName")) & X("lastName", xUser.GetAttribute("lastName")) & X("number", xUser.GetAttribute("number")) & X("extension", xUser.GetAttribute("extension"))
        Return "<Profile xmlns=""" & XsiNs & """><details>" & sDetails & "</details><additionalDetails>" & X("mobile", xUser.GetAttribute("mobile")) & X("emailAddress", xUser.GetAttribute("email")) & X("department", xUser.GetAttribute("department")) &
            "</additionalDetails>" & X("countryCode", Root.GetAttribute("countryCode")) & "</Profile>"
    End Function

    ''' <summary>One page of a directory: start from 1, results rows at most.</summary>
    Private Function Directory(xUser As XmlElement, sKind As String, sMethod As String, sQuery As String, aPath As String(), xBody As XmlElement, ByRef iCode As Integer) As String
        Dim iStart As Integer = Math.Max(1, CInt(Val(QueryValue(sQuery, "start", "1"))))
        Dim iRows As Integer = CInt(Val(QueryValue(sQuery, "results", CStr(PageSize))))
        Dim lEntries As New List(Of String)
        Dim sName As String, sList As String = ""
        Select Case sKind
            Case "group", "enterprise"
                sName = If(sKind = "group", "Group", "Enterprise")
                sList = sKind & "Directory"
                ' Every user in the file is listed whatever search parameters the query holds, and
                ' the enterprise directory gives the same users as the group one, whereas the real
                ' directories filter their entries by such parameters.
                For Each xEntry As XmlElement In Users()
                    lEntries.Add("<directoryDetails>" & X("userId", xEntry.GetAttribute("userId")) & X("firstName", xEntry.GetAttribute("firstName")) & X("lastName", xEntry.GetAttribute("lastName")) &
                        X("groupId", Root.GetAttribute("groupId")) & X("number", xEntry.GetAttribute("number")) & X("extension", xEntry.GetAttribute("extension")) &
                        "<additionalDetails>" & X("mobile", xEntry.GetAttribute("mobile")) & X("emailAddress", xEntry.GetAttribute("email")) & X("department", xEntry.GetAttribute("department")) & "</additionalDetails></directoryDetails>")
                Next
            Case "groupcommon", "enterprisecommon"
                sName = If(sKind = "groupcommon", "GroupCommon", "EnterpriseCommon")
                For Each xEntry As XmlElement In Root.SelectNodes("Common")
                    lEntries.Add("<commonPhoneEntry>" & X("name", xEntry.GetAttribute("name")) & X("number", xEntry.GetAttribute("number")) & "</commonPhoneEntry>")
                Next
            Case "personal"
                If xUser Is Nothing Then iCode = 404 : Return ErrorInfo("User not found")
                If sMethod = "POST" Then Return AddPersonal(xUser, xBody, iCode)
                If sMethod = "DELETE" Then Return DeletePersonal(xUser, Uri.UnescapeDataString(aPath(aPath.Length - 1)), iCode)
                sName = "Personal"
                For Each xEntry As XmlElement In xUser.SelectNodes("Personal")
                    lEntries.Add("<entry>" & X("name", xEntry.GetAttribute("name")) & X("number", xEntry.GetAttribute("number")) & "</entry>")
                Next
            Case "callcenters"
                sName = "CallCenters"
                For Each xCenter As XmlElement In Root.SelectNodes("CallCenter")
                    If xUser Is Nothing OrElse InStr("," & xCenter.GetAttribute("agents") & ",", "," & xUser.GetAttribute("userId") & ",", CompareMethod.Text) = 0 Then Continue For
                    lEntries.Add("<callCenter>" & X("serviceUserId", xCenter.GetAttribute("serviceUserId")) & X("phoneNumber", xCenter.GetAttribute("number")) & X("available", "true") & "</callCenter>")
                Next
                Return "<CallCenters xmlns=""" & XsiNs & """>" & String.Join("", lEntries) & "</CallCenters>"
            Case "calllogs", "enhancedcalllogs"
                If xUser Is Nothing Then iCode = 404 : Return ErrorInfo("User not found")
                Dim sbLogs As New StringBuilder("<CallLogs xmlns=""" & XsiNs & """>")
                For Each sKindOfLog As String In {"placed", "received", "missed"}
                    sbLogs.Append("<" & sKindOfLog & ">")
                    For Each xLog As XmlElement In xUser.SelectNodes("Log[@kind='" & sKindOfLog & "']")
                        sbLogs.Append("<callLogsEntry>" & X("countryCode", Root.GetAttribute("countryCode")) & X("phoneNumber", xLog.GetAttribute("number")) & X("name", xLog.GetAttribute("name")) & X("time", xLog.GetAttribute("time")) & "</callLogsEntry>")
                    Next
                    sbLogs.Append("</" & sKindOfLog & ">")
                Next
                Return sbLogs.Append("</CallLogs>").ToString
            Case Else
                iCode = 404 : Return ErrorInfo("Unknown directory")
        End Select

        Dim lPage As List(Of String) = lEntries.GetRange(Math.Min(iStart - 1, lEntries.Count), Math.Max(0, Math.Min(iRows, lEntries.Count - iStart + 1)))
        Dim sEntries As String = String.Join("", lPage)
        If Len(sList) > 0 Then sEntries = "<" & sList & ">" & sEntries & "</" & sList & ">"
        Return "<" & sName & " xmlns=""" & XsiNs & """>" & X("startIndex", CStr(iStart)) & X("numberOfRecords", CStr(lPage.Count)) & X("totalAvailableRecords", CStr(lEntries.Count)) & sEntries & "</" & sName & ">"
    End Function

    Private Function AddPersonal(xUser As XmlElement, xBody As XmlElement, ByRef iCode As Integer) As String
        Dim sName As String = Child(xBody, "name")
        Dim sNumber As String = Child(xBody, "number")
        If Len(sName) = 0 OrElse Len(sNumber) = 0 Then iCode = 400 : Return ErrorInfo("Name and number are required")
        If xUser.SelectSingleNode("Personal[@name=" & XPathText(sName) & "]") IsNot Nothing Then iCode = 409 : Return ErrorInfo("An entry named " & sName & " exists")
        Dim xEntry As XmlElement = m_Data.CreateElement("Personal")
        xEntry.SetAttribute("name", sName)
        xEntry.SetAttribute("number", sNumber)
        xUser.AppendChild(xEntry)
        iCode = 201
        Return ""
    End Function

    Private Function DeletePersonal(xUser As XmlElement, sName As String, ByRef iCode As Integer) As String
        Dim xEntry As XmlNode = xUser.SelectSingleNode("Personal[@name=" & XPathText(sName) & "]")
        If xEntry Is Nothing Then iCode = 404 : Return ErrorInfo("No entry named " & sName)
        xUser.RemoveChild(xEntry)
        Return ""
    End Function

    Private Function CallCenterDnis(sCenter As String, ByRef iCode As Integer) As String
        Dim xCenter As XmlElement = DirectCast(Root.SelectSingleNode("CallCenter[@serviceUserId=" & XPathText(sCenter) & "]"), XmlElement)
        If xCenter Is Nothing Then iCode = 404 : Return ErrorInfo("Call center not found")
        Dim sbList As New StringBuilder("<dnisInfo>" & X("name", xCenter.GetAttribute("name") & " (Primary)") & X("phoneNumber", xCenter.GetAttribute("number")) & "</dnisInfo>")
        For Each xDnis As XmlElement In xCenter.SelectNodes("Dnis")
            sbList.Append("<dnisInfo>" & X("name", xDnis.GetAttribute("name")) & X("phoneNumber", xDnis.GetAttribute("number")) & "</dnisInfo>")
        Next
        Return "<ACDDNIS xmlns=""" & XsiNs & """><dnisInfoList>" & sbList.ToString & "</dnisInfoList></ACDDNIS>"
    End Function
#End Region

#Region "Services"
    Private Function Services(xUser As XmlElement) As String
        Dim sbList As New StringBuilder("<Services xmlns=""" & XsiNs & """>")
        For Each xService As XmlElement In xUser.SelectNodes("Service")
            sbList.Append("<service>" & X("name", xService.InnerText) & "</service>")
        Next
        Return sbList.Append("</Services>").ToString
    End Function

    ''' <summary>Stores a service's new state and tells the user's subscribers.</summary>
    Private Function SetService(xUser As XmlElement, sService As String, xBody As XmlElement, ByRef iCode As Integer) As String
        Dim sActive As String = LCase(Child(xBody, "active"))
        Select Case sService
            Case "donotdisturb"
                If Not HasService(xUser, "Do Not Disturb") Then Exit Select
                xUser.SetAttribute("dnd", sActive)
                SendEvent(xUser, "Do Not Disturb", "DoNotDisturbEvent", X("info", X("active", sActive)))
                Return ""
            Case "callforwardingalways"
                If Not HasService(xUser, "Call Forwarding Always") Then Exit Select
                xUser.SetAttribute("forwardTo", If(sActive = "true", Child(xBody, "forwardToPhoneNumber"), ""))
                SendEvent(xUser, "Call Forwarding Always", "CallForwardingAlwaysEvent", X("info", X("active", sActive) & X("forwardToPhoneNumber", xUser.GetAttribute("forwardTo"))))
                Return ""
            Case "commpilotexpress/profile"
                If Not HasService(xUser, "CommPilot Express") Then Exit Select
                xUser.SetAttribute("profile", If(xBody Is Nothing, "", xBody.InnerText))
                SendEvent(xUser, "CommPilot Express", "CommPilotExpressEvent", X("info", X("profile", xUser.GetAttribute("profile"))))
                Return ""
            Case "callcenter"
                If Not HasService(xUser, "Call Center") Then Exit Select
                If Len(Child(xBody, "makeOutgoingCallsAsCallCenter")) > 0 Then
                    xUser.SetAttribute("outgoingAs", If(Child(xBody, "makeOutgoingCallsAsCallCenter") = "true", Child(xBody, "serviceUserId"), ""))
                End If
                Dim sCode As String = Child(xBody, "AgentUnavailableCode")
                If Len(sCode) > 0 AndAlso Root.SelectSingleNode("UnavailableCode[@code=" & XPathText(sCode) & "]") Is Nothing Then iCode = 400 : Return ErrorInfo("Unknown unavailable code: " & sCode)
                If Len(Child(xBody, "agentACDState")) > 0 Then
                    xUser.SetAttribute("agentState", Child(xBody, "agentACDState"))
                    SendEvent(xUser, "Call Center Agent", "AgentStateEvent", X("agentStateInfo", X("state", Child(xBody, "agentACDState"))))
                End If
                Return ""
            Case Else
                iCode = 404 : Return ErrorInfo("Unknown service")
        End Select
        iCode = 400
        Return ErrorInfo("Service not assigned")
    End Function
#End Region

#Region "Calls"
    Private Function CallCommand(xUser As XmlElement, aPath As String(), sMethod As String, sQuery As String, xBody As XmlElement, ByRef iCode As Integer) As String
        Dim sCall As String = If(aPath.Length > 5, Uri.UnescapeDataString(aPath(5)), "")
        Dim sAction As String = If(aPath.Length > 6, LCase(aPath(6)), "")
        Dim sAddress As String = QueryValue(sQuery, "address", "")

        Select Case LCase(sCall)
            Case "new"
                Dim xTarget As XmlElement = FindByAddress(sAddress)
                If xTarget Is Nothing Then iCode = 400 : Return ErrorInfo("Destination not found: " & sAddress)
                Dim hCaller As CallHalf = NewHalf(xUser, "Originator", "Alerting")
                Link(hCaller, NewHalf(xTarget, "Terminator", "Alerting"))
                SendCallEvent(hCaller, "CallOriginatedEvent")
                SendCallEvent(hCaller.Other, "CallReceivedEvent")
                iCode = 201
                Return CallStartInfo(hCaller)
            Case "directedcallpickup"
                Dim xTarget As XmlElement = FindByAddress(sAddress)
                Dim hRinging As CallHalf = m_Calls.Find(Function(h) h.User Is xTarget AndAlso h.State = "Alerting" AndAlso h.Personality = "Terminator")
                If hRinging Is Nothing Then iCode = 400 : Return ErrorInfo("No call to pick up at " & sAddress)
                Dim hPicker As CallHalf = NewHalf(xUser, "Terminator", "Active")
                Dim hCaller As CallHalf = hRinging.Other
                Release(hRinging, False)
                Link(hCaller, hPicker)
                hPicker.Answered = True
                hCaller.State = "Active"
                SendCallEvent(hPicker, "CallAnsweredEvent")
                SendCallEvent(hCaller, "CallAnsweredEvent")
                iCode = 201
                Return CallStartInfo(hPicker)
            Case "conference"
                Dim lHalves As New List(Of CallHalf)
                If xBody IsNot Nothing Then
                    For Each xId As XmlNode In xBody.SelectNodes(".//*[local-name()='callId']")
                        Dim hMember As CallHalf = FindCall(xUser, xId.InnerText)
                        If hMember IsNot Nothing Then lHalves.Add(hMember)
                    Next
                End If
                If lHalves.Count < 2 Then iCode = 400 : Return ErrorInfo("A conference needs two calls")
                Dim sbList As New StringBuilder
                For Each hMember As CallHalf In lHalves
                    hMember.State = "Active"
                    sbList.Append(X("conferenceParticipant", X("callId", hMember.Id)))
                Next
                SendEvent(xUser, "Advanced Call", "ConferenceStartedEvent", X("conference", X("state", "Active") & X("conferenceParticipantList", sbList.ToString)))
                Return ""
        End Select

        Dim hCall As CallHalf = FindCall(xUser, sCall)
        If hCall Is Nothing Then iCode = 400 : Return ErrorInfo("Call not found: " & sCall, "101002")

        Select Case If(sMethod = "DELETE", "release", sAction)
            Case "release"
                Release(hCall, True)
            Case "talk"
                If hCall.State = "Alerting" AndAlso hCall.Personality = "Terminator" Then
                    hCall.Answered = True
                    hCall.State = "Active"
                    hCall.Other.State = "Active"
                    SendCallEvent(hCall, "CallAnsweredEvent")
                    SendCallEvent(hCall.Other, "CallAnsweredEvent")
                ElseIf hCall.State = "Held" Then
                    hCall.State = "Active"
                    SendCallEvent(hCall, "CallRetrievedEvent")
                End If
            Case "hold"
                If hCall.State <> "Active" Then iCode = 400 : Return ErrorInfo("The call is not active")
                hCall.State = "Held"
                SendCallEvent(hCall, "CallHeldEvent")
            Case "blindtransfer", "vmtransfer"
                Dim xTarget As XmlElement = If(Len(sAddress) = 0 AndAlso sAction = "vmtransfer", xUser, FindByAddress(sAddress))
                If xTarget Is Nothing OrElse hCall.Other Is Nothing Then iCode = 400 : Return ErrorInfo("Destination not found: " & sAddress)
                Dim hRemote As CallHalf = hCall.Other
                Release(hCall, False)
                If sAction = "vmtransfer" Then
                    ' The caller leaves a message in the target's voice mail.
                    Release(hRemote, False)
                    xTarget.SetAttribute("newMessages", CStr(Val(xTarget.GetAttribute("newMessages")) + 1))
                    SendEvent(xTarget, "Voice Mail Message Summary", "VoiceMailMessageSummaryEvent", X("messageSummary", X("newMessages", xTarget.GetAttribute("newMessages"))))
                Else
                    Link(hRemote, NewHalf(xTarget, "Terminator", "Alerting"))
                    SendCallEvent(hRemote, "CallTransferredEvent")
                    SendCallEvent(hRemote.Other, "CallReceivedEvent")
                End If
            Case "consulttransfer"
                Dim hConsult As CallHalf = FindCall(xUser, If(aPath.Length > 7, Uri.UnescapeDataString(aPath(7)), ""))
                If hConsult Is Nothing OrElse hCall.Other Is Nothing OrElse hConsult.Other Is Nothing Then iCode = 400 : Return ErrorInfo("Call not found", "101002")
                Dim hFirst As CallHalf = hCall.Other, hSecond As CallHalf = hConsult.Other
                Release(hCall, False)
                Release(hConsult, False)
                Link(hFirst, hSecond)
                hFirst.State = "Active" : hSecond.State = "Active"
                SendCallEvent(hFirst, "CallTransferredEvent")
                SendCallEvent(hSecond, "CallTransferredEvent")
            Case "transmitdtmf"
                hCall.Digits &= QueryValue(sQuery, "playdtmf", "")
            Case "pauserecording", "resumerecording"
                hCall.Recording = (sAction = "resumerecording")
            Case Else
                iCode = 404 : Return ErrorInfo("Unknown call action")
        End Select
        Return ""
    End Function

    Private Function NewHalf(xUser As XmlElement, sPersonality As String, sState As String) As CallHalf
        Dim hCall As New CallHalf With {.Id = NewId("callhalf-"), .User = xUser, .Personality = sPersonality, .State = sState}
        m_Calls.Add(hCall)
        Return hCall
    End Function

    Private Shared Sub Link(hFirst As CallHalf, hSecond As CallHalf)
        hFirst.Other = hSecond
        hSecond.Other = hFirst
        If hFirst.TrackingId Is Nothing Then hFirst.TrackingId = Guid.NewGuid.ToString
        hSecond.TrackingId = hFirst.TrackingId
    End Sub

    Private Function FindCall(xUser As XmlElement, sId As String) As CallHalf
        Return m_Calls.Find(Function(h) h.User Is xUser AndAlso h.Id = sId)
    End Function

    ''' <summary>Ends a half, and its other half too when bBoth, logging each in its user's call logs.</summary>
    Private Sub Release(hCall As CallHalf, bBoth As Boolean)
        If Not m_Calls.Remove(hCall) Then Exit Sub
        Dim xLog As XmlElement = m_Data.CreateElement("Log")
        xLog.SetAttribute("kind", If(hCall.Personality = "Originator", "placed", If(hCall.Answered, "received", "missed")))
        If hCall.Other IsNot Nothing Then
            xLog.SetAttribute("name", FullName(hCall.Other.User))
            xLog.SetAttribute("number", hCall.Other.User.GetAttribute("extension"))
        End If
        xLog.SetAttribute("time", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz"))
        hCall.User.AppendChild(xLog)
        hCall.State = "Released"
        SendCallEvent(hCall, "CallReleasedEvent")
        If bBoth AndAlso hCall.Other IsNot Nothing Then Release(hCall.Other, False)
    End Sub

    Private Shared Function CallStartInfo(hCall As CallHalf) As String
        Return "<CallStartInfo xmlns=""" & XsiNs & """>" & X("callId", hCall.Id) & X("externalTrackingId", hCall.TrackingId) & "</CallStartInfo>"
    End Function

    Private Sub SendCallEvent(hCall As CallHalf, sType As String)
        Dim sRemote As String = ""
        If hCall.Other IsNot Nothing Then
            sRemote = X("remoteParty", X("name", FullName(hCall.Other.User)) & X("address", "tel:" & hCall.Other.User.GetAttribute("extension")) & X("userId", hCall.Other.User.GetAttribute("userId")) & X("callType", "Group"))
        End If
        SendEvent(hCall.User, "Advanced Call", sType, X("call", X("callId", hCall.Id) & X("extTrackingId", hCall.TrackingId) & X("personality", hCall.Personality) & X("state", hCall.State) & sRemote & X("appearance", "1")))
    End Sub
#End Region

#Region "Events and channels"
    ''' <summary>Sends an event to every channel whose set subscribed to the user's package.</summary>
    Private Sub SendEvent(xUser As XmlElement, sPackage As String, sType As String, sData As String)
        Dim sUserId As String = xUser.GetAttribute("userId")
        For Each sSubscription As Subscription In m_Subscriptions
            If sSubscription.UserId <> sUserId OrElse Not String.Equals(sSubscription.EventPackage, sPackage, StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each cChannel As Channel In m_Channels.FindAll(Function(c) c.SetId = sSubscription.SetId)
                m_Pending.Add(New KeyValuePair(Of XsiConnection, String)(cChannel.Connection, EventDocument(cChannel, "SubscriptionEvent", X("xsi:userId", sUserId) & X("xsi:externalApplicationId", sSubscription.AppId) & X("xsi:subscriptionId", sSubscription.Id) &
                    X("xsi:channelId", cChannel.Id) & X("xsi:targetId", sUserId) & "<xsi:eventData xsi1:type=""xsi:" & sType & """>" & sData & "</xsi:eventData>")))
            Next
        Next
    End Sub

    Private Function EventDocument(cChannel As Channel, sType As String, sContent As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><xsp:event xmlns:xsp=""" & XspNs & """>" & "<requestId>" & Esc(cChannel.RequestId) & "</requestId>" &
            "<xsp:payload><xsi:Event xmlns:xsi=""" & XsiNs & """ xmlns:xsi1=""http://www.w3.org/2001/XMLSchema-instance"" xsi1:type=""xsi:" & sType & """>" &
            X("xsi:eventID", Guid.NewGuid.ToString) & X("xsi:sequenceNumber", NewId("")) & sContent & "</xsi:Event></xsp:payload></xsp:event>"
    End Function

    ''' <summary>Ends every channel of the connection, or all of them: each gets its ChannelTerminatedEvent.</summary>
    Public Sub TerminateChannels(Optional xConnection As XsiConnection = Nothing)
        SyncLock m_Lock
            For Each cChannel As Channel In m_Channels.FindAll(Function(c) xConnection Is Nothing OrElse c.Connection Is xConnection)
                If xConnection Is Nothing Then cChannel.Connection.Send(EventDocument(cChannel, "ChannelTerminatedEvent", X("xsi:channelId", cChannel.Id)))
                m_Channels.Remove(cChannel)
            Next
        End SyncLock
    End Sub

    ''' <summary>Sends a keep-alive on every connection that holds a channel.</summary>
    Public Sub SendKeepAlives()
        SyncLock m_Lock
            For Each cChannel As Channel In m_Channels
                cChannel.Connection.Send("<?xml version=""1.0"" encoding=""UTF-8""?><xsp:keepalive xmlns:xsp=""" & XspNs & """><requestId>" & NewId("keepalive-") & "</requestId></xsp:keepalive>")
            Next
        End SyncLock
    End Sub
#End Region

#Region "Documents"
    Public Shared Function Response(sRequestId As String, iCode As Integer, sReason As String, sSessionId As String, sPayload As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><xsp:response xmlns:xsp=""" & XspNs & """><requestId>" & Esc(sRequestId) & "</requestId><statusCode>" & iCode & "</statusCode><reason>" & sReason & "</reason>" &
            "<sessionId>" & sSessionId & "</sessionId><xsp:payload>" & sPayload & "</xsp:payload></xsp:response>"
    End Function

    Public Shared Function ReasonOf(iCode As Integer) As String
        Select Case iCode
            Case 200 : Return "OK"
            Case 201 : Return "Created"
            Case 401 : Return "Unauthorized"
            Case 404 : Return "Not Found"
            Case 409 : Return "Conflict"
            Case Else : Return "Bad Request"
        End Select
    End Function

    Private Shared Function ErrorInfo(sSummary As String, Optional sErrorCode As String = "") As String
        Return "<ErrorInfo xmlns=""" & XsiNs & """>" & X("summary", sSummary) & X("summaryEnglish", sSummary) & X("errorCode", sErrorCode) & "</ErrorInfo>"
    End Function

    ' An element holding text, or the elements given.
    Private Shared Function X(sName As String, sText As String) As String
        Return "<" & sName & ">" & If(sText.StartsWith("<"), sText, Esc(sText)) & "</" & sName & ">"
    End Function

    Private Shared Function Esc(sText As String) As String
        Return SecurityElement.Escape(If(sText, ""))
    End Function

    Private Shared Function XPathText(sText As String) As String
        Return If(InStr(sText, "'") > 0, """" & sText & """", "'" & sText & "'")
    End Function

    Public Shared Function Child(xParent As XmlElement, sName As String) As String
        If xParent Is Nothing Then Return ""
        Dim xNode As XmlNode = xParent.SelectSingleNode(".//*[local-name()='" & sName & "']")
        Return If(xNode Is Nothing, "", xNode.InnerText)
    End Function

    Private Shared Function FirstElement(xParent As XmlElement) As XmlElement
        If xParent Is Nothing Then Return Nothing
        For Each xNode As XmlNode In xParent.ChildNodes
            If TypeOf xNode Is XmlElement Then Return DirectCast(xNode, XmlElement)
        Next
        Return Nothing
    End Function

    Public Shared Function QueryValue(sQuery As String, sKey As String, sDefault As String) As String
        For Each sPair As String In sQuery.Split("&"c)
            If String.Equals(Left(sPair, InStr(sPair & "=", "=") - 1), sKey, StringComparison.OrdinalIgnoreCase) Then Return Uri.UnescapeDataString(Mid(sPair, InStr(sPair & "=", "=") + 1))
        Next
        Return sDefault
    End Function
#End Region
End Class
