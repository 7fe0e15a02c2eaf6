Imports System.IO
Imports System.Net

''' <summary>
''' Sends a file, a stream, or a byte range of either, as the body of one request, such as an S3
''' PUT signed with REST.GetS3AuthorizationValue.
''' </summary>
Public Class Upload

    Public Event StateChangedEvent()
    Public Event ProgressChangedEvent()

    Public Enum States
        Idle = 0
        Running = 1
    End Enum

    Private MyRequest As HttpWebRequest
    Private KeepGoing As Boolean
    ''' <summary>
    ''' True turns on the long-path prefix for Windows paths of 260 or more characters.
    ''' </summary>
    Private MyFileSystemCaller As New FileSystemCaller(True)

    Private InternalState As States = States.Idle
    Private InternalBytesTotal As Long = 0
    Private InternalBytesTransfered As Long = 0

    Public ReadOnly Property State() As States
        Get
            Return InternalState
        End Get
    End Property

    Public ReadOnly Property BytesTotal() As Long
        Get
            Return InternalBytesTotal
        End Get
    End Property

    Public ReadOnly Property BytesTransfered() As Long
        Get
            Return InternalBytesTransfered
        End Get
    End Property

    ''' <summary>
    ''' Nothing as the end makes UploadLocalFile use the last byte of the file.
    ''' </summary>
    Public Function UploadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal LocalFileName As String) As Boolean
        Return UploadLocalFile(RequestURL, Method, ExtraRequestHeaders, LocalFileName, 0, Nothing)
    End Function

    Public Function UploadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal LocalFileName As String, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As Boolean
        Return UploadLocalFile(RequestURL, Method, ExtraRequestHeaders, LocalFileName, ByteRangeStart, ByteRangeEnd)
    End Function

    ''' <summary>
    ''' The stream must report its Length; a 10-byte stream sends bytes 0 to 9, which is 10 bytes.
    ''' </summary>
    Public Function UploadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByRef SourceStream As Stream) As Boolean
        Return UploadFile(RequestURL, Method, ExtraRequestHeaders, SourceStream, 0, SourceStream.Length - 1)
    End Function

    ''' <summary>
    ''' Sends the bytes from ByteRangeStart to ByteRangeEnd inclusive, as in an HTTP Range. True
    ''' when the server answers 2xx.
    ''' </summary>
    Public Function UploadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByRef SourceStream As Stream, ByVal ByteRangeStart As Long, ByVal ByteRangeEnd As Long) As Boolean
        Dim ReturnValue As Boolean
        Dim Buffer(65535) As Byte
        Dim BytesRead As Integer

        If Not (InternalState = States.Idle) Then
            Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name + "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
        End If

        KeepGoing = True
        ' Both ends are inclusive: a start of 100 and an end of 199 give 100 bytes. An empty
        ' stream gives 0 - (-1)... an end of -1 and a total of 0, so an empty body is sent.
        InternalBytesTotal = ByteRangeEnd - ByteRangeStart + 1
        InternalBytesTransfered = 0

        InternalState = States.Running
        RaiseEvent StateChangedEvent()

        Try
            MyRequest = CreateRequest(RequestURL, Method, ExtraRequestHeaders, Nothing)
            ' This must equal the number of bytes written to the request stream.
            MyRequest.ContentLength = InternalBytesTotal
            ' Each block goes out as it is written, so progress follows the network.
            MyRequest.AllowWriteStreamBuffering = False

            ' The stream must support seeking; otherwise this throws, and the Catch returns False.
            SourceStream.Position = ByteRangeStart

            ' A body shorter than ContentLength, from an Abort or a short stream, fails on close.
            Using RequestStream As Stream = MyRequest.GetRequestStreamAsync().GetAwaiter().GetResult()
                Do While KeepGoing AndAlso InternalBytesTransfered < InternalBytesTotal
                    ' A read never goes past the range: with 70000 bytes left it asks for 65536,
                    ' then for 4464. The Min is at most 65536, so CInt cannot overflow.
                    BytesRead = SourceStream.Read(Buffer, 0, CInt(Math.Min(Buffer.Length, InternalBytesTotal - InternalBytesTransfered)))
                    ' The source ended before the range did, so the loop stops rather than reading
                    ' 0 bytes forever.
                    If BytesRead = 0 Then
                        Exit Do
                    End If

                    RequestStream.Write(Buffer, 0, BytesRead)
                    InternalBytesTransfered += BytesRead
                    RaiseEvent ProgressChangedEvent()
                Loop
            End Using

            ' The response is fetched only for its status: a non-2xx answer throws, which gives
            ' False, and the body is discarded.
            MyRequest.GetResponseAsync().GetAwaiter().GetResult().Close()
            ' Returns False after an Abort, even when every byte was sent.
            ReturnValue = KeepGoing

        Catch ex As Exception
            ReturnValue = False
        End Try

        ' State returns to Idle on every path, so the instance can be used again.
        InternalState = States.Idle
        RaiseEvent StateChangedEvent()

        Return ReturnValue
    End Function

    Public Sub Abort()
        KeepGoing = False

        If Not IsNothing(MyRequest) Then
            MyRequest.Abort()
        End If
    End Sub

    ' Opens the file and sends it as a stream; a ByteRangeEnd of Nothing means the end of the file.
    Private Function UploadLocalFile(RequestURL As String, Method As String, ExtraRequestHeaders As Dictionary(Of String, String), LocalFileName As String, ByteRangeStart As Long, ByteRangeEnd As Long?) As Boolean
        ' When the file cannot be opened, the method returns False without changing State or
        ' raising any event.
        Dim SourceStream As Stream

        Try
            SourceStream = MyFileSystemCaller.FileOpenRead(LocalFileName)
        Catch ex As Exception
            Return False
        End Try

        Try
            ' The Finally closes the file on every path, even when UploadFile throws because an
            ' operation is already in progress.
            Return UploadFile(RequestURL, Method, ExtraRequestHeaders, SourceStream, ByteRangeStart, If(ByteRangeEnd, SourceStream.Length - 1))
        Finally
            SourceStream.Close()
        End Try
    End Function

End Class
