Imports System.Net
Imports System.Threading

''' <summary>
''' The Media Center jobs, run through MediaCenter_Win7 (and Client for the check) against the
''' Media Center stand-in's store in a temp file, with the guide served from 127.0.0.1.
''' </summary>
Public Class MediaCenterTests
    Implements IDisposable

    Private ReadOnly _store As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
    Private ReadOnly _guide As New HttpListener()
    Private ReadOnly _events As New List(Of String)
    Private ReadOnly _upcoming As Date = Date.UtcNow.Date.AddHours(Date.UtcNow.Hour + 2)
    Private _mxf As String

    Shared Sub New()
        IceLink.Globals.Log = Common.Log
    End Sub

    Public Sub New()
        Environment.SetEnvironmentVariable("MEDIACENTER_STORE", _store)
        Dim port As Integer = 18000 + New Random().Next(2000)
        _guide.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
        _guide.Start()
        Dim server As New Thread(
            Sub()
                Try
                    While _guide.IsListening
                        Dim context As HttpListenerContext = _guide.GetContext()
                        Dim body As Byte() = Text.Encoding.UTF8.GetBytes(_mxf)
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    End While
                Catch ex As HttpListenerException
                End Try
            End Sub)
        server.IsBackground = True
        server.Start()
        SpecialSettings.OverrideEpgUrl = True
        SpecialSettings.EpgUrl = String.Format("http://127.0.0.1:{0}/cgi-bin/epg3/iceguide.cgi", port)
        UserSettings.ProxyType = ""
        IceCache.Channels.Clear()
        IceCache.Channels.Add(Channel(102, 2, "QuareTor Two"))
        IceCache.ScheduledRequests.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _guide.Close()
        SpecialSettings.OverrideEpgUrl = False
        Environment.SetEnvironmentVariable("MEDIACENTER_STORE", Nothing)
        File.Delete(_store)
    End Sub

    Private Shared Function Channel(id As UInteger, lcn As UShort, name As String) As ChannelInfo
        Dim ms As New MemoryStream()
        IceType.PutU32(ms, id)
        IceType.PutU16(ms, lcn)
        IceType.PutString(ms, name)
        IceType.PutString(ms, "")
        IceType.PutU16(ms, 0)
        IceType.PutString(ms, "")
        IceType.PutU16(ms, 0)
        IceType.PutU16(ms, 0)
        IceType.PutU16(ms, 0)
        ms.Position = 0
        Return New ChannelInfo(ms)
    End Function

    ' The server's guide for channel 102 (LCN 2): a news hour that has ended and a film to come.
    Private Function Guide() As String
        Return <MXF>
                   <Providers><Provider id="p1" name="QuareTor"/></Providers>
                   <With provider="p1">
                       <Affiliates><Affiliate uid="!Affiliate!QuareTor" name="QuareTor"/></Affiliates>
                       <Programs>
                           <Program id="1" uid="!Program!tp:NEWS1" title="Evening News"/>
                           <Program id="2" uid="!Program!tp:FILM2" title="Harbour Lights"/>
                       </Programs>
                       <Services><Service id="s1" uid="!Service!QuareTor!102" name="QuareTor Two" callSign="QuareTor Two" affiliate="!Affiliate!QuareTor"/></Services>
                       <ScheduleEntries service="s1">
                           <ScheduleEntry program="1" startTime=<%= _upcoming.AddHours(-5).ToString("s") %> duration="3600"/>
                           <ScheduleEntry program="2" startTime=<%= _upcoming.ToString("s") %> duration="5400"/>
                       </ScheduleEntries>
                       <Lineups>
                           <Lineup id="l1" uid="!Lineup!QuareTor" name="QuareTor">
                               <channels><Channel uid="!Channel!QuareTor!102_2" lineup="l1" service="s1" number="2"/></channels>
                           </Lineup>
                       </Lineups>
                   </With>
               </MXF>.ToString()
    End Function

    Private Function Store() As XElement
        Return XElement.Load(_store)
    End Function

    Private Sub EditStore(edit As Action(Of XElement))
        Dim root As XElement = Store()
        edit(root)
        root.Save(_store & ".edit")
        File.Replace(_store & ".edit", _store, Nothing)
    End Sub

    Private Shared Function RecordTask(start As Date, minutes As Integer) As SchedulerTask
        Dim timer As New SchedulerTimerTaskData()
        timer.channelId = 102
        timer.startTime.FromDateTime(start)
        timer.duration.Hour = minutes \ 60
        timer.duration.Minute = minutes Mod 60
        Dim task As New SchedulerTask()
        task.TaskData = timer
        task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_RECORD
        task.ActionData = New SchedulerTaskRecordActionData()
        Return task
    End Function

    Private Sub Note(text As String)
        SyncLock _events
            _events.Add(text)
        End SyncLock
    End Sub

    Private Function Noted(text As String) As Boolean
        Return SpinWait.SpinUntil(Function()
                                      SyncLock _events
                                          Return _events.Contains(text)
                                      End SyncLock
                                  End Function, 10000)
    End Function

    ' Configured, with the guide loaded, and its task events noted.
    Private Function MediaCenterWithGuide() As MediaCenter_Win7
        Dim mc As New MediaCenter_Win7()
        AddHandler mc.OnTaskScheduled, Sub(t) Note("Scheduled " & t.Uid)
        AddHandler mc.OnTaskRecording, Sub(t) Note("Recording " & t.Uid)
        AddHandler mc.OnTaskCancelled, Sub(t) Note("Cancelled " & t.Uid)
        AddHandler mc.OnTaskFailed, Sub(t, message) Note("Failed " & message)
        AddHandler mc.OnTaskDeferred, Sub(t) Note("Deferred " & t.Uid)
        Assert.True(mc.IsConfigured())
        _mxf = Guide()
        Assert.Equal(QuareTor.Interactive.MediaCenter.EpgLoadStatus.LoadSuccess, mc.LoadEpg())
        Return mc
    End Function

    <Fact>
    Public Sub ClientCountsMediaCenterConfiguredUntilItIsNot()
        Dim client As New Client()
        AddHandler client.ClientEventOccurred, Sub(s, e) Note(e.EventId.ToString())
        Dim loop_ As New Thread(AddressOf client.Run)
        loop_.IsBackground = True
        loop_.Start()
        Try
            Assert.True(SpinWait.SpinUntil(Function() client.MediaCenterConfigured, 20000))
            Environment.SetEnvironmentVariable("MEDIACENTER_STORE", Nothing)
            client.WakeUp()
            Assert.True(Noted("MediaCenterUnconfigured"))
            Assert.False(client.MediaCenterConfigured)
        Finally
            client.Shutdown()
            loop_.Join(10000)
        End Try
    End Sub

    <Fact>
    Public Sub GuideIsImportedMappedByLcnWithInbandOff()
        Dim mc As MediaCenter_Win7 = MediaCenterWithGuide()
        Dim root As XElement = Store()
        Dim ours As XElement = root.<Channel>.Single(Function(c) c.@uid = "!Channel!QuareTor!102_2")
        Dim merged As XElement = root.<Channel>.Single(Function(c) c.@merged = "true" AndAlso c.@number = "2")
        Assert.Equal(ours.@id, merged.@primary)
        Assert.Equal("true", merged.@ignoreInband)
        Assert.Null(root.<Channel>.Single(Function(c) c.@merged = "true" AndAlso c.@number = "44").@ignoreInband)
        Assert.Equal(2, root.<ScheduleEntry>.Count())
        Assert.True(File.Exists(Common.GetAppPath("epg.mxf")))

        _mxf = "<empty/>"
        Assert.Equal(QuareTor.Interactive.MediaCenter.EpgLoadStatus.LoadNotRequired, mc.LoadEpg())

        ' a loader that writes much to its error stream still ends, and its exit code counts
        Dim windir As String = Environment.GetEnvironmentVariable("windir")
        Dim loader As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "ehome", "loadmxf.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(loader))
        File.WriteAllText(loader, "#!/bin/sh" & vbLf & "head -c 200000 /dev/zero | tr '\0' e >&2" & vbLf & "exit 3" & vbLf)
        Process.Start("chmod", "+x """ & loader & """").WaitForExit()
        Environment.SetEnvironmentVariable("windir", Path.GetDirectoryName(Path.GetDirectoryName(loader)))
        _mxf = Guide()
        Try
            Dim load As Tasks.Task(Of QuareTor.Interactive.MediaCenter.EpgLoadStatus) = Tasks.Task.Run(Function() mc.LoadEpg())
            Assert.True(load.Wait(30000))
            Assert.Equal(QuareTor.Interactive.MediaCenter.EpgLoadStatus.LoadDownloadFailed, load.Result)
        Finally
            Environment.SetEnvironmentVariable("windir", windir)
            Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(loader)), True)
        End Try
    End Sub

    <Fact>
    Public Sub RecordBooksGuideProgrammesFailsEndedOnesAndDefersUnknownOnes()
        Dim mc As MediaCenter_Win7 = MediaCenterWithGuide()
        Dim task As SchedulerTask = RecordTask(_upcoming, 90)
        mc.ScheduleRecording(task)
        Assert.True(Noted("Scheduled " & task.Uid))
        Dim booking As XElement = Store().<Booking>.Single()
        Assert.Equal("QuareTor Pty Ltd", booking.@originator)
        Assert.Equal(booking.@uid, IceCache.ScheduledRequests.GetKey(task))
        Assert.True(Noted("Recording " & task.Uid))

        mc.ScheduleRecording(RecordTask(_upcoming.AddHours(-5), 60))
        Assert.True(Noted("Failed in the past"))
        Dim unknown As SchedulerTask = RecordTask(_upcoming.AddDays(3), 30)
        mc.ScheduleRecording(unknown)
        Assert.True(Noted("Deferred " & unknown.Uid))
        Assert.Single(Store().<Booking>)
    End Sub

    <Fact>
    Public Sub ForgetCancelsTheBookingOrReportsAnUnbookedTaskCancelled()
        Dim mc As MediaCenter_Win7 = MediaCenterWithGuide()
        Dim task As SchedulerTask = RecordTask(_upcoming, 90)
        mc.ScheduleRecording(task)
        Assert.True(Noted("Recording " & task.Uid))
        task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_FORGET
        task.ActionData = New SchedulerTaskForgetActionData()
        mc.CancelRecording(task)
        Assert.True(Noted("Cancelled " & task.Uid))
        Assert.Empty(Store().<Booking>)

        Dim never As SchedulerTask = RecordTask(_upcoming, 90)
        never.TaskAction = SchedulerTask.SchedulerTaskAction.TA_FORGET
        mc.CancelRecording(never)
        SyncLock _events
            Assert.Contains("Cancelled " & never.Uid, _events)
        End SyncLock
    End Sub

    ' The Tools tab links expire next_reindex; the next Update tells the indexer, the one after it does not.
    <Fact>
    Public Sub UpdateReindexesOnceAfterAToolsLinkSetsTheTimer()
        Dim mc As New MediaCenter_Win7()
        Assert.True(mc.IsConfigured())
        UserSettings.ScannedChannelsPosted = True
        TimeTable.SetTimeout("next_reindex", 0, True)
        mc.Update()
        Assert.NotNull(Store().@indexerNotified)
        EditStore(Sub(root) root.@indexerNotified = Nothing)
        mc.Update()
        Assert.Null(Store().@indexerNotified)
    End Sub

    <Fact>
    Public Sub UpdateClearsInbandScansAdoptsAndPurgesBookingsAndPostsScannedChannelsOnce()
        Dim mc As MediaCenter_Win7 = MediaCenterWithGuide()
        IceCache.Devices.Clear()
        IceCache.Devices.AddUnique(New Device() With {.Id = 1, .Label = "Lounge PC"})
        IceCache.Devices.SetCurrentDevice("Lounge PC")
        IceCache.ScheduledRequests.Add(New ScheduledRequest("!Booking!gone", RecordTask(_upcoming, 90)))
        ' the booking's channel number 2 is also on a later channel that maps to no guide channel
        EditStore(Sub(root) root.Add(<Booking id="900" uid="!Guide!900" state="WaitingForParentSeriesResolution" originator="Media Center Guide"
                                         ChannelID="2" start=<%= _upcoming.ToString("s") & "Z" %> end=<%= _upcoming.AddMinutes(90).ToString("s") & "Z" %>/>,
                                     <Channel id="44" uid="!MergedChannel!2b" lineup="2" service="13" number="2" merged="true" primary="23"/>))
        TimeTable.SetTimeout("next_disable_inband", 0, True)
        Dim received As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim dvb As New QuareTorServer.StandInServer(received, 0)
        dvb.Start()
        UserSettings.ProxyType = UserSettings.PROXY_TYPE_MANUAL
        UserSettings.ProxyHost = "127.0.0.1"
        UserSettings.ProxyPort = CStr(dvb.Port)
        UserSettings.Username = "viewer1"
        UserSettings.Password = "tv2026"
        SpecialSettings.AcceptCertificates = True
        UserSettings.ScannedChannelsPosted = False
        Try
            mc.Update()
            mc.Update()
        Finally
            dvb.Stop()
            SpecialSettings.AcceptCertificates = False
            UserSettings.ProxyType = ""
        End Try
        Dim posted As String() = Directory.GetFiles(received, "scanned_channels_*", SearchOption.AllDirectories)
        Assert.Equal(4, XElement.Load(Assert.Single(posted)).<channel>.Count())

        Dim scan As XElement = Store().<ScanConfig>.Single()
        Assert.Equal({"None", "None", "None", "None"}, {scan.@locator, scan.@parasitic, scan.@periodic, scan.@userRun})
        Dim adopted As SchedulerTask = IceCache.ScheduledRequests.GetTask("!Guide!900")
        Assert.NotNull(adopted)
        Assert.True(Noted("Scheduled " & adopted.Uid))
        Assert.Null(IceCache.ScheduledRequests.GetTask("!Booking!gone"))
        IceCache.Devices.CurrentDevice = Nothing
    End Sub

End Class
