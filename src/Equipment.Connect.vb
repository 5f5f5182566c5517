' Prepares and tears down the equipment's connection to a call-control server. Connect reads the
' configuration into shared fields and splits the server address into scheme, host, port and an
' actions path, from which it derives the events path. It refuses to start while a stored
' password-failure flag is set, then builds the credential string, opens the first TCP session and
' starts a 30-second keep-alive timer. Disconnect closes both sessions, stops the timer and clears
' the channel and session ids, so a later Connect starts from a clean state.
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Xml.XPath
Imports UCClient
Imports UCClient.Interfaces
Imports UCClient.TcpSession

Partial Public Class Equipment : Implements IEquipment

    Public Function Connect() As UCClient.dbResult
        ' Resume Next in the handler reports each failing statement through DealError and then
        ' carries on with the next one. An error therefore does not stop Connect, which still
        ' reaches its SUCCESS return.
        On Error GoTo ErrorHandler
        GoTo SkipError
ErrorHandler:
        DealError(Err.Description & " @ Connect")
        Resume Next
SkipError:

        If InStr(Command, "-xsilog", vbTextCompare) > 0 Then m_Debug = 2

        m_FirstParty = IsTrue(m_Config.Value("FirstParty"))
        m_NoPrefix = IsTrue(m_Config.Value("NoPrefix", "0"))

        m_mrLocal = New ManualResetEvent(False)

        ' The server address comes from the first key that is present: Server, then Xsi, then Ip,
        ' and otherwise the current m_Ip.
        m_Ip = m_Config.Value("Server", m_Config.Value("Xsi", m_Config.Value("Ip", m_Ip)))
        m_Port = Val(m_Config.Value("XsiPort", "8011"))
        m_EWS = m_Config.Value("OCI", m_EWS)
        ' An OCI value that contains a semicolon is not used; the IP key is read instead.
        If InStr(m_EWS, ";") > 0 Then m_EWS = m_Config.Value("IP", m_EWS)

        ' The user name is read from configuration here because m_SysUser is only refreshed
        ' further down. Depending on the domain in that name, the host and web prefixes are
        ' rewritten to lab hosts.
        If InStr(m_Config.Value("User", m_SysUser), "@eng.lab1") > 0 Then
            m_Ip = Replace(m_Ip, "xsp.", "xsp-l.", 1, -1, vbTextCompare)
        End If
        If InStr(m_Config.Value("User", m_SysUser), "vmlab.velteren.nl") > 0 Then
            m_Ip = Replace(m_Ip, "xsi.", "xsi.vmlab.", 1, -1, vbTextCompare)
            m_Ip = Replace(m_Ip, "xsp.", "xsi.vmlab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "ws.", "web.vmlab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "oca.", "web.vmlab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "ws2.", "web.vmlab.", 1, -1, vbTextCompare)
            m_Ip = Replace(m_Ip, "nl.miverio.xsi-actions", "com.broadsoft.xsi-actions")
        ElseIf InStr(m_Config.Value("User", m_SysUser), "lab.velteren.nl") > 0 Then
            m_Ip = Replace(m_Ip, "xsp.", "prov.lab.", 1, -1, vbTextCompare)
            m_Ip = Replace(m_Ip, "xsi.", "prov.lab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "ws.", "web.lab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "oca.", "web.lab.", 1, -1, vbTextCompare)
            m_EWS = Replace(m_EWS, "ws2.", "web.lab.", 1, -1, vbTextCompare)
            m_Ip = Replace(m_Ip, "nl.miverio.xsi-actions", "com.broadsoft.xsi-actions")
        End If
        ' A user name that matches this domain also matches the earlier branch, so this rewrite
        ' runs after that one.
        If InStr(m_Config.Value("User", m_SysUser), ".vmlab.velteren.nl") > 0 Then
            m_Ip = Replace(m_Ip, "xsp.", "xsi1.vmlab.", 1, -1, vbTextCompare)
            m_Ip = Replace(m_Ip, "nl.miverio.xsi-actions", "/com.broadsoft.xsi-actions")
        End If
        If InStr(m_Ip, "//") > 0 Then
            m_http = Left(m_Ip, InStr(m_Ip, "//") + 1)
            m_Ip = Mid(m_Ip, InStr(m_Ip, "//") + 2)
        End If
        ' Appending "/" ensures InStr always finds a slash. If the address has no path,
        ' m_XsiActions becomes empty and m_Ip keeps the whole host.
        m_XsiActions = Mid(m_Ip, InStr(m_Ip & "/", "/") + 1)
        m_Ip = Left(m_Ip, InStr(m_Ip & "/", "/") - 1)
        If Len(m_XsiActions) = 0 Then
            m_XsiActions = m_Config.Value("XsiActions", "com.broadsoft.xsi-actions")
        End If
        If Right(m_XsiActions, 1) = "/" Then
            m_XsiActions = Left(m_XsiActions, Len(m_XsiActions) - 1)
        End If
        ' XsiEvents is derived from XsiActions (use reverse logic)... (not from m_Config)
        If InStr(m_XsiActions, "events", vbTextCompare) > 0 Then
            m_XsiEvents = m_XsiActions
            m_XsiActions = Replace(m_XsiEvents, "events", "actions")
        Else
            m_XsiEvents = Replace(m_XsiActions, "actions", "events")
        End If

        ' The port is taken from the address after the path has been removed. In the example,
        ' m_Port becomes 8443 and m_Ip becomes "h.example".
        If InStr(m_Ip, ":") > 0 Then
            m_Port = Val(Mid(m_Ip, InStr(m_Ip, ":") + 1))
            m_Ip = Left(m_Ip, InStr(m_Ip, ":") - 1)
        End If

        ' If the registry still holds a password-failure flag, Connect returns NOPERMISSION before
        ' any credentials or session are set up.
        If IsFalse(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\UC", "PasswordFail", "0")) Then

        Else
            PostEquipmentError("Password failure. Please check and try again.")
            Return New dbResult("FAILURE", "NOPERMISSION", "Password failure. Please check and try again.")
        End If

        m_PbxDomain = m_Config.Value("PbxDomain", "")
        m_SysUser = m_Config.Value("User", m_SysUser)
        m_SysPassword = m_Config.Value("Password", m_SysPassword)
        m_DirectoryMode = UCase(m_Config.Value("DirectoryMode", "AUTO"))
        m_CommonMode = UCase(m_Config.Value("CommonMode", m_DirectoryMode))
        m_DirUser = m_Config.Value("DirectoryUser", m_SysUser)
        m_FirstPartyLicense1 = UCase(m_Config.Value("PbxLicenseClient", "XXX"))
        m_FirstPartyLicense2 = UCase(m_Config.Value("PbxLicenseCRM", "XXX"))
        m_FirstPartyLicenseD = UCase(m_Config.Value("PbxLicenseDial", "XXX"))
        m_FirstPartyLicenseP = UCase(m_Config.Value("PbxLicensePresence", "XXX"))
        m_FirstPartyLicenseO = UCase(m_Config.Value("PbxLicenseOperator", "XXX"))
        m_FirstPartyLicenseS = UCase(m_Config.Value("PbxLicenseSoftphone", "XXX"))
        m_UseSsl = IsTrue(m_Config.Value("Ssl", "0")) Or InStr(Command, "-SSL", vbTextCompare) > 0
        m_UseTls = (IsTrue(m_Config.Value("Tls", "0")) Or InStr(Command, "-TLS", vbTextCompare) > 0) And (InStr(Command, "-NOTLS", vbTextCompare) = 0)
        If UCase(m_Config.Value("PbxFullType", "")) = "BROADWORKS XSI-TLS" Then m_UseTls = True
        ' With TLS, the port is read again with a default of 8012. This replaces both the 8011
        ' default and any port given in the address.
        If m_UseTls Then
            m_Port = Val(m_Config.Value("XsiPort", "8012"))
        End If
        m_PartnerId = m_Config.Value("PartnerId")
        m_ValidateCertificate = m_Config.Value("ValidateCertificate", "")
        m_AnswerDialback = IsTrue(m_Config.Value("AnswerDialback", "0")) Or UCase(m_Config.Value("PBXFullType")) = "TELVITIX HOSTED"
        If UCase(My.Application.Info.AssemblyName) = "UCTELEPHONY" Then
            m_SimpleMonitor = True
        End If
        m_SimpleMonitor = IsTrue(m_Config.Value("SimpleMonitor", m_SimpleMonitor))
        m_Minimal = IsTrue(m_Config.Value("Minimal"))
        m_Agent = IsTrue(m_Config.Value("ACD", "0"))
        m_HasAvailability = (IsTrue(m_Config.Value("HasAvailability", 2)) And m_FirstParty)   ' force to 2 (when participant)
        m_GroupAsDept = IsTrue(m_PartnerId = "BELREREN")
        ' Minimal mode overrides the ACD and availability settings read just above.
        If m_Minimal Then
            m_Agent = False
            m_HasAvailability = False
        End If

        ' The result is the user:password pair in Base64, which is the format used for HTTP Basic
        ' authentication.
        m_Cred = Convert.ToBase64String(Encoding.UTF8.GetBytes(m_SysUser & ":" & m_SysPassword))
        m_AppId = GetGuid(False)
        m_ChannelSetId = GetGuid(False)
        m_ChannelId1 = ""
        m_ChannelId2 = ""

        ' Setting ValidateCertificate to "*" makes every client session skip SSL error checks.
        ClientTcpSession.IgnoreSslErrors = (m_ValidateCertificate = "*")
        ' Added for providers which are very slow in subscribing to events
        If InStr(m_Ip, ".quarorex.", vbTextCompare) > 0 Or InStr(m_Ip, ".zenralin.", vbTextCompare) > 0 Then m_Slow = True
        ' An explicit Slow setting overrides the default that was chosen from the host name.
        m_Slow = IsTrue(m_Config.Value("Slow", m_Slow))

        ' Secure mode is on only when the user name and password together are empty or contain
        ' just whitespace.
        m_SecureMode = Len(Trim(m_SysUser & m_SysPassword)) = 0

        ' Subscription state and the receive buffer are reset, so nothing carries over from a
        ' previous connection.
        m_Subscriptions = ","
        m_xSubscriptions = New UCClient.dbPacket
        m_SubscriptionsTodo = ""
        m_SessionId1 = ""
        m_SessionId2 = ""

        m_Buffer = ""

        PostEquipmentInformation("Method:" & IIf(m_UseTls, " XSI-TLS", " XSI-CTI"))

        ' Only the first session is opened here. Disconnect also closes m_Session2 if one exists.
        m_Session1 = New ClientTcpSession(m_Ip, m_Port, "Connect", IIf(m_UseTls, ClientSessionType.TLS, ClientSessionType.Clear), False)
        ' The timer is created only when none exists. It first fires after 30 seconds and then
        ' every 30 seconds.
        If NopTimer Is Nothing Then NopTimer = New System.Threading.Timer(AddressOf NopTimer_Tick, Nothing, 30000, 30000)

        Return New dbResult("SUCCESS")
    End Function

    Public Function Disconnect() As UCClient.dbResult
        On Error GoTo ErrorHandler
        GoTo SkipError
ErrorHandler:
        DealError(Err.Description & " @ Disconnect")
        Resume Next
SkipError:

        ' The disconnected state is announced before the sessions are actually closed.
        PostEquipmentInformation("Disconnecting")

        PostEquipmentInformation("Disconnected")
        PostEquipmentState("DISCONNECTED")

        If m_Session1 IsNot Nothing Then m_Session1.Close()
        If m_Session2 IsNot Nothing Then m_Session2.Close()
        If NopTimer IsNot Nothing Then NopTimer.Dispose()
        ' Clearing the reference lets the next Connect create a fresh timer.
        NopTimer = Nothing

        m_ChannelId1 = ""
        m_ChannelId2 = ""
        m_SessionId1 = ""
        m_SessionId2 = ""

        ' In first-party mode, the device entity list is replaced with an empty one.
        If m_FirstParty Then m_EntDevices = New UCClient.Entities()

        Return New dbResult("SUCCESS")
    End Function

End Class
