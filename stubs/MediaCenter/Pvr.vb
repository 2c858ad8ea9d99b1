' Stand-in for Windows Media Center's recorder types (Microsoft.MediaCenter.Pvr). A booking is one
' Booking element of the stand-in store (see Store.vb); the request, the requested programme, its
' assignment and its schedule event (Scheduling.vb) are views over that element, so their ids match.
Imports Microsoft.MediaCenter.Guide
Imports Microsoft.MediaCenter.Store
Imports Microsoft.MediaCenter.TV.Scheduling

Namespace Microsoft.MediaCenter.Pvr

    Public Enum KeepLength
        NotSet
        LatestEpisodes
        OneWeek
        UntilEligible
        UntilUserDeletes
        UntilUserWatched
    End Enum

    Public Enum ScheduleConflictSource
        UserOneTime
    End Enum

    Public Enum AssignmentState
        ToBeRecorded
    End Enum

    Public Class ScheduleRequest
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        ''' <summary>
        ''' The source name the booking was made under.
        ''' </summary>
        Public ReadOnly Property OriginatorId As String
            Get
                Return Text("originator")
            End Get
        End Property
    End Class

    Public Class OneTimeRequest
        Inherits ScheduleRequest

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public Property AnyChannel As Boolean
            Get
                Return Flag("anyChannel")
            End Get
            Set(ByVal value As Boolean)
                SetValue("anyChannel", value)
            End Set
        End Property

        Public Property AnyLanguage As Boolean
            Get
                Return Flag("anyLanguage")
            End Get
            Set(ByVal value As Boolean)
                SetValue("anyLanguage", value)
            End Set
        End Property

        Public Property Quality As Integer
            Get
                Return Int("quality")
            End Get
            Set(ByVal value As Integer)
                SetValue("quality", value)
            End Set
        End Property

        Public Property KeepLength As KeepLength
            Get
                Return Choice("keep", KeepLength.NotSet)
            End Get
            Set(ByVal value As KeepLength)
                SetValue("keep", value.ToString())
            End Set
        End Property

        Public Property PrePaddingRequired As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Int("preRequired"))
            End Get
            Set(ByVal value As TimeSpan)
                SetValue("preRequired", CInt(value.TotalSeconds))
            End Set
        End Property

        Public Property PostPaddingRequired As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Int("postRequired"))
            End Get
            Set(ByVal value As TimeSpan)
                SetValue("postRequired", CInt(value.TotalSeconds))
            End Set
        End Property

        Public Property PrePaddingRequested As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Int("preRequested"))
            End Get
            Set(ByVal value As TimeSpan)
                SetValue("preRequested", CInt(value.TotalSeconds))
            End Set
        End Property

        Public Property PostPaddingRequested As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Int("postRequested"))
            End Get
            Set(ByVal value As TimeSpan)
                SetValue("postRequested", CInt(value.TotalSeconds))
            End Set
        End Property

        Public Property SourceName As String
            Get
                Return Text("originator")
            End Get
            Set(ByVal value As String)
                SetValue("originator", value)
            End Set
        End Property

        Public ReadOnly Property RequestedProgram As RequestedProgram
            Get
                Return New RequestedProgram(Store, E)
            End Get
        End Property

        ''' <summary>
        ''' Applies the settings, books the request in the store and has the event schedule report
        ''' it as scheduled.
        ''' </summary>
        Public Sub UpdateAndSchedule(ByVal change As UpdateDelegate, ByVal scheduler As Scheduler)
            change()
            SetValue("state", ScheduleEventStates.Scheduled.ToString())
            SetValue("assignment", AssignmentState.ToBeRecorded.ToString())
            If E.Parent Is Nothing Then Store.Add(E)
            Store.Save()
            EventSchedule.Notify(GetUIdValue(), ScheduleEventStates.Scheduled)
        End Sub
    End Class

    Public Class RequestedProgram
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Assignment As Assignment
            Get
                Return New Assignment(Store, E)
            End Get
        End Property

        ''' <summary>
        ''' The other bookings overlapping this one in time, when there are more of them than
        ''' the store's tuners can record at once; otherwise none.
        ''' </summary>
        Public ReadOnly Property ConflictingRequestedPrograms As List(Of RequestedProgram)
            Get
                Dim others As List(Of RequestedProgram) = New RequestedPrograms(Store).
                    Where(Function(r) r.E.@id <> E.@id AndAlso r.Time("start") < Time("end") AndAlso Time("start") < r.Time("end")).ToList()
                Return If(others.Count < CInt(Store.Root.@tuners), New List(Of RequestedProgram), others)
            End Get
        End Property
    End Class

    Public Class RequestedPrograms
        Inherits List(Of RequestedProgram)
        Implements IDisposable

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.All("Booking").Select(Function(b) New RequestedProgram(store, b)))
        End Sub

        Public Function WithUId(ByVal uid As String) As RequestedProgram
            Return Me.FirstOrDefault(Function(r) r.GetUIdValue() = uid)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Assignment
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property RequestedProgram As RequestedProgram
            Get
                Return New RequestedProgram(Store, E)
            End Get
        End Property

        Public ReadOnly Property ScheduleEntry As ScheduleEntry
            Get
                Return Related(Of ScheduleEntry)("entry")
            End Get
        End Property

        Public Property State As AssignmentState
            Get
                Return Choice("assignment", AssignmentState.ToBeRecorded)
            End Get
            Set(ByVal value As AssignmentState)
                SetValue("assignment", value.ToString())
            End Set
        End Property

        Friend ReadOnly Property Key As ScheduleEntryChannelKey
            Get
                Return New ScheduleEntryChannelKey(CLng(If(Text("entry"), "0")), CLng(If(Text("channel"), "0")))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Orders bookings by schedule entry, then channel.
    ''' </summary>
    Public Class ScheduleEntryChannelKey
        Implements IComparable(Of ScheduleEntryChannelKey)

        Private ReadOnly _entry As Long
        Private ReadOnly _channel As Long

        Public Sub New(ByVal entry As ScheduleEntry)
            Me.New(entry.Id, If(entry.Channel Is Nothing, 0, entry.Channel.Id))
        End Sub

        Friend Sub New(ByVal entry As Long, ByVal channel As Long)
            _entry = entry
            _channel = channel
        End Sub

        Public Function CompareTo(ByVal other As ScheduleEntryChannelKey) As Integer Implements IComparable(Of ScheduleEntryChannelKey).CompareTo
            Return If(_entry <> other._entry, _entry.CompareTo(other._entry), _channel.CompareTo(other._channel))
        End Function
    End Class

    Public Class Assignments
        Inherits List(Of Assignment)
        Implements IDisposable

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.All("Booking").Select(Function(b) New Assignment(store, b)))
        End Sub

        Private Sub New(ByVal items As IEnumerable(Of Assignment))
            AddRange(items)
        End Sub

        Public Function WhereKeyIsInRange(ByVal low As ScheduleEntryChannelKey, ByVal high As ScheduleEntryChannelKey) As Assignments
            Return New Assignments(Me.Where(Function(a) a.Key.CompareTo(low) >= 0 AndAlso a.Key.CompareTo(high) <= 0))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Scheduler
        Implements IDisposable

        Private ReadOnly _store As ObjectStore

        Public Sub New(ByVal store As ObjectStore, ByVal source As ScheduleConflictSource)
            _store = store
        End Sub

        ''' <summary>
        ''' A request to record the entry on the channel; it is booked by UpdateAndSchedule.
        ''' </summary>
        Public Function CreateOneTimeRequest(ByVal entry As ScheduleEntry, ByVal channel As Channel) As OneTimeRequest
            Dim request As New OneTimeRequest(_store, _store.Create("Booking"))
            request.GetUIdValue(True)
            request.SetValue("state", ScheduleEventStates.None.ToString())
            request.SetValue("entry", entry.Id)
            request.SetValue("channel", channel.Id)
            request.SetValue("ChannelID", channel.Number)
            request.SetValue("start", entry.StartTime)
            request.SetValue("end", entry.EndTime)
            Return request
        End Function

        ''' <summary>
        ''' Reports as scheduled every booking waiting to be recorded that is not yet scheduled.
        ''' </summary>
        Public Shared Sub NeedToSchedule()
            Dim store As ObjectStore = ObjectStore.DefaultSingleton
            For Each b As XElement In store.All("Booking").Where(Function(x) x.@assignment = AssignmentState.ToBeRecorded.ToString() AndAlso x.@state <> ScheduleEventStates.Scheduled.ToString())
                b.@state = ScheduleEventStates.Scheduled.ToString()
                store.Save()
                EventSchedule.Notify(b.@uid, ScheduleEventStates.Scheduled)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Diagnostics
        ''' <summary>
        ''' Writes the failure to the trace; True asks the caller to rethrow, as for running out
        ''' of memory.
        ''' </summary>
        Public Shared Function Fail(ByVal ex As Exception) As Boolean
            Trace.WriteLine(ex.ToString())
            Return TypeOf ex Is OutOfMemoryException
        End Function
    End Class

End Namespace
