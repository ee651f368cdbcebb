Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.WebSocket

''' <summary>
''' The launcher's window: it starts the log and the ws and wss servers, and answers the requests
''' that come from pages over WebSocket and from launched apps as WM_COPYDATA window messages.
''' </summary>
Public Class MainWindow
    Inherits Form

    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        IO.Directory.CreateDirectory(Config.LauncherDir)
        Logger = New Log(Config.LogFile, My.Application.Info.Version.ToString)
        If Not SingleInstance.CreateMutex() Then
            Logger.i("Another copy is running, exit.")
            Close()
            Return
        End If
        Updater.WindowHandle = Handle
        Call New WebServer(Me, Config.LauncherName).Start(AddressOf HandleRequest)
        If Updater.NeedUpdate() Then Updater.Update()
        Updater.CheckUpdates()
    End Sub

    Private Sub MainWindow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        SingleInstance.ReleaseMutex()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = MessageHelper.WM_COPYDATA Then
            Try
                HandleRequest(JsonConvert.DeserializeObject(MessageHelper.GetWindowMessage(m)), Nothing)
            Catch ex As Exception
                Logger.e(ex)
            End Try
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Serves a page's request (with its session) and an app's window message (session Nothing).
    ''' </summary>
    Private Sub HandleRequest(json As JObject, session As WebSocketSession)
        Dim key = GetJsonItemValue(json, "K")
        Dim value = json("V")
        Dim appName = GetJsonItemValue(value, "app_name")
        Dim info As New LaunchInfo With {
            .AppName = appName,
            .AppPath = Updater.GetAppExecutablePath(appName),
            .AppChannel = GetJsonItemValue(value, "app_channel"),
            .AppLang = GetJsonItemValue(value, "app_lang"),
            .AppUpdateUrl = GetJsonItemValue(value, "app_update_url"),
            .AppLatestVer = GetJsonItemValue(value, "app_latest_ver")}
        Logger.i(String.Format("Request {0} for '{1}'", key, appName))

        Select Case key
            Case "LaunchApp"
                If value("args") IsNot Nothing Then StatusInfo.SetObject(appName, value("args"))
                ConnectionInfo.SetObject(appName, session)
                If Updater.NeedUpdate(info) Then
                    Updater.Update(info, session)
                Else
                    Updater.LaunchApp(info, session)
                End If
                Updater.CheckUpdates(info)
            Case "UpdateApp"
                ConnectionInfo.SetObject(appName, session)
                Updater.Update(info, session)
            Case "UpdateLauncher"
                Updater.LauncherLatestVer = GetJsonItemValue(value, "version")
                Updater.LauncherUpdateUrl = GetJsonItemValue(value, "url")
                If Updater.NeedUpdate() Then Updater.Update(wsConnection:=session)
            Case "AppShown"
                Updater.SetState(Updater.enumStateAction.AppShown, GetJsonItemValue(value, "pid"), True)
                Dim handle = GetJsonItemValue(value, "handle")
                If handle <> "" Then ConnectionInfo.SetObject(appName, CInt(handle))
            Case "HeartBeat"
                ConnectionInfo.SetObject(appName, Now)
            Case Else
                Dim connection = ConnectionInfo.GetInfo(appName)
                If connection Is Nothing Then Return
                If session IsNot Nothing Then
                    MessageHelper.Send(connection.AppHandle, json.ToString(Formatting.None))
                Else
                    Messenger.Send(connection.WebSocketConnection, key, value)
                End If
        End Select
    End Sub

End Class
