''' <summary>
''' Keeps one process-wide instance of each cache store. Each instance is created when the class is
''' first used and exposed through a read-only shared property, so every caller reaches the same
''' objects and none can be swapped out. Nothing in this class takes Lock. Callers choose whether to
''' synchronise on it around work on these stores.
''' </summary>
Public Class IceCache
    'lock access for threading
    Public Shared ReadOnly Property Lock() As Object
        Get
            Return _lock
        End Get
    End Property
    ''' <summary>
    ''' This is a single shared object, so every caller that locks on it serialises against every
    ''' other, whichever store it touches.
    ''' </summary>
    Private Shared _lock As Object = New Object()

    ''storage interfaces
    Public Shared ReadOnly Property Devices() As Devices
        Get
            Return _devices
        End Get
    End Property

    Public Shared ReadOnly Property Channels() As Channels
        Get
            Return _channels
        End Get
    End Property

    Public Shared ReadOnly Property SchedulerInbox() As SchedulerInbox
        Get
            Return _scheduler_inbox
        End Get
    End Property

    Public Shared ReadOnly Property SchedulerQueue() As SchedulerQueue
        Get
            Return _scheduler_queue
        End Get
    End Property

    Public Shared ReadOnly Property SchedulerOutbox() As SchedulerOutbox
        Get
            Return _scheduler_outbox
        End Get
    End Property

    Public Shared ReadOnly Property SchedulerExceptions() As SchedulerExceptions
        Get
            Return _scheduler_exceptions
        End Get
    End Property

    Public Shared ReadOnly Property ScheduledRequests() As ScheduledRequests
        Get
            Return _scheduled_requests
        End Get
    End Property

    'local cache storage
    Private Shared _devices As Devices = New Devices()
    Private Shared _channels As Channels = New Channels()
    Private Shared _scheduler_inbox As SchedulerInbox = New SchedulerInbox()
    Private Shared _scheduler_queue As SchedulerQueue = New SchedulerQueue()
    Private Shared _scheduler_outbox As SchedulerOutbox = New SchedulerOutbox()
    Private Shared _scheduled_requests As ScheduledRequests = New ScheduledRequests()
    Private Shared _scheduler_exceptions As SchedulerExceptions = New SchedulerExceptions()
End Class
