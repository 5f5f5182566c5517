' SEARCH and SHOWCONTACT over a directory handed in with SetProperty DEVICES, and personal contacts.
Public Class SearchTests
    ''' <summary>
    ''' Builds an Equipment that is never initialized or connected, with two directory entries, d200
    ''' and d201. For a name "A B" with extension 200, Search is ",A,B,200" and TelSearch is
    ''' ",200,442071230200,", which gives the name and number searches below their words and full
    ''' numbers.
    ''' </summary>
    Private Shared Function Equipment() As equBroadsoft2.Equipment
        Dim oEquipment As New equBroadsoft2.Equipment
        Dim eDevices As New Entities
        For Each sName As String In {"Alice Archer", "Bob Baker"}
            Dim sExtension As String = If(sName = "Bob Baker", "201", "200")
            Dim pEntry As New dbPacket("d" & sExtension, "Id=d" & sExtension & ",Name=" & sName & ",ShortName=" & sExtension)
            pEntry("Search") = "," & Replace(sName, " ", ",") & "," & sExtension
            pEntry("TelSearch") = "," & sExtension & ",442071230" & sExtension & ","
            eDevices.Add(pEntry)
        Next
        oEquipment.SetProperty("DEVICES", eDevices)
        Return oEquipment
    End Function

    ''' <summary>
    ''' Returns the failure Reason or the found Ids joined by commas, so a single string comparison
    ''' covers both outcomes.
    ''' </summary>
    Private Shared Function Search(oEquipment As equBroadsoft2.Equipment, sValues As String) As String
        Dim rResult As dbResult = oEquipment.FeatureCommand(New dbPacket("Packet", sValues))
        If Not rResult.Success Then Return rResult.Reason
        Return String.Join(",", rResult.Entities.Select(Function(p) CStr(p("Id"))))
    End Function

    <Fact>
    Public Sub SearchByNameMatchesTheStartOfEveryWord()
        Dim oEquipment As equBroadsoft2.Equipment = Equipment()
        ' Each filter word is expected to match the start of some name word, in any order and any
        ' case, so "arch ALI" finds one entry.
        Dim rFound As dbResult = oEquipment.FeatureCommand(New dbPacket("Packet", "Feature=SEARCH,Filter\Who=arch ALI"))
        Assert.Equal("Alice Archer", rFound.FirstEntity("DisplayName"))
        ' "rcher" starts inside a word, so nothing matches.
        Assert.Equal("NODATA", Search(oEquipment, "Feature=SEARCH,Filter\Who=rcher"))
        ' A SEARCH with no filter at all is refused with COMMANDNOTSUPPORTED.
        Assert.Equal("COMMANDNOTSUPPORTED", Search(oEquipment, "Feature=SEARCH"))
    End Sub

    <Fact>
    Public Sub SearchByNumberStripsThePrefixes()
        Dim oEquipment As equBroadsoft2.Equipment = Equipment()
        ' The international access "00" is stripped, giving "442071230200", which is d200's full
        ' number.
        Assert.Equal("d200", Search(oEquipment, "Feature=SEARCH,Filter\Telephone=0044 20 7123 0200,Filter\InternationalAccess=00"))
        ' The trunk prefix "0" is replaced by the country code, so "020 7123 0201" becomes
        ' "442071230201".
        Assert.Equal("d201", Search(oEquipment, "Feature=SEARCH,Filter\Telephone=020 7123 0201,Filter\StdAccess=0,Filter\CountryCallingCode=44"))
        Assert.Equal("NODATA", Search(oEquipment, "Feature=SEARCH,Filter\Telephone=44207123"))
        ' With Origin=AB the same partial number that found nothing before matches both entries.
        Assert.Equal("d200,d201", Search(oEquipment, "Feature=SEARCH,Filter\Telephone=44207123,Filter\Origin=AB"))
    End Sub

    <Fact>
    Public Sub ShowContactById()
        Dim oEquipment As equBroadsoft2.Equipment = Equipment()
        Assert.Equal("d201", Search(oEquipment, "Feature=SHOWCONTACT,Id=d201"))
        ' An Id not in the directory gives NODATA.
        Assert.Equal("NODATA", Search(oEquipment, "Feature=SHOWCONTACT,Id=d999"))
    End Sub

    <Fact>
    Public Sub PersonalContactsAreSavedReplacedAndDeletedOnThePlatform()
        Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
            h.Connect()
            Dim rTemplate As dbResult = h.Feature("Feature=CREATECONTACT")
            ' CREATECONTACT answers with a template whose Source is Personal, without contacting
            ' the platform.
            Assert.Equal("SUCCESS|Personal", rTemplate.Status & "|" & rTemplate.Value("Entities\Entity\Source"))
            Dim rSaved As dbResult = h.Feature("Feature=SAVE,Values\Contact=Dan Driver,Values\Company=Acme,Values\Telephone\Phone1=555 0100")
            Assert.Equal("SUCCESS", rSaved.Status)
            Dim sId As String = rSaved.Value("Id")
            ' Mid skips the first 11 characters of Search to reach the phone part. TelSearch keeps
            ' only the digits, between commas.
            Assert.Equal("Dan Driver|Acme|,555 0100|,5550100,", rSaved.Value("Contact") & "|" & rSaved.Value("Company") & "|" & Mid(rSaved.Value("Search"), 12) & "|" & rSaved.Value("TelSearch"))
            Assert.Equal(sId, Search(h.Equipment, "Feature=SEARCH,Filter\Who=dan"))

            Assert.Equal("SUCCESS", h.Feature("Feature=SAVE,Id=" & sId & ",Values\Contact=Dan Driver,Values\Telephone\Phone1=555 0199").Status)
            ' A save with an existing Id deletes the platform's entry by its contact name, and
            ' exactly one such DELETE is expected.
            Assert.Single(h.Requests("DELETE /com.broadsoft.xsi-actions/v2.0/user/alice@example.com/directories/personal/Dan Driver"))
            Assert.Equal(sId, Search(h.Equipment, "Feature=SEARCH,Filter\Telephone=5550199"))

            Assert.Equal("SUCCESS", h.Feature("Feature=DELETE,Id=" & sId).Status)
            Assert.Equal("NODATA", Search(h.Equipment, "Feature=SHOWCONTACT,Id=" & sId))
            ' A second DELETE of the same Id finds nothing and gives NODATA.
            Assert.Equal("NODATA", h.Feature("Feature=DELETE,Id=" & sId).Reason)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndDeleteWithNoAnswerReportATimeout()
        Dim oEquipment As equBroadsoft2.Equipment = Equipment()
        ' With no server to answer, SAVE reports TIMEOUT and the contact is not added to the local
        ' directory.
        Assert.Equal("TIMEOUT", Search(oEquipment, "Feature=SAVE,Values\Contact=Dan Driver,Values\Telephone\Phone1=1"))
        Assert.Equal("NODATA", Search(oEquipment, "Feature=SEARCH,Filter\Who=dan"))
        Assert.Equal("TIMEOUT", Search(oEquipment, "Feature=DELETE,Id=d201"))
        ' The DELETE that timed out leaves d201 in the local directory.
        Assert.Equal("d201", Search(oEquipment, "Feature=SHOWCONTACT,Id=d201"))
    End Sub

    <Fact>
    Public Sub SaveReportsMissingValuesAndThePlatformsRefusal()
        Using h As New Host("FirstParty=1,User=alice@example.com,Password=alicepass")
            h.Connect()
            ' A contact with no telephone number is refused before any request, with
            ' MISSINGPARAMETER.
            Assert.Equal("MISSINGPARAMETER", h.Feature("Feature=SAVE,Values\Contact=Dan Driver").Reason)
            Dim sId As String = h.Feature("Feature=SAVE,Values\Contact=Dan Driver,Values\Telephone\Phone1=1").Value("Id")
            Dim rTwice As dbResult = h.Feature("Feature=SAVE,Values\Contact=Dan Driver,Values\Telephone\Phone1=2")
            ' The platform's refusal becomes UNDERLYING, with the platform's reason text in
            ' Description.
            Assert.Equal("UNDERLYING|An entry named Dan Driver exists", rTwice.Reason & "|" & rTwice.Description)
            Dim rLong As dbResult = h.Feature("Feature=SAVE,Values\Contact=Dan Driver,Values\Company=A company with a rather long name,Values\Telephone\Phone1=3")
            ' An over-long company name is reported as DATAERROR instead.
            Assert.Equal("DATAERROR", rLong.Reason)
            ' A change that is refused or incomplete keeps the saved contact on the platform, where DELETE finds it.
            Assert.Equal("UNDERLYING", h.Feature("Feature=SAVE,Id=" & sId & ",Values\Contact=Eve Evans; Acme,Values\Telephone\Phone1=4").Reason)
            Assert.Equal("MISSINGPARAMETER", h.Feature("Feature=SAVE,Id=" & sId & ",Values\Contact=Dan Driver").Reason)
            Assert.Equal("SUCCESS", h.Feature("Feature=DELETE,Id=" & sId).Status)
            Assert.Equal("NODATA", Search(h.Equipment, "Feature=SHOWCONTACT,Id=" & sId))
            ' A contact the platform no longer holds is not reported deleted.
            Dim eDevices As New Entities
            eDevices.Add(New dbPacket("p9", "Id=p9,Name=Nobody,ShortName=1"))
            h.Equipment.SetProperty("DEVICES", eDevices)
            ' p9 exists only in the local directory handed in as DEVICES, so the platform's answer
            ' to the delete is what gets reported.
            Dim rGone As dbResult = h.Feature("Feature=DELETE,Id=p9")
            Assert.Equal("UNDERLYING|No entry named Nobody", rGone.Reason & "|" & rGone.Description)
        End Using
    End Sub
End Class
