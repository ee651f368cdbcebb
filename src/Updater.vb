Imports System
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Threading
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports SuperSocket.WebSocket

Public Class Updater
    ''' <summary>
    ''' The member names double as INI keys, because GetValueFromIniFile passes the member name
    ''' through ToString. They must therefore match the "LastVersion" and "DownloadUrl" keys that
    ''' CheckUpdates writes.
    ''' </summary>
    Private Enum enumIniValueType
        DownloadUrl
        LastVersion
    End Enum

    ''' <summary>
    ''' Each member forms the second half of a state key "AppName-Action" in StateDict, so every app
    ''' name gets one independent flag per action.
    ''' </summary>
    Enum enumStateAction
        Updating
        Running
        Checking
        AppShown
    End Enum

    ''' <summary>
    ''' Update uses this to choose what follows a download. Launcher runs the installer and ends
    ''' this process. App installs the download and relaunches the app.
    ''' </summary>
    Private Enum enumUpdateType
        Launcher
        App
    End Enum

#Region "Members"
    ''' <summary>
    ''' LaunchApp passes this to every launched app as the handle= field of its encrypted argument
    ''' string.
    ''' </summary>
    Public Shared Property WindowHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' SkipAgentUpdate applies when the app name equals Config.LauncherName, and SkipAppUpdate
    ''' applies to every other app. NeedUpdate returns the negation once it finds a newer version,
    ''' so True suppresses that kind of update without skipping the version comparison.
    ''' </summary>
    Public Shared Property SkipAgentUpdate As Boolean = False
    Public Shared Property SkipAppUpdate As Boolean = False

    Private Shared m_launcherLatestVer As String = String.Empty

    Public Shared Property LauncherLatestVer As String
        Get
            Return m_launcherLatestVer
        End Get
        Set(value As String)
            ' Keeps only the matched run of digits and dots that starts and ends with a digit,
            ' e.g. "v2.1.0 beta" yields "2.1.0". NeedUpdate later builds a Version from this text.
            m_launcherLatestVer = RegexGet(value, "\d+[\d\.]+\d", True)
        End Set
    End Property

    Private Shared m_launcherUpdateUrl As String = String.Empty
    Public Shared Property LauncherUpdateUrl As String
        Get
            Return m_launcherUpdateUrl
        End Get
        Set(value As String)
            ' The Uri constructor serves only as a validity test. An absolute, parseable URL is
            ' kept as given. Anything that throws, such as Nothing or a relative path, stores an
            ' empty string, so GetDownloadUrl falls back to the INI value or the built link.
            Try
                Dim parsedUri As New Uri(value)
                m_launcherUpdateUrl = value
            Catch ex As Exception
                m_launcherUpdateUrl = String.Empty
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Maps "AppName-Action" strings to boxed Boolean flags. It is created lazily by whichever of
    ''' SetState or GetState runs first, always inside StateLock.
    ''' </summary>
    Private Shared Property StateDict As Dictionary(Of String, Object)
    Private Shared ReadOnly StateLock As New Object
#End Region

#Region "State Set/Get"
    ''' <summary>
    ''' Adds or overwrites the flag under StateLock, since the background workers of CheckUpdates,
    ''' LaunchApp and Update all touch it. AppName may also be a process Id converted to text, as
    ''' LaunchApp does for AppShown.
    ''' </summary>
    Public Shared Sub SetState(Action As enumStateAction, AppName As String, value As Boolean)
        SyncLock StateLock
            If StateDict Is Nothing Then StateDict = New Dictionary(Of String, Object)
            ' Example: app "Foo" with Updating gives the key "Foo-Updating".
            Dim key = String.Format("{0}-{1}", AppName, Action.ToString())
            If StateDict.ContainsKey(key) Then
                StateDict(key) = value
            Else
                StateDict.Add(key, value)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A key that was never set reads as False. A fresh app therefore counts as not checking, not
    ''' updating, not running and not shown.
    ''' </summary>
    Public Shared Function GetState(Action As enumStateAction, AppName As String) As Boolean
        SyncLock StateLock
            If StateDict Is Nothing Then StateDict = New Dictionary(Of String, Object)
            Dim key = String.Format("{0}-{1}", AppName, Action.ToString())
            If StateDict.ContainsKey(key) Then Return CBool(StateDict(key))
            Return False
        End SyncLock
    End Function
#End Region

#Region "Utils"
    ''' <summary>
    ''' Removes spaces from the name and appends the channel directly, e.g. "My App" with
    ''' "beta_update" gives section "MyAppbeta_update". CheckUpdates and NeedUpdate must derive the
    ''' same channel, or reads miss what was written.
    ''' </summary>
    Private Shared Function GetIniSectionName(appName As String, appChannel As String) As String
        Return appName.Replace(" ", "").Trim & appChannel
    End Function

    Private Shared Function GetValueFromIniFile(iniValueType As enumIniValueType, appName As String, appChannel As String) As String
        Return INI.GetINI(GetIniSectionName(appName, appChannel), iniValueType.ToString, "", Config.UpdateINIFile)
    End Function

    ''' <summary>
    ''' A channel becomes an update channel only when a version is known, i.e. the app is installed:
    ''' "beta" becomes "beta_update" and an empty channel becomes "update". Without a version the
    ''' channel is returned unchanged.
    ''' </summary>
    Private Shared Function GetAppChannelName(appVersion As String, appChannel As String) As String
        If Not String.IsNullOrEmpty(appVersion) Then
            If Not String.IsNullOrEmpty(appChannel) Then
                appChannel = String.Format("{0}_update", appChannel)
            Else
                appChannel = "update"
            End If
        End If

        Return appChannel
    End Function

    ''' <summary>
    ''' Builds the fallback link on the geo-specific host. The softid is the name lowercased without
    ''' spaces, plus "-Channel" when a channel is given, e.g. "My App" and "beta" give softid
    ''' "myapp-beta".
    ''' </summary>
    Public Shared Function GetDownloadUrl(DownloadGeo As String, appName As String, Channel As String) As String
        Dim host = Lang.GetDownloadDomain(DownloadGeo)
        Dim urlTemplate = "http://{0}/down.php?softid={1}"
        Dim lowerAppName = appName.Replace(" ", "").ToLower
        If String.IsNullOrEmpty(Channel) Then
            Return String.Format(urlTemplate, host, lowerAppName)
        Else
            Return String.Format(urlTemplate, host, String.Format("{0}-{1}", lowerAppName, Channel))
        End If
    End Function

    ''' <summary>
    ''' Resolves the URL in priority order. First comes an explicit update URL: info.AppUpdateUrl,
    ''' or LauncherUpdateUrl when info is Nothing. Next is a parseable DownloadUrl from the INI
    ''' section written by CheckUpdates. Last is the built down.php link. For the launcher, the INI
    ''' channel stays empty.
    ''' </summary>
    Private Shared Function GetDownloadUrl(info As LaunchInfo) As String
        Dim appName = Config.LauncherName
        Dim appUpdateUrl = String.Empty
        Dim appChannel = String.Empty
        If info IsNot Nothing Then
            appName = info.AppName
            appUpdateUrl = info.AppUpdateUrl
            appChannel = info.AppChannel
        Else
            appUpdateUrl = LauncherUpdateUrl
        End If

        If Not String.IsNullOrEmpty(appUpdateUrl) Then Return appUpdateUrl

        Dim iniChannel = appChannel
        ' Derives the INI channel the same way NeedUpdate and CheckUpdates do, so all three name
        ' the same section. The built link at the end still uses the raw channel, not the
        ' "_update" form.
        If info IsNot Nothing AndAlso File.Exists(info.AppPath) Then
            Dim currentVersion = GetFileVersion(info.AppPath)
            ' The registry version is used when the executable has no readable file version.
            If String.IsNullOrEmpty(currentVersion) Then currentVersion = GetAppVersionFromRegistry(info.AppName)
            iniChannel = GetAppChannelName(currentVersion, appChannel)
        End If
        Dim url = GetValueFromIniFile(enumIniValueType.DownloadUrl, appName, iniChannel)
        If Not String.IsNullOrEmpty(url) Then
            ' A stored value that fails to parse as a URI is dropped silently, falling through to
            ' the built link.
            Try
                Dim parsedUri As New Uri(url)
                Return url
            Catch ex As Exception

            End Try
        End If

        Return GetDownloadUrl(Config.DownloadGeo, appName, appChannel)
    End Function

    ''' <summary>
    ''' Each app lives in its own folder under the local app data directory, e.g. "Foo" resolves to
    ''' UserAppDataLocalDir\Foo\Foo.exe.
    ''' </summary>
    Public Shared Function GetAppExecutablePath(appname As String) As String
        Return Path.Combine(Config.UserAppDataLocalDir, appname, appname & ".exe")
    End Function
#End Region

    ''' <summary>
    ''' Shortcut for an app in the standard location, with no channel and no known latest version.
    ''' </summary>
    Public Shared Function NeedUpdate(appName As String) As Boolean
        Return NeedUpdate(New LaunchInfo With {
            .AppName = appName,
            .AppPath = GetAppExecutablePath(appName)})
    End Function

    ''' <summary>
    ''' Checks three sources in order. A missing current version means an update is needed. Next, a
    ''' newer latest version known in memory, from info.AppLatestVer or LauncherLatestVer. Last, the
    ''' LastVersion stored by CheckUpdates, which counts only if a DownloadUrl is stored too. Any
    ''' exception, such as unparseable version text, is logged and yields False.
    ''' </summary>
    Public Shared Function NeedUpdate(Optional info As LaunchInfo = Nothing) As Boolean
        Try
            Dim appName = String.Empty, currentVersion = String.Empty, appChannel = String.Empty
            If info Is Nothing Then
                appName = Config.LauncherName
                ' The launcher compares against this assembly's own version.
                currentVersion = My.Application.Info.Version.ToString
            Else
                appName = info.AppName
                appChannel = info.AppChannel
                If File.Exists(info.AppPath) Then
                    currentVersion = GetFileVersion(info.AppPath)
                    If String.IsNullOrEmpty(currentVersion) Then currentVersion = GetAppVersionFromRegistry(info.AppName)
                    appChannel = GetAppChannelName(currentVersion, appChannel)
                End If
            End If
            Logger.i(String.Format("AppName: {0}, AppChannel: {1}, CurrentVersion: {2}", appName, appChannel, currentVersion))
            ' No version means the app file is missing or unreadable. This returns True even when
            ' the skip flags are set.
            If String.IsNullOrEmpty(currentVersion) Then Return True

            If info IsNot Nothing Then
                ' Version compares component by component as numbers, so "1.10" is newer than
                ' "1.9", unlike plain string comparison.
                If Not String.IsNullOrEmpty(info.AppLatestVer) AndAlso New Version(info.AppLatestVer) > New Version(currentVersion) Then
                    If appName = Config.LauncherName Then Return Not SkipAgentUpdate
                    Return Not SkipAppUpdate
                End If
            Else
                If Not String.IsNullOrEmpty(LauncherLatestVer) AndAlso New Version(LauncherLatestVer) > New Version(currentVersion) Then
                    If appName = Config.LauncherName Then Return Not SkipAgentUpdate
                    Return Not SkipAppUpdate
                End If
            End If

            Dim lastversion = GetValueFromIniFile(enumIniValueType.LastVersion, appName, appChannel)
            Dim downloadurl = GetValueFromIniFile(enumIniValueType.DownloadUrl, appName, appChannel)
            ' Both values must be present. CheckUpdates blanks both when the server reply has no
            ' url element, so an empty pair means no pending offer.
            If Not String.IsNullOrEmpty(lastversion) AndAlso Not String.IsNullOrEmpty(downloadurl) Then
                If String.IsNullOrEmpty(currentVersion) OrElse New Version(lastversion) > New Version(currentVersion) Then
                    If appName = Config.LauncherName Then Return Not SkipAgentUpdate
                    Return Not SkipAppUpdate
                End If
            End If

            Return False
        Catch ex As Exception
            Logger.e(ex)
        End Try
        Return False
    End Function

#Region "CheckUpdates"
    ''' <summary>
    ''' Asks the update server about one app, or about the launcher when info is Nothing, on a
    ''' background worker. Any newer version and its URL are recorded in the update INI, where
    ''' NeedUpdate and GetDownloadUrl read them. The Checking flag keeps a second check of the same
    ''' name from starting, and the worker's Finally clears it.
    ''' </summary>
    Public Shared Sub CheckUpdates(Optional info As LaunchInfo = Nothing)
        Try
            Dim appName = "", appChannel = "", appVersion = ""
            If info Is Nothing Then
                appName = Config.LauncherName
                appVersion = My.Application.Info.Version.ToString
            Else
                appName = info.AppName
                appChannel = info.AppChannel
                If File.Exists(info.AppPath) Then
                    appVersion = GetFileVersion(info.AppPath)
                Else
                    ' An app that is not installed is not checked at all, since NeedUpdate already
                    ' treats it as needing an update.
                    Exit Sub
                End If
                appChannel = GetAppChannelName(appVersion, appChannel)
            End If
            ' If a check for this name is already in progress, this one only logs and leaves.
            If GetState(enumStateAction.Checking, appName) Then Logger.i(String.Format("{0} is checking updates, exit.", appName)) : Exit Sub
            SetState(enumStateAction.Checking, appName, True)

            ' Computed on the calling thread so the worker writes to the same section that
            ' NeedUpdate reads.
            Dim updateIniSectionName = GetIniSectionName(appName, appChannel)
            Dim bw As New BackgroundWorker
            AddHandler bw.DoWork, Sub()
                                      Try
                                          ' The request fields are turned into JSON, encrypted
                                          ' with the shared key, and sent as the data field.
                                          Dim updateRequest = ParseJsonFromNameValueCollection(New Specialized.NameValueCollection From {
                                             {"protocol_version", "1"},
                                             {"platform", "windows"},
                                             {"app_type", appChannel},
                                             {"app_name", appName},
                                             {"app_language", "en"},
                                             {"app_version", appVersion}}, Nothing)
                                          Logger.i(String.Format("Update Request: {0}", updateRequest))
                                          Dim data = EncryptString(updateRequest, "AUTH_KEY_PLACEHOLDER")
                                          Dim nvc As New Specialized.NameValueCollection
                                          Dim ts As String = GetTimestamp()
                                          nvc.Add("type", 4)
                                          nvc.Add("data", data)
                                          ' The hash is a 32-character MD5 over the encrypted
                                          ' data, the key and the timestamp. The ts field sent
                                          ' must be exactly the string that was hashed.
                                          nvc.Add("hash", MD5(data & "AUTH_KEY_PLACEHOLDER" & ts, 32))
                                          nvc.Add("ts", ts)
                                          Dim updateResponse = EasyHttp.Post("http://support.vendor.example/api/client", nvc)
                                          Logger.i(String.Format("Update Response: {0}", updateResponse))
                                          ' The reply is parsed as XML only if it contains a url
                                          ' element. Any other reply, including an empty one,
                                          ' blanks LastVersion and DownloadUrl so stale offers
                                          ' stop triggering updates.
                                          If Not String.IsNullOrEmpty(updateResponse) AndAlso updateResponse.Contains("<url>") AndAlso updateResponse.Contains("</url>") Then
                                              Dim docResponse As New XmlDocument
                                              ' Clearing XmlResolver stops the parser from
                                              ' resolving external DTDs or entities referenced in
                                              ' the reply.
                                              docResponse.XmlResolver = Nothing
                                              docResponse.Load(GetStreamFromString(updateResponse))
                                              Dim nodeResponse = docResponse.SelectSingleNode("/item")
                                              ' Expects
                                              ' <item><version>…</version><url>…</url></item>. A
                                              ' missing node or non-numeric version throws, the
                                              ' Catch logs it, and the INI is left as it was.
                                              Dim versionLatest = New Version(nodeResponse.SelectSingleNode("version").InnerText)
                                              Dim downloadUrl = nodeResponse.SelectSingleNode("url").InnerText
                                              Dim currentVersion = New Version(appVersion)
                                              ' An offer that is not newer writes nothing, so any
                                              ' earlier stored values remain.
                                              If versionLatest > currentVersion Then
                                                  INI.WriteINI(updateIniSectionName, "LastVersion", versionLatest.ToString, Config.UpdateINIFile)
                                                  INI.WriteINI(updateIniSectionName, "DownloadUrl", downloadUrl, Config.UpdateINIFile)
                                                  ' CheckTime records when the check ran, using the
                                                  ' local date format.
                                                  INI.WriteINI(updateIniSectionName, "CheckTime", Now.ToString, Config.UpdateINIFile)
                                              End If
                                          Else
                                              INI.WriteINI(updateIniSectionName, "LastVersion", "", Config.UpdateINIFile)
                                              INI.WriteINI(updateIniSectionName, "DownloadUrl", "", Config.UpdateINIFile)
                                              INI.WriteINI(updateIniSectionName, "CheckTime", Now.ToString, Config.UpdateINIFile)
                                          End If
                                      Catch ex As Exception
                                          Logger.e("Update Error: " & ex.Message)
                                      Finally
                                          ' Runs on success and on failure alike, so a failed
                                          ' check never blocks later checks.
                                          SetState(enumStateAction.Checking, appName, False)
                                      End Try
                                  End Sub
            bw.RunWorkerAsync()
        Catch ex As Exception
            Logger.e(ex)
        End Try
    End Sub
#End Region

#Region "Update Launcher"
    ''' <summary>
    ''' Starts an installed app on a background worker and reports AppLaunching first. AppLaunched
    ''' follows once the app is shown or about ten seconds pass, and AppClosed when its process
    ''' exits. A launch while the Running flag is set reports failure with "Running".
    ''' </summary>
    Public Shared Sub LaunchApp(info As LaunchInfo, wsConnection As WebSocketSession)
        Dim appPath = Updater.GetAppExecutablePath(info.AppName)
        Dim appVer = "0.0.0.0"
        Try
            appVer = FileVersionInfo.GetVersionInfo(appPath).FileVersion
        Catch ex As Exception

        End Try

        Try
            Messenger.Send(wsConnection, "AppLaunching", New With {.app_name = info.AppName})
            Dim bw As New BackgroundWorker
            AddHandler bw.DoWork, Sub()
                                      If Not GetState(enumStateAction.Running, info.AppName) Then
                                          Try
                                              Try
                                                  ' Apps in WindowsMessageCommunicationApps are kept
                                                  ' to one instance: running processes with that name
                                                  ' are killed first, and errors from that are
                                                  ' ignored.
                                                  If Config.WindowsMessageCommunicationApps.Contains(info.AppName) Then
                                                      Dim processes = Diagnostics.Process.GetProcessesByName(info.AppName)
                                                      If processes IsNot Nothing Then
                                                          For Each p In processes
                                                              p.Kill()
                                                          Next
                                                      End If
                                                  End If
                                              Catch ex2 As Exception
                                              End Try

                                              Dim parentId = Process.GetCurrentProcess.Id
                                              Dim args As String = ""
                                              Try
                                                  ' Any saved status object is passed on
                                                  ' Base64-encoded in args. A failure here leaves args
                                                  ' empty.
                                                  Dim st = StatusInfo.GetObject(info.AppName)
                                                  If st IsNot Nothing Then args = Base64.Encode(st.ToString)
                                              Catch ex As Exception

                                              End Try
                                              ' The child receives its parent's Id, language,
                                              ' channel, window handle and status packed into one
                                              ' encrypted query-style string, passed as a single
                                              ' arg= argument.
                                              Dim arg As String = EncryptString(String.Format("parent={0}&lang={1}&channel={2}&handle={3}&args={4}", parentId, info.AppLang, info.AppChannel, WindowHandle, args), "")
                                              Logger.i(String.Format("Launch Args: {0}", arg))
                                              Dim exe As Process = Process.Start(appPath, String.Format("arg={0}", arg))
                                              ' Process.Start can return Nothing, and that case is
                                              ' reported as a failed launch.
                                              If exe IsNot Nothing AndAlso exe.Id > 0 Then
                                                  SetState(enumStateAction.Running, info.AppName, True)

                                                  ' Polls the AppShown flag, keyed by the child's
                                                  ' process Id, every 100 ms for up to 100 tries,
                                                  ' about ten seconds. It then reports AppLaunched
                                                  ' with success whether or not the flag was ever set.
                                                  Dim t As New Thread(Sub()
                                                                          Dim retry As Integer = 100
                                                                          While retry > 0
                                                                              Thread.Sleep(100)
                                                                              retry -= 1
                                                                              If GetState(enumStateAction.AppShown, exe.Id) Then
                                                                                  Exit While
                                                                              End If
                                                                          End While
                                                                          Messenger.Send(wsConnection, "AppLaunched", New With {.app_name = info.AppName, .version = appVer, .success = Int(True)})
                                                                      End Sub)
                                                  t.Start()
                                                  ' Resets the shown flag for this process Id; another
                                                  ' part of the program sets it when the app reports
                                                  ' being shown.
                                                  SetState(enumStateAction.AppShown, exe.Id, False)

                                                  ' Blocks this worker until the app exits. It then
                                                  ' clears the app's connection info and Running flag
                                                  ' so the app can be launched again.
                                                  exe.WaitForExit()
                                                  ConnectionInfo.SetInfo(info.AppName, Nothing)
                                                  SetState(enumStateAction.Running, info.AppName, False)
                                                  Messenger.Send(wsConnection, "AppClosed", New With {.app_name = info.AppName})
                                              Else
                                                  Messenger.Send(wsConnection, "AppLaunched", New With {.app_name = info.AppName, .version = appVer, .success = Int(False)})
                                              End If
                                          Catch ex As Exception
                                              Messenger.Send(wsConnection, "AppLaunched", New With {.app_name = info.AppName, .version = appVer, .success = Int(False), .error_message = ex.Message})
                                          End Try
                                      Else
                                          Messenger.Send(wsConnection, "AppLaunched", New With {.app_name = info.AppName, .version = appVer, .success = Int(False), .error_message = "Running"})
                                      End If
                                  End Sub
            bw.RunWorkerAsync()
        Catch ex As Exception
            Logger.e(ex)
            Messenger.Send(wsConnection, "AppLaunched", New With {.app_name = info.AppName, .version = appVer, .success = Int(False), .error_message = ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Runs the installer with /verysilent, waits for it to exit and reports InstallCompleted. True
    ''' means only that the installer started and exited; its exit code plays no part.
    ''' </summary>
    Private Shared Function InstallApp(appName As String, file As String, wsConnection As WebSocketSession) As Boolean
        Try
            Dim p As New Process
            p.StartInfo.FileName = file
            p.StartInfo.Arguments = "/verysilent"
            If p.Start() Then
                p.WaitForExit()
                Messenger.Send(wsConnection, "InstallCompleted", New With {.app_name = appName, .success = Int(True)})
                Return True
            Else
                Messenger.Send(wsConnection, "InstallCompleted", New With {.app_name = appName, .success = Int(False), .error_message = "Launch installer error"})
            End If
        Catch ex As Exception
            Logger.e(ex)
            Messenger.Send(wsConnection, "InstallCompleted", New With {.app_name = appName, .success = Int(False), .error_message = ex.Message})
        End Try
        Return False
    End Function

    Public Shared Sub Update(appName As String, wsConnection As WebSocketSession)
        Update(New LaunchInfo With {
            .AppName = appName,
            .AppPath = GetAppExecutablePath(appName)}, wsConnection)
    End Sub

    ''' <summary>
    ''' Downloads and installs the launcher, when info is Nothing, or an app. The Updating flag
    ''' blocks a concurrent update of the same name. XWebClient downloads asynchronously, and the
    ''' completion handler verifies the size before installing. A failed app update still relaunches
    ''' the existing installation when its executable is present.
    ''' </summary>
    Public Shared Sub Update(Optional info As LaunchInfo = Nothing, Optional wsConnection As WebSocketSession = Nothing)
        Dim Name As String = String.Empty
        Dim type As enumUpdateType = enumUpdateType.App
        If info Is Nothing Then
            type = enumUpdateType.Launcher
            Name = Config.LauncherName
        Else
            Name = info.AppName
        End If
        Try
            If Not GetState(enumStateAction.Updating, Name) Then
                SetState(enumStateAction.Updating, Name, True)
                Dim url = GetDownloadUrl(info)
                Messenger.Send(wsConnection, "UpdateStart", New With {.app_name = Name, .url = url})
                ' The download goes to a random file name in the temp folder, with ".exe" so it
                ' can be started directly.
                Dim temp As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & ".exe")
                Dim wc As New XWebClient
                Dim filesize As Long = 0
                ' Keeps ContentLength for the size check at completion. The final address after
                ' any redirect is reported as a Location header.
                AddHandler wc.ResponseHeadersReceived, Sub(sender As Object, header As System.Net.WebResponse)
                                                           filesize = header.ContentLength
                                                           Dim headers = XWebClient.GetHeaders(header.Headers)
                                                           If header.ResponseUri IsNot Nothing Then headers.Add("Location", header.ResponseUri.ToString)
                                                           Messenger.Send(wsConnection, "UpdateResponseHeadersReceived", New With {.app_name = Name, .url = url, .headers = headers})
                                                       End Sub
                AddHandler wc.DownloadProgressChanged, Sub(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
                                                           Messenger.Send(wsConnection, "Updating", New With {.app_name = Name, .progress = e.ProgressPercentage})
                                                       End Sub
                ' Clears Updating first, so a later update can start whatever the outcome.
                AddHandler wc.DownloadFileCompleted, Sub(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
                                                         Dim success As Boolean = False
                                                         SetState(enumStateAction.Updating, Name, False)
                                                         Dim actualsize As Long = 0
                                                         If File.Exists(temp) Then actualsize = (New FileInfo(temp)).Length
                                                         ' Success needs no error message and either an
                                                         ' unknown length (ContentLength -1) or an exact byte
                                                         ' match. A 1048576-byte header with a 1048576-byte
                                                         ' file passes; a 1000000-byte partial file fails.
                                                         If String.IsNullOrEmpty(wc.ErrorMessage) AndAlso (filesize < 0 OrElse actualsize = filesize) Then
                                                             success = True
                                                             Messenger.Send(wsConnection, "UpdateCompleted", New With {.app_name = Name, .success = Int(True)})
                                                             Messenger.Send(wsConnection, "Installing", New With {.app_name = Name})
                                                             Try
                                                                 ' For the launcher, starts the installer, records
                                                                 ' the temp path and time in the "Update" section,
                                                                 ' then End stops this application so the installer
                                                                 ' can replace its files.
                                                                 If type = enumUpdateType.Launcher Then
                                                                     Dim p As New Process
                                                                     p.StartInfo.FileName = temp
                                                                     p.StartInfo.Arguments = "/verysilent"
                                                                     p.Start()
                                                                     INI.WriteINI("Update", "TempFile", temp, Config.UpdateINIFile)
                                                                     INI.WriteINI("Update", "Time", Now.ToString, Config.UpdateINIFile)
                                                                     End
                                                                 Else
                                                                     ' The temp file is deleted only when InstallApp
                                                                     ' reports success; the app is relaunched either way.
                                                                     If InstallApp(Name, temp, wsConnection) Then DeleteFile(temp)
                                                                     Updater.LaunchApp(info, wsConnection)
                                                                 End If
                                                             Catch ex As Exception
                                                                 Messenger.Send(wsConnection, "UpdateCompleted", New With {.app_name = Name, .success = Int(False), .error_message = ex.Message})
                                                             End Try
                                                         Else
                                                             Messenger.Send(wsConnection, "UpdateCompleted", New With {.app_name = Name, .success = Int(False), .error_message = wc.ErrorMessage, .download_size = actualsize, .file_size = filesize})
                                                         End If
                                                         ' Covers failed downloads and install exceptions, so
                                                         ' the user is not left without the running app.
                                                         If type <> enumUpdateType.Launcher AndAlso Not success AndAlso File.Exists(info.AppPath) Then
                                                             Updater.LaunchApp(info, wsConnection)
                                                         End If
                                                     End Sub
                ' A request error only clears the Updating flag.
                AddHandler wc.RequestErrorOccurred, Sub(sender As Object, e As Exception)
                                                        SetState(enumStateAction.Updating, Name, False)
                                                    End Sub
                ' An unparseable url makes the Uri constructor throw here; the Catch below clears
                ' Updating and reports failure.
                wc.DownloadFileAsync(New Uri(url), temp)
            End If
        Catch ex As Exception
            ' The flag must be cleared here too, or this name could never be updated again.
            SetState(enumStateAction.Updating, Name, False)
            Messenger.Send(wsConnection, "UpdateCompleted", New With {.app_name = Name, .success = Int(False), .error_message = ex.Message})
            Logger.e(ex)
        End Try
    End Sub
#End Region

End Class
