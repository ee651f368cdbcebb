' Receives WebSocket messages, pulls out the brace-delimited JSON part, parses it and hands it to
' the callback given to Start on the thread that owns the invoke control. Input that has no braces
' or fails to parse gets an InvalidFormat reply that echoes the raw message. A constructor must
' run before Start, because HandleRequest needs m_invokeControl.
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.WebSocket

Public Class WebServer

#Region "Fields"

    ''' <summary>
    ''' Receives the parsed request and the session it came from, so the handler can reply through
    ''' Messenger.Send.
    ''' </summary>
    Public Delegate Sub HandleWebRequestCallback(json As JObject, wsConnection As WebSocketSession)
    Public Delegate Sub WebsocketDisconnectedCallback(wsConnection As WebSocketSession)


    Private m_HandleWebRequestCallback As HandleWebRequestCallback = Nothing
    Private m_launcherName As String = String.Empty
    Private m_invokeControl As Control = Nothing

    Private m_websocketPorts As Integer() = Nothing
    Private m_httpserverPorts As Integer() = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Also sets the shared Messenger.InvokeControl, so the most recently constructed WebServer
    ''' decides that value.
    ''' </summary>
    Public Sub New(InvokeControl As Control, LauncherName As String)
        m_launcherName = LauncherName
        m_invokeControl = InvokeControl
        Messenger.InvokeControl = m_invokeControl
    End Sub

    Public Sub New(InvokeControl As Control, WebsocketPorts As Integer(), HttpserverPorts As Integer())
        m_invokeControl = InvokeControl
        Messenger.InvokeControl = m_invokeControl
        m_websocketPorts = WebsocketPorts
        m_httpserverPorts = HttpserverPorts
    End Sub

#End Region

    ''' <summary>
    ''' The callback is stored before the server starts, so messages that arrive early still find
    ''' it. Ports are overridden only when the second constructor supplied them.
    ''' </summary>
    Public Sub Start(handlerCallback As HandleWebRequestCallback)
        m_HandleWebRequestCallback = handlerCallback

        Dim wsserver = New SelveRio.WSServer
        If m_websocketPorts IsNot Nothing Then wsserver.WsPorts = m_websocketPorts
        AddHandler wsserver.onMessageReceived, Sub(s, e)
                                                   HandleWebsocketRequest(s, e)
                                               End Sub
        wsserver.Start()
    End Sub

    Private Sub HandleWebsocketRequest(sender As WebSocketSession, message As String)
        Try
            ' The pattern is greedy, so for input abc{"K":1}x the match is {"K":1}, from the first
            ' '{' to the last '}'.
            Dim cleanMessage As String = Utils.RegexGet(message, "{[\s\S]+}", True)
            If Not String.IsNullOrEmpty(cleanMessage) Then
                Dim json = JsonConvert.DeserializeObject(cleanMessage)
                HandleRequest(json, sender)
            Else
                sender.Send(Utils.GetJsonFromObject("InvalidFormat", New With {message}, ""))
            End If
        Catch ex As Exception
            sender.Send(Utils.GetJsonFromObject("InvalidFormat", New With {message}, ""))
        End Try
    End Sub

    Private Sub HandleRequest(json As JObject, wsConnection As WebSocketSession)
        ' Invoke runs the handler on the control's thread and blocks the socket thread until the
        ' handler returns.
        m_invokeControl.Invoke(Sub()
                                   If m_HandleWebRequestCallback IsNot Nothing Then
                                       m_HandleWebRequestCallback(json, wsConnection)
                                   End If
                               End Sub)
    End Sub

End Class
