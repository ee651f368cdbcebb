Imports System.Diagnostics
Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' Launching, updating and update checks through the vendor server stand-in on port 80 (the
''' vendor host names point at 127.0.0.1 in /etc/hosts) and the stand-in app DemoApp.
''' </summary>
<Collection("Launcher")>
Public Class AppTests
    Private Const Section As String = "DemoAppupdate"
    Private Const BetaSection As String = "DemoAppbeta_update"
    Private ReadOnly m_launcher As LauncherFixture
    Private ReadOnly m_installedApp As String = Updater.GetAppExecutablePath("DemoApp")

    Public Sub New(launcher As LauncherFixture)
        m_launcher = launcher
        If Directory.Exists(Path.GetDirectoryName(m_installedApp)) Then Directory.Delete(Path.GetDirectoryName(m_installedApp), True)
        INI.WriteINI(Section, "LastVersion", "", Config.UpdateINIFile)
    End Sub

    ''' <summary>The stand-in app built as version 1.0.0.0 or 2.0.0.0.</summary>
    Private Shared Function Build(version As Integer) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(AppTests).Assembly.Location), "app-" & version, "DemoApp.exe")
    End Function

    Private Sub PutInCatalog(version As Integer, Optional softId As String = "demoapp")
        File.Copy(Build(version), Path.Combine(m_launcher.Catalog, softId & ".exe"), True)
    End Sub

    Private Sub Install(version As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(m_installedApp))
        File.Copy(Build(version), m_installedApp, True)
    End Sub

    ''' <summary>The process id and the arguments of the app's nth start, from the log it keeps.</summary>
    Private Function WaitForLaunch(n As Integer) As String()
        Dim log = Path.ChangeExtension(m_installedApp, ".log")
        LauncherFixture.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllLines(log).Length >= n)
        Return File.ReadAllLines(log)(n - 1).Split(" "c)
    End Function

    ''' <summary>Tells the launcher that the app's window shows, as the app does by WM_COPYDATA.</summary>
    Private Sub Show(pid As String)
        m_launcher.SendWindowMessage("{""K"":""AppShown"",""V"":{""app_name"":""DemoApp"",""pid"":""" & pid & """}}")
    End Sub

    Private Shared Function Launched(page As PageClient, version As String) As JToken
        Dim reply = page.NextReply("ResponseAppLaunched")("V")
        Assert.Equal(version, reply("version").ToString())
        Return reply
    End Function

    <Fact>
    Public Sub LaunchAppStartsAnUpToDateAppOnceAndPassesItsArguments()
        Install(1)
        PutInCatalog(1, "demoapp-beta")
        INI.WriteINI(BetaSection, "LastVersion", "0.9", Config.UpdateINIFile)
        INI.WriteINI(BetaSection, "DownloadUrl", "http://download.vendor.example/old.exe", Config.UpdateINIFile)
        Using page As New PageClient(LauncherTests.WsUrl())
            page.Send("LaunchApp", New With {.app_name = "DemoApp", .app_lang = "de", .app_channel = "beta", .args = New With {.page = "shop"}})
            page.NextReply("ResponseAppLaunching")
            Dim launch = WaitForLaunch(1)
            page.Send("LaunchApp", New With {.app_name = "DemoApp"})
            Dim running = Launched(page, "1.0.0.0")
            Assert.Equal(0, running("success").Value(Of Integer))
            Assert.Equal("Running", running("error_message").ToString())
            Show(launch(0))
            Assert.Equal(1, Launched(page, "1.0.0.0")("success").Value(Of Integer))
            page.NextReply("ResponseAppClosed")

            Dim arg = Utils.DecryptString(launch(1).Substring("arg=".Length))
            Dim values = arg.Split("&"c).ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Substring(p.IndexOf("="c) + 1))
            Assert.Equal(Process.GetCurrentProcess().Id.ToString(), values("parent"))
            Assert.Equal("de", values("lang"))
            Assert.Equal("beta", values("channel"))
            Assert.Equal(m_launcher.Window.Handle.ToString(), values("handle"))
            Assert.Equal("shop", JObject.Parse(Utils.Base64.Decode(values("args")))("page").ToString())
        End Using
        ' The check that follows the launch finds no newer version and forgets the older one.
        LauncherFixture.WaitFor(Function() INI.GetINI(BetaSection, "LastVersion", "?", Config.UpdateINIFile) = "")
        Assert.Equal("", INI.GetINI(BetaSection, "DownloadUrl", "?", Config.UpdateINIFile))
    End Sub

    <Fact>
    Public Sub LaunchAppDownloadsInstallsAndLaunchesAnAppThatIsNotInstalled()
        PutInCatalog(1)
        Dim installers = Directory.GetFiles(Path.GetTempPath(), "*.exe")
        Using page As New PageClient(LauncherTests.WsUrl())
            page.Send("LaunchApp", New With {.app_name = "DemoApp"})
            Assert.Equal("http://" & Lang.GetDownloadDomain(Config.DownloadGeo) & "/down.php?softid=demoapp", page.NextReply("ResponseUpdateStart")("V")("url").ToString())
            page.NextReply("ResponseUpdateResponseHeadersReceived")
            Assert.InRange(page.NextReply("ResponseUpdating")("V")("progress").Value(Of Integer), 0, 100)
            Assert.Equal(1, page.NextReply("ResponseUpdateCompleted")("V")("success").Value(Of Integer))
            page.NextReply("ResponseInstalling")
            Assert.Equal(1, page.NextReply("ResponseInstallCompleted")("V")("success").Value(Of Integer))
            page.NextReply("ResponseAppLaunching")
            Show(WaitForLaunch(1)(0))
            Assert.Equal(1, Launched(page, "1.0.0.0")("success").Value(Of Integer))
            page.NextReply("ResponseAppClosed")
        End Using
        Assert.True(File.Exists(m_installedApp))
        Assert.Equal(installers.OrderBy(Function(f) f), Directory.GetFiles(Path.GetTempPath(), "*.exe").OrderBy(Function(f) f))
    End Sub

    <Fact>
    Public Sub ANewerVersionFoundAfterALaunchIsInstalledBeforeTheNextLaunch()
        Install(1)
        PutInCatalog(2)
        Using page As New PageClient(LauncherTests.WsUrl())
            page.Send("LaunchApp", New With {.app_name = "DemoApp"})
            Show(WaitForLaunch(1)(0))
            Launched(page, "1.0.0.0")
            LauncherFixture.WaitFor(Function() INI.GetINI(Section, "LastVersion", "", Config.UpdateINIFile) = "2.0.0.0")
            Dim stored = INI.GetINI(Section, "DownloadUrl", "", Config.UpdateINIFile)
            Assert.Equal("http://support.vendor.example/down.php?softid=demoapp", stored)
            Assert.NotEqual("", INI.GetINI(Section, "CheckTime", "", Config.UpdateINIFile))
            Assert.InRange(Utils.GetTimestamp() - DateTimeOffset.UtcNow.ToUnixTimeSeconds(), -1, 1)
            page.NextReply("ResponseAppClosed")

            page.Send("LaunchApp", New With {.app_name = "DemoApp"})
            Assert.Equal(stored, page.NextReply("ResponseUpdateStart")("V")("url").ToString())
            Assert.Equal(1, page.NextReply("ResponseInstallCompleted")("V")("success").Value(Of Integer))
            Show(WaitForLaunch(2)(0))
            Launched(page, "2.0.0.0")
            page.NextReply("ResponseAppClosed")
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAppForASoftIdTheServerLacksFails()
        Using page As New PageClient(LauncherTests.WsUrl())
            page.Send("UpdateApp", New With {.app_name = "NoSuchApp"})
            Dim completed = page.NextReply("ResponseUpdateCompleted")("V")
            Assert.Equal(0, completed("success").Value(Of Integer))
            Assert.NotEqual("", completed("error_message").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateLauncherDownloadsAndRunsTheInstallerThenEnds()
        PutInCatalog(1)
        Dim dataDir = Path.Combine(m_launcher.DataDir, "launcher-process")
        Dim start As New ProcessStartInfo("mono", """" & GetType(MainWindow).Assembly.Location & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("XDG_DATA_HOME") = dataDir
        Using program = Process.Start(start)
            LauncherFixture.WaitFor(Function() LauncherFixture.Listening(Config.WsPorts(2)))
            Using page As New PageClient("ws://127.0.0.1:" & Config.WsPorts(2) & "/")
                page.Send("UpdateLauncher", New With {.version = "9.0.0.0", .url = "http://download.vendor.example/down.php?softid=demoapp"})
                page.NextReply("ResponseInstalling")
            End Using
            Assert.True(program.WaitForExit(30000))
        End Using
        Assert.True(File.Exists(INI.GetINI("Update", "TempFile", "", Path.Combine(dataDir, "SelveRio", "update.ini"))))
        LauncherFixture.WaitFor(Function() File.Exists(Path.Combine(dataDir, "DemoApp", "DemoApp.exe")))
    End Sub
End Class
