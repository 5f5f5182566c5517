Public Class ConnectTests
    <Fact>
    Public Sub ConnectOpensTheSessionAndAddsTheChannel()
        Using h As New Host
            h.Connect()
            h.WaitFor(Function(p) p("Values\Text") = "Session started")
            Assert.Single(h.Requests("POST /com.broadsoft.xsi-events/v2.0/channel"))
        End Using
    End Sub
End Class
