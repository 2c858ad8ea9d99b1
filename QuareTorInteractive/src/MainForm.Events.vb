' Handles the main window's events: it installs process-wide exception handlers, reacts to custom
' window messages, hides the form instead of closing it, and responds to links, buttons and tray
' menu items. Many actions follow the same pattern: set a TimeTable entry's timeout to 0, then
' call WakeUp on the client, so those handlers need the client to be assigned first. Handlers for
' edited settings call SaveRequired only while _ignore_events is False. UpdateForm_All sets that
' flag while it copies stored settings into the controls, so loading values is not taken for a
' user edit. The window really closes only when _terminating is set.
Option Strict Off
Option Explicit On
Imports QuareTor.IceLink
Imports QuareTor.Interactive.Shared
Imports System.Drawing.Image
Imports System.Threading

Imports QuareTor.Logging

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements ILogViewer

    Private WithEvents InteractiveTabs As System.Windows.Forms.TabControl
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox

#Region " Properties "

    ''' <summary>
    ''' Write-once: the first non-Nothing value stays and later assignments are ignored. The getter
    ''' returns Nothing until a client has been set.
    ''' </summary>
    Public Property IceClient() As Client
        Get
            Return _ice_client
        End Get
        Set(value As Client)
            ' Assigning Nothing while the field is still empty changes nothing, so a real client
            ' can still be set later.
            If _ice_client Is Nothing Then
                _ice_client = value
            End If
        End Set
    End Property

#End Region

#Region "Main form events"

    Private Sub InitialiseLogging()
        ' The form implements ILogViewer, so passing Me makes this window a viewer for the shared
        ' log.
        Common.Log.SetLogViewer(Me, True)
    End Sub

    ''' <summary>
    ''' Handles exceptions that reach the AppDomain unhandled, from any thread. It logs the full
    ''' exception text and, if the process is about to end, tells the user and restarts the
    ''' application.
    ''' </summary>
    Private Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception = CType(e.ExceptionObject, Exception)
        Common.Log.Error("Unhandled exception: {0}", ex.ToString())

        ' When IsTerminating is True the runtime ends the process after this handler returns. The
        ' message box and Application.Restart therefore run before that, so the user is told and a
        ' new instance is started.
        If e.IsTerminating Then
            Common.Log.Info("Application will auto-restart")
            MessageBox.Show("An error has occurred and the application will be restarted", Common.GetAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Application.Restart()
        End If
    End Sub

    ' Handle Unhandled Exceptions
    Private Sub UnhandledThreadHandler(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        ' Log is checked for Nothing because this handler can run before logging has been set up.
        ' Unlike the AppDomain handler, it only logs: it shows nothing and does not restart, so
        ' the application keeps running.
        If Common.Log IsNot Nothing Then
            Common.Log.Error("Unhandled thread exception {0}", e.Exception.ToString())
        End If
    End Sub

    ' Create the exception handlers
    Private Sub InitialiseExceptionHandlers()
        If Common.Log IsNot Nothing Then
            Common.Log.Debug("installing exception handlers...")
        End If

        ' Two handlers are needed. Application.ThreadException receives exceptions raised on the
        ' Windows Forms message loop, and AppDomain.UnhandledException receives those that escape
        ' anywhere else.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        AddHandler Application.ThreadException, AddressOf UnhandledThreadHandler
    End Sub

#End Region

#Region " Main form "

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Unless a real shutdown is under way, the close is cancelled and the window is hidden, so
        ' the application stays running in the tray.
        If Not _terminating Then
            e.Cancel = True
            HideWindow()
        Else
            ' The tray icon is hidden before the reference is dropped, so it does not stay in the
            ' notification area after the process exits.
            notifyIcon.Visible = False
            notifyIcon = Nothing
        End If
    End Sub

    ' Process Windows messages
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' m.Msg is a signed Integer, and CType to UInteger throws OverflowException for negative
        ' values such as -1. The test keeps the conversion in range.
        If m.Msg > 0 Then
            Select Case CType(m.Msg, UInteger)
                ' This is how we handle a second instance of the app.
                ' The second instance posts this message and quits
                Case NativeMethods.WM_SHOWME
                    Common.Log.Debug("Second instance tries to start, showing myself")
                    ShowWindow()

                    ' Make ourselves unloadable...
                    ' The installer/uninstaller will post this message to kill a running instance
                Case NativeMethods.WM_SHUTDOWN
                    Common.Log.Debug("Shutdown message received, probably from [un]installer")
                    Terminate()
            End Select
        End If

        ' The base procedure runs for every message, including the two custom ones, so normal
        ' window processing is never skipped.
        MyBase.WndProc(m)
    End Sub

    ' Click on headingPicture link
    Private Sub headingPicture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles headingPicture.Click
        Spawn(Common.GetHomePage() + "/interactive")
        Common.Log.Debug("User clicks interactive link")
    End Sub

    ' Click on logoPicture link
    Private Sub logoPicture_Click(sender As Object, e As EventArgs) Handles logoPicture.Click
        Spawn(Common.GetHomePage())
        Common.Log.Debug("User clicks home page link")
    End Sub

    ' User clicks Close
    Private Sub CloseButton_Click(sender As Object, args As EventArgs) Handles CloseButton.Click
        Common.Log.Debug("User clicks Close")
        HideWindow()
    End Sub

    ' Why is application disabled
    Private Sub AppDisabledLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles AppDisabledLink.LinkClicked
        Common.Log.Debug("User clicks 'Why is application disabled'")

        ' IIf evaluates both arguments and returns an Object; Option Strict Off lets that be
        ' assigned to a String. If no special message is set, the standard disabled text is shown.
        Dim message As String = IIf(String.IsNullOrEmpty(_special_message), MSG_APP_DISABLED, _special_message)
        MessageBox.Show(message, "Message from QuareTor", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' The Account case leaves SaveButton as it was. Switching from Log to Account keeps Save
    ''' hidden, while switching from any other tab to Account keeps it visible. CheckVersionLink is
    ''' shown and RefreshChannelsButton is hidden on every tab.
    ''' </summary>
    Private Sub InteractiveTabs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles InteractiveTabs.SelectedIndexChanged
        ' Change the way that the form works, depending which tab is selected

        Select Case InteractiveTabs.SelectedTab.Name

            Case LogPage.Name
                SaveButton.Visible = False
                MyCancelButton.Visible = False
                ClearLogButton.Visible = True
                CheckVersionLink.Visible = True
                RefreshChannelsButton.Visible = False

            Case AccountPage.Name
                MyCancelButton.Visible = False
                ClearLogButton.Visible = False
                CheckVersionLink.Visible = True
                RefreshChannelsButton.Visible = False

            Case Else
                SaveButton.Visible = True
                MyCancelButton.Visible = True
                ClearLogButton.Visible = False
                CheckVersionLink.Visible = True
                RefreshChannelsButton.Visible = False
        End Select

    End Sub

    ' Perform check version or upgrade, depending on the state
    Private Sub CheckVersionLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles CheckVersionLink.LinkClicked
        Common.Log.Debug("User clicks '{0}'", CheckVersionLink.Text)

        ' The link's text also holds its state. When it reads MSG_INSTALL_UPDATE the user is
        ' offered the update; otherwise the update-check timeout is set to 0 and the client is
        ' woken so it acts on the change.
        If CheckVersionLink.Text = MSG_INSTALL_UPDATE Then
            PromptToInstallUpdate()
        Else
            TimeTable.SetTimeout("next_software_update", 0, True)
            _ice_client.WakeUp()
        End If

    End Sub

    ' Account set up page
    Private Sub AccountSetupLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles AccountSetupLink.LinkClicked
        Spawn(Common.GetHomePage + "/cgi-bin/webmembers.cgi?op=editSubscription")
        Common.Log.Debug("User clicks account setup page")

    End Sub

    ' Interactive page
    Private Sub InteractiveHomeLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles InteractiveHomeLink.LinkClicked
        Spawn(Common.GetHomePage + "/interactive")
        Common.Log.Debug("User clicks interactive link")
    End Sub

    ' Sync now button - click handler
    Private Sub SyncNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SyncNowButton.Click
        ' This is only done by the user request
        UserSettings.ManualSync = True

        TimeTable.ResetSync()
        _ice_client.WakeUp()
    End Sub

    ' Reindex task - link clicked
    Private Sub MediaCenterReindexTaskLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles MediaCenterReindexTaskLink.LinkClicked
        TimeTable.SetTimeout("next_reindex", 0, True)
        _ice_client.WakeUp()

        ' The notice appears after the task is already scheduled, so dismissing it does not cancel
        ' anything.
        MessageBox.Show(MSG_REINDEX_TASK, "Notice", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ' Recover task - link clicked
    Private Sub MediaCenterRecoveryTaskLink_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles MediaCenterRecoveryTaskLink.LinkClicked
        ' Recovery schedules the same "next_reindex" entry as the reindex link, but only after the
        ' user confirms with OK.
        Dim result = MessageBox.Show(MSG_RECOVERY_TASK, "Important!", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation)
        If result = DialogResult.OK Then
            TimeTable.SetTimeout("next_reindex", 0, True)
            _ice_client.WakeUp()
        End If
    End Sub

    ' Plist automatic sync changed
    Private Sub AutoSyncCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles AutoSyncCheckbox.CheckedChanged
        ' The guard stops UpdateForm_All's programmatic changes from marking the form as needing a
        ' save.
        If Not _ignore_events Then
            SaveRequired(True)
        End If
    End Sub

    ' Channels show logo changed
    Private Sub ChannelLogosCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles ChannelLogosCheckbox.CheckedChanged
        If Not _ignore_events Then
            SaveRequired(True)
        End If
    End Sub


    ' Set the title on the window
    Private Sub SetTitle()
        Dim title As String = String.Format("{0} Version {1}", Common.QUARETOR_APPNAME, My.Application.Info.Version.ToString())

        ' The client is checked for Nothing because the title can be set before a client has been
        ' assigned.
        If _ice_client IsNot Nothing AndAlso _ice_client.SafeModeEnabled Then
            title &= " (Disabled)"
        End If

        Me.Text = title
    End Sub

    ' Show the main window in the foreground
    Private Sub ShowWindow()
        ' The taskbar button is restored before the form is shown, then the form is raised,
        ' focused and un-minimised. DoEvents processes pending messages so the window repaints at
        ' once.
        ShowInTaskbar = True
        Me.Show()
        Me.BringToFront()
        Me.Focus()
        WindowState = FormWindowState.Normal
        Application.DoEvents()
    End Sub

    ' Minimise the window
    Private Sub HideWindow()
        ' Hiding also drops the taskbar button and minimises the form, so the tray icon is its
        ' only visible sign.
        ShowInTaskbar = False
        Me.Hide()
        WindowState = FormWindowState.Minimized
        Application.DoEvents()
    End Sub

    ' Update the form with data taken from settings and from the web page
    Private Sub UpdateForm_All(ignoreEvents As Boolean)
        ' The flag is cleared at the end whatever was passed, so after this method returns, events
        ' are no longer ignored.
        _ignore_events = ignoreEvents

        ' Settings page ...
        UsernameField.Text = UserSettings.Username
        PasswordField.Text = UserSettings.Password

        ' Update device list
        DeviceList.BeginUpdate()
        DeviceList.Items.Clear()

        For Each cachedDevice As Device In IceCache.Devices
            DeviceList.Items.Add(cachedDevice.Label)
        Next

        ' An empty saved label is replaced by NO_DEVICE_LABEL and saved, so the selection lookup
        ' below always has a value to match.
        If String.IsNullOrEmpty(UserSettings.DeviceLabel) Then
            UserSettings.DeviceLabel = NO_DEVICE_LABEL
            Common.SaveSetting("device_label", NO_DEVICE_LABEL)
        End If

        ' add device to list if it is not in the list of already registered devices
        Dim device_index As Integer = DeviceList.Items.IndexOf(UserSettings.DeviceLabel)
        ' Example: cached devices A and B, saved label C. The list becomes A, B, C,
        ' NO_DEVICE_LABEL and C is selected at index 2. With a saved label of NO_DEVICE_LABEL, the
        ' list is A, B, NO_DEVICE_LABEL, again index 2. NO_DEVICE_LABEL is always the last entry.
        If device_index < 0 AndAlso UserSettings.DeviceLabel <> NO_DEVICE_LABEL Then
            DeviceList.Items.Add(UserSettings.DeviceLabel)
        End If
        DeviceList.Items.Add(NO_DEVICE_LABEL)
        DeviceList.SelectedIndex = DeviceList.Items.IndexOf(UserSettings.DeviceLabel)

        DeviceList.EndUpdate()

        ' Interactive page ..
        AutoSyncCheckbox.Checked = UserSettings.AutoSync

        ' The timetable and statistic handlers are called directly so their controls are refreshed
        ' along with the rest of the form.
        HandleTimetableChanged("")
        HandleStatisticChanged("")

        ManualPaddingRadioButton.Checked = UserSettings.PaddingEnabled
        NoPaddingRadioButton.Checked = Not UserSettings.PaddingEnabled
        PrepadPanel.Enabled = UserSettings.PaddingEnabled
        PostpadPanel.Enabled = UserSettings.PaddingEnabled

        ' Padding is stored in seconds and shown in whole minutes. Integer division drops the
        ' remainder: 150 seconds gives 2 minutes.
        Dim pre_mins As Integer = UserSettings.PrePadding \ 60
        Dim post_mins As Integer = UserSettings.PostPadding \ 60

        ' NumericUpDown.Value throws ArgumentOutOfRangeException if the minutes fall outside the
        ' spinner's Minimum and Maximum.
        PrepadMinutesSpinner.Value = pre_mins
        PostpadMinutesSpinner.Value = post_mins

        ' Any padding type other than the Soft string, including an empty one, is shown as Hard.
        If UserSettings.PrePaddingType = Common.PaddingTypeString(Common.PaddingType.Soft) Then
            PrepadSoftRadioButton.Checked = True
            PrepadHardRadioButton.Checked = False
        Else
            PrepadSoftRadioButton.Checked = False
            PrepadHardRadioButton.Checked = True
        End If

        If UserSettings.PostPaddingType = Common.PaddingTypeString(Common.PaddingType.Soft) Then
            PostpadSoftRadioButton.Checked = True
            PostpadHardRadioButton.Checked = False
        Else
            PostpadSoftRadioButton.Checked = False
            PostpadHardRadioButton.Checked = True
        End If


        ' Proxy page ..

        Select Case UserSettings.ProxyType
            Case "system"
                ProxySystemButton.Checked = True
            Case "manual"
                ProxyManualButton.Checked = True
            ' An unknown or empty proxy type is shown as no proxy.
            Case Else
                ProxyNoneButton.Checked = True
        End Select

        ' Called after the radio button is set, so the proxy fields reflect the chosen type.
        UpdateView_ProxyPage()

        ' Debug page ....
        ShowSplashCheckbox.Checked = UserSettings.ShowSplash
        AutoStartCheckbox.Checked = UserSettings.AutoStart
        StartInSystrayCheckbox.Checked = UserSettings.StartInSystray
        ChannelLogosCheckbox.Checked = UserSettings.ShowChannelLogos

        ' Testing page ..
        OverrideServerCheckbox.Checked = SpecialSettings.OverrideServer
        ServerField.Text = SpecialSettings.Server
        UseHttpsCheckbox.Checked = SpecialSettings.UseHttps
        AllCertificatesCheckbox.Checked = SpecialSettings.AcceptCertificates
        OverrideEpgCheckbox.Checked = SpecialSettings.OverrideEpgUrl
        EpgUrlField.Text = SpecialSettings.EpgUrl
        DisableInbandCheckbox.Checked = SpecialSettings.DisableInband
        TrySyncCheckbox.Checked = SpecialSettings.EnableProcessTasks
        TryUpdatesCheckbox.Checked = SpecialSettings.EnableUpdates

        _ignore_events = False
    End Sub

#End Region

#Region " Main form ... system tray "

    ' Settings
    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SettingsToolStripMenuItem.Click
        ShowWindow()
    End Sub

    ' ExitToolStripMenuItem_Click
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitToolStripMenuItem.Click
        Terminate()
    End Sub

    ' notifyIcon_MouseDoubleClick
    Private Sub notifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles notifyIcon.MouseDoubleClick
        ShowWindow()
    End Sub

    ' Handle clicking on a balloon tip
    Private Sub notifyIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles notifyIcon.BalloonTipClicked
        ShowWindow()

        ' The special message is shown only when the last balloon was about it. Both flags are
        ' cleared after use, so clicking a later balloon does not repeat the message or the
        ' prompt.
        If _notified_special_message AndAlso Not String.IsNullOrEmpty(_special_message) Then
            MessageBox.Show(_special_message, "Message from QuareTor", MessageBoxButtons.OK, MessageBoxIcon.Information)
            _notified_special_message = False
        End If

        If _notified_update_available Then
            PromptToInstallUpdate()
            _notified_update_available = False
        End If

    End Sub

    ' Prompt to install update
    Private Sub PromptToInstallUpdate()
        Dim message As String = "An update to QuareTor Interactive is available." + vbCrLf + "Would you like to download it now?"
        Dim result = MessageBox.Show(Me, message, "Message from QuareTor", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            ' The download address is built from the current protocol, server and application id.
            ' It is used only if the user answers Yes.
            Dim url As String = String.Format("{0}://{1}/cgi-bin/downloads.cgi?op=get_file&number={2}", Common.GetProtocol, Common.GetServer, Common.GetAppId)
            ShutdownAndRun(url)
        End If
    End Sub


#End Region

#Region " Form validation "

    Private Sub usernameField_TextChanged(sender As Object, e As EventArgs) Handles UsernameField.TextChanged
        If Not _ignore_events Then
            SaveRequired(True)
        End If

    End Sub

    Private Sub passwordField_TextChanged(sender As Object, e As EventArgs) Handles PasswordField.TextChanged
        If Not _ignore_events Then
            SaveRequired(True)
        End If
    End Sub

#End Region

#Region " Device selected "

    ' Left panel selection has changed
    Private Sub DeviceList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DeviceList.SelectedIndexChanged
        ' Unlike the other settings, a device selection is saved at once rather than marked as
        ' needing a save. The log line reports the label after SaveDevice has run.
        If Not _ignore_events Then
            SaveDevice()
            Common.Log.Debug("User sets device to {0}", UserSettings.DeviceLabel)
        End If
    End Sub

#End Region

End Class
