Imports System.Threading
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConfigureTests
    ' Finds the open dialog, lets the action fill and close it.
    Private Shared Sub OnDialog(aAction As Action(Of Form))
        Dim tWorker As New Thread(Sub()
                                      For i As Integer = 1 To 200
                                          Thread.Sleep(50)
                                          If Application.OpenForms.Count > 0 Then
                                              Dim fForm As Form = Application.OpenForms(0)
                                              fForm.Invoke(Sub() aAction(fForm))
                                              Exit Sub
                                          End If
                                      Next
                                  End Sub)
        tWorker.IsBackground = True
        tWorker.Start()
    End Sub

    Private Shared Function Field(fForm As Form, sName As String) As Control
        Return fForm.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub OkHandsBackTheRecordWithThePasswordEncoded()
        Dim oEquipment As New equBroadsoft2.Equipment
        Dim sLoaded As String = ""
        OnDialog(Sub(f)
                     sLoaded = Field(f, "txtOCI").Text & "|" & Field(f, "txtUser").Text & "|" & Field(f, "txtPassword").Text
                     Field(f, "txtPassword").Text = "n3w"
                     DirectCast(Field(f, "OK"), Button).PerformClick()
                 End Sub)
        Dim pConfig As New dbPacket("Config", "IP=127.0.0.1,User=alice,Password=" & EncodeText("s3cret"))
        Dim rResult As dbResult = oEquipment.Configure(pConfig)
        Assert.Equal("127.0.0.1|alice|s3cret", sLoaded)
        Assert.Equal("SUCCESS", rResult.Status)
        Assert.Equal(EncodeText("n3w"), rResult.Value("Password"))
        Assert.Equal("alice", rResult.Value("User"))
    End Sub
End Class
