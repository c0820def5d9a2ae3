' Sends requests to the server's rzaapi endpoint and turns the replies into typed results.
' GetObject makes a POST with a JSON body when given a request object and a GET otherwise. Each
' call uses a new HttpClient whose base address comes from the server name passed to the
' constructor. Error replies become HttpRequestException, plain-text replies are converted
' directly, and all other replies go through JsonSerializer.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Threading

Public Class ApiClient

    Public Shared Property CurrentDispatcher As Dispatcher

    Private ReadOnly Property ServerName As String = String.Empty

    Public Sub New(ServerName As String)
        Me._ServerName = ServerName
    End Sub

    Public Function GetBlobContainerSasUri() As Task(Of ResultBlobContainerSas)
        Return GetObject(Of ResultBlobContainerSas)("AutoUpdate/GetBlobContainerSasUri")
    End Function

    Public Async Function GetObject(Of TResult)(RequestUri As String) As Task(Of TResult)
        ' Passing Nothing as the request object makes the call a GET.
        Return Await GetObject(Of TResult)(RequestUri, Nothing)
    End Function

    Public Async Function GetObject(Of TResult)(RequestUri As String, RequestObject As Object) As Task(Of TResult)

        Dim httpRequestMessage As HttpRequestMessage
        If RequestObject IsNot Nothing Then
            Dim jsonContent = JsonSerializer.CreateJsonContent(Of Object)(RequestObject)
            httpRequestMessage = New HttpRequestMessage(HttpMethod.Post, RequestUri) With {
                .Content = jsonContent
            }
        Else
            httpRequestMessage = New HttpRequestMessage(HttpMethod.Get, RequestUri)
        End If

        Dim completionOption = HttpCompletionOption.ResponseContentRead
        'Client is normally IDisposable;
        Using httpClient As HttpClient = New HttpClient()

            ' The trailing slash lets relative paths append, so
            ' "AutoUpdate/GetBlobContainerSasUri" resolves under rzaapi. ServerName must be
            ' absolute or the Uri constructor throws.
            httpClient.BaseAddress = New Uri($"{ServerName}/rzaapi/")

            Dim httpResponseMessage = Await httpClient.SendAsync(httpRequestMessage, completionOption)

            ' This runs before EnsureSuccessStatusCode so the server's error text becomes the
            ' exception message.
            If httpResponseMessage.StatusCode = Net.HttpStatusCode.BadRequest Or
                httpResponseMessage.StatusCode = Net.HttpStatusCode.InternalServerError Then

                Dim errText = Await httpResponseMessage.Content.ReadAsStringAsync()
                Throw New Net.Http.HttpRequestException(errText)

            End If

            httpResponseMessage.EnsureSuccessStatusCode()

            If httpResponseMessage.Content.Headers.ContentType IsNot Nothing AndAlso httpResponseMessage.Content.Headers.ContentType.MediaType.Equals("text/plain") Then

                Dim contentStream = Await httpResponseMessage.Content.ReadAsStringAsync()
                ' CTypeDynamic converts the text at runtime and throws if TResult has no
                ' conversion from String.
                Return CTypeDynamic(Of TResult)(contentStream)

            Else

                Dim contentStream = Await httpResponseMessage.Content.ReadAsByteArrayAsync()
                Return JsonSerializer.Deserialize(Of TResult)(contentStream, httpResponseMessage.Headers)

            End If

        End Using

    End Function

End Class
