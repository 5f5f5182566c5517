Imports System.Text
Imports System.Net.Mail
Imports System.Net
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    ''' <summary>
    ''' Requests share one queue with MonitorWaitCheck through MonitorTodo and MonitorWait. A
    ''' request that arrives while one is running is queued and answered PENDING. Otherwise the
    ''' device is resolved, first-party licensing is checked, the device is registered as an entity
    ''' and the event subscriptions are sent. The failure exits below each call Monitor("#Next") to
    ''' start the next queued request. The SUCCESS path leaves MonitorWait set, so a later "#Next"
    ''' call is what releases the queue.
    ''' </summary>
    Public Overloads Function Monitor(ByVal sDevice As String, ByVal sClassType As String, ByVal sUserId As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Monitor

        'Expires max is 9999 seconds (see API reference guide)

        Dim sCommand As String
        Dim sPrefix As String = ""

        On Error GoTo EH

        ' "#Next" pops the first entry from the queue. For "300,X;" this gives device "300" and
        ' class "X", and leaves the queue empty. An entry such as "300;" gives an empty class. An
        ' empty queue gives an empty device, so the lock is cleared and SUCCESS is returned with
        ' nothing sent.
        If sDevice = "#Next" Then
            sDevice = Left(MonitorTodo, InStr(MonitorTodo & ";", ";") - 1)
            MonitorTodo = Mid(MonitorTodo, InStr(MonitorTodo & ";", ";") + 1)
            sClassType = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
            sDevice = Left(sDevice, InStr(sDevice & ",", ",") - 1)
            If Len(sDevice) = 0 Then
                MonitorWait = False
                Return New UCClient.dbResult("SUCCESS")
            End If
        Else
            ' The request is kept in the queue, and a later "#Next" call runs it with its original
            ' device and class.
            If MonitorWait = True Then
                MonitorTodo = MonitorTodo & sDevice & "," & sClassType & ";"
                Return New UCClient.dbResult("PENDING")
            End If
        End If

        ' The flag is set before any blocking wait or network call, so any Monitor call that
        ' arrives meanwhile is queued rather than run at the same time.
        MonitorWait = True

        ' This is only the shared opening of the subscription payload. The event name, expiry,
        ' channel set and application id are appended further down.
        sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">"

        If m_FirstParty = True Then
            If Len(sDevice) = 0 Then
                ' WaitOne returns False when the 90000 ms wait runs out without m_mrLocal being
                ' signalled. The queue is then advanced and NODATA is returned.
                If m_mrLocal.WaitOne(90000) = False Then
                    Monitor("#Next", "", "")
                    Return New UCClient.dbResult("FAILURE", "NODATA")
                End If
                ' The extension comes from the system user, with the profile's extension as
                ' fallback. sPrefix only changes the key of the Advanced Call request, for example
                ' "$SUBSCRIPTION-LOCAL-100" instead of "$SUBSCRIPTION-100".
                sDevice = GetExtFromUser(m_SysUser, False)
                sPrefix = "LOCAL-"
                If Len(sDevice) = 0 Then sDevice = CStr(m_Profile.Value("details\extension"))

                If Len(sDevice) = 0 Then

                    PostEquipmentInformation("Could not monitor, no device: " & m_SysUser)
                    Monitor("#Next", "", "")
                    Return New UCClient.dbResult("FAILURE", "NODATA")

                End If

                ' The license check runs only when at least one first-party license name is
                ' configured, since their concatenation is empty only when all of them are empty.
                If Len(m_FirstPartyLicense1 & m_FirstPartyLicense2 & m_FirstPartyLicenseD & m_FirstPartyLicenseP & m_FirstPartyLicenseO & m_FirstPartyLicenseS) > 0 Then

                    Dim sLicense As String = ""
                    Dim sMode = "XXX"

                    Select Case (m_Licensing)
                        Case "DUBBER"
                            sLicense = "DUBBER"

                        Case "SERVICE"
                            ' Later lines overwrite earlier ones, so when several services are
                            ' enabled the last true one wins. If both the D and O services are
                            ' true, the result is "OPERATOR".
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicenseS)) = True Then sLicense = "SOFTPHONE"
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicenseD)) = True Then sLicense = "DIAL"
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicense1)) = True Then sLicense = "CLIENT"
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicense2)) = True Then sLicense = "CRM"
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicenseP)) = True Then sLicense = "PRESENCE"
                            If Common.IsTrue(m_Services.Value(m_FirstPartyLicenseO)) = True Then
                                sLicense = "OPERATOR"
                            End If

                        Case "SERVICEPACK"
                            sLicense = GetOCILicense("")

                        Case "PAGER"
                            sLicense = UCase(m_Profile.Value("additionalDetails\Pager"))

                        Case "BRANDING", "BROADCLOUD", "SELLELIO"
                            sLicense = m_LicenseRequired

                        Case "SERVICECHECK", "WEBSERVICE", "TELRIREL", "CLOUD"
                            sLicense = CStr(m_Config.Value("LicenseRequired"))

                        Case ""

                            ' Only the fourth character of the registry value is used. A missing
                            ' value, or a character with no case below, leaves sLicense empty.
                            sLicense = Mid(CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\h3file", "", Common.GetGuid(False))), 4, 1)

                            Select Case (sLicense)
                                Case "B"
                                    sLicense = "CRM"
                                Case "D"
                                    sLicense = "DIAL"
                                Case "L"
                                    sLicense = "CLIENT"
                                Case "S"
                                    sLicense = "PRESENCE"
                                Case "U"
                                    sLicense = "OPERATOR"
                                Case Else
                                    sLicense = ""
                            End Select

                    End Select

                    ' A Select Case takes the first case that matches, so the order of these
                    ' comparisons decides the mode when two license names are equal. An unmatched
                    ' service keeps its own text as the mode.
                    Select Case (UCase(sLicense))
                        Case m_FirstPartyLicenseS
                            sMode = "SOFTPHONE"
                        Case m_FirstPartyLicense1
                            sMode = "CLIENT"
                        Case m_FirstPartyLicense2
                            sMode = "CRM"
                        Case m_FirstPartyLicenseD
                            sMode = "DIAL"
                        Case m_FirstPartyLicenseO
                            sMode = "OPERATOR"
                        Case m_FirstPartyLicenseP
                            sMode = "PRESENCE"
                        Case Else
                            sMode = sLicense
                    End Select

                    ' here we use the LicensingRequired
                    If m_Licensing = "SELLELIO" Then
                        ' With SELLELIO, the required license becomes the mode itself. The
                        ' containment test below then always passes for a non-empty mode, and an
                        ' empty mode leaves no requirement, so SELLELIO never reaches the failure
                        ' branch.
                        m_LicenseRequired = sMode
                    End If

                    ' This fails only when a requirement is set and the mode is empty or not
                    ' contained in it. Because the test is containment, a requirement of
                    ' "CLIENT,CRM" accepts mode "CRM", while a requirement of "DIAL" rejects mode
                    ' "PRESENCE".
                    If Len(m_LicenseRequired) > 0 AndAlso (InStr(m_LicenseRequired, sMode) = 0 Or Len(sMode) = 0) Then
                        ' The CRM mode (unless OPERATOR is required) and the OPERATOR mode always
                        ' pass. A "-licove" switch anywhere on the process command line, matched
                        ' without regard to case, also skips the failure.
                        If (sMode = "CRM" And m_LicenseRequired <> "OPERATOR") Or sMode = "OPERATOR" Then

                        ElseIf InStr(Command, "-licove", CompareMethod.Text) > 0 Then

                        Else
                            ' DIAL, CLIENT and OPERATOR requirements get the short message and
                            ' every other requirement gets the long one. Each message is posted
                            ' both as an error and as information.
                            If m_LicenseRequired = "DIAL" Or m_LicenseRequired = "CLIENT" Or m_LicenseRequired = "OPERATOR" Then
                                PostEquipmentError(Replace("The '<1>' license is required for this feature.", "<1>", m_LicenseRequired) & " (" & m_SysUser & ")")
                                PostEquipmentInformation(Replace("The '<1>' license is required for this feature.", "<1>", m_LicenseRequired) & " (" & m_SysUser & ")")
                            Else
                                PostEquipmentError(Replace("You are not licensed to use <1> integrations, please contact your service provider or delete any previous <1> integrations.", "<1>", m_LicenseRequired) & " (" & m_SysUser & ")")
                                PostEquipmentInformation(Replace("You are not licensed to use <1> integrations, please contact your service provider or delete any previous <1> integrations.", "<1>", m_LicenseRequired) & " (" & m_SysUser & ")")
                            End If

                            PostEquipmentInformation("Service pack found: " & sLicense)

                            Dim Values As New UCClient.dbValues
                            Values.Value("State") = "FAILED"
                            ' "XXX" is stored as the Mode before the queue is advanced and
                            ' INVALIDUSER is returned. A passing check stores the resolved mode
                            ' instead.
                            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", "XXX")
                            Monitor("#Next", "", "")
                            Return New UCClient.dbResult("FAILURE", "INVALIDUSER")

                        End If


                    End If
                    PostEquipmentInformation("Service pack: " & sLicense)
                    PostEquipmentInformation("License: " & sMode)
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Classes\Evtavan", "Mode", sMode)

                End If

            End If
        End If

        ' An entity is added only when no user is yet known for the extension. Its Id is "Dev"
        ' plus the device, so device "100" gives "Dev100". The department comes from the group id
        ' when m_GroupAsDept is set.
        If Len(GetUserFromExt(sDevice)) = 0 Then
            Dim Entity As New UCClient.dbPacket("Extension", "ShortName=" & sDevice)
            Entity.Value("Name") = Trim(m_Profile.Value("details\FirstName") & " " & m_Profile.Value("details\LastName"))
            Entity.Value("Department") = IIf(m_GroupAsDept = True, m_Profile.Value("details\GroupId"), m_Profile.Value("details\department"))
            Entity.Value("Tenant") = m_Profile.Value("details\GroupId")
            Entity.Value("Id") = "Dev" & sDevice
            If m_FirstParty = True Then Entity.Value("UserId") = m_SysUser

            ' The list is locked while the entity is added, because other code may read
            ' m_EntDevices at the same time.
            SyncLock m_EntDevices
                m_EntDevices.Add(Entity)
            End SyncLock
        End If

        ' The remote check runs only for the assembly named UCTELEPHONY, with SERVICECHECK
        ' licensing and a known user for the device.
        If UCase(My.Application.Info.AssemblyName) = "UCTELEPHONY" Then

            Select Case (m_Licensing)

                Case "SERVICECHECK"

                    Dim sUser As String = GetUserFromExt(sDevice)

                    If Len(sUser) > 0 Then

                        Dim wc As New System.Net.WebClient()
                        Dim colQueryValues As New System.Collections.Specialized.NameValueCollection()

                        colQueryValues.Add("UserId", sUser)
                        colQueryValues.Add("License", m_FirstPartyLicenseT)
                        colQueryValues.Add("PartnerId", m_Branding.GetText("PartnerId", ""))
                        colQueryValues.Add("Server", m_http & m_Ip)
                        colQueryValues.Add("LocationCountry", "")
                        colQueryValues.Add("LocationArea", "")
                        colQueryValues.Add("Serial", m_Serial)
                        colQueryValues.Add("Version", My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)
                        colQueryValues.Add("Revision", CStr(My.Application.Info.Version.Revision))

                        Dim resp As Byte()
                        resp = wc.UploadValues("https://www.servicecheck.example/servicecheck.ws", colQueryValues)

                        Dim xResponse As New UCClient.dbPacket

                        ' A null response leaves xResponse empty, so no error is found and
                        ' monitoring goes on.
                        If Not resp Is Nothing Then
                            xResponse = UCDatabase.StringToPacket(System.Text.Encoding.ASCII.GetString(resp))
                        End If

                        Dim xValues As New UCClient.dbPacket("Values")

                        ' Any error text in the response marks the device NOLICENSE through an
                        ' Update device event. The queue is then advanced and FAILURE is returned,
                        ' so no subscription is sent.
                        If Len(xResponse.Value("Errors\Error")) > 0 Then
                            xValues.Value("State") = "NOLICENSE"
                            PostEquipmentInformation("No license: " & sDevice & " - " & xResponse.Value("Errors\Error"))
                            PostDeviceEvent("Update", sDevice, xValues)
                            Monitor("#Next", "", "")
                            Return New UCClient.dbResult("FAILURE")
                        End If

                    End If

            End Select

        End If

        ' The list is comma-separated and gets "100," for device 100. Unmonitor looks for the
        ' device between two commas, so an entry is found only when a comma comes before it.
        m_Subscriptions = m_Subscriptions & sDevice & ","

        ' Each subscription expires after 660 seconds. The key suffixes A_ to E_ keep the
        ' responses for the separate events of one device apart.
        sCommand = sCommand & "<event>Do Not Disturb</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

        ' Only the Do Not Disturb request's result is checked. When it fails, the device is
        ' reported as having no user, a waiting queue is advanced and NODESTINATION is returned.
        ' The results of all later requests are ignored.
        If Not SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sDevice & "A_", sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0) Then
            PostEquipmentInformation("Could not monitor " & sDevice & ", no user")
            If MonitorWait Then Monitor("#Next", "", "")
            Return New UCClient.dbResult("FAILURE", "NODESTINATION")
        End If

        sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">" _
        & "<event>Advanced Call</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

        SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sPrefix & sDevice, sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0)

        ' In slow mode the method only pauses for one second after the Advanced Call request, and
        ' all optional subscriptions below are skipped.
        If m_Slow = True Then System.Threading.Thread.Sleep(1000)

        If m_Slow = False Then

            ' Forwarding and voicemail summary events are added only when simple monitoring is
            ' off.
            If m_SimpleMonitor = False Then

                sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">" _
                & "<event>Call Forwarding Always</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

                SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sDevice & "B_", sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0)

                sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">" _
                & "<event>Voice Mail Message Summary</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

                SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sDevice & "C_", sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0)

            End If

            If m_HasAvailability = True Then

                sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">" _
                & "<event>CommPilot Express</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

                SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sDevice & "D_", sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0)

            End If

            ' Agents also get a call center subscription and a directory request. Their responses
            ' are keyed by device under "$AGENTGROUPS-".
            If m_Agent = True Then

                sCommand = "<params xmlns=""""></params><payload xmlns=""""><Subscription xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""http://schema.broadsoft.com/xsi"">" _
                & "<event>Call Center Agent</event><expires>660</expires><channelSetId>" & m_ChannelSetId & "</channelSetId><applicationId>" & m_AppId & "</applicationId></Subscription></payload>"

                SendCommand("AddUserSubscriptionRequest", "$SUBSCRIPTION-" & sDevice & "E_", sDevice, "POST", "/" & m_XsiEvents & "/v2.0/user/{USER}", sCommand, 0)

                sCommand = "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>"

                SendCommand("callcenters", "$AGENTGROUPS-" & sDevice, sDevice, "GET", "/" & m_XsiActions & "/v2.0/user/{USER}/directories/callcenters?user=Agent", sCommand, 0)

            End If

        End If

        Return New UCClient.dbResult("SUCCESS")

' Resume Next continues at the statement after the one that failed. A failing step, such as the
' web request, is therefore logged and the steps after it still run. The Return before this label
' keeps normal flow from falling into the handler.
EH:

        Common.DealError(Err.Description & " @ Monitor")
        Resume Next

    End Function

    ''' <summary>
    ''' Snapshot always reports the command as unsupported and does not use the SnapshotWaitCheck
    ''' queue.
    ''' </summary>
    Public Function Snapshot(sDevice As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Snapshot

        On Error GoTo EH

        Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")

EH:

        Common.DealError(Err.Description & " @ Snapshot")
        Resume Next

    End Function

    ''' <summary>
    ''' Only the bookkeeping list is changed, and no unsubscribe request is sent. SUCCESS is
    ''' returned even for an empty or unknown device.
    ''' </summary>
    Public Overloads Function Unmonitor(ByVal sDevice As String, ByVal sUserId As String) As UCClient.dbResult Implements UCClient.Interfaces.IEquipment.Unmonitor

        Dim iPos As Integer

        On Error GoTo EH

        iPos = InStr(m_Subscriptions, "," & sDevice & ",")

        If Len(sDevice) > 0 Then
            If iPos > 0 Then
                ' For ",100,200," and device "200", iPos is 5. Left keeps ",100," and Mid starts
                ' at 5+3+2=10, which is past the end, so the result is ",100,". The comma before
                ' the entry is kept and the entry with its trailing comma is dropped.
                m_Subscriptions = Left(m_Subscriptions, iPos) & Mid(m_Subscriptions, iPos + Len(sDevice) + 2)
            End If
        End If

        Return New UCClient.dbResult("SUCCESS")

EH:

        Common.DealError(Err.Description & " @ Unmonitor")
        Resume Next

    End Function

    ''' <summary>
    ''' The packet must carry a Device. The Command selects an XSI request, and the request is sent
    ''' without waiting for its outcome. SUCCESS therefore means only that a request was issued.
    ''' </summary>
    Public Function AgentCommand(ByVal Packet As UCClient.dbPacket) As UCClient.dbResult

        On Error GoTo EH

        Dim sDevice As String = Packet.Value("Device")
        Dim sAgent As String = Packet.Value("Agent")
        Dim sCallCenter As String = Packet.Value("AcdGroup")

        If Len(sDevice) = 0 Then Return New UCClient.dbResult("FAILURE", "MISSINGPARAMETER")

        ' When a group is given, the request marks that one call center as available for the
        ' agent. Without one, only the agent state is changed.
        If Len(sCallCenter) > 0 Then sCallCenter = "<callCenterList><callCenterDetails><serviceUserId>" & sCallCenter & "</serviceUserId><available>true</available></callCenterDetails></callCenterList>"

        Select Case UCase(Packet.Value("Command"))
            Case "AGENTLOGIN"
                SendCommand("CallCenter", "$AGENTLOGIN", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/Services/CallCenter", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><CallCenter xmlns=""http://schema.broadsoft.com/xsi""><agentACDState>Sign-In</agentACDState>" & sCallCenter & "</CallCenter></payload>", 0)
            Case "AGENTLOGOUT"
                SendCommand("CallCenter", "$AGENTLOGOUT", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/Services/CallCenter", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><CallCenter xmlns=""http://schema.broadsoft.com/xsi""><agentACDState>Sign-Out</agentACDState>" & sCallCenter & "</CallCenter></payload>", 0)
            Case "AGENTSTATE"

                Dim sState As String
                Dim sReason As String = Packet.Value("Reason")

                If Len(sReason) > 0 Then sReason = "<AgentUnavailableCode>" & sReason & "</AgentUnavailableCode>"

                ' BREAK and BUSY both map to Unavailable. A Reason is added as an unavailable code
                ' whatever the state. Any other value returns WRONGSTATE before anything is sent.
                Select Case UCase(sAgent)
                    Case "AVAILABLE"
                        sState = "Available"
                    Case "BREAK"
                        sState = "Unavailable"
                    Case "BUSY"
                        sState = "Unavailable"
                    Case "WRAPUP"
                        sState = "Wrap-Up"
                    Case Else
                        Return New UCClient.dbResult("FAILURE", "WRONGSTATE")
                End Select

                SendCommand("CallCenter", "$AGENTSTATE", sDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/Services/CallCenter", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""><CallCenter xmlns=""http://schema.broadsoft.com/xsi""><agentACDState>" & sState & "</agentACDState>" & sReason & sCallCenter & "</CallCenter></payload>", 0)


            ' This is the same directory request that Monitor sends for agents, so the response
            ' comes back under the same "$AGENTGROUPS-" key.
            Case "AGENTGROUPS"
                SendCommand("callcenters", "$AGENTGROUPS-" & sDevice, sDevice, "GET", "/" & m_XsiActions & "/v2.0/user/{USER}/directories/callcenters?user=Agent", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)

            Case Else
                Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        Return New UCClient.dbResult("SUCCESS")

EH:

        Common.DealError(Err.Description & " @ AgentCommand")
        Resume Next


    End Function

End Class
