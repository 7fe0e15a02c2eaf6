''' <summary>
''' Checks the REST helper against fixed answers and against the server that MotoFixture exposes,
''' shared by every class in the "Moto" collection. URL building is checked as plain strings.
''' Signatures go through Sign, which builds the URL with the same builder and adds a fixed
''' x-amz-date header, so each HMAC-SHA1 answer is the same on every run. The MakeRequest tests read
''' the response, error and state properties that the REST object keeps after each call, and the
''' last one also covers an error status, an unreachable port and an abort from another thread.
''' </summary>
<Collection("Moto")>
Public Class RESTTests
    Private ReadOnly Moto As MotoFixture

    Public Sub New(Moto As MotoFixture)
        Me.Moto = Moto
    End Sub

    <Fact>
    Public Sub BuildS3RequestURLPlacesBucketKeyAndScheme()
        Dim MyREST As New REST
        ' A bucket name that is a valid DNS label goes into the host name, while one with capitals
        ' and an underscore goes into the path, and the key follows after a slash.
        Assert.Equal("http://mybucket.s3.amazonaws.com/a.txt", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "mybucket", "a.txt", ""))
        Assert.Equal("http://s3.amazonaws.com/Test_Bucket/a.txt?uploads", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "Test_Bucket", "a.txt", "?uploads"))
        Assert.Equal("http://s3.amazonaws.com/", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "", "", ""))
        ' The key is escaped as a whole, so its slash becomes %2F and its space %20 instead of
        ' staying a path separator.
        Assert.Equal("http://mybucket.s3.amazonaws.com/photos%2Fa%20b.jpg", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "mybucket", "photos/a b.jpg", ""))
        Assert.Equal("https://mybucket.s3.amazonaws.com/a.txt", MyREST.BuildS3RequestURL(True, "s3.amazonaws.com", "mybucket", "a.txt", ""))
        ' Not a DNS name: a double dot, a leading dash, 64 characters.
        Assert.StartsWith("http://s3.amazonaws.com/my..bucket/", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "my..bucket", "a", ""))
        Assert.StartsWith("http://s3.amazonaws.com/-bucket/", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", "-bucket", "a", ""))
        Assert.StartsWith("http://s3.amazonaws.com/" & New String("b"c, 64) & "/", MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", New String("b"c, 64), "a", ""))
    End Sub

    ' The known answers are python3's hmac-sha1 of the string to sign that the rules give.
    Private Function Sign(Bucket As String, Key As String, Query As String, Method As String, ParamArray Headers() As String) As String
        Dim MyREST As New REST
        ' GetS3AuthorizationValue works from the URL, so the signature depends on where the
        ' builder put the bucket and the key.
        Dim URL As String = MyREST.BuildS3RequestURL(False, "s3.amazonaws.com", Bucket, Key, Query)
        Dim HeaderList As New Dictionary(Of String, String) From {{"x-amz-date", "Mon, 14 Dec 2026 10:00:00 GMT"}}
        ' Headers are read as name and value pairs, so an odd count would index past the end.
        For i As Integer = 0 To Headers.Length - 1 Step 2
            HeaderList.Add(Headers(i), Headers(i + 1))
        Next
        Return MyREST.GetS3AuthorizationValue(URL, Method, HeaderList, "id", "secret")
    End Function

    <Fact>
    Public Sub GetS3AuthorizationValueMatchesKnownSignatures()
        Assert.Equal("AWS id:z6WeboZOn8fiu2KQTcY4v9ooeZA=", Sign("mybucket", "photos/a b.jpg", "", "GET"))
        Assert.Equal("AWS id:2+b8oJp9jxXKr0Y2jrt65Hy6YF4=", Sign("Test_Bucket", "a.txt", "", "GET"))
        Assert.Equal("AWS id:707aEXTKVdLNg2ziwhrNjaZcy/M=", Sign("Test_Bucket", "a.txt", "", "PUT", "X-Amz-Meta-Zeta", "z", "X-Amz-Acl", "public-read"))
        Assert.Equal("AWS id:YRlcKJYEx4e1Q+vEe/ARA1KPB8E=", Sign("Test_Bucket", "a.txt", "", "PUT", "Content-Type", "text/plain", "Content-MD5", "1B2M2Y8AsgTpgAmY7PhCfg=="))
        Assert.Equal("AWS id:1k7tbOvDoXhVbAPrJt52eSsxgKM=", Sign("Test_Bucket", "a.txt", "?uploads", "POST"))
        ' It gives the same signature as "?uploads" alone, so prefix is left out of the string to
        ' sign while uploads is kept.
        Assert.Equal("AWS id:1k7tbOvDoXhVbAPrJt52eSsxgKM=", Sign("Test_Bucket", "a.txt", "?prefix=a&uploads", "POST"))
        Assert.Equal("AWS id:Vo9+mbJd3lAD9GYClEE9m7s6tt0=", Sign("mybucket", "", "?delimiter=%2F&prefix=a&marker=b&max-keys=1000", "GET"))
    End Sub

    <Fact>
    Public Sub MakeRequestSendsSignedRequestsAndKeepsTheResponse()
        Dim MyREST As New REST
        Dim URL As String = MyREST.BuildS3RequestURL(False, Moto.Endpoint, "Rest_Bucket", "", "")
        ' A PUT on an empty key creates the bucket that the next two requests use.
        Assert.True(MyREST.MakeRequest(URL, "PUT", MotoFixture.SignedHeaders(MyREST, URL, "PUT"), ""))

        URL = MyREST.BuildS3RequestURL(False, Moto.Endpoint, "Rest_Bucket", "notes/ä b.txt", "")
        ' A non-ASCII key and body show that escaping and encoding survive the round trip, since
        ' the GET must return the same text.
        Assert.True(MyREST.MakeRequest(URL, "PUT", MotoFixture.SignedHeaders(MyREST, URL, "PUT"), "Grüße"))
        Assert.True(MyREST.MakeRequest(URL, "GET", MotoFixture.SignedHeaders(MyREST, URL, "GET"), ""))

        Assert.Equal("Grüße", MyREST.ResponseString)
        Assert.Equal(200, MyREST.ResponseStatusCode)
        Assert.True(MyREST.ResponseHeaders.ContainsKey("ETag"))
        ' RequestURL and the other response properties hold the values from the last call, which
        ' is the GET.
        Assert.Equal(URL, MyREST.RequestURL)
        Assert.Equal(0, MyREST.ErrorNumber)
    End Sub

    <Fact>
    Public Sub MakeRequestReportsErrorStatusNoAnswerAndAbort()
        ' The bucket exists but the key does not, so the server answers with a 404 NoSuchKey body
        ' instead of a missing-bucket error.
        Moto.Send("PUT", "Rest_Errors", "")
        Dim MyREST As New REST
        Dim URL As String = MyREST.BuildS3RequestURL(False, Moto.Endpoint, "Rest_Errors", "missing.txt", "")
        Assert.False(MyREST.MakeRequest(URL, "GET", MotoFixture.SignedHeaders(MyREST, URL, "GET"), ""))
        Assert.Equal(404, MyREST.ResponseStatusCode)
        Assert.Contains("NoSuchKey", MyREST.ResponseString)
        ' Error number 1001 comes with an HTTP error status, and the description includes that
        ' status code.
        Assert.Equal(1001, MyREST.ErrorNumber)
        Assert.Contains("404", MyREST.ErrorDescription)

        ' Binding to port 0 lets the system pick a free port, and stopping the listener right away
        ' leaves a port where the connection will very likely be refused.
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim ClosedPort As Integer = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Assert.False(MyREST.MakeRequest("http://127.0.0.1:" & ClosedPort & "/", "GET", New Dictionary(Of String, String), ""))
        ' No response arrived, so the status code stays 0 and the error number is 1002.
        Assert.Equal(0, MyREST.ResponseStatusCode)
        Assert.Equal(1002, MyREST.ErrorNumber)

        ' MakeRequest blocks on the endpoint that never answers, so Abort has to come from another
        ' task, here after 500 ms.
        Dim Aborter As Task = Task.Delay(500).ContinueWith(Sub(t) MyREST.Abort())
        Assert.False(MyREST.MakeRequest("http://" & Moto.StallEndpoint & "/", "GET", New Dictionary(Of String, String), ""))
        Assert.Equal(1003, MyREST.ErrorNumber)
        Assert.Equal(0, MyREST.State)
    End Sub
End Class
