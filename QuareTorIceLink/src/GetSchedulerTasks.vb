''' <summary>
''' Encodes the scheduler-task listing exchange. The request carries an 8-byte big-endian
''' LastTaskUID after the base message. The reply carries a one-byte count followed by that many
''' SchedulerTask records. Both classes override Size, Read and Write and call the base versions
''' first, so the message header always comes before their own fields. The request's type adds
''' MT_REQUEST to MT_GET_SCHEDULER_TASKS, and the reply's IsResponseTo accepts any
''' GetSchedulerTasksRequest. The reply skips its body when the base reports an error after reading
''' the header.
''' </summary>
Public Class GetSchedulerTasksReply
    Inherits Message

    Public Sub New()
        messageType = MT_GET_SCHEDULER_TASKS
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        Read(inStream)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _tasks.Count
        End Get
    End Property

    Public Overrides Function Size() As Long
        ' The extra 1 is the count byte that Write puts before the task records.
        Dim s As Long = MyBase.Size + 1

        For Each entry As SchedulerTask In _tasks
            s += entry.Size()
        Next

        Return s
    End Function

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        MyBase.Read(inStream)

        ' When an error is flagged, the body is not read and the task list stays as it was.
        If Me.ErrorExists Then
            Exit Sub
        End If

        'read number of SchedulerTask records
        Dim num As Byte = IceType.GetU8(inStream)

        Do Until num < 1
            'read SchedulerTask
            Dim tsk As New SchedulerTask(inStream)
            ' AddReplace removes an equal task that is already held, so the list can end up
            ' shorter than the count that was read.
            _tasks.AddReplace(tsk)
            num -= 1
        Loop
    End Sub

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        MyBase.Write(outStream)

        ' The count travels as a single byte, and Read gets it back with GetU8.
        IceType.PutU8(outStream, CType(_tasks.Count(), Byte))
        For Each tsk As SchedulerTask In _tasks
            tsk.Write(outStream)
        Next
    End Sub

    Public Overrides Sub Dump(ByVal log As QuareTor.Logging.Logger)
        MyBase.Dump(log)

        For i As Integer = 0 To _tasks.Count() - 1
            log.Debug("----[scheduler task {0}/{1}]-------------------------------", i + 1, _tasks.Count())
            Dim tsk As SchedulerTask = _tasks(i)
            tsk.Dump(log)
        Next
    End Sub

    Public Overrides Function IsResponseTo(ByVal request As Message) As Boolean
        Return (TypeOf request Is GetSchedulerTasksRequest)
    End Function

    'accessor for _tasks
    Public ReadOnly Property SchedulerTasks() As IceTypeCollection(Of SchedulerTask)
        Get
            Return _tasks
        End Get
    End Property

    Private _tasks As IceTypeCollection(Of SchedulerTask) = New IceTypeCollection(Of SchedulerTask)()
End Class

Public Class GetSchedulerTasksRequest
    Inherits Message

    Public Sub New()
        MyBase.New()
        messageType = MT_REQUEST Or MT_GET_SCHEDULER_TASKS
    End Sub

    Public Sub New(ByVal inStream As IO.Stream)
        MyBase.New(inStream)
        _last_task = IceType.GetU64(inStream)
    End Sub

    Public Overrides Function Size() As Long
        ' Len of a UInt64 is 8, the number of bytes PutU64 writes.
        Return MyBase.Size() + Len(_last_task)
    End Function

    Public Overrides Sub Read(ByVal inStream As System.IO.Stream)
        MyBase.Read(inStream)
        _last_task = IceType.GetU64(inStream)
    End Sub

    Public Overrides Sub Write(ByVal outStream As System.IO.Stream)
        MyBase.Write(outStream)
        IceType.PutU64(outStream, _last_task)
    End Sub

    Public Property LastTaskUID() As UInt64
        Get
            Return _last_task
        End Get
        Set(ByVal value As UInt64)
            _last_task = value
        End Set
    End Property

    Private _last_task As UInt64 = 0
End Class
