' Stands in for the host program's library UCClient (which can't be had): a TCP client session,
' plain or TLS, that connects and reads on a thread of its own and reports through events.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace UCClient

    Public Class TcpSession
        Public Enum ClientSessionType
            Clear
            TLS
        End Enum

        ''' <summary>Accept any server certificate on TLS sessions.</summary>
        Public Shared IgnoreSslErrors As Boolean = False
    End Class

    Public Class ClientTcpSession
        Inherits TcpSession

        Private ReadOnly m_Host As String
        Private ReadOnly m_Port As Integer
        Private ReadOnly m_Name As String
        Private ReadOnly m_Tls As Boolean
        Private m_Client As TcpClient
        Private m_Stream As Stream
        Private m_Closed As Boolean
        Private ReadOnly m_SendLock As New Object
        ' Events wait for a handler, so that none is raised before WithEvents has attached one.
        Private ReadOnly m_Handled As New ManualResetEvent(False)
        Private m_AsyncEvent As AsyncEventEventHandler

        Public Delegate Sub AsyncEventEventHandler(sEventCategory As String, sEvent As String, xPacket As dbPacket)

        Public Custom Event AsyncEvent As AsyncEventEventHandler
            AddHandler(value As AsyncEventEventHandler)
                m_AsyncEvent = DirectCast([Delegate].Combine(m_AsyncEvent, value), AsyncEventEventHandler)
                m_Handled.Set()
            End AddHandler
            RemoveHandler(value As AsyncEventEventHandler)
                m_AsyncEvent = DirectCast([Delegate].Remove(m_AsyncEvent, value), AsyncEventEventHandler)
            End RemoveHandler
            RaiseEvent(sEventCategory As String, sEvent As String, xPacket As dbPacket)
                Dim hHandler As AsyncEventEventHandler = m_AsyncEvent
                If hHandler IsNot Nothing Then hHandler(sEventCategory, sEvent, xPacket)
            End RaiseEvent
        End Event

        Public Event AsyncText(sText As String)

        Public Sub New(sHost As String, iPort As Integer, sName As String, eType As ClientSessionType, bFlag As Boolean)
            m_Host = sHost
            m_Port = iPort
            m_Name = sName
            m_Tls = (eType = ClientSessionType.TLS)
            Dim tWorker As New Thread(AddressOf Work)
            tWorker.IsBackground = True
            tWorker.Start()
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return Not m_Closed AndAlso m_Stream IsNot Nothing AndAlso m_Client IsNot Nothing AndAlso m_Client.Connected
            End Get
        End Property

        Public Sub Send(sText As String, Optional bFlag As Boolean = False)
            Dim aBytes As Byte() = Encoding.UTF8.GetBytes(sText)
            SyncLock m_SendLock
                If Not Connected Then Exit Sub
                Try
                    m_Stream.Write(aBytes, 0, aBytes.Length)
                    m_Stream.Flush()
                Catch ex As IOException
                    Common.DealError(ex.Message & " @ ClientTcpSession.Send")
                End Try
            End SyncLock
        End Sub

        ''' <summary>Closes the session; a closed session reports nothing more.</summary>
        Public Sub Close()
            m_Closed = True
            Try
                If m_Client IsNot Nothing Then m_Client.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub Report(sEvent As String, Optional sDescription As String = "")
            m_Handled.WaitOne(5000)
            If m_Closed Then Exit Sub
            Dim xPacket As New dbPacket("Event")
            xPacket.Value("Name") = m_Name
            xPacket.Value("Description") = sDescription
            RaiseEvent AsyncEvent("Session", sEvent, xPacket)
        End Sub

        Private Sub Work()
            Try
                m_Client = New TcpClient()
                m_Client.Connect(m_Host, m_Port)
                Dim sStream As Stream = m_Client.GetStream()
                If m_Tls Then
                    Dim sSsl As New SslStream(sStream, False, Function(s, c, ch, e) IgnoreSslErrors OrElse e = SslPolicyErrors.None)
                    sSsl.AuthenticateAsClient(m_Host)
                    sStream = sSsl
                End If
                m_Stream = sStream
            Catch ex As Exception
                Report("CONNECTIONFAILED", ex.Message)
                Exit Sub
            End Try
            Report("CONNECTED")

            Dim oDecoder As Decoder = Encoding.UTF8.GetDecoder()
            Dim aBytes(8191) As Byte
            Dim aChars(8191) As Char
            Do
                Dim iRead As Integer
                Try
                    iRead = m_Stream.Read(aBytes, 0, aBytes.Length)
                Catch ex As Exception
                    iRead = 0
                End Try
                If iRead <= 0 Then Exit Do
                Dim iChars As Integer = oDecoder.GetChars(aBytes, 0, iRead, aChars, 0)
                If iChars > 0 AndAlso Not m_Closed Then RaiseEvent AsyncText(New String(aChars, 0, iChars))
            Loop
            If Not m_Closed Then
                Report("DISCONNECTED")
                m_Closed = True
            End If
        End Sub
    End Class

End Namespace
