' Callbacks that each take one state object. DialAuto sends the same Talk PUT request for a call
' twice, with pauses, and NextMonitor calls Monitor with "#Next". Both report errors through
' Common.DealError, then carry on.
Imports System.Web
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    Public Sub DialAuto(state As Object) Implements UCClient.Interfaces.IEquipment.DialAuto
        On Error GoTo ErrorHandler
        GoTo SkipError
' Resume Next continues after the failing statement, so a failed first request still lets the
' second one run.
ErrorHandler: Call Common.DealError(Err.Description & " @ DialAuto")
        Resume Next
SkipError:
        ' Element 0 of state is the device and element 1 is the call ID.
        Dim strDevice As String = state(0)
        Dim strCallID As String = state(1)

        Call Threading.Thread.Sleep(500)
        Call SendCommand("Talk", "$ANSWER-" & strDevice & "-" & strCallID, strDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & strCallID & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
        Call Threading.Thread.Sleep(1000)
        Call SendCommand("Talk", "$ANSWER-" & strDevice & "-" & strCallID, strDevice, "PUT", "/" & m_XsiActions & "/v2.0/user/{USER}/calls/" & strCallID & "/Talk", "<params xsi:type=""xsd:string"" xmlns="""" /><payload xmlns=""""></payload>", 0)
    End Sub

    Public Sub NextMonitor(state As Object)
        On Error GoTo ErrorHandler
        GoTo SkipError
ErrorHandler: Call Common.DealError(Err.Description & " @ NextMonitor")
        Resume Next
SkipError:
        Me.Monitor("#Next", "", "")
    End Sub
End Class
