''' <summary>
''' Runs ListBucket against the moto server that MotoFixture starts; the "Moto" collection shares
''' that one fixture instance, which xUnit passes to the constructor. Each test uses its own bucket
''' names, so the keys one test writes do not show up in another's listing. The tests cover the
''' order and fields of the items, paging past one page, a bucket reached through a proxy, and the
''' error paths.
''' </summary>
<Collection("Moto")>
Public Class ListBucketTests
    Private ReadOnly Moto As MotoFixture

    Public Sub New(Moto As MotoFixture)
        Me.Moto = Moto
    End Sub

    <Fact>
    Public Sub ListsFilesBeforeFoldersUnderThePrefix()
        Moto.Send("PUT", "List_Bucket", "")
        ' "docs/" itself is stored as a key but must not appear among the items listed under that
        ' prefix.
        For Each Key In {"docs/", "docs/a.txt", "docs/sub/c.txt", "docs/sub2/d.txt", "other.txt"}
            Moto.Send("PUT", "List_Bucket", Key, "body of " & Key)
        Next
        Dim Lister As New ListBucket
        Dim StateChanges, ProgressChanges As Integer
        AddHandler Lister.StateChangedEvent, Sub() StateChanges += 1
        AddHandler Lister.ProgressChangedEvent, Sub() ProgressChanges += 1

        ' Delimiter "/" with prefix "docs/" lists only direct children, so "docs/sub/c.txt" rolls
        ' up into the folder "sub".
        Assert.True(Lister.ListBucket(False, Moto.Endpoint, "List_Bucket", "/", "docs/", MotoFixture.KeyId, "secret"))

        Dim Items = Lister.BucketItemsArrayList.Cast(Of ListBucket.BucketItemObject)().ToList()
        ' Files come before folders, and DisplayName drops the prefix and the trailing slash.
        Assert.Equal({"a.txt", "sub", "sub2"}, Items.Select(Function(Item) Item.DisplayName))
        Assert.False(Items(0).IsFolder)
        Assert.Equal("docs/a.txt", Items(0).KeyName)
        ' The body is ASCII, so its character count equals its size in bytes.
        Assert.Equal(Len("body of docs/a.txt"), Items(0).Size)
        Assert.InRange(Items(0).LastModified, Now.AddMinutes(-5), Now.AddMinutes(5))
        Assert.Matches("^""[0-9a-f]{32}""$", Items(0).ETag)
        Assert.Equal("STANDARD", Items(0).StorageClass)
        Assert.True(Items(1).IsFolder)
        Assert.Equal("docs/sub/", Items(1).KeyName)
        ' Folders report a Size of -1.
        Assert.Equal(-1, Items(1).Size)
        ' One state change on entry and one on exit, and one progress event for the single page.
        Assert.Equal(2, StateChanges)
        Assert.Equal(1, ProgressChanges)
        ' CR is removed, so the check passes with either line ending.
        Assert.Contains(vbLf & "  <Contents>", Lister.ResponseStringFormatted.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub PagesPastAThousandKeys()
        Moto.Send("PUT", "Paging_Bucket", "")
        ' One at a time: moto sometimes answers 500 to PUTs that run at once.
        For i As Integer = 0 To 1000
            Moto.Send("PUT", "Paging_Bucket", "key" & i.ToString("0000"), "x")
        Next
        Dim Lister As New ListBucket
        Dim ProgressChanges As Integer
        AddHandler Lister.ProgressChangedEvent, Sub() ProgressChanges += 1

        Assert.True(Lister.ListBucket(False, Moto.Endpoint, "Paging_Bucket", "", "", MotoFixture.KeyId, "secret"))
        Assert.Equal(1001, Lister.BucketItemsArrayList.Count)
        ' S3 returns at most 1000 keys per page, so 1001 keys take two pages and raise two
        ' progress events.
        Assert.Equal(2, ProgressChanges)
    End Sub

    <Fact>
    Public Sub ReachesAVirtualHostedBucketThroughTheProxy()
        Dim Proxy As New Net.WebProxy("http://" & Moto.Endpoint)
        Dim MyREST As New REST With {.Proxy = Proxy}
        ' Unlike the underscored names in the other tests, "proxy-bucket" is lowercase with a
        ' hyphen, which is valid as a host label.
        Dim URL As String = MyREST.BuildS3RequestURL(False, "localhost:" & Moto.Port, "proxy-bucket", "", "")
        Assert.True(MyREST.MakeRequest(URL, "PUT", MotoFixture.SignedHeaders(MyREST, URL, "PUT"), ""))
        URL = MyREST.BuildS3RequestURL(False, "localhost:" & Moto.Port, "proxy-bucket", "a.txt", "")
        Assert.True(MyREST.MakeRequest(URL, "PUT", MotoFixture.SignedHeaders(MyREST, URL, "PUT"), "a"))

        Dim Lister As New ListBucket With {.Proxy = Proxy}
        Assert.True(Lister.ListBucket(False, "localhost:" & Moto.Port, "proxy-bucket", "", "", MotoFixture.KeyId, "secret"))
        Assert.Equal("a.txt", CType(Lister.BucketItemsArrayList(0), ListBucket.BucketItemObject).KeyName)
    End Sub

    <Fact>
    Public Sub ReportsAMissingBucketAndAResponseWithoutListBucketResult()
        Dim Lister As New ListBucket
        Assert.False(Lister.ListBucket(False, Moto.Endpoint, "No_Such_Bucket", "", "", MotoFixture.KeyId, "secret"))
        ' A missing bucket returns False, and the 404 status and the error body stay readable.
        Assert.Equal(404, Lister.ResponseStatusCode)
        Assert.Contains("NoSuchBucket", Lister.ResponseString)

        ' An empty bucket name fails with 1171, the number this test expects for an answer that
        ' holds no usable ListBucketResult.
        Assert.False(Lister.ListBucket(False, Moto.Endpoint, "", "", "", MotoFixture.KeyId, "secret"))
        Assert.Equal(1171, Lister.ErrorNumber)

        ' A page whose Contents holds only a Key, served as the object "page/" of List_Errors.
        Moto.Send("PUT", "List_Errors", "")
        Moto.Send("PUT", "List_Errors", "page/", "<ListBucketResult xmlns=""http://s3.amazonaws.com/doc/2006-03-01/""><IsTruncated>false</IsTruncated><Contents><Key>a</Key></Contents></ListBucketResult>")
        ' A Contents entry without Size or the other fields also gives 1171, and State is back at
        ' 0 afterwards.
        Assert.False(Lister.ListBucket(False, Moto.Endpoint, "List_Errors/page", "", "", MotoFixture.KeyId, "secret"))
        Assert.Equal(1171, Lister.ErrorNumber)
        Assert.Equal(0, Lister.State)
    End Sub
End Class
