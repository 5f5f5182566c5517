' Helper routines for the Equipment class. Callbacks take an untyped state object and raise
' EquipmentEvent or run ConnectionCommand, either at once or after a delay the packet carries.
' Monitor and snapshot requests made while one is already running are queued in
' semicolon-separated strings and later taken back one at a time. The file also holds digit and
' letter filters, per-device debug logging and the configuration dialog.
Imports System.Threading
Imports UCClient

Partial Public Class Equipment
    Implements UCClient.Interfaces.IEquipment

    Private WithEvents m_Session1 As ClientTcpSession
    Private WithEvents m_Session2 As ClientTcpSession
    Private WithEvents NopTimer As System.Threading.Timer

    Public Sub RaisePoolEvent(state As Object)
        ' Every routine here uses this pattern: the GoTo skips the handler, and on any error
        ' DealError logs the message with the routine name, then Resume Next continues at the
        ' statement after the failing one.
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  RaisePoolEvent")
        Resume Next
SkipError:

        Dim Events As dbPacket = DirectCast(state, dbPacket)

        RaiseEvent EquipmentEvent(Events)
    End Sub

    Public Sub RaiseDelayEvent(state As Object)
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  RaiseDelayEvent")
        Resume Next
SkipError:

        Dim Events As dbPacket = DirectCast(state, dbPacket)

        ' Blocks the calling thread for the packet's Delay value, in milliseconds, before raising
        ' the event; state must be a dbPacket with a Delay entry.
        Threading.Thread.Sleep(Events("Delay"))
        RaiseEvent EquipmentEvent(Events)
    End Sub

    Public Sub RaiseDelayCommand(state As Object)
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  RaiseDelayCommand")
        Resume Next
SkipError:

        Dim Events As dbPacket = DirectCast(state, dbPacket)

        Threading.Thread.Sleep(Events("Delay"))
        ConnectionCommand(Events)
    End Sub

    Public Sub SendDialedDigit(state As Object)
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  SendDialedDigit")
        Resume Next
SkipError:

        Dim Connection As Connection = DirectCast(state, Connection)
        Dim dialedDigits As String
        dialedDigits = Connection("DialedDigits")
        If Len(dialedDigits) = 0 Then Exit Sub
        Dim manualEvent As New ManualResetEvent(False)
        ' The event is never set, so this is a plain 3-second wait that lets more digits arrive.
        manualEvent.WaitOne(3000, False)
        manualEvent.Close()
        If UCase(Connection("Values\State")) = "CONNECTED" Then Exit Sub
        ' If the digit string changed length during the wait, the digits are not posted; only a
        ' string that stayed the same length for 3 seconds is sent as CalledTel.
        If Len(dialedDigits) <> Len(Connection("DialedDigits")) Then Exit Sub

        PostConnectionEvent(Connection("Device"), Connection.Id, Connection("State"), New dbValues("CalledTel=" & dialedDigits))
    End Sub

    Protected Function DigitsOnly(Txt As String, Optional AllowSpace As Boolean = False) As String
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  basGlobal.DigitsOnly")
        Resume Next
SkipError:

        DigitsOnly = ""
        ' Example: "(555) 123-4567" gives "5551234567", or "(555) 1234567" with AllowSpace,
        ' because the brackets precede digits, the space is kept once and the dash is dropped.
        Do While Len(Txt)
            If InStr("0123456789*#", Left(Txt, 1)) Then DigitsOnly &= Left(Txt, 1)
            ' A symbol from ".()+" is kept only if the next non-space character is a digit; the
            ' appended "x" makes an empty remainder fail this test, so trailing symbols are
            ' dropped.
            If (AllowSpace And InStr(".()+", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0) Then DigitsOnly &= Left(Txt, 1)
            ' Spaces collapse to one, and the leading " " stops a space from starting the result.
            If AllowSpace And Left(Txt, 1) = " " And (Right(" " & DigitsOnly, 1) <> " ") Then DigitsOnly &= " "
            Txt = Mid(Txt, 2)
        Loop
    End Function

    Protected Function AlphaOnly(Txt As String, Optional AllowSpace As Boolean = False) As String
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & "  @  basGlobal.AlphaOnly")
        Resume Next
SkipError:

        AlphaOnly = ""
        Do While Len(Txt) > 0
            ' The test ignores case, but each letter keeps its original case.
            If InStr("abcdefghijklmnopqrstuvwxyz", Left(Txt, 1), CompareMethod.Text) Then AlphaOnly &= Left(Txt, 1)
            If AllowSpace And Left(Txt, 1) = " " And (Right(" " & AlphaOnly, 1) <> " ") Then AlphaOnly &= " "
            Txt = Mid(Txt, 2)
        Loop
    End Function

    Public Function MonitorWaitCheck(ByRef sDevice As String, ByRef sClassType As String) As Boolean
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & " @ Equipment.MonitorWaitCheck")
        Resume Next
SkipError:

        ' True tells the caller not to start a monitor now. "#Next" takes the first
        ' "device,class;" entry, so "101,A;102,B;" gives "101" and "A" and leaves "102,B;". An
        ' empty queue clears MonitorWait. Any other call while busy queues the device; otherwise
        ' the busy flag is set and False is returned.
        If (sDevice = "#Next") Then
            sDevice = Left(MonitorTodo, InStr(MonitorTodo & ";", ";") - 1)
            MonitorTodo = Mid(MonitorTodo, InStr(MonitorTodo & ";", ";") + 1)
            sClassType = Mid(sDevice, InStr(sDevice & ",", ",") + 1)
            sDevice = Left(sDevice, InStr(sDevice & ",", ",") - 1)
            If Len(sDevice) = 0 Then
                MonitorWait = False
                Return True
            End If
        Else ' if monitorWait then todo.add device
            If MonitorWait Then
                MonitorTodo &= sDevice & "," & sClassType & ";"
                Return True
            End If
        End If
        MonitorWait = True
        Return False
    End Function

    Public Function SnapshotWaitCheck(ByRef sDevice As String) As Boolean
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & " @ Equipment.SnapshotWaitCheck")
        Resume Next
SkipError:

        ' Same queueing as MonitorWaitCheck, but each entry holds only a device.
        If (sDevice = "#Next") Then
            sDevice = Left(SnapshotTodo, InStr(SnapshotTodo & ";", ";") - 1)
            SnapshotTodo = Mid(SnapshotTodo, InStr(SnapshotTodo & ";", ";") + 1)
            If Len(sDevice) = 0 Then
                SnapshotWait = False
                Return True
            End If
        Else ' if Snapshot then todo.add device
            If SnapshotWait Then
                SnapshotTodo &= sDevice & ";"
                Return True
            End If
        End If
        SnapshotWait = True
        Return False
    End Function

    Public Sub DebugOutput(sDevice As String, sText As String)
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & " @ Equipment.DebugOutput")
        Resume Next
SkipError:

        ' Logs only at debug level 3 or higher.
        If m_Debug < 3 Then Exit Sub
        ' From here on, file errors are skipped silently instead of being reported.
        On Error Resume Next

        ' Each device has its own file; "/", "*" and "@" are replaced so the device name can be
        ' used as a file name.
        Dim filePath As String = m_DebugDir & "Dev" & Replace(Replace(sDevice, "/", "_"), "*", "-") & ".txt"
        filePath = Replace(filePath, "@", "_")
        ' A log over 10,000,000 bytes is deleted and starts again empty.
        If IO.File.Exists(filePath) AndAlso FileLen(filePath) > 10000000 Then Kill(filePath)
        My.Computer.FileSystem.WriteAllText(filePath, Now.ToString & "  " & sText & vbNewLine, True)
    End Sub

    Property DebugMode As Integer Implements Interfaces.IEquipment.DebugMode
        Get
            Return m_Debug
        End Get
        Set(value As Integer)
            m_Debug = value
            ' Setting the mode also points logging at the Log folder under the application
            ' directory and creates it if needed.
            m_DebugDir = My.Application.Info.DirectoryPath & "\Log\"
            On Error Resume Next
            If Not My.Computer.FileSystem.DirectoryExists(m_DebugDir) Then MkDir(m_DebugDir)
        End Set
    End Property

    Public Function Configure(Config As dbPacket) As UCClient.dbResult Implements Interfaces.IEquipment.Configure
        On Error GoTo ErrorHandler : GoTo SkipError
ErrorHandler:
        Common.DealError(Err.Description & " @ Configure")
        Resume Next
SkipError:

        Dim ConfigForm As New frmConfig
        ' ConfigTemp is set before the modal dialog opens and read after it closes; whatever it
        ' holds then is returned with SUCCESS.
        ConfigTemp = Config
        ConfigForm.ShowDialog()
        ConfigForm.Dispose()
        Return New dbResult("SUCCESS", ConfigTemp)
    End Function

End Class
