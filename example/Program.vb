' Creates a bucket, uploads a file into it, lists the bucket and downloads the file back.
' Usage: dotnet run --project example -- <endpoint> <bucket> <file>
' The key id and secret come from AWS_ACCESS_KEY_ID and AWS_SECRET_ACCESS_KEY.
Module Program

    ''' <summary>
    ''' Both values are read once, when the module is first used; an unset variable gives Nothing,
    ''' which is passed unchanged to the signing and listing calls.
    ''' </summary>
    Private ReadOnly KeyId As String = Environment.GetEnvironmentVariable("AWS_ACCESS_KEY_ID")
    Private ReadOnly Secret As String = Environment.GetEnvironmentVariable("AWS_SECRET_ACCESS_KEY")

    ' The headers of one request, signed as S3 expects.
    Private Function SignedHeaders(MyREST As REST, URL As String, Method As String) As Dictionary(Of String, String)
        ' The date goes into the dictionary before signing so that it is part of what
        ' GetS3AuthorizationValue signs; Authorization is added afterwards, so it is not signed
        ' over itself.
        Dim Headers As New Dictionary(Of String, String) From {{"x-amz-date", DateTime.UtcNow.ToString("r")}}
        Headers.Add("Authorization", MyREST.GetS3AuthorizationValue(URL, Method, Headers, KeyId, Secret))
        Return Headers
    End Function

    Function Main(Arguments As String()) As Integer
        Dim Endpoint As String = Arguments(0)
        Dim BucketName As String = Arguments(1)
        Dim LocalFileName As String = Arguments(2)
        Dim MyREST As New REST

        Dim URL As String = MyREST.BuildS3RequestURL(False, Endpoint, BucketName, "", "")
        ' A failure here is only reported, so an error status, such as a bucket that already
        ' exists, still lets the run go on to the upload.
        If Not MyREST.MakeRequest(URL, "PUT", SignedHeaders(MyREST, URL, "PUT"), "") Then
            Console.WriteLine("Creating the bucket: " & MyREST.ErrorDescription)
        End If

        ' From here URL names the object, and the download below reuses it.
        URL = MyREST.BuildS3RequestURL(False, Endpoint, BucketName, IO.Path.GetFileName(LocalFileName), "")
        Dim Uploader As New UploadEstimate With {.ProgressUpdateMilliseconds = 500}
        AddHandler Uploader.ProgressUpdateEvent, Sub() Console.WriteLine($"  {Uploader.BytesTransfered} of {Uploader.BytesTotal} bytes, {Uploader.CurrentKBpsSpeed:0} KB/s")
        If Not Uploader.UploadFile(URL, "PUT", SignedHeaders(MyREST, URL, "PUT"), LocalFileName) Then
            Console.WriteLine("The upload failed.")
            Return 1
        End If

        Dim Lister As New ListBucket
        ' The "/" delimiter and empty prefix list only the top level of the bucket.
        If Not Lister.ListBucket(False, Endpoint, BucketName, "/", "", KeyId, Secret) Then
            Console.WriteLine("Listing the bucket: " & Lister.ErrorDescription)
            Return 1
        End If
        For Each Item As ListBucket.BucketItemObject In Lister.BucketItemsArrayList
            Console.WriteLine($"{If(Item.IsFolder, "folder", "file  ")}  {Item.DisplayName}  {Item.Size}")
        Next

        Dim Downloader As New DownloadEstimate
        Dim DownloadFileName As String = LocalFileName & ".downloaded"
        ' The headers are signed again because the method is part of what is signed, and a PUT
        ' signature does not fit a GET.
        If Not Downloader.DownloadFile(URL, "GET", SignedHeaders(MyREST, URL, "GET"), DownloadFileName, False) Then
            Console.WriteLine("The download failed.")
            Return 1
        End If

        ' Only the two file lengths are compared; their contents are not checked.
        Console.WriteLine($"Uploaded {FileLen(LocalFileName)} bytes, downloaded {FileLen(DownloadFileName)} bytes into {DownloadFileName}")
        Return 0
    End Function

End Module
