' Estimates download speed and time remaining by wrapping the base Download transfer with a 200 ms
' timer. DownloadFile resets the counters, starts the timer, runs the base download and then stops
' the timer. While the download runs, the base class's state and progress events add paired
' time/byte samples to two lists. On each tick the timer drops samples older than a minute, works
' out KB/s and seconds remaining, raises ProgressUpdateEvent at a limited rate, and aborts if
' progress has stopped for too long.
Imports System.Timers

Public Class DownloadEstimate
    Inherits Download

    Public Event ProgressUpdateEvent()
    Dim TransferStartTime As DateTime

    ''' <summary>
    ''' These lists run in parallel: index i in both describes one sample. Every add and remove must
    ''' touch both lists so they stay aligned.
    ''' </summary>
    Dim ProgressTicksArrayList As ArrayList
    Dim ProgressBytesArrayList As ArrayList
    Dim TimerUpdateStatus As Timer
    Dim LastProgressUpdate As DateTime
    Dim LastProgressChanged As DateTime

    Private InternalCurrentKBpsSpeed As Single = 0
    Private InternalSecondsElapsed As Int64 = 0
    Private InternalSecondsRemaining As Int64 = 0
    ''' <summary>
    ''' A value of zero or less turns off ProgressUpdateEvent.
    ''' </summary>
    Private InternalProgressUpdateMilliseconds As Integer = 0
    ''' <summary>
    ''' A value of zero or less turns off the stall abort.
    ''' </summary>
    Private InternalAbortIfNoProgressChangedSeconds As Integer = 0

    Public ReadOnly Property CurrentKBpsSpeed() As Single
        Get
            Return InternalCurrentKBpsSpeed
        End Get
    End Property

    Public ReadOnly Property SecondsElapsed() As Int64
        Get
            Return InternalSecondsElapsed
        End Get
    End Property

    Public ReadOnly Property SecondsRemaining() As Int64
        Get
            Return InternalSecondsRemaining
        End Get
    End Property

    Public Property ProgressUpdateMilliseconds() As Integer
        Get
            Return InternalProgressUpdateMilliseconds
        End Get
        Set(ByVal value As Integer)
            InternalProgressUpdateMilliseconds = value
        End Set
    End Property

    Public Property AbortIfNoProgressChangedSeconds() As Integer
        Get
            Return InternalAbortIfNoProgressChangedSeconds
        End Get
        Set(ByVal value As Integer)
            InternalAbortIfNoProgressChangedSeconds = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    <System.Security.SecurityCritical()> _
    Public Overloads Function DownloadFile(ByVal RequestURL As String, ByVal Method As String, ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), ByVal LocalFileName As String, ByVal AppendToFile As Boolean) As Boolean

        TransferStartTime = Now

        ' The lists are synchronized because the timer thread trims them while the event handlers
        ' add to them.
        ProgressTicksArrayList = ArrayList.Synchronized(New ArrayList)
        ProgressBytesArrayList = ArrayList.Synchronized(New ArrayList)
        ' Starting the stall clock here gives the abort check a full window before the first
        ' progress event arrives.
        LastProgressChanged = DateTime.Now

        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        Dim TimerUpdateStatusHandler As New ElapsedEventHandler(AddressOf TimerUpdateStatus_Tick)

        TimerUpdateStatus = New Timer
        AddHandler Me.TimerUpdateStatus.Elapsed, TimerUpdateStatusHandler
        Me.TimerUpdateStatus.Interval = 200


        TimerUpdateStatus.Enabled = True

        ' This call blocks until the base download returns. The timer keeps ticking on another
        ' thread in the meantime.
        DownloadFile = MyBase.DownloadFile(RequestURL, Method, ExtraRequestHeaders, LocalFileName, AppendToFile)

        TimerUpdateStatus.Enabled = False
        RemoveHandler Me.TimerUpdateStatus.Elapsed, TimerUpdateStatusHandler

    End Function

    Private Sub TimerUpdateStatus_Tick()

        Dim xBytes As Int64
        Dim xTicks As Int64

        If ProgressTicksArrayList.Count > 1 Then

            'produce a better speed estimate by only looking at recent progress

            For xIndex As Integer = 0 To ProgressTicksArrayList.Count - 1


                '  stop if we find one from the last minute

                xTicks = CType(ProgressTicksArrayList.Item(xIndex), Int64)
                xBytes = CType(ProgressBytesArrayList.Item(xIndex), Int64)

                ' Example: with samples 90 s, 45 s and 10 s old, index 1 is the first under 60 s.
                ' One removal is made, and xTicks/xBytes stay on the 45 s sample. If no sample is
                ' recent, nothing is removed and xTicks/xBytes end on the last sample.
                Dim xTransferTime As New TimeSpan(DateTime.Now.Ticks - xTicks)
                If xTransferTime.TotalSeconds < 60 Then


                    '  remove the ones before this so they dont skew the average speed
                    For RemoveIndex As Integer = 0 To xIndex - 1
                        ProgressTicksArrayList.RemoveAt(0)
                        ProgressBytesArrayList.RemoveAt(0)
                    Next
                    Exit For
                End If
            Next

            Dim CurrentTicks As Int64 = DateTime.Now.Ticks
            Dim CurrentBytes As Int64 = CType(ProgressBytesArrayList.Item(ProgressBytesArrayList.Count - 1), Int64)

            Dim DiffTime As New TimeSpan(CurrentTicks - xTicks)
            Dim DiffBytes As Int64 = CurrentBytes - xBytes

            ' The rate runs from the oldest kept sample to now, not to the newest sample. Example:
            ' 512000 bytes over 10 s gives 50 KB/s. If all samples are stale, DiffBytes is zero
            ' and the speed is zero.
            InternalCurrentKBpsSpeed = (DiffBytes / 1024) / DiffTime.TotalSeconds


            Dim BytesToTransfer As Int64 = (Me.BytesTotal - Me.BytesTransfered)
            ' Zero speed gives a fixed value here, which also avoids dividing by zero.
            If InternalCurrentKBpsSpeed = 0 Then
                InternalSecondsRemaining = 356400
            Else

                ' Example: 1048576 bytes left at 50 KB/s is 1024/50 = 20.48, which the conversion
                ' rounds to 20.
                InternalSecondsRemaining = CType((BytesToTransfer / 1024) / InternalCurrentKBpsSpeed, Int64)
            End If


            InternalSecondsElapsed = DateDiff(DateInterval.Second, TransferStartTime, Now)

        End If


        If InternalProgressUpdateMilliseconds > 0 Then
            If Me.State = DownloadState.Downloading Then
                ' LastProgressUpdate is set when the Downloading state begins, so the first event
                ' comes one interval after that.
                If DateTime.Now > LastProgressUpdate.AddMilliseconds(InternalProgressUpdateMilliseconds) Then
                    RaiseEvent ProgressUpdateEvent()
                    LastProgressUpdate = DateTime.Now
                End If
            End If
        End If

        If InternalAbortIfNoProgressChangedSeconds > 0 Then

            ' Each progress event pushes LastProgressChanged forward. This check runs whatever the
            ' state or sample count.
            If DateTime.Now > LastProgressChanged.AddSeconds(InternalAbortIfNoProgressChangedSeconds) Then
                Abort()
            End If

        End If

    End Sub

    Private Sub MyDownload_StateChangedEvent() Handles MyBase.StateChangedEvent

        ' Entering Downloading records a baseline sample, so a speed can be found once the first
        ' progress event adds a second one.
        If Me.State = SydaRex.S3.DownloadState.Downloading Then
            ProgressTicksArrayList.Add(DateTime.Now.Ticks)
            ProgressBytesArrayList.Add(Me.BytesTransfered)
            LastProgressUpdate = DateTime.Now
            LastProgressChanged = DateTime.Now
        End If

    End Sub

    Private Sub MyDownload_ProgressChangedEvent() Handles MyBase.ProgressChangedEvent

        ProgressTicksArrayList.Add(DateTime.Now.Ticks)
        ProgressBytesArrayList.Add(Me.BytesTransfered)
        LastProgressChanged = DateTime.Now

    End Sub


End Class
