Imports Microsoft.Win32

''' <summary>Drives Equipment as the host does, against the platform's stand-in started for the test.</summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly Server As XsiServer
    Public ReadOnly Equipment As New equBroadsoft2.Equipment
    Private ReadOnly m_Events As New List(Of dbPacket)

    ''' <summary>Settings given as "key=value,..." override the third-party defaults.</summary>
    Public Sub New(Optional sSettings As String = "", Optional bServer As Boolean = True)
        If bServer Then
            Server = New XsiServer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.xml"))
            Server.Start(8011, 80, 2208, 3600)
        End If
        AddHandler Equipment.EquipmentEvent, Sub(p)
                                                  SyncLock m_Events
                                                      m_Events.Add(p)
                                                  End SyncLock
                                              End Sub
        Equipment.Initialize(New dbPacket("Settings", "Server=http://127.0.0.1:8011/com.broadsoft.xsi-actions,User=admin@example.com,Password=adminpass," & sSettings))
    End Sub

    Public Sub Connect()
        Equipment.Connect()
        WaitFor(Function(p) p("Values\State") = "CONNECTED")
    End Sub

    Public Sub LoadDirectory()
        Equipment.GetDirectory()
        WaitFor(Function(p) p("Event") = "Directory")
    End Sub

    Public Sub Monitor(ParamArray aDevices As String())
        For Each sDevice As String In aDevices
            Equipment.Monitor(sDevice, "", "")
            WaitFor(Function(p) p("Device") = sDevice AndAlso p("State") = "ONHOOK")
        Next
    End Sub

    ''' <summary>Connected, directory loaded and the devices monitored.</summary>
    Public Shared Function Ready(sSettings As String, ParamArray aDevices As String()) As Host
        Dim hHost As New Host(sSettings)
        hHost.Connect()
        hHost.LoadDirectory()
        hHost.Monitor(aDevices)
        Return hHost
    End Function

    Public Function Command(sValues As String) As dbResult
        Return Equipment.ConnectionCommand(New dbPacket("Packet", sValues))
    End Function

    Public Function Feature(sValues As String) As dbResult
        Return Equipment.FeatureCommand(New dbPacket("Packet", sValues))
    End Function

    ''' <summary>The connection event of the device in that state; its Connection names the call.</summary>
    Public Function CallState(sDevice As String, sState As String, Optional sEvent As String = "Update", Optional iAfter As Integer = 0) As dbPacket
        Return WaitFor(Function(p) p("Entity") = "CONNECTION" AndAlso p("Device") = sDevice AndAlso p("Event") = sEvent AndAlso (sEvent = "Remove" OrElse p("State") = sState), iAfter)
    End Function

    ''' <summary>The first event, after the first iAfter ones, so far or within 10 seconds, that the test accepts.</summary>
    Public Function WaitFor(fTest As Func(Of dbPacket, Boolean), Optional iAfter As Integer = 0) As dbPacket
        Dim dUntil As Date = Date.Now.AddSeconds(10)
        Do
            Dim pFound As dbPacket = Events.Skip(iAfter).FirstOrDefault(Function(p) fTest(p))
            If pFound IsNot Nothing Then Return pFound
            If Date.Now > dUntil Then Throw New Xunit.Sdk.XunitException("No such event among: " & String.Join(vbLf, Events.ConvertAll(Function(p) p.OuterXml)))
            Thread.Sleep(50)
        Loop
    End Function

    Public Function Events() As List(Of dbPacket)
        SyncLock m_Events
            Return New List(Of dbPacket)(m_Events)
        End SyncLock
    End Function

    ''' <summary>The requests the platform received, as "METHOD uri", that hold the text.</summary>
    Public Function Requests(sText As String) As List(Of String)
        SyncLock Server.Platform.Requests
            Return Server.Platform.Requests.FindAll(Function(r) InStr(r, sText, CompareMethod.Text) > 0)
        End SyncLock
    End Function

    ''' <summary>Those requests once there are at least iCount of them, or after 5 seconds.</summary>
    Public Function WaitForRequests(sText As String, iCount As Integer) As List(Of String)
        Dim dUntil As Date = Date.Now.AddSeconds(5)
        While Requests(sText).Count < iCount AndAlso Date.Now < dUntil
            Thread.Sleep(50)
        End While
        Return Requests(sText)
    End Function

    ''' <summary>Runs the test, then removes the registry values a failed login or licence writes.</summary>
    Public Shared Sub RestoringRegistry(aTest As Action)
        Try
            aTest()
        Finally
            Using kKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\UC", True)
                If kKey IsNot Nothing Then kKey.DeleteValue("PasswordFail", False)
            End Using
            Registry.CurrentUser.DeleteSubKeyTree("Software\Classes\Evtavan", False)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Equipment.Disconnect()
        If Server IsNot Nothing Then Server.Stop()
    End Sub
End Class
