' Defines the IceLink wire messages and the scheduler data they carry, each an IceType with
' matching Size, Read, Write and Dump. Message holds the common header: device id, type word,
' protocol version, two application strings, a wait in minutes, a cookie and a status string.
' Request and reply classes write that header through MyBase and then their own body, and most
' reply classes skip their body when the type word's error bit is set. Scheduler tasks nest
' type-specific data and action data chosen by a type byte and an action byte, and TaskStatus,
' ScheduledRequest and the collection classes wrap tasks and look them up by Uid or key. No field
' is tagged on the wire, so Read must consume fields in exactly the order Write emits them, and
' Size must sum the same fields.
Imports System.IO

''' <summary>
''' Common header for every IceLink message; subclasses call MyBase.Read and MyBase.Write first, so
''' the header always comes before their body on the wire.
''' </summary>
Public Class Message
    Inherits IceType

    ''' <summary>
    ''' Read accepts only versions from MIN_PROTO_VERSION to MAX_PROTO_VERSION, both 2 here, so any
    ''' other version is rejected.
    ''' </summary>
    Public Const MIN_PROTO_VERSION As UShort = 2
    Public Const MAX_PROTO_VERSION As UShort = 2

    ''' <summary>
    ''' The low twelve bits pick the operation; the bits above carry the format flag, the error flag
    ''' and the request flag, which MessageTypeDescription strips with this mask.
    ''' </summary>
    Public Const MT_MESSAGE_TYPE_MASK As UShort = &HFFF

    ''' <summary>
    ''' The messageType setter always ORs this bit in, so any type assigned through the property
    ''' carries &amp;H2000.
    ''' </summary>
    Public Const MT_NEW_FORMAT As UShort = &H2000

    ''' <summary>
    ''' The request flag (&amp;H8000) and error flag (&amp;H1000) sit outside the mask; a reply
    ''' counts as OK simply by having the error bit clear, which is why MT_REPLY_OK is zero.
    ''' </summary>
    Public Const MT_REQUEST As UShort = &H8000
    Public Const MT_REPLY_OK As UShort = &H0
    Public Const MT_REPLY_ERR As UShort = &H1000

    ''' <summary>
    ''' Operation codes are compared only after masking; ping shares the value zero with
    ''' MT_REPLY_OK, so ORing MT_PING into a type word changes nothing.
    ''' </summary>
    Public Const MT_PING As UShort = &H0
    Public Const MT_VERSION As UShort = &H1
    Public Const MT_GET_EPG As UShort = &H200
    Public Const MT_GET_CHANNELS As UShort = &H201
    Public Const MT_GET_SCHEDULER_TASKS As UShort = &H300
    Public Const MT_SEND_SCHEDULER_STATE As UShort = &H301
    Public Const MT_GET_FILER_JOBS As UShort = &H400
    Public Const MT_SEND_FILER_STATE As UShort = &H401

    ''' <summary>
    ''' Text of the exception Read throws on an unsupported protocol version.
    ''' </summary>
    Public Const EX_INVALID_ICELINK_MESSAGE As String = "Invalid IceLink message"

    Private _device_id As UShort
    Private _message_type As UShort
    Private _proto_version As UShort
    Private _app_version As String
    Private _app_name As String
    ''' <summary>
    ''' Minutes value carried in every header; locally built messages start with 30.
    ''' </summary>
    Private _message_wait_minutes As UShort
    ''' <summary>
    ''' String that PingReply.IsResponseTo compares with the request's cookie.
    ''' </summary>
    Private _message_cookie As String
    Private _status_message As String

    ''' <summary>
    ''' Builds an outgoing header from local state: device id 0 when IceCache has no current device,
    ''' the newest protocol version, and the application's version and title.
    ''' </summary>
    Public Sub New()
        _device_id = If(IceCache.Devices.CurrentDevice Is Nothing, 0US, IceCache.Devices.CurrentDevice.Id)
        ' Sets the raw field directly, so only the format bit is present until a subclass assigns
        ' messageType.
        _message_type = MT_NEW_FORMAT
        _proto_version = MAX_PROTO_VERSION
        _app_version = My.Application.Info.Version.ToString
        _app_name = My.Application.Info.Title
        _message_wait_minutes = 30
        _message_cookie = ""
        _status_message = ""
    End Sub

    ''' <summary>
    ''' Fills every field from the stream; the defaults above are not applied first, so if Read
    ''' throws, the fields not yet read keep their type defaults of 0 or Nothing.
    ''' </summary>
    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    ''' <summary>
    ''' Counts the header bytes Write emits: Len of a UShort is 2, and each string costs a 4-byte
    ''' length prefix plus SafeLength of its text. With strings of lengths 7, 8, 0 and 0 the total
    ''' is 6 + 11 + 12 + 2 + 4 + 4 = 39.
    ''' </summary>
    Public Overrides Function Size() As Long
        Dim totalSize As Long = 0

        totalSize += Len(_device_id)
        totalSize += Len(_message_type)
        totalSize += Len(_proto_version)

        totalSize += (4 + SafeLength(_app_version))
        totalSize += (4 + SafeLength(_app_name))

        totalSize += Len(_message_wait_minutes)

        totalSize += (4 + SafeLength(_message_cookie))
        totalSize += (4 + SafeLength(_status_message))

        Return totalSize
    End Function

    ''' <summary>
    ''' Reads the header in the fixed order Write uses: three UShorts, two strings, one UShort, then
    ''' two strings.
    ''' </summary>
    Public Overrides Sub Read(inStream As Stream)
        _device_id = GetU16(inStream)
        _message_type = GetU16(inStream)
        _proto_version = GetU16(inStream)

        ' Six bytes are already consumed when this check fails, and the rest of the header stays
        ' unread in the stream, so the stream position no longer lines up with a message boundary
        ' after the exception.
        If (_proto_version < MIN_PROTO_VERSION) OrElse (_proto_version > MAX_PROTO_VERSION) Then
            _message_type = _message_type And MT_REPLY_ERR
            Globals.Log.Debug("Unsupported protocol version {0} received", _proto_version)
            Throw New InvalidDataException(EX_INVALID_ICELINK_MESSAGE)
        End If

        _app_version = GetString(inStream)
        _app_name = GetString(inStream)

        _message_wait_minutes = GetU16(inStream)

        _message_cookie = GetString(inStream)
        _status_message = GetString(inStream)
    End Sub

    ''' <summary>
    ''' Emits the header in the same order Read consumes it; changing either order without the other
    ''' breaks every message type.
    ''' </summary>
    Public Overrides Sub Write(outStream As Stream)
        PutU16(outStream, _device_id)
        PutU16(outStream, _message_type)
        PutU16(outStream, _proto_version)
        PutString(outStream, _app_version)
        PutString(outStream, _app_name)

        PutU16(outStream, _message_wait_minutes)

        PutString(outStream, _message_cookie)
        PutString(outStream, _status_message)
    End Sub

    ''' <summary>
    ''' Logs the decoded operation name and flag text next to the raw header fields, so an error
    ''' reply shows ErrorFlag(True).
    ''' </summary>
    Public Overrides Sub Dump(log As Logging.Logger)
        log.Debug("MessageType({0}) {1} Proto({2}) DeviceID({3}) AppVer({4}) AppName({5}) MsgWait({6}) Cookie({7}) Status({8}) ErrorFlag({9})", _
                  MessageTypeDescription(_message_type), _
                  MessageBits(_message_type), _
                  _proto_version, _
                  _device_id, _
                  _app_version, _
                  _app_name, _
                  _message_wait_minutes, _
                  _message_cookie, _
                  _status_message, _
                  ErrorExists)
    End Sub

    ''' <summary>
    ''' The default match accepts any request; subclasses narrow it by request type and, for pings,
    ''' by sequence id and cookie.
    ''' </summary>
    Public Overridable Function IsResponseTo(request As Message) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Masks off the flag bits before matching, so &amp;HA200 (format and request bits with
    ''' get_epg) gives "get_epg"; an unknown operation code gives "????".
    ''' </summary>
    Public Shared Function MessageTypeDescription(t As UShort) As String
        Select Case t And MT_MESSAGE_TYPE_MASK
            Case MT_PING
                Return "ping"
            Case MT_GET_CHANNELS
                Return "get_channels"
            Case MT_GET_EPG
                Return "get_epg"
            Case MT_VERSION
                Return "get_version"
            Case MT_GET_FILER_JOBS
                Return "get_filer_jobs"
            Case MT_GET_SCHEDULER_TASKS
                Return "get_scheduler_tasks"
            Case MT_SEND_FILER_STATE
                Return "send_filer_state"
            Case MT_SEND_SCHEDULER_STATE
                Return "send_scheduler_state"
            Case Else
                Return "????"
        End Select
    End Function

    ''' <summary>
    ''' Tests the request bit first, so a word with both request and error bits reads as REQUEST.
    ''' Because MT_REPLY_OK is zero, the third test holds for any value, so a word with neither bit
    ''' reads as REPLY_OK.
    ''' </summary>
    Public Shared Function MessageBits(t As UShort) As String
        If (t And MT_REQUEST) = MT_REQUEST Then
            Return "REQUEST"
        ElseIf (t And MT_REPLY_ERR) = MT_REPLY_ERR Then
            Return "REPLY_ERROR"
        ElseIf (t And MT_REPLY_OK) = MT_REPLY_OK Then
            Return "REPLY_OK"
        Else
            Return "????"
        End If
    End Function

    ''' <summary>
    ''' Setting always adds MT_NEW_FORMAT: assigning MT_REQUEST Or MT_GET_EPG (&amp;H8200) stores
    ''' &amp;HA200. Read bypasses this setter and stores the received word as it is.
    ''' </summary>
    Public Property messageType As UShort
        Get
            Return _message_type
        End Get
        Set(value As UShort)
            _message_type = (MT_NEW_FORMAT Or value)
        End Set
    End Property

    Public Property messageCookie As String
        Get
            Return _message_cookie
        End Get
        Set(value As String)
            _message_cookie = value
        End Set
    End Property

    ''' <summary>
    ''' True only when bit &amp;H1000 is set; reply classes use it to skip their body, since an
    ''' error reply carries only the header.
    ''' </summary>
    Public ReadOnly Property ErrorExists As Boolean
        Get
            Return ((_message_type And MT_REPLY_ERR) = MT_REPLY_ERR)
        End Get
    End Property

    Public Property MessageWaitMinutes As UShort
        Get
            Return _message_wait_minutes
        End Get
        Set(value As UShort)
            _message_wait_minutes = value
        End Set
    End Property

End Class

''' <summary>
''' Reply to PingRequest whose body, after the header, is a sequence id followed by a timestamp.
''' </summary>
Public Class PingReply
    Inherits Message

    Protected _sequence_id As UShort
    Protected _timestamp As IceDateTime

    ''' <summary>
    ''' MT_PING is zero, so the stored type is just MT_NEW_FORMAT, which marks a non-error reply.
    ''' </summary>
    Public Sub New()
        messageType = MT_PING
        _sequence_id = 0
        _timestamp = New IceDateTime()
    End Sub

    ''' <summary>
    ''' Runs the default constructor first so _timestamp exists before Read fills it in place;
    ''' otherwise _timestamp.Read would be called on Nothing.
    ''' </summary>
    Public Sub New(inStream As Stream)
        Me.new()
        Read(inStream)
    End Sub

    ''' <summary>
    ''' Header size plus 2 bytes for the sequence id plus whatever the timestamp reports as its own
    ''' size.
    ''' </summary>
    Public Overrides Function Size() As Long
        Return (MyBase.Size() + Len(_sequence_id) + _timestamp.Size())
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)
        ' An error reply ends after the header, so reading further would consume bytes belonging
        ' to whatever follows in the stream.
        If (ErrorExists) Then
            Exit Sub
        End If

        _sequence_id = GetU16(inStream)
        _timestamp.Read(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        MyBase.Dump(log)
        log.Debug("PingReply! SeqID({0} TimeStamp({1})", _sequence_id, _timestamp.ToDateTime)
    End Sub

    ''' <summary>
    ''' A reply matches only a PingRequest with the same sequence id and cookie. A new PingRequest
    ''' has cookie "PingTest" and sequence 0, so a reply echoing those matches it, while a request
    ''' of any other type gives False.
    ''' </summary>
    Public Overrides Function IsResponseTo(request As Message) As Boolean
        Dim ping = TryCast(request, PingRequest)
        If (ping Is Nothing) Then
            Return False
        End If

        If (ping.sequenceID = sequenceID) AndAlso (ping.messageCookie = messageCookie) Then
            Return True
        End If

        Return False
    End Function

    Public Property sequenceID As UShort
        Get
            Return _sequence_id
        End Get
        Set(value As UShort)
            _sequence_id = value
        End Set
    End Property

    Public Property timestamp As IceDateTime
        Get
            Return _timestamp
        End Get
        Set(value As IceDateTime)
            ' Stores a new IceDateTime built from the given value rather than the given object
            ' itself.
            _timestamp = New IceDateTime(value)
        End Set
    End Property

End Class

''' <summary>
''' Outgoing ping laid out as the comment below shows after the common header; unlike PingReply, its
''' Read always reads the body, even when the error bit is set.
''' </summary>
Public Class PingRequest
    Inherits Message

    ' Ping Request Structure v2
    '
    ' UINT16   sequence ID
    ' Time     timestamp
    '

    Protected _sequence_id As UShort
    Protected _timestamp As IceDateTime

    ''' <summary>
    ''' The type becomes &amp;HA000 once the setter adds the format bit; the fixed cookie is what
    ''' PingReply.IsResponseTo compares against.
    ''' </summary>
    Public Sub New()
        _sequence_id = 0
        _timestamp = New IceDateTime()

        messageCookie = "PingTest"
        messageType = Message.MT_REQUEST Or Message.MT_PING
    End Sub

    Public Overrides Function Size() As Long
        Return (MyBase.Size() + Len(_sequence_id) + _timestamp.Size())
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)
        _sequence_id = GetU16(inStream)
        ' Replaces _timestamp with one built from the stream, so unlike PingReply this Read does
        ' not need an existing instance.
        _timestamp = New IceDateTime(inStream)
    End Sub

    ''' <summary>
    ''' Writes the header, the 2-byte sequence id, then the timestamp, matching Read and Size.
    ''' </summary>
    Public Overrides Sub Write(outStream As Stream)
        MyBase.Write(outStream)
        PutU16(outStream, _sequence_id)
        _timestamp.Write(outStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        MyBase.Dump(log)
        log.Debug("PingRequest! SeqID({0} TimeStamp({1})", _sequence_id, _timestamp.ToDateTime)
    End Sub

    Public Property sequenceID As UShort
        Get
            Return _sequence_id
        End Get
        Set(value As UShort)
            _sequence_id = value
        End Set
    End Property

    Public Property timeStamp As IceDateTime
        Get
            Return _timestamp
        End Get
        Set(value As IceDateTime)
            ' Passes the value to copy on the existing _timestamp, so the property keeps returning
            ' the same object.
            _timestamp.copy(value)
        End Set
    End Property
End Class

''' <summary>
''' Pairs a string key with a scheduler task; on the wire the key's length-prefixed string comes
''' first, then the task.
''' </summary>
Public Class ScheduledRequest
    Inherits IceType

    Protected _key As String
    Protected _task As SchedulerTask

    Public Sub New()
        _key = ""
        _task = Nothing
    End Sub

    Public Sub New(requestKey As String, task As SchedulerTask)
        _key = requestKey
        _task = task
    End Sub

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public ReadOnly Property Key As String
        Get
            Return _key
        End Get
    End Property

    Public ReadOnly Property Task As SchedulerTask
        Get
            Return _task
        End Get
    End Property

    ''' <summary>
    ''' Reports zero when no task is set, leaving out the key as well; otherwise 4 plus the key
    ''' length plus the task's own size.
    ''' </summary>
    Public Overrides Function Size() As Long
        Dim totalSize As Long = 0

        If _task IsNot Nothing Then
            totalSize += 4 + SafeLength(_key)
            totalSize += _task.Size()
        End If

        Return totalSize
    End Function

    Public Overrides Sub Read(inStream As IO.Stream)
        _key = GetString(inStream)
        _task = New SchedulerTask(inStream)
    End Sub

    ''' <summary>
    ''' Writes the key and then the task, so _task must be set before this is called.
    ''' </summary>
    Public Overrides Sub Write(outStream As Stream)
        PutString(outStream, _key)
        _task.Write(outStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        ' Needs a task too, and logs only its Uid next to the key.
        log.Debug("key: {0}   val: {1}", _key, _task.Uid)
    End Sub
End Class

''' <summary>
''' List of keyed requests searched linearly; when keys repeat, each lookup acts on the first match.
''' </summary>
Public Class ScheduledRequests
    Inherits IceTypeCollection(Of ScheduledRequest)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Removes only the first request with this key and returns at once, so the enumeration never
    ''' continues over the changed collection; an unknown key leaves the list untouched.
    ''' </summary>
    Public Overloads Sub Remove(requestKey As String)
        Dim request As ScheduledRequest
        For Each request In Me
            If request.Key = requestKey Then
                Remove(request)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no request has the key.
    ''' </summary>
    Public Function GetTask(requestKey As String) As SchedulerTask
        Dim request As ScheduledRequest
        For Each request In Me
            If request.Key = requestKey Then
                Return request.Task
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches by Uid rather than by reference, so a task read back from a stream still finds its
    ''' key. Every stored request must have a task, and Nothing is returned when none matches.
    ''' </summary>
    Public Function GetKey(task As SchedulerTask) As String
        Dim request As ScheduledRequest
        For Each request In Me
            If request.Task.Uid = task.Uid Then
                Return request.Key
            End If
        Next

        Return Nothing
    End Function
End Class

''' <summary>
''' Data for an EPG task: a 4-byte channel id and then a 2-byte event id, 6 bytes in all.
''' </summary>
Public Class SchedulerEpgTaskData
    Inherits SchedulerTaskData

    Private _channel_id As UInteger
    Private _event_id As UShort

    ''' <summary>
    ''' Reads the two fields directly, in the same order Read uses.
    ''' </summary>
    Public Sub New(inStream As Stream)
        _channel_id = GetU32(inStream)
        _event_id = GetU16(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Return Len(_channel_id) + Len(_event_id)
    End Function

    Public Overrides Sub Write(outStream As Stream)
        PutU32(outStream, _channel_id)
        PutU16(outStream, _event_id)
    End Sub

    Public Overrides Sub Read(inStream As Stream)
        _channel_id = GetU32(inStream)
        _event_id = GetU16(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        log.Debug("ChannelID({0}) EventID({1})", _channel_id, _event_id)
    End Sub

    Public ReadOnly Property channelId As UInteger
        Get
            Return _channel_id
        End Get
    End Property

    Public ReadOnly Property eventId As UShort
        Get
            Return _event_id
        End Get
    End Property

End Class

Public Class SchedulerExceptions
    Inherits IceTypeCollection(Of SchedulerTask)

    Public Sub New()
        MyBase.New()
    End Sub
End Class

Public Class SchedulerInbox
    Inherits IceTypeCollection(Of SchedulerTask)

    Public Sub New()
        MyBase.New()
    End Sub

End Class

''' <summary>
''' Data for a keyword task: two length-prefixed pattern strings, the match pattern first and then
''' the avoid pattern.
''' </summary>
Public Class SchedulerKeywordTaskData
    Inherits SchedulerTaskData

    Private _match_pattern As String
    Private _avoid_pattern As String

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        ' Uses each string's Length directly, so both patterns must be set, as Read leaves them;
        ' patterns of 5 and 3 characters give 4 + 5 + 4 + 3 = 16.
        Return 4 + _match_pattern.Length + 4 + _avoid_pattern.Length
    End Function

    Public Overrides Sub Write(outStream As Stream)
        PutString(outStream, _match_pattern)
        PutString(outStream, _avoid_pattern)
    End Sub

    Public Overrides Sub Read(inStream As IO.Stream)
        _match_pattern = GetString(inStream)
        _avoid_pattern = GetString(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        log.Debug("match pattern({0}) avoid pattern({1})", _match_pattern, _avoid_pattern)
    End Sub

    Public ReadOnly Property matchPattern As String
        Get
            Return _match_pattern
        End Get
    End Property

    Public ReadOnly Property avoidPattern As String
        Get
            Return _avoid_pattern
        End Get
    End Property
End Class

''' <summary>
''' Per-task status list keyed by task Uid; entries added through Post hold each task at most once.
''' </summary>
Public Class SchedulerOutbox
    Inherits IceTypeCollection(Of TaskStatus)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Updates the message of the entry whose task has the same Uid, or appends a new TaskStatus;
    ''' posting twice for one task leaves a single entry with the later message.
    ''' </summary>
    Public Sub Post(task As SchedulerTask, message As String)
        Dim status As TaskStatus
        For Each status In Me
            If status.Task.Uid = task.Uid Then
                status.Message = message
                Return
            End If
        Next

        Me.Add(New TaskStatus(task, message))
    End Sub
End Class

Public Class SchedulerQueue
    Inherits IceTypeCollection(Of SchedulerTask)

    Public Sub New()
        MyBase.New()
    End Sub

End Class

''' <summary>
''' A scheduled task: 8-byte Uid, state byte, type byte, type-specific data, action byte and
''' action-specific data, in that order on the wire.
''' </summary>
Public Class SchedulerTask
    Inherits IceType

    Private Shared _uid_seq As Byte = 0

    Protected _task_uid As ULong
    Protected _task_state As Byte
    Protected _task_type As Byte
    Protected _task_data As SchedulerTaskData
    Protected _task_action As Byte
    Protected _action_data As SchedulerTaskActionData

    ''' <summary>
    ''' Action, state and type values are held in Byte fields and written as single bytes, so every
    ''' member must stay below 256.
    ''' </summary>
    Public Enum SchedulerTaskAction As Byte
        TA_VIEW = &H0
        TA_RECORD = &H1
        TA_FORGET = &H2
    End Enum

    Public Enum SchedulerTaskState As Byte
        TS_UNKNOWN = &H0
        TS_NEW = &H1
        TS_WAITING = &H2
        TS_SENT = &H3
        TS_MISSING = &H4
        TS_PENDING = &H5
        TS_RUNNING = &H6
        TS_FAILED = &H7
        TS_COMPLETED = &H8
    End Enum

    Public Enum SchedulerTaskType As Byte
        TT_EPG = &H0
        TT_TIMER = &H1
        TT_KEYWORD = &H2
    End Enum

    ''' <summary>
    ''' Last Uid handed out, shared by all tasks and guarded by the lock in NextUid.
    ''' </summary>
    Private Shared _last_uid As ULong

    Public Shared Function NextUid() As ULong
        ' A Uid is the local clock's tick count at creation, or one more than the last Uid when
        ' the clock has not moved on, since GetKey and Post match tasks by Uid.
        SyncLock GetType(SchedulerTask)
            ' With _last_uid at 100 and Ticks at 100 the result is 101; with Ticks at 500 it is
            ' 500. Uids therefore strictly increase within one process.
            _last_uid = Math.Max(_last_uid + 1UL, CULng(Now.Ticks))
            Return _last_uid
        End SyncLock
    End Function

    ''' <summary>
    ''' A new task gets a fresh Uid, pending state and timer type, but no task data or action data;
    ''' both must be assigned before Write.
    ''' </summary>
    Public Sub New()
        _task_uid = NextUid()
        _task_state = SchedulerTaskState.TS_PENDING
        _task_type = SchedulerTaskType.TT_TIMER
        ' Default type for new items is probably most useful in a UI context
    End Sub

    ''' <summary>
    ''' Fills every field from the stream, including the Uid, so no new Uid is drawn.
    ''' </summary>
    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Sub Read(inStream As Stream)
        _task_uid = GetU64(inStream)
        _task_state = GetU8(inStream)
        _task_type = GetU8(inStream)
        ' The type byte chooses which data class parses the next bytes; a value outside the three
        ' known types reads no data block, so the following byte is taken as the action.
        Select Case _task_type
            Case SchedulerTaskType.TT_EPG
                _task_data = New SchedulerEpgTaskData(inStream)
            Case SchedulerTaskType.TT_TIMER
                _task_data = New SchedulerTimerTaskData(inStream)
            Case SchedulerTaskType.TT_KEYWORD
                _task_data = New SchedulerKeywordTaskData(inStream)
        End Select

        _task_action = GetU8(inStream)
        ' The same dispatch for the action byte; a forget action consumes no further bytes.
        Select Case _task_action
            Case SchedulerTaskAction.TA_VIEW
                _action_data = New SchedulerTaskViewActionData(inStream)
            Case SchedulerTaskAction.TA_RECORD
                _action_data = New SchedulerTaskRecordActionData(inStream)
            Case SchedulerTaskAction.TA_FORGET
                _action_data = New SchedulerTaskForgetActionData(inStream)
        End Select
    End Sub

    ''' <summary>
    ''' Sums 8 + 1 + 1 + 1 for the fixed fields plus each data block that is present. An EPG task
    ''' recording to a 10-character URL comes to 11 + 6 + (4 + 10) = 31.
    ''' </summary>
    Public Overrides Function Size() As Long
        Dim totalSize As Long = 0

        totalSize += Len(_task_uid)
        totalSize += Len(_task_state)
        totalSize += Len(_task_type)
        If _task_data IsNot Nothing Then
            totalSize += _task_data.Size()
        End If

        totalSize += Len(_task_action)
        If _action_data IsNot Nothing Then
            totalSize += _action_data.Size()
        End If

        Return totalSize
    End Function

    ''' <summary>
    ''' Mirrors the order Read uses; both data objects must be set, since each writes its own bytes.
    ''' </summary>
    Public Overrides Sub Write(outStream As Stream)
        PutU64(outStream, _task_uid)
        PutU8(outStream, _task_state)
        PutU8(outStream, _task_type)
        _task_data.Write(outStream)

        PutU8(outStream, _task_action)
        _action_data.Write(outStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        log.Debug("TaskID({0}) Type({1}) State({2}) Action({3})", _
                  _task_uid, _
                  TaskTypeDescription(_task_type), _
                  TaskStateDescription(_task_state), _
                  TaskActionDescription(_task_action))

        If _task_data IsNot Nothing Then
            _task_data.Dump(log)
        End If

        If _action_data IsNot Nothing Then
            _action_data.Dump(log)
        End If

    End Sub

    Public ReadOnly Property Uid As ULong
        Get
            Return _task_uid
        End Get
    End Property

    Public Property TaskType As Byte
        Get
            Return _task_type
        End Get
        Set(value As Byte)
            _task_type = value
        End Set
    End Property

    Public Property TaskState As Byte
        Get
            Return _task_state
        End Get
        Set(value As Byte)
            _task_state = value
        End Set
    End Property

    Public Property TaskAction As Byte
        Get
            Return _task_action
        End Get
        Set(value As Byte)
            _task_action = value
        End Set
    End Property

    Public Property TaskData As SchedulerTaskData
        Get
            Return _task_data
        End Get
        Set(value As SchedulerTaskData)
            _task_data = value
        End Set
    End Property

    Public Property ActionData As SchedulerTaskActionData
        Get
            Return _action_data
        End Get
        Set(value As SchedulerTaskActionData)
            _action_data = value
        End Set
    End Property

    Public Overrides Function GetStorageKey() As String
        ' Decimal text of the Uid, so Uid 42 gives "42"; TaskStatus builds its own key from this
        ' one.
        Return String.Format("{0}", _task_uid)
    End Function

    ''' <summary>
    ''' Maps a type byte to a label, with "????" for any value outside the enum.
    ''' </summary>
    Public Shared Function TaskTypeDescription(type As Byte) As String
        Select Case type
            Case SchedulerTaskType.TT_EPG
                Return "Epg"
            Case SchedulerTaskType.TT_KEYWORD
                Return "Keyword"
            Case SchedulerTaskType.TT_TIMER
                Return "Timer"
            Case Else
                Return "????"
        End Select
    End Function

    ''' <summary>
    ''' Unknown states give three question marks, while the type and action labels use four.
    ''' </summary>
    Public Shared Function TaskStateDescription(state As Byte) As String
        Select Case state
            Case SchedulerTaskState.TS_NEW
                Return "New"
            Case SchedulerTaskState.TS_COMPLETED
                Return "Completed"
            Case SchedulerTaskState.TS_FAILED
                Return "Failed"
            Case SchedulerTaskState.TS_MISSING
                Return "Missing"
            Case SchedulerTaskState.TS_PENDING
                Return "Pending"
            Case SchedulerTaskState.TS_RUNNING
                Return "Running"
            Case SchedulerTaskState.TS_SENT
                Return "Sent"
            Case SchedulerTaskState.TS_UNKNOWN
                Return "Unknown"
            Case SchedulerTaskState.TS_WAITING
                Return "Waiting"
            Case Else
                Return "???"
        End Select
    End Function

    Public Shared Function TaskActionDescription(action As Byte) As String
        Select Case action
            Case SchedulerTaskAction.TA_FORGET
                Return "Forget"
            Case SchedulerTaskAction.TA_RECORD
                Return "Record"
            Case SchedulerTaskAction.TA_VIEW
                Return "View"
            Case Else
                Return "????"
        End Select
    End Function
End Class

''' <summary>
''' Abstract base that lets SchedulerTask hold any action payload through one field.
''' </summary>
Public MustInherit Class SchedulerTaskActionData
    Inherits IceType
End Class

''' <summary>
''' Abstract base that lets SchedulerTask hold any type-specific data through one field.
''' </summary>
Public MustInherit Class SchedulerTaskData
    Inherits IceType
End Class

''' <summary>
''' Forget action with no payload; the stream constructor reads nothing.
''' </summary>
Public Class SchedulerTaskForgetActionData
    Inherits SchedulerTaskActionData

    Public Sub New()
    End Sub

    Public Sub New(inStream As Stream)
    End Sub
End Class

''' <summary>
''' Record action whose payload is one length-prefixed local URL string.
''' </summary>
Public Class SchedulerTaskRecordActionData
    Inherits SchedulerTaskActionData

    Private _local_url As String

    Public Sub New()
        _local_url = ""
    End Sub

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Return 4 + SafeLength(_local_url)
    End Function

    Public Overrides Sub Write(outStream As Stream)
        PutString(outStream, _local_url)
    End Sub

    Public Overrides Sub Read(inStream As IO.Stream)
        _local_url = GetString(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        log.Debug("URL({0})", _local_url)
    End Sub

    Public ReadOnly Property localURL As String
        Get
            Return _local_url
        End Get
    End Property
End Class

Public Class SchedulerTasks
    Inherits IceTypeCollection(Of SchedulerTask)

    Public Sub New()
        MyBase.New()
    End Sub

End Class

''' <summary>
''' View action built from a stream through the inherited Read.
''' </summary>
Public Class SchedulerTaskViewActionData
    Inherits SchedulerTaskActionData

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

End Class

''' <summary>
''' Timer task data: 4-byte channel id, start timestamp, duration, then a 1-byte recurrence, in that
''' order in Read, Write and Size.
''' </summary>
Public Class SchedulerTimerTaskData
    Inherits SchedulerTaskData

    Private _channel_id As UInteger
    Private _start_time As IceDateTime
    Private _duration As IceTime
    Private _recurrence As Byte

    ''' <summary>
    ''' Recurrence stays at 0, and start time and duration are fresh objects, so Size and Write work
    ''' without further setup.
    ''' </summary>
    Public Sub New()
        _channel_id = 0
        _start_time = New IceDateTime()
        _duration = New IceTime()
    End Sub

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Dim totalSize As Long = 0

        totalSize += Len(_channel_id)
        totalSize += _start_time.Size()
        totalSize += _duration.Size()
        totalSize += Len(_recurrence)

        Return totalSize
    End Function

    Public Overrides Sub Write(outStream As Stream)
        PutU32(outStream, _channel_id)
        _start_time.Write(outStream)
        _duration.Write(outStream)
        PutU8(outStream, _recurrence)
    End Sub

    ''' <summary>
    ''' Builds new timestamp and duration objects from the stream instead of filling existing ones,
    ''' so the stream constructor works without the default one.
    ''' </summary>
    Public Overrides Sub Read(inStream As Stream)
        _channel_id = GetU32(inStream)
        _start_time = New IceDateTime(inStream)
        _duration = New IceTime(inStream)
        _recurrence = GetU8(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        ' Logs the start time twice, once through ToLocalTime and once as ToDateTime returns it,
        ' and the duration in minutes.
        log.Debug("ChannelID({0}) StartTime({1}) Utc({2}) Duration({3})", _channel_id, _start_time.ToDateTime.ToLocalTime, _start_time.ToDateTime, _duration.TotalMinutes)
    End Sub

    Public Property channelId As UInteger
        Get
            Return _channel_id
        End Get
        Set(value As UInteger)
            _channel_id = value
        End Set
    End Property

    Public Property startTime As IceDateTime
        Get
            Return _start_time
        End Get
        Set(value As IceDateTime)
            _start_time = value
        End Set
    End Property

    Public Property duration As IceTime
        Get
            Return _duration
        End Get
        Set(value As IceTime)
            _duration = value
        End Set
    End Property

    Public Property recurrence As Byte
        Get
            Return _recurrence
        End Get
        Set(value As Byte)
            _recurrence = value
        End Set
    End Property
End Class

' SendFilerStateReply contains one value: uint8 - count
' count indicates the number of jobs in the filer in states other than COMPLETED or FAILED.
Public Class SendFilerStateReply
    Inherits Message
    ''' <summary>
    ''' The count is a single byte on the wire, so values above 255 cannot be sent.
    ''' </summary>
    Private _count As Byte

    Public Sub New()
        ' The stored type is &H2401, a non-error reply for send_filer_state.
        messageType = MT_SEND_FILER_STATE
        _count = 0
    End Sub

    Public Sub New(inStream As Stream)
        ' The default constructor runs first, then Read overwrites the header it set.
        Me.new()
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Return MyBase.Size() + Len(_count)
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)
        ' An error reply stops after the header, leaving _count at 0.
        If (ErrorExists) Then
            Exit Sub
        End If

        _count = GetU8(inStream)
    End Sub

    Public Overrides Sub Write(outStream As Stream)
        MyBase.Write(outStream)
        PutU8(outStream, _count)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        MyBase.Dump(log)
        log.Debug("WaitingJobs({0})", _count)
    End Sub

    Public Overrides Function IsResponseTo(request As Message) As Boolean
        ' Matches any SendFilerStateRequest, without checking a cookie or sequence id.
        Return TryCast(request, SendFilerStateRequest) IsNot Nothing
    End Function

    Public Property Waitingjobs() As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            ' Clamps to one byte: 300 stores 255, while 40 stores 40.
            _count = CType(Math.Min(value, 255), Byte)
        End Set
    End Property

End Class

' ICELINK-384
' The following mechanism will suffice until Message structures are redesigned.
' Any asynchronous updates from GTK Client will be full summaries of the Filer 
' state. Asynchronous update metadata count is fixed at zero. 
' i.e. no event messages are supported.

Public Class SendFilerStateRequest
    Inherits Message
    ''' <summary>
    ''' Count written before the statuses; Add and AddRange keep it equal to the collection size.
    ''' </summary>
    Protected _count As UInt16
    ''' <summary>
    ''' The field initializer runs in both constructors, so Read can append to this collection even
    ''' though the stream constructor skips the default one.
    ''' </summary>
    Protected _statii As New IceTypeCollection(Of JobStatus)
    Protected _metadata_count As UInt16

    Public Sub New()
        ' MT_PING is zero, so this is &H8401, and the setter stores &HA401.
        messageType = MT_REQUEST Or MT_PING Or MT_SEND_FILER_STATE
        _count = 0
        _metadata_count = 0 ' Non-zero metadata count indicates an asynchronous event message.
    End Sub

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Dim totalSize As Long = MyBase.Size()

        totalSize += Len(_count)
        ' Each status reports its own size; the metadata count adds 2 more bytes at the end.
        For Each js As JobStatus In _statii
            totalSize += js.Size()
        Next
        totalSize += Len(_metadata_count)

        Return totalSize
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)

        _count = GetU16(inStream)
        ' Reads exactly _count statuses, so with a count of 0 the loop runs no times; the statuses
        ' are appended to whatever the collection already holds.
        For ii As UInt16 = 1 To _count
            Dim js As New JobStatus(inStream)
            _statii.Add(js)
        Next

        ' Read last, after all statuses, matching the order Write uses.
        _metadata_count = GetU16(inStream)

    End Sub

    Public Overrides Sub Write(outStream As Stream)
        MyBase.Write(outStream)

        PutU16(outStream, _count)
        ' The guard only skips an empty loop; the count itself is always written, so Read knows
        ' how many statuses follow.
        If _count > 0 Then
            For Each js As JobStatus In _statii
                js.Write(outStream)
            Next
        End If

        PutU16(outStream, _metadata_count)

    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        ' Logs the header and each status but neither of the two counts.
        MyBase.Dump(log)

        For Each js As JobStatus In _statii
            js.Dump(log)
        Next

    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    Public Sub Add(jobStatus As JobStatus)
        ' Refuses a 16384th status: the check fires once 16383 are already present.
        If _statii.Count >= 16383 Then
            Throw New ArgumentOutOfRangeException("job bucket full")
        End If

        _statii.Add(jobStatus)
        _count = CType(_statii.Count, UInt16)
    End Sub

    Public Sub AddRange(col As IceTypeCollection(Of JobStatus))
        ' Caps the combined total at 255: with 250 present, adding 10 throws, while adding 5 is
        ' accepted.
        If (_statii.Count + col.Count) > Byte.MaxValue Then
            Throw New ArgumentOutOfRangeException("job bucket would overflow")
        End If

        _statii.AddRange(col)
        _count = CType(_statii.Count, Byte)
    End Sub
End Class


' SendSchedulerStateRequest carries the outbox: uint16 count, each TaskStatus, uint16 metadata
' count, laid out as SendFilerStateRequest does for filer jobs.
Public Class SendSchedulerStateRequest
    Inherits Message
    ''' <summary>
    ''' Count of statuses written before them; it is kept in step by Read and AddRange.
    ''' </summary>
    Protected _count As UInt16
    Protected _statii As New IceTypeCollection(Of TaskStatus)
    Protected _metadata_count As UInt16

    Public Sub New()
        ' Stored as &HA301 after the setter adds the format bit.
        messageType = MT_REQUEST Or MT_SEND_SCHEDULER_STATE
        _count = 0
        _metadata_count = 0
    End Sub

    Public Sub New(inStream As Stream)
        ' Skips the default constructor; _statii still exists through its initializer, and Read
        ' sets the header and both counts.
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Dim totalSize As Long = MyBase.Size() + Len(_count)
        For Each ts As TaskStatus In _statii
            totalSize += ts.Size()
        Next
        Return totalSize + Len(_metadata_count)
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)
        _count = GetU16(inStream)
        ' Reads _count TaskStatus entries, each a message string followed by a full task.
        For ii As UInt16 = 1 To _count
            _statii.Add(New TaskStatus(inStream))
        Next
        _metadata_count = GetU16(inStream)
    End Sub

    ''' <summary>
    ''' Writes _count as held, then every status in _statii; _count changes only in Read and
    ''' AddRange, and adding through those keeps the written count equal to the number of statuses
    ''' that follow.
    ''' </summary>
    Public Overrides Sub Write(outStream As Stream)
        MyBase.Write(outStream)
        PutU16(outStream, _count)
        For Each ts As TaskStatus In _statii
            ts.Write(outStream)
        Next
        PutU16(outStream, _metadata_count)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        MyBase.Dump(log)
        For Each ts As TaskStatus In _statii
            ts.Dump(log)
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection held in the field itself, not a copy.
    ''' </summary>
    Public ReadOnly Property Statii As IceTypeCollection(Of TaskStatus)
        Get
            Return _statii
        End Get
    End Property

    ''' <summary>
    ''' No limit is checked here; the total is converted to UInt16 after the add.
    ''' </summary>
    Public Sub AddRange(col As IceTypeCollection(Of TaskStatus))
        _statii.AddRange(col)
        _count = CType(_statii.Count, UInt16)
    End Sub
End Class

''' <summary>
''' Status message paired with a scheduler task; on the wire the message string comes first, then
''' the task.
''' </summary>
Public Class TaskStatus
    Inherits IceType

    Protected _message As String
    Protected _task As SchedulerTask

    ''' <summary>
    ''' Leaves the task and the message unset; Size, Write, Dump and GetStorageKey all need a task.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(task As SchedulerTask, message As String)
        _task = task
        _message = message
    End Sub

    Public Sub New(inStream As Stream)
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        ' A 4-byte prefix plus the message length plus the task's size.
        Return 4 + SafeLength(_message) + _task.Size()
    End Function

    Public Overrides Sub Write(outStream As Stream)
        PutString(outStream, _message)
        _task.Write(outStream)
    End Sub

    Public Overrides Sub Read(inStream As Stream)
        _message = GetString(inStream)
        _task = New SchedulerTask(inStream)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        ' Logs the task before its status message.
        _task.Dump(log)
        log.Debug("TaskStatus({0})", _message)
    End Sub

    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
        End Set
    End Property

    Public ReadOnly Property Task As SchedulerTask
        Get
            Return _task
        End Get
    End Property

    Public Overrides Function GetStorageKey() As String
        ' Prefixes "t" to the task's key, so task Uid 42 gives "t42", which keeps these keys apart
        ' from plain task keys.
        Return String.Format("t{0}", _task.GetStorageKey)
    End Function
End Class

' SendSchedulerStateReply contains one value: uint8 - count
' count indicates the number of tasks waiting in the scheduler inbox queue ready to be scheduled.

Public Class SendSchedulerStateReply
    Inherits Message
    ''' <summary>
    ''' One-byte count of tasks waiting to be scheduled.
    ''' </summary>
    Private _count As Byte

    Public Sub New()
        ' The stored type is &H2301, a non-error reply for send_scheduler_state.
        messageType = MT_SEND_SCHEDULER_STATE
        _count = 0
    End Sub

    Public Sub New(inStream As Stream)
        ' Unlike SendFilerStateReply, this skips the default constructor; Read sets the header,
        ' and _count stays 0 on an error reply.
        Read(inStream)
    End Sub

    Public Overrides Function Size() As Long
        Return MyBase.Size() + Len(_count)
    End Function

    Public Overrides Sub Read(inStream As Stream)
        MyBase.Read(inStream)
        If (ErrorExists) Then
            Exit Sub
        End If

        _count = GetU8(inStream)
    End Sub

    Public Overrides Sub Write(outStream As Stream)
        MyBase.Write(outStream)
        PutU8(outStream, _count)
    End Sub

    Public Overrides Sub Dump(log As Logging.Logger)
        MyBase.Dump(log)
        log.Debug("WaitingTasks({0})", _count)
    End Sub

    Public Overrides Function IsResponseTo(request As Message) As Boolean
        ' Matches any SendSchedulerStateRequest.
        Return TryCast(request, SendSchedulerStateRequest) IsNot Nothing
    End Function

    Public Property WaitingTasks() As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            ' Clamps the same way Waitingjobs does: 1000 stores 255.
            _count = CType(Math.Min(value, 255), Byte)
        End Set
    End Property

End Class
