' Runs WebSocket servers on the loopback address and turns their session callbacks into this
' class's public events. Start hands all work to a BackgroundWorker. The worker first makes sure
' an intermediate certificate is in the current user's store, then starts at most one plain and
' one TLS server. Each server that starts gets the private handlers and is added to
' Messenger.WebsocketAppServers. The handlers log, send a hello on connect and re-raise.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports SuperSocket.SocketBase
Imports SuperSocket.SocketBase.Config
Imports SuperSocket.SocketBase.Logging
Imports SuperSocket.WebSocket

Public Class WSServer

    Public Delegate Sub onClientConnectedEventHandler(wsConnection As WebSocketSession, e As EventArgs)
    Public Delegate Sub onClientDisconnectedEventHandler(wsConnection As WebSocketSession, e As EventArgs)
    Public Delegate Sub onMessageReceivedEventHandler(wsConnection As WebSocketSession, message As String)

    Public Event onClientConnected As onClientConnectedEventHandler
    Public Event onClientDisconnected As onClientDisconnectedEventHandler
    Public Event onMessageReceived As onMessageReceivedEventHandler

    ''' <summary>The ports the plain server tries, in order.</summary>
    Public Property WsPorts As Integer() = Config.WsPorts

    Sub New()

    End Sub

    Public Sub Start()

        ' Start returns at once, before any port is bound, so callers cannot learn from it whether
        ' a server runs.
        Dim bw As New System.ComponentModel.BackgroundWorker
        AddHandler bw.DoWork, Sub(s As Object, e As System.ComponentModel.DoWorkEventArgs)

                                  ' The certificate is installed before either loop, and its
                                  ' failures are only logged, so the loops still run.
                                  InstallIntermediateCertificate()

                                  ' The first port that starts ends the loop: with ports {8181,
                                  ' 8282} and 8181 taken, 8282 is tried; if all fail, no plain
                                  ' server runs.
                                  For Each port As Integer In WsPorts
                                      If StartServer(port, False) = True Then
                                          Exit For
                                      End If
                                  Next

                                  ' The TLS loop reads Config.WssPorts, not the WsPorts property,
                                  ' so setting WsPorts does not change it.
                                  For Each port As Integer In Config.WssPorts
                                      If StartServer(port, True) = True Then
                                          Exit For
                                      End If
                                  Next
                              End Sub
        bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Returns True only when both Setup and Start succeed. Exceptions are logged and give False,
    ''' so the caller tries the next port.
    ''' </summary>
    Private Function StartServer(port As Integer, Optional tls As Boolean = False) As Boolean
        Try
            Dim ip = IPAddress.Loopback.ToString()
            Dim socketServer = New WebSocketServer()

            Dim root = New RootConfig()
            Dim server = New ServerConfig()

            server.Ip = ip
            server.Port = port

            ' The TLS certificate is built from raw bytes and a password held in Config rather
            ' than read from a store.
            If tls Then
                Dim cert = New CertificateConfig()
                cert.RawData = Config.RawData
                cert.Password = Config.RawSecurity
                server.Security = "tls"
                server.Certificate = cert
            End If

            ' A False from Setup or Start drops the port without logging; only exceptions reach
            ' the log.
            If socketServer.Setup(root, server, Nothing, Nothing, Nothing, Nothing, Nothing) = False Then
                Return False
            End If

            If socketServer.Start = False Then
                Return False
            End If

            ' Only servers that started get handlers and are kept in Messenger.WebsocketAppServers.
            RegisterEvent(socketServer, ip, port)

            Messenger.WebsocketAppServers.Add(socketServer)
            Return True

        Catch e As Exception
            Logger.e("Websocket Server start error: " & e.ToString)
        End Try
        Return False
    End Function

    Private Sub RegisterEvent(socketServer As WebSocketServer, ip As String, port As Integer)
        AddHandler socketServer.NewSessionConnected, AddressOf Websocket_NewSessionConnected
        AddHandler socketServer.SessionClosed, AddressOf Websocket_SessionClosed
        AddHandler socketServer.NewMessageReceived, AddressOf Websocket_NewMessageReceived
        If socketServer.BasicSecurity = System.Security.Authentication.SslProtocols.Tls Then
            Logger.i(String.Format("** wss Server started on {0}:{1}", ip, port))
        Else
            Logger.i(String.Format("** ws Server started on {0}:{1}", ip, port))
        End If
    End Sub


    Private Sub Websocket_NewSessionConnected(session As WebSocketSession)
        Logger.i(String.Format("onClientConnected: {0}, {1}", session.RemoteEndPoint.ToString(), session.SecureProtocol.ToString().ToLower()))
        ' The hello joins session ID, remote endpoint, HTTP version and lower-cased protocol with
        ' ", ", and is sent before subscribers hear of the session.
        session.Send(Messenger.GetHelloMessage(String.Format("{0}, {1}, {2}, {3}", session.SessionID, session.RemoteEndPoint.ToString(), session.HttpVersion, session.SecureProtocol.ToString().ToLower())))
        RaiseEvent onClientConnected(session, EventArgs.Empty)
    End Sub

    Private Sub Websocket_SessionClosed(session As WebSocketSession, reason As CloseReason)
        ' The close reason is discarded; subscribers get only EventArgs.Empty.
        RaiseEvent onClientDisconnected(session, EventArgs.Empty)
    End Sub

    Private Sub Websocket_NewMessageReceived(session As WebSocketSession, message As String)
        RaiseEvent onMessageReceived(session, message)
    End Sub

    ''' <summary>
    ''' Adds the certificate from Config.IntermediateCertificateRawData only when no store entry
    ''' matches both the fixed thumbprint and serial number, so repeated starts add it once.
    ''' </summary>
    Public Sub InstallIntermediateCertificate()
        Try

            Dim _thumbprint = "1FB86B1168EC743154062E8C9CC5B171A4B7CCB4"
            Dim _serialNumber = "01FDA3EB6ECA75C888438B724BCFBC91"

            Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            Dim certs = store.Certificates
            Dim foundMatchedCertificate = False
            For Each certificate In certs

                If certificate.Thumbprint = _thumbprint _
                    AndAlso certificate.SerialNumber = _serialNumber Then
                    foundMatchedCertificate = True
                    Logger.i(String.Format("Found the intermediate certificate: '{0}'", certificate.Subject))
                    Exit For
                End If
            Next

            If foundMatchedCertificate = False Then
                Dim _intermediateCertificate = New X509Certificate2(Config.IntermediateCertificateRawData)
                Try
                    ' A failed Add is logged here and execution goes on to the next log line and
                    ' store.Close.
                    store.Add(_intermediateCertificate)
                Catch ex As Exception
                    Logger.e(ex)
                End Try
                Logger.i(String.Format("Success install the intermediate certificate: '{0}'", _intermediateCertificate.Subject))
            End If
            store.Close()
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub
End Class
