Imports QuareTor.IceLink

''' <summary>
''' What the client asks of a Media Center version; each version's assembly supplies a subclass,
''' which tells the client of each task's progress through these events.
''' </summary>
Public MustInherit Class MediaCenter

    Public Enum EpgLoadStatus
        LoadSuccess
        LoadDownloadFailed
        LoadNotRequired
    End Enum

    Public Event OnTaskScheduled(ByVal task As SchedulerTask)
    Public Event OnTaskRecording(ByVal task As SchedulerTask)
    Public Event OnTaskCancelled(ByVal task As SchedulerTask)
    Public Event OnTaskCompleted(ByVal task As SchedulerTask)
    Public Event OnTaskDeferred(ByVal task As SchedulerTask)
    Public Event OnTaskFailed(ByVal task As SchedulerTask, ByVal message As String)
    Public Event OnTaskNotCancelled(ByVal task As SchedulerTask, ByVal message As String)

    Public MustOverride Function IsConfigured() As Boolean
    Public MustOverride Function IsReindexing() As Boolean
    Public MustOverride Sub Update()
    Public MustOverride Function LoadEpg() As EpgLoadStatus
    Public MustOverride Sub ScheduleRecording(ByVal task As SchedulerTask)
    Public MustOverride Sub CancelRecording(ByVal task As SchedulerTask)

    Protected Sub RaiseTaskScheduled(ByVal task As SchedulerTask)
        RaiseEvent OnTaskScheduled(task)
    End Sub

    Protected Sub RaiseTaskRecording(ByVal task As SchedulerTask)
        RaiseEvent OnTaskRecording(task)
    End Sub

    Protected Sub RaiseTaskCancelled(ByVal task As SchedulerTask)
        RaiseEvent OnTaskCancelled(task)
    End Sub

    Protected Sub RaiseTaskCompleted(ByVal task As SchedulerTask)
        RaiseEvent OnTaskCompleted(task)
    End Sub

    Protected Sub RaiseTaskDeferred(ByVal task As SchedulerTask)
        RaiseEvent OnTaskDeferred(task)
    End Sub

    Protected Sub RaiseTaskFailed(ByVal task As SchedulerTask, ByVal message As String)
        RaiseEvent OnTaskFailed(task, message)
    End Sub

    Protected Sub RaiseTaskNotCancelled(ByVal task As SchedulerTask, ByVal message As String)
        RaiseEvent OnTaskNotCancelled(task, message)
    End Sub

End Class
