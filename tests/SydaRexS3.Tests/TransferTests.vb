Imports System.IO

<Collection("Moto")>
Public Class TransferTests
    Private ReadOnly Moto As MotoFixture
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes into its own temporary folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    ' Text, so that REST.ResponseString shows the stored bytes as they are.
    Private ReadOnly Content As Byte() = Text.Encoding.ASCII.GetBytes(String.Concat(Enumerable.Range(0, 30000).Select(Function(i) i.ToString("x5"))))

    Public Sub New(Moto As MotoFixture)
        Me.Moto = Moto
        ' The constructor runs before every test, so the bucket is requested again each time.
        Moto.Send("PUT", "Transfer_Bucket", "")
    End Sub

    ''' <summary>
    ''' Picks one of four UploadFile overloads: file with range, whole file, stream with range or
    ''' whole stream, where a ByteRangeStart of -1 means no range.
    ''' </summary>
    Private Function Upload(Uploader As UploadEstimate, Key As String, Optional LocalFileName As String = Nothing, Optional SourceStream As Stream = Nothing, Optional ByteRangeStart As Long = -1, Optional ByteRangeEnd As Long = -1) As Boolean
        Dim MyREST As New REST
        Dim URL As String = MyREST.BuildS3RequestURL(False, Moto.Endpoint, "Transfer_Bucket", Key, "")
        Dim Headers = MotoFixture.SignedHeaders(MyREST, URL, "PUT")
        If LocalFileName IsNot Nothing AndAlso ByteRangeStart >= 0 Then Return Uploader.UploadFile(URL, "PUT", Headers, LocalFileName, ByteRangeStart, ByteRangeEnd)
        If LocalFileName IsNot Nothing Then Return Uploader.UploadFile(URL, "PUT", Headers, LocalFileName)
        If ByteRangeStart >= 0 Then Return Uploader.UploadFile(URL, "PUT", Headers, SourceStream, ByteRangeStart, ByteRangeEnd)
        Return Uploader.UploadFile(URL, "PUT", Headers, SourceStream)
    End Function

    Private Function Download(Downloader As DownloadEstimate, Key As String, LocalFileName As String, AppendToFile As Boolean, Optional Extra As Dictionary(Of String, String) = Nothing) As Boolean
        Dim MyREST As New REST
        Dim URL As String = MyREST.BuildS3RequestURL(False, Moto.Endpoint, "Transfer_Bucket", Key, "")
        ' Extra headers go into the signing call, so a Range header is part of the signed request.
        Return Downloader.DownloadFile(URL, "GET", MotoFixture.SignedHeaders(MyREST, URL, "GET", Extra), LocalFileName, AppendToFile)
    End Function

    <Fact>
    Public Sub UploadsAWholeFile()
        Dim LocalFileName As String = Path.Combine(Folder, "whole.txt")
        File.WriteAllBytes(LocalFileName, Content)
        Dim Uploader As New UploadEstimate
        Dim ProgressChanges As Integer
        AddHandler Uploader.ProgressChangedEvent, Sub() ProgressChanges += 1

        Assert.True(Upload(Uploader, "whole.txt", LocalFileName))
        Assert.Equal(Content.LongLength, Uploader.BytesTotal)
        Assert.Equal(Content.LongLength, Uploader.BytesTransfered)
        ' More than one progress change shows that the 150000 bytes were reported in several steps
        ' and not only once at the end.
        Assert.True(ProgressChanges > 1)
        Assert.Equal(Text.Encoding.ASCII.GetString(Content), Moto.Send("GET", "Transfer_Bucket", "whole.txt").ResponseString)
    End Sub

    <Fact>
    Public Sub UploadsByteRangesAndStreams()
        Dim LocalFileName As String = Path.Combine(Folder, "range.txt")
        File.WriteAllBytes(LocalFileName, Content)
        Dim Text As String = System.Text.Encoding.ASCII.GetString(Content)

        ' The range end is inclusive: bytes 10 to 99999 are 99990 bytes, matching Substring(10,
        ' 99990).
        Assert.True(Upload(New UploadEstimate, "file-range.txt", LocalFileName, ByteRangeStart:=10, ByteRangeEnd:=99999))
        Assert.Equal(Text.Substring(10, 99990), Moto.Send("GET", "Transfer_Bucket", "file-range.txt").ResponseString)

        Assert.True(Upload(New UploadEstimate, "stream.txt", SourceStream:=New MemoryStream(Content)))
        Assert.Equal(Text, Moto.Send("GET", "Transfer_Bucket", "stream.txt").ResponseString)

        ' Bytes 5 to 9 of the stream give five bytes.
        Assert.True(Upload(New UploadEstimate, "stream-range.txt", SourceStream:=New MemoryStream(Content), ByteRangeStart:=5, ByteRangeEnd:=9))
        Assert.Equal(Text.Substring(5, 5), Moto.Send("GET", "Transfer_Bucket", "stream-range.txt").ResponseString)
    End Sub

    <Fact>
    Public Sub UploadOfAMissingFileFails()
        ' A missing local file makes UploadFile return False instead of throwing.
        Assert.False(Upload(New UploadEstimate, "missing.txt", Path.Combine(Folder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub DownloadsIntoANewFileAndResumesWithARange()
        Moto.Send("PUT", "Transfer_Bucket", "download.txt", System.Text.Encoding.ASCII.GetString(Content))
        Dim LocalFileName As String = Path.Combine(Folder, "download.txt")
        ' With AppendToFile set to False, this old text must not survive, because the whole file
        ' is later compared with Content.
        File.WriteAllText(LocalFileName, "old content that is replaced")
        Dim Downloader As New DownloadEstimate
        Dim ProgressChanges As Integer
        AddHandler Downloader.ProgressChangedEvent, Sub() ProgressChanges += 1

        Assert.True(Download(Downloader, "download.txt", LocalFileName, False))
        Assert.Equal(Content, File.ReadAllBytes(LocalFileName))
        Assert.Equal(Content.LongLength, Downloader.BytesTotal)
        Assert.Equal(Content.LongLength, Downloader.BytesTransfered)
        Assert.True(ProgressChanges > 0)

        ' The local file is cut back to its first 1000 bytes, and the range asks for the rest,
        ' which is appended so that the result equals the full content again.
        File.WriteAllBytes(LocalFileName, Content.Take(1000).ToArray())
        Assert.True(Download(Downloader, "download.txt", LocalFileName, True, New Dictionary(Of String, String) From {{"Range", "bytes=1000-"}}))
        Assert.Equal(Content, File.ReadAllBytes(LocalFileName))
    End Sub

    <Fact>
    Public Sub DownloadOfAMissingKeyWritesNoFile()
        Dim LocalFileName As String = Path.Combine(Folder, "missing.txt")
        Assert.False(Download(New DownloadEstimate, "missing.txt", LocalFileName, False))
        ' A failed download must not leave an empty or partial file behind.
        Assert.False(File.Exists(LocalFileName))
    End Sub

    <Fact>
    Public Sub StalledTransfersAbort()
        Dim URL As String = "http://" & Moto.StallEndpoint & "/Transfer_Bucket/stalled.txt"
        ' With no progress on the stalled endpoint, each transfer must give up after about one
        ' second, while update events still fire every 100 ms.
        Dim Uploader As New UploadEstimate With {.AbortIfNoProgressChangedSeconds = 1, .ProgressUpdateMilliseconds = 100}
        Dim Downloader As New DownloadEstimate With {.AbortIfNoProgressChangedSeconds = 1, .ProgressUpdateMilliseconds = 100}
        Dim Updates As Integer
        ' Interlocked keeps the count correct if the events are raised off the test thread.
        AddHandler Uploader.ProgressUpdateEvent, Sub() Threading.Interlocked.Increment(Updates)
        AddHandler Downloader.ProgressUpdateEvent, Sub() Threading.Interlocked.Increment(Updates)
        Dim Clock As Stopwatch = Stopwatch.StartNew()

        Assert.False(Uploader.UploadFile(URL, "PUT", New Dictionary(Of String, String), New MemoryStream(Content)))
        ' The 10-second bound is loose next to the one-second limit, so only a hang fails it.
        Assert.InRange(Clock.Elapsed.TotalSeconds, 0, 10)
        Assert.True(Updates > 0)

        Updates = 0
        Clock.Restart()
        Assert.False(Downloader.DownloadFile(URL, "GET", New Dictionary(Of String, String), Path.Combine(Folder, "stalled.txt"), False))
        Assert.InRange(Clock.Elapsed.TotalSeconds, 0, 10)
        Assert.True(Updates > 0)
    End Sub

    ' A source that gives 1 KiB every 100 ms, so the upload runs at about 10 KB/s.
    Private Class SlowStream
        Inherits MemoryStream

        Public Sub New(Content As Byte())
            MyBase.New(Content)
        End Sub

        ''' <summary>
        ''' At most 1024 bytes are returned whatever the caller asks for, so the rate does not
        ''' depend on its buffer size, and 20480 bytes take 20 reads, about two seconds.
        ''' </summary>
        Public Overrides Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
            Threading.Thread.Sleep(100)
            Return MyBase.Read(Buffer, Offset, Math.Min(Count, 1024))
        End Function
    End Class

    <Fact>
    Public Sub EstimatesFollowASlowTransfer()
        ' The bag takes estimates from update handlers that may run on other threads.
        Dim Estimates As New Concurrent.ConcurrentBag(Of (Speed As Single, Remaining As Long))
        Dim Uploader As New UploadEstimate With {.ProgressUpdateMilliseconds = 100}
        AddHandler Uploader.ProgressUpdateEvent, Sub() Estimates.Add((Uploader.CurrentKBpsSpeed, Uploader.SecondsRemaining))
        Assert.True(Upload(Uploader, "slow.txt", SourceStream:=New SlowStream(Content.Take(20480).ToArray())))
        ' A speed between 3 and 15 KB/s brackets the intended 10, and a positive remaining time
        ' shows that the estimate was taken during the transfer.
        Assert.Contains(Estimates, Function(Estimate) Estimate.Speed > 3 AndAlso Estimate.Speed < 15 AndAlso Estimate.Remaining > 0)

        ' A server that sends the body 1 KiB every 100 ms.
        Dim Server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Server.Start()
        Task.Run(Sub()
                     Using Client = Server.AcceptTcpClient(), Stream = Client.GetStream()
                         ' The request is read once, up to 4096 bytes, and not parsed.
                         Stream.Read(New Byte(4095) {}, 0, 4096)
                         Dim Header As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 20480" & vbCrLf & vbCrLf)
                         Stream.Write(Header, 0, Header.Length)
                         ' Twenty writes of 1024 bytes give exactly the 20480 bytes that
                         ' Content-Length announces.
                         For i As Integer = 1 To 20
                             Threading.Thread.Sleep(100)
                             Stream.Write(Content, 0, 1024)
                         Next
                     End Using
                 End Sub)
        ' Clearing the bag keeps the upload's estimates from satisfying the download check.
        Estimates.Clear()
        Dim Downloader As New DownloadEstimate With {.ProgressUpdateMilliseconds = 100}
        AddHandler Downloader.ProgressUpdateEvent, Sub() Estimates.Add((Downloader.CurrentKBpsSpeed, Downloader.SecondsRemaining))
        Assert.True(Downloader.DownloadFile("http://" & Server.LocalEndpoint.ToString() & "/slow.txt", "GET", New Dictionary(Of String, String), Path.Combine(Folder, "slow.txt"), False))
        Assert.Contains(Estimates, Function(Estimate) Estimate.Speed > 3 AndAlso Estimate.Speed < 15 AndAlso Estimate.Remaining > 0)
        Server.Stop()
    End Sub
End Class
