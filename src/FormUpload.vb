' Wraps blocking HTTP calls to a service that authenticates with an X-User-Authentication-Token
' header: a multipart file upload, plus form-encoded POST and PUT, DELETE and GET, all built on
' HttpClient, and raw HttpWebRequest calls that send XML or JSON bodies. Every method waits on
' async tasks with .Result and returns a KeyValuePair whose Key is the response object and whose
' Value is the body, either as text or as an open StreamReader that the caller reads and disposes.
' Each HttpClient-based call reads the shared byPassProxy flag and chooses between a handler with
' an empty WebProxy and a default HttpClient. A second class sends string encryption and
' decryption through a late-bound COM object.
Imports log4net
Imports System.Text
Imports System.IO
Imports System.Net.Http
Imports System.Net
Imports System.Threading
Imports System.Net.Http.Headers
Imports Newtonsoft

Namespace WebSync
Public NotInheritable Class FormUpload
    ''' <summary>
    ''' Logger named after the declaring type: in a shared field initializer, GetCurrentMethod is
    ''' the type's static constructor, whose DeclaringType is FormUpload.
    ''' </summary>
    Private Shared log As ILog =
            LogManager.GetLogger(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType)
    Private Shared ReadOnly textEncoding As Encoding = Encoding.UTF8
    ' Global
    Public Shared byPassProxy As Boolean = False

    Private Const usingProxy As String = "Using Proxy"

    ''' <summary>
    ''' Used only by UploadFile: 5.0 minutes gives a 300-second timeout, shorter than the 1000000 ms
    ''' (about 16.7 minutes) the other HttpClient calls use.
    ''' </summary>
    Public Const uploadTimeout As Double = 5.0 'Minutes

    ''' <summary>
    ''' Posts one file as the "file" part of a multipart form and returns the HttpResponseMessage
    ''' with the whole body as text. Failures while waiting on the task surface as
    ''' AggregateException and are rethrown. Any other exception is logged and the method returns
    ''' Nothing, which for this Structure is a pair whose Key and Value are both Nothing, so callers
    ''' must test Key rather than the pair.
    ''' </summary>
    Public Shared Function UploadFile(ByVal URI As String, ByVal filePath As String, ByVal fileName As String, ByVal api_token As String, ByVal MD5hashValue As String) As KeyValuePair(Of Object, String)
        Dim requestTimer = New Stopwatch()
        requestTimer.Start()
        Try
            ' The query is appended with "?", so URI must not already carry one, and only fileName
            ' is escaped; for example "base/upload" with file "part 1.bin" and hash "abc" becomes
            ' "base/upload?file_name=part%201.bin&md5=abc".
            URI = URI + "?file_name=" + System.Uri.EscapeDataString(fileName) + "&md5=" + MD5hashValue

            ' The file stream is opened before the branch so that both paths share it, and it is
            ' disposed with formContent when that Using ends, because MultipartFormDataContent
            ' disposes its parts.
            Dim fileContent = New StreamContent(System.IO.File.OpenRead(filePath))

            ' Sets the process-wide default for ServicePoints created after this, not just for
            ' this call; the per-client ExpectContinue header below covers the HttpClient request
            ' itself.
            System.Net.ServicePointManager.Expect100Continue = False
            If (byPassProxy) Then
                log.Info(usingProxy)
                Dim clientHandler As HttpClientHandler = New HttpClientHandler()
                ' A WebProxy with no address treats every destination as bypassed, so requests go
                ' direct instead of through the system default proxy.
                clientHandler.Proxy = New WebProxy()
                ' True makes the client dispose the handler along with itself.
                Using client As New HttpClient(clientHandler, True)
                    Using formContent As New MultipartFormDataContent()
                        formContent.Add(fileContent, "file", fileName)

                        client.DefaultRequestHeaders.ExpectContinue = False
                        client.Timeout = TimeSpan.FromMinutes(uploadTimeout)
                        client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                        ' .Result blocks the calling thread until the whole response is buffered;
                        ' non-success status codes do not throw, so the caller has to check the
                        ' response status.
                        Dim response = client.PostAsync(URI, formContent).Result
                        Dim responseData = New StreamReader(response.Content.ReadAsStreamAsync().Result,
                                                        System.Text.Encoding.UTF8).ReadToEnd()
                        ' The response is returned from inside the Using; because its content was
                        ' buffered before PostAsync completed, it stays readable after the client
                        ' is disposed.
                        Dim uploadResult = New KeyValuePair(Of Object, String)(response, responseData)


                        requestTimer.Stop()
                        ' "/" on a Long yields a Double, so 2345 ms is logged as "2.345".
                        log.Info("Part No : " + fileName + " Time taken : " + CStr(requestTimer.ElapsedMilliseconds / 1000))
                        Return uploadResult
                    End Using
                End Using
            End If

            ' Reached only when byPassProxy is False, because the bypass branch returns or throws
            ' inside its Using.
            Using client As New HttpClient()
                Using formContent As New MultipartFormDataContent()
                    formContent.Add(fileContent, "file", fileName)

                    client.DefaultRequestHeaders.ExpectContinue = False
                    client.Timeout = TimeSpan.FromMinutes(uploadTimeout)
                    client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                    Dim response = client.PostAsync(URI, formContent).Result
                    Dim responseData = New StreamReader(response.Content.ReadAsStreamAsync().Result,
                                                        System.Text.Encoding.UTF8).ReadToEnd()
                    Dim uploadResult = New KeyValuePair(Of Object, String)(response, responseData)


                    requestTimer.Stop()
                    log.Info("Part No : " + fileName + " Time taken : " + CStr(requestTimer.ElapsedMilliseconds / 1000))
                    Return uploadResult
                End Using
            End Using
        Catch exc As AggregateException
            ' Rethrowing keeps the original stack; this handler has to come before the general
            ' Exception handler, which would otherwise catch these.
            Throw
        Catch exc As Exception
            ' The time logged here runs up to the failure, not to a finished upload.
            requestTimer.Stop()
            log.Error("Part No : " + fileName + " Time taken : " + CStr(requestTimer.ElapsedMilliseconds / 1000))
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
        End Try

        ' Reached only after the general handler has logged; yields the default pair (Nothing,
        ' Nothing).
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts url-encoded form data and returns the response with an unread StreamReader over its
    ''' body; the caller owns both and must dispose them. A WebException returns the default pair
    ''' without logging; other exceptions, including AggregateException from .Result, are logged and
    ''' also return the default pair.
    ''' </summary>
    Public Shared Function postRequest(ByVal URI As String, ByVal api_token As String, ByVal content As FormUrlEncodedContent) As KeyValuePair(Of Object, StreamReader)
        Try
            If (byPassProxy) Then
                log.Info(usingProxy)
                Dim clientHandler As HttpClientHandler = New HttpClientHandler()
                clientHandler.Proxy = New WebProxy()

                Using client As New HttpClient(clientHandler, True)
                    ' 1000000 ms is 1000 seconds, about 16 minutes 40 seconds.
                    client.Timeout = TimeSpan.FromMilliseconds(1000000)
                    client.DefaultRequestHeaders.ExpectContinue = False
                    client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                    Dim response = client.PostAsync(URI, content).Result
                    ' The reader wraps already-buffered content, so it stays valid after the
                    ' client's Using ends.
                    Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                    Return New KeyValuePair(Of Object, StreamReader)(response, responseData)
                End Using
            End If

            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(1000000)
                client.DefaultRequestHeaders.ExpectContinue = False
                client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                Dim response = client.PostAsync(URI, content).Result
                Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                Return New KeyValuePair(Of Object, StreamReader)(response, responseData)
            End Using

        Catch exWeb As WebException
            Return Nothing
        Catch exc As Exception
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends one HttpWebRequest with the given verb through the default proxy and returns the
    ''' HttpWebResponse and a StreamReader on success. HttpWebRequest throws WebException for error
    ''' status codes, so those go to the catch, which closes the error response to release its
    ''' connection and then returns the default pair.
    ''' </summary>
    Public Shared Function connectWebRequest(ByVal URL As String, ByVal method As String, ByVal POSTdata As String) As KeyValuePair(Of Object, StreamReader)
        Dim responseStream As StreamReader
        Dim ASCIIEnkoder As New ASCIIEncoding
        Dim request As HttpWebRequest
        Dim response As HttpWebResponse
        Try
            request = HttpWebRequest.Create(URL)
            request.Accept = "*/*"
            request.AllowAutoRedirect = True
            request.UserAgent = "http_requester/0.1"
            ' 10000 ms (10 s) applies to GetRequestStream and GetResponse.
            request.Timeout = 10000 'Timeout after 10 seconds
            request.Method = method

            'added header for error.Expectation Failed
            request.ServicePoint.Expect100Continue = False
            ' Case-sensitive comparison: only "POST" sends a body, and any other verb ignores
            ' POSTdata.
            If request.Method = "POST" Then
                request.ContentType = "application/xml"
                ' ASCIIEncoding turns each character above code 127 into "?", so "é" is sent as
                ' "?"; the length is counted in bytes after encoding.
                Dim byteSourceText As Byte() = ASCIIEnkoder.GetBytes(POSTdata)
                ' ContentLength has to be set before GetRequestStream and has to match the number
                ' of bytes written.
                request.ContentLength = byteSourceText.Length
                Dim writeStream As Stream = request.GetRequestStream()
                writeStream.Write(byteSourceText, 0, byteSourceText.Length)
                ' Closing the stream finishes the body before GetResponse is called.
                writeStream.Close()
            End If
            response = request.GetResponse()
            responseStream = New StreamReader(response.GetResponseStream())
            Return New KeyValuePair(Of Object, StreamReader)(response, responseStream)

        Catch ex As Exception
            log.Error(ex.Message, ex)
            If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then
                CType(ex, WebException).Response.Close()
            End If
        Finally
            ' Clearing the locals does not affect the objects already placed in the returned pair.
            request = Nothing
            response = Nothing
            ASCIIEnkoder = Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a JSON body with HttpWebRequest. Proxy is Nothing, so it connects directly whatever
    ''' byPassProxy says. Any failure, including the WebException thrown for error status codes, is
    ''' logged and returns a pair of Nothing and Nothing.
    ''' </summary>
    Public Shared Function postRequest(ByVal URI As String, ByVal api_token As String, ByVal content As String) As KeyValuePair(Of Object, StreamReader)
        Try
            Dim responseStream As StreamReader
            Dim ASCIIEnkoder As New ASCIIEncoding
            Dim request As HttpWebRequest
            Dim response As HttpWebResponse
            request = HttpWebRequest.Create(URI)
            ' Logs the full URI and JSON body, while the token is logged only as a mask.
            log.Info("URI - " & URI + vbNewLine + "JSON - " + content)
            log.Info("API KEY - " + "****")
            request.Accept = "*/*"
            request.AllowAutoRedirect = True
            request.UserAgent = "http_requester/0.1"
            ' 100000 ms is 100 seconds.
            request.Timeout = 100000
            request.Method = "POST"
            request.Proxy = Nothing
            'added header for error.Expectation Failed
            request.ServicePoint.Expect100Continue = False
            request.Headers.Add("X-User-Authentication-Token", api_token)
            request.ContentType = "application/json"
            If request.Method = "POST" Then
                ' Same ASCII encoding as connectWebRequest, so any non-ASCII character in the JSON
                ' is sent as "?".
                Dim byteSourceText As Byte() = ASCIIEnkoder.GetBytes(content)
                request.ContentLength = byteSourceText.Length
                Dim writeStream As Stream = request.GetRequestStream()
                writeStream.Write(byteSourceText, 0, byteSourceText.Length)
                writeStream.Close()
            End If
            ' The timer starts after the body is written, so it measures only the wait for
            ' GetResponse.
            Dim requestTimer = New Stopwatch()
            requestTimer.Start()
            response = request.GetResponse()
            responseStream = New StreamReader(response.GetResponseStream())
            requestTimer.Stop()
            log.Info("Response Time taken " & CStr(requestTimer.ElapsedMilliseconds / 1000))
            Return New KeyValuePair(Of Object, StreamReader)(response, responseStream)

        Catch exc As Exception
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
            ' Closing the error response frees its connection, since no caller receives it.
            If TypeOf exc Is WebException AndAlso CType(exc, WebException).Response IsNot Nothing Then
                CType(exc, WebException).Response.Close()
            End If
            ' This explicit pair equals the default that the other methods return through Nothing.
            Return New KeyValuePair(Of Object, StreamReader)(Nothing, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the form-encoded postRequest but uses PUT; it returns the response with an
    ''' unread reader, or the default pair on an exception.
    ''' </summary>
    Public Shared Function putRequest(ByVal URI As String, ByVal api_token As String,
                                         ByVal content As FormUrlEncodedContent) As KeyValuePair(Of Object, StreamReader)
        Try
            If (byPassProxy) Then
                log.Info(usingProxy)
                Dim clientHandler As HttpClientHandler = New HttpClientHandler()
                clientHandler.Proxy = New WebProxy()
                Using client As New HttpClient(clientHandler, True)
                    client.Timeout = TimeSpan.FromMilliseconds(1000000)
                    client.DefaultRequestHeaders.ExpectContinue = False
                    client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                    Dim response = client.PutAsync(URI, content).Result
                    Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                    Return New KeyValuePair(Of Object, StreamReader)(response, responseData)

                End Using
            End If

            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(1000000)
                client.DefaultRequestHeaders.ExpectContinue = False
                client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                Dim response = client.PutAsync(URI, content).Result
                Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                Return New KeyValuePair(Of Object, StreamReader)(response, responseData)

            End Using
        Catch exWeb As WebException
            Return Nothing
        Catch exc As Exception
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends DELETE with no body; it follows the same return and error handling as putRequest.
    ''' </summary>
    Public Shared Function deleteRequest(ByVal URI As String, ByVal api_token As String) _
        As KeyValuePair(Of Object, StreamReader)
        Try
            If (byPassProxy) Then
                log.Info(usingProxy)
                Dim clientHandler As HttpClientHandler = New HttpClientHandler()
                clientHandler.Proxy = New WebProxy()
                Using client As New HttpClient(clientHandler, True)
                    client.Timeout = TimeSpan.FromMilliseconds(1000000)
                    client.DefaultRequestHeaders.ExpectContinue = False
                    client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                    Dim response = client.DeleteAsync(URI).Result
                    Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                    Return New KeyValuePair(Of Object, StreamReader)(response, responseData)
                End Using
            End If

            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(1000000)
                client.DefaultRequestHeaders.ExpectContinue = False
                client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                Dim response = client.DeleteAsync(URI).Result
                Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                Return New KeyValuePair(Of Object, StreamReader)(response, responseData)
            End Using
        Catch exWeb As WebException
            Return Nothing
        Catch exc As Exception
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other methods, the Key is typed as HttpResponseMessage. The token header is added
    ''' only when api_token is non-empty, so the default "" sends the request without
    ''' authentication.
    ''' </summary>
    Public Shared Function GetRequest(ByVal URI As String, Optional ByVal api_token As String = "") As _
        KeyValuePair(Of HttpResponseMessage, StreamReader)
        Try
            If (byPassProxy) Then
                log.Info(usingProxy)
                Dim clientHandler As HttpClientHandler = New HttpClientHandler()
                clientHandler.Proxy = New WebProxy()
                Using client As New HttpClient(clientHandler, True)
                    client.Timeout = TimeSpan.FromMilliseconds(1000000)
                    client.DefaultRequestHeaders.ExpectContinue = False
                    If (api_token <> "") Then
                        client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                    End If

                    Dim response = client.GetAsync(URI).Result
                    Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                    Return New KeyValuePair(Of HttpResponseMessage, StreamReader)(response, responseData)
                End Using
            End If
            ' using default proxy
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(1000000)
                client.DefaultRequestHeaders.ExpectContinue = False
                If (api_token <> "") Then
                    client.DefaultRequestHeaders.Add("X-User-Authentication-Token", api_token)
                End If

                Dim response = client.GetAsync(URI).Result
                Dim responseData As StreamReader = New StreamReader(response.Content.ReadAsStreamAsync().Result, System.Text.Encoding.UTF8)
                Return New KeyValuePair(Of HttpResponseMessage, StreamReader)(response, responseData)
            End Using
        Catch exWeb As WebException
            ' The default pair here has a Key of Nothing, typed as HttpResponseMessage.
            Return Nothing
        Catch exc As Exception
            log.Error(URI)
            log.Error(exc.Message, exc)
            If exc.InnerException IsNot Nothing Then
                log.Error(exc.InnerException.Message)
            End If
            Return Nothing
        End Try
    End Function

End Class




''' <summary>
''' Creates a COM class late-bound by ProgID and uses it to encrypt or decrypt a string with an
''' optional key tag.
''' </summary>
Public Class solbeniaBlowFishEncFromLic
    ''' <summary>
    ''' encType "E" encrypts and "D" decrypts. With any other value, or on any exception, including
    ''' failure to create the COM object, the return variable is never assigned, so the result is
    ''' Nothing.
    ''' </summary>
    Public Shared Function getBlowFishValue(ByVal encType As String, ByVal encStr As String, Optional ByVal keyTag As String = "") As String
        Try
            Dim solbeniaEmbedCom As Object = Nothing
            ' CreateObject needs the COM class registered on the machine; the method calls below
            ' are late-bound and resolved at run time.
            solbeniaEmbedCom = CreateObject("Ray_SubscribSOLBENIA.clsLicence")
            If encType = "E" Then
                getBlowFishValue = solbeniaEmbedCom.EncryptStrToBlowFish(encStr, keyTag)
            ElseIf encType = "D" Then
                getBlowFishValue = solbeniaEmbedCom.DecryptBlowFishToString(encStr, keyTag)
            End If
            solbeniaEmbedCom = Nothing

        Catch exc As Exception

        End Try

    End Function


End Class
End Namespace
