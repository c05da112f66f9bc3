' Stand-in for the web service that FormUpload's calls were written for, which can't be had here.
' It keeps what is written to it in memory, by path, and answers from that; no auth rules, no
' persistence. Run as: mono WebService.exe [prefix]   (default http://127.0.0.1:8085/)
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Public Module WebService
    Private ReadOnly store As New Dictionary(Of String, Byte())

    Sub Main(ByVal args As String())
        Dim prefix = If(args.Length > 0, args(0), "http://127.0.0.1:8085/")
        Start(prefix)
        Console.WriteLine("Web service stand-in listening on " + prefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Listens on the prefix and answers its requests one at a time on a background thread.
    ''' </summary>
    Public Sub Start(ByVal prefix As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Dim worker As New Threading.Thread(
            Sub()
                While listener.IsListening
                    Try
                        Answer(listener.GetContext())
                    Catch exc As Exception
                        ' The listener was stopped, or the client went away.
                    End Try
                End While
            End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim request = context.Request
        Dim path = request.Url.AbsolutePath
        Dim fileName = request.QueryString("file_name")
        Dim md5 = request.QueryString("md5")
        Dim content As Byte() = Nothing
        Dim failure As String = Nothing
        Select Case request.HttpMethod
            Case "POST", "PUT"
                Dim body As New MemoryStream()
                request.InputStream.CopyTo(body)
                content = body.ToArray()
                If fileName IsNot Nothing AndAlso md5 IsNot Nothing Then
                    content = FilePart(content, request.ContentType)
                    path = path.TrimEnd("/"c) + "/" + fileName
                    If content Is Nothing OrElse Not String.Equals(HexMD5(content), md5, StringComparison.OrdinalIgnoreCase) Then
                        context.Response.StatusCode = 400
                        failure = "md5 does not match the part named file"
                    End If
                End If
                If failure Is Nothing Then store(path) = content
            Case "GET", "DELETE"
                If Not store.TryGetValue(path, content) Then
                    context.Response.StatusCode = 404
                    failure = "nothing stored at " + path
                ElseIf request.HttpMethod = "DELETE" Then
                    store.Remove(path)
                End If
        End Select

        Dim answerText = failure
        If failure Is Nothing Then
            context.Response.ContentType = "application/json"
            answerText = JsonConvert.SerializeObject(New With {
                .method = request.HttpMethod,
                .path = path,
                .token = request.Headers("X-User-Authentication-Token"),
                .contentType = request.ContentType,
                .content = Text.Encoding.UTF8.GetString(content),
                .size = content.Length,
                .md5 = HexMD5(content)})
        End If
        Dim answerBytes = Text.Encoding.UTF8.GetBytes(answerText)
        context.Response.OutputStream.Write(answerBytes, 0, answerBytes.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' The bytes of the multipart part named "file", or Nothing when the body holds none.
    ''' </summary>
    Private Function FilePart(ByVal body As Byte(), ByVal contentType As String) As Byte()
        Try
            Dim multipart As New ByteArrayContent(body)
            multipart.Headers.TryAddWithoutValidation("Content-Type", contentType)
            For Each part In multipart.ReadAsMultipartAsync().Result.Contents
                If part.Headers.ContentDisposition?.Name?.Trim(""""c) = "file" Then
                    Return part.ReadAsByteArrayAsync().Result
                End If
            Next
        Catch exc As Exception
            ' Not a multipart body.
        End Try
        Return Nothing
    End Function

    Private Function HexMD5(ByVal data As Byte()) As String
        Using hasher = MD5.Create()
            Return BitConverter.ToString(hasher.ComputeHash(data)).Replace("-", "")
        End Using
    End Function
End Module
