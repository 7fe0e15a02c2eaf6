Imports System.Security.Cryptography
Imports System.Web

Friend Module SharedModule

    Public Function BuildAmazonURL(BucketName As String, AmazonFileName As String, UseSSL As Boolean, DomainName As String, QueryString As String) As String

        'build a URL to an Amazon file
        Dim URL As String
        Dim IsVirtualHostedBucket As Boolean

        BucketName = Trim(BucketName)

        URL = ""

        'add "http:" or "https:"
        If UseSSL Then
            URL = URL & "https://"
        Else
            URL = URL & "http://"
        End If

        'add the BucketName
        IsVirtualHostedBucket = GetIsVirtualHostedBucket(BucketName)

        If IsVirtualHostedBucket AndAlso BucketName <> "" Then
            URL = URL & BucketName & "."
        End If

        URL = URL & DomainName & "/"

        If Not IsVirtualHostedBucket Then
            URL = URL & BucketName & "/"
        End If

        ' EscapeDataString also encodes "/", so "a/b.txt" becomes "a%2Fb.txt".
        URL = URL & Uri.EscapeDataString(AmazonFileName)

        If QueryString <> "" Then
            URL = URL & QueryString
        End If

        Return URL
    End Function

    Public Sub AddAuthorizationRequestHeader(ByRef OrigRequest As Net.HttpWebRequest, BucketName As String, AmazonAccessKeyID As String, AmazonSecretAccessKey As String)

        'add an Authorization request header to OrigRequest
        Dim CanonicalizedString As String
        Dim CanonicalizedAmzHeaders As Specialized.NameValueCollection
        Dim comparer As StringComparer
        Dim values As String
        Dim signedString As String
        Dim hmac As HMACSHA1
        Dim CanonicalizedAmzSL As Collections.SortedList
        Dim HdrName As String
        Dim HdrValue As String
        Dim AmzHeader As Object
        Dim ResourceList() As String
        Dim ResourceString As String
        Dim i As Integer
        Dim IsVirtualHostedBucket As Boolean

        'first, create a NameValueCollection of x-amz- headers in OrigRequest
        CanonicalizedAmzHeaders = New Specialized.NameValueCollection

        'then add any Amazon header to CanonicalizedAmzHeaders
        For Each HdrName In OrigRequest.Headers
            ' A match at position 1 means the name starts with "x-amz-", in any letter case.
            If InStr(LCase(HdrName), "x-amz-") = 1 Then
                For Each HdrValue In OrigRequest.Headers.GetValues(HdrName)
                    CanonicalizedAmzHeaders.Add(HdrName, HdrValue)
                Next HdrValue
            End If
        Next HdrName

        'sort them by lexicographic byte ordering of the header field name
        comparer = New StringComparer(Globalization.CompareInfo.GetCompareInfo(""), Globalization.CompareOptions.StringSort)

        CanonicalizedAmzSL = New Collections.SortedList(comparer)

        For Each HdrName In CanonicalizedAmzHeaders.Keys
            CanonicalizedAmzSL.Add(HdrName, CanonicalizedAmzHeaders(HdrName))
        Next HdrName

        CanonicalizedString = ""
        ' Each line keeps its newline even when the value is empty, because the server matches the
        ' lines by position.
        CanonicalizedString = CanonicalizedString & OrigRequest.Method & vbLf
        CanonicalizedString = CanonicalizedString & OrigRequest.Headers(Net.HttpRequestHeader.ContentMd5) & vbLf
        CanonicalizedString = CanonicalizedString & OrigRequest.ContentType & vbLf
        ' The Date line stays empty; only a timestamp sent as an x-amz- header is signed.
        CanonicalizedString = CanonicalizedString & vbLf

        'add all of the x-amz- headers, in lexicographic order, to CanonicalizedString
        For Each AmzHeader In CanonicalizedAmzSL
            ' NameValueCollection joins repeated values of a header with commas, so two values 1
            ' and 2 are signed as "x-amz-meta-a:1,2".
            CanonicalizedString = CanonicalizedString & LCase(AmzHeader.Key) & ":" & AmzHeader.Value & vbLf
        Next AmzHeader

        'BuildAmazonURL builds the URL, so the virtual-hosted bucket name is included in the URL
        'CanonicalizedString must contain the virtual-hosted bucket name
        'this doesn't appear in the URL if it's constructed by user code
        'so add it here if necessary
        IsVirtualHostedBucket = GetIsVirtualHostedBucket(BucketName)

        If IsVirtualHostedBucket AndAlso BucketName <> "" Then
            CanonicalizedString = CanonicalizedString & "/" & BucketName
        End If

        CanonicalizedString = CanonicalizedString & OrigRequest.RequestUri.AbsolutePath

        'if there is a query string (like ?versions, ?uploads, ?versionId=...),
        'then add it here
        ResourceString = OrigRequest.RequestUri.Query

        If ResourceString <> "" Then
            'make sure that parameters appear in lexicographic order
            'SubResource is something like "?uploads" or "?versionId=3e7c3f88-7b05-4b31-96a5-0dd57afb6af8"
            'for signature purposes, must append - unencoded - "?uploads" or "?versionId=3e7c3f88-7b05-4b31-96a5-0dd57afb6af8"
            ResourceList = Split(Mid(ResourceString, 2), "&")
            Array.Sort(ResourceList, System.StringComparer.Ordinal)

            values = ""

            For i = LBound(ResourceList) To UBound(ResourceList)
                If ResourceList(i) <> "" Then
                    ' Only bare flags such as "?uploads" and versionId parameters are signed; any
                    ' other name=value parameter is left out of the signature.
                    If (InStr(ResourceList(i), "=") = 0) Or InStr(ResourceList(i), "versionId") > 0 Then
                        values = values & ResourceList(i) & "&"
                    End If
                End If
            Next i

            If values <> "" Then
                ' Drop the trailing "&" and put back the "?", so "uploads&" becomes "?uploads".
                values = "?" & Left(values, values.Length - 1)
            End If

            CanonicalizedString = CanonicalizedString & values
        End If

        'CanonicalizedString built
        'now create the HMAC signature

        'encode in UTF8 without BOM
        'leave the UTF8 encoder's EncoderFallback as default
        hmac = New HMACSHA1(System.Text.UTF8Encoding.UTF8.GetBytes(AmazonSecretAccessKey))

        ' HMAC-SHA1 gives 20 bytes, which become a 28-character Base64 signature.
        signedString = Convert.ToBase64String(hmac.ComputeHash(System.Text.UTF8Encoding.UTF8.GetBytes(CanonicalizedString)))

        OrigRequest.Headers("Authorization") = "AWS " & AmazonAccessKeyID & ":" & signedString
    End Sub

    Public Function CertificateValidationCallBack(sender As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, SslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Accepts the certificate only when SslPolicyErrors is None, so a name mismatch, a chain
        ' error or a missing certificate all reject the connection.
        Return SslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function CreateRequest(RequestURL As String, RequestMethod As String, ExtraRequestHeaders As Dictionary(Of String, String), Proxy As Net.IWebProxy) As Net.HttpWebRequest
        'the requests of REST, Upload and Download, with all of the caller's headers
        Dim Request As Net.HttpWebRequest
        Dim Header As KeyValuePair(Of String, String)

        Request = CType(Net.WebRequest.Create(RequestURL), Net.HttpWebRequest)
        Request.Method = RequestMethod
        Request.ServerCertificateValidationCallback = AddressOf CertificateValidationCallBack

        If Not IsNothing(Proxy) Then
            Request.Proxy = Proxy
        End If

        For Each Header In ExtraRequestHeaders
            Request.Headers(Header.Key) = Header.Value
        Next Header

        Return Request
    End Function

    Public Function GetIsVirtualHostedBucket(BucketName As String) As Boolean
        'a bucket can lead the host name (bucket.endpoint) only when it is a valid DNS label list
        'an empty name (a request to the service itself) puts nothing in the path either
        If BucketName = "" Then
            Return True
        End If

        Return Text.RegularExpressions.Regex.IsMatch(BucketName, "^[a-z0-9]([a-z0-9.-]{0,61}[a-z0-9])?$") AndAlso Not BucketName.Contains("..")
    End Function

    Public Function GetErrorDescriptionFromErrorNumber(ErrorNumber As Integer, ExtraInformation As String) As String
        Dim Description As String

        Select Case ErrorNumber
            Case 1001
                Description = "The server answered with an error status."
            Case 1002
                Description = "The server could not be reached or gave no answer."
            Case 1003
                Description = "The request was aborted."
            Case 1007
                Description = "The file could not be opened."
            Case 1008
                Description = "The operation was aborted."
            Case 1009
                Description = "The file could not be encrypted or decrypted."
            Case 1151
                Description = "The string could not be encrypted."
            Case 1161
                Description = "The string could not be decrypted."
            Case 1171
                Description = "The response does not hold a ListBucketResult."
            Case 1172
                Description = "The listing was aborted."
            Case Else
                Description = "Unknown error number " & ErrorNumber & "."
        End Select

        If ExtraInformation <> "" Then
            Description = Description & "   " & ExtraInformation
        End If

        Return Description
    End Function

    Public Function FormatXML(XML As String) As String
        'text that isn't XML, such as an empty body, comes back as it is
        Try
            Return XDocument.Parse(XML).ToString()
        Catch ex As Xml.XmlException
            Return XML
        End Try
    End Function

    Public Function DictionaryToString(Dictionary As Dictionary(Of String, String)) As String
        Return String.Join(", ", Dictionary.Select(Function(Pair) Pair.Key & "=" & Pair.Value))
    End Function

End Module
