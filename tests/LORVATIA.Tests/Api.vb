Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Http

''' <summary>Sends requests through the project's own Web API pipeline, in memory, with a real token.</summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' One HttpServer is built when the module is first used, and every Send shares it. The assembly
''' attribute above runs tests one at a time, since they all reuse rows such as officer 9000.
''' </summary>
Public Module Api
    Private ReadOnly server As HttpServer = MakeServer()

    Private Function MakeServer() As HttpServer
        ' The app runs in the culture its Web.config's globalization sets.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("th-TH")
        ' Register applies the project's routes and filters to a fresh configuration, and
        ' EnsureInitialized must run before the server handles its first request.
        Dim config As New HttpConfiguration()
        WebApiConfig.Register(config)
        config.EnsureInitialized()
        Return New HttpServer(config)
    End Function

    ''' <summary>A token as a client makes it: AES-256-CBC, key SHA-256(secret), Base64(IV + cipher).</summary>
    Public Function Token(userName As String, Optional created As Date = Nothing) As String
        ' A Date left at its default equals Nothing, so leaving out created stamps the token with
        ' the local time now. Tests pass an older time to make an expired token.
        If created = Nothing Then created = Now
        ' The plain text has the form user:user:1:ticks:guid, for example
        ' tester:tester:1:<ticks>:<32 hex digits>. The random GUID makes two tokens differ even
        ' for the same user and instant.
        Dim plain = userName & ":" & userName & ":1:" & created.Ticks & ":" & Guid.NewGuid().ToString("N")
        Using aes As Aes = Aes.Create()
            aes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Configuration.ConfigurationManager.AppSettings("secretKey")))
            ' Each token gets a fresh random IV, written before the cipher text, so the first 16
            ' decoded bytes are the IV.
            aes.GenerateIV()
            Dim data = Encoding.UTF8.GetBytes(plain)
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
            Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
        End Using
    End Function

    Public Function Send(method As String, url As String, Optional form As Object = Nothing, Optional tokenValue As String = "") As HttpResponseMessage
        Dim req As New HttpRequestMessage(New HttpMethod(method), "http://localhost/" & url)
        ' An empty tokenValue sends no Token header at all, which is how the missing-token case is
        ' made.
        If tokenValue <> "" Then req.Headers.Add("Token", tokenValue)
        If form IsNot Nothing Then
            Dim pairs As New List(Of KeyValuePair(Of String, String))
            ' Every public property of the anonymous object becomes a form field with the same
            ' name. For example, New With {.barcode = "B6-1"} posts barcode=B6-1, and each value
            ' passes through CStr.
            For Each p In form.GetType().GetProperties()
                pairs.Add(New KeyValuePair(Of String, String)(p.Name, CStr(p.GetValue(form))))
            Next
            req.Content = New FormUrlEncodedContent(pairs)
        End If
        ' Passing False keeps the shared server alive when this client is disposed. Reading
        ' .Result blocks until the in-memory pipeline answers.
        Using client As New HttpClient(server, False)
            Return client.SendAsync(req).Result
        End Using
    End Function

    ''' <summary>Runs SQL through the project's data layer; fails the test on a database error.</summary>
    Public Sub Sql(ParamArray statements As String())
        ' Each statement gets its own db object and must leave ErrorMsg empty, so a failing setup
        ' statement fails the test at that exact statement.
        For Each s In statements
            Dim d As New db
            d.Execute(s)
            Assert.Equal("", d.ErrorMsg)
        Next
    End Sub

    Public Function Scalar(s As String) As String
        ' Tests compare the value as text, for example a count as "2" or an empty string when no
        ' row matches.
        Return New db().GetString(s)
    End Function

    Public Function Body(res As HttpResponseMessage) As String
        ' A response with no content reads as an empty string instead of throwing.
        Return If(res.Content Is Nothing, "", res.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>An active officer that tokens are made for.</summary>
    Public Function Officer() As String
        ' Officer 9000 is deleted and inserted again on each call, which clears any lockflag an
        ' earlier test set. The token is for that officer's user name, tester.
        Sql("delete from lib_ptofficer where officerid='9000'",
            "insert into lib_ptofficer(officerid,username,password,lockflag,offgrpid,officerstatus,memberid) values('9000','tester','x',0,1,1,'9000')")
        Return Token("tester")
    End Function
End Module
