' Extends WebClient so each request gets a timeout given in seconds and an extra header from
' Utils.GetHttpAcceptLanguage. Failures on either response path and in the async completion
' handlers are copied into ErrorMessage, and response failures also raise RequestErrorOccurred.
' The async response path keeps the request headers and a file extension mapped from Content-Type,
' and progress events are passed on only when the percentage changes.
Imports System.ComponentModel
Imports System.Net
Imports System.Threading

Public Class XWebClient
    Inherits WebClient
    ''' <summary>
    ''' Timeout in seconds; GetWebRequest multiplies it by 1000, so the default 30 becomes 30000
    ''' milliseconds.
    ''' </summary>
    Private m_timeout As Integer = 30
    Private m_extensionName As String = String.Empty
    Private m_requestHeaders As WebHeaderCollection = Nothing
    ''' <summary>
    ''' Last percentage passed on; it starts at -1 so the first progress event, even at 0, gets
    ''' through.
    ''' </summary>
    Private m_progress As Integer = -1
    ''' <summary>
    ''' Returns Nothing for a null collection; keys with more than one value are left out, so two
    ''' Set-Cookie values yield no Set-Cookie entry.
    ''' </summary>
    Public Shared Function GetHeaders(header As WebHeaderCollection) As Dictionary(Of String, String)
        Dim headers As Dictionary(Of String, String) = Nothing
        If (header IsNot Nothing) AndAlso (header.AllKeys IsNot Nothing) Then
            headers = New Dictionary(Of String, String)()
            For Each key As String In header.AllKeys
                Dim values As String() = header.GetValues(key)
                If (values IsNot Nothing) AndAlso (values.Length = 1) Then
                    headers.Add(key, values(0))
                End If
            Next
        End If
        Return headers
    End Function

    Public Event ResponseHeadersReceived(sender As Object, e As WebResponse)

    Public Event RequestErrorOccurred(sender As Object, e As Exception)

    Public Property ErrorMessage As String = String.Empty

    Public Sub New()
        m_timeout = 30
    End Sub

    Public Sub New(TimeOut As Integer)
        MyBase.New()
        m_timeout = TimeOut
    End Sub

    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        ' Headers.Add with a single string expects a name:value line, so the returned text must
        ' have that form.
        request.Headers.Add(Utils.GetHttpAcceptLanguage())
        request.Timeout = m_timeout * 1000
        Return request
    End Function

    Public ReadOnly Property DownloadedFileExtensionName() As String
        Get
            ' Empty until an async response arrives; lowercased so a mapped PDF comes back as pdf.
            Return m_extensionName.ToLower()
        End Get
    End Property

    Public ReadOnly Property RequestHeaders() As WebHeaderCollection
        Get
            Return m_requestHeaders
        End Get
    End Property

    ''' <summary>
    ''' Asynchronous path: stores the request headers and the extension from Content-Type before
    ''' raising ResponseHeadersReceived. On failure it sets ErrorMessage, raises
    ''' RequestErrorOccurred and rethrows, so the base client reports the real error.
    ''' </summary>
    Protected Overrides Function GetWebResponse(request As WebRequest, result As IAsyncResult) As WebResponse
        Try
            m_requestHeaders = request.Headers
            Dim response As WebResponse = MyBase.GetWebResponse(request, result)
            m_extensionName = ApacheMimeTypes.GetExtensionFromMime(response.ContentType)
            RaiseEvent ResponseHeadersReceived(Me, response)
            Return response
        Catch ex As Exception
            ErrorMessage = ex.Message
            RaiseEvent RequestErrorOccurred(Me, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The synchronous path only records errors; it leaves the extension and request headers
    ''' untouched and raises no ResponseHeadersReceived.
    ''' </summary>
    Protected Overrides Function GetWebResponse(request As WebRequest) As WebResponse
        Try
            Return MyBase.GetWebResponse(request)
        Catch ex As Exception
            ErrorMessage = ex.Message
            RaiseEvent RequestErrorOccurred(Me, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ErrorMessage is set before the base raises the completed event, so handlers can read it;
    ''' success leaves it unchanged.
    ''' </summary>
    Protected Overrides Sub OnDownloadStringCompleted(e As DownloadStringCompletedEventArgs)
        If e.Cancelled Then
            ErrorMessage = "Cancelled"
        ElseIf e.Error IsNot Nothing Then
            ErrorMessage = e.Error.Message
        End If
        MyBase.OnDownloadStringCompleted(e)
    End Sub

    Protected Overrides Sub OnDownloadFileCompleted(e As AsyncCompletedEventArgs)
        If e.Cancelled Then
            ErrorMessage = "Cancelled"
        ElseIf e.Error IsNot Nothing Then
            ErrorMessage = e.Error.Message
        End If
        MyBase.OnDownloadFileCompleted(e)
    End Sub

    ''' <summary>
    ''' Drops repeats, so many chunks reported at 42% raise one event.
    ''' </summary>
    Protected Overrides Sub OnDownloadProgressChanged(e As DownloadProgressChangedEventArgs)
        If e.ProgressPercentage = m_progress Then
            Return
        End If
        m_progress = e.ProgressPercentage
        MyBase.OnDownloadProgressChanged(e)
    End Sub
End Class
