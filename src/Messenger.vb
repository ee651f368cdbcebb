' Builds JSON messages and sends them either to one WebSocket session or to every session of every
' server in WebsocketAppServers. Send is the only sending path, and it swallows every exception,
' so callers get no sign of failure. InvokeControl is shared state that each WebServer constructor
' sets.
Imports SuperSocket.WebSocket

Public Class Messenger

    Public Shared Property WebsocketAppServers As New List(Of WebSocketServer)
    Public Shared Property InvokeControl As Control = Nothing

    ''' <summary>
    ''' The client value and the current time are joined into the JSON text as they are, with
    ''' nothing escaped.
    ''' </summary>
    Public Shared Function GetHelloMessage(client As String) As String
        Return "{""K"":""Hello"",""V"":{""Client"":""" + client + """,""Time:"":""" + Now.ToString + """}}"
    End Function

    ''' <summary>
    ''' With a session, the payload carries that session's ID and goes only to it. With Nothing, the
    ''' payload is built with an empty ID and broadcast to all sessions.
    ''' </summary>
    Public Shared Sub Send(wsConnection As WebSocketSession, key As String, Optional obj As Object = Nothing)
        Try
            Dim str As String = String.Empty

            If wsConnection IsNot Nothing Then
                str = Utils.GetJsonFromObject(key, obj, wsConnection.SessionID)
            Else
                str = Utils.GetJsonFromObject(key, obj, "")
            End If

            If wsConnection IsNot Nothing Then
                wsConnection.Send(str)
            Else
                For Each s As WebSocketServer In WebsocketAppServers
                    Dim sessions = s.GetAllSessions
                    If sessions IsNot Nothing Then
                        For Each session As WebSocketSession In sessions
                            ' Each send has its own Try so that one failing session does not stop
                            ' the broadcast to the rest.
                            Try
                                session.Send(str)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub


End Class
