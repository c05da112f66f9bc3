' The library's example: runs each of FormUpload's calls against a web service, then encrypts the
' token with getBlowFishValue and decrypts it again. Run as:
'   mono Example.exe [--bypass] [--key TAG] <base URL> <token> <file>...
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports log4net.Config
Imports WebSync

Module Example
    Sub Main(ByVal args As String())
        BasicConfigurator.Configure()
        Dim keyTag = ""
        Dim rest As New List(Of String)
        Dim i = 0
        ' The loop splits flags from positional arguments; "--key" also takes the argument after
        ' it, and everything else is kept in order, so the first positional is the base URL, the
        ' second the token and the rest the files.
        While i < args.Length
            If args(i) = "--bypass" Then
                FormUpload.byPassProxy = True
            ElseIf args(i) = "--key" Then
                i += 1
                keyTag = args(i)
            Else
                rest.Add(args(i))
            End If
            i += 1
        End While
        Dim baseURL = rest(0).TrimEnd("/"c)
        Dim token = rest(1)

        For Each filePath In rest.Skip(2)
            Using hasher = MD5.Create()
                ' The hash is upper-case hex without dashes: bytes 0x0A 0xFF give "0A-FF", then
                ' "0AFF".
                Dim hashValue = BitConverter.ToString(hasher.ComputeHash(File.ReadAllBytes(filePath))).Replace("-", "")
                Show("UploadFile " + filePath, FormUpload.UploadFile(baseURL + "/files", filePath, Path.GetFileName(filePath), token, hashValue))
            End Using
        Next
        ' The calls run in an order that builds on itself: the form POST stores, the PUT replaces
        ' it, the GET reads it back, and the DELETE removes it.
        Show("postRequest form", FormUpload.postRequest(baseURL + "/form", token, Form("example")))
        Show("postRequest JSON", FormUpload.postRequest(baseURL + "/json", token, "{""name"":""example""}"))
        Show("putRequest", FormUpload.putRequest(baseURL + "/form", token, Form("changed")))
        Show("GetRequest with token", FormUpload.GetRequest(baseURL + "/form", token))
        Show("GetRequest without token", FormUpload.GetRequest(baseURL + "/json"))
        Show("deleteRequest", FormUpload.deleteRequest(baseURL + "/form", token))
        ' The GET that follows reads back what this POST sent to the same path.
        Show("connectWebRequest POST", FormUpload.connectWebRequest(baseURL + "/xml", "POST", "<name>example</name>"))
        Show("connectWebRequest GET", FormUpload.connectWebRequest(baseURL + "/xml", "GET", ""))

        ' keyTag stays empty unless "--key" was given; the tests show that a call with no key tag
        ' gives Nothing.
        Dim encrypted = solbeniaBlowFishEncFromLic.getBlowFishValue("E", token, keyTag)
        Console.WriteLine("getBlowFishValue E: " + encrypted)
        Console.WriteLine("getBlowFishValue D: " + solbeniaBlowFishEncFromLic.getBlowFishValue("D", encrypted, keyTag))
    End Sub

    Private Function Form(ByVal name As String) As FormUrlEncodedContent
        Return New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"name", name}})
    End Function

    ''' <summary>
    ''' The pair is taken through Object so that StatusCode and ReadToEnd bind late whatever the
    ''' pair's types are; a Nothing key is the default pair that a failed call gives back.
    ''' </summary>
    Private Sub Show(Of TKey, TValue)(ByVal name As String, ByVal pair As KeyValuePair(Of TKey, TValue))
        Dim response As Object = pair.Key
        Dim body As Object = pair.Value
        If response Is Nothing Then
            Console.WriteLine(name + ": the pair came back empty")
            Return
        End If
        If TypeOf body Is StreamReader Then body = body.ReadToEnd()
        ' The status is printed as its number: HttpStatusCode.NotFound prints "404".
        Console.WriteLine(name + ": " + CStr(CInt(response.StatusCode)) + " " + body)
    End Sub
End Module
