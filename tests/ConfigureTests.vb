Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The settings dialog, shown for real (under Xvfb on CI).
Public Class ConfigureTests
    ' Once the dialog is shown, gives it to the action on its own thread.
    Private Shared Sub OnDialog(aAction As Action(Of Form))
        ' Windows Forms starts up here first, so that the watching thread does not race its start-up.
        Using New Form
        End Using
        ' Polls every 50 ms for at most 200 rounds, about ten seconds; if no visible form appears,
        ' the worker gives up and the action never runs.
        Dim tWorker As New Thread(Sub()
                                      For i As Integer = 1 To 200
                                          Thread.Sleep(50)
                                          If Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).Visible Then
                                              ' The extra wait gives the shown dialog time to fill
                                              ' its fields before the action reads them.
                                              Thread.Sleep(200)
                                              Dim fForm As Form = Application.OpenForms(0)
                                              ' Invoke runs the action on the form's own UI
                                              ' thread, the only thread its controls may be
                                              ' touched from, and holds the worker until the
                                              ' action finishes.
                                              fForm.Invoke(Sub() aAction(fForm))
                                              Exit Sub
                                          End If
                                      Next
                                  End Sub)
        ' As a background thread, a worker still polling cannot keep the test process alive.
        tWorker.IsBackground = True
        tWorker.Start()
    End Sub

    Private Shared Function Field(fForm As Form, sName As String) As Control
        ' The search includes nested controls; indexing (0) throws if no control has that name.
        Return fForm.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub OkHandsBackTheNewRecordWithThePasswordEncoded()
        Dim sLoaded As String = ""
        OnDialog(Sub(f)
                     sLoaded = Field(f, "txtOCI").Text & "|" & Field(f, "txtUser").Text & "|" & Field(f, "txtPassword").Text
                     Field(f, "txtPassword").Text = "n3w"
                     DirectCast(Field(f, "OK"), Button).PerformClick()
                 End Sub)
        ' Configure shows the dialog while the worker started above fills it in. The password goes
        ' in through EncodeText, yet the dialog shows it as plain text.
        Dim rResult As dbResult = New equBroadsoft2.Equipment().Configure(New dbPacket("Config", "IP=127.0.0.1,User=alice,Password=" & EncodeText("s3cret")))
        Assert.Equal("127.0.0.1|alice|s3cret", sLoaded)
        Assert.Equal("SUCCESS", rResult.Status)
        Assert.Equal(EncodeText("n3w"), rResult.Value("Password"))
        Assert.Equal("alice", rResult.Value("User"))
    End Sub

    <Fact>
    Public Sub CancelLeavesTheRecord()
        Dim bShown As Boolean = False
        OnDialog(Sub(f)
                     bShown = True
                     Field(f, "txtUser").Text = "mallory"
                     DirectCast(Field(f, "Cancel"), Button).PerformClick()
                 End Sub)
        Dim pConfig As New dbPacket("Config", "IP=127.0.0.1,User=alice,Password=" & EncodeText("s3cret"))
        Dim rResult As dbResult = New equBroadsoft2.Equipment().Configure(pConfig)
        Assert.True(bShown)
        ' On Cancel the packet comes back exactly as it went in; the edit to txtUser is discarded.
        Assert.Equal(pConfig.OuterXml, rResult.Packet.OuterXml)
    End Sub
End Class
