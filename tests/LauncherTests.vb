Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every test here shares the one LauncherFixture window, its servers and its registered apps, so
''' each test uses its own app names and counts servers relative to the count it reads first.
''' </summary>
<Collection("Launcher")>
Public Class LauncherTests
    Private ReadOnly m_launcher As LauncherFixture

    Public Sub New(launcher As LauncherFixture)
        m_launcher = launcher
    End Sub

    ''' <summary>
    ''' WsPorts(0) is held by the fixture, so pages are expected on the next port in the list.
    ''' </summary>
    Public Shared Function WsUrl() As String
        Return "ws://127.0.0.1:" & Config.WsPorts(1) & "/"
    End Function

    Public Shared Function WssUrl() As String
        Return "wss://127.0.0.1:" & Config.WssPorts(0) & "/"
    End Function

    <Fact>
    Public Sub PagesGetHelloOverWsOnTheNextFreePortAndOverWss()
        Using ws As New PageClient(WsUrl()), wss As New PageClient(WssUrl())
            Assert.NotEqual("", ws.SessionID)
            ' The Client value reads "<session id>, <transport>", with "none" over plain ws and
            ' "tls" over wss.
            Assert.EndsWith(", none", ws.Hello("V")("Client").ToString())
            Assert.NotEqual("", wss.SessionID)
            Assert.EndsWith(", tls", wss.Hello("V")("Client").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub ASecondWindowInTheSameProcessClosesOnLoadAndStartsNoServer()
        ' A second window should close itself during load, which ends Application.Run so its UI
        ' thread finishes and Join returns true.
        Dim servers = Messenger.WebsocketAppServers.Count
        Dim second As New MainWindow()
        Assert.True(LauncherFixture.Run(second).Join(30000))
        Assert.True(second.IsDisposed)
        Assert.Equal(servers, Messenger.WebsocketAppServers.Count)
    End Sub

    <Fact>
    Public Sub AWebServerBuiltWithWebsocketPortsServesPagesOnThem()
        Dim servers = Messenger.WebsocketAppServers.Count
        ' One past the last configured port is outside the launcher's own list, so any server
        ' found there comes from this WebServer.
        Dim port = Config.WsPorts.Last() + 1
        Call New WebServer(m_launcher.Window, {port}, Nothing).Start(Nothing)
        ' The count is expected to grow by two for this one port, as the fixture waits for two
        ' with the main window.
        LauncherFixture.WaitFor(Function() Messenger.WebsocketAppServers.Count = servers + 2)
        Using page As New PageClient("ws://127.0.0.1:" & port & "/")
            Assert.NotEqual("", page.SessionID)
        End Using
    End Sub

    <Fact>
    Public Sub AMessageFromAnAppNoPageLaunchedGoesToEveryPageOnWsAndWss()
        Using ws As New PageClient(WsUrl()), wss As New PageClient(WssUrl())
            ' No page launched this app, so its messages have no owning page; both pages should
            ' get the Progress broadcast with an empty S.
            m_launcher.SendWindowMessage("{""K"":""AppShown"",""V"":{""app_name"":""UnlaunchedApp"",""pid"":""2"",""handle"":""6""}}")
            m_launcher.SendWindowMessage("{""K"":""Progress"",""V"":{""app_name"":""UnlaunchedApp"",""step"":4}}")
            ' NextReply keeps replies with other keys, so the Progress broadcast and this Ping
            ' reply may reach each page in either order.
            Messenger.Send(Nothing, "Ping")
            For Each page In {ws, wss}
                Dim broadcast = page.NextReply("ResponseProgress")
                Assert.Equal(4, broadcast("V")("step").Value(Of Integer))
                Assert.Equal("", broadcast("S").ToString())
                Assert.Equal("{""K"":""ResponsePing"",""S"":""""}", page.NextReply("ResponsePing").ToString(Newtonsoft.Json.Formatting.None))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TextThatIsNotJsonGetsInvalidFormat()
        Using page As New PageClient(WsUrl())
            ' Raw text that fails to parse is echoed back under V.message.
            page.Socket.Send("not json")
            Assert.Equal("{""K"":""ResponseInvalidFormat"",""V"":{""message"":""not json""},""S"":""""}",
                         page.NextReply("ResponseInvalidFormat").ToString(Newtonsoft.Json.Formatting.None))
        End Using
    End Sub

    <Fact>
    Public Sub AppShownWindowMessageEndsTheLaunchWaitAndKeepsTheHandle()
        ' The pid and handle arrive as strings: "4242" becomes the key for GetState and "77"
        ' becomes the integer AppHandle.
        m_launcher.SendWindowMessage("{""K"":""AppShown"",""V"":{""app_name"":""ShownApp"",""pid"":""4242"",""handle"":""77""}}")
        Assert.True(Updater.GetState(Updater.enumStateAction.AppShown, "4242"))
        Assert.Equal(77, ConnectionInfo.GetInfo("ShownApp").AppHandle)
    End Sub

    <Fact>
    Public Sub HeartBeatUpdatesLastHeartBeatTime()
        m_launcher.SendWindowMessage("{""K"":""AppShown"",""V"":{""app_name"":""BeatApp"",""pid"":""1"",""handle"":""5""}}")
        Dim before = ConnectionInfo.GetInfo("BeatApp").LastHeartBeatTime
        ' The pause lets the heartbeat time differ from the time recorded on AppShown, even with a
        ' coarse clock.
        Thread.Sleep(50)
        m_launcher.SendWindowMessage("{""K"":""HeartBeat"",""V"":{""app_name"":""BeatApp""}}")
        Assert.True(ConnectionInfo.GetInfo("BeatApp").LastHeartBeatTime > before)
    End Sub

    <Fact>
    Public Sub AnAppsMessageIsRelayedToThePageThatLaunchedIt()
        Using page As New PageClient(WsUrl())
            page.Send("LaunchApp", New With {.app_name = "RelayApp"})
            ' Waiting for ResponseUpdateStart ensures the launch is registered to this page before
            ' the app's message arrives.
            page.NextReply("ResponseUpdateStart")
            m_launcher.SendWindowMessage("{""K"":""Progress"",""V"":{""app_name"":""RelayApp"",""step"":3}}")
            Dim relayed = page.NextReply("ResponseProgress")
            Assert.Equal(3, relayed("V")("step").Value(Of Integer))
            ' A relayed message carries the launching page's session id in S, unlike a broadcast,
            ' where S is empty.
            Assert.Equal(page.SessionID, relayed("S").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateLauncherToAVersionNoNewerStartsNoUpdate()
        Using page As New PageClient(WsUrl())
            page.Send("UpdateLauncher", New With {.version = "0.0.1", .url = "http://127.0.0.1:9/SelveRio.exe"})
            ' The invalid text acts as a marker: the loop reads each reply up to its
            ' ResponseInvalidFormat and fails if a ResponseUpdateStart appears along the way.
            page.Socket.Send("not json")
            Dim reply As JObject = Nothing
            Do
                Assert.True(page.Replies.TryTake(reply, 30000))
                Assert.NotEqual("ResponseUpdateStart", reply("K").ToString())
            Loop Until reply("K").ToString() = "ResponseInvalidFormat"
        End Using
    End Sub
End Class
