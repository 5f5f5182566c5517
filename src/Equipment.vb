' Keeps an equipment's table of live connections and turns equipment, device and connection
' changes into numbered event packets for listeners. The equipment and device posters stamp a
' shared wrapping counter and an entity tag on the packet, then hand it to RaisePoolEvent on the
' thread pool. PostConnectionEvent first finds or creates the matching slot in Connections. It
' matches by id, by a previous id, or by device and state, then merges the packet into that slot,
' stores the new state and raises the event immediately, on the pool or delayed. The GetConnection
' overloads search the same table and skip slots with an empty Id, so a slot that
' PostConnectionEvent has cleared is invisible to them and free for the next new call. Every
' method reports runtime errors through Common.DealError and then resumes at the next statement.
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class Equipment
    Implements IEquipment

    ''' <summary>
    ''' Slot 0 is never matched: the indexed lookups all start at 1, and the array grows by one slot
    ''' with ReDim Preserve only when no matching or free slot exists.
    ''' </summary>
    Public Connections(0) As Connection
    ''' <summary>
    ''' Shared by every poster below: it goes 1, 2, … 100000 and then wraps back to 1.
    ''' </summary>
    Private EventNo As Integer = 0

    Protected m_Id As String = ""
    Public m_Debug As Integer = 0
    Public m_DebugDir As String = ""
    Friend m_Config As New dbPacket
    Private MonitorWait As Boolean = False
    Private MonitorTodo As String = ""
    Private SnapshotWait As Boolean = False
    Private SnapshotTodo As String = ""
    Private m_Disconnect As Boolean = False
    Private m_EventPool As Boolean = False

    Public Event EquipmentEvent As IEquipment.EquipmentEventEventHandler Implements IEquipment.EquipmentEvent


    Private m_EntDevices As New Entities
    Private m_http As String = "http://"
    Private m_Ip As String = ""
    Private m_EWS As String = ""
    Private m_Port As Integer
    Private m_AppId As String = ""
    Private m_ChannelSetId As String = ""
    Private m_PbxDomain As String = ""
    Private m_ChannelId1 As String = ""
    Private m_ChannelId2 As String = ""
    Private m_Subscriptions As String = ","
    Private m_xSubscriptions As New dbPacket
    Private m_SubscriptionsTodo As String = ""
    Private m_Licensing As String = ""
    Private m_SysUser As String = ""
    Private m_SysPassword As String = ""
    Private m_DirectoryMode As String = ""
    Private m_NoPrefix As Boolean = False
    Private m_CommonMode As String = ""
    Private m_DirectoryRow As Integer
    Private m_DirUser As String = ""
    Private m_CallCenters As New dbPacket
    Private m_Profile As New dbPacket
    Private m_Outgoings As dbPacket = Nothing
    Private m_Services As New dbPacket
    Private m_Cred As String = ""
    Private m_SessionId1 As String = ""
    Private m_SessionId2 As String = ""
    Private m_Buffer As String
    Private m_LicenseRequired As String = "CLIENT,CRM"
    Private m_FirstPartyLicense1 As String = "XXX"
    Private m_FirstPartyLicense2 As String = "XXX"
    Private m_FirstPartyLicenseD As String = "XXX"
    Private m_FirstPartyLicenseP As String = "XXX"
    Private m_FirstPartyLicenseO As String = "XXX"
    Private m_FirstPartyLicenseS As String = "XXX"
    Private m_FirstPartyLicenseT As String = "XXX"
    Private m_IntCode As String = ""
    Private m_Country As String = ""
    Private m_AreaCode As String = ""
    Private m_Branding As IBranding
    Private m_UserAgent As String = "Connect " & GetVersionFull()
    Private m_XsiActions As String = "com.broadsoft.xsi-actions"
    Private m_XsiEvents As String = "com.broadsoft.xsi-events"
    Private m_PartnerId As String = ""
    Private m_SimpleMonitor As Boolean = False
    Private m_Minimal As Boolean = False
    Private m_Transfers As String = ","
    Private m_AnswerDialback As Boolean = False

    Private EventSynch As New System.Threading.ManualResetEvent(False)

    Private m_UseSsl As Boolean = False
    Private m_UseTls As Boolean = False
    Private m_ValidateCertificate As String = "*"
    Private m_Serial As String = ""

    Private m_FirstParty As Boolean = False
    Private m_Agent As Boolean = False

    Private m_mrLocal As New System.Threading.ManualResetEvent(False)
    Private m_Sync As New System.Threading.ManualResetEvent(False)
    Private m_SyncResp As dbPacket = Nothing
    Private m_HasAvailability As Boolean = False

    Private WithEvents m_Queue As New EventQueue(False)
    Private m_GroupAsDept As Boolean = False
    Private m_NextId As Integer = 0
    Private m_Slow As Boolean = False
    Private m_SecureMode As Boolean = False

    Dim m_SuppressDndRinging As Boolean = False

    Dim mrSend As New Object

    ''' <summary>
    ''' Built once per instance from a fixed prefix plus a fresh GUID from Common.GetGuid.
    ''' </summary>
    Dim sOCISessionId As String = "Connect:" & Common.GetGuid(False)
    Dim mrWaitLicense As New System.Threading.ManualResetEvent(False)
    Dim sOciLicense As String = ""
    Dim sOciNeeded As String = ""
    Dim xOciLicense As dbPacket = Nothing

    Public Sub PostEquipmentInformation(sText As String) Implements IEquipment.PostEquipmentInformation
        ' On a runtime error the handler reports it with the method name, and Resume Next
        ' continues with the statement after the one that failed.
        On Error GoTo ErrorHandler
        Dim Vars As New dbPacket

        Vars.Value("Values\Text") = sText

        ' The diagnostics output happens only when debugging is on, but DebugOutput below runs in
        ' every case.
        If m_Debug > 0 Then Common.DiagnosticsOutput(sText, "", "", "")

        DebugOutput("All", "Info: " & sText)
        PostEquipmentEvent("Information", Vars)
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostEquipmentInformation")
        Resume Next
    End Sub

    Public Sub PostEquipmentError(sText As String) Implements IEquipment.PostEquipmentError
        On Error GoTo ErrorHandler
        Dim Vars As New dbPacket

        Vars.Value("Values\Text") = sText
        ' Error events also carry a Translate flag, which information and state events do not set.
        Vars.Value("Translate") = "1"

        DebugOutput("Error", sText)
        PostEquipmentEvent("Error", Vars)
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostEquipmentError")
        Resume Next
    End Sub

    Public Sub PostEquipmentState(sState As String) Implements IEquipment.PostEquipmentState
        On Error GoTo ErrorHandler
        Dim Vars As New dbPacket

        Vars.Value("Values\State") = sState

        DebugOutput("All", "State: " & sState)
        PostEquipmentEvent("Update", Vars)
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostEquipmentState")
        Resume Next
    End Sub


    Public Sub PostEquipmentEvent(sEvent As String, Optional Vars As dbPacket = Nothing) Implements IEquipment.PostEquipmentEvent
        On Error GoTo ErrorHandler

        ' Cloning leaves the caller's packet untouched, because EventNo, Event and Entity are
        ' written into it and a pool thread reads it later.
        If Vars Is Nothing Then Vars = New dbPacket Else Vars = Vars.Clone("")

        ' Example: when EventNo is 99999 the next event gets 100000, and the one after that gets
        ' 1.
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "EQUIPMENT"

        DebugOutput("Event", sEvent & ": " & Vars.OuterXml)
        ' The caller returns before listeners see the event, because RaisePoolEvent runs on a pool
        ' thread.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostEquipmentEvent")
        Resume Next
    End Sub

    Public Sub PostDeviceEvent(sEvent As String, sDevice As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo ErrorHandler

        ' Unlike PostEquipmentEvent, this method writes the fields below into the caller's own
        ' packet, not a clone.
        If Vars Is Nothing Then Vars = New dbPacket

        ' An empty device name drops the event before an event number is used up.
        If Len(sDevice) = 0 Then Exit Sub
        EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
        Vars.Value("EventNo") = EventNo
        Vars.Value("Event") = sEvent
        Vars.Value("Entity") = "DEVICE"
        Vars.Value("Device") = sDevice

        DebugOutput(sDevice, sEvent & ": " & Vars.OuterXml)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostDeviceEvent")
        Resume Next
    End Sub

    Public Sub PostConnectionEvent(sDevice As String, ConnId As String, sState As String, Optional Vars As dbPacket = Nothing)
        On Error GoTo ErrorHandler
        ' Both ids are required. Neither a slot lookup nor an event happens without them.
        If Len(sDevice) = 0 Or Len(ConnId) = 0 Then Exit Sub
        Dim s As String

        If Vars Is Nothing OrElse Not Vars.Valid Then Vars = New dbPacket Else Vars = Vars.Clone("")

        ' State mapping: "CLEARED" gives Event Remove. "_RINGING" gives Event Private with
        ' Private\State "RINGING". "UPDATE" gives Update with no State. Any other value gives
        ' Update with State set to that value.
        If UCase(sState) = "CLEARED" Then
            Vars.Value("Event") = "Remove"
        ElseIf Left(sState, 1) = "_" Then
            Vars.Value("Event") = "Private"
            Vars.Value("Private\State") = Mid(sState, 2)
        Else
            Vars.Value("Event") = "Update"
            If UCase(sState) <> "UPDATE" Then
                Vars.Value("State") = sState
            End If
        End If
        Vars.Value("Device") = sDevice

        Dim sPreviousConnection As String = Vars.Value("PreviousConnection")

        Dim Erased As Integer
        Dim Dest As Integer
        If Len(ConnId) > 0 Then
            Erased = 0
            ' The scan stops with Dest on the slot whose Id equals ConnId. Along the way it
            ' remembers the first empty slot and, for a wildcard clear, clears matching slots. If
            ' nothing matches, the loop ends with Dest one past UBound.
            For Dest = 1 To UBound(Connections)
                If Connections(Dest).Id = ConnId Then Exit For
                ' A PreviousConnection lets an existing slot take the new ConnId. This happens
                ' when the slot's Id equals it, or when it has the form "#"+state (for example
                ' "#HELD") and the slot is on this device in that state.
                If Len(sPreviousConnection) > 0 Then
                    If Connections(Dest).Id = sPreviousConnection Then
                    ElseIf Left(sPreviousConnection, 1) = "#" Then
                        If Connections(Dest).Value("Device") = sDevice AndAlso Connections(Dest).Value("State") = Mid(sPreviousConnection, 2) Then
                        Else
                            GoTo Exists
                        End If
                    Else
                        GoTo Exists
                    End If

                    Connections(Dest).Value("Id") = ConnId
                    Exit For
                End If

Exists:
                ' A CLEARED with ConnId "*" clears every slot that has an Id on sDevice, or on any
                ' device when sDevice is "*". It does this by recursing with each slot's own id.
                ' Erased = -1 then ends this call after the loop.
                If UCase(sState) = "CLEARED" Then
                    If ConnId = "*" And Len(Connections(Dest).Id) > 0 Then
                        If sDevice = "*" Or Connections(Dest).Value("Device") = sDevice Then
                            PostConnectionEvent(Connections(Dest).Value("Device"), Connections(Dest).Id, "CLEARED")
                            Erased = -1
                        End If
                    End If
                End If
                ' Only the first empty slot is kept for reuse, and none is kept once a wildcard
                ' clear has happened.
                If Erased = 0 Then
                    If Len(Connections(Dest).Id) = 0 Then Erased = Dest
                End If

            Next

            If Erased = -1 Then Exit Sub

            If Dest > UBound(Connections) Then
                ' _NoCreate makes events for unknown connections be ignored instead of creating a
                ' slot.
                If Common.IsTrue(Vars.Value("_NoCreate")) Then Exit Sub

                ' An UPDATE for an unknown connection is dropped unless a PreviousConnection was
                ' given. In that case it is stored as CREATED.
                If UCase(sState) = "UPDATE" Then
                    If Len(sPreviousConnection) = 0 Then Exit Sub
                    sState = "CREATED"
                End If

                ' Example: with upper bound 3 and slot 2 empty, slot 2 is reused. With no empty
                ' slot, the array grows to 4 and slot 4 gets a new Connection.
                If Erased > 0 Then
                    Dest = Erased
                Else
                    ReDim Preserve Connections(Dest)
                    Connections(Dest) = New Connection
                End If

                Connections(Dest).Value("DynamicId") = Vars.Value("DynamicId")
                Connections(Dest).Value("Id") = ConnId
                Connections(Dest).Value("Start") = Now
                Connections(Dest).Value("Device") = sDevice

                Connections(Dest).Created = Now
            End If
        End If

        ' Once a slot is HIDDEN, every later event except CLEARED for it is swallowed.
        If sState <> "CLEARED" AndAlso Connections(Dest).Value("State") = "HIDDEN" Then
            Exit Sub
        End If

        ' Digits build up on the slot, unless it is already CONNECTED and Force is not set.
        ' SendDialedDigit is queued with the slot each time, and this path raises no connection
        ' event.
        If UCase(sState) = "DIALEDDIGIT" Then
            Dim bForce As Boolean = Common.IsTrue(Vars.Value("Force"))
            Dim sState1 As String = UCase(Connections(Dest).Value("State"))
            If bForce Or sState1 <> "CONNECTED" Then
                Connections(Dest).Value("DialedDigits") = Connections(Dest).Value("DialedDigits") & Vars.Value("Digit")
                Connections(Dest).Value("_DigitXfer") = "1"
            End If
            Threading.ThreadPool.QueueUserWorkItem(AddressOf SendDialedDigit, Connections(Dest))
        Else

            ' ACTIVE puts every other CONNECTED call on the device into HELDXFER. If this call was
            ' HELD or HELDXFER, its event reports it as CONNECTED; otherwise it keeps its state.
            If UCase(sState) = "ACTIVE" Then
                'Forcé dans le cas de Cisco
                sState = "UPDATE"
                ' Since sState becomes UPDATE, the state picked here reaches the slot through the
                ' merge below instead of through the explicit state assignment.
                Vars.Value("State") = Connections(Dest).Value("State")
                For Each c In Connections
                    ' Index 0 of Connections holds Nothing, and so can any slot never filled, so
                    ' this loop needs the check while the indexed loops start at 1.
                    If c Is Nothing Then Continue For

                    If c.Value("Device") = sDevice And c.Value("State") = "CONNECTED" And c.Id <> ConnId Then
                        PostConnectionEvent(sDevice, c.Id, "HELDXFER")
                    ElseIf c.Value("Device") = sDevice And (c.Value("State") = "HELD" Or c.Value("State") = "HELDXFER") And c.Id = ConnId Then
                        Vars.Value("State") = "CONNECTED"
                    End If
                Next c
            ElseIf UCase(sState) = "CONNECTED" Then
                ' Digits collected before the answer become CalledTel and are cleared. Example:
                ' digits "5", "1", "2" give CalledTel "512".
                s = Connections(Dest).Value("DialedDigits")
                If Len(s) > 0 Then
                    Vars.Value("CalledTel") = s
                    Connections(Dest).Value("DialedDigits") = ""
                End If
            End If

            ' The event names the connection through its Connection field, set below, so Id is
            ' blanked here. The event also carries the slot's DynamicId, not the caller's.
            Vars.Value("Id") = ""
            Vars.Value("Device") = sDevice
            Vars.Value("DynamicId") = Connections(Dest).Value("DynamicId")
            Connections(Dest).Merge(Vars, False)

            ' An explicit state is stored on the slot. For UPDATE or an empty state, the event
            ' instead reports the state the slot now holds.
            If Len(sState) > 0 And UCase(sState) <> "UPDATE" Then
                Connections(Dest).Value("State") = sState
            Else
                Vars.Value("State") = Connections(Dest).Value("State")
            End If

            ' Replacing the slot with a new Connection empties its Id, so lookups skip it and the
            ' next new connection can reuse it. HIDDEN keeps the slot but tells listeners to
            ' remove the call.
            If UCase(sState) = "CLEARED" Then
                Connections(Dest) = New Connection
            ElseIf UCase(sState) = "HIDDEN" Then
                Vars.Value("Event") = "Remove"
            End If

            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            Vars.Value("EventNo") = EventNo
            Vars.Value("Entity") = "CONNECTION"
            Vars.Value("Connection") = ConnId

            ' At debug level 5 or higher each connection gets its own log file, with / : * < > in
            ' the id replaced by _ to form the file name. Wildcard ids are not logged.
            If m_Debug > 4 And ConnId <> "*" Then My.Computer.FileSystem.WriteAllText(m_DebugDir & "Conn" & Replace(Replace(Replace(Replace(Replace(ConnId, "/", "_"), ":", "_"), "*", "_"), "<", "_"), ">", "_") & ".txt", Now.ToLongTimeString & "." & Now.Millisecond & ": " & Vars.OuterXml & vbCrLf, True)

            ' DontSend updates the slot but raises nothing. A positive Delay goes through
            ' RaiseDelayEvent on the pool. Otherwise m_EventPool decides between the pool and a
            ' direct call.
            If Common.IsTrue(Vars.Value("DontSend")) Then
                Exit Sub
            ElseIf Val(Vars.Value("Delay")) > 0 Then
                Threading.ThreadPool.QueueUserWorkItem(AddressOf RaiseDelayEvent, Vars)
            ElseIf m_EventPool Then
                Threading.ThreadPool.QueueUserWorkItem(AddressOf RaisePoolEvent, Vars)
            Else
                ' Raised on the calling thread, so listeners finish before this method returns.
                RaisePoolEvent(Vars)
            End If
        End If
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ PostConnectionEvent")
        Resume Next
    End Sub

    Public Function GetConnection(sDevice As String, ConnId As String) As Connection
        On Error GoTo ErrorHandler
        Dim Dest As Integer

        ' Returns Nothing for empty arguments or when no slot on sDevice matches.
        If Len(sDevice) = 0 OrElse Len(ConnId) = 0 Then Exit Function

        For Dest = 1 To UBound(Connections)
            If ((Connections(Dest) Is Nothing) OrElse (Len(Connections(Dest).Id) = 0)) Then Continue For
            If Connections(Dest).Value("Device") <> sDevice Then Continue For
            ' An id of "#"+state finds a call by state instead of by id when the device name
            ' itself does not start with "#". Example: GetConnection("201", "#HELD") returns the
            ' first HELD connection on device 201.
            If Left(ConnId, 1) = "#" AndAlso Left(sDevice, 1) <> "#" Then   'Recherche à partir du state
                If Connections(Dest).Value("State") = Mid(ConnId, 2) Then
                    Return Connections(Dest)
                End If
            Else
                If Connections(Dest).Id = ConnId Then Return Connections(Dest)
            End If
        Next
        Exit Function

ErrorHandler:
        Common.DealError(Err.Description & " @ GetConnection")
        Resume Next
    End Function

    Public Function GetConnection(sDevice As String, hDevice As UInteger) As Connection
        On Error GoTo ErrorHandler
        Dim Dest As Integer

        ' A handle of 0 never matches, so the method returns Nothing.
        If Len(sDevice) = 0 OrElse hDevice = 0 Then Exit Function

        For Dest = 1 To UBound(Connections)
            If ((Connections(Dest) Is Nothing) OrElse (Len(Connections(Dest).Id) = 0)) Then Continue For
            If Connections(Dest).Value("Device") <> sDevice Then Continue For

            ' The slot's Id is compared as a number, so Id "42" matches handle 42, and so does an
            ' Id like "42abc", because Val stops at the first non-digit.
            If Val(Connections(Dest).Id) = hDevice Then Return Connections(Dest)
        Next
        Exit Function

ErrorHandler:
        Common.DealError(Err.Description & " @ GetConnection")
        Resume Next
    End Function

End Class
