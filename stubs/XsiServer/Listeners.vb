' Stands in for the phone platform (which can't be had): its three ports on 127.0.0.1 -
' XSI-CTI (XML documents over TCP), the HTTP directory, and OCI, which refuses every command.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>One XSI-CTI client: reads its documents and writes answers and events.</summary>
Public Class XsiConnection
    Public ReadOnly SessionId As String = Guid.NewGuid.ToString
    Private ReadOnly m_Client As TcpClient
    Private ReadOnly m_Platform As Platform
    Private ReadOnly m_SendLock As New Object

    Public Sub New(tClient As TcpClient, pPlatform As Platform)
        m_Client = tClient
        m_Platform = pPlatform
    End Sub

    Public Sub Send(sText As String)
        Dim aBytes As Byte() = Encoding.UTF8.GetBytes(sText)
        SyncLock m_SendLock
            Try
                m_Client.GetStream().Write(aBytes, 0, aBytes.Length)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            End Try
        End SyncLock
    End Sub

    Public Sub Close()
        m_Client.Close()
    End Sub

    Public Sub Run()
        Try
            ReadDocuments(m_Client.GetStream(), AddressOf Handle)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
        End Try
        m_Platform.TerminateChannels(Me)
        m_Client.Close()
    End Sub

    ''' <summary>Hands on each whole document read from the stream, until the stream ends.</summary>
    Public Shared Sub ReadDocuments(sStream As Stream, aHandle As Action(Of String))
        Dim oDecoder As Decoder = Encoding.UTF8.GetDecoder()
        Dim aBytes(8191) As Byte, aChars(8191) As Char
        Dim sbBuffer As New StringBuilder
        Do
            Dim iRead As Integer = sStream.Read(aBytes, 0, aBytes.Length)
            If iRead <= 0 Then Exit Do
            sbBuffer.Append(aChars, 0, oDecoder.GetChars(aBytes, 0, iRead, aChars, 0))
            Dim sDocument As String = TakeDocument(sbBuffer)
            While sDocument IsNot Nothing
                aHandle(sDocument)
                sDocument = TakeDocument(sbBuffer)
            End While
        Loop
    End Sub

    ''' <summary>Cuts the first whole document, from its declaration to its root's end tag, off the buffer.</summary>
    Private Shared Function TakeDocument(sbBuffer As StringBuilder) As String
        Dim sText As String = sbBuffer.ToString
        Dim iStart As Integer = sText.IndexOf("<?xml", StringComparison.Ordinal)
        If iStart < 0 Then Return Nothing
        Dim iDeclarationEnd As Integer = sText.IndexOf("?>", iStart, StringComparison.Ordinal)
        If iDeclarationEnd < 0 Then Return Nothing
        Dim iRoot As Integer = sText.IndexOf("<", iDeclarationEnd + 2, StringComparison.Ordinal)
        If iRoot < 0 Then Return Nothing
        Dim iNameEnd As Integer = sText.IndexOfAny({" "c, ">"c, "/"c}, iRoot)
        If iNameEnd < 0 Then Return Nothing
        Dim sEndTag As String = "</" & sText.Substring(iRoot + 1, iNameEnd - iRoot - 1) & ">"
        Dim iEnd As Integer = sText.IndexOf(sEndTag, iRoot, StringComparison.Ordinal)
        If iEnd < 0 Then Return Nothing
        sbBuffer.Remove(0, iEnd + sEndTag.Length)
        Return sText.Substring(iStart, iEnd + sEndTag.Length - iStart)
    End Function

    Private Sub Handle(sDocument As String)
        Dim xDoc As New XmlDocument
        Try
            xDoc.LoadXml(sDocument)
        Catch ex As XmlException
            Exit Sub
        End Try
        Select Case xDoc.DocumentElement.LocalName
            Case "request"
                m_Platform.HandleRequest(Me, xDoc.DocumentElement)
            Case Else
                ' Answers to keep-alives and events name the connection they came back on.
                SyncLock m_Platform.Requests
                    m_Platform.Requests.Add(xDoc.DocumentElement.LocalName & " " & Platform.Child(xDoc.DocumentElement, "requestId") & " " & SessionId)
                End SyncLock
        End Select
    End Sub
End Class

''' <summary>The platform's listeners: XSI-CTI, HTTP and OCI, each on 127.0.0.1.</summary>
Public Class XsiServer
    Public ReadOnly Platform As Platform
    Private ReadOnly m_Listeners As New List(Of TcpListener)
    Private ReadOnly m_Connections As New List(Of XsiConnection)
    Private m_Http As HttpListener
    Private m_KeepAlive As Timer

    Public Sub New(sDataFile As String)
        Platform = New Platform(sDataFile)
    End Sub

    Public Sub Start(iXsiPort As Integer, iHttpPort As Integer, iOciPort As Integer, iKeepAliveSeconds As Integer)
        Listen(iXsiPort, Sub(tClient)
                             Dim xConnection As New XsiConnection(tClient, Platform)
                             SyncLock m_Connections
                                 m_Connections.Add(xConnection)
                             End SyncLock
                             xConnection.Run()
                         End Sub)
        Listen(iOciPort, AddressOf RefuseOci)
        m_Http = New HttpListener
        m_Http.Prefixes.Add("http://127.0.0.1:" & iHttpPort & "/")
        m_Http.AuthenticationSchemes = AuthenticationSchemes.Basic
        m_Http.Start()
        Background(AddressOf ServeHttp)
        m_KeepAlive = New Timer(Sub(o) Platform.SendKeepAlives(), Nothing, iKeepAliveSeconds * 1000, iKeepAliveSeconds * 1000)
    End Sub

    ''' <summary>Ends every channel with its event, then drops every XSI-CTI connection.</summary>
    Public Sub CloseConnections()
        Platform.TerminateChannels()
        SyncLock m_Connections
            m_Connections.ForEach(Sub(c) c.Close())
            m_Connections.Clear()
        End SyncLock
    End Sub

    Public Sub [Stop]()
        m_KeepAlive.Dispose()
        CloseConnections()
        m_Listeners.ForEach(Sub(l) l.Stop())
        m_Http.Close()
    End Sub

    Private Shared Sub Background(aWork As ThreadStart)
        Dim tWorker As New Thread(aWork)
        tWorker.IsBackground = True
        tWorker.Start()
    End Sub

    Private Sub Listen(iPort As Integer, aServe As Action(Of TcpClient))
        Dim tListener As New TcpListener(IPAddress.Loopback, iPort)
        tListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        tListener.Start()
        m_Listeners.Add(tListener)
        Background(Sub()
                       Try
                           Do
                               Dim tClient As TcpClient = tListener.AcceptTcpClient()
                               Background(Sub() aServe(tClient))
                           Loop
                       Catch ex As SocketException
                       Catch ex As ObjectDisposedException
                       End Try
                   End Sub)
    End Sub

    ''' <summary>OCI: every command gets an ErrorResponse, each reply ending in a line feed.</summary>
    Private Sub RefuseOci(tClient As TcpClient)
        ' The real platform's OCI answers commands such as its authentication and login requests
        ' with their own responses, whereas this stub answers every one of them, login included,
        ' with the same ErrorResponse, so no OCI session can ever be opened against it.
        Try
            Using sStream As NetworkStream = tClient.GetStream()
                XsiConnection.ReadDocuments(sStream, Sub(sDocument)
                        Dim sSessionId As String = "", sCommand As String = ""
                        Try
                            Dim xDoc As New XmlDocument
                            xDoc.LoadXml(sDocument)
                            sSessionId = Platform.Child(xDoc.DocumentElement, "sessionId")
                            sCommand = DirectCast(xDoc.DocumentElement.SelectSingleNode("*[local-name()='command']"), XmlElement).GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                        Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is NullReferenceException
                        End Try
                        Dim aReply As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?><BroadsoftDocument protocol=""OCI"" xmlns=""C"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" &
                            "<sessionId xmlns="""">" & System.Security.SecurityElement.Escape(sSessionId) & "</sessionId><command type=""Error"" echo="""" xsi:type=""c:ErrorResponse"" xmlns:c=""C"" xmlns="""">" &
                            "<summary>[Error 4962] Access denied: " & System.Security.SecurityElement.Escape(sCommand) & " is not served here</summary><summaryEnglish>Access denied</summaryEnglish></command></BroadsoftDocument>" & vbLf)
                        sStream.Write(aReply, 0, aReply.Length)
                    End Sub)
            End Using
        Catch ex As IOException
        End Try
        tClient.Close()
    End Sub

    ''' <summary>HTTP: the directory pages and the profile, behind Basic authentication.</summary>
    Private Sub ServeHttp()
        Do
            Dim cContext As HttpListenerContext
            Try
                cContext = m_Http.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Exit Do
            End Try
            Dim iCode As Integer = 200
            Dim sBody As String = ""
            Dim oIdentity As HttpListenerBasicIdentity = TryCast(If(cContext.User Is Nothing, Nothing, cContext.User.Identity), HttpListenerBasicIdentity)
            If oIdentity Is Nothing OrElse Not Platform.Authorized(oIdentity.Name, oIdentity.Password) Then
                iCode = 401
                cContext.Response.AddHeader("WWW-Authenticate", "Basic realm=""XSI""")
            Else
                sBody = "<?xml version=""1.0"" encoding=""UTF-8""?>" & Platform.HandleHttp(cContext.Request.Url.PathAndQuery, iCode)
            End If
            cContext.Response.StatusCode = iCode
            Dim aBody As Byte() = Encoding.UTF8.GetBytes(sBody)
            cContext.Response.ContentType = "application/xml"
            cContext.Response.OutputStream.Write(aBody, 0, aBody.Length)
            cContext.Response.Close()
        Loop
    End Sub
End Class
