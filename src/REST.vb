Imports System.IO
Imports System.Net

''' <summary>
''' Builds, signs (AWS signature version 2) and sends one S3 request, and keeps what the server
''' answered, on an error status too.
''' </summary>
Public Class REST
    ''' <summary>
    ''' Kept so that Abort can reach the request that is in flight.
    ''' </summary>
    Private MyRequest As HttpWebRequest
    Private KeepGoing As Boolean

    ' The bucket of the last BuildS3RequestURL, for GetS3AuthorizationValue.
    Private InternalBucketName As String = ""

    ''' <summary>
    ''' 0 when idle and 1 while MakeRequest sends; MakeRequest throws unless it is 0, and Abort acts
    ''' only at 1.
    ''' </summary>
    Private InternalState As Integer = 0

    ''' <summary>
    ''' 0 for no error, 1001 for an error status that has a response, 1002 for a failure with no
    ''' response, and 1003 for a failure after Abort.
    ''' </summary>
    Private InternalErrorNumber As Integer = 0
    Private InternalErrorDescription As String = ""

    Private InternalProxy As IWebProxy = Nothing

    ''' <summary>
    ''' Cleared at the start of each MakeRequest, so it holds timestamped lines for the last request
    ''' only.
    ''' </summary>
    Private InternalLogData As String = ""

    Private InternalResponseStatusCode As Integer = 0
    Private InternalResponseStatusDescription As String = ""
    ''' <summary>
    ''' Stays Nothing until the first MakeRequest.
    ''' </summary>
    Private InternalResponseHeaders As Dictionary(Of String, String) = Nothing
    Private InternalResponseString As String = ""
    Private InternalRequestURL As String = ""
    Private InternalRequestMethod As String = ""
    Private InternalRequestHeaders As Dictionary(Of String, String) = Nothing

    ReadOnly Property State() As Integer
        Get
            Return InternalState
        End Get
    End Property

    ReadOnly Property ErrorNumber() As Integer
        Get
            Return InternalErrorNumber
        End Get
    End Property

    ReadOnly Property ErrorDescription() As String
        Get
            Return InternalErrorDescription
        End Get
    End Property

    Property Proxy() As IWebProxy
        Get
            Return InternalProxy
        End Get
        Set(ByVal value As IWebProxy)
            InternalProxy = value
        End Set
    End Property

    ReadOnly Property LogData() As String
        Get
            Return InternalLogData
        End Get
    End Property

    ReadOnly Property ResponseStatusCode() As Integer
        Get
            Return InternalResponseStatusCode
        End Get
    End Property

    ReadOnly Property ResponseStatusDescription() As String
        Get
            Return InternalResponseStatusDescription
        End Get
    End Property

    ReadOnly Property ResponseHeaders() As Dictionary(Of String, String)
        Get
            Return InternalResponseHeaders
        End Get
    End Property

    ReadOnly Property ResponseString() As String
        Get
            Return InternalResponseString
        End Get
    End Property

    ReadOnly Property RequestURL() As String
        Get
            Return InternalRequestURL
        End Get
    End Property

    ReadOnly Property RequestMethod() As String
        Get
            Return InternalRequestMethod
        End Get
    End Property

    ReadOnly Property RequestHeaders() As Dictionary(Of String, String)
        Get
            Return InternalRequestHeaders
        End Get
    End Property

    ''' <summary>
    ''' Calling this for another bucket changes the bucket that the next GetS3AuthorizationValue
    ''' signs with, so build and sign each URL as a pair.
    ''' </summary>
    Public Function BuildS3RequestURL(ByVal UseSSL As Boolean, ByVal RequestEndpoint As String, ByVal BucketName As String, ByVal KeyName As String, ByVal QueryString As String) As String
        ' BuildAmazonURL trims the name too, so the signature sees the bucket the URL holds.
        InternalBucketName = Trim(BucketName)

        Return BuildAmazonURL(BucketName, KeyName, UseSSL, RequestEndpoint, QueryString)
    End Function

    ''' <summary>
    ''' Signs a request for RequestURL with these headers and returns the Authorization value
    ''' ("AWS id:signature"). Nothing is sent.
    ''' </summary>
    Public Function GetS3AuthorizationValue(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As String
        Dim SignedRequest As HttpWebRequest

        ' The request is never sent; it exists only so the signing code can run over the same URL,
        ' method and headers that MakeRequest will use, so it has no proxy.
        SignedRequest = CreateRequest(RequestURL, RequestMethod, ExtraRequestHeaders, Nothing)
        AddAuthorizationRequestHeader(SignedRequest, InternalBucketName, AWSAccessKeyId, AWSSecretAccessKey)

        ' The real request must carry exactly these headers, the date especially, or the signature
        ' will not match.
        Return SignedRequest.Headers("Authorization")
    End Function

    ''' <summary>
    ''' Returns True on a 2xx status. The response properties describe the request afterwards,
    ''' and on an error status ResponseString holds the server's error XML.
    ''' </summary>
    Public Function MakeRequest(ByVal RequestURL As String, ByVal RequestMethod As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal RequestBody As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Response As HttpWebResponse = Nothing
        Dim RequestBytes() As Byte
        Dim HeaderName As String

        If Not (InternalState = 0) Then
            Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name + "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
        End If

        KeepGoing = True

        ' Every result field is reset, so the properties describe only this call, even when it
        ' fails early.
        InternalErrorNumber = 0
        InternalErrorDescription = ""
        InternalLogData = ""

        InternalResponseStatusCode = 0
        InternalResponseStatusDescription = ""
        InternalResponseHeaders = New Dictionary(Of String, String)
        InternalResponseString = ""
        InternalRequestURL = RequestURL
        InternalRequestMethod = RequestMethod
        InternalRequestHeaders = ExtraRequestHeaders

        ' Len gives 0 for an empty or Nothing body.
        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting" & _
                "   RequestURL=" & RequestURL & _
                "   RequestMethod=" & RequestMethod & _
                "   ExtraRequestHeaders=" & DictionaryToString(ExtraRequestHeaders) & _
                "   RequestBodyLength=" & Len(RequestBody) & vbNewLine

        MyRequest = CreateRequest(RequestURL, RequestMethod, ExtraRequestHeaders, InternalProxy)

        InternalState = 1

        Try
            Try
                ' An empty body sends no content and leaves ContentLength unset.
                If RequestBody <> "" Then
                    ' ContentLength counts UTF-8 bytes, not characters: "Grüße" has 5 characters
                    ' but takes 7 bytes.
                    RequestBytes = System.Text.Encoding.UTF8.GetBytes(RequestBody)
                    MyRequest.ContentLength = RequestBytes.Length
                    Using RequestStream As Stream = MyRequest.GetRequestStream()
                        RequestStream.Write(RequestBytes, 0, RequestBytes.Length)
                    End Using
                End If

                ' HttpWebRequest throws a WebException on a non-2xx status; when that exception
                ' carries a response, the filtered Catch below takes it.
                Response = CType(MyRequest.GetResponseAsync().GetAwaiter().GetResult(), HttpWebResponse)
                ReturnValue = True

            Catch ex As WebException When Not IsNothing(ex.Response)
                ' An error status still has a response, whose body is read below.
                Response = CType(ex.Response, HttpWebResponse)
                ' ReturnValue stays False, but the status, headers and body of the error response
                ' are still read below.
                InternalErrorNumber = 1001
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
            End Try

            ' A failure with no response went to the outer Catch, so Response is never Nothing
            ' here.
            InternalResponseStatusCode = Response.StatusCode
            InternalResponseStatusDescription = Response.StatusDescription

            ' The values are assigned by name through the indexer, so each header name is stored
            ' once.
            For Each HeaderName In Response.Headers.AllKeys
                InternalResponseHeaders(HeaderName) = Response.Headers(HeaderName)
            Next HeaderName

            ' The whole body is read into memory as UTF-8.
            Using Reader As New StreamReader(Response.GetResponseStream(), System.Text.Encoding.UTF8)
                InternalResponseString = Reader.ReadToEnd()
            End Using

            Response.Close()

            InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Response received" & _
                    "   ResponseStatusCode=" & InternalResponseStatusCode & _
                    "   ResponseStatusDescription=" & InternalResponseStatusDescription & vbNewLine

        Catch ex As Exception
            ' Reached when there is no response at all, such as a failed connection or an aborted
            ' request; KeepGoing tells the two apart.
            ReturnValue = False
            If KeepGoing Then
                InternalErrorNumber = 1002
            Else
                InternalErrorNumber = 1003
            End If
            InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
        End Try

        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbNewLine

        ' Set back to 0 on every path, after which this instance takes another MakeRequest.
        InternalState = 0

        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete" & "   Response=" & ReturnValue & vbNewLine

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Aborts the request in progress, and MakeRequest returns False.
    ''' </summary>
    Public Sub Abort()
        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting the request" & vbNewLine
        KeepGoing = False

        ' Only at state 1 is there a request to abort; otherwise only KeepGoing changes.
        If (InternalState = 1) Then
            MyRequest.Abort()
        End If
    End Sub

End Class
