' Stand-in for SuperSocket's WebSocket server (SuperSocket.SocketBase and SuperSocket.WebSocket),
' which this machine's NuGet does not serve. It holds only the members SelveRio calls and hands the
' real work to websocket-sharp (the WebSocketSharp-netstandard package).
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports WebSocketSharp

Namespace SuperSocket.SocketBase

    Public Enum CloseReason
        Unknown
        ClientClosing
        ServerClosing
    End Enum

End Namespace

Namespace SuperSocket.SocketBase.Config

    Public Class RootConfig
    End Class

    Public Class CertificateConfig
        Public Property RawData As Byte()
        Public Property Password As String
    End Class

    Public Class ServerConfig
        Public Property Ip As String
        Public Property Port As Integer
        ''' <summary>"tls" serves wss; anything else plain ws.</summary>
        Public Property Security As String
        Public Property Certificate As CertificateConfig
    End Class

End Namespace

Namespace SuperSocket.WebSocket

    ''' <summary>One client connection of a WebSocketServer.</summary>
    Public Class WebSocketSession
        Private ReadOnly m_behavior As SessionBehavior

        Friend Sub New(behavior As SessionBehavior)
            m_behavior = behavior
        End Sub

        Public ReadOnly Property SessionID As String
            Get
                Return m_behavior.ID
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint As IPEndPoint
            Get
                Return m_behavior.Context.UserEndPoint
            End Get
        End Property

        Public ReadOnly Property SecureProtocol As SslProtocols
            Get
                Return If(m_behavior.Context.IsSecureConnection, SslProtocols.Tls, SslProtocols.None)
            End Get
        End Property

        ''' <summary>websocket-sharp accepts only an HTTP/1.1 handshake (RFC 6455).</summary>
        Public ReadOnly Property HttpVersion As String
            Get
                Return "1.1"
            End Get
        End Property

        Public Sub Send(message As String)
            m_behavior.Context.WebSocket.Send(message)
        End Sub
    End Class

    ''' <summary>The websocket-sharp service behind each session; it reports to its server.</summary>
    Friend Class SessionBehavior
        Inherits WebSocketSharp.Server.WebSocketBehavior

        Friend Server As WebSocketServer
        Friend Session As WebSocketSession

        Protected Overrides Sub OnOpen()
            Session = New WebSocketSession(Me)
            Server.Opened(Session)
        End Sub

        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            If e.IsText Then Server.Received(Session, e.Data)
        End Sub

        Protected Overrides Sub OnClose(e As CloseEventArgs)
            Server.Closed(Session, If(e.WasClean, SuperSocket.SocketBase.CloseReason.ClientClosing, SuperSocket.SocketBase.CloseReason.Unknown))
        End Sub
    End Class

    Public Class WebSocketServer
        Private m_server As WebSocketSharp.Server.WebSocketServer
        Private ReadOnly m_sessions As New ConcurrentDictionary(Of String, WebSocketSession)

        Public Event NewSessionConnected(session As WebSocketSession)
        Public Event SessionClosed(session As WebSocketSession, reason As SuperSocket.SocketBase.CloseReason)
        Public Event NewMessageReceived(session As WebSocketSession, message As String)

        Public Property BasicSecurity As SslProtocols = SslProtocols.None

        ''' <summary>The five factory and filter arguments of SuperSocket are not used here.</summary>
        Public Function Setup(rootConfig As SuperSocket.SocketBase.Config.RootConfig, config As SuperSocket.SocketBase.Config.ServerConfig,
                              socketServerFactory As Object, receiveFilterFactory As Object, logFactory As Object,
                              connectionFilters As Object, commandLoaders As Object) As Boolean
            Try
                Dim secure = String.Equals(config.Security, "tls", StringComparison.OrdinalIgnoreCase)
                m_server = New WebSocketSharp.Server.WebSocketServer(IPAddress.Parse(config.Ip), config.Port, secure)
                If secure Then
                    BasicSecurity = SslProtocols.Tls
                    m_server.SslConfiguration.ServerCertificate = New X509Certificate2(config.Certificate.RawData, config.Certificate.Password)
                    m_server.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12
                End If
                m_server.AddWebSocketService(Of SessionBehavior)("/", Sub(b) b.Server = Me)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>False when the port cannot be bound.</summary>
        Public Function Start() As Boolean
            Try
                m_server.Start()
                Return m_server.IsListening
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetAllSessions() As IEnumerable(Of WebSocketSession)
            Return m_sessions.Values
        End Function

        Friend Sub Opened(session As WebSocketSession)
            m_sessions(session.SessionID) = session
            RaiseEvent NewSessionConnected(session)
        End Sub

        Friend Sub Received(session As WebSocketSession, message As String)
            RaiseEvent NewMessageReceived(session, message)
        End Sub

        Friend Sub Closed(session As WebSocketSession, reason As SuperSocket.SocketBase.CloseReason)
            Dim removed As WebSocketSession = Nothing
            m_sessions.TryRemove(session.SessionID, removed)
            RaiseEvent SessionClosed(session, reason)
        End Sub
    End Class

End Namespace
