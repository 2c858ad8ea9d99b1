''' <summary>
''' Declares client status codes and an event-argument class that pairs one code with an optional
''' untyped payload, plus a delegate signature for handlers that take those arguments.
''' </summary>
Public Module ClientEvents

    Public Enum ClientEvent
        ''' <summary>
        ''' Members are numbered from 0 in declaration order, so UserAuthorised is 1 and SyncPaused
        ''' is 40; inserting or reordering members changes these numbers.
        ''' </summary>
        UserAuthorising = 0
        UserAuthorised
        UserUnauthorised
        LoadingChannelsStarted
        LoadingChannelsCompleted
        LoadingChannelsFailed
        LoadingDevicesStarted
        LoadingDevicesCompleted
        LoadingDevicesFailed
        PingStarted
        PingCompleted
        PingFailed
        LoadingEpgStarted
        LoadingEpgCompleted
        LoadingEpgFailed
        LoadingEpgDownloadFailed
        LoadingEpgNotRequired
        GettingTasksStarted
        GettingTasksCompleted
        GettingTasksFailed
        SendingTasksStarted
        SendingTasksCompleted
        SendingTasksFailed
        CheckingUpdatesStarted
        CheckingUpdatesCompleted
        CheckingUpdatesFailed
        MediaCenterConfigured
        MediaCenterUnconfigured
        ReceivedSpecialInstructions
        SafeModeEnabled
        SafeModeDisabled
        NoDeviceSelected
        SoftwareUpdateAvailable
        ProxyAuthRequired
        SendingReportStarted
        SendingReportFailed
        SendingReportCompleted
        SyncStarted
        SyncCompleted
        SyncFailed
        SyncPaused
    End Enum

    ''' <summary>
    ''' Follows the usual sender-plus-EventArgs pattern, with the argument typed as ClientEventArgs.
    ''' </summary>
    Public Delegate Sub ClientEventHandler(sender As Object, e As ClientEventArgs)

    Public Class ClientEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Protected so derived argument classes can assign them; callers only read them through
        ''' the properties.
        ''' </summary>
        Protected _event_id As ClientEvent
        Protected _data As Object

        ''' <summary>
        ''' Leaves EventId at its default of 0, which is UserAuthorising, and Data as Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(eventId As ClientEvent, Optional data As Object = Nothing)
            _event_id = eventId
            _data = data
        End Sub

        Public ReadOnly Property EventId() As ClientEvent
            Get
                Return _event_id
            End Get
        End Property

        ''' <summary>
        ''' Untyped, so handlers cast it to the type that goes with the EventId.
        ''' </summary>
        Public ReadOnly Property Data() As Object
            Get
                Return _data
            End Get
        End Property

    End Class

End Module
