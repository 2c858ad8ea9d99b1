Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports QuareTor.IceLink
Imports System.Reflection
Imports System.Threading
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Client
    Private Const SOFTWARE_UPDATE_INTERVAL As Integer = 1440
    Private Const MAIN_LOOP_INTERVAL As Integer = 30000
    Private Const MAX_LOGFILE_SIZE As Long = 2000000L

    Public Event ClientEventOccurred(ByVal sender As Object, ByVal e As ClientEvents.ClientEventArgs)

    ' Minimum wait period for tasks in minutes
    Private suggestedWaitMinutes As Integer = 15

    Private WithEvents _media_center As MediaCenter
    Private _running As Boolean = False
    Private _unsupported_os As Boolean = False
    Private _wake_up As Boolean = False
    Private _safe_mode As Boolean = False
    Private _configured As Boolean = False
    Private _notified_blank As Boolean = False
    Private _internet_failures As Integer = 0
    Private _report As ReportData = Nothing
    Private ReadOnly _report_lock As Object = New Object()

    ''' <summary>
    ''' Creates an instance of the specified type from an assembly.
    ''' NOTE: This function SWALLOWS ALL EXCEPTIONS.
    ''' </summary>
    Private Shared Function CreateInstance(Of T)(ByVal assemblyName As String, ByVal typeName As String) As T
        Try
            ' Attempt to load the assembly
            Dim loadedAssembly As Assembly = Assembly.Load(assemblyName)
            If loadedAssembly Is Nothing Then
                Common.Log.Warn("Failed to load assembly: {0}", assemblyName)
                Return Nothing
            End If

            ' Attempt to create the type from the assembly
            Dim instance As Object = loadedAssembly.CreateInstance(typeName)
            If instance Is Nothing Then
                Common.Log.Warn("Failed to create type: {0} from assembly: {1}", typeName, assemblyName)
                Return Nothing
            End If

            Return CType(instance, T)
        Catch ex As Exception
            Common.Log.Exception(ex)
            Common.Log.Warn("Failed to create type: {0} from assembly: {1}", typeName, assemblyName)
        End Try
        Return Nothing
    End Function

    Public Sub New()
        Common.Log.Info("")
        Common.Log.Info("-----------------------------------------------------------------")
        Common.Log.Info("QuareTor Interactive client {0} starting..", Common.GetAppVersion())
        Common.Log.Info("* {0}", My.Application.Info.Copyright.ToString())
        Common.Log.Info("-----------------------------------------------------------------")
        Common.Log.Info("")

        ' Initialise IceLink
        Globals.Initialise(Common.GetAppName, Common.GetAppVersion, Common.Log)

        ' Load the last known state from disk
        LoadState()

        ' * Use WinXP support if we're using Windows XP
        ' * Use Vista support if we're using Windows Vista
        ' * Use Windows 7 support if we're using Windows 7 or newer
        ' * Don't support other/unknown operating systems
        Select Case Common.GetOSType()
            Case Common.OSType.WindowsXP
                _media_center = CreateInstance(Of MediaCenter)("QuareTor.Interactive.WinXP", "QuareTor.Interactive.MediaCenter_WinXP")
            Case Common.OSType.WindowsVista
                _media_center = CreateInstance(Of MediaCenter)("QuareTor.Interactive.Vista", "QuareTor.Interactive.MediaCenter_Vista")
            Case Common.OSType.Windows7
                _media_center = CreateInstance(Of MediaCenter)("QuareTor.Interactive.Win7", "QuareTor.Interactive.MediaCenter_Win7")
            Case Common.OSType.Windows8
                _media_center = CreateInstance(Of MediaCenter)("QuareTor.Interactive.Win7", "QuareTor.Interactive.MediaCenter_Win7")
            Case Else
                _media_center = Nothing
                _unsupported_os = True
        End Select
    End Sub

    ''****************************************************************************************************
    ''							MAIN CLIENT CODE STARTS HERE
    ''****************************************************************************************************
    Public Sub Run()
        SyncLock Me
            ' Only allow a single instance to run
            If _running Then Exit Sub
        End SyncLock

        UserSettings.RetryAuth = True

        ' Set initial timeouts to sensible values
        TimeTable.SetTimeout("next_disable_inband", 0, True)
        TimeTable.SetTimeout("next_internet_check", 0, True)
        TimeTable.SetTimeout("next_house_keeping", 0, True)

        ' Setup for initial sync
        TimeTable.ResetSync()

        _running = True

        Do While _running
            Try
                ' Iterate main loop once and sleep
                CheckState()
                Dim sleep_time As Integer = MAIN_LOOP_INTERVAL
                While _running AndAlso sleep_time > 0 AndAlso Not _wake_up
                    Thread.Sleep(500)
                    sleep_time = sleep_time - 500
                End While
                _wake_up = False
            Catch ex As ThreadInterruptedException
                ' Expect to fall through to this emergency quit exception handler
            Catch ex As Exception
                If _running Then
                    Common.Log.Exception(ex)
                End If
            End Try
        Loop
    End Sub

    Public Sub Shutdown()
        _running = False
    End Sub

    Public Function IsRunning() As Boolean
        Return _running
    End Function

    ' Interrupt the running client
    Public Sub WakeUp()
        _wake_up = True
    End Sub

    ' Check if this operating system is unsupported
    Public Function UnsupportedOperatingSystem() As Boolean
        Return _unsupported_os
    End Function

    ' Check if the internet timer is expired
    Public Function IsSyncEnabled() As Boolean
        Return TimeTable.Expired("next_internet_check")
    End Function

    ' A hint to the system that the network is available or not
    Public Sub NetworkChanged(ByVal available As Boolean)
        ' If the network status changes, force a check of the internet status NOW
        TimeTable.SetTimeout("next_internet_check", 1, True)
    End Sub

    Private Function CheckInternet() As Boolean
        If Not TimeTable.Expired("next_internet_check") Then
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SyncPaused, Nothing))
            Return False
        End If

        Try
            Dns.GetHostEntry("sync.tvlistings.example")

            If _internet_failures > 0 Then
                Common.Log.Info("")
                Common.Log.Info("Internet connnection ok, resuming normal operation.")
                Common.Log.Info("")
            End If

            _internet_failures = 0
            Return True
        Catch ex As Exception
            _internet_failures = _internet_failures + 1

            If _internet_failures = 1 Then
                Common.Log.Info("")
                Common.Log.Info("Internet is unavailable, sync is temporarily disabled.")
                Common.Log.Info("")
            End If

            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SyncPaused, Nothing))
            Return False
        End Try

    End Function

    ''
    '' Check the state of the system and carry out any necessary actions
    ''
    Private Sub CheckState()
        HouseKeeping()

        ' If we're configured, update the now/next information, etc.
        If PerformMediaCenterCheck() Then
            PerformMediaCenterUpdate()
        End If

        ' Check the user and a service
        If CheckInternet() Then
            ' Check the status of authorisation
            PerformUserAuthorisation()

            ' Check the status of software updates
            GetSoftwareUpdate()

            ' Upload reports if any
            SubmitReports()

            ' Carry out scheduled tasks (will also load changeslist, epg and task list as required)
            ServerSync()
        End If
    End Sub

    ''
    '' Attempts to authorise the user and returns the result
    ''
    Private Function PerformUserAuthorisation() As Boolean
        Try

            ' Verify that we have both user and pass filled before attempting logon
            If String.IsNullOrEmpty(UserSettings.Username) OrElse String.IsNullOrEmpty(UserSettings.Password) Then
                UserSettings.Authorised = False
                Common.SaveSetting("authorised", False)

                If Not _notified_blank Then
                    _notified_blank = True
                    ' Notify user that they are NOT currently authorised
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.UserUnauthorised, Nothing))
                End If
                Return False

            Else
                _notified_blank = False

                If UserSettings.RetryAuth Then
                    UserSettings.RetryAuth = False
                    TimeTable.SetTimeout("next_login", 0, True)
                    UserSettings.Authorised = False

                    ' Loading the devices also performs the login
                    UserSettings.Authorised = LoadDevices()
                End If

                Return UserSettings.Authorised
            End If
        Catch ex As Exception
            Common.Log.Exception(ex)
            Return False
        End Try
    End Function

    ''
    '' Test if the media center UI is enabled
    ''
    Private Function PerformMediaCenterCheck() As Boolean
        If _safe_mode OrElse _media_center Is Nothing Then Return False

        ' Check if the media center backend is configured
        Dim configured As Boolean = _media_center IsNot Nothing AndAlso _media_center.IsConfigured()
        If _configured <> configured Then
            _configured = configured

            If Not _configured Then
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.MediaCenterUnconfigured, Nothing))
                Return False
            End If
        End If

        Return configured
    End Function

    Public ReadOnly Property MediaCenterConfigured() As Boolean
        Get
            Return _configured
        End Get
    End Property

    Public ReadOnly Property SafeModeEnabled() As Boolean
        Get
            Return _safe_mode
        End Get
    End Property

    '
    ' Load the client state from disk
    '
    Private Sub LoadState()
        ' File names for each of the database entries
        IceCache.Channels.SetFilename(Common.GetAppPath(Common.FILE_CHANNELS))
        IceCache.ScheduledRequests.SetFilename(Common.GetAppPath(Common.FILE_MAPPINGS))
        IceCache.SchedulerOutbox.SetFilename(Common.GetAppPath(Common.FILE_SCHEDULER_OUTBOX))
        IceCache.SchedulerQueue.SetFilename(Common.GetAppPath(Common.FILE_SCHEDULER_QUEUE))
        IceCache.SchedulerInbox.SetFilename(Common.GetAppPath(Common.FILE_SCHEDULER_INBOX))
        IceCache.SchedulerExceptions.SetFilename(Common.GetAppPath(Common.FILE_SCHEDULER_EXCEPTIONS))

        ' Load from filesystem
        IceCache.ScheduledRequests.Load()
        IceCache.SchedulerOutbox.Load()
        IceCache.SchedulerQueue.Load()
        IceCache.SchedulerInbox.Load()
        IceCache.SchedulerExceptions.Load()
        IceCache.Channels.Load()

        ' If we don't currently have a channel listing, then force a resync by setting the timers to expired state
        If IceCache.Channels.Count() = 0 Then
            TimeTable.ResetSync()
        End If
    End Sub

    ''
    '' Called every few minutes from the main loop, and is used to carry out any scheduled housekeeping
    ''
    Private Sub HouseKeeping()
        If Not TimeTable.Expired("next_house_keeping") Then Exit Sub

        Dim log_size As Long = Common.Log.Size()
        If log_size > MAX_LOGFILE_SIZE Then
            ' Rotate the logfile at approximately 2 Mb log entries
            Common.Log.Rotate(Common.GetAppPath(Common.FILE_LOG) + ".1")
            Common.Log.Info("Rotated the logfile at {0} kb", log_size \ 1024)
        End If
    End Sub

    ''
    '' If we are configured, build the list of channels and populate the system
    ''
    Private Sub PerformMediaCenterUpdate()
        If _safe_mode Then Exit Sub
        If Not TimeTable.Expired("next_recorder_update") Then Exit Sub

        Try
            _media_center.Update()
        Catch ex As Exception
            Common.Log.Exception(ex)
        End Try

        ' Force an update in 1 minute (allows time to overcome crashes when loading malformed data)
        TimeTable.SetTimeout("next_recorder_update", 1, True)
    End Sub

    ''
    '' Find a sched task in the queue by forgettaskid
    ''
    Private Function GetOriginalTask(ByVal forget_task As SchedulerTask) As SchedulerTask

        If forget_task Is Nothing Then Return Nothing
        If forget_task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then Return Nothing
        If forget_task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_FORGET Then Return Nothing

        Dim forget_action As SchedulerTaskForgetActionData = TryCast(forget_task.ActionData, SchedulerTaskForgetActionData)
        If forget_action Is Nothing Then Return Nothing

        Return IceCache.SchedulerQueue.Find(Function(queued As SchedulerTask) queued.Uid = forget_task.Uid)
    End Function

    ''
    '' Find any tasks that overcross and eliminate them (the 'cancel' operation will be executed first)
    ''
    Private Sub CombineAddsAndDeletes()
        Dim forget_list As New Dictionary(Of String, SchedulerTask)()

        SyncLock IceCache.Lock
            For Each forget_task As SchedulerTask In IceCache.SchedulerInbox
                ' Look for forget/forget_task actions
                If forget_task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then Continue For
                If forget_task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_FORGET Then Continue For

                Dim original_task As SchedulerTask = GetOriginalTask(forget_task)

                If original_task Is Nothing Then Continue For

                Dim action_data As SchedulerTaskRecordActionData = TryCast(original_task.ActionData, SchedulerTaskRecordActionData)

                If action_data Is Nothing Then Continue For
                If String.IsNullOrEmpty(action_data.localURL) Then Continue For

                ' Build a list of local urls to search for (use to index a list of tasks to delete later)
                If Not forget_list.ContainsKey(action_data.localURL) Then forget_list.Add(action_data.localURL, forget_task)
            Next

            ' Are there any tasks to cancel?
            If forget_list.Count = 0 Then Exit Sub

            Dim remove_list As New HashSet(Of SchedulerTask)()

            ' Look for matching tasks and build up a removal list
            For Each schedule_task As SchedulerTask In IceCache.SchedulerInbox
                ' Look for record tasks
                If schedule_task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then Continue For
                If schedule_task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_RECORD Then Continue For

                ' Verify the inbox item has a localurl
                Dim action_data As SchedulerTaskRecordActionData = TryCast(schedule_task.ActionData, SchedulerTaskRecordActionData)

                If action_data Is Nothing Then Continue For
                If String.IsNullOrEmpty(action_data.localURL) Then Continue For

                ' Remove the entry and its forget_task if it has one
                If forget_list.ContainsKey(action_data.localURL) Then
                    remove_list.Add(forget_list(action_data.localURL))
                    remove_list.Add(schedule_task)
                End If
            Next

            ' Verify if there are no adds with a matching delete
            If remove_list.Count = 0 Then Exit Sub

            For Each task As SchedulerTask In remove_list
                IceCache.SchedulerInbox.Remove(task)
            Next
            IceCache.SchedulerInbox.Save()
        End SyncLock
    End Sub

    ''
    '' Process scheduler tasks either for timers, lists or special instructions
    ''
    Private Sub ProcessSchedulerTasks()
        If _safe_mode Then Exit Sub
        If Not SpecialSettings.EnableProcessTasks Then Exit Sub

        ' Do not process tasks unless we are configured
        If Not _configured Then Exit Sub

        Try
            ' Find any tasks that overcross and eliminate them (the 'cancel' operation will be executed first)
            If IceCache.SchedulerInbox.Count() > 0 Then
                ' Eliminate any matching add/delete before processing is carried out
                Common.Log.Info("Processing {0} timers", IceCache.SchedulerInbox.Count())
                CombineAddsAndDeletes()
            End If

            ' Carry out tasks in the inbox
            While IceCache.SchedulerInbox.Count() > 0
                Dim schedule_task As SchedulerTask = IceCache.SchedulerInbox.First()

                ' remove the task from the inbox while mult-thread safe
                SyncLock IceCache.Lock
                    IceCache.SchedulerInbox.Remove(schedule_task)
                End SyncLock

                ' Select task type
                If (schedule_task.TaskType = SchedulerTask.SchedulerTaskType.TT_TIMER) Then
                    ProcessTimerTask(schedule_task)
                End If
            End While

            ' Push any unmatched timers (that may have either overcrossed a delete, or were received prior to the delete)
            If IceCache.SchedulerExceptions.Count() > 0 Then
                IceCache.SchedulerInbox.AddRange(IceCache.SchedulerExceptions)
            End If
        Catch ex As Exception
            Common.Log.Exception(ex)
        Finally
            SyncLock IceCache.Lock
                IceCache.SchedulerInbox.Save()
                IceCache.SchedulerExceptions.Save()
            End SyncLock
        End Try
    End Sub

    ''
    '' Handle adding and removing of timers
    ''
    Private Sub ProcessTimerTask(ByVal task As SchedulerTask)
        If _safe_mode Then Exit Sub
        Common.Log.Debug("-----------------------------------------")

        Try
            Select Case task.TaskAction
                Case SchedulerTask.SchedulerTaskAction.TA_VIEW
                    Common.Log.Debug("A view action is not supported in this version")
                Case SchedulerTask.SchedulerTaskAction.TA_RECORD
                    _media_center.ScheduleRecording(task)
                Case SchedulerTask.SchedulerTaskAction.TA_FORGET
                    _media_center.CancelRecording(task)
            End Select
        Catch ex As Exception
            Common.Log.Exception(ex)
        End Try
    End Sub

    ''
    '' Handle any reports that need submitting
    ''
    Private Sub SubmitReports()
        If Not TimeTable.Expired("next_submit_report") Then Exit Sub

        ' only sync if we know the user exists
        If Not UserSettings.Authorised Then Exit Sub

        Dim report As ReportData = Nothing

        ' Block new reports while we're processing one
        SyncLock _report_lock
            report = _report
            _report = Nothing
        End SyncLock

        If report Is Nothing Then Exit Sub

        RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingReportStarted, Nothing))

        Using stream As FileStream = File.Open(Common.GetAppPath("ticket.dat"), FileMode.Create, FileAccess.Write)
            Try
                Dim writer As New StreamWriter(stream)

                ' Prepare report upload
                writer.WriteLine("-- title --")
                writer.WriteLine("Win7 Interactive Client - Problem report - Version: " & Common.GetAppVersion())
                writer.WriteLine("-- username --")
                writer.WriteLine(report.Username)
                writer.WriteLine("-- email -- ")
                writer.WriteLine(report.Email)
                writer.WriteLine("-- body -- ")
                writer.Flush()
                report.Description += vbCrLf
                report.Description += "================================================"
                report.Description += vbCrLf
                report.Description += String.Format("Operating System: {0}", Environment.OSVersion.ToString())
                report.Description += vbCrLf
                report.Description += String.Format("Processors: {0}", Environment.ProcessorCount)
                report.Description += vbCrLf
                report.Description += String.Format("Runtime: {0}", Environment.Version.ToString())
                report.Description += vbCrLf
                report.Description += "================================================"
                report.Description += vbCrLf

                Common.EncodeBase64Stream(report.Description, writer.BaseStream, writer.Encoding)
                writer.BaseStream.Flush()
                writer.WriteLine()
                writer.WriteLine("-- logs --")
                writer.Flush()

                ' Append logs
                Common.Log.Info("======================================================")
                Common.Log.Info("Operating System: {0}", Environment.OSVersion.ToString())
                Common.Log.Info("Processors: {0}", Environment.ProcessorCount)
                Common.Log.Info("Runtime: {0}", Environment.Version.ToString())
                Common.Log.Info("======================================================")

                ' Rotate the logfile
                Common.Log.Rotate(Common.GetAppPath(Common.FILE_LOG))

                ' Attempt to encode the previous log for upload
                Try
                    ' Note: always send the previous version, as it is guaranteed to be complete
                    Dim filename As String = Common.GetAppPath("ice.log.1")

                    If File.Exists(filename) Then
                        Using logstream As Stream = File.OpenRead(filename)
                            Common.EncodeBase64Stream(logstream, stream)
                            writer.BaseStream.Flush()
                            writer.WriteLine()
                        End Using
                    End If
                Catch ex As FileNotFoundException
                    ' Expect to receive a file not found if there isn't a logfile
                Catch ex As Exception
                    Common.Log.Exception(ex)
                End Try

                stream.Close()

                ' Attempt to upload the issue
                If Web.HttpPostFile(Common.GetWebticketUrl(), Common.GetAppPath("ticket.dat")) Then
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingReportCompleted, Nothing))
                    Exit Sub
                End If
            Catch ex As Exception
                Common.Log.Exception(ex)
            End Try
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingReportFailed, Nothing))
        End Using
    End Sub

    Public Sub SubmitReport(ByVal username As String, ByVal email As String, ByVal description As String)
        Dim report As New ReportData()

        report.Username = username
        report.Email = email
        report.Description = description

        SyncLock _report_lock
            _report = report
        End SyncLock

        ' Force a report to be submitted as soon as possible
        TimeTable.SetTimeout("next_submit_report", 0, True)
        WakeUp()
    End Sub

    Private Sub DumpStream(ByVal stream As Stream)
        Dim reader As New StreamReader(stream)
        Common.Log.Info(reader.ReadToEnd())
    End Sub

    ''
    '' Handle special instructions returned by webticket
    ''
    Private Function HandleServerSpecialInstructions(ByVal stream As Stream) As Integer
        Dim min_wait_minutes As Integer = 15
        Try
            Dim reader As New StreamReader(stream)
            Dim instructions As String = reader.ReadToEnd()

            Dim instructionsList As New Dictionary(Of String, String)()
            Dim notifyUser As Boolean = False
            Dim message As String = ""

            For Each instruction As String In instructions.Split("|"c)
                Dim pair As String() = instruction.Split("="c)
                If pair.Length = 2 Then
                    Dim key As String = pair(0).Trim()
                    Dim value As String = pair(1).Trim().Replace("\n", vbCrLf)
                    instructionsList.Add(key, value)
                    Select Case key.ToLower()
                        Case "safe"
                            _safe_mode = (value = "1")
                            Exit Select
                        Case "notify_user"
                            notifyUser = (value = "1")
                            Exit Select
                        Case "min_wait_minutes"
                            min_wait_minutes = Common.SafeToInteger(value, 15)
                            Exit Select
                        Case "msg"
                            message = value
                            Exit Select
                    End Select
                End If
            Next

            If _safe_mode Then
                Common.Log.Warn("")
                Common.Log.Warn("Application is not currently supported by the server")
            End If

            If message.Length > 0 Then
                Common.Log.Warn("")
                Common.Log.Warn("-----------------------------------")
                Dim lines As String() = Regex.Split(message, Environment.NewLine)
                For Each line As String In lines
                    Common.Log.Warn(line)
                Next
                Common.Log.Warn("-----------------------------------")
                Common.Log.Warn("")
            End If

            If min_wait_minutes <> 0 Then
                Common.Log.Warn("min_wait_minutes is {0}", min_wait_minutes)
            Else
                min_wait_minutes = 15
            End If

            Dim msg_args As New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.ReceivedSpecialInstructions, instructionsList)
            RaiseEvent ClientEventOccurred(Me, msg_args)
        Catch ex As Exception
            Common.Log.Exception(ex)
            min_wait_minutes = 15
        End Try
        Return min_wait_minutes
    End Function

    ''
    '' Verify if a specific task is allowed to be executed
    ''
    Private Function VerifyAction(ByVal iceLink As Boolean, ByVal timerKey As String, ByVal safeModeCheck As Boolean, ByVal enabled As Boolean) As Boolean
        If Not enabled Then Return False

        If safeModeCheck AndAlso _safe_mode Then Return False

        ' only sync if we know the user exists
        If String.IsNullOrEmpty(UserSettings.Username) OrElse String.IsNullOrEmpty(UserSettings.Password) Then Return False

        ' only sync if a valid device is selected
        If iceLink AndAlso IceCache.Devices.CurrentDevice Is Nothing Then Return False

        ' only sync if the timer has expired
        If Not TimeTable.Expired(timerKey) Then Return False

        Return True
    End Function

    ''
    '' Helper function to handle all http errors in a common way
    ''
    Private Function HttpErrorHandler(ByVal response As HttpWebResponse) As Integer
        Try
            ' only use the max tries logic when doing a server hit

            Select Case response.StatusCode
                Case HttpStatusCode.Unauthorized
                    'End task if bad username/password
                    Common.Log.Error("Invalid username/password")
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.UserUnauthorised, Nothing))
                    UserSettings.Authorised = False
                    Common.SaveSetting("authorised", False)
                    Return 15

                Case HttpStatusCode.ProxyAuthenticationRequired
                    'end task if user needs to set proxy
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.ProxyAuthRequired, Nothing))
                    UserSettings.Authorised = False
                    Common.SaveSetting("authorised", False)
                    Return 15

                Case HttpStatusCode.Forbidden
                    'item is in payment required
                    Return HandleServerSpecialInstructions(response.GetResponseStream())

                Case Else
                    DumpStream(response.GetResponseStream())
                    Return 15
            End Select
        Catch ex As Exception
            Common.Log.Exception(ex)
        Finally
            If response IsNot Nothing Then response.Close()
        End Try
        Return 15
    End Function

    ''
    '' Retrieve the latest version number of the application
    ''
    Public Function GetSoftwareUpdate() As Boolean
        Dim min_wait_minutes As Integer = 15
        Try
            If Not VerifyAction(False, "next_software_update", False, SpecialSettings.EnableUpdates) Then Return False

            Common.Log.Info("Checking for software update to {0}", Common.GetAppVersion())
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.CheckingUpdatesStarted, Nothing))

            Dim requestURL As String = String.Format("http://{0}/cgi-bin/downloads.cgi?op=get_version&number={1}", Common.GetServer(), Common.GetAppId())

            Dim update_available As Boolean = Web.HttpGet(requestURL, AddressOf GetSoftwareUpdateReply)
            TimeTable.SetTimeout("next_software_update", SOFTWARE_UPDATE_INTERVAL, True)

            If update_available Then
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SoftwareUpdateAvailable, Nothing))
            Else
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.CheckingUpdatesCompleted, Nothing))
            End If

            Return update_available
        Catch ex As WebException
            Common.Log.Exception(ex)
            TimeTable.SetTimeout("next_internet_check", 1, True)
            min_wait_minutes = HttpErrorHandler(DirectCast(ex.Response, HttpWebResponse))
        Catch ex As Exception
            Common.Log.Exception(ex)
        End Try
        TimeTable.SetTimeout("next_software_update", min_wait_minutes, True)
        RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.CheckingUpdatesFailed, Nothing))
        Return False
    End Function

    ''
    '' Handle the software update reply
    ''
    Private Function GetSoftwareUpdateReply(ByVal inStream As Stream) As Boolean
        Try
            Using reader As New StreamReader(inStream)
                ' Compare the returned version with the current. Data is returned in the format X.X.X.X (eg: 2.9.5.611)
                Dim update_available As Boolean = False
                Dim server_version As String = reader.ReadToEnd()
                Dim client_version As String = Common.GetAppVersion()
                Dim client_split As String() = client_version.Split("."c)
                Dim server_split As String() = server_version.Split("."c)

                If client_split.Length >= 4 And server_split.Length >= 4 Then
                    For i As Integer = 0 To 3
                        Dim server_part = Common.SafeToInteger(server_split(i), 0)
                        Dim client_part = Common.SafeToInteger(client_split(i), 0)

                        If server_part > client_part Then
                            update_available = True
                            Exit For
                        ElseIf server_part < client_part Then
                            Exit For
                        End If
                    Next i
                End If

                If update_available Then
                    Common.Log.Info("Update {0} is available", server_version)
                    Return True
                Else
                    Common.Log.Info("Current version {0} is the latest", client_version)
                    Return False
                End If
            End Using

        Catch ex As Exception
            Common.Log.Exception(ex)
            Return False
        End Try
    End Function

    ''********************************************************************************
    '' Device Selection
    ''********************************************************************************
    ''
    '' Loads the device list (and current devices) before giving the option for a selected device
    ''
    Public Function LoadDevices() As Boolean
        'Check for last device download time
        'If a device choice is made
        Dim message As String = "Loading devices.."
        Dim notifyStart As ClientEvents.ClientEvent = ClientEvents.ClientEvent.LoadingDevicesStarted
        Dim notifyComplete As ClientEvents.ClientEvent = ClientEvents.ClientEvent.LoadingDevicesCompleted
        Dim notifyFailed As ClientEvents.ClientEvent = ClientEvents.ClientEvent.LoadingDevicesFailed

        ' Special case: perform a different operation if the user isn't currently authorised
        If Not UserSettings.Authorised Then
            message = "Logging in.."
            notifyStart = ClientEvents.ClientEvent.UserAuthorising
            notifyComplete = ClientEvents.ClientEvent.UserAuthorised
            notifyFailed = ClientEvents.ClientEvent.UserUnauthorised
        End If

        Try
            Common.Log.Info(message)
            Dim requestURL As String = String.Format("http://{0}/cgi-bin/epg/webpimpdevices.cgi?op=get_devices&format=plist", Common.GetServer())
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(notifyStart, Nothing))

            If Web.HttpGet(requestURL, AddressOf GetDevicesReply) Then
                UserSettings.Authorised = True
                Common.SaveSetting("authorised", True)
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(notifyComplete, Nothing))
                Return True
            Else
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(notifyFailed, Nothing))
                Return False
            End If
        Catch ex As WebException
            Common.Log.Exception(ex)
            TimeTable.SetTimeout("next_internet_check", 1, True)

            HttpErrorHandler(DirectCast(ex.Response, HttpWebResponse))
            UserSettings.RetryAuth = True
            Return False
        Catch e As Exception
            Common.Log.Exception(e)
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(notifyFailed, Nothing))
            Return False
        End Try
    End Function

    ''
    '' Handle the device list download
    ''
    Private Function GetDevicesReply(ByVal inStream As Stream) As Boolean
        Common.Log.Info("Receiving device list:")

        Dim xmldoc As New XmlDocument()
        xmldoc.XmlResolver = Nothing
        xmldoc.Load(inStream)
        Dim returnCode As Integer = 0

        Dim nodelist As XmlNodeList

        SyncLock IceCache.Lock
            IceCache.Devices.Clear()
            Dim current_device As Device = Nothing

            nodelist = xmldoc.SelectNodes("//dict/key")

            For Each node As XmlNode In nodelist
                Select Case node.InnerText
                    Case "return_code"
                        Integer.TryParse(node.NextSibling.InnerText, returnCode)
                    Case "id"
                        current_device = New Device()
                        Integer.TryParse(node.NextSibling.InnerText, current_device.Id)
                    Case "label"
                        current_device.Label = node.NextSibling.InnerText
                    Case "manufacturer"
                        current_device.Manufacturer = node.NextSibling.InnerText
                    Case "model"
                        current_device.Model = node.NextSibling.InnerText
                        ' this is the last value we read, so save to collection here
                        IceCache.Devices.AddUnique(current_device)
                        Common.Log.Info("  Device {0} - {1}", current_device.Id, current_device.Label)
                End Select
                If returnCode <> 0 Then
                    Return False
                End If
            Next
        End SyncLock

        If IceCache.Devices.Count() = 0 Then
            Common.Log.Warn("  No devices!")
        End If

        ' Restore the previously selected device
        IceCache.Devices.SetCurrentDevice(UserSettings.DeviceLabel)

        Return True
    End Function

    ''********************************************************************************
    '' Electronic Program Guide
    ''********************************************************************************
    ''
    '' Load the EPG
    ''
    Public Function LoadEpg() As Boolean
        Try
            If Not _configured Then Return False

            Common.Log.Debug("Loading EPG...")
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingEpgStarted, Nothing))

            Select Case _media_center.LoadEpg()
                Case MediaCenter.EpgLoadStatus.LoadSuccess
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingEpgCompleted, Nothing))
                    Return True
                Case MediaCenter.EpgLoadStatus.LoadDownloadFailed
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingEpgDownloadFailed, Nothing))
                    Return False
                Case MediaCenter.EpgLoadStatus.LoadNotRequired
                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingEpgNotRequired, Nothing))
                    Return False
            End Select

            Return True
        Catch e As WebException
            Common.Log.Exception(e)
            TimeTable.SetTimeout("next_internet_check", 1, True)
        Catch e As Exception
            Common.Log.Exception(e)
        End Try
        Return False
    End Function

    ''********************************************************************************
    '' ICE Link
    ''********************************************************************************
    ''
    '' Request the list of channels from Webticket
    ''
    Public Function LoadChannels() As Boolean
        Dim min_wait_minutes As Integer = 15

        Try
            Common.Log.Debug("Loading channels..")
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingChannelsStarted, Nothing))

            Dim requestMsg As New GetChannelsRequest()
            Dim replyMsg As New GetChannelsReply()
            Dim request_url As String = Common.GetIceLinkUrlEx("get_channels")

            If Web.HttpPost(request_url, requestMsg, replyMsg) Then
                SyncLock IceCache.Lock
                    IceCache.Channels.Clear()
                    IceCache.Channels.AddRange(replyMsg.Channels)
                    IceCache.Channels.Save()

                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.LoadingChannelsCompleted, Nothing))
                End SyncLock
                Return True
            Else
                min_wait_minutes = replyMsg.MessageWaitMinutes
            End If
        Catch e As WebException
            Common.Log.Exception(e)
            TimeTable.SetTimeout("next_internet_check", 1, True)
            min_wait_minutes = HttpErrorHandler(DirectCast(e.Response, HttpWebResponse))
        Catch e As Exception
            Common.Log.Exception(e)
            min_wait_minutes = Common.ERROR_WAIT_MINUTES
        End Try
        Return False
    End Function

    ''
    '' Check if there is anything on the task server
    ''
    Public Function GetSchedulerTasks() As Boolean
        Dim min_wait_minutes As Integer = 15

        Try
            Common.Log.Debug("Getting scheduler tasks..")
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.GettingTasksStarted, Nothing))

            Dim RequestMsg As New GetSchedulerTasksRequest()
            Dim ReplyMsg As New GetSchedulerTasksReply()

            ' Use the last task uid to prime the return result, and receive all new tasks
            RequestMsg.LastTaskUID = UserSettings.LastTaskUid

            If Web.HttpPost(Common.GetIceLinkUrlEx("get_scheduler_tasks"), RequestMsg, ReplyMsg) Then
                SyncLock IceCache.Lock
                    If ReplyMsg.Count > 0 Then
                        Common.Log.Info("Downloaded {0} tasks", ReplyMsg.Count)

                        ' Enqueue the results
                        IceCache.SchedulerInbox.AddRange(ReplyMsg.SchedulerTasks)
                        IceCache.SchedulerInbox.Save()

                        ' Save last good task uid
                        UserSettings.LastTaskUid = ReplyMsg.SchedulerTasks.Last().Uid
                        Common.SaveSetting(UserSettings.MY_LAST_TASK_UID, UserSettings.LastTaskUid)
                    Else
                        Common.Log.Info("There were no tasks on the server")
                    End If

                    ' Force the initial timetable item to be set close to NOW, don't reset to full interval again until an actual
                    ' timer item has been received
                    TimeTable.SetTimeout("last_scheduler_update", 0, True)
                    suggestedWaitMinutes = ReplyMsg.MessageWaitMinutes

                    RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.GettingTasksCompleted, ReplyMsg.Count))
                End SyncLock
                Return True
            Else
                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.GettingTasksFailed, Nothing))
                min_wait_minutes = ReplyMsg.MessageWaitMinutes
            End If
        Catch e As WebException
            Common.Log.Exception(e)
            TimeTable.SetTimeout("next_internet_check", 1, True)
            min_wait_minutes = HttpErrorHandler(DirectCast(e.Response, HttpWebResponse))
        Catch e As Exception
            Common.Log.Exception(e)
            min_wait_minutes = Common.ERROR_WAIT_MINUTES
        End Try
        Return False
    End Function

    ''
    '' Send the current state of certain tasks to the server
    ''
    Public Function SendSchedulerState() As Boolean
        Dim min_wait_minutes As Integer = 15
        Try
            If IceCache.SchedulerOutbox.Count() = 0 Then Return False

            Common.Log.Debug("Sending scheduler updates..")
            RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingTasksStarted, Nothing))

            Dim RequestMsg As New SendSchedulerStateRequest()
            Dim ReplyMsg As New SendSchedulerStateReply()

            ' Add all the items into one large message
            RequestMsg.AddRange(IceCache.SchedulerOutbox)

            If Web.HttpPost(Common.GetIceLinkUrlEx("send_scheduler_state"), RequestMsg, ReplyMsg) Then
                Common.Log.Info("Uploaded {0} tasks", RequestMsg.Count)

                SyncLock IceCache.Lock
                    IceCache.SchedulerOutbox.Clear()
                    IceCache.SchedulerOutbox.Save()
                    TimeTable.SetTimeout("next_send_scheduler_state", ReplyMsg.MessageWaitMinutes, True)
                    TimeTable.SetTimeout("last_scheduler_update", 0, True)
                End SyncLock

                RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingTasksCompleted, RequestMsg.Count))
                Return True
            Else
                min_wait_minutes = ReplyMsg.MessageWaitMinutes
            End If
        Catch e As WebException
            Common.Log.Exception(e)
            TimeTable.SetTimeout("next_internet_check", 1, True)
            min_wait_minutes = HttpErrorHandler(DirectCast(e.Response, HttpWebResponse))
        Catch e As Exception
            Common.Log.Exception(e)
            min_wait_minutes = Common.ERROR_WAIT_MINUTES
        End Try

        ' Default to retry at x minutes
        TimeTable.SetTimeout("next_send_scheduler_state", min_wait_minutes, True)

        RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SendingTasksFailed, Nothing))
        Return False
    End Function

    ''
    '' Handle all syncrhonisation between the client and the server
    ''
    Public Sub ServerSync()
        ' only sync if we know the user exists
        If Not UserSettings.Authorised Then Exit Sub

        RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SyncStarted, Nothing))
        Dim sync_started As DateTime = DateTime.UtcNow

        Dim doSync As Boolean = UserSettings.AutoSync Or UserSettings.ManualSync

        ' reset the timetable if we haven't performed a full sync for a while (approx 4 hours)
        If TimeTable.Expired("next_full_sync") Then
            TimeTable.ResetSync()
        End If

        If VerifyAction(False, "next_sync", True, doSync) Then
            Try
                If IceCache.Devices.CurrentDevice Is Nothing Then
                    ' Get EPG without syncinc
                    LoadEpg()
                Else
                    ' Sync the channel lineup normally
                    LoadChannels()
                    ' Sync the EPG normally
                    LoadEpg()

                    ' Retrieve scheduler_tasks
                    GetSchedulerTasks()
                    ProcessSchedulerTasks()
                End If

            Catch ex As Exception
                Common.Log.Exception(ex)
            Finally
                ' Update the last sync timer
                TimeTable.SetLastSyncTime(sync_started)
                TimeTable.SetTimeout("next_sync", Math.Max(suggestedWaitMinutes, 15), True)
            End Try
        End If

        If VerifyAction(True, "next_send_scheduler_state", True, doSync) Then
            Try
                ' Upload completed tasks
                SendSchedulerState()

            Catch ex As Exception
                Common.Log.Exception(ex)
            Finally
                ' Check for scheduler state uploads every 1 minute until the outbox is empty
                TimeTable.SetTimeout("next_send_scheduler_state", 1, True)
            End Try
        End If

        ' Disable the manual sync flag
        UserSettings.ManualSync = False
        RaiseEvent ClientEventOccurred(Me, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SyncCompleted, Nothing))
    End Sub

    Public Sub OnTaskScheduled(ByVal task As IceLink.SchedulerTask) Handles _media_center.OnTaskScheduled
        SyncLock IceCache.Lock
            Common.Log.Info("Task {0} was scheduled", task.Uid)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_PENDING
            IceCache.SchedulerQueue.AddUnique(task)
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, "Scheduled")
            IceCache.SchedulerOutbox.Save()

            ' Mark original timer as completed in exceptions
            IceCache.SchedulerExceptions.Remove(task)
            IceCache.SchedulerExceptions.Save()
        End SyncLock
    End Sub

    Public Sub OnTaskRecording(ByVal task As IceLink.SchedulerTask) Handles _media_center.OnTaskRecording
        SyncLock IceCache.Lock
            Common.Log.Info("Task {0} is recording", task.Uid)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_RUNNING
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, "Recording")
            IceCache.SchedulerOutbox.Save()

            ' Mark original timer as completed in exceptions
            IceCache.SchedulerExceptions.Remove(task)
            IceCache.SchedulerExceptions.Save()
        End SyncLock
    End Sub

    Public Sub OnTaskCancelled(ByVal task As IceLink.SchedulerTask) Handles _media_center.OnTaskCancelled
        SyncLock IceCache.Lock
            Common.Log.Info("Task {0} was cancelled", task.Uid)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_COMPLETED
            task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_FORGET
            task.ActionData = New SchedulerTaskForgetActionData()
            IceCache.SchedulerQueue.Remove(task)
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, "Cancelled")
            IceCache.SchedulerOutbox.Save()
            IceCache.SchedulerExceptions.Remove(task)
            IceCache.SchedulerExceptions.Save()
        End SyncLock
    End Sub

    Public Sub OnTaskCompleted(ByVal task As IceLink.SchedulerTask) Handles _media_center.OnTaskCompleted
        SyncLock IceCache.Lock
            Common.Log.Info("Task {0} has completed", task.Uid)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_COMPLETED
            IceCache.SchedulerQueue.Remove(task)
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, "Completed")
            IceCache.SchedulerOutbox.Save()
            IceCache.SchedulerExceptions.Remove(task)
            IceCache.SchedulerExceptions.Save()
        End SyncLock
    End Sub

    Public Sub OnTaskFailed(ByVal task As IceLink.SchedulerTask, ByVal message As String) Handles _media_center.OnTaskFailed
        SyncLock IceCache.Lock
            Common.Log.Info("Task {0} has failed - {1}", task.Uid, message)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_FAILED
            IceCache.SchedulerQueue.Remove(task)
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, String.Format("Failed - {0}", message))
            IceCache.SchedulerOutbox.Save()
            IceCache.SchedulerExceptions.Remove(task)
            IceCache.SchedulerExceptions.Save()
        End SyncLock
    End Sub

    Public Sub OnTaskDeferred(ByVal task As IceLink.SchedulerTask) Handles _media_center.OnTaskDeferred
        ' Only defer record tasks
        If task.TaskType <> SchedulerTask.SchedulerTaskType.TT_TIMER Then Exit Sub
        If task.TaskAction <> SchedulerTask.SchedulerTaskAction.TA_RECORD Then Exit Sub

        Dim data As SchedulerTimerTaskData = TryCast(task.TaskData, SchedulerTimerTaskData)
        If data Is Nothing Then Exit Sub

        ' If the task is in the past, completely ignore it
        Dim start As DateTime = data.startTime.ToDateTime
        Dim [end] As DateTime = start.AddMinutes(data.duration.TotalMinutes)

        If [end] < DateTime.UtcNow Then Exit Sub

        ' Defer the action until the next sync
        SyncLock IceCache.Lock
            ' Already explicitily noted as an exception task?
            If IceCache.SchedulerExceptions.Contains(task) Then
                OnTaskFailed(task, "Not found in EPG")
                Exit Sub
            End If

            IceCache.SchedulerExceptions.AddReplace(task)
            IceCache.SchedulerExceptions.Save()

            Common.Log.Info("Task {0} deferred until next sync", task.Uid)
        End SyncLock
    End Sub

    Public Sub OnTaskNotCancelled(ByVal task As IceLink.SchedulerTask, ByVal message As String) Handles _media_center.OnTaskNotCancelled
        SyncLock IceCache.Lock
            Common.Log.Debug("Task {0} was not cancelled - {1}", task.Uid, message)

            ' Update the queue
            task.TaskState = SchedulerTask.SchedulerTaskState.TS_FAILED
            task.TaskAction = SchedulerTask.SchedulerTaskAction.TA_FORGET
            task.ActionData = New SchedulerTaskForgetActionData()
            IceCache.SchedulerQueue.Remove(task)
            IceCache.SchedulerQueue.Save()

            IceCache.SchedulerOutbox.Post(task, String.Format("Failed - {0}", message))
            IceCache.SchedulerOutbox.Save()
        End SyncLock
    End Sub

    Public Class ReportData
        Public Username, Email, Description As String
    End Class
End Class
