Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocketSharp

''' <summary>
''' Starts MainWindow on its own UI thread, as the program does, with its data folder in a fresh
''' temporary folder and the first ws port already taken.
''' </summary>
Public Class LauncherFixture
    Implements IDisposable

    Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "selverio-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Catalog As String = Path.Combine(DataDir, "catalog")
    Public Window As MainWindow
    Private ReadOnly m_portTaker As TcpListener
    Private ReadOnly m_vendorServer As TcpListener

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataDir)
        ' A local zone in daylight saving time now, so that a wrong offset shows in timestamps.
        Dim berlinSummer = TimeZoneInfo.FindSystemTimeZoneById("Europe/Berlin").IsDaylightSavingTime(DateTime.UtcNow)
        Environment.SetEnvironmentVariable("TZ", If(berlinSummer, "Europe/Berlin", "Australia/Sydney"))
        TimeZoneInfo.ClearCachedData()
        m_portTaker = New TcpListener(IPAddress.Loopback, Config.WsPorts(0))
        m_portTaker.Start()
        Directory.CreateDirectory(Catalog)
        m_vendorServer = Global.VendorServer.VendorServer.Start(Catalog)
        Dim loaded As New ManualResetEventSlim()
        Window = New MainWindow()
        AddHandler Window.Load, Sub() loaded.Set()
        Run(Window)
        Assert.True(loaded.Wait(30000))
        WaitFor(Function() Messenger.WebsocketAppServers.Count = 2)
    End Sub

    ''' <summary>Runs the window on its own UI thread, as the program runs its window.</summary>
    Public Shared Function Run(form As MainWindow) As Thread
        Dim ui As New Thread(Sub() Application.Run(form))
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Return ui
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = DateTime.Now.AddSeconds(30)
        While Not condition()
            If DateTime.Now > deadline Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>True once a server listens on the port.</summary>
    Public Shared Function Listening(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>Hands text to the window as a launched app's WM_COPYDATA message.</summary>
    Public Sub SendWindowMessage(text As String)
        Dim data As New MessageHelper.COPYDATASTRUCT With {.dwData = New IntPtr(100), .lpData = text, .cbData = text.Length + 1}
        Dim pointer = Marshal.AllocHGlobal(Marshal.SizeOf(data))
        Marshal.StructureToPtr(data, pointer, False)
        Window.Invoke(Sub() Window.WindowTarget.OnMessage(Message.Create(Window.Handle, MessageHelper.WM_COPYDATA, IntPtr.Zero, pointer)))
        Marshal.DestroyStructure(pointer, GetType(MessageHelper.COPYDATASTRUCT))
        Marshal.FreeHGlobal(pointer)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_portTaker.Stop()
        m_vendorServer.Stop()
    End Sub
End Class

<CollectionDefinition("Launcher")>
Public Class LauncherCollection
    Implements ICollectionFixture(Of LauncherFixture)
End Class

''' <summary>A page's WebSocket connection to the launcher.</summary>
Public Class PageClient
    Implements IDisposable

    Public ReadOnly Socket As WebSocket
    Public ReadOnly Replies As New BlockingCollection(Of JObject)
    Public ReadOnly Hello As JObject
    Private ReadOnly m_passedOver As New List(Of JObject)

    Public Sub New(url As String)
        Socket = New WebSocket(url)
        If url.StartsWith("wss") Then
            Dim authority As New X509Certificate2(Config.IntermediateCertificateRawData)
            Socket.SslConfiguration.ServerCertificateValidationCallback =
                Function(sender, certificate, chain, errors) New X509Certificate2(certificate).Issuer = authority.Subject
        End If
        AddHandler Socket.OnMessage, Sub(sender, e) Replies.Add(JObject.Parse(e.Data))
        Socket.Connect()
        Hello = NextReply("Hello")
    End Sub

    ''' <summary>The session id that the Hello message names first.</summary>
    Public ReadOnly Property SessionID As String
        Get
            Return Hello("V")("Client").ToString().Split(","c)(0)
        End Get
    End Property

    Public Sub Send(key As String, value As Object)
        Socket.Send(JsonConvert.SerializeObject(New With {.K = key, .V = value}))
    End Sub

    ''' <summary>
    ''' The first reply with this key, from those passed over before or else the next to come; replies with
    ''' other keys are kept for later calls, since the launcher may send them from different threads.
    ''' </summary>
    Public Function NextReply(key As String) As JObject
        Dim reply = m_passedOver.FirstOrDefault(Function(r) r("K").ToString() = key)
        Do While reply Is Nothing
            If Not Replies.TryTake(reply, 30000) Then Throw New TimeoutException(key)
            If reply("K").ToString() <> key Then
                m_passedOver.Add(reply)
                reply = Nothing
            End If
        Loop
        m_passedOver.Remove(reply)
        Return reply
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Socket.Close()
    End Sub
End Class
