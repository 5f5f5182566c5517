' Stands in for the phone platform (which can't be had): starts its listeners on 127.0.0.1.
' Usage: XsiServer [--data users.xml] [--xsi-port 8011] [--http-port 80] [--oci-port 2208] [--keepalive 15]
Module Program
    Sub Main(aArgs As String())
        Dim sData As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.xml")
        Dim iXsi As Integer = 8011, iHttp As Integer = 80, iOci As Integer = 2208, iKeepAlive As Integer = 15
        For i As Integer = 0 To aArgs.Length - 2 Step 2
            Select Case aArgs(i)
                Case "--data" : sData = aArgs(i + 1)
                Case "--xsi-port" : iXsi = CInt(aArgs(i + 1))
                Case "--http-port" : iHttp = CInt(aArgs(i + 1))
                Case "--oci-port" : iOci = CInt(aArgs(i + 1))
                Case "--keepalive" : iKeepAlive = CInt(aArgs(i + 1))
            End Select
        Next
        Dim sServer As New XsiServer(sData)
        sServer.Start(iXsi, iHttp, iOci, iKeepAlive)
        Console.WriteLine("XSI-CTI on 127.0.0.1:" & iXsi & ", HTTP on 127.0.0.1:" & iHttp & ", OCI on 127.0.0.1:" & iOci)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
