''' <summary>
''' The vendor's download host for each download region.
''' </summary>
Public Class Lang

    Public Const DefaultDownloadDomain As String = "download.vendor.example"

    Private Shared ReadOnly m_downloadDomains As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"CN", "download-cn.vendor.example"}}

    ''' <summary>The host for geo, or DefaultDownloadDomain for an empty or unknown geo.</summary>
    Public Shared Function GetDownloadDomain(geo As String) As String
        Dim host As String = Nothing
        If Not String.IsNullOrEmpty(geo) AndAlso m_downloadDomains.TryGetValue(geo, host) Then Return host
        Return DefaultDownloadDomain
    End Function

End Class
