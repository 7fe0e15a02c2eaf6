Imports System.Net
Imports System.Net.Sockets

' Starts moto, which stands in for Amazon S3, once for all the test classes, and a port that
' accepts connections and never answers.
Public Class MotoFixture
    Implements IDisposable

    ' moto takes "AWS id:signature" for a version-4 credential scope when the signature holds
    ' four slashes, and then finds no service; five slashes in the id keep it from that.
    Public Const KeyId As String = "moto/test/key/id/with/slashes"
    Public ReadOnly Endpoint As String
    Public ReadOnly Port As Integer
    Public ReadOnly StallEndpoint As String
    Private ReadOnly Server As Process
    Private ReadOnly StallListener As New TcpListener(IPAddress.Loopback, 0)

    Public Sub New()
        StallListener.Start()
        StallEndpoint = "127.0.0.1:" & CType(StallListener.LocalEndpoint, IPEndPoint).Port

        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Endpoint = "127.0.0.1:" & Port

        Server = Process.Start(New ProcessStartInfo("python3", "-m moto.server -p " & Port) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
        Server.BeginOutputReadLine()
        Server.BeginErrorReadLine()

        Dim Deadline As Date = Now.AddSeconds(60)
        Do
            Try
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < Deadline
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ' Signs headers for a request as a caller does, with x-amz-date and Authorization.
    Public Shared Function SignedHeaders(MyREST As REST, URL As String, Method As String, Optional Extra As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
        Dim Headers As New Dictionary(Of String, String) From {{"x-amz-date", DateTime.UtcNow.ToString("r")}}
        If Extra IsNot Nothing Then
            For Each Pair In Extra
                Headers.Add(Pair.Key, Pair.Value)
            Next
        End If
        Headers.Add("Authorization", MyREST.GetS3AuthorizationValue(URL, Method, Headers, KeyId, "secret"))
        Return Headers
    End Function

    ' Sends one signed request to moto, which must succeed, and returns the REST that sent it.
    Public Function Send(Method As String, Bucket As String, Key As String, Optional Body As String = "") As REST
        Dim MyREST As New REST
        Dim URL As String = MyREST.BuildS3RequestURL(False, Endpoint, Bucket, Key, "")
        Assert.True(MyREST.MakeRequest(URL, Method, SignedHeaders(MyREST, URL, Method), Body), MyREST.ErrorDescription)
        Return MyREST
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill(True)
        Server.WaitForExit()
        StallListener.Stop()
    End Sub
End Class

<CollectionDefinition("Moto")>
Public Class MotoCollection
    Implements ICollectionFixture(Of MotoFixture)
End Class
