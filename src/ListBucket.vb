' Lists the keys and common prefixes of an S3 bucket by sending signed GET requests through REST.
' It pages with the marker parameter until the response is no longer truncated, and gathers each
' object and folder into a list of BucketItemObject entries. InternalState is 0 when idle and 1
' while a listing runs, and ListBucket refuses to start unless it is 0. Abort clears KeepGoing and
' cancels an active REST request; the paging loop checks that flag at the start of each page.
' StateChangedEvent is raised when a listing starts and when it ends, and ProgressChangedEvent
' after each parsed page.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Xml

Public Class ListBucket
    ''' <summary>
    ''' A new REST instance is created for every ListBucket call; Abort uses whichever instance was
    ''' created last.
    ''' </summary>
    Private WithEvents MyREST As REST
    ''' <summary>
    ''' Set to True at the start of ListBucket and cleared only by Abort; the loop checks it before
    ''' each page, and again after a failed request to choose error 1172.
    ''' </summary>
    Private KeepGoing As Boolean

    Public Event StateChangedEvent()
    Public Event ProgressChangedEvent()

    ''' <summary>
    ''' 0 means idle and 1 means a listing is running; ListBucket throws if this is not 0, so one
    ''' instance runs one listing at a time.
    ''' </summary>
    Private InternalState As Integer = 0

    ''' <summary>
    ''' 0 means no error; otherwise the value is copied from REST, or set to 1171 when the response
    ''' cannot be parsed, or 1172 when the listing was aborted.
    ''' </summary>
    Private InternalErrorNumber As Integer = 0
    Private InternalErrorDescription As String = ""

    Private InternalProxy As IWebProxy = Nothing

    ''' <summary>
    ''' Timestamped trace cleared at the start of each ListBucket call; REST's own log is appended
    ''' after every page request.
    ''' </summary>
    Private InternalLogData As String = ""

    ''' <summary>
    ''' These response and request fields are overwritten on every page, so after a multi-page
    ''' listing they describe only the last request.
    ''' </summary>
    Private InternalResponseStatusCode As Integer = 0
    Private InternalResponseStatusDescription As String = ""
    Private InternalResponseHeaders As Dictionary(Of String, String) = Nothing
    Private InternalResponseString As String = ""
    Private InternalRequestURL As String = ""
    Private InternalRequestMethod As String = ""
    Private InternalRequestHeaders As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' A fresh list is created on each call, so a reference taken from an earlier call keeps the
    ''' old results.
    ''' </summary>
    Private InternalBucketItemsArrayList As New System.Collections.ArrayList

    ''' <summary>
    ''' One listed entry; folder entries, which come from common prefixes, have Size -1,
    ''' LastModified DateTime.MinValue and empty ETag, owner and storage class.
    ''' </summary>
    Public Class BucketItemObject
        Private InternalIsFolder As Boolean
        Private InternalBucketName As String
        Private InternalKeyName As String
        Private InternalDisplayName As String
        Private InternalSize As Long
        Private InternalLastModified As Date
        Private InternalETag As String
        Private InternalOwnerID As String
        Private InternalOwnerName As String
        Private InternalStorageClass As String

        ''' <summary>
        ''' True only for entries built from CommonPrefixes nodes.
        ''' </summary>
        Public Property IsFolder() As Boolean
            Get
                Return InternalIsFolder
            End Get
            Set(ByVal value As Boolean)
                InternalIsFolder = value
            End Set
        End Property

        Public Property BucketName() As String
            Get
                Return InternalBucketName
            End Get
            Set(ByVal value As String)
                InternalBucketName = value
            End Set
        End Property

        ''' <summary>
        ''' The full key or prefix as returned by the service, while DisplayName has the request
        ''' prefix removed and, for folders, the trailing delimiter trimmed.
        ''' </summary>
        Public Property KeyName() As String
            Get
                Return InternalKeyName
            End Get
            Set(ByVal value As String)
                InternalKeyName = value
            End Set
        End Property

        Public Property DisplayName() As String
            Get
                Return InternalDisplayName
            End Get
            Set(ByVal value As String)
                InternalDisplayName = value
            End Set
        End Property

        Public Property Size() As Long
            Get
                Return InternalSize
            End Get
            Set(ByVal value As Long)
                InternalSize = value
            End Set
        End Property

        Public Property LastModified() As Date
            Get
                Return InternalLastModified
            End Get
            Set(ByVal value As Date)
                InternalLastModified = value
            End Set
        End Property

        Public Property ETag() As String
            Get
                Return InternalETag
            End Get
            Set(ByVal value As String)
                InternalETag = value
            End Set
        End Property

        Public Property OwnerID() As String
            Get
                Return InternalOwnerID
            End Get
            Set(ByVal value As String)
                InternalOwnerID = value
            End Set
        End Property

        Public Property OwnerName() As String
            Get
                Return InternalOwnerName
            End Get
            Set(ByVal value As String)
                InternalOwnerName = value
            End Set
        End Property

        Public Property StorageClass() As String
            Get
                Return InternalStorageClass
            End Get
            Set(ByVal value As String)
                InternalStorageClass = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Major.minor.build of the executing assembly; written to the log when a listing starts.
    ''' </summary>
    ReadOnly Property Version() As String
        Get
            Dim MyAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim MyAssemblyName As Reflection.AssemblyName = MyAssembly.GetName
            Return MyAssemblyName.Version.Major & "." & MyAssemblyName.Version.Minor & "." & MyAssemblyName.Version.Build
        End Get
    End Property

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

    ''' <summary>
    ''' Copied into REST only when ListBucket starts, so a change during a listing applies from the
    ''' next call.
    ''' </summary>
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

    ''' <summary>
    ''' Runs the raw response of the last page through FormatXML each time it is read.
    ''' </summary>
    ReadOnly Property ResponseStringFormatted() As String
        Get
            Return FormatXML(InternalResponseString)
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
    ''' Returns the live list, which grows page by page, so ProgressChangedEvent handlers can read
    ''' partial results.
    ''' </summary>
    ReadOnly Property BucketItemsArrayList() As System.Collections.ArrayList
        Get
            Return InternalBucketItemsArrayList
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every page was fetched and parsed and the last page reported
    ''' IsTruncated false; on False, ErrorNumber and ErrorDescription explain the failure, and items
    ''' from pages already parsed stay in BucketItemsArrayList.
    ''' </summary>
    Public Function ListBucket(ByVal UseSSL As Boolean, ByVal RequestEndpoint As String, ByVal BucketName As String, ByVal Delimiter As String, ByVal Prefix As String, ByVal AWSAccessKeyId As String, ByVal AWSSecretAccessKey As String) As Boolean
        Dim AuthorizationHeader As String
        Dim ExtraRequestHeaders As Dictionary(Of String, String)
        Dim ReturnValue As Boolean
        Dim BucketItemName As String
        Dim BucketItemDisplayName As String
        Dim ItemModified As DateTime
        Dim NextMarker As String
        Dim MaxResults As Integer
        Dim MyBucketItemObject As BucketItemObject
        Dim MyHelper As Helper
        Dim XMLNamespaceManager As XmlNamespaceManager
        Dim NodeContents As XmlNode
        Dim NodeList As XmlNodeList
        Dim XMLDoc As XmlDocument
        Dim NodeCommonPrefixes As XmlNode
        Dim NodeKey, NodeLastModified, NodeETag, NodeOwnerName, NodeOwnerID, NodeSize, NodeStorageClass As XmlNode
        Dim IsTruncated As Boolean
        Dim ETag As String
        Dim Size As Long
        Dim DisplayOwnerID As String
        Dim DisplayOwnerName As String
        Dim StorageClass As String
        Dim RequestURL As String
        Dim FullRequestURL As String
        Dim RequestDate As String
        Dim RequestMethod As String
        Dim NodeCommonPrefixesList As XmlNodeList

        ' The error text names the class and method through reflection and includes the current
        ' State.
        If Not (InternalState = 0) Then
            Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name + "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
        End If

        ' Reset here so that an Abort from an earlier listing does not stop this one.
        KeepGoing = True

        MyREST = New REST

        If Not IsNothing(InternalProxy) Then
            MyREST.Proxy = InternalProxy
        End If

        InternalErrorNumber = 0
        InternalErrorDescription = ""

        InternalResponseString = ""
        InternalLogData = ""
        ' Results from any previous call are discarded before the first request is sent.
        InternalResponseHeaders = New Dictionary(Of String, String)
        InternalBucketItemsArrayList = New System.Collections.ArrayList

        ' The secret key is masked in the log, while the access key id is written out.
        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " starting" & _
                "   UseSSL=" & UseSSL & _
                "   RequestEndpoint=" & RequestEndpoint & _
                "   BucketName=" & BucketName & _
                "   Delimiter=" & Delimiter & _
                "   Prefix=" & Prefix & _
                "   AWSAccessKeyId=" & AWSAccessKeyId & _
                "   AWSSecretAccessKey=" & "********" & vbNewLine

        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Version=" & Me.Version & vbNewLine

        ' The state is set to busy before the event, so handlers already see State=1.
        InternalState = 1
        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
        RaiseEvent StateChangedEvent()


        NextMarker = ""
        ' Asks for at most 1000 keys per page.
        MaxResults = 1000

        MyHelper = New Helper
        IsTruncated = False


        ' First-page query with an empty marker, for example Delimiter "/" and Prefix "photos/"
        ' give "?delimiter=%2F&prefix=photos%2F&marker=&max-keys=1000".
        RequestURL = "?delimiter=" & System.Uri.EscapeDataString(Delimiter) & _
                "&prefix=" & System.Uri.EscapeDataString(Prefix) & _
                "&marker=" & System.Uri.EscapeDataString(NextMarker) & _
                "&max-keys=" & MaxResults

        RequestMethod = "GET"

        ' Each pass fetches and parses one page; the loop is left only by Exit Do.
        Do While True

            ' Reached at the start of every page, so an Abort between pages ends the listing here
            ' with error 1172.
            If Not (KeepGoing) Then
                ReturnValue = False
                InternalErrorNumber = 1172
                InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                Exit Do
            End If

            ' The key name is empty because the request targets the bucket itself, with the query
            ' string appended.
            FullRequestURL = MyREST.BuildS3RequestURL(UseSSL, RequestEndpoint, BucketName, "", RequestURL)

            ExtraRequestHeaders = New Dictionary(Of String, String)

            ' The UTC date in RFC 1123 form is added before signing so that it is part of the
            ' signed headers; Authorization is added afterwards and is therefore not part of its
            ' own input.
            RequestDate = System.DateTime.UtcNow.ToString("r")
            ExtraRequestHeaders.Add("x-amz-date", RequestDate)

            AuthorizationHeader = MyREST.GetS3AuthorizationValue(FullRequestURL, RequestMethod, ExtraRequestHeaders, AWSAccessKeyId, AWSSecretAccessKey)
            ExtraRequestHeaders.Add("Authorization", AuthorizationHeader)

            InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Calling REST.MakeRequest" & _
                    "   RequestURL=" & FullRequestURL & _
                    "   RequestMethod=" & RequestMethod & _
                    "   ExtraRequestHeaders=" & DictionaryToString(ExtraRequestHeaders) & _
                    vbNewLine


            ' True when REST reports a successful request; the body is then parsed below.
            ReturnValue = MyREST.MakeRequest(FullRequestURL, RequestMethod, ExtraRequestHeaders, "")

            InternalResponseStatusCode = MyREST.ResponseStatusCode
            InternalResponseStatusDescription = MyREST.ResponseStatusDescription
            InternalResponseHeaders = MyREST.ResponseHeaders
            InternalResponseString = MyREST.ResponseString

            InternalRequestURL = MyREST.RequestURL
            InternalRequestMethod = MyREST.RequestMethod
            InternalRequestHeaders = MyREST.RequestHeaders

            ' Copied even on success, so a later parse failure or abort overwrites whatever REST
            ' reported.
            InternalErrorNumber = MyREST.ErrorNumber
            InternalErrorDescription = MyREST.ErrorDescription

            InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   GetOperation complete" & _
                    "   ReturnValue=" & ReturnValue & _
                    "   LogData=" & vbNewLine & vbNewLine & MyREST.LogData & vbNewLine


            If (ReturnValue = True) Then
                InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Processing ResponseString" & vbNewLine
                Try
                    XMLDoc = New XmlDocument
                    ' Malformed XML throws here and is handled by the Catch as error 1171.
                    XMLDoc.LoadXml(MyREST.ResponseString)

                    XMLNamespaceManager = New XmlNamespaceManager(XMLDoc.NameTable)
                    ' The listing elements sit in this namespace, so every XPath below needs the
                    ' amz prefix to match them.
                    XMLNamespaceManager.AddNamespace("amz", "http://s3.amazonaws.com/doc/2006-03-01/")

                    ' A body without a ListBucketResult root is treated as a parse failure and
                    ' ends the listing.
                    NodeContents = XMLDoc.SelectSingleNode("/amz:ListBucketResult", XMLNamespaceManager)
                    If IsNothing(NodeContents) Then
                        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   The ListBucketResult node does not exist in the response XML" & vbNewLine
                        ReturnValue = False
                        InternalErrorNumber = 1171
                        InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                        Exit Do
                    End If

                    ' When NextMarker is absent the previous value is kept, and the Contents loop
                    ' may replace it with the last key.
                    NodeContents = XMLDoc.SelectSingleNode("/amz:ListBucketResult/amz:NextMarker", XMLNamespaceManager)
                    If Not IsNothing(NodeContents) Then
                        NextMarker = NodeContents.InnerText
                    End If

                    NodeContents = XMLDoc.SelectSingleNode("/amz:ListBucketResult/amz:IsTruncated", XMLNamespaceManager)
                    ' A missing IsTruncated node throws a NullReferenceException, which the Catch
                    ' turns into error 1171.
                    IsTruncated = CBool(NodeContents.InnerText)


                    NodeList = XMLDoc.SelectNodes("/amz:ListBucketResult/amz:Contents", XMLNamespaceManager)
                    For Each NodeContents In NodeList

                        NodeKey = NodeContents.SelectSingleNode("./amz:Key", XMLNamespaceManager)
                        BucketItemName = NodeKey.InnerText

                        NodeLastModified = NodeContents.SelectSingleNode("./amz:LastModified", XMLNamespaceManager)
                        ' CDate parses the timestamp text into a local DateTime value.
                        ItemModified = CDate(NodeLastModified.InnerText)

                        NodeETag = NodeContents.SelectSingleNode("./amz:ETag", XMLNamespaceManager)
                        ETag = NodeETag.InnerText

                        NodeSize = NodeContents.SelectSingleNode("./amz:Size", XMLNamespaceManager)
                        Size = CLng(NodeSize.InnerText)

                        ' Owner details are optional, so a missing ID or DisplayName becomes an
                        ' empty string instead of failing.
                        NodeOwnerID = NodeContents.SelectSingleNode("./amz:Owner/amz:ID", XMLNamespaceManager)
                        If IsNothing(NodeOwnerID) Then
                            DisplayOwnerID = ""
                        Else
                            DisplayOwnerID = NodeOwnerID.InnerText
                        End If

                        NodeOwnerName = NodeContents.SelectSingleNode("./amz:Owner/amz:DisplayName", XMLNamespaceManager)
                        If IsNothing(NodeOwnerName) Then
                            DisplayOwnerName = ""
                        Else
                            DisplayOwnerName = NodeOwnerName.InnerText
                        End If

                        ' Unlike the owner fields, StorageClass is required here; a missing node
                        ' throws and ends the page as error 1171.
                        NodeStorageClass = NodeContents.SelectSingleNode("./amz:StorageClass", XMLNamespaceManager)
                        StorageClass = NodeStorageClass.InnerText

                        ' A key equal to the prefix, such as a folder placeholder "photos/" when
                        ' listing "photos/", is left out of the results.
                        If (BucketItemName = Prefix) Then
                            'do nothing
                        Else
                            BucketItemDisplayName = BucketItemName

                            If Not (Prefix = "") Then
                                ' Strips the prefix by length, for example key "photos/cat.jpg"
                                ' (14 characters) with prefix "photos/" (7 characters) keeps the
                                ' right 7, "cat.jpg".
                                BucketItemDisplayName = Right(BucketItemDisplayName, Len(BucketItemDisplayName) - Len(Prefix))
                            End If

                            MyBucketItemObject = New BucketItemObject

                            MyBucketItemObject.IsFolder = False
                            MyBucketItemObject.BucketName = BucketName
                            MyBucketItemObject.KeyName = BucketItemName
                            MyBucketItemObject.DisplayName = BucketItemDisplayName
                            MyBucketItemObject.Size = Size
                            MyBucketItemObject.LastModified = ItemModified
                            MyBucketItemObject.ETag = ETag
                            MyBucketItemObject.OwnerID = DisplayOwnerID
                            MyBucketItemObject.OwnerName = DisplayOwnerName
                            MyBucketItemObject.StorageClass = StorageClass

                            InternalBucketItemsArrayList.Add(MyBucketItemObject)
                        End If

                        ' Without a delimiter the next page starts after the last key seen,
                        ' including a skipped key equal to the prefix; with a delimiter only the
                        ' NextMarker element sets the marker.
                        If (Delimiter = "") Then
                            NextMarker = BucketItemName
                        End If

                    Next  'Get each S3Object in the bucket

                    ' Each CommonPrefixes node becomes a folder entry, added after all file
                    ' entries of the same page.
                    NodeCommonPrefixesList = XMLDoc.SelectNodes("/amz:ListBucketResult/amz:CommonPrefixes", XMLNamespaceManager)
                    For Each NodeCommonPrefixes In NodeCommonPrefixesList

                        NodeKey = NodeCommonPrefixes.SelectSingleNode("./amz:Prefix", XMLNamespaceManager)
                        BucketItemName = NodeKey.InnerText

                        BucketItemDisplayName = BucketItemName

                        If Not (Prefix = "") Then
                            BucketItemDisplayName = Right(BucketItemDisplayName, Len(BucketItemDisplayName) - Len(Prefix))
                        End If

                        ' Drops the trailing delimiter, for example prefix "photos/" and common
                        ' prefix "photos/2020/" give "2020/" after the prefix step and then
                        ' "2020"; an empty delimiter removes nothing.
                        BucketItemDisplayName = Left(BucketItemDisplayName, Len(BucketItemDisplayName) - Len(Delimiter))

                        MyBucketItemObject = New BucketItemObject

                        MyBucketItemObject.IsFolder = True
                        MyBucketItemObject.BucketName = BucketName
                        MyBucketItemObject.KeyName = BucketItemName
                        MyBucketItemObject.DisplayName = BucketItemDisplayName
                        ' Folders have no size, date, ETag, owner or storage class, so these fixed
                        ' values mark them.
                        MyBucketItemObject.Size = -1
                        MyBucketItemObject.LastModified = DateTime.MinValue
                        MyBucketItemObject.ETag = ""
                        MyBucketItemObject.OwnerID = ""
                        MyBucketItemObject.OwnerName = ""
                        MyBucketItemObject.StorageClass = ""

                        InternalBucketItemsArrayList.Add(MyBucketItemObject)

                    Next
                Catch ex As Exception
                    ' Any exception while parsing the page ends the listing with error 1171;
                    ' entries already added from this page remain in the list.
                    InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Error processing ResponseString" & "   Message=" & ex.Message & vbNewLine
                    ReturnValue = False
                    InternalErrorNumber = 1171
                    InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "Message=" & ex.Message)
                    Exit Do
                End Try

                ' Raised once per successfully parsed page, carrying the running total of entries.
                InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising ProgressChangedEvent" & "   BucketItemsArrayList.Count=" & InternalBucketItemsArrayList.Count & vbNewLine
                RaiseEvent ProgressChangedEvent()

                ' A truncated page rebuilds the query with the updated marker and loops; otherwise
                ' the listing is complete and ReturnValue stays True.
                If (IsTruncated) Then
                    'Page all the way to the end.

                    InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Another page exists" & "   IsTruncated=True" & vbNewLine

                    RequestURL = "?delimiter=" & System.Uri.EscapeDataString(Delimiter) & _
                            "&prefix=" & System.Uri.EscapeDataString(Prefix) & _
                            "&marker=" & System.Uri.EscapeDataString(NextMarker) & _
                            "&max-keys=" & MaxResults
                Else
                    Exit Do
                End If

            Else
                ' A failed request during an abort reports 1172 and clears the response body; any
                ' other failure keeps REST's error number and the response body it returned.
                If Not (KeepGoing) Then
                    InternalErrorNumber = 1172
                    InternalErrorDescription = GetErrorDescriptionFromErrorNumber(InternalErrorNumber, "")
                    InternalResponseString = ""
                    Exit Do
                Else
                    InternalResponseString = MyREST.ResponseString
                    Exit Do
                End If

            End If
        Loop

        ' Records the final error state, which is 0 and empty after a full successful listing.
        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   ErrorNumber=" & InternalErrorNumber & "   ErrorDescription=" & InternalErrorDescription & vbNewLine

        ' The state is reset after the loop exits by any Exit Do, so the instance can start
        ' another listing.
        InternalState = 0

        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Raising StateChangedEvent" & "   State=" & InternalState & vbNewLine
        RaiseEvent StateChangedEvent()

        InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   " & System.Reflection.MethodBase.GetCurrentMethod().Name & " complete" & "   Response=" & ReturnValue & vbNewLine

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Does nothing before the first ListBucket call; otherwise it cancels a REST request that is
    ''' in progress (REST state 1) and clears KeepGoing, so the loop stops at its next check with
    ''' error 1172.
    ''' </summary>
    Public Sub Abort()
        If MyREST IsNot Nothing Then
            InternalLogData += Format(Now(), "yyyy-MM-dd HH:mm:ss:ff") & "   Aborting ListBucket" & vbNewLine
            If (MyREST.State = 1) Then
                MyREST.Abort()
            End If

            KeepGoing = False
        End If
    End Sub

End Class
