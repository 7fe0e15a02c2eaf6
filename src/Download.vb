Imports System.IO
Imports System.Net

Public Enum DownloadState
    Idle = 0
    Downloading = 1
End Enum

''' <summary>
''' Gets an object, or a Range of it, into a new file or onto the end of an existing one.
''' </summary>
Public Class Download

    Public Event StateChangedEvent()
    Public Event ProgressChangedEvent()

    Private MyRequest As HttpWebRequest
    Private MyResponse As WebResponse
    ''' <summary>
    ''' Set to False by Abort; the copy loop checks it before each write, and its final value is the
    ''' result.
    ''' </summary>
    Private KeepGoing As Boolean
    Private MyFileSystemCaller As New FileSystemCaller(True)

    ''' <summary>
    ''' Any value other than Idle makes DownloadFile throw, so one instance runs one download at a
    ''' time.
    ''' </summary>
    Private InternalState As DownloadState = DownloadState.Idle
    Private InternalBytesTotal As Long = 0
    Private InternalBytesTransfered As Long = 0

    Public Sub New()
    End Sub

    Public ReadOnly Property State() As DownloadState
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
    ''' True when the whole body of a 2xx answer is written. On an error status, or no answer,
    ''' no file is written.
    ''' </summary>
    Public Function DownloadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Dictionary(Of String, String), ByVal LocalFileName As String, ByVal AppendToFile As Boolean) As Boolean
        Dim ReturnValue As Boolean
        ' The upper bound is inclusive, so the buffer holds 65536 bytes.
        Dim Buffer(65535) As Byte
        Dim BytesRead As Integer
        Dim LocalFileMode As FileMode

        If Not (InternalState = DownloadState.Idle) Then
            Throw New Exception(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name + "." + System.Reflection.MethodBase.GetCurrentMethod().Name + "   An operation is in progress.  Abort the current operation or create a new instance of the class.  State=" & State)
        End If

        KeepGoing = True
        ' The counters are reset so that a second call on the same instance starts again from
        ' zero.
        InternalBytesTotal = 0
        InternalBytesTransfered = 0

        InternalState = DownloadState.Downloading
        RaiseEvent StateChangedEvent()

        Try
            MyRequest = CreateRequest(RequestURL, Method, ExtraRequestHeaders, Nothing)
            ' The file is opened only after a response arrives, so an error status, which throws
            ' here, leaves any existing file untouched.
            MyResponse = MyRequest.GetResponseAsync().GetAwaiter().GetResult()

            ' When the server sends no length this is -1, and BytesTotal stays -1 for the whole
            ' download.
            InternalBytesTotal = MyResponse.ContentLength

            ' Append writes after the end of an existing file, for example to add a Range; Create
            ' truncates any existing file first.
            If AppendToFile Then
                LocalFileMode = FileMode.Append
            Else
                LocalFileMode = FileMode.Create
            End If

            Using ResponseStream As Stream = MyResponse.GetResponseStream(), LocalFile As FileStream = MyFileSystemCaller.FileOpen(LocalFileName, LocalFileMode, FileAccess.Write, FileShare.None)
                BytesRead = ResponseStream.Read(Buffer, 0, Buffer.Length)
                ' A Read that returns 0 marks the end of the body; after an Abort the loop stops
                ' before the next write.
                Do While KeepGoing AndAlso BytesRead > 0
                    LocalFile.Write(Buffer, 0, BytesRead)
                    InternalBytesTransfered += BytesRead
                    RaiseEvent ProgressChangedEvent()

                    BytesRead = ResponseStream.Read(Buffer, 0, Buffer.Length)
                Loop
            End Using

            ' Returns False after an Abort, even when the body was already complete.
            ReturnValue = KeepGoing

        Catch ex As Exception
            ' This includes a read that fails because Abort closed the response; bytes already
            ' written stay in the file.
            ReturnValue = False
        End Try

        If Not IsNothing(MyResponse) Then
            MyResponse.Close()
        End If

        ' State returns to Idle on every path, so the instance can be used again.
        InternalState = DownloadState.Idle
        RaiseEvent StateChangedEvent()

        Return ReturnValue
    End Function

    Public Sub Abort()
        KeepGoing = False

        If Not IsNothing(MyRequest) Then
            MyRequest.Abort()
        End If

        ' A read that waits on a stalled body ends when the response is closed.
        If Not IsNothing(MyResponse) Then
            MyResponse.Close()
        End If
    End Sub

End Class
