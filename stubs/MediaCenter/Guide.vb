' Stand-in for Windows Media Center's guide types (Microsoft.MediaCenter.Guide): services,
' programmes, schedule entries, channels, lineups, DVB tuning, scan configurations and device
' groups, each a view over the stand-in store's XML file (see Store.vb). Only what QuareTor's
' Windows 7 part calls is here.
Imports Microsoft.MediaCenter.Store

Namespace Microsoft.MediaCenter.Guide

    Public Enum ChannelType
        Normal
        Scanned
        Inband
        Merged
        UserHidden
        UnavailableFromProvider
    End Enum

    Public Enum ChannelVisibility
        Available
    End Enum

    Public Enum UserBlockedState
        Enabled
        Blocked
        DisabledByDefault
    End Enum

    <Flags>
    Public Enum InbandLoaderOptions
        None = 0
        Schedule = 1
        NowNext = 2
    End Enum

    Public Class Provider
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Affiliate
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' A service's logo: its logo attribute, from the service's provider.
    ''' </summary>
    Public Class GuideImage
        Private ReadOnly _service As Service

        Friend Sub New(ByVal service As Service)
            _service = service
        End Sub

        Public ReadOnly Property Provider As Provider
            Get
                Return _service.Provider
            End Get
        End Property

        Public ReadOnly Property AbsoluteUri As String
            Get
                Return _service.Text("logo")
            End Get
        End Property

        Public Property ImageUrl As String
            Get
                Return _service.Text("logo")
            End Get
            Set(ByVal value As String)
                _service.SetValue("logo", value)
            End Set
        End Property
    End Class

    Public Class Service
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Text("name")
            End Get
        End Property

        Public ReadOnly Property CallSign As String
            Get
                Return Text("callSign")
            End Get
        End Property

        Public ReadOnly Property Affiliate As Affiliate
            Get
                Return If(String.IsNullOrEmpty(Text("affiliate")), Nothing, New Affiliate(Text("affiliate")))
            End Get
        End Property

        Public ReadOnly Property Provider As Provider
            Get
                Return If(String.IsNullOrEmpty(Text("provider")), Nothing, New Provider(Text("provider")))
            End Get
        End Property

        Public ReadOnly Property LogoImage As GuideImage
            Get
                Return If(Text("logo") Is Nothing, Nothing, New GuideImage(Me))
            End Get
        End Property

        Public ReadOnly Property ScheduleEntries As ScheduleEntry()
            Get
                Return Store.AllOf(Of ScheduleEntry)("ScheduleEntry").Where(Function(x) x.Text("service") = E.@id).OrderBy(Function(x) x.StartTime).ToArray()
            End Get
        End Property

        Public Function GetScheduleEntryAt(ByVal time As Date) As ScheduleEntry
            Return ScheduleEntries.FirstOrDefault(Function(x) x.StartTime <= time AndAlso time < x.EndTime)
        End Function

        Public Function GetScheduleEntriesBetween(ByVal startTime As Date, ByVal endTime As Date) As ScheduleEntry()
            Return ScheduleEntries.Where(Function(x) x.StartTime < endTime AndAlso x.EndTime > startTime).ToArray()
        End Function

        Public Function GetScheduleEntryAfter(ByVal time As Date) As ScheduleEntry
            Return ScheduleEntries.FirstOrDefault(Function(x) x.StartTime >= time)
        End Function

        Public Function GetScheduleEntryBefore(ByVal time As Date) As ScheduleEntry
            Return ScheduleEntries.LastOrDefault(Function(x) x.EndTime <= time)
        End Function

        Public Function GetNearestScheduleEntry(ByVal time As Date) As ScheduleEntry
            Return If(GetScheduleEntryAt(time), ScheduleEntries.OrderBy(Function(x) Math.Abs((x.StartTime - time).TotalSeconds)).FirstOrDefault())
        End Function
    End Class

    Public Class Program
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Title As String
            Get
                Return Text("title")
            End Get
        End Property

        Public ReadOnly Property EpisodeTitle As String
            Get
                Return Text("episodeTitle")
            End Get
        End Property

        ''' <summary>
        ''' This programme's entries in the span on services that the lineup's channels carry.
        ''' </summary>
        Public Function GetScheduleEntriesBetween(ByVal startTime As Date, ByVal endTime As Date, ByVal lineup As Lineup) As ScheduleEntry()
            Dim services As New HashSet(Of String)(lineup.UncachedChannels.Select(Function(c) c.Text("service")))
            Return Store.AllOf(Of ScheduleEntry)("ScheduleEntry").Where(Function(x) x.Text("program") = E.@id AndAlso services.Contains(x.Text("service")) AndAlso x.StartTime < endTime AndAlso x.EndTime > startTime).ToArray()
        End Function
    End Class

    Public Class ScheduleEntry
        Inherits StoredObject

        ''' <summary>
        ''' The channel a caller looked this entry up on; not stored.
        ''' </summary>
        Public Channel As Channel

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Service As Service
            Get
                Return Related(Of Service)("service")
            End Get
        End Property

        Public ReadOnly Property Program As Program
            Get
                Return Related(Of Program)("program")
            End Get
        End Property

        Public ReadOnly Property ProgramContent As Program
            Get
                Return Program
            End Get
        End Property

        Public Property StartTime As Date
            Get
                Return Time("start")
            End Get
            Set(ByVal value As Date)
                SetValue("start", value)
            End Set
        End Property

        Public Property EndTime As Date
            Get
                Return Time("end")
            End Get
            Set(ByVal value As Date)
                SetValue("end", value)
            End Set
        End Property

        Public ReadOnly Property Duration As TimeSpan
            Get
                Return EndTime - StartTime
            End Get
        End Property

        ''' <summary>
        ''' True for entries from loaded guide data, False for those picked up over the air.
        ''' </summary>
        Public ReadOnly Property IsOnlyWmis As Boolean
            Get
                Return Not Flag("inband")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Compares programmes by title, and by episode title as well when MatchTitleEpisode is set.
    ''' </summary>
    Public Class ProgramMatcher
        Public Property MatchTitleEpisode As Boolean

        Public Function CheckIfProgramsMatch(ByVal candidate As ScheduleEntry, ByVal entry As ScheduleEntry, ByVal neighbour As ScheduleEntry) As Boolean
            If candidate?.Program Is Nothing OrElse entry?.Program Is Nothing Then Return False
            If candidate.Program.Title <> entry.Program.Title Then Return False
            Return Not MatchTitleEpisode OrElse candidate.Program.EpisodeTitle = entry.Program.EpisodeTitle
        End Function
    End Class

    Public Class TuningInfo
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub
    End Class

    Public Class DvbTuningInfo
        Inherits TuningInfo

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Lcn As Integer
            Get
                Return Int("lcn", -1)
            End Get
        End Property

        Public ReadOnly Property Onid As Integer
            Get
                Return Int("onid")
            End Get
        End Property

        Public ReadOnly Property Nid As Integer
            Get
                Return Int("nid")
            End Get
        End Property

        Public ReadOnly Property Tsid As Integer
            Get
                Return Int("tsid")
            End Get
        End Property

        Public ReadOnly Property Sid As Integer
            Get
                Return Int("sid")
            End Get
        End Property

        Public ReadOnly Property Frequency As Integer
            Get
                Return Int("freq")
            End Get
        End Property

        Public ReadOnly Property SignalQuality As Integer
            Get
                Return Int("quality")
            End Get
        End Property
    End Class

    Public Class TuningInfos
        Inherits List(Of TuningInfo)

        Public ReadOnly Property Empty As Boolean
            Get
                Return Count = 0
            End Get
        End Property
    End Class

    Public Class ChannelNumber
        Public ReadOnly Property Number As Integer

        Friend Sub New(ByVal number As Integer)
            Me.Number = number
        End Sub
    End Class

    Public Class Channel
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return Int("number")
            End Get
        End Property

        Public ReadOnly Property SubNumber As Integer
            Get
                Return Int("subNumber")
            End Get
        End Property

        Public ReadOnly Property ChannelNumber As ChannelNumber
            Get
                Return New ChannelNumber(Number)
            End Get
        End Property

        Public ReadOnly Property CallSign As String
            Get
                Return If(Text("callSign"), Service?.CallSign)
            End Get
        End Property

        Public ReadOnly Property Service As Service
            Get
                Return Related(Of Service)("service")
            End Get
        End Property

        Public ReadOnly Property Lineup As Lineup
            Get
                Return Related(Of Lineup)("lineup")
            End Get
        End Property

        Public Property ChannelType As ChannelType
            Get
                Return Choice("type", ChannelType.Normal)
            End Get
            Set(ByVal value As ChannelType)
                SetValue("type", value.ToString())
            End Set
        End Property

        Public ReadOnly Property Visibility As ChannelVisibility
            Get
                Return Choice("visibility", ChannelVisibility.Available)
            End Get
        End Property

        Public ReadOnly Property IsBlocked As Boolean
            Get
                Return Flag("blocked")
            End Get
        End Property

        Public Overridable ReadOnly Property TuningInfos As TuningInfos
            Get
                Dim infos As New TuningInfos()
                infos.AddRange(E.Elements("Dvb").Select(Function(x) New DvbTuningInfo(Store, x)))
                Return infos
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A main-lineup channel: a primary channel whose listings it shows, and secondary channels
    ''' merged into it. Its tuning is that of all of them.
    ''' </summary>
    Public Class MergedChannel
        Inherits Channel

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property PrimaryChannel As Channel
            Get
                Return Related(Of Channel)("primary")
            End Get
        End Property

        Public ReadOnly Property SecondaryChannels As Channels
            Get
                Dim list As New Channels()
                For Each id As String In If(Text("secondary"), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    list.Add(DirectCast(Store.Wrap(Store.Find(id)), Channel))
                Next
                Return list
            End Get
        End Property

        Public Function IsSecondaryChannelListEmpty() As Boolean
            Return SecondaryChannels.Count = 0
        End Function

        Public ReadOnly Property HasUserMappedListings As Boolean
            Get
                Return Flag("mapped")
            End Get
        End Property

        Public ReadOnly Property UserBlockedState As UserBlockedState
            Get
                Return Choice("userBlocked", UserBlockedState.Enabled)
            End Get
        End Property

        Public Property IgnoreInbandSchedule As Boolean
            Get
                Return Flag("ignoreInband")
            End Get
            Set(ByVal value As Boolean)
                SetValue("ignoreInband", value)
            End Set
        End Property

        Public Overrides ReadOnly Property TuningInfos As TuningInfos
            Get
                Dim infos As TuningInfos = MyBase.TuningInfos
                Dim primary As Channel = PrimaryChannel
                If primary IsNot Nothing Then infos.AddRange(primary.TuningInfos)
                For Each c As Channel In SecondaryChannels
                    infos.AddRange(c.TuningInfos)
                Next
                Return infos
            End Get
        End Property

        ''' <summary>
        ''' The channel's listings now come from the given channel; the former primary channel
        ''' joins the secondary ones.
        ''' </summary>
        Public Sub AddChannelListings(ByVal listings As Channel)
            Dim former As String = Text("primary")
            If former = listings.E.@id Then Return
            If former IsNot Nothing Then SetValue("secondary", (Text("secondary") & " " & former).Trim())
            SetValue("primary", listings.E.@id)
            SetValue("mapped", True)
        End Sub

        ''' <summary>
        ''' Takes service and call sign from the primary channel.
        ''' </summary>
        Public Sub FullMerge()
            Dim primary As Channel = PrimaryChannel
            If primary Is Nothing Then Return
            SetValue("service", primary.Text("service"))
            SetValue("callSign", primary.CallSign)
        End Sub
    End Class

    Public Class Channels
        Inherits List(Of Channel)
    End Class

    Public Class MergedChannels
        Inherits List(Of MergedChannel)
        Implements IDisposable

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.AllOf(Of Channel)("Channel").OfType(Of MergedChannel)())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Lineup
        Inherits StoredObject

        Public Event ChannelUpdated As EventHandler
        Public Event LineupUpdated As EventHandler

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Text("name")
            End Get
        End Property

        Public ReadOnly Property UncachedChannels As Channels
            Get
                Dim list As New Channels()
                list.AddRange(Store.AllOf(Of Channel)("Channel").Where(Function(c) c.Text("lineup") = E.@id))
                Return list
            End Get
        End Property

        Public Function GetChannelFromNumber(ByVal number As Integer, ByVal subNumber As Integer) As Channel
            Return UncachedChannels.FirstOrDefault(Function(c) c.Number = number AndAlso c.SubNumber = subNumber)
        End Function

        Public Sub NotifyChannelUpdated(ByVal channel As Channel)
            RaiseEvent ChannelUpdated(channel, EventArgs.Empty)
        End Sub

        Protected Sub OnLineupUpdated()
            RaiseEvent LineupUpdated(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class MergedLineup
        Inherits Lineup

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public Sub RaiseLineupUpdatedEvent()
            OnLineupUpdated()
        End Sub

        ' The stand-in reads channels from the store each time, so there is no cache to clear.
        Public Sub ClearChannelCache()
        End Sub
    End Class

    Public Class Lineups
        Inherits List(Of Lineup)
        Implements IDisposable

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.AllOf(Of Lineup)("Lineup"))
        End Sub

        Public Function WithUId(ByVal uid As String) As Lineup
            Return Me.FirstOrDefault(Function(l) l.GetUIdValue() = uid)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' What a tuner's scans load from the air: the guide schedule and now/next data.
    ''' </summary>
    Public Class ScanDeviceConfig
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public Property LocatorScanOptions As InbandLoaderOptions
            Get
                Return Choice("locator", InbandLoaderOptions.None)
            End Get
            Set(ByVal value As InbandLoaderOptions)
                SetValue("locator", value.ToString())
            End Set
        End Property

        Public Property ParasiticScanOptions As InbandLoaderOptions
            Get
                Return Choice("parasitic", InbandLoaderOptions.None)
            End Get
            Set(ByVal value As InbandLoaderOptions)
                SetValue("parasitic", value.ToString())
            End Set
        End Property

        Public Property PeriodicScanOptions As InbandLoaderOptions
            Get
                Return Choice("periodic", InbandLoaderOptions.None)
            End Get
            Set(ByVal value As InbandLoaderOptions)
                SetValue("periodic", value.ToString())
            End Set
        End Property

        Public Property UserRunScanOptions As InbandLoaderOptions
            Get
                Return Choice("userRun", InbandLoaderOptions.None)
            End Get
            Set(ByVal value As InbandLoaderOptions)
                SetValue("userRun", value.ToString())
            End Set
        End Property

        Public Sub Lock()
            Monitor.Enter(Store)
        End Sub

        Public Sub Unlock()
            Monitor.Exit(Store)
        End Sub
    End Class

    Public Class ScanDeviceConfigsCollection
        Inherits List(Of ScanDeviceConfig)

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.All("ScanConfig").Select(Function(x) New ScanDeviceConfig(store, x)))
        End Sub
    End Class

    Public Class DeviceGroup
        Inherits StoredObject

        Friend Sub New(ByVal store As ObjectStore, ByVal e As XElement)
            MyBase.New(store, e)
        End Sub

        Public ReadOnly Property Lineup As Lineup
            Get
                Return Related(Of Lineup)("lineup")
            End Get
        End Property
    End Class

    Public Class DeviceGroups
        Inherits List(Of DeviceGroup)
        Implements IDisposable

        Public Sub New(ByVal store As ObjectStore)
            store.Sync()
            AddRange(store.All("DeviceGroup").Select(Function(x) New DeviceGroup(store, x)))
        End Sub

        Public Function FindFirstEnabledDeviceGroup() As DeviceGroup
            Return Me.FirstOrDefault(Function(g) g.Flag("enabled"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
