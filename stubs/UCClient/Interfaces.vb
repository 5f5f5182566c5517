' Stands in for the host program's library UCClient (which can't be had): the interfaces the
' plug-in implements and calls.
Namespace UCClient.Interfaces

    Public Interface IEquipment
        Event EquipmentEvent(Events As dbPacket)
        Property DebugMode As Integer
        Function Configure(Config As dbPacket) As dbResult
        Function Monitor(sDevice As String, sClassType As String, sUserId As String) As dbResult
        Function Snapshot(sDevice As String) As dbResult
        Function Unmonitor(sDevice As String, sUserId As String) As dbResult
        Function ConnectionCommand(Packet As dbPacket) As dbResult
        Sub ProcessResponse(sRequestId As String, xPacket As dbPacket)
        Sub ProcessFeatureEvent(sDevice As String, sEvent As String, xEvent As dbPacket)
        Sub DialAuto(state As Object)
        Sub PostEquipmentInformation(sText As String)
        Sub PostEquipmentError(sText As String)
        Sub PostEquipmentState(sState As String)
        Sub PostEquipmentEvent(sEvent As String, Optional Vars As dbPacket = Nothing)
    End Interface

    Public Interface IBranding
        Function GetText(sKey As String, Optional sDefault As String = "") As String
    End Interface

End Namespace
