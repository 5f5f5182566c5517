' Carries out one requested telephony feature, chosen by the packet's "Feature" value, against the
' XSI service and a cached contact list. Do-not-disturb, forwarding, availability and
' outgoing-as-call-center settings are queued with SendCommand and answered with SUCCESS straight
' away. Call history, contact save and contact delete go through SendCommandSync and wait for the
' service's reply. Searches read only the cached contacts in m_EntDevices, which SAVE and DELETE
' keep up to date. Call history calls FeatureCommand again with a Search packet to match each
' number to a cached contact.
#Region "Imports"
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web
Imports System.Threading
Imports System.Windows.Forms
Imports UCClient
Imports UCClient.Common
#End Region

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

#Region "Accepted Commands - Synchronous (return Success-Pending, Error, No)"
    ''' <summary>
    ''' Every path returns a dbResult: SUCCESS with or without data, or FAILURE with a reason code,
    ''' and any runtime error ends at dbErr.
    ''' </summary>
    Public Function FeatureCommand(Packet As dbPacket) As dbResult

        ' Any runtime error is logged and the command fails with its description.
        On Error GoTo dbErr

        ' Device and State are read once here and passed to the branches that send settings.
        Dim Device As String = Packet.Value("Device")
        Dim State As String = Packet.Value("State")

        Dim pPacket As dbPacket

        ' The feature name is compared in upper case, so "dnd" and "DND" pick the same branch.
        Select Case UCase(Packet.Value("Feature"))
            Case "DND"
                ' An empty State or "OFF" in any case turns do-not-disturb off, and any other
                ' value turns it on.
                If Len(State) = 0 Or UCase(State) = "OFF" Then
                    SendCommand("DoNotDisturb", "$DND", Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/services/donotdisturb", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                        "<payload xmlns=""""><DoNotDisturb xmlns=""http://schema.broadsoft.com/xsi""><active>false</active></DoNotDisturb></payload>", 0)
                Else
                    SendCommand("DoNotDisturb", "$DND", Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/services/donotdisturb", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                        "<payload xmlns=""""><DoNotDisturb xmlns=""http://schema.broadsoft.com/xsi""><active>true</active></DoNotDisturb></payload>", 0)
                End If
            Case "FORWARD"
                ' Forwarding is off for an empty State or "OFF", and otherwise State itself is
                ' sent as the forward-to number.
                If Len(State) = 0 Or UCase(State) = "OFF" Then
                    SendCommand("CallForwardingAlways", "$FORWARD", Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/services/callforwardingalways", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                        "<payload xmlns=""""><CallForwardingAlways xmlns=""http://schema.broadsoft.com/xsi""><active>false</active></CallForwardingAlways></payload>", 0)
                Else
                    ' SecurityElement.Escape turns XML-special characters such as & and < into
                    ' entities, so the number can't break the payload. For example, State "0123"
                    ' sends active true with forwardToPhoneNumber 0123.
                    SendCommand("CallForwardingAlways", "$FORWARD", Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/services/callforwardingalways", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                        "<payload xmlns=""""><CallForwardingAlways xmlns=""http://schema.broadsoft.com/xsi""><active>true</active>" & _
                            "<forwardToPhoneNumber>" & System.Security.SecurityElement.Escape(State) & "</forwardToPhoneNumber>" & _
                            "</CallForwardingAlways></payload>", 0)
                End If
            Case "AVAILABILITY"
                ' If the availability service isn't enabled, no request is sent, but the command
                ' still reaches the shared SUCCESS return.
                If m_HasAvailability Then
                    Select Case UCase(Packet.Value("Availability"))
                        ' BUSY and WEBINAR both set the same Busy profile. Each key includes the
                        ' device, so requests for different devices get different keys.
                        Case "BUSY", "WEBINAR"
                            SendCommand("Profile", "$AVAILABILITY-BUSY:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""><Profile xmlns=""http://schema.broadsoft.com/xsi"">Busy</Profile></payload>", 0)
                        Case "AWAY"
                            SendCommand("Profile", "$AVAILABILITY-AWAY:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""><Profile xmlns=""http://schema.broadsoft.com/xsi"">Available Out Of Office</Profile></payload>", 0)
                        Case "AVAILABLE"
                            SendCommand("Profile", "$AVAILABILITY-AVAILABLE:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""><Profile xmlns=""http://schema.broadsoft.com/xsi"">Available In Office</Profile></payload>", 0)
                        Case "UNAVAILABLE"
                            SendCommand("Profile", "$AVAILABILITY-UNAVAILABLE:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""><Profile xmlns=""http://schema.broadsoft.com/xsi"">Unavailable</Profile></payload>", 0)
                        ' NONE sends an empty Profile marked xs:nil, which clears the profile
                        ' instead of setting one.
                        Case "NONE"
                            SendCommand("Profile", "$AVAILABILITY-NONE:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns="""">" & _
                                    "<Profile xmlns=""http://schema.broadsoft.com/xsi"" xs:nil=""true"" xmlns:xs=""http://www.w3.org/2001/XMLSchema-instance""></Profile>" & _
                                    "</payload>", 0)
                        ' Any other value, including an empty one, is treated as AVAILABLE.
                        Case Else
                            SendCommand("Profile", "$AVAILABILITY-AVAILABLE:" & Device, Device, "PUT", _
                                "/" & m_XsiActions & "/v2.0/user/{USER}/services/commpilotexpress/profile", _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""><Profile xmlns=""http://schema.broadsoft.com/xsi"">Available In Office</Profile></payload>", 0)
                    End Select
                End If
            Case "OUTGOINGAS"
                ' Turning outgoing calls on needs both a display name and a call-center id. If
                ' either is empty, the feature is switched off instead.
                If Len(Packet.Value("Name")) > 0 And Len(Packet.Value("CallCenter")) > 0 Then
                    SendCommand("CallCenter", "$OUTGOINGAS-" & Device, Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/Services/CallCenter", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                            "<payload xmlns=""""><CallCenter xmlns=""http://schema.broadsoft.com/xsi"">" & _
                            "<makeOutgoingCallsAsCallCenter>true</makeOutgoingCallsAsCallCenter>" & _
                            "<outgoingCallDNIS><serviceUserId>" & System.Security.SecurityElement.Escape(Packet.Value("CallCenter")) & "</serviceUserId>" & _
                            "<name>" & System.Security.SecurityElement.Escape(Packet.Value("Name")) & "</name></outgoingCallDNIS>" & _
                            "</CallCenter></payload>", 0)
                Else
                    SendCommand("CallCenter", "$OUTGOINGAS-" & Device, Device, "PUT", _
                        "/" & m_XsiActions & "/v2.0/user/{USER}/Services/CallCenter", _
                        "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                        "<payload xmlns=""""><CallCenter xmlns=""http://schema.broadsoft.com/xsi"">" & _
                        "<makeOutgoingCallsAsCallCenter>false</makeOutgoingCallsAsCallCenter>" & _
                        "</CallCenter></payload>", 0)
                    Exit Select
                End If

            Case "CALLHISTORY"
                Dim Dev As String = Packet.Value("Device")
                Dim x As dbPacket
                ' The Enhanced flag defaults to 0, which requests the plain call logs. A true
                ' value requests the enhanced logs from a different endpoint.
                If IsTrue(Packet.Value("Enhanced", 0)) Then
                    x = SendCommandSync("enhancedcalllog", Dev, "GET", "/" & m_XsiActions & "/v2.0/user/{USER}/directories/enhancedcalllogs", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                Else
                    x = SendCommandSync("calllog", Dev, "GET", "/" & m_XsiActions & "/v2.0/user/{USER}/directories/calllogs", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
                End If
                ' SendCommandSync returning Nothing is reported as a timeout, before any parsing
                ' starts.
                If IsNothing(x) Then Return New dbResult("FAILURE", "TIMEOUT")

                Dim l As New dbPacket("Result", "HideDuration=Yes")
                Dim e As dbPacket = l.SubPacket("Entities", True)

                Dim r As dbPacket
                Dim num As String

                Dim a As Integer

                ' Choose picks the a-th item of each list, so the three tables stay aligned. For
                ' example, a=2 gives list "received", direction IN and party Caller, and only a=3
                ' (missed) sets Missed to 1.
                For a = 1 To 3
                    Dim listName As String = Choose(a, "placed", "received", "missed")
                    Dim direction As String = Choose(a, "OUT", "IN", "IN")
                    Dim party As String = Choose(a, "Called", "Caller", "Caller")
                    Dim offset As Integer

                    For Each Entry As dbPacket In x.SubPacket("xsp:payload\CallLogs\" & listName).SubPackets
                        r = New dbPacket("ConnectionHistory")
                        offset = -Val(Mid(Entry.Value("Time"), 24))
                        r.Value("Start") = CDate(Entry.Value("Time")).AddHours(offset)
                        ' Start ends up as the entry's time parsed by CDate and converted to
                        ' universal time.
                        r.Value("Start") = CDate(Entry.Value("Time")).ToUniversalTime
                        r.Value("DurationTotal") = 0
                        r.Value("Direction") = direction

                        num = Entry.Value("phoneNumber")
                        ' Appending "x" keeps Left safe when the number is empty. A leading "+" is
                        ' replaced by the international access prefix, so "+441234" with prefix
                        ' "00" becomes "00441234" before DigitsOnly.
                        If Left(num & "x", 1) = "+" Then
                            num = Packet.Value("InternationalAccess") & Mid(num, 2)
                        End If
                        num = DigitsOnly(num, False)

                        ' A recursive Search finds the cached contact for this number. Its name
                        ' and Id, if there is a match, are used in place of the log's own name.
                        pPacket = New dbPacket
                        pPacket.Value("Feature") = "Search"
                        pPacket.Value("Filter\Telephone") = num
                        pPacket.Value("Filter\InternationalAccess") = Packet.Value("InternationalAccess")
                        Dim Person As dbResult = FeatureCommand(pPacket)

                        r.Value("CallHistory\" & party & "Tel") = num
                        ' The log's own name is the fallback when the search finds nothing.
                        ' Semicolons become commas and a leading ", " is dropped, so "; Smith"
                        ' becomes "Smith".
                        Dim name As String = Replace(Person.Value("Entities\#1\Name", Entry.Value("name")), ";", ",")
                        If Left(name, 2) = ", " Then name = Mid(name, 3)
                        ' Names equal to either placeholder string are stored blank.
                        r.Value(party & "Contact\Name") = IIf(name = "Name Unavailabl", "", IIf(name = "Unavailable", "", name))
                        r.Value(party & "Contact\Id") = Person.Value("Entities\#1\Id")
                        r.Value(party & "Contact\ForeignId") = Person.Value("Entities\#1\Id")
                        r.Value("CallHistory\Missed") = IIf(a = 3, "1", "0")

                        e.Append(r)
                    Next
                Next
                ' Entries from all three lists are collected into one list and then ordered by
                ' Start.
                e.Sort("Start", False)

                Return New dbResult("SUCCESS", l)
            Case "SEARCH", "SHOWCONTACT"
                Dim Who As String = WordsOnly(Packet.Value("Filter\Who"), True)
                Dim Tel As String = DigitsOnly(Packet.Value("Filter\Telephone"), False)
                Dim Id As String = Packet.Value("Id", Packet.Value("Filter\Id"))
                Dim Local As String = Packet.Value("Filter\StdAccess")
                Dim Dial As String = Packet.Value("Filter\InternationalAccess")
                Dim CallingCountryCode As String = Packet.Value("Filter\CountryCallingCode")
                ' With no name words given, matching is done by number only.
                Dim OnlyNum As Boolean = Len(Who) = 0
                Dim Alt As String
                Dim Word As String

                ' At least one of name, telephone or Id is needed; otherwise the search is
                ' refused.
                If Len(Who & Tel & Id) = 0 Then Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")

                ' The international prefix is removed first, then the local trunk prefix. For
                ' example, Dial "00" turns "00441234" into "441234". Local "0" turns "01234" into
                ' "1234", but it leaves "441234" alone.
                If Len(Tel) > 0 Then
                    If Len(Dial) > 0 AndAlso Left(Tel, Len(Dial)) = Dial Then
                        Tel = Mid(Tel, Len(Dial) + 1)
                    End If

                    If Len(Local) > 0 AndAlso Left(Tel, Len(Local)) = Local Then
                        Tel = Mid(Tel, Len(Local) + 1)
                    End If
                End If

                Dim l As New dbPacket("Result")
                Dim e As dbPacket = l.SubPacket("Entities", True)
                Dim PacketEx As dbPacket
                ' The lock keeps the cached contacts from changing while they are read and copied.
                SyncLock m_EntDevices
                    If Len(Id) > 0 Then
                        ' A lookup by Id appends the cached entry itself, with no copy and no
                        ' DisplayName.
                        e.Append(m_EntDevices.Packet.SubPacket(Id))
                    Else
                        'Search for contact name
                        Dim dName As String = Left(Who, InStr(Who & ",", ",") - 1)
                        ' The XPath keeps entities that have any descendant whose upper-cased text
                        ' contains Tel. An empty Tel matches every entity that has child elements.
                        For Each PacketEx In m_EntDevices.Packet.SubPackets("//*[.//*[contains(translate(.,'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ'), '" & Tel & "')]]")
                            ' TelSearch is a comma-delimited list, as built by SAVE (",digits,").
                            ' The number must follow a comma, prefixed by Local, Dial or the
                            ' country code. It must also end at a comma, except for origin AB,
                            ' where a prefix match is enough. For example, ",441234567," matches
                            ' Tel "1234567" with country code "44".
                            If OnlyNum Then
                                Alt = ","
                                Select Case UCase(Packet.Value("Filter\Origin"))
                                    Case "AB" : Alt = ""
                                End Select
                                If InStr(PacketEx.Value("TelSearch"), "," & Local & Tel & Alt) > 0 OrElse _
                                    InStr(PacketEx.Value("TelSearch"), "," & Dial & Tel & Alt) > 0 OrElse _
                                    InStr(PacketEx.Value("TelSearch"), "," & CallingCountryCode & Tel & Alt) > 0 Then
                                Else
                                    Continue For
                                End If
                            Else
                                ' Every comma-separated word must appear right after a comma in
                                ' Search, ignoring case. The first word that is missing jumps past
                                ' the Append, so that entity is skipped.
                                For Each Word In Who.Split(",")
                                    If InStr(1, PacketEx.Value("Search"), "," & Word, CompareMethod.Text) = 0 Then
                                        GoTo CheckedAllEntries
                                    End If
                                Next
                            End If
                            ' The clone gets DisplayName set without changing the cached entry.
                            Dim PacketEx2 As dbPacket = PacketEx.Clone("")
                            PacketEx2.Value("DisplayName") = PacketEx2.Value("Name")
                            e.Append(PacketEx2)
CheckedAllEntries:
                        Next
                    End If
                End SyncLock

                ' An empty result, for a name, a number or an Id, is reported as NODATA rather
                ' than an empty success.
                If e.Count = 0 Then
                    Return New dbResult("FAILURE", "NODATA")
                End If

                Return New dbResult("SUCCESS", l)

            Case "CREATECONTACT"
                ' Only a template entity with Source Personal is returned. Nothing is sent to the
                ' service.
                Return New dbResult("SUCCESS", UCDatabase.StringToPacket("<Packet><Entities><Entity><Source>Personal</Source></Entity></Entities></Packet>"))

            Case "SAVE"
                Dim Id, Reference As String
                Dim Result As dbPacket
                Dim Request As dbPacket
                Dim ContactCompany As String

                ' Both the contact name and the first phone number must be non-blank after
                ' trimming, before anything is deleted.
                If Len(Trim(Packet.Value("Values\Contact"))) = 0 Or Len(Trim(Packet.Value("Values\Telephone\Phone1"))) = 0 Then
                    Return New dbResult("FAILURE", "MISSINGPARAMETER")
                End If

                ' New contacts get a local id from a running counter, so m_NextId 7 gives "p8".
                Id = Packet.Value("Id")
                If Len(Id) = 0 Then
                    m_NextId += 1
                    Id = "p" & m_NextId
                Else
                    ' For an existing contact, the cached name is the reference used in the delete
                    ' URL. The delete reply isn't checked, and the new entry is posted next.
                    Reference = m_EntDevices.Packet.Value(Id & "\name")
                    If Len(Reference) > 0 Then
                        'Delete Contact first
                        Result = SendCommandSync("Personal", "", "DELETE", _
                                "/" & m_XsiActions & "/v2.0/user/" & m_SysUser & "/directories/personal/" & Reference, _
                                "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                                "<payload xmlns=""""></payload>", 0)
                    End If
                End If

                Request = New dbPacket("Personal")
                Request.Attribute("xmlns") = "http://schema.broadsoft.com/xsi"
                ' Any "; " inside the contact becomes ", ", and the company is appended after ";
                ' ". For example, Contact "Smith; Ann" with Company "Acme" gives "Smith, Ann;
                ' Acme".
                ContactCompany = Replace(Packet.Value("Values\Contact"), "; ", ", ") & IIf(Len(Packet.Value("Values\Company")) > 0, "; " & Packet.Value("Values\Company"), "")
                ' Only the contact name and the first phone number are sent to the service.
                Request.Value("entry\name", True) = Packet.Value("Values\Contact")
                Request.Value("entry\number", True) = Packet.Value("Values\Telephone\Phone1")

                Result = SendCommandSync("Personal", "", "POST", _
                    "/" & m_XsiActions & "/v2.0/user/" & m_SysUser & "/directories/personal", _
                    "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                    "<payload xmlns="""">" & Request.OuterXml & "</payload>", 0)
                If IsNothing(Result) Then Return New dbResult("FAILURE", "TIMEOUT")

                ' Either an OK or a Created reply counts as success. The cached entry under Id is
                ' then replaced with one rebuilt locally.
                If UCase(Result.Value("Reason")) = "OK" Or UCase(Result.Value("Reason")) = "CREATED" Then
                    Result = New dbPacket(Id)
                    Result.Value("Id") = Id
                    Result.Value("ShortName") = Request.Value("entry\number")
                    Result.Value("Name") = FixUniName(Request.Value("entry\name"))
                    ' ContactCompany is split at the first "; ", so "Smith, Ann; Acme" gives
                    ' Contact "Smith, Ann" and Company "Acme". With no company, Mid runs past the
                    ' end and Company is blank.
                    Result.Value("Contact", True) = Left(ContactCompany, InStr(ContactCompany & "; ", "; ") - 1)
                    Result.Value("Company", True) = Mid(ContactCompany, InStr(ContactCompany & "; ", "; ") + 2)
                    Result.Value("Telephone\Phone1") = Result.Value("ShortName")
                    ' Search and TelSearch use the comma-led formats that the SEARCH branch tests.
                    ' Name "Ann Smith" with number "0123" gives ",Ann,Smith,0123" and ",0123,".
                    Result.Value("Search") = RemoveBrackets("," & Replace(Result.Value("Name"), " ", ",") & "," & Result.Value("ShortName"))
                    Result.Value("TelSearch") = "," & DigitsOnly(Result.Value("ShortName"), False) & ","
                    Result.Value("Source") = "Personal"
                    Result.Value("Ignore") = "1"

                    m_EntDevices.Packet.SubPacket(Id, True) = Result
                    Return New dbResult("SUCCESS", Result)
                Else
                    ' A refused change posts the contact it replaced back as it was.
                    If Len(Reference) > 0 Then
                        Request.Value("entry\name") = Reference
                        Request.Value("entry\number") = m_EntDevices.Packet.Value(Id & "\ShortName")
                        SendCommandSync("Personal", "", "POST", _
                            "/" & m_XsiActions & "/v2.0/user/" & m_SysUser & "/directories/personal", _
                            "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                            "<payload xmlns="""">" & Request.OuterXml & "</payload>", 0)
                    End If
                    ' A combined contact-and-company text longer than 40 characters fails as
                    ' DATAERROR. Other failures pass on the service's Summary, or SummaryEnglish
                    ' when Summary is absent.
                    If Len(ContactCompany) > 40 Then
                        Return New dbResult("FAILURE", "DATAERROR", "")
                    Else
                        Return New dbResult("FAILURE", "UNDERLYING", Result.Value("xsp:payload\ErrorInfo\Summary", Result.Value("xsp:payload\ErrorInfo\SummaryEnglish")))
                    End If
                End If


            Case "DELETE"
                Dim Id, Reference As String
                Dim Result As dbPacket

                Id = Packet.Value("Id")
                ' Only contacts that are in the cache with a name can be deleted. Any other Id
                ' returns NODATA without calling the service.
                Reference = m_EntDevices.Packet.Value(Id & "\name")
                If Len(Reference) > 0 Then
                    Result = SendCommandSync("Personal", "", "DELETE", _
                            "/" & m_XsiActions & "/v2.0/user/" & m_SysUser & "/directories/personal/" & Reference, _
                            "<params xsi:type=""xsd:string"" xmlns="""" />" & _
                            "<payload xmlns=""""></payload>", 0)
                    If IsNothing(Result) Then Return New dbResult("FAILURE", "TIMEOUT")

                    ' The cached entry is removed only when the platform answers OK; a refusal is
                    ' reported with the platform's summary.
                    If UCase(Result.Value("Reason")) = "OK" Then
                        ' After removing the entry, the branch falls through to the shared SUCCESS
                        ' return.
                        m_EntDevices.Remove(Id)
                    Else
                        Return New dbResult("FAILURE", "UNDERLYING", Result.Value("xsp:payload\ErrorInfo\Summary", Result.Value("xsp:payload\ErrorInfo\SummaryEnglish")))
                    End If
                Else
                    'Entry not found
                    Return New dbResult("FAILURE", "NODATA")
                End If

            ' Any unrecognised feature name, including an empty one, is refused.
            Case Else
                'Command not supported
                Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
        End Select

        ' Settings commands and successful deletes return here without data. For queued settings,
        ' SUCCESS means only that the request was queued.
        Return New dbResult("SUCCESS")
        Exit Function

' Errors are logged with the method name added, and the caller gets UNDERLYING with the error's
' description.
dbErr:
        Common.DealError(Err.Description & " @ FeatureCommand")
        Return New dbResult("FAILURE", "UNDERLYING", Err.Description)
    End Function

#End Region

End Class
