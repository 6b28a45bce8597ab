' Fetches a page and pulls a redirect target out of a window.location assignment in its body. The
' request is started with the Begin/End pattern, wrapped in a task and raced against a 30-second
' delay. The body is then read as text and searched for the script redirect.
Imports System.IO
Imports System.Net
Imports System.Threading.Tasks

Namespace Lordanix.UtilitiesMobile

Public Class WebRequestUtilities
    ''' <summary>
    ''' Get redirect url from an http web response
    ''' </summary>
    Public Shared Async Function TryGetURLFromHTTPRequest(url As String) As Task(Of String)
        Dim responseString As String = ""
        Try
            Dim request = DirectCast(HttpWebRequest.Create(New Uri(url)), HttpWebRequest)
            Dim asyncResult As IAsyncResult = request.BeginGetResponse(Nothing, Nothing)

            'Check for timeout
            Dim responseTask = Task.Factory.FromAsync(Of WebResponse)(asyncResult, AddressOf request.EndGetResponse)
            ' Whichever task finishes first wins; on timeout the request is aborted, and the Catch
            ' below rewraps the TimeoutException like any other failure.
            If Await Task.WhenAny(responseTask, Task.Delay(30000)) IsNot responseTask Then
                request.Abort()
                Throw New TimeoutException("Tiempo de espera agotado.")
            End If

            Using response = DirectCast(Await responseTask, HttpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    Using reader As New StreamReader(responseStream)
                        responseString = Await reader.ReadToEndAsync()
                        Await responseStream.FlushAsync()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw New Exception("Error obteniendo el url. " & ex.Message, ex)
        End Try

        If responseString.Contains("window.location") Then
            Try
                ' The offset 17 skips "window.location" (15 characters) plus two more, such as ='
                ' before the URL. The URL runs to the next single quote, and if none follows,
                ' Substring fails and the error is rewrapped.
                Dim ini = responseString.IndexOf("window.location") + 17
                Dim fin = responseString.IndexOf("'", ini + 1)
                responseString = responseString.Substring(ini, fin - ini)
            Catch ex As Exception
                Throw New Exception("Error al recuperar la url: " & ex.Message, ex)
            End Try
        Else
            ' A body without the marker is treated as an error instead of the raw text being
            ' returned.
            Throw New Exception("Formato de cadena de retorno no reconocida")
        End If

        Return responseString
    End Function
End Class

End Namespace
