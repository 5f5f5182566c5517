' Tracks feature state for devices and obtains a license over a separate OCI connection by running
' an authentication exchange. ProcessFeatureEvent turns incoming event fields into DndState,
' ForwardState, Availability, MessageState or AgentState values and posts them as a device update.
' GetOCILicense opens m_OciSession and blocks on mrWaitLicense while the session's handlers run
' the sequence: connect, AuthenticationRequest, signed LoginRequest14sp4, then
' UserServiceGetAssignmentListRequest, whose service-pack table sets sOciLicense. Each ending step
' sets mrWaitLicense so the caller can resume, close the session and return the result: a
' connection failure, an error response, an authentication failure or the assignment list.
' SendOciCommand builds every request envelope, and GetPassword signs the password with the
' server's nonce.
Imports System.Text
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    ''' <summary>
    ''' WithEvents routes AsyncEvent and AsyncText of whichever session GetOCILicense last assigned
    ''' to the handlers below, so each new assignment replaces the previous binding.
    ''' </summary>
    Private WithEvents m_OciSession As ClientTcpSession

    ''' <summary>
    ''' Builds a dbPacket of state values from the event and posts it as an "Update" for sDevice.
    ''' Event names are upper-cased before matching, so their case does not matter. An unrecognised
    ''' event returns without posting anything.
    ''' </summary>
    Public Sub ProcessFeatureEvent(sDevice As String, sEvent As String, xEvent As dbPacket) Implements Interfaces.IEquipment.ProcessFeatureEvent
        On Error GoTo errorHandler

        Dim xValues As New dbPacket

        Select Case UCase(sEvent)
            Case "DONOTDISTURBEVENT"
                xValues.Value("DndState") = IIf(IsTrue(xEvent.Value("info\active")), "ON", "OFF")
                ' Suppression stays on only while both the SuppressDndRinging config flag (default
                ' 0) and the event's active flag are true, so any deactivation clears it.
                m_SuppressDndRinging = IsTrue(m_Config.Value("SuppressDndRinging", 0)) And IsTrue(xEvent.Value("info\active"))
            Case "CALLFORWARDINGALWAYSEVENT"
                ' While active, the target goes through DigitsOnly, so the posted value keeps only
                ' its digits. While inactive, "OFF" is posted.
                xValues.Value("ForwardState") = IIf(IsTrue(xEvent.Value("info\active")), DigitsOnly(xEvent.Value("info\forwardToPhoneNumber"), False), "OFF")
            Case "COMMPILOTEXPRESSEVENT"
                xValues.Value("Availability") = ""
                ' Profiles are upper-cased before matching. "None" or an empty profile gives
                ' "NONE", and any profile not listed falls back to "AVAILABLE".
                Select Case UCase(xEvent.Value("info\Profile"))
                    Case "AVAILABLE IN OFFICE"
                        xValues.Value("Availability") = "AVAILABLE"
                    Case "AVAILABLE OUT OF OFFICE"
                        xValues.Value("Availability") = "AWAY"
                    Case "BUSY"
                        xValues.Value("Availability") = "BUSY"
                    Case "UNAVAILABLE"
                        xValues.Value("Availability") = "UNAVAILABLE"
                    Case "NONE", ""
                        xValues.Value("Availability") = "NONE"
                    Case Else
                        xValues.Value("Availability") = "AVAILABLE"
                End Select
            Case "VOICEMAILMESSAGESUMMARYEVENT"
                ' Val turns a missing or non-numeric count into 0. For example, "3" posts "3",
                ' while "0" or "" posts "OFF".
                xValues.Value("MessageState") = IIf(Val(xEvent.Value("messageSummary\newMessages")) = 0, "OFF", xEvent.Value("messageSummary\newMessages"))
            ' The state is read from AgentStateInfo\State, with StateInfo\State as the fallback
            ' value, so both event shapes are covered. Matching is case-sensitive, and an
            ' unmatched state leaves AgentState unset, so the update is still posted without it.
            Case "AGENTSTATEEVENT", "AGENTSUBSCRIPTIONEVENT"
                ' Recieve Call Center Events
                Select Case xEvent.Value("AgentStateInfo\State", xEvent.Value("StateInfo\State"))
                    Case "Sign-In"
                        xValues.Value("AgentState") = "AVAILABLE"
                    Case "Available"
                        xValues.Value("AgentState") = "AVAILABLE"
                    Case "Unavailable"
                        xValues.Value("AgentState") = "BREAK"
                    Case "Wrap-Up"
                        xValues.Value("AgentState") = "WRAPUP"
                    Case "Sign-Out"
                        xValues.Value("AgentState") = "LOGGEDOUT"
                End Select
            Case Else
                Exit Sub
        End Select

        ' Reached for every recognised event, even when the inner mapping set no value.
        PostDeviceEvent("Update", sDevice, xValues)
        Exit Sub
' Errors are reported through DealError, and Resume Next continues with the statement after the
' one that failed.
errorHandler:
        DealError(Err.Description & " @ ProcessFeatureEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the first connected session that iSession allows. A value of 0 tries session 1 and
    ''' then session 2, while 1 or 2 tries only that session. On success the ByRef iSession is
    ''' rewritten to the number of the returned session, so a caller passing 0 learns which one was
    ''' picked. When none qualifies, Nothing is returned and iSession keeps its value.
    ''' </summary>
    Public Function GetActiveSession(ByRef iSession As Integer) As ClientTcpSession
        On Error GoTo errorHandler

        If iSession = 1 Or iSession = 0 Then
            If Not m_Session1 Is Nothing AndAlso m_Session1.Connected Then
                iSession = 1
                Return m_Session1
            End If
        End If

        If iSession = 2 Or iSession = 0 Then
            If Not m_Session2 Is Nothing AndAlso m_Session2.Connected Then
                iSession = 2
                Return m_Session2
            End If
        End If
        Return Nothing
errorHandler:
        DealError(Err.Description & " @ GetActiveSession")
        Resume Next
    End Function

    ''' <summary>
    ''' Blocks the caller for up to 100000 ms while the OCI exchange runs on the session's events,
    ''' then returns sOciLicense. A non-empty sNeeded restricts the result to that package name;
    ''' otherwise the assignment-list handler chooses by priority.
    ''' </summary>
    Public Function GetOCILicense(Optional sNeeded As String = "") As String
        On Error GoTo errorHandler
        '<?xml version="1.0" encoding="utf8"?>
        '<BroadsoftDocument xmlns="C" protocol="OCI" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
        '<sessionId xmlns="">System-XSP-131120031429078-2744</sessionId>	
        '<command xsi:type="AuthenticationRequest" xmlns="" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
        '<userId></userId>		
        '</command>
        '</BroadsoftDocument>
        '<?xml version="1.0" encoding="UTF-8"?>
        '<BroadsoftDocument protocol="OCI" xmlns="C" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
        '<sessionId xmlns="">System-XSP-269992097230389-39623</sessionId>
        '<command xsi:type="AuthenticationResponse" xmlns="">
        '<commandData>
        '<user id="" xsi:type="-AdminPassword" userType="administrator">
        '<nonce>6811695583804338814</nonce>
        '<passwordAlgorithm>MD5</passwordAlgorithm>
        '</user>
        '</commandData>
        '</command>
        '</BroadsoftDocument>

        If Len(m_EWS) = 0 Then
            ' An empty EWS address falls back to the equipment's own IP.
            m_EWS = m_Ip
        End If

        Dim sXsp As String
        Dim lPort As Integer

        sXsp = m_EWS
        ' The default port depends on the SSL setting, but a port in the address takes precedence.
        lPort = 2208

        If m_UseSsl Then
            lPort = 2209
        End If

        If InStr(sXsp, ":") > 0 Then
            lPort = Val(Mid(sXsp, InStr(sXsp, ":") + 1))
            sXsp = Left(sXsp, InStr(sXsp, ":") - 1)
        End If

        ' The event is reset and the needed package stored before the session is created, because
        ' the handlers can signal or read them as soon as the connection starts.
        mrWaitLicense.Reset()
        sOciNeeded = sNeeded
        m_OciSession = New ClientTcpSession(sXsp, lPort, "Connect", CType(IIf(m_UseSsl, ClientTcpSession.ClientSessionType.TLS, ClientTcpSession.ClientSessionType.Clear), ClientTcpSession.ClientSessionType), False)
        ' Resumes on whichever comes first: a handler calling Set, or the timeout. In both cases
        ' the session is closed and sOciLicense is returned as it stands.
        mrWaitLicense.WaitOne(100000, False)
        If Not m_OciSession Is Nothing Then
            m_OciSession.Close()
        End If
        Return sOciLicense
errorHandler:
        DealError(Err.Description & " @ GetOCILicense")
        Resume Next
    End Function

    ''' <summary>
    ''' CONNECTED starts the exchange by sending AuthenticationRequest. CONNECTIONFAILED reports the
    ''' description and releases the waiting GetOCILicense. All other events are ignored.
    ''' </summary>
    Private Sub m_OciSession_AsyncEvent(sEventCategory As String, sEvent As String, xPacket As UCClient.dbPacket) Handles m_OciSession.AsyncEvent
        On Error GoTo errorHandler

        Select Case sEvent
            Case "CONNECTED"
                SendOciCommand("AuthenticationRequest", "AUTH:OCI", "<userId>{USER}</userId>")
            Case "CONNECTIONFAILED"
                PostEquipmentInformation("License failed: " & xPacket.Value("Description"))
                mrWaitLicense.Set()
        End Select

        Exit Sub
errorHandler:
        DealError(Err.Description & " @ m_OciSession_AsyncEvent")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reassembles text received from the OCI session into complete documents and advances the
    ''' login sequence according to the command's xsi:type.
    ''' </summary>
    Private Sub m_OciSession_AsyncText(sText As String) Handles m_OciSession.AsyncText
        On Error GoTo errorHandler

        ' The Static local keeps unfinished text between calls.
        Static _pendingText As String = ""

        Dim xPacket As dbPacket
        Dim xC As dbPacket
        Dim sType As String

        Dim xRow As Object
        Dim sPkg As String

        ' Assume that each buffer ends with a complete line of text
        ' Reset the string when it does
        sText = _pendingText & sText
        ' A chunk that does not end in a line feed (character 10) is stored and prepended to the
        ' next chunk. For example, "<Bro" followed by "adsoftDocument ...>" plus a line feed is
        ' parsed as one document.
        If AscW(Right(sText, 1)) <> 10 Then
            _pendingText = sText
            Exit Sub
        End If
        _pendingText = ""

        xPacket = UCDatabase.StringToPacket(sText)
        xC = xPacket.SubPacket("Command")
        sType = xC.SubPacket("commandData\user").Attribute("userType")

        ' Every step is chosen by the command element's xsi:type, upper-cased before matching.
        Select Case UCase(xC.Attribute("xsi:type"))
            ' An error response ends the exchange and releases the waiting caller.
            Case "C:ERRORRESPONSE"
                PostEquipmentError("Authentication failed: " & xC.Value("Summary"))
                mrWaitLicense.Set()
                Exit Sub
            ' A successful authentication reply carries a nonce. The password is signed with it
            ' through GetPassword and sent in LoginRequest14sp4, and the exchange continues when
            ' the login response arrives.
            Case "AUTHENTICATIONRESPONSE"
                ' Create Password
                If xC.HasSubPacket("commandData\User\Failure") Then
                    PostEquipmentError("Authentication failed: " & xC.SubPacket("commandData\User\Failure").Attribute("failureCause"))
                    mrWaitLicense.Set()
                    Exit Sub
                End If
                ' <command xsi:type="AuthenticationResponse" xmlns="" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
                ' <commandData>
                '   <user id="" xsi:type="-AdminPassword" userType="administrator">
                '   <nonce>6802777863951321730</nonce>
                '   <passwordAlgorithm>MD5</passwordAlgorithm>
                ' </user>
                ' </commandData>
                ' </command>
                SendOciCommand("LoginRequest14sp4", "LOGIN:OCI", "<userId>{USER}</userId><signedPassword>" & GetPassword(m_SysPassword, xC.Value("nonce")) & "</signedPassword>")
                Exit Sub
            ' A login response leads straight to the request for the user's service assignments.
            Case "LOGINRESPONSE14SP4"
                SendOciCommand("UserServiceGetAssignmentListRequest", "LICENSE:OCI", "<userId>{USER}</userId>")
                Exit Sub
            ' The assignment list is the last step. Each service-pack row is classified, and
            ' mrWaitLicense is then set whatever the outcome.
            Case "USERSERVICEGETASSIGNMENTLISTRESPONSE"

                For Each xRow In xC.SubPacket("userServicesAssignmentTable").SubPackets("row")
                    ' <row id="18" xsi:type="-UserServicesAssignmentTableRow">
                    '   <col id="0">Advice Of Charge</col>
                    '   <col id="1">false</col>
                Next

                ' <?xml version="1.0" encoding="UTF-8"?>
                ' <BroadsoftDocument protocol="OCI" xmlns="C" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
                ' <sessionId xmlns="">System-XSP-07625265279-17551</sessionId>
                ' <command xsi:type="UserServiceGetAssignmentListResponse" xmlns="">
                ' <userId></userId>
                ' <servicePacksAssignmentTable>
                '   <colHeading>Third defined service pack</colHeading>
                '   <colHeading>Is Active</colHeading>
                '   <colHeading>Quantity</colHeading>
                '   <colHeading>Allocatable</colHeading>
                '   <colHeading>Allocated</colHeading>
                '   <colHeading>Available for assignment</colHeading>
                '   <colHeading>Allotted</colHeading>
                '   <row id="2" xsi:type="-AssignedServicePackListEntry">
                '       <col id="0">IM and Presence</col>
                '       <col id="1">true</col>
                '       <col id="2">1</col>
                '       <col id="3">1</col>
                '       <col id="4">1</col>
                '       <col id="5">1</col>
                '  </row>
                For Each xRow In xC.SubPacket("servicePacksAssignmentTable").SubPackets("row")

                    ' sPkg stays empty for rows that are inactive or match no configured pack
                    ' name.
                    sPkg = "" ' <= -- assume it's not

                    ' The column read as "#1" is compared with pack names, and "#2" is tested as
                    ' the active flag. m_FirstPartyLicense1 is a comma-separated list compared
                    ' case-insensitively. Wrapping both sides in commas means only whole entries
                    ' match: with the list "A,B", the name "b" matches but "A,B" does not.
                    If InStr("," & m_FirstPartyLicense1 & ",", "," & xRow("#1") & ",", CompareMethod.Text) > 0 Then
                        ' Is the first 3rd package that we can use...
                        If IsTrue(xRow("#2")) Then
                            PostEquipmentInformation("Service pack found: " & m_FirstPartyLicense1)
                            sPkg = "CLIENT"
                        End If
                    Else
                        ' The remaining pack names are compared against the upper-cased row name,
                        ' so the configured names only match if they are held in upper case. When
                        ' names repeat, the first Case wins.
                        Select Case UCase(xRow("#1"))
                            Case m_FirstPartyLicenseO
                                If IsTrue(xRow("#2")) Then
                                    PostEquipmentInformation("Service pack found: " & m_FirstPartyLicenseO)
                                    sPkg = "OPERATOR"
                                End If
                            Case m_FirstPartyLicense2
                                If IsTrue(xRow("#2")) Then
                                    PostEquipmentInformation("Service pack found: " & m_FirstPartyLicense2)
                                    sPkg = "CRM"
                                End If
                            Case m_FirstPartyLicenseD
                                If IsTrue(xRow("#2")) Then
                                    PostEquipmentInformation("Service pack found: " & m_FirstPartyLicenseD)
                                    sPkg = "DIAL"
                                End If
                            Case m_FirstPartyLicenseP
                                If IsTrue(xRow("#2")) Then
                                    PostEquipmentInformation("Service pack found: " & m_FirstPartyLicenseP)
                                    sPkg = "PRESENCE"
                                End If
                            Case m_FirstPartyLicenseS
                                If IsTrue(xRow("#2")) Then
                                    PostEquipmentInformation("Service pack found: " & m_FirstPartyLicenseS)
                                    sPkg = "SOFTPHONE"
                                End If
                        End Select
                    End If

                    ' With a needed package, the loop stops at the first active row of that
                    ' package. If none is found, sOciLicense keeps its earlier value.
                    If Len(sOciNeeded) > 0 Then
                        ' Check that first..
                        If sPkg = sOciNeeded Then
                            sOciLicense = sPkg
                            Exit For
                        End If
                    Else
                        ' Priority runs OPERATOR, then CRM, then PRESENCE, and an empty or
                        ' SOFTPHONE choice is replaced by any row, including an empty sPkg.
                        ' Example with m_LicenseRequired "CRM" and rows PRESENCE then CRM:
                        ' PRESENCE is taken only because the choice is empty, and CRM then
                        ' replaces it and matches the requirement.
                        If (sPkg = "OPERATOR") Or (sPkg = "CRM" And m_LicenseRequired <> "OPERATOR") Or (sPkg = "PRESENCE" And m_LicenseRequired <> "OPERATOR" And m_LicenseRequired <> "CRM") Or sOciLicense = "SOFTPHONE" Or Len(sOciLicense) = 0 Then
                            sOciLicense = sPkg
                        End If
                        ' The scan stops as soon as the required package is held.
                        If sOciLicense = m_LicenseRequired Then Exit For
                    End If

                Next
                '<servicePacksAssignmentTable>
                '<colHeading>Service Pack Name</colHeading>
                '<colHeading>Is Active</colHeading>
                '<colHeading>Quantity</colHeading>
                '<colHeading></colHeading>
                '<colHeading></colHeading>
                '<colHeading></colHeading>
                '<colHeading></colHeading>
                '<row id="1" xsi:type="AssignedServicePackListEntry">
                '<col id="0">Second defined service pack</col>
                '<col id="1">true</col>
                '<col id="2">1</col>
                '<col id="3">1</col>
                '<col id="4">2</col>
                '<col id="5">1</col>
                '<col id="6">2</col>
                '</row>
                '<row id="4" xsi:type="AssignedServicePackListEntry">
                '<col id="0">XS Data</col>
                '<col id="1">false</col>
                '<col id="2">1</col>
                '<col id="3">1</col>
                '<col id="4">1</col>
                '<col id="5">1</col>
                '<col id="6">1</col>
                '</row>
                '</servicePacksAssignmentTable>
                mrWaitLicense.Set()
                Exit Sub
            Case Else
        End Select

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  m_OciSession_AsyncText")
        Resume Next
    End Sub

    ''' <summary>
    ''' Wraps sData in the OCI document envelope using the current sOCISessionId and the command
    ''' type, then sends it. The {APPID} placeholder is matched case-insensitively and becomes an
    ''' applicationId element. The {USER} placeholder is matched case-sensitively and becomes
    ''' m_SysUser.
    ''' </summary>
    Public Sub SendOciCommand(sCommand As String, sId As String, sData As String)
        On Error GoTo errorHandler

        Dim sXml As New Text.StringBuilder

        sData = Replace(sData, "{APPID}", "<applicationId>UC:" & m_AppId & "</applicationId>", Compare:=CompareMethod.Text)

        sXml.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
        sXml.Append("<BroadsoftDocument protocol=""OCI"" xmlns=""C"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
        sXml.Append("<sessionId xmlns="""">" & sOCISessionId & "</sessionId>")
        sXml.Append("<command xsi:type=""" & sCommand & """ xmlns="""" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">")
        sXml.Append(Replace(sData, "{USER}", m_SysUser))
        sXml.Append("</command></BroadsoftDocument>")

        ' Sends are serialised on mrSend so that documents from concurrent callers cannot
        ' interleave. Requests carrying a signedPassword are logged by command name only, which
        ' keeps the hash out of the debug output.
        SyncLock mrSend
            If InStr(sData, "<signedPassword>") > 0 Then
                DebugOutput("OCI", "Send: " & sCommand)
            Else
                DebugOutput("OCI", "Send: " & sXml.ToString)
            End If

            m_OciSession.Send(sXml.ToString, True)
        End SyncLock

        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  SendCommand")
        Resume Next
    End Sub

    ''' <summary>
    ''' Signs the password for a nonce. It takes the SHA-1 of the ASCII password as lowercase hex,
    ''' then the MD5 of "nonce:sha1hex" after lower-casing, and returns 32 lowercase hex characters.
    ''' For example, nonce "123" with SHA-1 hex h gives the MD5 of "123:h".
    ''' </summary>
    Public Function GetPassword(sPassword As String, sNonce As String)
        On Error GoTo errorHandler

        Dim Enc As System.Text.Encoder = System.Text.Encoding.ASCII.GetEncoder()
        Dim oMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim oSHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider()
        Dim ResultFirstPass As Byte()
        Dim ResultSecondPass As Byte()
        Dim Buf01 As Byte()
        Dim Buf02 As Byte()
        Dim sBuf As System.Text.StringBuilder
        Dim i As Integer

        ' ASCII encodes one byte per character, so the buffer length equals the string length.
        ReDim Buf01(sPassword.Length - 1)
        Enc.GetBytes(sPassword.ToCharArray(), 0, sPassword.Length, Buf01, 0, True)
        ResultFirstPass = oSHA1.ComputeHash(Buf01)
        sBuf = New System.Text.StringBuilder()
        For i = 0 To ResultFirstPass.Length - 1
            sBuf.Append(ResultFirstPass(i).ToString("x2"))
        Next
        ' LCase applies to the nonce as well as the hex digest.
        sPassword = LCase(sNonce & ":" & sBuf.ToString)

        ReDim Buf02(sPassword.Length - 1)
        Enc.GetBytes(sPassword.ToCharArray(), 0, sPassword.Length, Buf02, 0, True)
        ResultSecondPass = oMD5.ComputeHash(Buf02)
        sBuf = New System.Text.StringBuilder()
        For i = 0 To ResultSecondPass.Length - 1
            sBuf.Append(ResultSecondPass(i).ToString("x2"))
        Next
        Return LCase(sBuf.ToString)
errorHandler:
        DealError(Err.Description & " @ GetPassword")
        Resume Next
    End Function

End Class

''' <summary>
''' Holds the version constants. GetVersion joins Major and Minor, and GetVersionFull also appends
''' Revision.
''' </summary>
Module modVersion
    Public Const Major = "3.0"
    Public Const Minor = 13
    Public Const Revision = 18195
    ''' <summary>
    ''' The Version of the Equipment.
    ''' </summary>
    Public Function GetVersion() As String
        ' With Minor 13 the result is "3.0.13".
        Return Major & "." & Minor
    End Function
    ''' <summary>
    ''' The full version of the Equipment.
    ''' </summary>
    Public Function GetVersionFull() As String
        ' With these constants the result is "3.0.13.18195".
        Return Major & "." & Minor & "." & Revision
    End Function
End Module
