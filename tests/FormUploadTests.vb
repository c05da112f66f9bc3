Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
Imports WebSync
Imports Xunit

' One class, so that the test that changes byPassProxy and http_proxy never runs beside the others.
Public Class FormUploadTests
    Private Shared ReadOnly baseURL As String = StartService()

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port, and Stop frees it again so that the service,
        ' or a dead proxy, can use that number.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function StartService() As String
        Dim url = "http://127.0.0.1:" & FreePort() & "/"
        WebService.Start(url)
        Return url
    End Function

    ''' <summary>
    ''' The named fields of the service's JSON answer, joined by spaces; a null field reads "null".
    ''' </summary>
    Private Shared Function Fields(ByVal body As Object, ByVal ParamArray names As String()) As String
        If TypeOf body Is StreamReader Then body = body.ReadToEnd()
        Dim answer = JObject.Parse(body)
        ' For the answer {"path":"/upload/part1","token":"tok"} and the names "path", "token", the
        ' result is "/upload/part1 tok"; a missing token header is serialized as null and reads
        ' "null".
        Return String.Join(" ", names.Select(Function(name) If(answer(name).Type = JTokenType.Null, "null", answer(name).ToString())))
    End Function

    Private Shared Function Form(ByVal name As String) As FormUrlEncodedContent
        Return New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"name", name}})
    End Function

    Private Shared Function TempFile(ByVal text As String) As String
        TempFile = Path.GetTempFileName()
        File.WriteAllText(TempFile, text)
    End Function

    <Fact>
    Public Sub UploadFilePostsThePartWithTokenAndMD5()
        Dim hashValue As String
        Using hasher = MD5.Create()
            ' File.WriteAllText writes UTF-8 with no byte order mark, so this hash matches the
            ' bytes that TempFile puts on disk.
            hashValue = BitConverter.ToString(hasher.ComputeHash(Text.Encoding.UTF8.GetBytes("part one"))).Replace("-", "")
        End Using
        Dim pair = FormUpload.UploadFile(baseURL + "upload", TempFile("part one"), "part1", "tok", hashValue)
        Assert.Equal(HttpStatusCode.OK, pair.Key.StatusCode)
        ' The service stores the upload under the URL path plus "/" plus the file name, and it
        ' keeps only the multipart part named "file".
        Assert.Equal("/upload/part1 tok part one", Fields(pair.Value, "path", "token", "content"))
        ' A name with a space, "&", "#" or "+" reaches the service whole.
        pair = FormUpload.UploadFile(baseURL + "upload", TempFile("part one"), "part 1 & 2 #3+4", "tok", hashValue)
        ' The service reads the name from the file_name query parameter, so it has to arrive
        ' escaped: a bare "&" would split the parameter, "#" would end the query and "+" would
        ' decode as a space.
        Assert.Equal("/upload/part 1 & 2 #3+4 part one", Fields(pair.Value, "path", "content"))
    End Sub

    <Fact>
    Public Sub UploadFileErrors()
        ' A file that does not open is logged and gives the default pair.
        Assert.Null(FormUpload.UploadFile(baseURL + "upload", Path.Combine(Path.GetTempPath(), "no-such-part"), "part1", "tok", "00").Key)
        ' A wrong md5 gives back the service's 400, not a throw.
        Assert.Equal(HttpStatusCode.BadRequest, FormUpload.UploadFile(baseURL + "upload", TempFile("part"), "part1", "tok", "00").Key.StatusCode)
        ' Nothing listens on the port: the network failure is thrown.
        Assert.Throws(Of AggregateException)(Function() FormUpload.UploadFile("http://127.0.0.1:" & FreePort() & "/upload", TempFile("part"), "part1", "tok", "00"))
    End Sub

    <Fact>
    Public Sub PostAndPutSendTheFormWithTheToken()
        ' The token reaches the service as the X-User-Authentication-Token header, which the
        ' answer echoes as "token".
        Assert.Equal("POST application/x-www-form-urlencoded tok name=first",
                     Fields(FormUpload.postRequest(baseURL + "form", "tok", Form("first")).Value, "method", "contentType", "token", "content"))
        Assert.Equal("PUT tok name=second",
                     Fields(FormUpload.putRequest(baseURL + "form", "tok", Form("second")).Value, "method", "token", "content"))
    End Sub

    ''' <summary>
    ''' Unlike UploadFile, postRequest gives the default pair, with a Nothing key, when the service
    ''' answers 400.
    ''' </summary>
    <Fact>
    Public Sub PostRequestSendsJSON()
        Dim pair = FormUpload.postRequest(baseURL + "json", "tok", "{""a"":1}")
        Assert.Equal(HttpStatusCode.OK, pair.Key.StatusCode)
        Assert.Equal("application/json tok {""a"":1}", Fields(pair.Value, "contentType", "token", "content"))
        ' The service answers 400 to a body that is not the file part that the query announces.
        Assert.Null(FormUpload.postRequest(baseURL + "json?file_name=a&md5=00", "tok", "{}").Key)
    End Sub

    <Fact>
    Public Sub DeleteRemovesAndReturnsANotFound()
        FormUpload.postRequest(baseURL + "gone", "tok", Form("x"))
        Assert.Equal("DELETE tok name=x", Fields(FormUpload.deleteRequest(baseURL + "gone", "tok").Value, "method", "token", "content"))
        ' A second DELETE gets the service's 404 back as a pair, not the default pair.
        Assert.Equal(HttpStatusCode.NotFound, FormUpload.deleteRequest(baseURL + "gone", "tok").Key.StatusCode)
    End Sub

    <Fact>
    Public Sub GetRequestSendsTheTokenOnlyWhenGiven()
        FormUpload.postRequest(baseURL + "read", "tok", Form("x"))
        Dim pair = FormUpload.GetRequest(baseURL + "read", "tok")
        Assert.Equal(HttpStatusCode.OK, pair.Key.StatusCode)
        Assert.Equal("tok name=x", Fields(pair.Value, "token", "content"))
        ' With no token given, no header is sent, so the echoed token is null.
        Assert.Equal("null", Fields(FormUpload.GetRequest(baseURL + "read").Value, "token"))
        Assert.Equal(HttpStatusCode.NotFound, FormUpload.GetRequest(baseURL + "nothing-here", "tok").Key.StatusCode)
    End Sub

    <Fact>
    Public Sub ConnectWebRequestPostsXMLAndGets()
        ' connectWebRequest sends no token header, and the body goes as application/xml.
        Assert.Equal("null application/xml <a/>",
                     Fields(FormUpload.connectWebRequest(baseURL + "xml", "POST", "<a/>").Value, "token", "contentType", "content"))
        Dim pair = FormUpload.connectWebRequest(baseURL + "xml", "GET", "")
        Assert.Equal(HttpStatusCode.OK, pair.Key.StatusCode)
        Assert.Equal("<a/>", Fields(pair.Value, "content"))
        ' Unlike GetRequest, connectWebRequest gives the default pair on a 404.
        Assert.Null(FormUpload.connectWebRequest(baseURL + "nothing-here", "GET", "").Key)
    End Sub

    <Fact>
    Public Sub ByPassProxyDecidesWhetherTheSystemProxyIsUsed()
        Dim savedProxy = Environment.GetEnvironmentVariable("http_proxy")
        ' A proxy where nothing listens: only a direct call reaches the service.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & FreePort() & "/")
        Try
            ' The test expects a direct call when byPassProxy is True, and the http_proxy proxy,
            ' where nothing listens, when it is False; these four calls then give the default
            ' pair.
            For Each bypass In {True, False}
                FormUpload.byPassProxy = bypass
                Dim reached = {FormUpload.postRequest(baseURL + "proxied", "tok", Form("x")).Key IsNot Nothing,
                               FormUpload.putRequest(baseURL + "proxied", "tok", Form("y")).Key IsNot Nothing,
                               FormUpload.GetRequest(baseURL + "proxied", "tok").Key IsNot Nothing,
                               FormUpload.deleteRequest(baseURL + "proxied", "tok").Key IsNot Nothing}
                Assert.Equal({bypass, bypass, bypass, bypass}, reached)
            Next
            FormUpload.byPassProxy = True
            ' Sent directly, the upload reaches the service, which rejects the md5 "00" with a
            ' 400; through the dead proxy, the failure is thrown.
            Assert.Equal(HttpStatusCode.BadRequest, FormUpload.UploadFile(baseURL + "proxied", TempFile("part"), "part1", "tok", "00").Key.StatusCode)
            FormUpload.byPassProxy = False
            Assert.Throws(Of AggregateException)(Function() FormUpload.UploadFile(baseURL + "proxied", TempFile("part"), "part1", "tok", "00"))
        Finally
            ' byPassProxy is shared state, so it goes back to False and http_proxy to its saved
            ' value even when an assert fails.
            FormUpload.byPassProxy = False
            Environment.SetEnvironmentVariable("http_proxy", savedProxy)
        End Try
    End Sub
End Class
