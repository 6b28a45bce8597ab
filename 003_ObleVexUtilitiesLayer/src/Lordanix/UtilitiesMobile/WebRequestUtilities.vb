Imports System.IO
Imports System.Net

Namespace Lordanix.UtilitiesMobile

Public Class WebRequestUtilities
    ''' <summary>
    ''' Get redirect url from an http web response
    ''' </summary>
    Public Shared Async Function TryGetURLFromHTTPRequest(url As String) As Task(Of String)
        ' Downloads the page and returns the text after "window.location" up to the next single
        ' quote. The 17-character skip covers "window.location='", so "window.location='abc'"
        ' yields abc. Other spacing or quoting shifts the start, and a missing closing quote makes
        ' Substring throw, which is reported as a retrieval error.
        Dim responseString As String = ""
        Try
            Dim request = DirectCast(HttpWebRequest.Create(New Uri(url)), HttpWebRequest)
            Dim asyncResult As IAsyncResult = request.BeginGetResponse(Nothing, Nothing)

            'Check for timeout
            asyncResult.AsyncWaitHandle.WaitOne(30000)

            Dim response = DirectCast(request.EndGetResponse(asyncResult), HttpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            responseString = Await New StreamReader(responseStream).ReadToEndAsync()
            Await responseStream.FlushAsync()
        Catch ex As Exception
            Throw New Exception("Error obteniendo el url. " & ex.Message, ex)
        End Try

        If responseString.Contains("window.location") Then
            Try
                Dim ini = responseString.IndexOf("window.location") + 17
                Dim fin = responseString.IndexOf("'", ini + 1)
                responseString = responseString.Substring(ini, fin - ini)
            Catch ex As Exception
                Throw New Exception("Error al recuperar la url: " & ex.Message, ex)
            End Try
        Else
            Throw New Exception("Formato de cadena de retorno no reconocida")
        End If

        Return responseString
    End Function
End Class

End Namespace
