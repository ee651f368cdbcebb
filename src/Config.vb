Imports System.IO

''' <summary>
''' The launcher's fixed settings: its name, folders, files, ports and the wss certificates.
''' </summary>
Public Class Config

    Public Const LauncherName As String = "SelveRio"

    Public Shared ReadOnly Property UserAppDataLocalDir As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        End Get
    End Property

    ''' <summary>The launcher's own folder under UserAppDataLocalDir.</summary>
    Public Shared ReadOnly Property LauncherDir As String
        Get
            Return Path.Combine(UserAppDataLocalDir, LauncherName)
        End Get
    End Property

    Public Shared ReadOnly Property UpdateINIFile As String
        Get
            Return Path.Combine(LauncherDir, "update.ini")
        End Get
    End Property

    Public Shared ReadOnly Property LogFile As String
        Get
            Return Path.Combine(LauncherDir, LauncherName & ".log")
        End Get
    End Property

    ''' <summary>The region whose download host Lang.GetDownloadDomain picks.</summary>
    Public Shared ReadOnly Property DownloadGeo As String
        Get
            Return Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName
        End Get
    End Property

    Public Shared ReadOnly Property WsPorts As Integer() = {17861, 17862, 17863}
    Public Shared ReadOnly Property WssPorts As Integer() = {17871, 17872, 17873}

    ''' <summary>The wss server certificate (localhost and 127.0.0.1) as PFX bytes, and its password.</summary>
    Public Shared ReadOnly Property RawData As Byte() = ReadResource("server.pfx")
    Public Const RawSecurity As String = "selverio"

    ''' <summary>The certificate that issued RawData's.</summary>
    Public Shared ReadOnly Property IntermediateCertificateRawData As Byte() = ReadResource("ca.cer")

    ''' <summary>Apps that talk to the launcher by window messages; a running copy is ended before a launch.</summary>
    Public Shared ReadOnly Property WindowsMessageCommunicationApps As New List(Of String)

    Private Shared Function ReadResource(name As String) As Byte()
        Using stream = GetType(Config).Assembly.GetManifestResourceStream("SelveRio." & name)
            Using ms As New MemoryStream()
                stream.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Using
    End Function

End Class
