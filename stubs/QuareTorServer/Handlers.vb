' Stand-in for the QuareTor server: the pages it serves, each reply computed from the request and
' the '|'-separated text files in the data folder (users, devices, channels, programmes, tasks,
' versions; see the comments at their tops), read on each request. What it receives is written
' under received/: task_states.txt, ticket_<n>.txt, scanned_channels_<n>.xml.
Imports System.Globalization
Imports System.Xml

Partial Public Class StandInServer

    Private Class Programme
        Public Channel As UInteger
        Public Start As DateTime
        Public Minutes As Integer
        Public Title, Episode, Description As String

        ''' <summary>The programme's key: the MXF uid is "!Program!" and a task's URL "show:" before it.</summary>
        Public ReadOnly Property Key As String
            Get
                Return String.Format("qt:{0}.{1:yyyyMMddHHmm}", Channel, Start)
            End Get
        End Property
    End Class

    ''' <summary>The file's lines less comments and blanks, split at '|' into at least 10 fields.</summary>
    Private Function Table(name As String) As List(Of String())
        Dim rows As New List(Of String())
        If Not File.Exists(DataFile(name)) Then Return rows
        For Each line As String In File.ReadAllLines(DataFile(name))
            If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") Then Continue For
            Dim fields As New List(Of String)(line.Split("|"c).Select(Function(f) f.Trim()))
            While fields.Count < 10
                fields.Add("")
            End While
            rows.Add(fields.ToArray())
        Next
        Return rows
    End Function

    ''' <summary>"yyyy-MM-dd HH:mm" in UTC, or "HH:mm" for that time today (UTC).</summary>
    Private Shared Function ParseTime(text As String, day As DateTime) As DateTime
        If text.Length <= 5 Then Return day.Add(TimeSpan.ParseExact(text, "hh\:mm", CultureInfo.InvariantCulture))
        Return DateTime.SpecifyKind(DateTime.ParseExact(text, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture), DateTimeKind.Utc)
    End Function

    ''' <summary>The guide: a programme given by time of day airs today and tomorrow (UTC).</summary>
    Private Function Programmes() As List(Of Programme)
        Dim list As New List(Of Programme)
        Dim today As DateTime = DateTime.UtcNow.Date
        For Each p As String() In Table("programmes.txt")
            For Each day As DateTime In If(p(1).Length <= 5, {today, today.AddDays(1)}, {today})
                list.Add(New Programme With {.Channel = CUInt(p(0)), .Start = ParseTime(p(1), day), .Minutes = CInt(p(2)),
                                             .Title = p(3), .Episode = p(4), .Description = p(5)})
            Next
        Next
        Return list.OrderBy(Function(x) x.Start).ToList()
    End Function

    ''' <summary>
    ''' Nothing when the Basic login names a user with that password (user is set), else the 401
    ''' answer; a lapsed user gets 403 with special instructions unless lapsed users are allowed.
    ''' </summary>
    Private Function Authorise(req As Request, allowLapsed As Boolean, ByRef user As String) As Response
        Dim login As String = BasicLogin(req, "Authorization")
        Dim record As String() = Table("users.txt").FirstOrDefault(Function(u) login = u(0) & ":" & u(1))
        If record Is Nothing Then
            Dim res As Response = Text(401, "Unauthorized", "invalid username or password")
            res.Headers("WWW-Authenticate") = "Basic realm=""QuareTor"""
            Return res
        End If
        user = record(0)
        If record(2) = "1" AndAlso Not allowLapsed Then
            Return Text(403, "Forbidden", String.Format("safe=1|notify_user=1|msg={0}", record(3)))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' When any user has a proxy login, requests in proxy form must give one of them (domain\user
    ''' is taken as user); else 407.
    ''' </summary>
    Private Function CheckProxyLogin(req As Request) As Response
        Dim logins As List(Of String) = Table("users.txt").Select(Function(u) u(4)).Where(Function(l) l <> "").ToList()
        If logins.Count = 0 Then Return Nothing
        Dim given As String = BasicLogin(req, "Proxy-Authorization")
        If given IsNot Nothing AndAlso logins.Contains(given.Substring(given.IndexOf("\"c) + 1)) Then Return Nothing
        Dim res As Response = Text(407, "Proxy Authentication Required", "proxy login required")
        res.Headers("Proxy-Authenticate") = "Basic realm=""QuareTor proxy"""
        Return res
    End Function

    ''' <summary>The user's devices as a plist, as webpimpdevices.cgi?op=get_devices&amp;format=plist.</summary>
    Private Function GetDevices(req As Request) As Response
        Dim user As String = Nothing
        Dim denied As Response = Authorise(req, False, user)
        If denied IsNot Nothing Then Return denied
        Return Xml(Sub(w)
                       w.WriteStartElement("plist")
                       w.WriteAttributeString("version", "1.0")
                       w.WriteStartElement("dict")
                       w.WriteElementString("key", "return_code")
                       w.WriteElementString("integer", "0")
                       w.WriteElementString("key", "devices")
                       w.WriteStartElement("array")
                       For Each d As String() In Table("devices.txt").Where(Function(x) x(0) = user)
                           w.WriteStartElement("dict")
                           w.WriteElementString("key", "id")
                           w.WriteElementString("integer", d(1))
                           For Each pair In {"label", "manufacturer", "model"}.Zip({d(2), d(3), d(4)}, Function(k, v) {k, v})
                               w.WriteElementString("key", pair(0))
                               w.WriteElementString("string", pair(1))
                           Next
                           w.WriteEndElement()
                       Next
                   End Sub)
    End Function

    ''' <summary>The IceLink service: get_channels, get_scheduler_tasks and send_scheduler_state.</summary>
    Private Function PimpServer(req As Request) As Response
        Dim user As String = Nothing
        Dim denied As Response = Authorise(req, False, user)
        If denied IsNot Nothing Then Return denied
        Dim body As New MemoryStream(req.Body)
        Dim device As UShort = IceType.GetU16(body)
        body.Position = 0
        Dim header As New Message(CType(body, Stream))
        body.Position = 0
        Dim out As New MemoryStream()
        Select Case header.messageType And Message.MT_MESSAGE_TYPE_MASK
            Case Message.MT_GET_CHANNELS
                Dim request As New GetChannelsRequest()
                request.Read(body)
                ' the reply's body, count and channels, in the order ChannelInfo reads them
                Dim channels As List(Of String()) = Table("channels.txt")
                Dim reply As New GetChannelsReply()
                reply.Write(out)
                IceType.PutU32(out, CUInt(channels.Count))
                For Each c As String() In channels
                    IceType.PutU32(out, CUInt(c(0)))
                    IceType.PutU16(out, CUShort(c(1)))
                    IceType.PutString(out, c(2))
                    IceType.PutString(out, c(3))
                    IceType.PutU16(out, CUShort(c(4)))
                    IceType.PutString(out, c(5))
                    IceType.PutU16(out, CUShort(c(6)))
                    IceType.PutU16(out, CUShort(c(7)))
                    IceType.PutU16(out, CUShort(c(8)))
                Next
            Case Message.MT_GET_SCHEDULER_TASKS
                Dim request As New GetSchedulerTasksRequest()
                request.Read(body)
                Dim reply As New GetSchedulerTasksReply()
                reply.SchedulerTasks.AddRange(TasksAfter(user, device, request.LastTaskUID))
                reply.Write(out)
            Case Message.MT_SEND_SCHEDULER_STATE
                Dim request As New SendSchedulerStateRequest(CType(body, Stream))
                Dim lines As New StringBuilder()
                For Each status As TaskStatus In request.Statii
                    lines.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}|{1}|{2}|{3}|{4}|{5}|{6}{7}", DateTime.Now, user, device, status.Task.Uid,
                                       SchedulerTask.TaskStateDescription(status.Task.TaskState),
                                       SchedulerTask.TaskActionDescription(status.Task.TaskAction), status.Message, Environment.NewLine)
                Next
                SyncLock _lock
                    File.AppendAllText(DataFile("received/task_states.txt"), lines.ToString())
                End SyncLock
                Dim reply As New SendSchedulerStateReply()
                reply.Write(out)
            Case Else
                Return Text(400, "Bad Request", "unsupported IceLink message " & Message.MessageTypeDescription(header.messageType))
        End Select
        Return New Response With {.Status = 200, .Reason = "OK", .ContentType = "application/octet-stream", .Body = out.ToArray()}
    End Function

    ''' <summary>
    ''' The user's tasks for this device (or any, "*") that come after the one with lastUid, at most
    ''' 255. A forget line may give only its uid: the rest comes from the record line.
    ''' </summary>
    Private Function TasksAfter(user As String, device As UShort, lastUid As ULong) As List(Of SchedulerTask)
        Dim all As List(Of String()) = Table("tasks.txt")
        Dim mine As List(Of String()) = all.Where(Function(t) t(0) = user AndAlso (t(1) = "*" OrElse t(1) = CStr(device))).ToList()
        ' A forget shares its record's uid, so the line last sent (received/last_sent.txt) tells
        ' which of the two the client had; without it, the first line with the uid.
        Dim from As Integer = mine.FindIndex(Function(t) lastUid <> 0 AndAlso CULng(t(2)) = lastUid) + 1
        Dim sent As String() = Table("received/last_sent.txt").LastOrDefault(Function(r) r(0) = user AndAlso r(1) = CStr(device) AndAlso r(2) = CStr(lastUid))
        If sent IsNot Nothing AndAlso CInt(sent(3)) < mine.Count AndAlso CULng(mine(CInt(sent(3)))(2)) = lastUid Then from = CInt(sent(3)) + 1
        Dim guide As List(Of Programme) = Programmes()
        Dim tasks As New List(Of SchedulerTask)
        For Each t As String() In mine.Skip(from).Take(255)
            Dim forget As Boolean = t(3).ToLowerInvariant() = "forget"
            Dim timer As String() = If(t(4) <> "", t, all.First(Function(r) r(2) = t(2) AndAlso r(4) <> ""))
            Dim start As DateTime = ParseTime(timer(5), DateTime.UtcNow.Date)
            Dim minutes As Integer = CInt(timer(6))
            Dim data As New SchedulerTimerTaskData()
            data.channelId = CUInt(timer(4))
            data.startTime.FromDateTime(start)
            data.duration.Hour = minutes \ 60
            data.duration.Minute = minutes Mod 60
            data.duration.Second = 0
            ' laid out as SchedulerTask reads it, so the queue's uid is kept
            Dim ms As New MemoryStream()
            IceType.PutU64(ms, CULng(t(2)))
            IceType.PutU8(ms, SchedulerTask.SchedulerTaskState.TS_NEW)
            IceType.PutU8(ms, SchedulerTask.SchedulerTaskType.TT_TIMER)
            data.Write(ms)
            If forget Then
                IceType.PutU8(ms, SchedulerTask.SchedulerTaskAction.TA_FORGET)
            Else
                IceType.PutU8(ms, SchedulerTask.SchedulerTaskAction.TA_RECORD)
                Dim show As Programme = guide.FirstOrDefault(Function(p) p.Channel = data.channelId AndAlso p.Start = start)
                IceType.PutString(ms, If(show Is Nothing, "", "show:" & show.Key))
            End If
            ms.Position = 0
            tasks.Add(New SchedulerTask(CType(ms, Stream)))
        Next
        If tasks.Count > 0 Then
            SyncLock _lock
                File.AppendAllText(DataFile("received/last_sent.txt"), String.Format("{0}|{1}|{2}|{3}{4}", user, device, tasks.Last().Uid, from + tasks.Count - 1, Environment.NewLine))
            End SyncLock
        End If
        Return tasks
    End Function

    ''' <summary>
    ''' The guide as MXF, or &lt;empty/&gt; when neither channels nor programmes changed after
    ''' last_mod (local yyyyMMddHmmss, the hour one or two digits); the daily programmes change at
    ''' midnight UTC.
    ''' </summary>
    Private Function GetGuide(req As Request) As Response
        Dim user As String = Nothing
        Dim denied As Response = Authorise(req, False, user)
        If denied IsNot Nothing Then Return denied
        Dim changed As DateTime = {File.GetLastWriteTimeUtc(DataFile("channels.txt")), File.GetLastWriteTimeUtc(DataFile("programmes.txt")), DateTime.UtcNow.Date}.Max()
        Dim lastMod As String = Nothing
        If req.Query.TryGetValue("last_mod", lastMod) Then
            If lastMod.Length = 13 Then lastMod = lastMod.Insert(8, "0")
            Dim since As DateTime = DateTime.ParseExact(lastMod, "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal).ToUniversalTime()
            If since >= changed.AddTicks(-(changed.Ticks Mod TimeSpan.TicksPerSecond)) Then
                Return Xml(Sub(w) w.WriteElementString("empty", ""))
            End If
        End If
        Return Xml(AddressOf WriteMxf)
    End Function

    ''' <summary>
    ''' MXF as Media Center's loader reads it: provider, programmes, the QuareTor affiliate, a service
    ''' per channel, its schedule entries, and the lineup !Lineup!QuareTor with a channel
    ''' !Channel!QuareTor!&lt;id&gt;_&lt;lcn&gt; per service.
    ''' </summary>
    Private Sub WriteMxf(w As XmlWriter)
        Dim channels As List(Of String()) = Table("channels.txt")
        Dim guide As List(Of Programme) = Programmes()
        w.WriteStartElement("MXF")
        w.WriteAttributeString("version", "1.0")
        For Each part In {({"mcstore", "Microsoft.MediaCenter.Store", "Provider", "UId"}), ({"mcepg", "Microsoft.MediaCenter.Guide", "Lineup", "Channel", "Service", "ScheduleEntry", "Program", "Affiliate"})}
            w.WriteStartElement("Assembly")
            w.WriteAttributeString("name", part(0))
            w.WriteAttributeString("version", "6.0.6000.0")
            w.WriteStartElement("NameSpace")
            w.WriteAttributeString("name", part(1))
            For Each typeName As String In part.Skip(2)
                w.WriteStartElement("Type")
                w.WriteAttributeString("name", typeName)
                w.WriteEndElement()
            Next
            w.WriteEndElement()
            w.WriteEndElement()
        Next
        w.WriteStartElement("Providers")
        Element(w, "Provider", "id", "provider1", "name", "QuareTor", "displayName", "QuareTor Pty Ltd", "copyright", "QuareTor")
        w.WriteEndElement()
        w.WriteStartElement("With")
        w.WriteAttributeString("provider", "provider1")
        w.WriteStartElement("Programs")
        For i As Integer = 0 To guide.Count - 1
            Element(w, "Program", "id", "p" & (i + 1), "uid", "!Program!" & guide(i).Key, "title", guide(i).Title,
                    "episodeTitle", guide(i).Episode, "description", guide(i).Description)
        Next
        w.WriteEndElement()
        w.WriteStartElement("Affiliates")
        Element(w, "Affiliate", "name", "QuareTor", "uid", "!Affiliate!QuareTor")
        w.WriteEndElement()
        w.WriteStartElement("Services")
        For Each c As String() In channels
            Element(w, "Service", "id", "s" & c(0), "uid", "!Service!QuareTor!" & c(0), "name", c(2), "callSign", c(2), "affiliate", "!Affiliate!QuareTor")
        Next
        w.WriteEndElement()
        For Each c As String() In channels
            w.WriteStartElement("ScheduleEntries")
            w.WriteAttributeString("service", "s" & c(0))
            For i As Integer = 0 To guide.Count - 1
                If CStr(guide(i).Channel) <> c(0) Then Continue For
                Element(w, "ScheduleEntry", "program", "p" & (i + 1), "startTime", guide(i).Start.ToString("yyyy-MM-ddTHH:mm:ss"), "duration", CStr(guide(i).Minutes * 60))
            Next
            w.WriteEndElement()
        Next
        w.WriteStartElement("Lineups")
        w.WriteStartElement("Lineup")
        w.WriteAttributeString("id", "l1")
        w.WriteAttributeString("uid", "!Lineup!QuareTor")
        w.WriteAttributeString("name", "QuareTor")
        w.WriteAttributeString("primaryProvider", "!MCLineup!MainLineup")
        w.WriteStartElement("channels")
        For Each c As String() In channels
            Element(w, "Channel", "uid", String.Format("!Channel!QuareTor!{0}_{1}", c(0), c(1)), "lineup", "l1", "service", "s" & c(0), "number", c(1))
        Next
        w.WriteEndElement()
        w.WriteEndElement()
        w.WriteEndElement()
        w.WriteEndElement()
        w.WriteEndElement()
    End Sub

    Private Shared Sub Element(w As XmlWriter, name As String, ParamArray attributes As String())
        w.WriteStartElement(name)
        For i As Integer = 0 To attributes.Length - 2 Step 2
            w.WriteAttributeString(attributes(i), attributes(i + 1))
        Next
        w.WriteEndElement()
    End Sub

    Private Shared Function Xml(write As Action(Of XmlWriter)) As Response
        Dim ms As New MemoryStream()
        Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
            write(w)
        End Using
        Return New Response With {.Status = 200, .Reason = "OK", .ContentType = "text/xml", .Body = ms.ToArray()}
    End Function

    ''' <summary>
    ''' op=get_version: the latest version for the application id (number); op=get_file: its
    ''' download. No login is asked for.
    ''' </summary>
    Private Function Downloads(req As Request) As Response
        Dim number As String = If(req.Query.ContainsKey("number"), req.Query("number"), "")
        Dim versions As List(Of String()) = Table("versions.txt")
        Dim row As String() = If(versions.FirstOrDefault(Function(v) v(0) = number), versions.FirstOrDefault(Function(v) v(0) = "*"))
        If row Is Nothing Then Return Text(404, "Not Found", "no version for application " & number)
        Select Case If(req.Query.ContainsKey("op"), req.Query("op"), "")
            Case "get_version"
                Return Text(200, "OK", row(1))
            Case "get_file"
                Dim res As Response = Text(200, "OK", String.Format("QuareTor Interactive {0} setup for application {1} (server stand-in download)", row(1), number))
                res.ContentType = "application/octet-stream"
                res.Headers("Content-Disposition") = String.Format("attachment; filename=QuareTorInteractive-{0}.msi", row(1))
                Return res
        End Select
        Return Text(400, "Bad Request", "unknown op")
    End Function

    ''' <summary>A problem report, stored as sent in received/ticket_&lt;n&gt;.txt.</summary>
    Private Function WebTicket(req As Request) As Response
        Dim user As String = Nothing
        Dim denied As Response = Authorise(req, True, user)
        If denied IsNot Nothing Then Return denied
        Dim name As String = Store("ticket_{0}.txt", req.Body)
        Log(String.Format("ticket from {0} stored in {1}", user, name))
        Return Text(200, "OK", String.Format("{0} received from {1}", Path.GetFileNameWithoutExtension(name), user))
    End Function

    ''' <summary>The scanned channels, stored as sent in received/scanned_channels_&lt;n&gt;.xml.</summary>
    Private Function ScannedChannels(req As Request) As Response
        Dim user As String = Nothing
        Dim denied As Response = Authorise(req, True, user)
        If denied IsNot Nothing Then Return denied
        Dim doc As New XmlDocument()
        doc.LoadXml(Encoding.UTF8.GetString(req.Body))
        Dim name As String = Store("scanned_channels_{0}.xml", req.Body)
        Dim count As Integer = doc.SelectNodes("/scanned_channels/channel").Count
        Log(String.Format("{0} scanned channels from {1} stored in {2}", count, user, name))
        Return Text(200, "OK", String.Format("{0} channels received", count))
    End Function

    Private Function Store(pattern As String, body As Byte()) As String
        SyncLock _lock
            Dim n As Integer = 1
            While File.Exists(DataFile("received/" & String.Format(pattern, n)))
                n += 1
            End While
            Dim name As String = DataFile("received/" & String.Format(pattern, n))
            File.WriteAllBytes(name, body)
            Return name
        End SyncLock
    End Function

End Class
