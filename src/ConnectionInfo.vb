' Keeps one shared record per app name, holding a display name, an integer handle, a web socket
' session and the last heartbeat time. GetInfo and SetInfo read and write a lazily created shared
' dictionary keyed by that name. Each SetObject overload changes one field of the record for a
' name: it reuses the stored record if there is one, and otherwise creates and registers a new
' record. Fields that a new record did not get from its creating overload keep their defaults. So
' AppHandle stays 0 until set, and LastHeartBeatTime holds the moment the record was built.
Option Strict On
Option Explicit On
Option Infer Off

Imports SuperSocket.WebSocket
Imports System.Collections.Generic

Public Class ConnectionInfo

#Region "Properties"

        ''' <summary>
        ''' App name
        ''' </summary>
        Public Property Name() As String = String.Empty

        ''' <summary>
        ''' AppHandle
        ''' </summary>
        Public Property AppHandle() As Integer = 0

        ''' <summary>
        ''' Web socket connection
        ''' </summary>
        Public Property WebSocketConnection() As WebSocketSession = Nothing

        ''' <summary>
        ''' Time of last heart beat package
        ''' </summary>
        Public Property LastHeartBeatTime() As DateTime = DateAndTime.Now

#End Region

    ''' <summary>
    ''' Created on first use by GetInfo or SetInfo rather than at declaration. It is shared by every
    ''' caller in the process, and each app name maps to at most one record.
    ''' </summary>
    Private Shared m_dict As Dictionary(Of String, ConnectionInfo) = Nothing

    Public Shared Function GetInfo(ByVal appName As String) As ConnectionInfo

        If m_dict Is Nothing Then
            m_dict = New Dictionary(Of String, ConnectionInfo)
        End If

        ' Unknown names give Nothing instead of throwing. A Nothing appName still throws, because
        ' Dictionary rejects null keys.
        Return If(m_dict.ContainsKey(appName), m_dict(appName), Nothing)

    End Function

    Public Shared Sub SetInfo(ByVal appName As String, ByVal connection As ConnectionInfo)

        If m_dict Is Nothing Then
            m_dict = New Dictionary(Of String, ConnectionInfo)
        End If

        ' Add throws on a duplicate key, so an existing name is overwritten through the indexer
        ' instead; the last record set for a name wins.
        If Not m_dict.ContainsKey(appName) Then
            m_dict.Add(appName, connection)
        Else
            m_dict(appName) = connection
        End If

    End Sub

    Public Shared Sub SetObject(ByVal appName As String, ByVal connection As WebSocketSession)

        Dim info As ConnectionInfo = GetInfo(appName)
        If info Is Nothing Then
            ' Only Name and the session are set here; AppHandle stays 0 and LastHeartBeatTime is
            ' the creation time.
            info = New ConnectionInfo With {.Name = appName, .WebSocketConnection = connection}
            SetInfo(appName, info)
        Else
            ' The stored object is changed in place, so anyone already holding it from GetInfo
            ' sees the new session.
            info.WebSocketConnection = connection
        End If

    End Sub

    Public Shared Sub SetObject(ByVal appName As String, ByVal handle As Integer)

        Dim info As ConnectionInfo = GetInfo(appName)
        If info Is Nothing Then
            info = New ConnectionInfo With {.Name = appName, .AppHandle = handle}
            SetInfo(appName, info)
        Else
            info.AppHandle = handle
        End If

    End Sub

    Public Shared Sub SetObject(ByVal appName As String, ByVal time As DateTime)

        Dim info As ConnectionInfo = GetInfo(appName)
        If info Is Nothing Then
            info = New ConnectionInfo With {.Name = appName, .LastHeartBeatTime = time}
            SetInfo(appName, info)
        Else
            info.LastHeartBeatTime = time
        End If

    End Sub

End Class
