Imports System.Reflection
Imports System.Windows.Forms
Imports QuareTorServer

''' <summary>
''' The program's Client and MainForm, joined as the program joins them, against the server
''' stand-in hosted here on a free port with a data folder of its own, reached through the
''' program's proxy setting. The client loop's steps are called as the loop calls them.
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Public ReadOnly Server As New StandInServer(Data, 0)
    Public ReadOnly Client As Client
    Public ReadOnly Form As New MainForm()
    Public ReadOnly Statuses As New List(Of String)

    Public Sub New(Optional user As String = "viewer1")
        Server.Start()
        UserSettings.ProxyType = UserSettings.PROXY_TYPE_MANUAL
        UserSettings.ProxyHost = "127.0.0.1"
        UserSettings.ProxyPort = CStr(Server.Port)
        UserSettings.ProxyUser = ""
        UserSettings.ProxyPass = ""
        UserSettings.Username = user
        UserSettings.Password = "tv2026"
        UserSettings.Authorised = False
        UserSettings.DeviceLabel = ""
        IceCache.Devices.Clear()
        IceCache.Devices.CurrentDevice = Nothing
        Client = New Client()
        Form.IceClient = Client
        Dim label As Label = Ctl(Of Label)(Form, "UserStatus")
        AddHandler label.TextChanged, Sub() Statuses.Add(label.Text)
    End Sub

    Public ReadOnly Property Status As Label
        Get
            Return Ctl(Of Label)(Form, "UserStatus")
        End Get
    End Property

    Public Function Received(name As String) As String
        Return File.ReadAllText(Path.Combine(Data, name))
    End Function

    ''' <summary>The client loop's authorisation step (Run starts with RetryAuth set).</summary>
    Public Sub Authorise()
        UserSettings.RetryAuth = True
        Invoke(Client, "PerformUserAuthorisation")
    End Sub

    Public Shared Function Ctl(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(owner), T)
    End Function

    ''' <summary>Calls a private method, such as a form's click handler.</summary>
    Public Shared Function Invoke(owner As Object, name As String) As Object
        Dim m As MethodInfo = owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return m.Invoke(owner, If(m.GetParameters().Length = 0, Nothing, {Nothing, Nothing}))
    End Function

    ''' <summary>
    ''' Runs the action; each modal window it opens is handed to answer, which closes it. A message
    ''' box's text comes from Mono's message box form.
    ''' </summary>
    Public Shared Sub WithDialogs(action As Action, answer As Action(Of Form, String))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
                                       Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                       answer(f, If(field Is Nothing, f.Text, CStr(field.GetValue(f))))
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.Log.SetLogViewer(Nothing, False)
        Ctl(Of NotifyIcon)(Form, "notifyIcon")?.Dispose()
        Form.Dispose()
        Server.Stop()
        UserSettings.ProxyType = UserSettings.PROXY_TYPE_NONE
        Directory.Delete(Data, True)
    End Sub
End Class

Public Class ServerJobsTests

    Private Shared Function Text(owner As Object, name As String) As TextBox
        Return StandIn.Ctl(Of TextBox)(owner, name)
    End Function

    <Fact>
    Public Sub LogInWithRightWrongAndEmptyUserIdAndReload()
        Using s As New StandIn()
            Text(s.Form, "UsernameField").Text = "viewer1"
            Text(s.Form, "PasswordField").Text = "tv2026"
            StandIn.Invoke(s.Form, "LoginButton_Click")
            s.Authorise()
            Assert.Equal("User viewer1 authorised.", s.Status.Text)
            Assert.Equal({"Lounge PC", "Bedroom PC", "No device - just guide"}, StandIn.Ctl(Of ComboBox)(s.Form, "DeviceList").Items.Cast(Of String)())

            Text(s.Form, "PasswordField").Text = "wrong"
            StandIn.Invoke(s.Form, "LoginButton_Click")
            s.Authorise()
            Assert.Equal("Not authorised.", s.Status.Text)
            Assert.Equal(Drawing.Color.Red, s.Status.ForeColor)

            Text(s.Form, "PasswordField").Text = "tv2026"
            StandIn.Invoke(s.Form, "ReloadButton_Click")
            s.Authorise()
            Assert.Equal("User viewer1 authorised.", s.Status.Text)

            Dim asked As String = s.Received("server.log")
            Text(s.Form, "UsernameField").Text = ""
            StandIn.Invoke(s.Form, "LoginButton_Click")
            s.Authorise()
            Assert.Equal("Not authorised.", s.Status.Text)
            Assert.Equal(asked, s.Received("server.log"))
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingADeviceMakesItCurrentAndNoDeviceClearsIt()
        Using s As New StandIn()
            s.Authorise()
            Dim list As ComboBox = StandIn.Ctl(Of ComboBox)(s.Form, "DeviceList")
            list.SelectedItem = "Bedroom PC"
            Assert.Equal(2, IceCache.Devices.CurrentDevice.Id)
            Assert.Equal("Bedroom PC", Common.LoadSetting("device_label"))
            list.SelectedItem = "No device - just guide"
            Assert.Null(IceCache.Devices.CurrentDevice)
            Assert.Equal("No device - just guide", Common.LoadSetting("device_label"))
        End Using
    End Sub

    <Fact>
    Public Sub SyncDownloadsChannelsAndNewTasksAndUploadsStates()
        Using s As New StandIn()
            s.Authorise()
            StandIn.Ctl(Of ComboBox)(s.Form, "DeviceList").SelectedItem = "Lounge PC"
            Dim start As String = DateTime.UtcNow.Date.AddDays(1).ToString("yyyy-MM-dd") & " 19:30"
            File.AppendAllText(Path.Combine(s.Data, "tasks.txt"), "viewer1|1|5001|record|101|" & start & "|90" & vbLf & "viewer1|2|5002|record|102|" & start & "|60" & vbLf)
            UserSettings.AutoSync = True
            UserSettings.LastTaskUid = 0
            IceCache.SchedulerInbox.Clear()
            IceCache.SchedulerOutbox.Clear()
            Dim booked As New SchedulerTask()
            booked.TaskData = New SchedulerTimerTaskData()
            booked.TaskAction = SchedulerTask.SchedulerTaskAction.TA_RECORD
            booked.ActionData = New SchedulerTaskRecordActionData()
            IceCache.SchedulerOutbox.Post(booked, "Scheduled")
            TimeTable.ResetSync()
            TimeTable.SetTimeout("next_send_scheduler_state", 0, True)

            s.Client.ServerSync()
            Assert.Contains("Downloaded 3 channels", s.Statuses)
            Assert.True(New FileInfo(Common.GetAppPath("channels.dat")).Length > 0)
            Dim task As SchedulerTask = Assert.Single(IceCache.SchedulerInbox)
            Assert.Equal(5001UL, task.Uid)
            Assert.Equal("show:qt:101." & start.Replace("-", "").Replace(" ", "").Replace(":", ""), DirectCast(task.ActionData, SchedulerTaskRecordActionData).localURL)
            Assert.Equal("5001", CStr(Common.LoadSetting("last_task_uid")))
            Assert.Contains("Sent 1 update", s.Statuses)
            Assert.Contains(String.Format("|viewer1|1|{0}|Pending|Record|Scheduled", booked.Uid), s.Received("received/task_states.txt"))
            Assert.Equal(0, IceCache.SchedulerOutbox.Count())

            ' the next sync brings only what was queued after the last task uid
            File.AppendAllText(Path.Combine(s.Data, "tasks.txt"), "viewer1|*|5001|forget" & vbLf)
            TimeTable.ResetSync()
            s.Client.ServerSync()
            Assert.Equal({CByte(SchedulerTask.SchedulerTaskAction.TA_RECORD), CByte(SchedulerTask.SchedulerTaskAction.TA_FORGET)}, IceCache.SchedulerInbox.Select(Function(t) t.TaskAction))

            ' a record and the forget of its booking cancel out; a second forget of that recording stays
            Dim record As SchedulerTask = IceCache.SchedulerInbox.First()
            Dim twice As New SchedulerTask() With {.TaskData = record.TaskData, .TaskAction = record.TaskAction, .ActionData = record.ActionData}
            Dim ms As New MemoryStream()
            twice.Write(ms)
            ms.Position = 0
            Dim forgetTwice As New SchedulerTask(ms) With {.TaskAction = SchedulerTask.SchedulerTaskAction.TA_FORGET, .ActionData = New SchedulerTaskForgetActionData()}
            IceCache.SchedulerQueue.AddUnique(record)
            IceCache.SchedulerQueue.AddUnique(twice)
            IceCache.SchedulerInbox.AddUnique(forgetTwice)
            StandIn.Invoke(s.Client, "CombineAddsAndDeletes")
            IceCache.SchedulerQueue.Clear()
            Assert.Equal({forgetTwice.Uid}, IceCache.SchedulerInbox.Select(Function(t) t.Uid))

            ' without a device only the guide step runs
            StandIn.Ctl(Of ComboBox)(s.Form, "DeviceList").SelectedItem = "No device - just guide"
            Dim asked As String = s.Received("server.log")
            TimeTable.ResetSync()
            s.Client.ServerSync()
            Assert.Equal(asked, s.Received("server.log"))

            ' the last task uid outlives a restart
            UserSettings.LastTaskUid = 0
            UserSettings.LoadAll()
            Assert.Equal(5001UL, UserSettings.LastTaskUid)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateCheckOffersANewerVersionForDownload()
        Using s As New StandIn()
            SpecialSettings.EnableUpdates = True
            File.WriteAllText(Path.Combine(s.Data, "versions.txt"), "*|1.0.1.0")
            TimeTable.SetTimeout("next_software_update", 0, True)
            Assert.True(s.Client.GetSoftwareUpdate())
            Assert.Equal("An update is available", s.Status.Text)
            Assert.Equal("Install update", StandIn.Ctl(Of LinkLabel)(s.Form, "CheckVersionLink").Text)

            ' Mono's shell start of an address runs the file of that name under the current
            ' folder: a script there records the address it is handed
            Dim started As String = Path.Combine(s.Data, "started")
            Dim opener As String = Path.Combine(s.Data, "http:/epg-server.tvguide.example/cgi-bin/downloads.cgi?op=get_file&number=" & Common.GetAppId())
            Directory.CreateDirectory(Path.GetDirectoryName(opener))
            File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$0"" > '" & started & "'" & vbLf)
            Process.Start("chmod", "+x """ & opener & """").WaitForExit()
            Dim saved As String = Environment.CurrentDirectory
            Environment.CurrentDirectory = s.Data
            Dim prompt As String = Nothing
            Try
                StandIn.WithDialogs(Sub() StandIn.Invoke(s.Form, "CheckVersionLink_LinkClicked"),
                                    Sub(f, message)
                                        prompt = message
                                        f.DialogResult = DialogResult.Yes
                                    End Sub)
            Finally
                Environment.CurrentDirectory = saved
            End Try
            Assert.Contains("Would you like to download it now?", prompt)
            For i As Integer = 1 To 50
                If File.Exists(started) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(Path.Combine(s.Data, "http://epg-server.tvguide.example/cgi-bin/downloads.cgi?op=get_file&number=" & Common.GetAppId()), File.ReadAllText(started).Trim())
            Assert.True(CBool(s.Form.GetType().GetField("_terminating", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(s.Form)))

            File.WriteAllText(Path.Combine(s.Data, "versions.txt"), "*|1.0.0.0")
            TimeTable.SetTimeout("next_software_update", 0, True)
            Assert.False(s.Client.GetSoftwareUpdate())
            Assert.Equal("Update check complete.", s.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ProblemReportNeedsEachFieldAndIsStoredAsSent()
        Using s As New StandIn()
            s.Authorise()
            Dim shown As New List(Of String)
            For Each field As String In {"SupportUsernameField", "SupportEmailField", "SupportDescriptionField"}
                StandIn.WithDialogs(Sub() StandIn.Invoke(s.Form, "SendReportButton_Click"),
                                    Sub(f, message)
                                        shown.Add(message)
                                        f.DialogResult = DialogResult.OK
                                    End Sub)
                Text(s.Form, field).Text = If(field = "SupportEmailField", "viewer1@example.com", "viewer1")
            Next
            Assert.Equal({"You must provide a valid name or username.", "You must provide a valid email address.", "You must provide a description of the problem"}, shown)

            Text(s.Form, "SupportDescriptionField").Text = "The guide stops at midnight."
            File.WriteAllText(Common.GetAppPath("ticket-response.dat"), New String("x"c, 100))
            StandIn.Invoke(s.Form, "SendReportButton_Click")
            StandIn.Invoke(s.Client, "SubmitReports")
            Assert.Equal("Report sent. Thankyou!", s.Status.Text)
            Dim ticket As String() = s.Received("received/ticket_1.txt").Split({Environment.NewLine}, StringSplitOptions.None)
            Assert.Equal("viewer1@example.com", ticket(Array.IndexOf(ticket, "-- email -- ") + 1))
            Dim body As IEnumerable(Of String) = ticket.SkipWhile(Function(l) l <> "-- body -- ").Skip(1).TakeWhile(Function(l) l <> "-- logs --")
            Assert.StartsWith("The guide stops at midnight.", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(String.Concat(body))))
            Assert.Equal("ticket_1 received from viewer1", File.ReadAllText(Common.GetAppPath("ticket-response.dat")))
        End Using
    End Sub

    <Fact>
    Public Sub LapsedUserGetsSafeModeAndTheMessageOnce()
        Using s As New StandIn("lapsed1")
            Const message As String = "Your QuareTor subscription has lapsed." & vbCrLf & "Renew it at www.tvguide.example to go on using QuareTor Interactive."
            Dim shown As New List(Of String)
            StandIn.WithDialogs(AddressOf s.Authorise,
                                Sub(f, text)
                                    shown.Add(text)
                                    f.DialogResult = DialogResult.OK
                                End Sub)
            Assert.Equal({message}, shown)
            Assert.EndsWith("(Disabled)", s.Form.Text)
            Assert.True(StandIn.Ctl(Of LinkLabel)(s.Form, "AppDisabledLink").Visible)

            StandIn.WithDialogs(Sub() StandIn.Invoke(s.Form, "AppDisabledLink_LinkClicked"),
                                Sub(f, text)
                                    shown.Add(text)
                                    f.DialogResult = DialogResult.OK
                                End Sub)
            Assert.Equal({message, message}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub ProxyPasswordIsAskedForSavedAndUsed()
        Using s As New StandIn()
            File.WriteAllText(Path.Combine(s.Data, "users.txt"), "viewer1|tv2026|0||proxyuser:proxypass")
            Dim title As String = Nothing
            StandIn.WithDialogs(AddressOf s.Authorise,
                                Sub(f, message)
                                    title = message
                                    Text(f, "ProxyUserField").Text = "proxyuser"
                                    Text(f, "ProxyPassField").Text = "proxypass"
                                    StandIn.Ctl(Of Button)(f, "MyAcceptButton").PerformClick()
                                End Sub)
            Assert.Equal("Proxy Authorisation Required", title)
            Assert.False(UserSettings.Authorised)
            Dim stored As String = CStr(Common.LoadSetting("http_proxy_pass"))
            Assert.NotEqual("proxypass", stored)
            Assert.Equal("proxypass", Common.Decrypt(stored))

            s.Authorise()
            Assert.True(UserSettings.Authorised)
            Assert.Equal("User viewer1 authorised.", s.Status.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TestingTabSetsTheSpecialSettings()
        Using s As New StandIn()
            s.Form.Show()
            Try
                Dim server As TextBox = Text(s.Form, "ServerField")
                Dim https As CheckBox = StandIn.Ctl(Of CheckBox)(s.Form, "UseHttpsCheckbox")
                Assert.False(server.Enabled)
                StandIn.Ctl(Of CheckBox)(s.Form, "OverrideServerCheckbox").Checked = True
                Assert.True(SpecialSettings.OverrideServer AndAlso server.Enabled AndAlso https.Enabled)
                StandIn.Invoke(s.Form, "ProdServerButton_Click")
                Assert.Equal(Common.ICE_SERVER_PROD, SpecialSettings.Server)

                ' the overridden server is reached without a proxy
                server.Text = "127.0.0.1:" & s.Server.Port
                UserSettings.ProxyType = UserSettings.PROXY_TYPE_NONE
                Assert.True(s.Client.LoadDevices())
                Assert.Contains("GET /cgi-bin/epg/webpimpdevices.cgi", s.Received("server.log"))

                ' HTTPS to the stand-in's own certificate needs All Certificates
                https.Checked = True
                Assert.Equal("https", Common.GetProtocol())
                If Not SpecialSettings.AcceptCertificates Then Assert.False(s.Client.LoadChannels())
                StandIn.Ctl(Of CheckBox)(s.Form, "AllCertificatesCheckbox").Checked = True
                Assert.True(s.Client.LoadChannels())

                StandIn.Ctl(Of CheckBox)(s.Form, "OverrideEpgCheckbox").Checked = True
                StandIn.Invoke(s.Form, "DevEpgButton_Click")
                Assert.Equal(Common.GetEpgUrl_Test(), Common.GetEpgUrl())
                For Each box As String In {"DisableInbandCheckbox", "TrySyncCheckbox", "TryUpdatesCheckbox"}
                    StandIn.Ctl(Of CheckBox)(s.Form, box).Checked = False
                Next
                Assert.False(SpecialSettings.DisableInband OrElse SpecialSettings.EnableProcessTasks OrElse SpecialSettings.EnableUpdates)
            Finally
                SpecialSettings.OverrideServer = False
                SpecialSettings.OverrideEpgUrl = False
                SpecialSettings.UseHttps = False
                SpecialSettings.DisableInband = True
                SpecialSettings.EnableProcessTasks = True
                SpecialSettings.EnableUpdates = True
            End Try
        End Using
    End Sub

End Class
