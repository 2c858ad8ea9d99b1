' Stand-in for Windows Media Center's schedule events (Microsoft.MediaCenter.TV.Scheduling). Each
' booking in the stand-in store (see Pvr.vb) is a schedule event under its request's id. As the
' real service does, state changes reach every open EventSchedule on a background thread, after
' the call that made them has returned.
Imports Microsoft.MediaCenter.Pvr
Imports Microsoft.MediaCenter.Store

Namespace Microsoft.MediaCenter.TV.Scheduling

    <Flags>
    Public Enum ScheduleEventStates
        None = 0
        WaitingForParentSeriesResolution = 1
        Scheduled = 2
        Waiting = 4
        SuccessfullyStarted = 8
        Completed = 16
        Canceled = 32
        HadRecordingError = 64
        WillAirAtAlternateTime = 128
        BadRecordingConflict = 256
    End Enum

    Public Class ScheduleEventChange
        Public ReadOnly Property ScheduleEventId As String
        Public ReadOnly Property NewState As ScheduleEventStates

        Friend Sub New(ByVal id As String, ByVal state As ScheduleEventStates)
            ScheduleEventId = id
            NewState = state
        End Sub
    End Class

    Public Class ScheduleEventChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Changes As New List(Of ScheduleEventChange)
    End Class

    Public Class ScheduleEvent
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public Shadows ReadOnly Property Id As String
            Get
                Return GetUIdValue()
            End Get
        End Property

        Public ReadOnly Property State As ScheduleEventStates
            Get
                Return Choice("state", ScheduleEventStates.None)
            End Get
        End Property

        Public ReadOnly Property StartTime As Date
            Get
                Return Time("start")
            End Get
        End Property

        Public Function GetScheduleRequest() As ScheduleRequest
            Return New ScheduleRequest(Store, E)
        End Function

        Public Function GetExtendedProperty(ByVal name As String) As Object
            Return Text(name)
        End Function

        ''' <summary>
        ''' Removes the booking from the store and reports the event as canceled.
        ''' </summary>
        Public Sub Cancel()
            Dim uid As String = Id
            Store.Remove(E)
            Store.Save()
            EventSchedule.Notify(uid, ScheduleEventStates.Canceled)
        End Sub
    End Class

    Public Class EventSchedule
        Implements IDisposable

        Private Const NOTIFY_DELAY As Integer = 1000
        Private Shared ReadOnly _open As New List(Of EventSchedule)

        Public Event ScheduleEventStateChanged As EventHandler(Of ScheduleEventChangedEventArgs)

        Public Sub New()
            SyncLock _open
                _open.Add(Me)
            End SyncLock
        End Sub

        Public Function GetScheduleEventWithId(ByVal id As String) As ScheduleEvent
            Dim store As ObjectStore = ObjectStore.DefaultSingleton
            Dim booking As XElement = store.All("Booking").FirstOrDefault(Function(b) b.@uid = id)
            Return If(booking Is Nothing, Nothing, New ScheduleEvent(store, booking))
        End Function

        ''' <summary>
        ''' Events starting in the span whose state has any of the given state bits.
        ''' </summary>
        Public Function GetScheduleEvents(ByVal startTime As Date, ByVal endTime As Date, ByVal states As ScheduleEventStates) As ScheduleEvent()
            Dim store As ObjectStore = ObjectStore.DefaultSingleton
            Return store.All("Booking").Select(Function(b) New ScheduleEvent(store, b)).
                Where(Function(s) (s.State And states) <> 0 AndAlso s.StartTime >= startTime AndAlso s.StartTime <= endTime).ToArray()
        End Function

        Friend Shared Sub Notify(ByVal id As String, ByVal state As ScheduleEventStates)
            Dim worker As New Thread(
                Sub()
                    Thread.Sleep(NOTIFY_DELAY)
                    Dim args As New ScheduleEventChangedEventArgs()
                    args.Changes.Add(New ScheduleEventChange(id, state))
                    Dim listeners As EventSchedule()
                    SyncLock _open
                        listeners = _open.ToArray()
                    End SyncLock
                    For Each listener As EventSchedule In listeners
                        listener.Raise(args)
                    Next
                End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Raise(ByVal args As ScheduleEventChangedEventArgs)
            RaiseEvent ScheduleEventStateChanged(Me, args)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _open
                _open.Remove(Me)
            End SyncLock
        End Sub
    End Class

End Namespace
