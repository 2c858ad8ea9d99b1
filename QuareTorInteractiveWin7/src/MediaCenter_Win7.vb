' Connects the app to Windows 7/8 Media Center. It downloads guide data and imports it with
' loadmxf. It attaches guide channels to main-lineup channels by Lcn, and it turns SchedulerTasks
' into one-time recording requests. An incoming task runs through ScheduleRecording, which finds a
' ScheduleEntry (program URI first, then channel id and start time) and passes it to
' CreateOneTimeRequest. There DelegateWrapper fills quality, keep length and padding, and the
' request key is stored in IceCache.ScheduledRequests. Media Center changes come back through
' OnScheduleEventStateChanged and the periodic Update, both of which raise the base class's task
' events. The object store and event schedule open lazily on first access, and Update returns
' early until IsConfigured finds them and at least one available channel.
#Region "Imported Namespaces"

Imports QuareTor.IceLink
Imports QuareTor.Logging
Imports MediaCenter.Store.SqlLite
Imports Microsoft.MediaCenter.Guide
Imports Microsoft.MediaCenter.Pvr
Imports Microsoft.MediaCenter.Store
Imports Microsoft.MediaCenter.TV.Scheduling
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
#End Region

''' <summary>
''' Implementation for Windows 7
''' </summary>
Public Class MediaCenter_Win7
    Inherits MediaCenter

#Region "Public Constants"
    ''' <summary>
    ''' Timeout passed to TimeTable.SetTimeout for the "next_disable_inband" key in Update, in the
    ''' same unit as REINDEX_INTERVAL, so DisableInBandGuide reruns at that cadence.
    ''' </summary>
    Public Const INBAND_CHECK_INTERVAL As Integer = 15
    ''' <summary>
    ''' Media Center's recording defaults are read from this key: keep length, quality and soft
    ''' padding. Each GetValue call supplies its own default, which applies when the named value is
    ''' absent.
    ''' </summary>
    Public Shared ReadOnly VideoSettingsKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Media Center\Settings\VideoSettings"
#End Region

#Region "Private Sub-classes"

    ''' <summary>
    ''' Carries one OneTimeRequest and the owning instance so that the callback handed to
    ''' UpdateAndSchedule can fill in the request's settings. CreateOneTimeRequest builds one
    ''' wrapper per request.
    ''' </summary>
    Private Class DelegateWrapper

        Dim m_request As OneTimeRequest
        Dim m_parent As MediaCenter_Win7

        Public Sub New(ByVal request As OneTimeRequest, ByVal parent As MediaCenter_Win7)
            m_request = request
            m_parent = parent
        End Sub

        ''' <summary>
        ''' Sets the request's channel and language options, quality, keep length, four padding
        ''' values and SourceName. Settings come from the registry, or from UserSettings when the
        ''' user has enabled padding.
        ''' </summary>
        Public Sub DoUpdate()
            ' The registry string is mapped to a KeepLength value below. Any string not in the
            ' list keeps the UntilEligible default; for example "OneWeek" gives
            ' KeepLength.OneWeek, but an unlisted value such as "Forever" stays UntilEligible.
            Dim keepUntil As String = My.Computer.Registry.GetValue(VideoSettingsKey, "RecordingKeepUntil", "UntilEligible")
            Dim keepLength As KeepLength = KeepLength.UntilEligible
            Select Case keepUntil
                Case "LatestEpisodes"
                    keepLength = KeepLength.LatestEpisodes
                Case "OneWeek"
                    keepLength = KeepLength.OneWeek
                Case "UntilEligible"
                    keepLength = KeepLength.UntilEligible
                Case "UntilUserDeletes"
                    keepLength = KeepLength.UntilUserDeletes
                Case "UntilUserWatched"
                    keepLength = KeepLength.UntilUserWatched
                Case "NotSet"
                    keepLength = KeepLength.NotSet
            End Select

            ' Quality falls back to 3 when RecordingQuality is absent. The registry Object is
            ' converted implicitly to Integer.
            Dim quality As Integer = My.Computer.Registry.GetValue(VideoSettingsKey, "RecordingQuality", 3)
            m_request.AnyChannel = True
            m_request.AnyLanguage = False
            m_request.Quality = quality
            m_request.KeepLength = keepLength

            ' All four paddings start at zero. With padding enabled, only the hard or soft slot
            ' named by the type string receives the value. For example, PrePaddingType Hard with
            ' PrePadding 60 gives prePaddingHard 60 and prePaddingSoft 0. A type string matching
            ' neither leaves both at zero.
            Dim postPaddingSoft As Integer = 0
            Dim postPaddingHard As Integer = 0
            Dim prePaddingSoft As Integer = 0
            Dim prePaddingHard As Integer = 0

            If UserSettings.PaddingEnabled Then
                If UserSettings.PrePaddingType = Common.PaddingTypeString(Common.PaddingType.Hard) Then
                    prePaddingHard = UserSettings.PrePadding
                ElseIf UserSettings.PrePaddingType = Common.PaddingTypeString(Common.PaddingType.Soft) Then
                    prePaddingSoft = UserSettings.PrePadding
                End If

                If UserSettings.PostPaddingType = Common.PaddingTypeString(Common.PaddingType.Hard) Then
                    postPaddingHard = UserSettings.PostPadding
                ElseIf UserSettings.PostPaddingType = Common.PaddingTypeString(Common.PaddingType.Soft) Then
                    postPaddingSoft = UserSettings.PostPadding
                End If
            Else
                ' With user padding off, Media Center's own defaults apply: soft pre-padding from
                ' RecordingSoftPrePadding (sign flipped), soft post-padding from
                ' RecordingSoftPostPadding, and zero for both hard values.
                prePaddingSoft = m_parent.DefaultSoftPrePadding
                prePaddingHard = m_parent.DefaultHardPrePadding
                postPaddingSoft = m_parent.DefaultSoftPostPadding
                postPaddingHard = m_parent.DefaultHardPostPadding
            End If

            ' The padding values are whole seconds. Hard padding goes to the Required fields and
            ' soft padding to the Requested fields.
            m_request.PrePaddingRequired = TimeSpan.FromSeconds(prePaddingHard)
            m_request.PostPaddingRequired = TimeSpan.FromSeconds(postPaddingHard)
            m_request.PrePaddingRequested = TimeSpan.FromSeconds(prePaddingSoft)
            m_request.PostPaddingRequested = TimeSpan.FromSeconds(postPaddingSoft)
            m_request.SourceName = QUARETOR_PROVIDER
        End Sub

        ''' <summary>
        ''' The delegate is bound to this wrapper instance, so m_request and m_parent stay reachable
        ''' for as long as the scheduler holds the callback.
        ''' </summary>
        Public Function GetUpdateDelegate() As UpdateDelegate
            Return AddressOf DoUpdate
        End Function
    End Class

    ''' <summary>
    ''' A predicate that FindMatchingChannelInLineup applies to each lineup channel; the first
    ''' channel for which it returns True is taken.
    ''' </summary>
    Public Interface IChannelMatcher
        Function Matches(ByVal iceChannel As ChannelInfo, ByVal mceChannel As Channel) As Boolean
    End Interface

    ''' <summary>
    ''' Matches when any DVB tuning info on the Media Center channel carries the guide channel's
    ''' Lcn. Tuning infos of other kinds are ignored, and a channel with no tuning infos does not
    ''' match.
    ''' </summary>
    Public Class ChannelMatcherLcn
        Implements IChannelMatcher

        Public Function Matches(ByVal iceChannel As ChannelInfo, ByVal mceChannel As Channel) As Boolean Implements IChannelMatcher.Matches
            'match based on:  QuareTor Lcn == Media Center Lcn
            If iceChannel Is Nothing OrElse mceChannel Is Nothing Then Return False

            Dim mceinfos As TuningInfos = mceChannel.TuningInfos
            If mceinfos.Empty Then Return False

            ' One matching tuning info is enough. For example, a channel tuned on two transmitters
            ' with Lcn 7 and 70 matches a guide channel with Lcn 7.
            For Each t As TuningInfo In mceinfos
                Dim info As DvbTuningInfo = TryCast(t, DvbTuningInfo)
                If info IsNot Nothing AndAlso info.Lcn = iceChannel.channelLcn Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Matches the UId that guide channels receive in the QuareTor lineup. For example,
    ''' channelId 12 with channelLcn 7 gives "!Channel!QuareTor!12_7".
    ''' </summary>
    Public Class ChannelMatcherUid
        Implements IChannelMatcher

        ''' <summary>
        ''' The expected UId is rebuilt from channelId and channelLcn on every call. A channel whose
        ''' UId carries a different id or Lcn fails even when the names agree.
        ''' </summary>
        Public Function Matches(ByVal iceChannel As ChannelInfo, ByVal mceChannel As Channel) As Boolean Implements IChannelMatcher.Matches
            'match based on:  channel uid
            Dim uid As String = String.Format("!Channel!QuareTor!{0}_{1}", iceChannel.channelId, iceChannel.channelLcn)
            Return mceChannel.GetUIdValue() = uid
        End Function
    End Class

    Public Class ChannelMatcherCallsign
        Implements IChannelMatcher

        ''' <summary>
        ''' Compares against the channel's own CallSign, not the service's CallSign that
        ''' IceChannelToMceChannel also consults.
        ''' </summary>
        Public Function Matches(ByVal iceChannel As ChannelInfo, ByVal mceChannel As Channel) As Boolean Implements IChannelMatcher.Matches
            'match based on:  QuareTor Channel Name == Media Center Service.CallSign
            Return iceChannel.channelName = mceChannel.CallSign
        End Function
    End Class

    ''' <summary>
    ''' Outcome of ImportGuideData. NOT_REQUIRED means the downloaded file held an "empty" element
    ''' before any MXF element. LoadEpg maps each value to an EpgLoadStatus and runs less follow-up
    ''' work for NOT_REQUIRED.
    ''' </summary>
    Public Enum ImportGuideResult As Integer
        FAIL = 0
        SUCCESS = 1
        NOT_REQUIRED = 2
    End Enum
#End Region

#Region "Private Constants"
    ''' <summary>
    ''' Used as the client name when OurObjectStore opens the store and as each one-time request's
    ''' SourceName. CheckLocallyScheduled compares it with a schedule request's OriginatorId.
    ''' </summary>
    Private Const QUARETOR_PROVIDER = "QuareTor Pty Ltd"
    Private Const QUARETOR_PASSWORD = ""
    ''' <summary>
    ''' UId of the main (merged) lineup that holds every channel configured in Media Center.
    ''' </summary>
    Private Const MAIN_LINEUP As String = "!MCLineup!MainLineup"
    ''' <summary>
    ''' UId of the lineup that holds the imported guide channels. AutoMapChannelsByLcn merges
    ''' channels from it, and FindScheduleEntryInDefaultLineup searches entries in it.
    ''' </summary>
    Private Const QUARETOR_LINEUP As String = "!Lineup!QuareTor"
    Private Const MAX_REINDEX_WAIT_RETRIES As Integer = 5
    ''' <summary>
    ''' Minutes until the next reindex after one has run: a day, as the update check waits.
    ''' </summary>
    Private Const REINDEX_INTERVAL As Integer = 1440
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Created by OurEventSchedule together with its state-change handler.
    ''' OnScheduleEventStateChanged and CheckLocallyScheduled read the field directly; Update calls
    ''' CheckLocallyScheduled only after IsConfigured has confirmed OurEventSchedule exists.
    ''' </summary>
    Private _scheduler As EventSchedule = Nothing
    ''' <summary>
    ''' Opened and reopened by OurObjectStore. TotalChannelsAvailable and DisableInBandGuide read
    ''' the field directly, and IsConfigured reads OurObjectStore before it calls
    ''' TotalChannelsAvailable.
    ''' </summary>
    Private _store As ObjectStore = Nothing
    ''' <summary>
    ''' Value reported by IsReindexing.
    ''' </summary>
    Private _reindex_triggered As Boolean = False
    ''' <summary>
    ''' True while ScheduleRecording creates a one-time request. OnScheduleEventStateChanged checks
    ''' it so that the WaitingForParentSeriesResolution event of a request still being created is
    ''' not turned into a second task before the key is stored.
    ''' </summary>
    Private _scheduling As Boolean = False
    Private _reindex_wait_retries As Integer = 0
    Private WithEvents _scanned_lineup As Lineup = Nothing
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only logs and clears state. The store and event schedule are opened on first access through
    ''' OurObjectStore and OurEventSchedule, not here.
    ''' </summary>
    Public Sub New()
        Try
            Common.Log.Info("")
            Common.Log.Info("Using Windows 7/8 Media Center Interface")

            _scheduler = Nothing
            _store = Nothing
            _reindex_triggered = False
            _scheduling = False
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try
    End Sub
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Counts merged channels that pass IsChannelAvailable; IsConfigured treats a count of zero as
    ''' not ready. On Error Resume Next lets a failing statement be skipped instead of throwing, so
    ''' the count can come back smaller than the real number rather than raising.
    ''' </summary>
    Private Function TotalChannelsAvailable() As Integer

        On Error Resume Next

        Dim count As Integer = 0
        Using channels As New MergedChannels(_store)
            Dim channel As Channel
            For Each MergedChan As MergedChannel In channels
                channel = MergedChan
                If channel IsNot Nothing AndAlso IsChannelAvailable(channel) Then
                    count = count + 1
                End If
            Next
        End Using

        Return count

    End Function

    ''' <summary>
    ''' Every check must pass. For example, a channel with a service and a lineup but a Visibility
    ''' other than Available is rejected, as is a blocked, user-hidden or provider-unavailable one.
    ''' </summary>
    Private Function IsChannelAvailable(ByRef c As Channel) As Boolean
        If c Is Nothing Then Return False
        If c.Service Is Nothing Then Return False
        If c.IsBlocked Then Return False
        If c.ChannelType = ChannelType.UserHidden Then Return False
        If c.ChannelType = ChannelType.UnavailableFromProvider Then Return False
        If c.Visibility <> ChannelVisibility.Available Then Return False
        If c.Lineup Is Nothing Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Collects the distinct non-negative Lcns from the channel's DVB tuning infos, in the order
    ''' found; tuning infos with Lcn 7, 7 and -1 give {7}. The result is empty for a null channel,
    ''' missing tuning infos or a skipped error.
    ''' </summary>
    Private Function MceChannelToLcn(ByVal channel As Channel) As ICollection(Of Integer)
        'avoid exceptions being thrown when lots of new channels are being added to Media Center..
        On Error Resume Next

        Dim lcns As New List(Of Integer)
        If channel Is Nothing Then Return lcns

        Dim mceinfos As TuningInfos = channel.TuningInfos
        If mceinfos Is Nothing Then Return lcns

        For Each info As TuningInfo In mceinfos
            ' Each tuning info is reloaded before its Lcn is read, so values written since it was
            ' cached are seen.
            info.Refresh(True)
            Dim dvb As DvbTuningInfo = TryCast(info, DvbTuningInfo)
            If dvb IsNot Nothing Then
                ' A negative Lcn, which cannot match a guide Lcn, is left out, and duplicates
                ' across tuning infos are added once.
                If dvb.Lcn >= 0 And Not lcns.Contains(dvb.Lcn) Then
                    lcns.Add(dvb.Lcn)
                End If
            End If
        Next

        Return lcns

    End Function

    ''' <summary>
    ''' Returns every available main-lineup channel whose service affiliate is "QuareTor" and
    ''' that matches the guide channel. An Lcn match is tried first, and the CallSign match is
    ''' used only when the Lcn did not match. The result is empty on any lookup failure.
    ''' </summary>
    Private Function IceChannelToMceChannel(ByVal iceChannel As ChannelInfo) As IEnumerable(Of MergedChannel)
        ' The list serves as both accumulator and result, so each early exit returns whatever it
        ' holds: empty for a null guide channel or a missing lineup.
        Dim lcnMatch As New List(Of MergedChannel)
        If iceChannel Is Nothing Then Return lcnMatch

        'QuareTor channels are mapped into the Lineup with provider = QuareTor Pty Ltd
        Using lineups As New Lineups(OurObjectStore)
            'the default lineup contains all the available channels configured
            'in media center.
            Dim defaultLineup As Lineup = lineups.WithUId(MAIN_LINEUP)
            If defaultLineup Is Nothing Then
                Common.Log.Warn("failed to access default lineup")
                Return lcnMatch
            End If

            ' An empty or unreadable main lineup ends the search with an empty result and a
            ' warning.
            Dim defaultChannels As Microsoft.MediaCenter.Guide.Channels = defaultLineup.UncachedChannels
            If defaultChannels Is Nothing OrElse defaultChannels.Count = 0 Then
                Common.Log.Warn("failed to access uncached channels in default lineup")
                Return lcnMatch
            End If

            For Each ch As Channel In defaultChannels
                'skip null channels..
                If ch Is Nothing Then Continue For

                'an QuareTor service may be configured on page 2 of a Media Center/Sagetv channel
                Dim mceChannel As MergedChannel = TryCast(ch, MergedChannel)
                If mceChannel Is Nothing Then Continue For
                If mceChannel.Service Is Nothing Then Continue For
                If mceChannel.Service.Affiliate Is Nothing Then Continue For

                'we are only interested in QuareTor providers
                If mceChannel.Service.Affiliate.Name <> "QuareTor" Then Continue For

                'if it's hidden/invisible or otherwise unavailable we ignore it
                If IsChannelAvailable(ch) = False Then Continue For

                'now compare Lcns..
                Dim lcnMatched As Boolean
                ' A channel with several tuning infos can carry several Lcns; any one equal to the
                ' guide Lcn adds the channel once.
                Dim lcns As IEnumerable(Of Integer) = MceChannelToLcn(mceChannel)
                lcnMatched = False
                For Each lcn As Integer In lcns
                    If lcn = iceChannel.channelLcn Then
                        If lcnMatch.Contains(mceChannel) = False Then
                            lcnMatch.Add(mceChannel)
                            lcnMatched = True
                        End If
                    End If
                Next

                'if we matched a channel based on lcn then skip callsign based matches..
                If lcnMatched Then Continue For

                'next try matching on CallSign.. 
                If mceChannel.CallSign = iceChannel.channelName AndAlso lcnMatch.Contains(mceChannel) = False Then
                    lcnMatch.Add(mceChannel)
                ElseIf lcnMatched = False Then
                    If mceChannel.Service.CallSign = iceChannel.channelName Then
                        If lcnMatch.Contains(mceChannel) = False Then
                            lcnMatch.Add(mceChannel)
                        End If
                    End If
                End If

            Next
        End Using

        Return lcnMatch
    End Function

    ''' <summary>
    ''' Returns the cached guide channel for the first Lcn of the channel that IceCache knows, so a
    ''' channel tuned at Lcns 21 and 7 resolves through 21 when both are cached. Returns Nothing
    ''' when no Lcn is known.
    ''' </summary>
    Private Function MceChannelToIceChannel(ByVal ch As Channel) As ChannelInfo
        If ch Is Nothing Then Return Nothing

        Dim lcns As IEnumerable(Of Integer) = MceChannelToLcn(ch)
        For Each lcn As Integer In lcns
            If lcn >= 0 Then
                Dim iceChan As ChannelInfo = IceCache.Channels.ChannelByLcn(lcn)
                If iceChan IsNot Nothing Then
                    Return iceChan
                End If
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Readiness gate checked in a fixed order: TV configured, object store, at least one available
    ''' channel, event schedule. Each failing step logs and returns False. Reading OurObjectStore
    ''' and OurEventSchedule opens them as a side effect, so the first passing call has also
    ''' attached OnScheduleEventStateChanged.
    ''' </summary>
    Public Overrides Function IsConfigured() As Boolean
        'ensure media center is configured
        Dim config As Settings = Nothing
        Try
            ' TVConfiguration can throw before Media Center setup has run; that is treated the
            ' same as not configured.
            config = Settings.TVConfiguration
        Catch ex As Exception
            config = Nothing
        End Try

        Dim configured As Boolean = If(config Is Nothing, False, Settings.IsTVConfigured)
        If configured = False Then
            Common.Log.Info("media center not yet configured")
            Return False
        End If

        If OurObjectStore Is Nothing Then
            Common.Log.Info("waiting for object store to become available...")
            Return False
        End If

        If TotalChannelsAvailable() <= 0 Then
            Common.Log.Info("waiting for channels to become available..")
            Return False
        End If

        If OurEventSchedule Is Nothing Then
            Common.Log.Info("waiting for the event schedule to become available..")
            Return False
        End If

        Return True
    End Function

    Public Overrides Function IsReindexing() As Boolean
        Return _reindex_triggered
    End Function

    Private Sub MyUpdateDelegate(ByVal request As OneTimeRequest)
    End Sub

    ''' <summary>
    ''' Creates a request for the entry on the given channel inside a scheduler over the default
    ''' store. UpdateAndSchedule runs DelegateWrapper.DoUpdate to fill in the settings before
    ''' scheduling, and Refresh reloads the stored request. On an exception, Diagnostics.Fail
    ''' decides whether to rethrow or return Nothing; ScheduleRecording treats Nothing as a failed
    ''' request.
    ''' </summary>
    Private Function CreateOneTimeRequest(ByVal se As ScheduleEntry, ByVal channel As Channel) As OneTimeRequest
        Dim ret As OneTimeRequest = Nothing
        Try
            Using scheduler As New Scheduler(Util.DefaultObjectStore, ScheduleConflictSource.UserOneTime)
                ret = scheduler.CreateOneTimeRequest(se, channel)
                Dim delegateWrapper As New DelegateWrapper(ret, Me)
                ret.UpdateAndSchedule(delegateWrapper.GetUpdateDelegate(), scheduler)
                ret.Refresh()
                Return ret
            End Using
        Catch ex As System.Exception
            If Microsoft.MediaCenter.Pvr.Diagnostics.Fail(ex) Then
                Throw
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Maps the guide channel to one or more merged channels and asks each primary channel's
    ''' service for the entry airing at startTime. The first hit wins. An error on one channel is
    ''' logged at Debug and the next channel is tried.
    ''' </summary>
    Private Function FindScheduleEntry(ByVal iceChannel As ChannelInfo, ByVal startTime As Date, ByVal duration As Integer) As ScheduleEntry
        Try
            'convert the ice channel to one or more Media Center channels
            Dim mceChannels As IEnumerable(Of MergedChannel) = IceChannelToMceChannel(iceChannel)
            If mceChannels Is Nothing OrElse mceChannels.Count = 0 Then
                Common.Log.Info("no available channels in Media Center matching IceChannel {0}", iceChannel.channelName)
                Return Nothing
            End If

            'process each channel.primarychannel - note that there may be more than one
            For Each chan As MergedChannel In mceChannels
                Dim ch As Channel = chan.PrimaryChannel
                Try
                    Common.Log.Info(" Checking Channel {0} - {1} Provider {2}", ch.Number, ch.CallSign, ch.Service.Provider.Name)

                    Dim f As Service = ch.Service
                    If f Is Nothing Then Continue For
                    ' The service is reloaded first so that entries written by a recent guide
                    ' import are found.
                    f.Refresh(True)
                    Dim se As ScheduleEntry = f.GetScheduleEntryAt(startTime)
                    If se IsNot Nothing Then
                        'found a match - associate the MCE channel
                        'this will later be resolved into an Ice channel
                        se.Channel = ch
                        Return se
                    End If
                Catch ex As System.Exception
                    Common.Log.Exception(ex, Logger.LogLevels.Debug)
                End Try
                Common.Log.Info("- no EPG data for this channel/provider")
            Next

        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds an entry by program UId instead of by time. For example, "show:tp:MV001043340000"
    ''' becomes "tp:MV001043340000", which is looked up as "!Program!tp:MV001043340000". A null,
    ''' empty or non-"show:" URI returns Nothing, and the prefix test ignores case.
    ''' </summary>
    Private Function FindScheduleEntry(ByVal channelId As UInt32, ByVal showUri As String) As ScheduleEntry
        If String.IsNullOrEmpty(showUri) Then Return Nothing

        'example: show:tp:MV001043340000
        If showUri.ToLower().StartsWith("show:") = False Then Return Nothing
        showUri = showUri.Replace("show:", String.Empty)

        ' Several cached guide channels can share one id. Their merged channels are pooled in a
        ' HashSet so each merged channel is searched once even when reached through more than one
        ' guide channel.
        Dim chans As IEnumerable(Of ChannelInfo) = IceCache.Channels.ChannelById(channelId)
        If chans.Count = 0 Then Return Nothing

        Dim channels As New HashSet(Of MergedChannel)

        'find all locally configured channels matching Channel Id
        For Each chan As ChannelInfo In chans
            Dim mchans As IEnumerable(Of MergedChannel) = IceChannelToMceChannel(chan)
            If mchans Is Nothing OrElse mchans.Count = 0 Then
                Common.Log.Info("skipping IceChannel {0} - not configured in MediaCenter", chan.channelName)
                Continue For
            End If

            For Each mc As MergedChannel In mchans
                channels.Add(mc)
            Next
        Next

        'for each channel - locate the UId
        For Each mc As MergedChannel In channels
            Dim ch As Channel = mc.PrimaryChannel
            Try
                Common.Log.Info(" Checking Channel {0} - {1} Provider {2}", ch.Number, ch.CallSign, ch.Service.Provider.Name)

                Dim f As Service = ch.Service
                If f Is Nothing Then Continue For
                f.Refresh(True)
                Dim uid As String = String.Format("!Program!{0}", showUri)
                ' Walks every entry of the service and returns the first whose program UId equals
                ' the built UId, with the primary channel attached as in the time-based overload.
                For Each se As ScheduleEntry In f.ScheduleEntries
                    If se.Program Is Nothing Then Continue For
                    If Not se.Program.GetUIdValue().Equals(uid) Then Continue For
                    se.Channel = ch
                    Return se
                Next
            Catch ex As System.Exception
                Common.Log.Exception(ex, Logger.LogLevels.Debug)
            End Try
            Common.Log.Info("- no EPG data for this channel/provider")
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only timer tasks with a record action and record action data qualify; anything else returns
    ''' Nothing. The program-URI match is tried before the channel-and-time match because it does
    ''' not depend on exact start times.
    ''' </summary>
    Private Function FindScheduleEntry(ByVal task As SchedulerTask) As ScheduleEntry
        If task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then Return Nothing
        If task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_RECORD Then Return Nothing
        Dim action As SchedulerTaskRecordActionData = TryCast(task.ActionData, SchedulerTaskRecordActionData)
        If action Is Nothing Then Return Nothing
        Dim data As SchedulerTimerTaskData = TryCast(task.TaskData, SchedulerTimerTaskData)
        If data Is Nothing Then Return Nothing

        'priority #1 - if we have a URL match then use it..
        Dim se As ScheduleEntry = FindScheduleEntry(data.channelId, action.localURL)
        If se IsNot Nothing Then
            Return se
        End If

        'priority #2 - try to match based on time and channel id
        Return FindScheduleEntry(data)
    End Function

    ''' <summary>
    ''' Tries each cached guide channel with the task's channel id in turn, using the task start
    ''' converted to a Date. The first entry found is returned, and any exception is logged and
    ''' gives Nothing.
    ''' </summary>
    Private Function FindScheduleEntry(ByVal data As SchedulerTimerTaskData) As ScheduleEntry
        Dim iceChannel As ChannelInfo
        Try
            Dim chans As IEnumerable(Of ChannelInfo) = IceCache.Channels.ChannelById(data.channelId)
            If chans.Count = 0 Then Return Nothing

            For Each iceChannel In chans
                Dim se As ScheduleEntry = FindScheduleEntry(iceChannel, data.startTime.ToDateTime, data.duration.TotalMinutes)
                If se IsNot Nothing Then
                    Return se
                End If
            Next

        Catch ex As System.Exception
            Common.Log.Error("Exception while finding channel info for Ice Channel {0}", data.channelId)
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Handles state changes raised by the event schedule that OurEventSchedule created. Only the
    ''' last change in each batch is handled. On Error Resume Next makes a failing statement be
    ''' skipped rather than thrown back into the event source.
    ''' </summary>
    Private Sub OnScheduleEventStateChanged(ByVal sender As Object, ByVal e As ScheduleEventChangedEventArgs)
        'avoid exceptions being thrown when lots of new channels coming online & scanning for EPG..
        On Error Resume Next

        'get the last change..
        Dim change As ScheduleEventChange = e.Changes.Last()
        Dim schedEvent As ScheduleEvent = _scheduler.GetScheduleEventWithId(change.ScheduleEventId)
        Dim id As String = change.ScheduleEventId
        Dim state As ScheduleEventStates = change.NewState
        ' The event id is the same key that CancelRecording passes to GetScheduleEventWithId. A
        ' hit therefore means the recording is already tracked as a task.
        Dim iceTask As SchedulerTask = IceCache.ScheduledRequests.GetTask(id)

        If IceCache.Devices.CurrentDevice IsNot Nothing Then
            Common.Log.Debug("{0} : {1}", id, state.ToString())
        End If

        ' An untracked event came from Media Center itself. It is adopted only when a current
        ' device exists.
        If iceTask Is Nothing Then
            If IceCache.Devices.CurrentDevice Is Nothing Then
                'triggered by the guide - but not applicable since we have no device..
                Return
            End If

            'triggered by the guide: add it to the list of auto-scheduled recordings.
            'this allows us to determine if EventStates.canceled was initiated by
            'the guide or by us later on.
            If (state And ScheduleEventStates.Scheduled) = ScheduleEventStates.Scheduled Then
                iceTask = CreateTaskForScheduleEvent(schedEvent)
                If iceTask IsNot Nothing Then
                    IceCache.ScheduledRequests.Add(New ScheduledRequest(id, iceTask))
                    IceCache.ScheduledRequests.Save()
                    RaiseTaskRecording(iceTask)
                End If
                Return
            End If

            If (state And ScheduleEventStates.WaitingForParentSeriesResolution) = ScheduleEventStates.WaitingForParentSeriesResolution Then
                If _scheduling = False Then
                    iceTask = CreateTaskForScheduleEvent(schedEvent)
                    If iceTask IsNot Nothing Then
                        IceCache.ScheduledRequests.Add(New ScheduledRequest(id, iceTask))
                        IceCache.ScheduledRequests.Save()
                        RaiseTaskScheduled(iceTask)
                    End If
                    Return
                End If
            End If

            Common.Log.Debug("ignored: {0}", state.ToString())

        Else
            'triggered by QuareTor or us
            Common.Log.Debug("Found matching task: {0}", iceTask.Uid)
            ' For a tracked task, the first flag tested in this chain decides the event raised.
            ' For example, a state carrying both Scheduled and Canceled raises a recording event,
            ' not a cancellation. SuccessfullyStarted and Waiting raise nothing.
            If (state And ScheduleEventStates.WaitingForParentSeriesResolution) Then
                RaiseTaskScheduled(iceTask)
            ElseIf (state And ScheduleEventStates.Scheduled) Then
                RaiseTaskRecording(iceTask)
            ElseIf (state And ScheduleEventStates.Canceled) = ScheduleEventStates.Canceled Then
                RaiseTaskCancelled(iceTask)
            ElseIf (state And ScheduleEventStates.Completed) = ScheduleEventStates.Completed Then
                RaiseTaskCompleted(iceTask)
            ElseIf (state And ScheduleEventStates.HadRecordingError) = ScheduleEventStates.HadRecordingError Then
                RaiseTaskFailed(iceTask, "recording error")
            ElseIf (state And ScheduleEventStates.SuccessfullyStarted) = ScheduleEventStates.SuccessfullyStarted Then
            ElseIf (state And ScheduleEventStates.WillAirAtAlternateTime) = ScheduleEventStates.WillAirAtAlternateTime Then
                Common.Log.Debug("Task {0} will air at alternate time", iceTask.Uid)
            ElseIf (state And ScheduleEventStates.BadRecordingConflict) = ScheduleEventStates.BadRecordingConflict Then
                RaiseTaskFailed(iceTask, "conflict")
            ElseIf (state And ScheduleEventStates.Waiting) = ScheduleEventStates.Waiting Then
            Else
                Common.Log.Warn("Unhandled schedule event change: {0}", state.ToString())
                Common.Log.Warn("Not taking any action")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the entry airing near startTime on the main-lineup channel with this number, then
    ''' returns the same programme's WMIS-only entry from the QuareTor lineup over the same time
    ''' span.
    ''' </summary>
    Private Function FindScheduleEntryInDefaultLineup(ByVal channelID As Integer, ByVal startTime As Date) As ScheduleEntry
        Using lineups As New Lineups(OurObjectStore)
            'the default lineup contains all the available channels configured
            'in media center.
            Dim defaultLineup As Lineup = lineups.WithUId(MAIN_LINEUP)
            If defaultLineup Is Nothing Then
                Common.Log.Warn("failed to access default lineup")
                Return Nothing
            End If

            'the QuareTor lineup is what is actually being scanned during the media centers
            'EPG Data import
            Dim iceLineup As Lineup = lineups.WithUId(QUARETOR_LINEUP)
            If iceLineup Is Nothing Then
                Common.Log.Warn("failed to access quaretor lineup")
                Return Nothing
            End If

            Dim defaultChannels As Microsoft.MediaCenter.Guide.Channels = defaultLineup.UncachedChannels
            If defaultChannels Is Nothing OrElse defaultChannels.Count = 0 Then
                Common.Log.Warn("failed to access uncached channels in default lineup")
                Return Nothing
            End If

            For Each ch As Channel In defaultChannels
                If ch Is Nothing Then Continue For
                ' Only main-lineup channels whose number equals channelID are considered. The
                ' first one that gets past the entry checks below decides the result; later
                ' channels with the same number are not tried.
                If ch.ChannelNumber.Number <> channelID Then Continue For

                'an QuareTor service may be configured on page 2 of a Media Center/Sagetv channel
                If ch.Service Is Nothing Then Continue For
                Dim mceChannel As MergedChannel = TryCast(ch, MergedChannel)
                If mceChannel Is Nothing Then Continue For
                Dim se As ScheduleEntry = mceChannel.Service.GetNearestScheduleEntry(startTime)
                If se Is Nothing Then Continue For
                If se.Service Is Nothing Then Continue For

                'does it match?
                If se.Service.Id <> mceChannel.Service.Id Then Continue For

                'fetch the best match
                Dim p As Program = se.Program
                If p Is Nothing Then Continue For
                ' The same program is looked up in the QuareTor lineup over the entry's time span,
                ' and the first entry flagged IsOnlyWmis is returned.
                Dim seArray As ScheduleEntry() = p.GetScheduleEntriesBetween(se.StartTime, se.EndTime, iceLineup)
                For Each sentry As ScheduleEntry In seArray
                    If sentry.IsOnlyWmis Then
                        Return sentry
                    End If
                Next
                Return Nothing
            Next
        End Using
        Return Nothing
    End Function

    Private Function FindScheduleEntryInScannedLineup(ByVal e As ScheduleEntry) As ScheduleEntry
        Using groups As New DeviceGroups(OurObjectStore)
            Dim group As DeviceGroup = groups.FindFirstEnabledDeviceGroup()
            If group Is Nothing Then Return Nothing
            Dim lineup As Lineup = group.Lineup
            If lineup Is Nothing Then Return Nothing
            Dim ch As Channel = lineup.GetChannelFromNumber(e.Channel.Number, e.Channel.SubNumber)
            If ch Is Nothing Then Return Nothing
            Dim f As Service = ch.Service
            If f Is Nothing Then Return Nothing
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Builds a pending timer record task for a schedule event Media Center created on its own. The
    ''' ChannelID extended property is read as a channel number, with 0 or unparsable giving
    ''' Nothing. The entry comes from the default lineup, and the guide channel from the first
    ''' merged channel with that number whose Lcn IceCache knows.
    ''' </summary>
    Private Function CreateTaskForScheduleEvent(ByVal e As ScheduleEvent) As SchedulerTask
        Try
            Dim channelID As String = e.GetExtendedProperty("ChannelID").ToString()
            If String.IsNullOrEmpty(channelID) Then Return Nothing
            Dim cid As Integer = Common.SafeToInteger(channelID, 0)
            If cid = 0 Then Return Nothing

            Dim se As ScheduleEntry = FindScheduleEntryInDefaultLineup(cid, e.StartTime)
            If se Is Nothing Then Return Nothing

            Dim mceChannels As IEnumerable(Of MergedChannel) = MceChannelsWithId(cid)
            If mceChannels Is Nothing Then Return Nothing

            Dim iceChannel As ChannelInfo = Nothing
            For Each chan As MergedChannel In mceChannels
                iceChannel = MceChannelToIceChannel(chan)
                If iceChannel IsNot Nothing Then Exit For
            Next
            If iceChannel Is Nothing Then Return Nothing

            Dim data As New SchedulerTimerTaskData
            data.channelId = iceChannel.channelId
            data.startTime.FromDateTime(se.StartTime)
            ' The duration is copied as hours, minutes and seconds; an entry from 20:00 to 21:30
            ' gives 1, 30, 0. A span of a day or more keeps only its Hours part, so whole days are
            ' dropped.
            Dim d As TimeSpan = se.EndTime.Subtract(se.StartTime)
            data.duration.Hour = d.Hours
            data.duration.Minute = d.Minutes
            data.duration.Second = d.Seconds

            Dim task As New SchedulerTask
            task.TaskType = SchedulerTask.SchedulerTaskType.TT_TIMER
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_PENDING
            task.TaskData = data
            task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_RECORD
            task.ActionData = New SchedulerTaskRecordActionData()

            Common.Log.Info("Scheduling locally: {0}", ScheduleEntryDescription(se))

            Return task
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the channel's Lcn resolves to a cached guide channel, meaning the imported
    ''' guide data covers it.
    ''' </summary>
    Private Function shouldIgnoreInbandGuide(ByVal ch As Channel) As Boolean
        If ch Is Nothing Then Return False
        Dim iceChan As ChannelInfo = MceChannelToIceChannel(ch)
        If iceChan Is Nothing Then Return False

        'we found a channel that is configured via QuareTor's EPG data.
        'return true, to disable inband guide data for this service
        Return True
    End Function

    ''' <summary>
    ''' Runs only when SpecialSettings.DisableInband is set. It first clears the Schedule and
    ''' NowNext flags on all four scan option sets of each scan device config, then marks each
    ''' available merged channel that has guide data to ignore inband schedules.
    ''' </summary>
    Private Sub DisableInBandGuide()

        If SpecialSettings.DisableInband = False Then Exit Sub

        'disable the scanning of inband program data on all frequencies..
        'just in case we pick up on the same EPG data from another source
        Dim scanDeviceConfigs As New ScanDeviceConfigsCollection(_store)
        For Each config As ScanDeviceConfig In scanDeviceConfigs
            Try
                ' Lock is held while the options are read and changed, and Unlock in Finally
                ' releases it even when Update throws.
                config.Lock()

                Dim updated As Boolean = False

                If (config.LocatorScanOptions And InbandLoaderOptions.Schedule) = InbandLoaderOptions.Schedule Then
                    ' And Not clears only the named flag. Options holding Schedule, NowNext and
                    ' some other flag X end with only X once both blocks for that option set have
                    ' run.
                    config.LocatorScanOptions = config.LocatorScanOptions And Not InbandLoaderOptions.Schedule
                    updated = True
                End If

                If (config.LocatorScanOptions And InbandLoaderOptions.NowNext) = InbandLoaderOptions.NowNext Then
                    config.LocatorScanOptions = config.LocatorScanOptions And Not InbandLoaderOptions.NowNext
                    updated = True
                End If

                If (config.ParasiticScanOptions And InbandLoaderOptions.Schedule) = InbandLoaderOptions.Schedule Then
                    config.ParasiticScanOptions = config.ParasiticScanOptions And Not InbandLoaderOptions.Schedule
                    updated = True
                End If

                If (config.ParasiticScanOptions And InbandLoaderOptions.NowNext) = InbandLoaderOptions.NowNext Then
                    config.ParasiticScanOptions = config.ParasiticScanOptions And Not InbandLoaderOptions.NowNext
                    updated = True
                End If

                If (config.PeriodicScanOptions And InbandLoaderOptions.Schedule) = InbandLoaderOptions.Schedule Then
                    config.PeriodicScanOptions = config.PeriodicScanOptions And Not InbandLoaderOptions.Schedule
                    updated = True
                End If

                If (config.PeriodicScanOptions And InbandLoaderOptions.NowNext) = InbandLoaderOptions.NowNext Then
                    config.PeriodicScanOptions = config.PeriodicScanOptions And Not InbandLoaderOptions.NowNext
                    updated = True
                End If

                If (config.UserRunScanOptions And InbandLoaderOptions.Schedule) = InbandLoaderOptions.Schedule Then
                    config.UserRunScanOptions = config.UserRunScanOptions And Not InbandLoaderOptions.Schedule
                    updated = True
                End If

                If (config.UserRunScanOptions And InbandLoaderOptions.NowNext) = InbandLoaderOptions.NowNext Then
                    config.UserRunScanOptions = config.UserRunScanOptions And Not InbandLoaderOptions.NowNext
                    updated = True
                End If

                ' The config is written back only when at least one flag was cleared, so repeated
                ' runs on an unchanged config write nothing.
                If updated Then
                    Common.Log.Debug("Disabling Schedule & Now/Next scan options")
                    config.Update()
                End If
            Catch ex As Exception
                Common.Log.Exception(ex, Logger.LogLevels.Debug)
            Finally
                config.Unlock()
            End Try
        Next

        'Ice may raise a ProgramScheduled when MCE picks up a conflicting program
        'so in some instances, we should check inband scheduling is disabled for service channels
        Using channels As New MergedChannels(OurObjectStore)
            Common.Log.Debug("Inband check on channels...")

            For Each ch As MergedChannel In channels
                Dim disableInbandSchedule As Boolean
                Dim mChannel As Channel = ch
                If mChannel IsNot Nothing Then
                    If IsChannelAvailable(mChannel) = False Then Continue For

                    disableInbandSchedule = shouldIgnoreInbandGuide(mChannel)
                    ' The flag is only ever set to True here. A channel that no longer has guide
                    ' data is not switched back to inband scheduling by this loop.
                    If disableInbandSchedule AndAlso ch.IgnoreInbandSchedule <> disableInbandSchedule Then
                        'update the channel to instruct MCE to ignore inband EPG..
                        ch.Update(Sub() ch.IgnoreInbandSchedule = disableInbandSchedule)
                        Common.Log.Debug("{0} inband guide for {1}", CStr(IIf(disableInbandSchedule, "disable", "enable")), ch.Service.Name)

                    End If
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Looks up assignments whose channel key equals the entry's key. It is True when one of them
    ''' is the current assignment of its requested program. Entries without program content or a
    ''' store are reported as not scheduled.
    ''' </summary>
    Private Function IsRecordingScheduled(ByVal entry As ScheduleEntry) As Boolean
        If entry.ProgramContent Is Nothing Then Return False
        If entry.ObjectStore Is Nothing Then Return False

        'is 'entry' already being recorded?
        Using assignments As New Assignments(Util.DefaultObjectStore)
            Dim key As ScheduleEntryChannelKey = New ScheduleEntryChannelKey(entry)
            Dim cs As Assignments = assignments.WhereKeyIsInRange(key, key)
            For Each assign As Assignment In cs
                If assign.RequestedProgram IsNot Nothing AndAlso assign.RequestedProgram.Assignment IsNot Nothing AndAlso assign.RequestedProgram.Assignment.Id = assign.Id Then
                    Return True
                End If
            Next
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Same search as the other overload, but the matching assignment is also handed back through
    ''' the ByRef argument. The argument is set to Nothing when there is no match.
    ''' </summary>
    Private Function IsRecordingScheduled(ByVal entry As ScheduleEntry, ByRef assignment As Assignment) As Boolean
        If entry.ProgramContent Is Nothing Then Return False
        If entry.ObjectStore Is Nothing Then Return False

        'is 'entry' already being recorded?
        Using assignments As New Assignments(Util.DefaultObjectStore)
            Dim key As ScheduleEntryChannelKey = New ScheduleEntryChannelKey(entry)
            Dim cs As Assignments = assignments.WhereKeyIsInRange(key, key)
            For Each assign As Assignment In cs
                If assign.RequestedProgram IsNot Nothing AndAlso assign.RequestedProgram.Assignment IsNot Nothing AndAlso assign.RequestedProgram.Assignment.Id = assign.Id Then
                    assignment = assign
                    Return True
                End If
            Next
        End Using

        assignment = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Builds a log line such as "News at &lt;full local date and time&gt; on channel ABC". An
    ''' episode title is inserted as " - Late ", and a missing title or call sign shows "???". A
    ''' null entry or program gives an empty string.
    ''' </summary>
    Private Function ScheduleEntryDescription(ByVal entry As ScheduleEntry) As String
        If entry Is Nothing Then Return String.Empty
        Dim prog As Program = entry.Program
        If prog Is Nothing Then Return String.Empty
        Dim title As String = entry.Program.Title
        If String.IsNullOrEmpty(title) Then title = "???"
        Dim episodeTitle As String = entry.Program.EpisodeTitle
        If String.IsNullOrEmpty(episodeTitle) = False Then
            episodeTitle = String.Format(" - {0} ", episodeTitle)
        End If
        Dim callsign As String = CStr(IIf(entry.Service Is Nothing, String.Empty, entry.Service.CallSign))
        If String.IsNullOrEmpty(callsign) Then callsign = "???"
        Return String.Format("{0}{1} at {2} on channel {3}",
                             title,
                             episodeTitle,
                             entry.StartTime.ToLocalTime.ToString("F"),
                             callsign
         )
    End Function

    ''' <summary>
    ''' Turns a QuareTor timer task into a Media Center recording and reports the outcome through
    ''' exactly one Raise call per accepted task. A task already scheduled is amended, a past task
    ''' fails, and a task with no entry yet is deferred.
    ''' </summary>
    Public Overrides Sub ScheduleRecording(ByVal task As SchedulerTask)
        If task Is Nothing Then
            Common.Log.Error("Null reference for a SchedulerTask!")
            Return
        End If

        If task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then
            Common.Log.Warn("Only timer tasks are supported in this version")
            Return
        End If

        If task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_RECORD Then
            Common.Log.Error("Task action was not RECORD!")
            Return
        End If

        Dim data As SchedulerTimerTaskData = TryCast(task.TaskData, SchedulerTimerTaskData)
        If data Is Nothing Then
            Common.Log.Warn("Failed to extract TimerTaskData from task")
            Return
        End If

        'try to find the scheduleEntry matching the channel/startTime/duration
        Dim se As ScheduleEntry = FindScheduleEntry(task)
        ' Deferral lets the caller retry the task after the guide data that holds its entry has
        ' been imported.
        If se Is Nothing Then
            'we dont have one preload EPG..
            RaiseTaskDeferred(task)
            Return
        End If

        'is 'entry' already being recorded?
        Dim assignment As Assignment = Nothing
        ' When the entry already has an active assignment, it is set back to ToBeRecorded and the
        ' scheduler is told to run again. No new request is created and no new key is stored.
        If IsRecordingScheduled(se, assignment) Then
            'amend recording keep length
            Common.Log.Info( _
                            "Amending scheduled: {0}",
                            ScheduleEntryDescription(assignment.ScheduleEntry))
            assignment.Update(Sub() assignment.State = AssignmentState.ToBeRecorded)
            Scheduler.NeedToSchedule()
            RaiseTaskScheduled(task)
            Return
        End If

        'check that the recording is not in the past
        Dim now As DateTime = Date.UtcNow
        ' A task fails as past only once now is beyond the entry's end. A 30-minute show that
        ' started 20 minutes ago (gap 1200 s, under 1800 s) still schedules; one that started 40
        ' minutes ago fails.
        Dim gap As TimeSpan = now.Subtract(se.StartTime)
        If gap.TotalSeconds > se.Duration.TotalSeconds Then
            Common.Log.Info("In the past: {0}", ScheduleEntryDescription(se))
            RaiseTaskFailed(task, "in the past")
            Return
        End If

        'create a oneTimeOnly request
        _scheduling = True
        Dim oneTimeRequest As OneTimeRequest = CreateOneTimeRequest(se, se.Channel)
        If oneTimeRequest Is Nothing Then
            _scheduling = False
            Common.Log.Info("Failed to set recording: {0}", ScheduleEntryDescription(se))
            RaiseTaskFailed(task, "failed to create onetime request")
        Else
            Common.Log.Info("Scheduling: {0}", ScheduleEntryDescription(se))
            ' The requested program's UId is the key stored for the task. CancelRecording and
            ' OnScheduleEventStateChanged later look the task up under it.
            Dim requestId As String = oneTimeRequest.RequestedProgram.GetUIdValue(True)
            oneTimeRequest.Refresh()
            _scheduling = False
            IceCache.ScheduledRequests.Add(New ScheduledRequest(requestId, task))
            IceCache.ScheduledRequests.Save()
            ' A conflicting request is reported as failed but stays scheduled and tracked, so
            ' later state changes still reach the task.
            If oneTimeRequest.RequestedProgram.ConflictingRequestedPrograms.Count > 0 Then
                Common.Log.Info("Conflict: {0}", ScheduleEntryDescription(se))
                RaiseTaskFailed(task, "conflict")
            Else
                RaiseTaskScheduled(task)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the Media Center event behind a forget task. The outcome is raised directly only
    ''' when the task cannot be cancelled or was never tracked; a successful cancel is reported when
    ''' OnScheduleEventStateChanged sees the Canceled state. On Error Resume Next lets failing
    ''' statements be skipped.
    ''' </summary>
    Public Overrides Sub CancelRecording(ByVal task As SchedulerTask)
        'avoid exceptions being thrown when lots of new channels coming online & scanning for EPG..
        On Error Resume Next

        If task Is Nothing Then
            Common.Log.Error("Null reference for a SchedulerTask!")
            Exit Sub
        End If

        If task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then
            RaiseTaskNotCancelled(task, "Only timer tasks are supported in this version")
            Exit Sub
        End If

        If task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_FORGET Then
            RaiseTaskNotCancelled(task, "Task action was not RECORD!")
            Exit Sub
        End If

        Dim data As SchedulerTimerTaskData = TryCast(task.TaskData, SchedulerTimerTaskData)
        If (data Is Nothing) Then
            RaiseTaskNotCancelled(task, "failed to extract timer task data")
            Exit Sub
        End If

        'try to find the scheduleEntry matching the channel/startTime/duration
        Dim se As ScheduleEntry = FindScheduleEntry(data)
        If se IsNot Nothing Then
            Common.Log.Info("Cancel recording: {0}", ScheduleEntryDescription(se))
        End If

        'lookup the task -> RequestID
        Dim id As String = IceCache.ScheduledRequests.GetKey(task)
        ' A task with no stored key was never scheduled here, so it is reported cancelled straight
        ' away.
        If id Is Nothing Then
            'it's not scheduled with us, so nothing to do..
            RaiseTaskCancelled(task)
            Exit Sub
        End If

        'note:  we capture the state of the cancelation in OnScheduleEventStateChanged
        Using eventSchedule As New EventSchedule
            Dim schedulerEvent As ScheduleEvent = eventSchedule.GetScheduleEventWithId(id)
            If schedulerEvent IsNot Nothing Then
                schedulerEvent.Cancel()
            Else
                RaiseTaskNotCancelled(task, "schedule request not found")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Callback for Web.HttpGet that writes the whole response to the EPG file, replacing any
    ''' earlier file. It returns False, after logging, when the file cannot be written.
    ''' </summary>
    Private Function GetEpgReply(ByVal inStream As Stream) As Boolean
        Dim filePath As String = Common.GetAppPath(Common.FILE_EPG)
        'write the stream out to disk..
        Try
            Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                Common.CopyStream(inStream, fs)
            End Using
        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Downloads and imports guide data, then does follow-up work by result. SUCCESS maps channels,
    ''' disables inband data, reindexes and, if enabled, caches logos. NOT_REQUIRED only maps
    ''' channels and disables inband data. FAIL is reported as a download failure. The lock target
    ''' is a string literal, which VB interns, so all calls serialise on one object.
    ''' </summary>
    Public Overrides Function LoadEpg() As MediaCenter.EpgLoadStatus

        Dim loadEpgLock As String = "next_sync"
        Monitor.Enter(loadEpgLock)
        Try
            Dim success As Boolean
            Dim filePath As String = Common.GetAppPath(Common.FILE_EPG)
            success = Web.HttpGet(Common.GetEpgUrl(), AddressOf GetEpgReply)
            If success = False Then Return MediaCenter.EpgLoadStatus.LoadDownloadFailed

            Dim status As ImportGuideResult = ImportGuideData(filePath)
            Select Case status
                Case ImportGuideResult.FAIL
                    Return MediaCenter.EpgLoadStatus.LoadDownloadFailed

                Case ImportGuideResult.SUCCESS
                    'we've updated the EPG - all auto-mapping is lost, so we must
                    'map these channels ourselves..
                    AutoMapChannelsByLcn()
                    DisableInBandGuide()
                    TriggerReindex()
                    If UserSettings.ShowChannelLogos Then
                        CacheServiceLogos()
                    End If
                    Return MediaCenter.EpgLoadStatus.LoadSuccess

                Case ImportGuideResult.NOT_REQUIRED
                    AutoMapChannelsByLcn()
                    DisableInBandGuide()
                    Return MediaCenter.EpgLoadStatus.LoadNotRequired

            End Select

            Return MediaCenter.EpgLoadStatus.LoadSuccess

        Finally
            Monitor.Exit(loadEpgLock)
        End Try
    End Function

    ''' <summary>
    ''' Looks at the first elements of the file. An "MXF" element stops the scan and the import
    ''' proceeds; an "empty" element returns NOT_REQUIRED; other elements are read past. A file with
    ''' neither is still handed to loadmxf, and an XML read error propagates to the caller.
    ''' </summary>
    Public Function ImportGuideData(ByVal mxfFile As String) As ImportGuideResult
        ' loadmxf is located under the Windows directory's ehome folder, taken from the windir
        ' environment variable.
        Dim loadMxfPath As String = String.Format("{0}\ehome\loadmxf.exe", Environment.GetEnvironmentVariable("windir"))

        Using xmlReader As XmlReader = XmlReader.Create(mxfFile)
            While (xmlReader.Read())
                If (xmlReader.NodeType = XmlNodeType.Element) Then
                    Dim tag = xmlReader.Name
                    If tag = "MXF" Then
                        '> Stop reading at file content
                        Exit While
                    ElseIf tag = "empty" Then
                        '> empty xml file, don't continue
                        Return ImportGuideResult.NOT_REQUIRED
                    End If
                End If
            End While
        End Using

        Common.Log.Info("Loading EPG data..")

        Using prog As New Process
            Try
                prog.StartInfo.FileName = loadMxfPath
                ' The file path is quoted so that a path containing spaces reaches loadmxf as one
                ' argument.
                prog.StartInfo.Arguments = String.Format("-v -i ""{0}""", mxfFile)
                prog.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                prog.StartInfo.CreateNoWindow = True
                ' UseShellExecute must be False for the standard streams to be redirected.
                prog.StartInfo.UseShellExecute = False
                prog.StartInfo.RedirectStandardError = True
                prog.StartInfo.RedirectStandardOutput = True
                prog.StartInfo.RedirectStandardInput = True
                prog.Start()

                ' Standard error is collected while standard output is logged, so neither pipe can
                ' fill up and stall loadmxf; its lines are logged after, before the exit code is
                ' checked.
                Dim errors As Threading.Tasks.Task(Of String) = prog.StandardError.ReadToEndAsync()
                While prog.StandardOutput.EndOfStream = False
                    Common.Log.Info(prog.StandardOutput.ReadLine())
                End While
                For Each line As String In errors.Result.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Common.Log.Error(line)
                Next
                ' The process is waited on only after both pipes have been drained. An exit code
                ' of 0 counts as success and anything else as FAIL.
                prog.WaitForExit()

                If prog.ExitCode = 0 Then
                    Common.Log.Info("the EPG loaded successfully")
                    Return ImportGuideResult.SUCCESS
                Else
                    Common.Log.Error("the EPG failed to install")
                    Return ImportGuideResult.FAIL
                End If
            Catch ex As System.Exception
                Common.Log.Error("failed to execute {0}", loadMxfPath)
                Common.Log.Exception(ex, Logger.LogLevels.Error)
            End Try
            Return ImportGuideResult.FAIL
        End Using
    End Function

    ''' <summary>
    ''' Called on every Update. Registration through MCTasks runs only while the helper reports that
    ''' Windows Search registration is missing, and errors are logged.
    ''' </summary>
    Private Sub CheckSearchFunction()
        Dim nativeHelper = New WDSHelper()
        If Not nativeHelper.RegisteredWithWindowsSearch() Then
            Common.Log.Info("Enabling Windows Desktop Search integration...")
            Try
                MCTasks.Run("RegisterSearch", "", True)
            Catch ex As Exception
                Common.Log.Exception(ex, Logger.LogLevels.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the first channel, in UncachedChannels order, that the matcher accepts, or Nothing
    ''' on a null argument or no match.
    ''' </summary>
    Private Function FindMatchingChannelInLineup(ByVal lup As Lineup, ByVal ch As ChannelInfo, ByVal matcher As IChannelMatcher) As Channel
        If lup Is Nothing OrElse ch Is Nothing OrElse matcher Is Nothing Then Return Nothing
        For Each q As Channel In lup.UncachedChannels
            If matcher.Matches(ch, q) Then Return q
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks the lineup up in the default singleton store rather than through OurObjectStore. The
    ''' Lineup is returned after the Lineups collection is disposed, and Nothing is returned on an
    ''' error.
    ''' </summary>
    Private Function GetQuareTorLineup() As Lineup
        Dim lup As Lineup = Nothing
        Try
            Using lineups As New Lineups(Microsoft.MediaCenter.Store.ObjectStore.DefaultSingleton)
                lup = lineups.WithUId(QUARETOR_LINEUP)
            End Using
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return lup
    End Function

    ''' <summary>
    ''' Returns the first lineup whose name starts with "scanned", ignoring case;
    ''' WriteScannedChannels reads its channels.
    ''' </summary>
    Private Function GetScannedLineup() As Lineup
        Dim ret As Lineup = Nothing
        Try
            Using lineups As New Lineups(Microsoft.MediaCenter.Store.ObjectStore.DefaultSingleton)
                For Each line As Lineup In lineups
                    If line.Name.ToLower.StartsWith("scanned") Then
                        ret = line
                        Exit For
                    End If
                Next
            End Using
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Looks up MAIN_LINEUP in the default singleton store and returns Nothing on error or when
    ''' absent; AutoMapChannelsByLcn, CacheServiceLogos and ApplyInbandShowTimes start from it.
    ''' </summary>
    Private Function GetMainLineup() As Lineup
        Dim lup As Lineup = Nothing
        Try
            Using lineups As New Lineups(Microsoft.MediaCenter.Store.ObjectStore.DefaultSingleton)
                lup = lineups.WithUId(MAIN_LINEUP)
            End Using
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return lup
    End Function

    ''' <summary>
    ''' For each cached guide channel, finds its QuareTor lineup channel by UId and its
    ''' main-lineup channel by Lcn, then merges the listings into the latter. Running this again
    ''' leaves channels that are already mapped unchanged.
    ''' </summary>
    Private Sub AutoMapChannelsByLcn()
        Dim iceLineup As Lineup = GetQuareTorLineup
        If iceLineup Is Nothing Then Return

        Dim mainLineup As Lineup = GetMainLineup
        If mainLineup Is Nothing Then Return

        Dim mainLineupMerged As MergedLineup
        Dim uidMatcher As ChannelMatcherUid = New ChannelMatcherUid
        Dim lcnMatcher As ChannelMatcherLcn = New ChannelMatcherLcn
        For Each ch As ChannelInfo In IceCache.Channels
            Dim quareTorChannel, scannedChannel As Channel
            ' This uses the UId matcher because channels in the QuareTor lineup carry the
            ' "!Channel!QuareTor!id_lcn" UId.
            quareTorChannel = FindMatchingChannelInLineup(iceLineup, ch, uidMatcher)
            If quareTorChannel Is Nothing Then
                Common.Log.Debug("Attempting to Map QuareTor channel {0} Lcn {1} - no primary match", ch.channelName, ch.channelLcn)
                Continue For
            End If

            ' The Lcn matcher takes the first main-lineup channel with a DVB tuning info at the
            ' guide Lcn. For example, guide channel Lcn 7 maps to the first merged channel tuned
            ' at Lcn 7.
            scannedChannel = FindMatchingChannelInLineup(mainLineup, ch, lcnMatcher)
            If scannedChannel Is Nothing Then
                Common.Log.Debug("Attempting to Map QuareTor channel {0} Lcn {1} - no secondary match", ch.channelName, ch.channelLcn)
                Continue For
            End If

            Dim mc As MergedChannel = TryCast(scannedChannel, MergedChannel)

            If mc Is Nothing Then
                Common.Log.Debug("Attempting to Map QuareTor channel {0} Lcn {1} - not a merged channel", ch.channelName, ch.channelLcn)
                Continue For
            End If

            ' Channels the user blocked, disabled or hid are left unmapped.
            If mc.UserBlockedState = UserBlockedState.Blocked OrElse mc.UserBlockedState = UserBlockedState.DisabledByDefault Then
                Common.Log.Debug("Attempting to Map QuareTor channel {0} Lcn {1} - blocked or disabled", ch.channelName, ch.channelLcn)
                Continue For
            End If

            If mc.ChannelType = ChannelType.UserHidden Then
                Common.Log.Debug("Attempting to Map QuareTor channel {0} Lcn {1} - user hidden", ch.channelName, ch.channelLcn)
                Continue For
            End If

            Try
                ' The channel is remapped only when its primary channel is not already the
                ' QuareTor channel.
                If mc.PrimaryChannel Is Nothing OrElse mc.PrimaryChannel.Id <> quareTorChannel.Id Then
                    Common.Log.Info("Mapping QuareTor channel {0} to Scanned Channel {1} Lcn {2}", ch.channelName, mc.Service.CallSign, ch.channelLcn)
                    mc.AddChannelListings(quareTorChannel)
                    mc.ChannelType = ChannelType.Merged
                    mc.FullMerge()
                    mc.Update()
                    mainLineup.NotifyChannelUpdated(mc)
                Else
                    Common.Log.Debug("Mapping QuareTor channel {0} to Scanned Channel {1} Lcn {2} - already mapped", ch.channelName, mc.Service.CallSign, ch.channelLcn)
                End If
            Catch ex As Exception
                Common.Log.Exception(ex, Logger.LogLevels.Error)
            End Try
        Next

        ' The lineup-wide update event, cache clear and refresh happen once after the loop, not
        ' once per channel.
        mainLineupMerged = DirectCast(mainLineup, MergedLineup)
        If mainLineupMerged IsNot Nothing Then
            mainLineupMerged.RaiseLineupUpdatedEvent()
            mainLineupMerged.ClearChannelCache()
            mainLineupMerged.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns only the DVB tuning infos of the channel, or an empty list when it has none.
    ''' </summary>
    Private Function GetDvbTuningInfo(ByVal ch As Channel) As List(Of DvbTuningInfo)
        Dim list As New List(Of DvbTuningInfo)

        Dim infos As TuningInfos = ch.TuningInfos
        If infos.Empty Then
            Return list
        End If

        Dim dvb As DvbTuningInfo
        For Each x As TuningInfo In infos
            dvb = TryCast(x, DvbTuningInfo)
            If dvb IsNot Nothing Then list.Add(dvb)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Produces the XML that Update posts. The username is stored Base64-encoded from UTF-8 bytes.
    ''' Each DVB tuning info with a service name and positive onid, nid, tsid, sid and Lcn yields
    ''' one channel element with its name, ids, frequency and signal quality. No username, no
    ''' scanned lineup or no channels gives an empty string, which Update treats as nothing to post.
    ''' </summary>
    Private Function WriteScannedChannels(ByVal username As String) As String
        If String.IsNullOrEmpty(username) Then Return String.Empty

        Dim lineup As Lineup = GetScannedLineup()
        If lineup Is Nothing Then Return String.Empty
        Dim channels As Microsoft.MediaCenter.Guide.Channels = lineup.UncachedChannels
        If channels Is Nothing OrElse channels.Count = 0 Then
            Return String.Empty
        End If

        ' Utf8StringWriter makes the XML declaration say utf-8 instead of StringWriter's default
        ' utf-16.
        Dim sw As New Utf8StringWriter()
        Dim settings As New XmlWriterSettings()
        settings.Encoding = Encoding.UTF8
        settings.Indent = True
        Dim xmlWriter As XmlWriter = XmlWriter.Create(sw, settings)
        xmlWriter.WriteStartDocument(True)
        xmlWriter.WriteStartElement("scanned_channels")
        xmlWriter.WriteAttributeString("username", Convert.ToBase64String(Encoding.UTF8.GetBytes(username)))

        Dim tuningInfos As List(Of DvbTuningInfo)

        ' An error part way through keeps the elements already written, and the document is still
        ' closed and returned below.
        Try
            For Each Channel As Channel In lineup.UncachedChannels
                If Channel Is Nothing Then Continue For
                If Channel.Service Is Nothing Then Continue For

                tuningInfos = GetDvbTuningInfo(Channel)
                If tuningInfos Is Nothing OrElse tuningInfos.Count = 0 Then Continue For

                For Each ti As DvbTuningInfo In tuningInfos
                    If String.IsNullOrEmpty(Channel.Service.Name) = False Then
                        If ti.Onid > 0 AndAlso ti.Nid > 0 AndAlso ti.Tsid > 0 AndAlso ti.Sid > 0 AndAlso ti.Lcn > 0 Then
                            xmlWriter.WriteStartElement("channel")
                            xmlWriter.WriteAttributeString("channel_name", Channel.Service.Name)
                            xmlWriter.WriteAttributeString("onid", Convert.ToString(ti.Onid))
                            xmlWriter.WriteAttributeString("nid", Convert.ToString(ti.Nid))
                            xmlWriter.WriteAttributeString("tsid", Convert.ToString(ti.Tsid))
                            xmlWriter.WriteAttributeString("sid", Convert.ToString(ti.Sid))
                            xmlWriter.WriteAttributeString("lcn", Convert.ToString(ti.Lcn))
                            xmlWriter.WriteAttributeString("freq_khz", Convert.ToString(ti.Frequency))
                            xmlWriter.WriteAttributeString("signal_quality", Convert.ToString(ti.SignalQuality))
                            xmlWriter.WriteEndElement()
                        End If
                    End If
                Next
            Next
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        xmlWriter.WriteEndElement()
        xmlWriter.WriteEndDocument()
        xmlWriter.Flush()

        Return sw.ToString()

    End Function

    ''' <summary>
    ''' Downloads the URL into the app's cache folder and returns the local path, creating the
    ''' folder first if needed. It returns an empty string for an empty URL, a folder that cannot be
    ''' created, or a failed download.
    ''' </summary>
    Private Function CacheLocally(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return String.Empty

        Dim cacheDir As String = Common.GetAppPath(Path.DirectorySeparatorChar & "cache")
        Dim di As New DirectoryInfo(cacheDir)
        If di Is Nothing Then Return String.Empty

        If di.Exists = False Then
            Try
                di.Create()
                di.Refresh()
            Catch ex As Exception
                Common.Log.Exception(ex, Logger.LogLevels.Error)
            End Try
            If di.Exists = False Then Return String.Empty
        End If

        ' The file name is the Base64 of the URL's UTF-16 bytes, with "/" written as "_", so the
        ' same URL always maps to the same file and a repeat download overwrites it.
        Dim filename As String = Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(url)).Replace("/", "_") & ".dat"
        Dim filepath As String = cacheDir & Path.DirectorySeparatorChar & filename

        'obtain the file..
        Try
            Using client As New WebClient
                client.DownloadFile(url, filepath)
            End Using
            Return filepath
        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' A StringWriter that reports UTF-8 as its encoding, so an XmlWriter over it declares utf-8.
    ''' </summary>
    Private Class Utf8StringWriter
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Copies in 16384-byte blocks (the upper bound 16383 gives 16384 elements) until Read returns
    ''' 0. A 40000-byte input is written as 16384, 16384 and 7232 bytes.
    ''' </summary>
    Public Shared Sub CopyTo(ByVal input As Stream, ByVal output As Stream)
        Dim len As Int32
        Dim buff(16383) As Byte
        Do
            len = input.Read(buff, 0, buff.Length)
            If len > 0 Then
                output.Write(buff, 0, len)
            End If
        Loop While len > 0
    End Sub

    ''' <summary>
    ''' Downloads QuareTor channel logos into the cache folder and points each service's logo at
    ''' the local copy. A failure on one logo does not stop the rest unless it escapes the inner
    ''' handler.
    ''' </summary>
    Private Sub CacheServiceLogos()
        Try
            Dim mainLineup As Lineup = GetMainLineup()
            If mainLineup Is Nothing Then
                'new EPG not yet online?
                Exit Sub
            End If

            For Each ch As Channel In mainLineup.UncachedChannels
                Dim mceService As Service = ch.Service
                If mceService Is Nothing Then Continue For

                Dim logo As GuideImage = mceService.LogoImage
                If logo Is Nothing Then Continue For
                Dim p As Provider = logo.Provider
                If p Is Nothing Then Continue For
                ' Only logos whose provider name contains "quaretor", ignoring case, are cached;
                ' other providers' logos are left pointing where they were.
                If p.Name.ToLower().Contains("quaretor") = False Then Continue For


                If mceService.LogoImage Is Nothing Then Continue For
                Dim serviceLogoUrl As String = mceService.LogoImage.AbsoluteUri
                If String.IsNullOrEmpty(serviceLogoUrl) Then Continue For
                ' Only http and https URLs are downloaded. A logo already pointing at a local file
                ' fails this test, so repeat runs do not fetch it again.
                If serviceLogoUrl.StartsWith("http") = False Then Continue For

                Dim remoteImageUri As Uri = Nothing
                If Uri.TryCreate(serviceLogoUrl, UriKind.Absolute, remoteImageUri) = False Then Continue For

                Dim absolutePath As String = remoteImageUri.AbsolutePath
                If String.IsNullOrEmpty(absolutePath) Then Continue For

                Dim elems = Split(absolutePath, "/")
                If elems.Length = 0 Then Continue For

                ' The cached file takes the last path segment of the URL, so ".../logos/abc.png"
                ' is saved as "abc.png". Two services whose logo URLs end in the same name share
                ' one cached file.
                Dim filename As String = elems(elems.Length - 1)
                Dim localImageUrl As Uri = Nothing
                Dim succeeded = Web.HttpGet(serviceLogoUrl,
                  Function(ByVal s As Stream) As Boolean
                      Try
                          Dim local As String = Common.GetAppPath(Common.PATH_LOGO_CACHE & Path.DirectorySeparatorChar & filename)
                          Using s1 As Stream = File.Create(local)
                              CopyTo(s, s1)
                              localImageUrl = New Uri(local)
                          End Using
                          Return True
                      Catch ex As Exception
                          Common.Log.Exception(ex, Logger.LogLevels.Error)
                      End Try
                      Return False
                  End Function)

                If succeeded Then
                    ' After a successful download, the service's logo is pointed at the local file
                    ' URI, and the channel and lineup are stored so the change is kept.
                    mceService.Update(Sub() mceService.LogoImage.ImageUrl = localImageUrl.AbsoluteUri)
                    ch.Update()
                    mainLineup.Update()
                End If
            Next

        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the service of the first channel whose type is Inband, or Nothing when the list is
    ''' null, empty or has no inband channel.
    ''' </summary>
    Private Function FindBestInbandService(ByVal channels As Microsoft.MediaCenter.Guide.Channels) As Service

        If channels Is Nothing OrElse channels.Count() = 0 Then Return Nothing

        For Each chan As Channel In channels
            If chan Is Nothing Then Continue For
            If chan.Service Is Nothing Then Continue For

            If chan.ChannelType = ChannelType.Inband Then Return chan.Service
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adjusts one guide entry to the times of the matching program, matched by title and episode,
    ''' among the inband service's entries for the next four hours. The neighbours are looked up on
    ''' the inband service around the guide entry's times. For example, guide 20:00-21:00 against
    ''' inband 20:05-21:02 moves the entry to 20:05-21:02, ends the neighbour held in after at 20:05
    ''' and starts the one held in before at 21:02.
    ''' </summary>
    Private Sub ApplyInbandShowTimes(ByRef entry As ScheduleEntry, ByRef channels As Microsoft.MediaCenter.Guide.Channels)
        Dim s As Service = FindBestInbandService(channels)
        If s Is Nothing Then Return

        Dim b As ScheduleEntry()
        b = s.GetScheduleEntriesBetween(Date.UtcNow, Date.UtcNow.AddHours(4))
        If b Is Nothing OrElse b.Count = 0 Then Return

        Dim z As ProgramMatcher
        z = New ProgramMatcher
        z.MatchTitleEpisode = True

        Dim changes As New HashSet(Of ScheduleEntry)

        For Each x As ScheduleEntry In b
            Dim before As ScheduleEntry
            Dim after As ScheduleEntry
            before = s.GetScheduleEntryAfter(entry.EndTime)
            ' Skips the comparison when the looked-up neighbour is the guide entry itself.
            If before IsNot Nothing AndAlso before.Id = entry.Id Then Continue For 'error - will get the Ice Task..
            after = s.GetScheduleEntryBefore(entry.StartTime)
            If after IsNot Nothing AndAlso after.Id = entry.Id Then Continue For
            If z.CheckIfProgramsMatch(x, entry, before) Then
                If x.StartTime <> entry.StartTime Then
                    entry.StartTime = x.StartTime
                    changes.Add(entry)
                    If after IsNot Nothing Then
                        after.EndTime = x.StartTime
                        changes.Add(after)
                    End If
                End If

                If x.EndTime <> entry.EndTime Then
                    entry.EndTime = x.EndTime
                    changes.Add(entry)
                    If before IsNot Nothing Then
                        before.StartTime = x.EndTime
                        changes.Add(before)
                    End If
                End If
            End If
        Next

        ' Changed entries are gathered in a HashSet first, so an entry moved at both ends is
        ' stored once.
        If changes.Count > 0 Then
            For Each y As ScheduleEntry In changes
                entry = y
                Common.Log.Info("Adjusting start/end times for {0} - start:{1} end:{2}", entry.Program.Title, entry.StartTime, entry.EndTime)
                entry.Update()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the inband adjustment to every entry in the next four hours on main-lineup channels
    ''' whose listings were mapped by the user and that have secondary channels; the inband service
    ''' is sought among those secondary channels.
    ''' </summary>
    Private Sub ApplyInbandShowTimes()
        Dim mainLineup As Lineup = GetMainLineup()
        If mainLineup Is Nothing Then
            'new EPG not yet online?
            Exit Sub
        End If

        For Each ch As Channel In mainLineup.UncachedChannels
            Dim Service As Service = ch.Service
            If Service Is Nothing Then Continue For
            Dim mc As MergedChannel = DirectCast(ch, MergedChannel)
            If mc Is Nothing Then Continue For
            If mc.HasUserMappedListings = False Then Continue For
            If mc.IsSecondaryChannelListEmpty() Then Continue For

            Dim t As ScheduleEntry()
            t = Service.GetScheduleEntriesBetween(Date.UtcNow, Date.UtcNow.AddHours(4))

            If t Is Nothing OrElse t.Count = 0 Then Continue For

            For Each n As ScheduleEntry In t
                ApplyInbandShowTimes(n, mc.SecondaryChannels)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Tells the Windows Search indexer that items changed, via the helper, and logs any failure.
    ''' Update calls it on the "next_reindex" timeout and LoadEpg after a successful import.
    ''' </summary>
    Private Sub TriggerReindex()

        Common.Log.Debug("Triggering reindex..")
        Try
            Using searchHelper As New WDSHelper()
                searchHelper.NotifyIndexerItemsChanged()
            End Using
        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the merged channels with this channel number that have a service and a lineup and
    ''' are visible, unblocked, not hidden and not disabled. On an error the result holds whatever
    ''' was collected before it. More than one match is logged at Debug.
    ''' </summary>
    Private Function MceChannelsWithId(ByVal number As Long) As IEnumerable(Of MergedChannel)
        Dim lcnMatch As New List(Of MergedChannel)
        Try
            'QuareTor channels are mapped into the Lineup with provider = QuareTor Pty Ltd
            Using channels As New MergedChannels(OurObjectStore)
                For Each ch As MergedChannel In channels

                    'ignore channels we can't rely on or can't watch
                    If ch.Service Is Nothing Then Continue For
                    If ch.Number <> number Then Continue For
                    If ch.IsBlocked Then Continue For
                    If ch.ChannelType = ChannelType.UserHidden Then Continue For
                    If ch.ChannelType = ChannelType.UnavailableFromProvider Then Continue For
                    If ch.Visibility <> ChannelVisibility.Available Then Continue For
                    If ch.UserBlockedState = UserBlockedState.Blocked Then Continue For
                    If ch.UserBlockedState = UserBlockedState.DisabledByDefault Then Continue For
                    If ch.Lineup Is Nothing Then Continue For

                    lcnMatch.Add(ch)
                Next
            End Using

            If lcnMatch.Count > 1 Then
                Common.Log.Debug("There {0} {1} matching {2} for channel number {3}",
                   CStr(IIf(lcnMatch.Count = 1, "is", "are")),
                   lcnMatch.Count,
                   CStr(IIf(lcnMatch.Count = 1, "channel", "channels")),
                   number
               )
            End If

        Catch ex As System.Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

        Return lcnMatch
    End Function

    ''' <summary>
    ''' Adopts recordings scheduled in Media Center between a day ago and ten days ahead that are
    ''' waiting for series resolution. Those whose request did not originate from QUARETOR_PROVIDER
    ''' and whose id is not yet tracked become tasks. Tracked keys whose requested program no longer
    ''' exists are then purged.
    ''' </summary>
    Private Sub CheckLocallyScheduled()

        'process any new items from the MCEScheduler
        'find new requests
        For Each sevt As ScheduleEvent In _scheduler.GetScheduleEvents(Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(10), ScheduleEventStates.WaitingForParentSeriesResolution)
            Select Case sevt.State
                Case ScheduleEventStates.WaitingForParentSeriesResolution
                    If sevt.GetScheduleRequest().OriginatorId = QUARETOR_PROVIDER Then
                        'assigned by and managed by QuareTor
                    ElseIf IceCache.ScheduledRequests.GetTask(sevt.Id) IsNot Nothing Then
                        'MediaCenter created this task..
                    Else
                        'new task created by something else..
                        Dim task As SchedulerTask = CreateTaskForScheduleEvent(sevt)
                        If task IsNot Nothing Then
                            'track it internally..
                            IceCache.ScheduledRequests.Add(New ScheduledRequest(sevt.Id, task))
                            IceCache.ScheduledRequests.Save()
                            RaiseTaskScheduled(task)
                        End If
                    End If
            End Select
        Next

        'detect local processing errors..
        Dim zombies As New List(Of String)
        Using requests As New RequestedPrograms(Util.DefaultObjectStore)
            For Each q As ScheduledRequest In IceCache.ScheduledRequests
                Dim request As RequestedProgram = requests.WithUId(q.Key)
                If request Is Nothing Then
                    zombies.Add(q.Key)
                End If
            Next
        End Using

        Dim purgeCount As Integer = 0
        For Each key As String In zombies
            Common.Log.Debug("purging {0}", key)
            IceCache.ScheduledRequests.Remove(key)
            purgeCount = purgeCount + 1
        Next
        ' The tracked list is saved only when at least one key was purged.
        If purgeCount > 0 Then
            IceCache.ScheduledRequests.Save()
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Double-checked open: the lock is taken only while the store is missing or disposed, and the
    ''' check is repeated inside it. An open failure is swallowed and the current field is returned,
    ''' which IsConfigured treats as not ready while it is Nothing.
    ''' </summary>
    Private ReadOnly Property OurObjectStore() As ObjectStore
        Get
            Try
                If _store Is Nothing OrElse _store.IsDisposed Then
                    SyncLock Me
                        If _store Is Nothing OrElse _store.IsDisposed Then
                            _store = ObjectStore.Open(QUARETOR_PROVIDER, QUARETOR_PASSWORD)
                            Common.Log.Debug("opened the object store..")
                        End If
                    End SyncLock
                End If
            Catch ex As System.Exception
            End Try

            Return _store
        End Get
    End Property

    ''' <summary>
    ''' Creating the schedule and attaching OnScheduleEventStateChanged happen together under the
    ''' lock, so the handler is attached once per schedule. A failed creation leaves the field
    ''' Nothing and is retried on the next read.
    ''' </summary>
    Private ReadOnly Property OurEventSchedule() As EventSchedule
        Get
            Try
                If _scheduler Is Nothing Then
                    SyncLock Me
                        If _scheduler Is Nothing Then
                            _scheduler = New EventSchedule()
                            AddHandler _scheduler.ScheduleEventStateChanged, AddressOf OnScheduleEventStateChanged
                            Common.Log.Debug("created the event scheduler..")
                        End If
                    End SyncLock
                End If
            Catch ex As System.Exception
                Common.Log.Exception(ex, Logger.LogLevels.Debug)
            End Try

            Return _scheduler
        End Get
    End Property

    Private ReadOnly Property DefaultSoftPrePadding As Integer
        Get
            'http://technet.microsoft.com/en-us/library/cc731777(WS.10).aspx
            Return 0 - CInt(My.Computer.Registry.GetValue(VideoSettingsKey, "RecordingSoftPrePadding", -120))
        End Get
    End Property

    Private ReadOnly Property DefaultSoftPostPadding As Integer
        Get
            ' Soft post-padding in seconds, 180 when the registry value is absent.
            Return My.Computer.Registry.GetValue(VideoSettingsKey, "RecordingSoftPostPadding", 180)
        End Get
    End Property

    Private ReadOnly Property DefaultHardPrePadding As Integer
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property DefaultHardPostPadding As Integer
        Get
            Return 0
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Periodic work, run only once IsConfigured passes, in order: Windows Search registration,
    ''' timed inband disabling, timed reindex, adoption of locally scheduled recordings when a
    ''' device exists, and a one-off upload of scanned channels.
    ''' </summary>
    Public Overrides Sub Update()
        If IsConfigured() = False Then Return

        'windows 7 requires windows search to be registered..
        CheckSearchFunction()

        'disable inband loading - on episodic intervals..
        If TimeTable.Expired("next_disable_inband") Then
            DisableInBandGuide()
            TimeTable.SetTimeout("next_disable_inband", INBAND_CHECK_INTERVAL, True)
        End If

        'reindex - when asked by the Tools tab links, or once a day..
        If TimeTable.Expired("next_reindex") Then
            TriggerReindex()
            TimeTable.SetTimeout("next_reindex", REINDEX_INTERVAL, True)
        End If

        'process any new items from the MCEScheduler
        '(only possible for Live TV users, since they can schedule events using the QuareTor EPG
        ' without the guide gaining awareness of this, we can resolve the conflict in real-time)
        If IceCache.Devices.CurrentDevice IsNot Nothing Then
            CheckLocallyScheduled()
        End If

        'upload new channel/tuning_plan changes to the QuareTor server
        If UserSettings.ScannedChannelsPosted = False Then
            Try
                Dim scanned As String = WriteScannedChannels(UserSettings.Username)
                ' An empty channel list or a failed post returns without setting the flag. The
                ' upload is then tried again on a later Update.
                If scanned = "" OrElse Not Web.HttpPostString(Common.GetDvbUrl(), scanned, "application/xml") Then Return
                ' The flag is set only after a list is posted, so a failed or not yet possible
                ' upload is retried on a later Update.
                UserSettings.ScannedChannelsPosted = True
                UserSettings.SaveAll()
            Catch ex As Exception
                Common.Log.Exception(ex, Logger.LogLevels.Error)
            End Try
        End If

    End Sub

#End Region

End Class
