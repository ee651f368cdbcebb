''' <summary>
''' File extensions for Content-Type values, after Apache's mime.types list.
''' </summary>
Public Class ApacheMimeTypes

    Private Shared ReadOnly m_extensions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"application/x-msdownload", "exe"},
        {"application/x-msdos-program", "exe"},
        {"application/x-msi", "msi"},
        {"application/zip", "zip"},
        {"application/x-7z-compressed", "7z"},
        {"application/json", "json"},
        {"application/xml", "xml"},
        {"text/xml", "xml"},
        {"text/html", "html"},
        {"text/plain", "txt"},
        {"image/png", "png"},
        {"image/jpeg", "jpg"},
        {"image/gif", "gif"}}

    ''' <summary>The extension without a dot; parameters after ';' are ignored, "" when unknown.</summary>
    Public Shared Function GetExtensionFromMime(contentType As String) As String
        If String.IsNullOrEmpty(contentType) Then Return ""
        Dim extension As String = Nothing
        If m_extensions.TryGetValue(contentType.Split(";"c)(0).Trim(), extension) Then Return extension
        Return ""
    End Function

End Class
