Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Collections.Specialized

Public Class EasyHttp

    ''' <summary>
    ''' Any exception or non-OK status gives Nothing. The caller owns the returned stream and must
    ''' close it.
    ''' </summary>
    Public Shared Function GetStream(ByVal Url As String) As Stream
        Try
            Dim _HttpWebRequest As HttpWebRequest = HttpWebRequest.Create(Url)
            _HttpWebRequest.Timeout = 10000
            _HttpWebRequest.ReadWriteTimeout = 10000
            Dim _HttpWebResponse As HttpWebResponse = _HttpWebRequest.GetResponse()
            If (Not _HttpWebResponse Is Nothing AndAlso _HttpWebResponse.StatusCode = HttpStatusCode.OK) Then
                Return _HttpWebResponse.GetResponseStream()
            End If
            If _HttpWebResponse IsNot Nothing Then _HttpWebResponse.Close()
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Shared Function [Get](ByVal Url As String) As String

        Dim _WebClient As New WebClient()
        ' Unlike GetStream, errors here reach the caller.
        _WebClient.Proxy = Nothing

        Return _WebClient.DownloadString(Url)

    End Function

    Public Shared Function Post(ByVal Url As String, ByVal NameValueCollection As NameValueCollection) As String
        
        Dim _XWebClient As New XWebClient()
        _XWebClient.Proxy = Nothing
       

        Dim _Bytes As Byte()
        _Bytes = _XWebClient.UploadValues(Url, NameValueCollection)

        Dim _String As String = String.Empty

        ' The reply is always decoded as UTF-8, whatever charset the server declares.
        If (Not _Bytes Is Nothing) Then _String = Encoding.UTF8.GetString(_Bytes)

        Return _String

    End Function

    Public Shared Function UploadFile(ByVal Url As String, ByVal NameValueCollection As NameValueCollection, ByVal FileName As String) As String

        ' The boundary is the current tick count in hex after a run of dashes.
        Dim boundary As String = "----------------------------" & DateTime.Now.Ticks.ToString("x")

        Dim _HttpWebRequest As HttpWebRequest = HttpWebRequest.Create(Url)
        _HttpWebRequest.ContentType = "multipart/form-data; boundary=" & boundary
        _HttpWebRequest.Method = "POST"
        _HttpWebRequest.KeepAlive = True
        _HttpWebRequest.Proxy = Nothing

        Dim _Stream As New MemoryStream()

        ' Each part is opened by CRLF, "--" and the boundary, so field parts and the file part are
        ' separated.
        Dim boundaryBytes As Byte() = Encoding.ASCII.GetBytes(vbCr & vbLf & "--" & boundary & vbCr & vbLf)
        Dim formDataTemplate As String = vbCr & vbLf & "--" & boundary & vbCr & vbLf & "Content-Disposition: form-data; name=""{0}""" & vbCr & vbLf & vbCr & vbLf & "{1}"

        If NameValueCollection IsNot Nothing Then
            For Each key As String In NameValueCollection.Keys
                Dim formitem As String = String.Format(formDataTemplate, key, NameValueCollection(key))
                Dim formitembytes As Byte() = Encoding.UTF8.GetBytes(formitem)
                _Stream.Write(formitembytes, 0, formitembytes.Length)
            Next key
        End If


        Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" + vbCr & vbLf + "Content-Type: application/octet-stream" & vbCr & vbLf & vbCr & vbLf
        If (Not String.IsNullOrEmpty(FileName) AndAlso File.Exists(FileName)) Then
            ' The file part's field name is always "file", and the filename is the path exactly as
            ' passed.
            Dim header As String = String.Format(headerTemplate, "file", FileName)
            Dim headerbytes As Byte() = Encoding.UTF8.GetBytes(header)
            _Stream.Write(boundaryBytes, 0, boundaryBytes.Length)
            _Stream.Write(headerbytes, 0, headerbytes.Length)

            Dim fileStream As New FileStream(FileName, FileMode.Open, FileAccess.Read)
            ' A VB array bound is the last index, so this buffer holds 1025 bytes.
            Dim buffer As Byte() = New Byte(1024) {}

            Dim bytesRead As Integer = 0
            Do
                bytesRead = fileStream.Read(buffer, 0, buffer.Length)
                If (bytesRead <= 0) Then Exit Do
                _Stream.Write(buffer, 0, bytesRead)
            Loop
            fileStream.Close()
        End If
        ' The body ends with the closing delimiter: CRLF, "--", the boundary and "--".
        Dim closingBytes As Byte() = Encoding.ASCII.GetBytes(vbCr & vbLf & "--" & boundary & "--" & vbCr & vbLf)
        _Stream.Write(closingBytes, 0, closingBytes.Length)


        ' ContentLength must be set before GetRequestStream, so the whole body is built in memory
        ' first to learn its size.
        _HttpWebRequest.ContentLength = _Stream.Length

        Dim requestStream As Stream = _HttpWebRequest.GetRequestStream()

        _Stream.Position = 0L
        ' The buffer holds the whole body, so one Read copies it.
        Dim tempBuffer As Byte() = New Byte(CInt(_Stream.Length) - 1) {}
        _Stream.Read(tempBuffer, 0, tempBuffer.Length)
        _Stream.Close()

        requestStream.Write(tempBuffer, 0, tempBuffer.Length)
        requestStream.Close()

        Dim _WebResponse As WebResponse = _HttpWebRequest.GetResponse()
        Dim responseString As String = Utils.GetStringFromStream(_WebResponse.GetResponseStream())

        _WebResponse.Close()
        _HttpWebRequest = Nothing

        Return responseString

    End Function

End Class
