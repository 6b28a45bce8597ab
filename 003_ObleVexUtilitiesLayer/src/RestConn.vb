' Sends a GET or POST with the shared bearer token and, when the reply is not 200 OK, logs in
' again and retries. RestSend runs at most two passes. Each pass keeps the reply body with its
' double quotes changed, and on failure it posts fixed credentials to the host's authenticate
' endpoint.
Imports System
Imports System.Linq
Imports System.Threading.Tasks
Imports RestSharp
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net
Imports Newtonsoft.Json
Imports ObleVex.UtilitiesLayer.Code

Public Class RestConn
    ''' <summary>
    ''' This value is shared by all callers. After a non-200 response it is replaced by the token
    ''' that a successful authentication returns.
    ''' </summary>
    Public Shared Property LastToken As String

    ''' <summary>
    ''' Accepts a server certificate only when no SSL policy errors were reported.
    ''' </summary>
    Private Shared Function ServerCertificateValidationCallback(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    Public Shared Async Function RestSend(url As String, metodo As String, str As String) As Task(Of String)
        Dim Ret As String = String.Empty

        Dim Intento As Integer = 0

        Do
            Dim strJson As String = str

            Dim client As RestClient = New RestClient(url)

            ' A wrapped value such as ["abc"] becomes abc. Values that do not start with [" are
            ' left as they are.
            If Not String.IsNullOrWhiteSpace(str) AndAlso str.StartsWith("[""", StringComparison.Ordinal) Then strJson = str.Trim(""""c, "["c, "]"c)

            ' For the login endpoint the unwrapped value is added to the URL, so ["abc"] gives
            ' login?str=abc. The POST body below still uses the original str.
            If url.Contains("api/app/login?str=") Then
                client.Dispose()
                client = New RestClient(url & strJson)
            End If

            Dim request As RestRequest
            ' Only "P" selects POST, and any other metodo sends a GET with no body.
            If metodo = "P" Then
                request = New RestRequest() With {.Method = Method.Post}

                request.AddHeader("Content-Type", "application/json")

                request.AddStringBody(str, DataFormat.Json)
            Else
                request = New RestRequest() With {.Method = Method.Get}
            End If

            request.AddHeader("Authorization", "Bearer " & LastToken)
            'Ver: https://stackoverflow.com/questions/42306896/could-not-establish-trust-relationship-for-the-ssl-tls-secure-channel-with-a-cor
            ServicePointManager.ServerCertificateValidationCallback = AddressOf ServerCertificateValidationCallback

            Dim response As RestResponse = client.ExecuteAsync(request, Nothing).GetAwaiter.GetResult


            ' With no content, Ret keeps its earlier value: empty on the first pass, or the first
            ' pass's body on the retry.
            If response IsNot Nothing AndAlso response.Content IsNot Nothing Then
                'Lo que devuelve 'dowork es un json, 'callStoredProcedure devuelve un string con el mensaje de error, y datos que correspondan
                If url.Contains("api/app/dowork") Then
                    ' dowork replies keep their shape by turning double quotes into single quotes.
                    ' Other replies lose them entirely, so "OK" becomes OK.
                    Ret = response.Content.Replace("""", "'")
                Else
                    Ret = response.Content.Replace("""", "")
                End If
            End If

            If response.StatusCode <> HttpStatusCode.OK Then
                Dim strHost As String = AppBase.HostWS
                If Not strHost.StartsWith("http") Then strHost = "https://" & AppBase.HostWS

                client.Dispose()
                client = New RestClient(strHost & "/api/login/authenticate")

                request = New RestRequest() With {.Method = Method.Post}

                request.AddHeader("Content-Type", "application/json")

                request.AddStringBody("{""Username"":""admin"", ""Password"":""PASSWORD_PLACEHOLDER""}", DataFormat.Json)

                'Ver: https://stackoverflow.com/questions/42306896/could-not-establish-trust-relationship-for-the-ssl-tls-secure-channel-with-a-cor
                ServicePointManager.ServerCertificateValidationCallback = AddressOf ServerCertificateValidationCallback

                response = client.ExecuteAsync(request, Nothing).GetAwaiter.GetResult
                Dim strToken As String = response.Content

                ' A token sent as a JSON string arrives quoted, so "xyz" loses its first and last
                ' characters and becomes xyz.
                If Not String.IsNullOrWhiteSpace(strToken) AndAlso strToken.Chars(0) = """"c Then
                    strToken = strToken.Substring(1, strToken.Length - 2)
                End If

                ' A failed login leaves the old token in place, and the retry then uses it.
                If response.StatusCode = HttpStatusCode.OK Then LastToken = strToken

                ' The first failure sets 1 and runs the loop once more. A second failure sets 2
                ' and exits with that pass's body. Success sets 2 at once.
                Intento += 1
            Else
                Intento = 2
            End If
            client.Dispose()
        Loop While Intento <= 1

        Return Ret
    End Function
End Class
