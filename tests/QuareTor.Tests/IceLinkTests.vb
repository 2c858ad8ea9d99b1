Public Class IceLinkTests

    Shared Sub New()
        IceLink.Globals.Log = New Logger(Path.GetTempFileName(), False, True)
    End Sub

    Private Shared Function RecordTask(channel As UInteger, start As DateTime, minutes As Integer) As SchedulerTask
        Dim timer As New SchedulerTimerTaskData()
        timer.channelId = channel
        timer.startTime.FromDateTime(start)
        timer.duration.Hour = minutes \ 60
        timer.duration.Minute = minutes Mod 60
        timer.duration.Second = 0
        Dim task As New SchedulerTask()
        task.TaskData = timer
        task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_RECORD
        task.ActionData = New SchedulerTaskRecordActionData()
        Return task
    End Function

    <Fact>
    Public Sub DateTimeAndStringsRoundTrip()
        Dim dt As New IceDateTime()
        dt.FromDateTime(New DateTime(2026, 12, 16, 20, 35, 9))
        Dim ms As New MemoryStream()
        dt.Write(ms)
        IceType.PutString(ms, "BBC One")
        IceType.PutString(ms, Nothing)
        ' 2 MJD bytes, then hours, minutes, seconds in BCD
        Assert.Equal({&H20, &H35, &H9}, ms.ToArray().Skip(2).Take(3).Select(Function(b) CInt(b)).ToArray())
        Assert.Equal(dt.Size(), 5L)
        ms.Position = 0
        Assert.Equal(New DateTime(2026, 12, 16, 20, 35, 9, DateTimeKind.Utc), New IceDateTime(ms).ToDateTime)
        Assert.Equal("BBC One", IceType.GetString(ms))
        Assert.Equal("", IceType.GetString(ms))
    End Sub

    <Fact>
    Public Sub SchedulerTasksReplyRoundTrip()
        Dim reply As New GetSchedulerTasksReply()
        Dim task As SchedulerTask = RecordTask(42, New DateTime(2026, 12, 17, 21, 0, 0), 90)
        reply.SchedulerTasks.Add(task)
        Dim ms As New MemoryStream()
        reply.Write(ms)
        Assert.Equal(reply.Size(), ms.Length)

        ms.Position = 0
        Dim back As New GetSchedulerTasksReply(ms)
        Assert.Equal(1, back.Count)
        Dim got As SchedulerTask = back.SchedulerTasks.First()
        Assert.Equal(task.Uid, got.Uid)
        Assert.Equal(CByte(SchedulerTask.SchedulerTaskAction.TA_RECORD), got.TaskAction)
        Dim timer = DirectCast(got.TaskData, SchedulerTimerTaskData)
        Assert.Equal(42UI, timer.channelId)
        Assert.Equal(New DateTime(2026, 12, 17, 21, 0, 0), timer.startTime.ToDateTime)
        Assert.Equal(90, timer.duration.TotalMinutes)
        Assert.IsType(Of SchedulerTaskRecordActionData)(got.ActionData)

        ' tasks made in one go still have uids of their own
        Assert.Equal(1000, Enumerable.Range(0, 1000).Select(Function(i) New SchedulerTask().Uid).Distinct().Count())
    End Sub

    ' A job without args keeps the next one in step, a status survives the outbox file (beside one
    ' without a job), a state request takes over 255 statuses, the state replies keep their header and
    ' count, and job uids go on past the 16-bit sequence.
    <Fact>
    Public Sub FilerMessagesAndOutboxRoundTrip()
        Dim reply As New GetFilerJobsReply()
        Dim copy As New FilerJob() With {.FilerOp = FilerJob.FilerOps.FO_COPY, .FilerArgs = New FilerCopyArgs() With {.SrcURL = "a", .DstUrl = "b"}}
        reply.FilerJobs.Add(New FilerJob())
        reply.FilerJobs.Add(copy)
        Dim ms As New MemoryStream()
        reply.Write(ms)
        Assert.Equal(reply.Size(), ms.Length)
        ms.Position = 0
        Dim back As IceTypeCollection(Of FilerJob) = New GetFilerJobsReply(ms).FilerJobs
        Assert.Equal(reply.FilerJobs.Select(Function(j) j.Uid), back.Select(Function(j) j.Uid))
        Assert.Equal("b", DirectCast(back.Last().FilerArgs, FilerCopyArgs).DstUrl)

        Dim file As String = Path.GetTempFileName()
        Dim outbox As New FilerOutbox()
        outbox.SetFilename(file)
        outbox.Post(copy, "Completed")
        outbox.Add(New JobStatus())
        outbox.Save()
        Dim loaded As New FilerOutbox()
        loaded.SetFilename(file)
        loaded.Load()
        Assert.Equal(copy.Uid, Assert.Single(loaded).job.Uid)

        Dim request As New SendFilerStateRequest()
        For i As Integer = 1 To 256
            request.Add(New JobStatus(copy, "Sent"))
        Next
        Assert.Equal(256, request.Count)

        ms = New MemoryStream()
        Dim state As New SendFilerStateReply() With {.Waitingjobs = 3}
        state.Write(ms)
        Assert.Equal(state.Size(), ms.Length)
        ms.Position = 0
        Assert.Equal(3, New SendFilerStateReply(ms).Waitingjobs)
        Assert.Equal(3, New SendSchedulerStateReply() With {.WaitingTasks = 3}.WaitingTasks)

        For i As Integer = 1 To 70000
            FilerJob.NextUid()
        Next
    End Sub

    <Fact>
    Public Sub SchedulerStateRequestCarriesTheOutbox()
        Dim outbox As New SchedulerOutbox()
        Dim first As SchedulerTask = RecordTask(1, Now, 30)
        outbox.Post(first, "Scheduled")
        outbox.Post(RecordTask(2, Now, 30), "Failed: in the past")
        outbox.Post(first, "Recording")
        Dim request As New SendSchedulerStateRequest()
        request.AddRange(outbox)
        Dim ms As New MemoryStream()
        request.Write(ms)
        Assert.Equal(request.Size(), ms.Length)

        ms.Position = 0
        Dim back As New SendSchedulerStateRequest(ms)
        Assert.Equal(2, back.Count)
        Assert.Equal({"Recording", "Failed: in the past"}, back.Statii.Select(Function(s) s.Message).ToArray())
        Assert.Equal(first.Uid, back.Statii.First().Task.Uid)
        Assert.Equal(ms.Length, ms.Position)
    End Sub

    <Fact>
    Public Sub ChannelsReplyReadFromBytes()
        Dim header As New GetChannelsReply()
        Dim ms As New MemoryStream()
        header.Write(ms)
        IceType.PutU32(ms, 1)
        IceType.PutU32(ms, 4164)
        IceType.PutU16(ms, 7)
        IceType.PutString(ms, "Seven")
        IceType.PutString(ms, "Freeview")
        IceType.PutU16(ms, 3)
        IceType.PutString(ms, "London")
        IceType.PutU16(ms, 9018)
        IceType.PutU16(ms, 4164)
        IceType.PutU16(ms, 4287)
        ms.Position = 0

        Dim reply As New GetChannelsReply(CType(ms, Stream))
        Assert.False(reply.ErrorExists)
        Dim channel As ChannelInfo = Assert.Single(reply.Channels)
        Assert.Equal(7UI, channel.channelLcn)
        Assert.Equal("Seven", channel.channelName)
        Assert.Equal(4164UI, channel.channelId)
        Assert.Equal(ms.Length, ms.Position)
    End Sub

    <Fact>
    Public Sub OutboxSurvivesSaveAndLoad()
        Dim file As String = Path.GetTempFileName()
        Dim outbox As New SchedulerOutbox()
        outbox.SetFilename(file)
        Dim task As SchedulerTask = RecordTask(5, New DateTime(2026, 12, 18, 6, 30, 0), 45)
        outbox.Post(task, "Scheduled")
        outbox.Save()

        Dim loaded As New SchedulerOutbox()
        loaded.SetFilename(file)
        loaded.Load()
        Dim status As TaskStatus = Assert.Single(loaded)
        Assert.Equal("Scheduled", status.Message)
        Assert.Equal(task.Uid, status.Task.Uid)
        Assert.Equal(45, DirectCast(status.Task.TaskData, SchedulerTimerTaskData).duration.TotalMinutes)
    End Sub

End Class
