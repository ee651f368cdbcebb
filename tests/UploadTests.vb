Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class UploadTests

    ''' <summary>The parts of the multipart body that EasyHttp.UploadFile sends, as a server parses them.</summary>
    Private Shared Function Upload(fields As NameValueCollection, file As String) As List(Of HttpContent)
        ' Binding to port 0 lets the system pick a free port; it is released at once so the
        ' HttpListener can take it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim url = "http://127.0.0.1:" & CType(free.LocalEndpoint, IPEndPoint).Port & "/"
        free.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            ' The upload runs on another task because GetContext blocks until the request arrives.
            Dim sent = Task.Run(Function() EasyHttp.UploadFile(url, fields, file))
            Dim context = listener.GetContext()
            Dim body As New StreamContent(context.Request.InputStream)
            ' The multipart boundary is carried only in the request's Content-Type, and
            ' ReadAsMultipartAsync needs it to split the body into parts.
            body.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType)
            Try
                Return body.ReadAsMultipartAsync().Result.Contents.ToList()
            Finally
                ' The response is closed before waiting, so UploadFile can finish its request; the
                ' wait then surfaces any exception it threw.
                context.Response.Close()
                sent.Wait()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub UploadFileSendsAMultipartBodyThatParsesWithFieldsFileOrBoth()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "file body")
        Dim fields As New NameValueCollection From {{"type", "4"}}
        ' With or without fields, the file is expected as the last part.
        For Each parts In {Upload(fields, file), Upload(Nothing, file)}
            Dim filePart = parts.Last()
            Assert.Equal("application/octet-stream", filePart.Headers.ContentType.MediaType)
            ' The disposition name arrives quoted, so the quotes are trimmed before comparing.
            Assert.Equal("file", filePart.Headers.ContentDisposition.Name.Trim(""""c))
            Assert.Equal("file body", filePart.ReadAsStringAsync().Result)
        Next
        ' With no file, the only part left is the one field.
        Dim fieldPart = Upload(fields, Nothing).Single()
        Assert.Equal("type", fieldPart.Headers.ContentDisposition.Name.Trim(""""c))
        Assert.Equal("4", fieldPart.ReadAsStringAsync().Result)
    End Sub
End Class
