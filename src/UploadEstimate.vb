' Estimates upload speed, elapsed time and time remaining while the inherited UploadFile call
' runs, using a 200 ms timer. Each UploadFile overload resets the estimate state, starts the
' timer, hands the work to the base upload, and stops the timer when that call returns. The base
' class's state and progress events add pairs of a time stamp and a byte count to two parallel
' lists. On each tick, the handler trims those lists to a 60-second window and works out the
' figures from them. The same tick can also raise a throttled progress event and abort an upload
' that has stopped advancing.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Security


Public Class UploadEstimate
    Inherits Upload

#Region "Public Events"

    ''' <summary>
    ''' Raised from the tick handler, so it fires on the timer's thread-pool thread rather than the
    ''' caller's. It carries no arguments, so handlers read CurrentKBpsSpeed, SecondsElapsed and
    ''' SecondsRemaining for the figures.
    ''' </summary>
    Public Event ProgressUpdateEvent()

#End Region

#Region "Private variables"

    Private TransferStartTime As DateTime
    ''' <summary>
    ''' Time stamps, in DateTime ticks, of the progress samples. Each one pairs by index with
    ''' ProgressBytesArrayList, so every add or remove must touch both lists to keep the pairs
    ''' aligned.
    ''' </summary>
    Private ProgressTicksArrayList As ArrayList
    ''' <summary>
    ''' Bytes transferred at each sampled moment, stored as boxed Long values and read back with
    ''' CType.
    ''' </summary>
    Private ProgressBytesArrayList As ArrayList
    Private TimerUpdateStatus As System.Timers.Timer
    ''' <summary>
    ''' When ProgressUpdateEvent was last raised. It is set when the state turns Running, so the
    ''' first event comes one interval after that.
    ''' </summary>
    Private LastProgressUpdate As DateTime
    ''' <summary>
    ''' Time of the last progress sample, which the no-progress abort measures from. Resetting it in
    ''' UploadFile means a stall before any progress is counted from the start of the call.
    ''' </summary>
    Private LastProgressChanged As DateTime

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Kilobytes (1024 bytes) per second over the sample window. It stays 0 until at least two
    ''' samples exist.
    ''' </summary>
    Private InternalCurrentKBpsSpeed As Single = 0
    Public ReadOnly Property CurrentKBpsSpeed() As Single
        Get
            Return InternalCurrentKBpsSpeed
        End Get
    End Property

    Private InternalSecondsElapsed As Long = 0
    Public ReadOnly Property SecondsElapsed() As Long
        Get
            Return InternalSecondsElapsed
        End Get
    End Property

    ''' <summary>
    ''' Set to 356400 when the measured speed is zero.
    ''' </summary>
    Private InternalSecondsRemaining As Long = 0
    Public ReadOnly Property SecondsRemaining() As Long
        Get
            Return InternalSecondsRemaining
        End Get
    End Property

    'progress updates
    Private InternalProgressUpdateMilliseconds As Integer = 0
    ''' <summary>
    ''' A value of 0 disables ProgressUpdateEvent. The setting is only checked on each 200 ms tick,
    ''' so a smaller value still gives at most about five events a second.
    ''' </summary>
    Public Property ProgressUpdateMilliseconds() As Integer
        Get
            Return InternalProgressUpdateMilliseconds
        End Get
        Set(ByVal value As Integer)
            InternalProgressUpdateMilliseconds = value
        End Set
    End Property

    Private InternalAbortIfNoProgressChangedSeconds As Integer = 0
    ''' <summary>
    ''' A value of 0 disables the no-progress abort. Otherwise Abort is called on the first tick
    ''' after this many seconds pass without a progress event.
    ''' </summary>
    Public Property AbortIfNoProgressChangedSeconds() As Integer
        Get
            Return InternalAbortIfNoProgressChangedSeconds
        End Get
        Set(ByVal value As Integer)
            InternalAbortIfNoProgressChangedSeconds = value
        End Set
    End Property

#End Region

#Region "Public functions"

    <SecurityCritical()> _
    Public Overloads Function UploadFile( _
                                        ByVal RequestURL As String, _
                                        ByVal Method As String, _
                                        ByVal ExtraRequestHeaders As Dictionary(Of String, String), _
                                        ByVal LocalFileName As String) As Boolean

        'variables used in estimates
        TransferStartTime = Now
        ' These are synchronized wrappers, because the timer thread reads and trims the lists
        ' while the base class's event handlers may be adding to them.
        ProgressTicksArrayList = ArrayList.Synchronized(New ArrayList)
        ProgressBytesArrayList = ArrayList.Synchronized(New ArrayList)
        LastProgressChanged = DateTime.Now
        ' Zeroing the figures means the properties read 0 until the first estimate, not values
        ' left over from an earlier upload.
        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        'set up timer to update estimates
        TimerUpdateStatus = New System.Timers.Timer
        ' Elapsed passes a sender and arguments, which TimerUpdateStatus_Tick takes. It runs on a
        ' thread-pool thread.
        AddHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick
        ' The 200 ms interval sets how often the estimates refresh. It is also the finest timing
        ' for the progress-event and abort checks.
        TimerUpdateStatus.Interval = 200
        TimerUpdateStatus.Enabled = True

        'and upload
        UploadFile = MyBase.UploadFile( _
            RequestURL, _
            Method, _
            ExtraRequestHeaders, _
            LocalFileName)

        'disable the timer
        TimerUpdateStatus.Enabled = False
        ' Once the timer is disabled and detached, the estimate fields keep their last values
        ' after the call returns.
        RemoveHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick

    End Function

    ''' <summary>
    ''' Sets up the estimates in the same way as the overload above; only the byte range arguments
    ''' are also passed to the base upload.
    ''' </summary>
    <SecurityCritical()> _
    Public Overloads Function UploadFile( _
                                        ByVal RequestURL As String, _
                                        ByVal Method As String, _
                                        ByVal ExtraRequestHeaders As Dictionary(Of String, String), _
                                        ByVal LocalFileName As String, _
                                        ByVal ByteRangeStart As Long, _
                                        ByVal ByteRangeEnd As Long) As Boolean

        'variables used in estimates
        TransferStartTime = Now
        ProgressTicksArrayList = ArrayList.Synchronized(New ArrayList)
        ProgressBytesArrayList = ArrayList.Synchronized(New ArrayList)
        LastProgressChanged = DateTime.Now
        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        'set up timer to update estimates
        TimerUpdateStatus = New System.Timers.Timer
        AddHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick
        TimerUpdateStatus.Interval = 200
        TimerUpdateStatus.Enabled = True

        'and upload
        UploadFile = MyBase.UploadFile( _
            RequestURL, _
            Method, _
            ExtraRequestHeaders, _
            LocalFileName, _
            ByteRangeStart, _
            ByteRangeEnd)

        'disable the timer
        TimerUpdateStatus.Enabled = False
        RemoveHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick

    End Function

    ''' <summary>
    ''' Stream variant of the same setup; SourceStream is taken ByRef and passed straight on to the
    ''' base call.
    ''' </summary>
    Public Overloads Function UploadFile( _
                                        ByVal RequestURL As String, _
                                        ByVal Method As String, _
                                        ByVal ExtraRequestHeaders As Dictionary(Of String, String), _
                                        ByRef SourceStream As Stream) As Boolean

        'variables used in estimates
        TransferStartTime = Now
        ProgressTicksArrayList = ArrayList.Synchronized(New ArrayList)
        ProgressBytesArrayList = ArrayList.Synchronized(New ArrayList)
        LastProgressChanged = DateTime.Now
        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        'set up timer to update estimates
        TimerUpdateStatus = New System.Timers.Timer
        AddHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick
        TimerUpdateStatus.Interval = 200
        TimerUpdateStatus.Enabled = True

        'and upload
        UploadFile = MyBase.UploadFile( _
            RequestURL, _
            Method, _
            ExtraRequestHeaders, _
            SourceStream)

        'disable the timer
        TimerUpdateStatus.Enabled = False
        RemoveHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick

    End Function

    ''' <summary>
    ''' Stream and byte range variant; the estimate setup and teardown match the other overloads.
    ''' </summary>
    Public Overloads Function UploadFile( _
                                        ByVal RequestURL As String, _
                                        ByVal Method As String, _
                                        ByVal ExtraRequestHeaders As Dictionary(Of String, String), _
                                        ByRef SourceStream As Stream, _
                                        ByVal ByteRangeStart As Long, _
                                        ByVal ByteRangeEnd As Long) As Boolean

        'variables used in estimates
        TransferStartTime = Now
        ProgressTicksArrayList = ArrayList.Synchronized(New ArrayList)
        ProgressBytesArrayList = ArrayList.Synchronized(New ArrayList)
        LastProgressChanged = DateTime.Now
        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        'set up timer to update estimates
        TimerUpdateStatus = New System.Timers.Timer
        AddHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick
        TimerUpdateStatus.Interval = 200
        TimerUpdateStatus.Enabled = True

        'and upload
        UploadFile = MyBase.UploadFile( _
            RequestURL, _
            Method, _
            ExtraRequestHeaders, _
            SourceStream, _
            ByteRangeStart, _
            ByteRangeEnd)

        'disable the timer
        TimerUpdateStatus.Enabled = False
        RemoveHandler TimerUpdateStatus.Elapsed, AddressOf TimerUpdateStatus_Tick

    End Function

#End Region

#Region "Private functions"

    'update the progress (called back in case of upload)
    Private Sub TimerUpdateStatus_Tick(sender As Object, e As System.Timers.ElapsedEventArgs)

        Dim sampleBytes As Long
        Dim remainingBytes As Long
        ' oldTicks and oldBytes keep their values from the last pass of the trimming loop, and the
        ' speed calculation below relies on that.
        Dim oldTicks As Long, oldBytes As Long
        Dim newTicks As Long, newBytes As Long
        Dim sampleTimeSpan As TimeSpan
        Dim i As Integer

        ' At least two samples are needed, since one gives no earlier point to measure from. Until
        ' then the figures keep their previous values.
        If ProgressTicksArrayList.Count > 1 Then

            'remove any items older than 60 seconds (keep samples from the first one within 60 seconds onward)
            For i = 0 To ProgressTicksArrayList.Count - 1

                'get the old ticks and bytes
                oldTicks = CType(ProgressTicksArrayList(i), Long)
                ' When the loop exits, these hold the first sample within 60 seconds. If no sample
                ' is that recent, they hold the newest sample instead.
                oldBytes = CType(ProgressBytesArrayList(i), Long)

                'get the seconds difference between old and now
                sampleTimeSpan = New TimeSpan(DateTime.Now.Ticks - oldTicks)

                'first sample within 60 seconds, remove the items before it
                If sampleTimeSpan.TotalSeconds < 60 Then
                    ' Example: samples 75, 65, 50 and 30 seconds old give i = 2, so RemoveAt(0)
                    ' runs twice and the 50-second sample becomes index 0.
                    Dim j As Integer
                    For j = 0 To i - 1
                        ProgressTicksArrayList.RemoveAt(0)
                        ProgressBytesArrayList.RemoveAt(0)
                    Next
                    Exit For
                End If

            Next

            'get new ticks and seconds
            newTicks = DateTime.Now.Ticks
            ' This is the newest sample's byte count, but it is paired with the current time, not
            ' that sample's time.
            newBytes = CType(ProgressBytesArrayList(ProgressBytesArrayList.Count - 1), Long)

            'get seconds diff
            sampleTimeSpan = New TimeSpan(newTicks - oldTicks)

            'get bytes diff
            sampleBytes = newBytes - oldBytes

            'calculate K/sec, save it
            InternalCurrentKBpsSpeed = CType(sampleBytes / 1024 / sampleTimeSpan.TotalSeconds, Single)

            'get bytes remaining
            remainingBytes = BytesTotal - BytesTransfered

            'save seconds remaining
            If InternalCurrentKBpsSpeed = 0 Then
                InternalSecondsRemaining = 356400 '99 hours
            Else
                ' Example: the oldest kept sample is 10 s old at 0 bytes and the newest is at
                ' 512,000 bytes, giving 50 KB/s. With 1,024,000 bytes left, that is 1,024,000 /
                ' 1024 / 50 = 20 seconds.
                InternalSecondsRemaining = CType(remainingBytes / 1024 / InternalCurrentKBpsSpeed, Long)
            End If

            'calculate the elapsed time, save it
            ' Whole seconds since UploadFile began, counted from the start of the call, not
            ' the first sample.
            InternalSecondsElapsed = DateDiff(DateInterval.Second, TransferStartTime, Now)

        End If

        'progress updates turned on?
        If InternalProgressUpdateMilliseconds > 0 Then
            ' ProgressUpdateEvent is raised only while the state is Running, so none fire before
            ' the upload starts running or after it leaves that state.
            If State = States.Running Then

                'need an update?
                If DateTime.Now > LastProgressUpdate.AddMilliseconds(InternalProgressUpdateMilliseconds) Then

                    'yes, raise it
                    RaiseEvent ProgressUpdateEvent()

                    'reset timer
                    LastProgressUpdate = DateTime.Now

                End If

            End If
        End If

        'abort if no progress for a certain period of time
        If InternalAbortIfNoProgressChangedSeconds > 0 Then
            ' Every progress event moves this deadline forward, so only a gap of this length with
            ' no progress event leads to Abort.
            If DateTime.Now > LastProgressChanged.AddSeconds(InternalAbortIfNoProgressChangedSeconds) Then

                'no progress in x # of seconds, abort the upload
                Abort()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Entering Running records a starting sample and sets both clocks, giving the window a base
    ''' point before any progress event arrives.
    ''' </summary>
    Private Sub MyUploadFile_StateChangedEvent() Handles MyBase.StateChangedEvent
        If State = States.Running Then
            ProgressTicksArrayList.Add(DateTime.Now.Ticks)
            ProgressBytesArrayList.Add(BytesTransfered)
            LastProgressUpdate = DateTime.Now
            LastProgressChanged = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Every progress report adds a sample and pushes back the no-progress deadline.
    ''' </summary>
    Private Sub MyUploadFile_ProgressChangedEvent() Handles MyBase.ProgressChangedEvent
        ProgressTicksArrayList.Add(DateTime.Now.Ticks)
        ProgressBytesArrayList.Add(BytesTransfered)
        LastProgressChanged = DateTime.Now
    End Sub

#End Region

End Class
