' Exposes the equipment's properties and loads its extension directory. GetProperty answers keyed
' queries from the configuration, profile and service packets, and SetProperty stores
' host-supplied values and branding-driven settings. Initialize keeps a copy of the configuration
' that later reads of m_Config rely on. Directory loading starts in GetDirectory (through
' SendCommand or FetchDirectory) or in GetDirectory_Http, which queues GetDirectory_Worker on the
' thread pool. The worker pages the directory over HTTP, builds "Extensions" entries, may refresh
' m_Profile and m_EntDevices, and posts a "Directory" event.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Threading

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    Public Function GetProperty(ByVal sProperty As String) As Object
        On Error GoTo Err_Handler
        ' Keys are upper-cased first, so matching ignores case; any unlisted key reaches Case Else
        ' and returns Nothing.
        Select Case UCase(sProperty)
            Case "CONFIGURATION"
                Return m_Config
            Case "STATUS"
                Return "TODO"
            Case "CAPABILITIES"
                ' Starts from a fixed comma-separated list of Name=Yes/No flags; the branches
                ' below overwrite single flags by name.
                Dim item As New UCClient.dbPacket("Capabilities", "Departments=Yes," _
                                & "BlindTransfer=Yes," _
                                & "ClearHold=Yes," _
                                & "Conference=Yes," _
                                & "Deflect=Yes," _
                                & "Pickup=Yes," _
                                & "VoiceMail=No," _
                                & "Volume=No," _
                                & "Direction=Yes," _
                                & "Equipment=Yes," _
                                & "Dtmf=No")
                ' Get configuration from PBX
                If m_FirstParty Then
                    ' Each flag is a Boolean joined to "" and so stored as its text form; a
                    ' service missing from m_Services reads as "0". Agent is set if either
                    ' call-centre service is enabled.
                    item.Value("Agent") = (IsTrue(m_Services.Value("CallCenterStandardUser", "0")) Or IsTrue(m_Services.Value("CallCenterProUser", "0"))) & ""
                    item.Value("Availability") = IsTrue(m_Services.Value("CommPilotExpress", "0")) & ""
                    item.Value("Dnd") = IsTrue(m_Services.Value("DoNotDisturb", "0")) & ""
                    item.Value("Forward") = IsTrue(m_Services.Value("CallForwardingAlways", "0")) & ""
                    item.Value("Pickup") = IsTrue(m_Services.Value("DirectedCallPickup", "0")) & ""
                    item.Value("Location") = "Yes"
                End If
                ' 4Com Hosted does not have conference and consult
                If UCase(m_Config.Value("PBXFullType")) = "4COM HOSTED" Then
                    item.Value("Conference") = "No"
                    item.Value("Consult") = "No"
                End If
                Return item
            Case "PROFILE"
                Return m_Profile
            Case "SERVICES"
                Return m_Services
            Case "OUTGOINGS"
                Return m_Outgoings
            Case "LOCATIONNUMBER"
                ' Joins "+", the profile's country code and number, e.g. country code "44" and
                ' number "1234567890" give "+441234567890".
                Return "+" & m_Profile.Value("CountryCode") & m_Profile.Value("Details\Number")
            Case "LOCKEDSTATES"
                Return "Away,Busy,Unavailable,DND"
            ' Each AVAILABILITYTEXT key maps a state name to its display text; an empty state
            ' ("AVAILABILITYTEXT:") is treated like NONE.
            Case "AVAILABILITYTEXT:AVAILABILITY"
                Return "CommPilot Express"
            Case "AVAILABILITYTEXT:AVAILABLE"
                Return "Available: In Office"
            Case "AVAILABILITYTEXT:AWAY"
                Return "Available: Out of office"
            Case "AVAILABILITYTEXT:BUSY"
                Return "Busy"
            Case "AVAILABILITYTEXT:UNAVAILABLE"
                Return "Unavailable"
            Case "AVAILABILITYTEXT:NONE", "AVAILABILITYTEXT:"
                Return "None"
            Case "AVAILABILITYTEXT:DND"
                Return "Do not disturb"
            Case "SOFTPHONELICENSE"
                ' Test for phone license
                Dim res As String = GetOCILicense("SOFTPHONE")
                ' Any non-empty license text counts as licensed; an empty one returns FAILURE with
                ' NOPERMISSION and the message with its '<1>' placeholder as written.
                If Len(res) > 0 Then
                    Return New UCClient.dbResult("SUCCESS")
                Else
                    Return New UCClient.dbResult("FAILURE", "NOPERMISSION", "The '<1>' license is required for this feature.")
                End If

            Case Else
        End Select
        Return Nothing
Err_Handler:
        ' Resume Next carries on at the statement after the one that failed instead of leaving the
        ' function.
        DealError(Err.Description & " @ GetProperty")
        Resume Next
    End Function

    Public Sub SetProperty(ByVal sProperty As String, ByVal oValue As Object)
        On Error GoTo Err_Handler
        ' Keys are matched upper-cased; an unknown key is ignored.
        Select Case UCase(sProperty)
            Case "DEVICES"
                ' oValue is late bound here and must expose packet.clone.xmlelement; this replaces
                ' the same m_EntDevices that GetDirectory_Worker rebuilds for first-party users.
                m_EntDevices = New UCClient.Entities(DirectCast(oValue.packet.clone.xmlelement, XmlElement), Nothing)
            Case "EWS"
                m_EWS = oValue
            Case "LICENSING"
                m_Licensing = oValue
            Case "LICENSE"
                m_LicenseRequired = oValue
            Case "SERIAL"
                m_Serial = oValue
            Case "INTERNATIONAL"
                m_IntCode = oValue
            Case "COUNTRY"
                m_Country = oValue
            Case "AREA"
                m_AreaCode = oValue
            Case "BRANDING"
                m_Branding = DirectCast(oValue, UCClient.Interfaces.IBranding)
                If Not m_Branding Is Nothing Then
                    ' The current user agent is the fallback when branding has no UserAgent text;
                    ' "%v" is then replaced, ignoring case, with GetVersionFull().
                    m_UserAgent = m_Branding.GetText("UserAgent", m_UserAgent)
                    m_UserAgent = Replace(m_UserAgent, "%v", GetVersionFull(), , , vbTextCompare)
                    ' Only SERVICECHECK, PAGER and SERVICE change m_Licensing; any other value
                    ' keeps what an earlier LICENSING call stored, and a later LICENSING call
                    ' overrides what is set here.
                    Select Case UCase(m_Branding.GetText("Licensing"))
                        Case "SERVICECHECK"
                            m_Licensing = "SERVICECHECK"
                            ' SERVICECHECK and SERVICE also read the PbxLicenseTapi text; PAGER
                            ' leaves m_FirstPartyLicenseT unchanged.
                            m_FirstPartyLicenseT = m_Branding.GetText("PbxLicenseTapi")
                        Case "PAGER"
                            m_Licensing = "PAGER"
                        Case "SERVICE"
                            m_Licensing = "SERVICE"
                            m_FirstPartyLicenseT = m_Branding.GetText("PbxLicenseTapi")
                        Case Else
                    End Select
                End If
            Case Else
                End Select
        Exit Sub
Err_Handler:
        DealError(Err.Description & " @ GetProperty")
        Resume Next
    End Sub
    Public Function Initialize(Config As UCClient.dbPacket) As UCClient.dbResult 

        On Error GoTo Err_Handler
        ' Event pooling is on when the process command line contains "-EventPool", compared
        ' without regard to case.
        m_EventPool = InStr(Command, "-EventPool", CompareMethod.Text) > 0
        If m_EventPool Then
            DiagnosticsOutput("EventPool", "", "", "")
        End If

        ' The stored clone is what GetProperty returns for CONFIGURATION and reads for
        ' PBXFullType.
        m_Config = Config.Clone
        m_Debug = IsTrue(m_Config.Value("Debug"))
        Return New UCClient.dbResult("SUCCESS")

Err_Handler:
        DealError(Err.Description & " @ Initialize")
        Resume Next
    End Function


    Public Function GetDirectory() As UCClient.dbResult
        On Error GoTo Err_Handler
        PostEquipmentInformation("Fetching directory: Extensions")

        ' Every fetch restarts at row 1.
        m_DirectoryRow = 1

        ' AUTO mode first asks for the user profile through SendCommand, tagged "$AUTODIRECTORY";
        ' other modes page the named directory through FetchDirectory.
        If m_DirectoryMode = "AUTO" Then
            SendCommand("profile", "$AUTODIRECTORY", "", "GET", "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/profile", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
        Else
            FetchDirectory(m_DirectoryMode, m_DirectoryRow, 1)
        End If
        ' PENDING is returned at once; the directory itself is not part of this result.
        Return New UCClient.dbResult("PENDING")

Err_Handler:
        DealError(Err.Description & " @ GetDirectory")
        Resume Next
    End Function

    Public Function GetDirectory_Http() As UCClient.dbResult
        On Error GoTo Err_Handler
        PostEquipmentInformation("Fetching directory: Extensions")
        ' The worker runs on a thread-pool thread and reports through PostEquipmentEvent, so the
        ' caller only gets PENDING here.
        ThreadPool.QueueUserWorkItem(AddressOf GetDirectory_Worker)
        Return New UCClient.dbResult("PENDING")
Err_Handler:
        DealError(Err.Description & " @ GetDirectory")
        Resume Next
    End Function
    ''' <summary>
    ''' 0 when no worker is fetching, 1 while one is; set by Interlocked.Exchange and cleared at the
    ''' end of GetDirectory_Worker.
    ''' </summary>
    Private _directoryFetchActive As Integer

    Public Sub GetDirectory_Worker(state As Object)
        On Error GoTo Err_Handler

        ' Can be called multiple times by server
        ' Ensure only thread is active at a time
        If Interlocked.Exchange(_directoryFetchActive, 1) = 1 Then Exit Sub
        ' The same system credentials go on every page, on the profile request and on any
        ' redirected request.
        Dim creds As New NetworkCredential(m_SysUser, m_SysPassword)
        Dim HttpWReq As HttpWebRequest
        Dim sreader As StreamReader
        Dim HttpWResp As HttpWebResponse
        Dim stream As Stream
        Dim responseText As String

        Dim exten, userId, domain, DisplayName As String
        Dim packet As UCClient.dbPacket
        Dim Directory As New UCClient.dbPacket("Directory")

        Dim extnSection As UCClient.dbPacket
        extnSection = Directory.SubPacket("Extensions", True)

        Dim res As UCClient.dbPacket
        Dim startRow As Integer = 1
        Dim maxResults As Integer = 100
        Dim totalRecords As Integer = 10000

        ' Get domain name from system login
        domain = Mid(m_SysUser, InStr(m_SysUser & "@", "@") + 1)
        If Len(domain) = 0 Then
            domain = m_PbxDomain
        End If

        ' totalRecords starts at 10000 only so the first page is fetched. Each page then replaces
        ' it with totalAvailableRecords. With 250 records and 100 per page, the pages start at 1,
        ' 101 and 201, and the loop stops at 301; with 101 records, the second page starts at 101.
        ' A missing count reads as 0 and ends the loop after one page.
        While startRow <= totalRecords
            HttpWReq = WebRequest.Create(m_http & m_Ip & "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/directories/" & m_DirectoryMode & "?results=" & maxResults & "&start=" & startRow)
            HttpWReq.Method = "GET"
            HttpWReq.Credentials = creds
            ' Automatic redirects are off so a 302 can be followed by hand below, with the
            ' credentials set on the new request.
            HttpWReq.AllowAutoRedirect = False
            ' A request that fails leaves no response, which ends the paging.
            HttpWResp = Nothing
            HttpWResp = HttpWReq.GetResponse()

            If HttpWResp Is Nothing Then
                Exit While
            Else
                If HttpWResp.StatusCode = HttpStatusCode.Found Then
                    ' Redirected
                    HttpWReq = WebRequest.Create(HttpWResp.Headers("Location"))
                    HttpWReq.Method = "GET"
                    HttpWReq.Credentials = creds
                    HttpWResp.Close()
                    HttpWResp = Nothing
                    HttpWResp = HttpWReq.GetResponse()
                    If HttpWResp Is Nothing Then Exit While
                End If

                stream = HttpWResp.GetResponseStream
                ' GetEncoding(0) is the system ANSI code page; code page 1252 is swapped for
                ' 28591, which maps every byte 0–255 to the character with that same code.
                Dim readEncoding As Encoding = Encoding.GetEncoding(0)
                If readEncoding.CodePage = 1252 Then
                    readEncoding = Encoding.GetEncoding(28591)
                End If
                sreader = New StreamReader(stream, readEncoding)
                responseText = sreader.ReadToEnd

                sreader.Close()
                stream.Close()
                HttpWResp.Close()

                res = UCClient.UCDatabase.StringToPacket(responseText)

                ' Check number of records
                totalRecords = Val(res.Value("totalAvailableRecords"))

                ' Rename enterprise directory to group directory
                res.SubPacket("enterpriseDirectory").Rename("groupDirectory")

                ' Append result to extension section
                For Each packet In res.SubPacket("groupDirectory", False).SubPackets
                    ' Only DirectoryDetails entries that have an extension become lines; each
                    ' line's packet name and Id are "d" plus the extension.
                    If UCase(packet.Name) <> "DIRECTORYDETAILS" Then Continue For
                    If Len(packet.Value("extension")) = 0 Then Continue For
                    exten = packet.Value("extension")
                    Dim line As UCClient.dbPacket = New UCClient.dbPacket("d" & exten)

                    line.Value("Id") = "d" & exten
                    line.Value("ShortName") = exten

                    DisplayName = packet.Value("firstName")
                    ' When the first and last names are equal only one is used, so first and last
                    ' "Reception" give "Reception" rather than "Reception Reception".
                    If DisplayName <> packet.Value("lastName") Then
                        DisplayName = Trim(DisplayName & " " & packet.Value("lastName"))
                    End If
                    line.Value("Name") = FixUniName(DisplayName)

                    userId = packet.Value("userId")
                    ' User ids without a domain get the one worked out above.
                    If InStr(userId, "@") = 0 Then userId &= "@" & domain
                    line.Value("UserId") = userId

                    ' IIf evaluates both arguments; m_GroupAsDept picks the group id over the
                    ' department detail.
                    line.Value("Department") = FixUniName(IIf(m_GroupAsDept, packet.Value("GroupId"), packet.Value("additionalDetails\department")))
                    line.Value("Tenant") = packet.Value("GroupId")
                    line.Value("DDI") = packet.Value("number")
                    line.Value("Mobile") = packet.Value("additionalDetails\Mobile")
                    line.Value("Location\DisplayName") = packet.Value("additionalDetails\location")
                    line.Value("Email") = packet.Value("additionalDetails\emailAddress")
                    line.Value("Contact") = line.Value("Name")
                    line.Value("Telephone\Extension") = line.Value("ShortName")
                    line.Value("Telephone\DDI") = line.Value("DDI")
                    line.Value("Telephone\Mobile") = line.Value("Mobile")
                    ' For name "Front Desk" and extension 201 this gives ",Front,Desk,201" before
                    ' RemoveBrackets.
                    line.Value("Search") = RemoveBrackets("," & Replace(line.Value("Name"), " ", ",") & "," & line.Value("ShortName"))
                    ' Each number is bounded by commas on both sides, e.g. ",201,,," when the DDI
                    ' and mobile are empty.
                    line.Value("TelSearch") = "," & DigitsOnly(line.Value("ShortName"), False) & "," & DigitsOnly(line.Value("DDI"), False) & "," & DigitsOnly(line.Value("Mobile"), False) & ","
                    line.Value("Source") = [Proper](m_DirectoryMode, False)

                    extnSection.Append(line)
                Next
                ' Advances by the page's numberOfRecords, or by maxResults (100) when that value
                ' is missing.
                startRow += Val(res.Value("numberOfRecords", maxResults))

            End If
        End While

        ' If first party get the user profile
        If m_FirstParty Then
            ' The profile request repeats the same manual-redirect handling as the directory
            ' pages; its parsed packet replaces m_Profile, which GetProperty uses for PROFILE and
            ' LOCATIONNUMBER.
            HttpWReq = WebRequest.Create(m_http & m_Ip & "/" & m_XsiActions & "/v2.0/user/" & m_DirUser & "/profile")
            HttpWReq.Method = "GET"
            HttpWReq.Credentials = creds
            HttpWReq.AllowAutoRedirect = False
            HttpWResp = Nothing
            HttpWResp = HttpWReq.GetResponse()

            If HttpWResp IsNot Nothing Then
                If HttpWResp.StatusCode = HttpStatusCode.Found Then
                    ' Redirected
                    HttpWReq = WebRequest.Create(HttpWResp.Headers("Location"))
                    HttpWReq.Method = "GET"
                    HttpWReq.Credentials = creds
                    HttpWResp.Close()
                    HttpWResp = Nothing
                    HttpWResp = HttpWReq.GetResponse()
                End If
            End If
            If HttpWResp IsNot Nothing Then
                stream = HttpWResp.GetResponseStream
                Dim profileEncoding As Encoding = Encoding.GetEncoding(0)
                If profileEncoding.CodePage = 1252 Then
                    profileEncoding = Encoding.GetEncoding(28591)
                End If
                sreader = New StreamReader(stream, profileEncoding)
                responseText = sreader.ReadToEnd

                sreader.Close()
                stream.Close()
                HttpWResp.Close()

                res = UCClient.UCDatabase.StringToPacket(responseText)


                ' Get user profile
                m_Profile = res
            End If
            ' Device entities are rebuilt from a clone of the extensions section and sorted by
            ' Name under a lock on the new object; m_mrLocal is then signalled. Both happen only
            ' for first-party users.
            m_EntDevices = New UCClient.Entities(extnSection.Clone.xmlelement, Nothing)
            SyncLock m_EntDevices
                m_EntDevices.FastSort("Name", True)
            End SyncLock
            m_mrLocal.Set()
        End If
        ' post result

        PostEquipmentEvent("Directory", Directory)
        ' Clearing the flag lets the next GetDirectory_Worker call run; Resume Next in the error
        ' handler lets execution reach this line after a failure.
        _directoryFetchActive = 0
        Exit Sub
Err_Handler:
        Dim errDescription As String = Err.Description
        ' The failure text is also shown to the user through PostEquipmentInformation before
        ' DealError logs it.
        PostEquipmentInformation("Directory failed: " & errDescription)
        DealError(Erl() & " @ GetDirectory_Worker")
        Resume Next
    End Sub

End Class
