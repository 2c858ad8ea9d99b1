' Holds the settings pages, log viewer and IceLink client status for the main window. The proxy,
' appearance, padding and device pages load their controls from UserSettings; user edits call
' SaveRequired(True), which enables Save and Cancel together. While the form fills controls from
' code, the shared _ignore_events flag stops those changes from enabling Save and Cancel.
' SaveButton_Click copies every control back into UserSettings and persists it, and
' CancelButton_Click reloads the stored values. Client events and log lines can arrive on any
' thread, so their handlers move onto the UI thread through Invoke before they touch controls. The
' testing page differs: it writes SpecialSettings as soon as a control changes.
Imports System.Net
Imports QuareTor.Interactive.ClientEvents
Imports QuareTor.IceLink
Imports QuareTor.Logging

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements ILogViewer

    ' proxy page
    Private Sub UpdateView_ProxyPage()

        ' Fills the proxy fields for whichever mode button is checked; when no button is checked,
        ' nothing changes. Manual mode shows every stored value and makes it editable. System mode
        ' shows the OS proxy for the service URL as read-only and keeps the credentials editable.
        ' None mode greys out everything. Setting Text raises each field's TextChanged handler,
        ' which enables Save unless _ignore_events is set.
        If ProxyManualButton.Checked Then
            ''Manually set proxy
            ProxyHostField.Text = UserSettings.ProxyHost
            ProxyHostField.Enabled = True
            ProxyHostLabel.Enabled = True

            ProxyPortField.Text = UserSettings.ProxyPort
            ProxyPortField.Enabled = True
            ProxyPortLabel.Enabled = True

            ProxyUserField.Text = UserSettings.ProxyUser
            ProxyUserField.Enabled = True
            ProxyUserLabel.Enabled = True

            ProxyPassField.Text = UserSettings.ProxyPass
            ProxyPassField.Enabled = True
            ProxyPassLabel.Enabled = True

            ProxyDomainField.Text = UserSettings.ProxyDomain
            ProxyDomainLabel.Enabled = True
            ProxyDomainField.Enabled = True
        ElseIf ProxySystemButton.Checked Then
            ''Use system setting

            Dim web_proxy As IWebProxy
            ' GetSystemWebProxy reads the Windows proxy configuration. GetProxy returns the
            ' destination URI itself when no proxy applies to that host, so comparing the two URIs
            ' tells direct access apart from a proxied connection.
            web_proxy = WebRequest.GetSystemWebProxy()
            Dim serviceUri As New Uri(GetIceLinkUrl())
            Dim proxyUri As Uri = web_proxy.GetProxy(serviceUri)

            ' Direct access gives an empty host and port. A proxy listening on port 8080 shows its
            ' host name and 8080. SaveButton_Click still copies these displayed values into
            ' UserSettings.
            ProxyHostField.Text = IIf(serviceUri.Equals(proxyUri), "", proxyUri.Host)
            ProxyHostField.Enabled = False
            ProxyHostLabel.Enabled = False

            ' IIf returns Object, so the integer port is turned into text when it is assigned to
            ' Text.
            ProxyPortField.Text = IIf(serviceUri.Equals(proxyUri), "", proxyUri.Port)
            ProxyPortField.Enabled = False
            ProxyPortLabel.Enabled = False

            ' In system mode the OS supplies only host and port, so user, password and domain
            ' still come from UserSettings and stay editable.
            ProxyUserField.Text = UserSettings.ProxyUser
            ProxyUserField.Enabled = True
            ProxyUserLabel.Enabled = True

            ProxyPassField.Text = UserSettings.ProxyPass
            ProxyPassField.Enabled = True
            ProxyPassLabel.Enabled = True

            ProxyDomainField.Text = UserSettings.ProxyDomain
            ProxyDomainLabel.Enabled = True
            ProxyDomainField.Enabled = True
        ElseIf ProxyNoneButton.Checked Then
            ''No proxy

            ProxyHostField.Text = UserSettings.ProxyHost
            ' None mode still shows the stored values, greyed out. Switching back to manual
            ' therefore shows them again, and Save writes them back unchanged.
            ProxyHostField.Enabled = False
            ProxyHostLabel.Enabled = False

            ProxyPortField.Text = UserSettings.ProxyPort
            ProxyPortField.Enabled = False
            ProxyPortLabel.Enabled = False

            ProxyUserField.Text = UserSettings.ProxyUser
            ProxyUserField.Enabled = False
            ProxyUserLabel.Enabled = False

            ProxyPassField.Text = UserSettings.ProxyPass
            ProxyPassField.Enabled = False
            ProxyPassLabel.Enabled = False

            ProxyDomainField.Text = UserSettings.ProxyDomain
            ProxyDomainLabel.Enabled = False
            ProxyDomainField.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Turns the radio buttons into the string stored as ProxyType, checking manual first and then
    ''' system. When no button is checked, the result is still "none".
    ''' </summary>
    Private Function GetProxyType() As String
        If ProxyManualButton.Checked Then
            Return "manual"
        End If

        If ProxySystemButton.Checked Then
            Return "system"
        End If

        Return "none"
    End Function

    Private Sub ProxyManualButton_Click(
                ByVal sender As System.Object,
                ByVal e As System.EventArgs
            ) Handles ProxyManualButton.Click

        ' Unlike the TextChanged handlers, these mode handlers ignore _ignore_events, so every
        ' click redraws the page and enables Save and Cancel.
        UpdateView_ProxyPage()
        SaveRequired(True)
    End Sub

    Private Sub ProxySystemButton_Clicked(
                ByVal sender As System.Object,
                ByVal e As System.EventArgs
            ) Handles ProxySystemButton.Click

        UpdateView_ProxyPage()
        SaveRequired(True)
    End Sub

    Private Sub ProxyNoneButton_Clicked(
                ByVal sender As System.Object,
                ByVal e As System.EventArgs
            ) Handles ProxyNoneButton.Click

        UpdateView_ProxyPage()
        SaveRequired(True)
    End Sub

    Private Sub ProxyHostField_TextChanged(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ProxyHostField.TextChanged

        ' ConfigureDevices sets _ignore_events while it rebuilds the device list from code, and
        ' this guard keeps such programmatic edits from enabling Save and Cancel. Only edits made
        ' while the flag is clear count as unsaved changes.
        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ProxyPortField_TextChanged(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ProxyPortField.TextChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ProxyUserField_TextChanged(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ProxyUserField.TextChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ProxyPassField_TextChanged(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ProxyPassField.TextChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ProxyDomainField_TextChanged(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ProxyDomainField.TextChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    ' download page
    Private Sub EpgDownloadTimes_SelectedIndexChanged(
                    ByVal sender As System.Object,
                    ByVal e As System.EventArgs
                )

        ' These two download-page handlers have no Handles clause, so they run only if something
        ' attaches them with AddHandler. When they do run, they use the same guard as the other
        ' handlers.
        If _ignore_events Then Exit Sub
        SaveRequired(True)
    End Sub

    Private Sub EpgDownloadAutoButton_CheckedChanged(
                    ByVal sender As System.Object,
                    ByVal e As System.EventArgs
                )

        If _ignore_events Then Exit Sub

        SaveRequired(True)
    End Sub

    ' appearance page
    Private Sub showSplashCheckbox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowSplashCheckbox.Click

        If _ignore_events Then
            Exit Sub
        End If

        ' For a checkbox, CheckedChanged has already run when Click fires, so Checked holds the
        ' state after the toggle. CStr turns the Object returned by IIf into the String the log
        ' format needs.
        Log.Info("User {0} splash screen", CStr(IIf(ShowSplashCheckbox.Checked, "enables", "disables")))
        SaveRequired(True)
    End Sub

    Private Sub AutoStartCheckbox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoStartCheckbox.Click
        If _ignore_events Then
            Exit Sub
        End If

        ' Same pattern as the splash checkbox: Click logs the user's choice and the CheckedChanged
        ' handler below also enables Save, so one click calls SaveRequired(True) twice.
        Log.Info("User {0} auto start", CStr(IIf(AutoStartCheckbox.Checked, "enables", "disables")))
        SaveRequired(True)
    End Sub

    Private Sub AutoStartCheckbox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles AutoStartCheckbox.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ShowSplashCheckbox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowSplashCheckbox.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub StartInSystrayCheckbox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartInSystrayCheckbox.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    ' DEVICE MANAGEMENT
    Private Sub SaveDevice()
        ' SelectedItem is Nothing when the list has no selection, which leads to the no-device
        ' branch below. After SetCurrentDevice, the label is saved under device_label in every
        ' case, including when it is empty.
        UserSettings.DeviceLabel = DeviceList.SelectedItem

        If _
            String.IsNullOrEmpty(UserSettings.DeviceLabel) OrElse
            UserSettings.DeviceLabel = NO_DEVICE_LABEL _
        Then
            ' user has selected "no device" -- so unregister as current device
            IceCache.Devices.SetCurrentDevice(Nothing)
        Else
            ' inform the server that this user's primary device has changed
            IceCache.Devices.SetCurrentDevice(UserSettings.DeviceLabel)
        End If
        SaveSetting("device_label", UserSettings.DeviceLabel)
    End Sub

    Private Sub ConfigureDevices()
        ' Rebuilds the combo box from IceCache.Devices inside BeginUpdate and EndUpdate, with
        ' _ignore_events set so the selection change does not enable Save. It then calls
        ' SaveDevice, so every rebuild registers the selected device again and saves its label.
        _ignore_events = True

        DeviceList.BeginUpdate()
        DeviceList.Enabled = True
        DeviceList.Items.Clear()

        Dim sel_text As String

        ' load devices

        For Each dev As Device In IceCache.Devices
            DeviceList.Items.Add(dev.Label)
        Next

        ' add "no device - just guide" "device" -- so it can be reselected
        DeviceList.Items.Add(NO_DEVICE_LABEL)

        ' select current device in Combobox -- if possible

        If Not String.IsNullOrEmpty(UserSettings.DeviceLabel) Then
            ' Exit For leaves sel_text on the matching item. When nothing matches, For Each leaves
            ' sel_text on the last item, which is always NO_DEVICE_LABEL. For example, a stored
            ' "Lounge" among devices Lounge and Bedroom selects Lounge, while a label that is no
            ' longer listed lands on the no-device entry.
            For Each sel_text In DeviceList.Items
                If UserSettings.DeviceLabel = sel_text Then
                    Exit For
                End If
            Next
        End If

        ' sel_text is still Nothing here only when no label was stored, because the search loop
        ' was skipped.
        If String.IsNullOrEmpty(sel_text) Then
            ' nothing selected yet, so fall back to "no device"
            sel_text = NO_DEVICE_LABEL
        End If

        ' IndexOf compares strings by value, so when two devices share a label, the first one is
        ' selected.
        DeviceList.SelectedIndex = DeviceList.Items.IndexOf(sel_text)

        DeviceList.EndUpdate()

        SaveDevice()

        _ignore_events = False


    End Sub


    Private Sub LoginButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoginButton.Click
        ' user pressed the login button
        UserSettings.Authorised = False
        ' Marks the user unauthorised and stores the username exactly as typed. It then zeroes the
        ' next_login entry, sets RetryAuth and wakes the client, so the client can start a new
        ' login right away.
        UserSettings.Username = UsernameField.Text
        SaveSetting("username", UserSettings.Username)
        UserSettings.Password = PasswordField.Text
        ' An empty password is stored as an empty string; any other password is stored encrypted,
        ' while UserSettings.Password keeps the plain text.
        SaveSetting(
            "password",
            IIf(
                String.IsNullOrEmpty(UserSettings.Password),
                "",
                Encrypt(UserSettings.Password)
            )
        )

        TimeTable.SetTimeout("next_login", 0, True)
        UserSettings.RetryAuth = True
        _ice_client.WakeUp()
    End Sub

    Private Sub ReloadButton_Click(
                 ByVal sender As System.Object,
                 ByVal e As System.EventArgs
            ) Handles ReloadDevicesButton.Click

        ' user pressed the reload devices button
        UserSettings.Username = UserSettings.Username
        ' Unlike the Login button, this keeps the stored username, takes only the password from
        ' the field and leaves Authorised unchanged. It then uses the same next_login reset and
        ' wake-up.
        SaveSetting("username", UserSettings.Username)
        UserSettings.Password = PasswordField.Text
        SaveSetting("password", IIf(String.IsNullOrEmpty(UserSettings.Password), "", Encrypt(UserSettings.Password)))

        UserSettings.RetryAuth = True
        TimeTable.SetTimeout("next_login", 0, True)
        _ice_client.WakeUp()

    End Sub

    ' APPLY AND CANCEL BUTTONS
    Private Sub SaveRequired(ByVal required As Boolean)
        ' Save and Cancel are always switched together, so both show whether the controls hold
        ' edits that are not yet in UserSettings.
        SaveButton.Enabled = required
        MyCancelButton.Enabled = required
    End Sub

    ''' <summary>
    ''' Copies every page's controls into UserSettings, persists them with SaveAll, applies the
    ''' auto-start and proxy changes, and forces a new login only when the username or password
    ''' differs from the stored value.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        ' user clicked the "OK" button
        Log.Debug("User clicks Apply")

        ' authorisation
        Dim credentialsChanged As Boolean = False

        ' VB string comparison treats Nothing as empty, so an empty field compared with an unset
        ' username does not count as a change.
        If UserSettings.Username <> UsernameField.Text Then
            UserSettings.Username = UsernameField.Text
            credentialsChanged = True
        End If

        If UserSettings.Password <> PasswordField.Text Then
            UserSettings.Password = PasswordField.Text
            credentialsChanged = True
        End If

        ' device
        SaveDevice()

        UserSettings.AutoSync = AutoSyncCheckbox.Checked

        ' PADDING
        UserSettings.PaddingEnabled = ManualPaddingRadioButton.Checked
        ' The spinners hold minutes and the settings hold seconds, so 5 minutes is stored as 300.
        ' The hard or soft choice is stored as the text from PaddingTypeString.
        UserSettings.PrePadding = Convert.ToInt32(PrepadMinutesSpinner.Value) * 60
        UserSettings.PrePaddingType = IIf(PrepadHardRadioButton.Checked, PaddingTypeString(PaddingType.Hard), PaddingTypeString(PaddingType.Soft))
        UserSettings.PostPadding = Convert.ToInt32(PostpadMinutesSpinner.Value) * 60
        UserSettings.PostPaddingType = IIf(PostpadHardRadioButton.Checked, PaddingTypeString(PaddingType.Hard), PaddingTypeString(PaddingType.Soft))

        ' proxy server
        UserSettings.ProxyType = GetProxyType()
        ' Host and port are copied as displayed. In system mode that means the OS values, or empty
        ' strings for direct access, replace the manual ones.
        UserSettings.ProxyHost = ProxyHostField.Text
        UserSettings.ProxyPort = ProxyPortField.Text
        UserSettings.ProxyUser = ProxyUserField.Text
        UserSettings.ProxyPass = ProxyPassField.Text
        UserSettings.ProxyDomain = ProxyDomainField.Text

        ' GUI
        UserSettings.ShowSplash = ShowSplashCheckbox.Checked
        UserSettings.AutoStart = AutoStartCheckbox.Checked
        ' Add to registry key HKLM or HKCU\Software\Microsoft\Windows\CurrentVersion\Run
        If AutoStartCheckbox.Checked Then
            ' Both calls get the product name and executable path. The startup entry is added or
            ' removed to match the checkbox on every save.
            EnableWindowsAutoStart(System.Windows.Forms.Application.ProductName,
                                   System.Windows.Forms.Application.ExecutablePath)
        Else
            DisableWindowsAutoStart(System.Windows.Forms.Application.ProductName,
                                    System.Windows.Forms.Application.ExecutablePath)
        End If
        UserSettings.StartInSystray = StartInSystrayCheckbox.Checked
        UserSettings.ShowChannelLogos = ChannelLogosCheckbox.Checked

        ' SaveAll runs only after every property above is set, and Web.CheckWebProxy runs after
        ' that.
        UserSettings.SaveAll()

        ' update proxy settings
        Web.CheckWebProxy()

        MyCancelButton.Enabled = False
        SaveButton.Enabled = False

        ' A changed username or password triggers the same immediate retry as the Login button.
        If credentialsChanged Then

            TimeTable.SetTimeout("next_login", 0, True)
            UserSettings.RetryAuth = True
            _ice_client.WakeUp()
        End If

        ' Clears the event guard whatever state earlier loading left it in.
        _ignore_events = False

        HandleTimetableChanged("")
        HandleStatisticChanged("")
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyCancelButton.Click

        ' user clicked the "cancel" button
        Log.Debug("User clicks Cancel")
        ' Throws away edits by reloading the stored settings and redrawing every page from them.
        ' Testing-page switches have already been written to SpecialSettings and are not reloaded
        ' here.
        UserSettings.LoadAll()

        UpdateForm_All(True)

        SaveRequired(False)
    End Sub


    ''' <summary>
    ''' The padding controls only enable Save and Cancel here; SaveButton_Click reads their values.
    ''' </summary>
    Private Sub PrepadMinutesSpinner_ValueChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PrepadMinutesSpinner.ValueChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub PostpadMinutesSpinner_ValueChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PostpadMinutesSpinner.ValueChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub PrepadSoftRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PrepadSoftRadioButton.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub PrepadHardRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PrepadHardRadioButton.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub PostpadSoftRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PostpadSoftRadioButton.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub PostpadHardRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles PostpadHardRadioButton.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        SaveRequired(True)
    End Sub

    Private Sub ManualPaddingRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles ManualPaddingRadioButton.CheckedChanged

        If _ignore_events Then
            Exit Sub
        End If

        ' Moving between the two padding options raises CheckedChanged on both buttons. Each
        ' handler works out the panels from its own state, so both give the same result when
        ' exactly one of them is checked.
        PostpadPanel.Enabled = ManualPaddingRadioButton.Checked
        PrepadPanel.Enabled = ManualPaddingRadioButton.Checked

        SaveRequired(True)
    End Sub

    Private Sub NoPaddingRadioButton_CheckedChanged(
        ByVal sender As System.Object,
        ByVal e As System.EventArgs
    ) Handles NoPaddingRadioButton.CheckedChanged
        If _ignore_events Then
            Exit Sub
        End If

        PostpadPanel.Enabled = Not NoPaddingRadioButton.Checked
        PrepadPanel.Enabled = Not NoPaddingRadioButton.Checked

        SaveRequired(True)
    End Sub

    ''' <summary>
    ''' Log lines can arrive from any thread. Off the UI thread, the call runs itself again through
    ''' Invoke, which waits until the row has been added.
    ''' </summary>
    Public Sub Append(ByVal logTime As Date, ByVal level As Logger.LogLevels, ByVal text As String) Implements ILogViewer.Append
        If LogViewer.InvokeRequired Then
            LogViewer.Invoke(New AppendLogViewerHandler(AddressOf Append), logTime, level, text)
            Exit Sub
        End If

        ' A grid with no columns has nowhere to put the three values, so the entry is dropped.
        If LogViewer.ColumnCount <= 0 Then
            ' discard
            Exit Sub
        End If

        Try
            ' Any exception while adding or styling the row is caught and ignored. ResumeLayout in
            ' Finally matches this SuspendLayout on every path.
            LogViewer.SuspendLayout()

            ' lock widths
            LogViewer.Columns(0).Resizable = DataGridViewTriState.False
            LogViewer.Columns(1).Resizable = DataGridViewTriState.False

            ' Rows.Add returns the new row's index; scrolling to it keeps the newest entry in
            ' view.
            Dim rowIndex As Integer = LogViewer.Rows.Add(logTime, level, text)
            If LogViewer.RowCount > 0 Then
                LogViewer.FirstDisplayedScrollingRowIndex = rowIndex
            End If
            Dim style As DataGridViewCellStyle = LogViewer.Rows(rowIndex).DefaultCellStyle

            ' Only warnings and errors get colours; every other level keeps the grid's default
            ' style. Error text uses the grid's selection fore colour.
            Select Case level
                Case Logger.LogLevels.Warning
                    style.BackColor = WARNING_COLOR
                    style.ForeColor = Color.Black

                Case Logger.LogLevels.Error
                    style.BackColor = ERROR_COLOR

                    style.ForeColor = LogViewer.DefaultCellStyle.SelectionForeColor
            End Select

            ' Keeps the grid bounded by dropping the oldest rows. With a limit of 1000, adding row
            ' 1001 removes row 0.
            While LogViewer.RowCount > MAX_LOGVIEWER_LINES
                LogViewer.Rows.RemoveAt(0)
            End While

        Catch ex As Exception
        Finally
            LogViewer.ResumeLayout()
        End Try
    End Sub


    Public Function LogLevels() As Integer Implements ILogViewer.LogLevels
        ' Reports Logger.LogLevels.All as this viewer's level setting.
        Return Logger.LogLevels.All
    End Function

    Private Sub ClearLogButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearLogButton.Click
        ' Rotates the log file to the same path with ".1" appended, then empties the on-screen
        ' grid.
        Log.Rotate(GetAppPath(FILE_LOG) & ".1")
        LogViewer.Rows.Clear()
    End Sub

    ' IceLink stuff ***************************************

    Private Sub _ice_client_ClientEventOccurred(
                    sender As Object,
                    e As ClientEventArgs
                ) Handles _ice_client.ClientEventOccurred

        ' Hands the event to HandleClientEvent, which moves it onto the UI thread.
        HandleClientEvent(sender, e)
    End Sub

    Private Sub HandleClientEvent(sender As Object, ByVal e As ClientEventArgs)
        ' Client events can be raised off the UI thread. Invoke runs this method again on the UI
        ' thread with the same arguments and waits, so every control update below happens on the
        ' UI thread.
        If InvokeRequired Then
            Invoke(
                New ClientEventHandler(AddressOf HandleClientEvent),
                {sender, e}
            )
            Exit Sub
        End If

        ' Each event sets the UserStatus text and colour: NORMAL_COLOR for progress and success,
        ' red for failures. Some cases also act: they rebuild the device list, show balloon tips,
        ' handle special instructions or prompt for proxy credentials.
        Select Case e.EventId
            Case ClientEvent.UserAuthorising
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = String.Format(MSG_LOGGING_IN, UserSettings.Username)

            Case ClientEvent.UserAuthorised
                ' ConfigureDevices runs both before and after the status update, and each call
                ' rebuilds the list and calls SaveDevice.
                ConfigureDevices()
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = String.Format(MSG_LOGGED_IN, UserSettings.Username)
                ConfigureDevices()

            Case ClientEvent.UserUnauthorised
                ' The balloon appears only while the window is minimised, but the status line
                ' turns red in every window state.
                If WindowState = FormWindowState.Minimized Then
                    notifyIcon.ShowBalloonTip(BALLOON_NOTIFY_TIME, "QuareTor Interactive", "Authorisation failed",
                                              ToolTipIcon.Error)
                End If
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = MSG_NOT_LOGGED_IN

            Case ClientEvent.CheckingUpdatesStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Checking for updates.."

            Case ClientEvent.CheckingUpdatesCompleted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Update check complete."

            Case ClientEvent.CheckingUpdatesFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, update check rescheduled"

            Case ClientEvent.LoadingDevicesStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = MSG_LOADING_DEVICES

            Case ClientEvent.LoadingDevicesCompleted
                ' The count comes from IceCache.Devices, not e.Data. Zero gives the guide-only
                ' text, 1 gives "Loaded 1 device" and 3 gives "Loaded 3 devices".
                Dim count As Integer = IceCache.Devices.Count
                UserStatus.ForeColor = NORMAL_COLOR
                If count <= 0 Then
                    UserStatus.Text = "No devices configured - just guide"
                Else
                    UserStatus.Text = String.Format(
                        "Loaded {0} {1}",
                        count,
                        CStr(IIf(count = 1, "device", "devices"))
                    )
                End If

                ConfigureDevices()

            Case ClientEvent.LoadingDevicesFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, load devices rescheduled"

            Case ClientEvent.LoadingEpgStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = MSG_LOADING_EPG

            Case ClientEvent.LoadingEpgCompleted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "EPG installed OK"

            Case ClientEvent.LoadingEpgFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, EPG install rescheduled"

            Case ClientEvent.LoadingEpgDownloadFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, EPG download rescheduled"

            Case ClientEvent.LoadingEpgNotRequired
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "EPG is OK"

            Case ClientEvent.MediaCenterConfigured
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Media Center OK"

            Case ClientEvent.MediaCenterUnconfigured
                notifyIcon.ShowBalloonTip(
                    BALLOON_NOTIFY_TIME,
                    "QuareTor Interactive",
                    "Media Center not configured",
                    ToolTipIcon.Info
                )

            Case ClientEvent.LoadingChannelsStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Downloading channels.."

            Case ClientEvent.LoadingChannelsCompleted
                ' A channel count of zero or less shows a plain "OK" instead of a count.
                Dim count As Integer = IceCache.Channels.Count
                UserStatus.ForeColor = NORMAL_COLOR
                If count <= 0 Then
                    UserStatus.Text = "OK"
                Else
                    UserStatus.Text = String.Format("Downloaded {0} {1}", count,
                                      CStr(IIf(count = 1, "channel", "channels")))

                End If


            Case ClientEvent.LoadingChannelsFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, channel download rescheduled"


            Case ClientEvent.GettingTasksStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Downloading timers.."

            Case ClientEvent.GettingTasksCompleted
                ' For timers the count arrives in e.Data, and CInt throws unless it is numeric or
                ' numeric text. For example, 2 gives "Downloaded 2 timers".
                Dim count As Integer = CInt(e.Data)
                UserStatus.ForeColor = NORMAL_COLOR
                If count <= 0 Then
                    UserStatus.Text = "OK"
                Else
                    UserStatus.Text = String.Format("Downloaded {0} {1}", count,
                                      CStr(IIf(count = 1, "timer", "timers")))
                End If

            Case ClientEvent.GettingTasksFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, timer download rescheduled"

            Case ClientEvent.SendingTasksStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Uploading timer updates.."

            Case ClientEvent.SendingTasksCompleted
                Dim count As Integer = CInt(e.Data)
                UserStatus.ForeColor = NORMAL_COLOR
                If count <= 0 Then
                    UserStatus.Text = "OK"
                Else
                    UserStatus.Text = String.Format("Sent {0} {1}", count,
                                      CStr(IIf(count = 1, "update", "updates")))
                End If

            Case ClientEvent.SendingTasksFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error, timer updates rescheduled"


            Case ClientEvent.ReceivedSpecialInstructions
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Special instructions received"
                ' e.Data must be a Dictionary(Of String, String) for this event; CType throws for
                ' any other type.
                HandleSpecialInstruction(CType(e.Data, Dictionary(Of String, String)))

            Case ClientEvent.SoftwareUpdateAvailable
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "An update is available"
                CheckVersionLink.Text = MSG_INSTALL_UPDATE

                notifyIcon.ShowBalloonTip(
                    BALLOON_NOTIFY_TIME,
                    "QuareTor Interactive",
                    MSG_UPDATE_AVAILABLE,
                    ToolTipIcon.Info
                )
                ' Records that the update balloon has been shown.
                _notified_update_available = True

            Case ClientEvent.ProxyAuthRequired
                ' hmm, after showing this dialog twice the first time after a weekend,
                ' the event does not appear to fire. So, I've moved it
                ObtainProxyCredentials()

            Case ClientEvent.SendingReportStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Sending problem report.."

            Case ClientEvent.SendingReportFailed
                UserStatus.ForeColor = Color.Red
                UserStatus.Text = "Error sending problem report"
                ' The report button is enabled again after both failure and success, but only
                ' success clears the description field.
                SendReportButton.Enabled = True

            Case ClientEvent.SendingReportCompleted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Report sent. Thankyou!"
                SendReportButton.Enabled = True
                SupportDescriptionField.Text = ""

            Case ClientEvent.SyncStarted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Synchronising EPG and recordings..."

            Case ClientEvent.SyncCompleted
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Synchronisation complete."

            Case ClientEvent.SyncPaused
                UserStatus.ForeColor = NORMAL_COLOR
                UserStatus.Text = "Synchronisation paused while Internet is unavailable."

        End Select

        ' this picks up the above changes and disables the sync button accordingly
        SyncNowButton.Enabled = UserSettings.Authorised AndAlso Not _ice_client.SafeModeEnabled

        ' SetTitle and DoEvents run after every event, including ones that match no case. DoEvents
        ' processes pending window messages so the new status is painted before the method
        ' returns.
        SetTitle()

        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Fills the proxy dialog with the stored user, domain and password, and shows it modally over
    ''' this form. OK zeroes next_login, sets RetryAuth and wakes the client; any other result shows
    ''' a crimson notice. Either way _notified_proxy_auth is cleared and the dialog is disposed,
    ''' because ShowDialog leaves a closed form undisposed.
    ''' </summary>
    Private Sub ObtainProxyCredentials()
        Log.Debug("Prompting user for proxy server credentials")

        Dim frm As New ProxyForm
        frm.StartPosition = FormStartPosition.CenterParent

        frm.ProxyUserField.Text = UserSettings.ProxyUser
        frm.ProxyDomainField.Text = UserSettings.ProxyDomain
        '' don't prompt for proxy password. It was silly anyway. We know it already.
        frm.ProxyPassField.Text = UserSettings.ProxyPass
        frm.ShowDialog(Me)
        ' the dialog sets these values
        If frm.DialogResult = Windows.Forms.DialogResult.OK Then
            UserSettings.RetryAuth = True
            TimeTable.SetTimeout("next_login", 0, True)
            _ice_client.WakeUp()
        Else
            ' whatever. next time they login.. it will work. Right?
            UserStatus.ForeColor = Color.Crimson
            UserStatus.Text = MSG_PROXY_AUTH_REQUIRED
        End If

        _notified_proxy_auth = False
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the keys "safe", "msg" and "notify_user" through the indexer, which throws
    ''' KeyNotFoundException for a missing key. The dictionary must therefore contain all three.
    ''' </summary>
    Private Sub HandleSpecialInstruction(dict As Dictionary(Of String, String))
        Dim tmp As String

        tmp = Nothing


        ' is the app disabled?

        ' changed from 'disabled' to 'safe' 20091002
        tmp = dict("safe")
        ' "1" hides the status line and shows AppDisabledLink; any other value, including empty,
        ' reverses both.
        If tmp = "1" Then
            ''disable the app..
            UserStatus.Visible = False
            AppDisabledLink.Visible = True
        Else
            UserStatus.Visible = True
            AppDisabledLink.Visible = False
        End If

        Dim msg As String = dict("msg")
        If String.IsNullOrEmpty(msg) Then
            msg = ""
        End If

        '  notify the user of this message?

        tmp = dict("notify_user")
        If tmp = "1" Then
            ' ok, we show a messagebox - preferably on the foreground...
            ' with the restored main window.. make ourself the foreground window
            ' as documented on MS site

            _special_message = dict("msg")
            _notified_special_message = True

            ' The window is restored first so the message box appears over it. The flag was set
            ' just above, so the box shows whenever msg is non-empty, and the flag is then
            ' cleared.
            ShowWindow()
            ' We show the message once for every special directive
            If _notified_special_message AndAlso Not String.IsNullOrEmpty(_special_message) Then

                MessageBox.Show(
                    _special_message, "Message from QuareTor",
                    MessageBoxButtons.OK, MessageBoxIcon.Information
                )

                _notified_special_message = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Off the UI thread, this runs itself again there through Invoke with the same key and waits
    ''' for it.
    ''' </summary>
    Private Sub HandleTimetableChanged(key As String)
        If InvokeRequired Then
            Invoke(
                New OnTimeTableChangedHandler(AddressOf HandleTimetableChanged),
                {key}
            )
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Moves onto the UI thread the same way as HandleTimetableChanged, for statistic keys.
    ''' </summary>
    Private Sub HandleStatisticChanged(key As String)
        If InvokeRequired Then
            Invoke(
                New OnStatisticChangedHandler(AddressOf HandleStatisticChanged),
                {key}
            )
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clause on _ice_client_ClientEventOccurred attach to this field.
    ''' Assigning another Client moves that handler from the old instance to the new one.
    ''' </summary>
    Private WithEvents _ice_client As Client

    ' SUPPORT PAGE

    Private Sub ResetGetTasksButton_Click(
                sender As System.Object,
                e As System.EventArgs
            ) Handles ResetGetTasksButton.Click

        ' Zeroes the next_sync entry and wakes the client, the same pattern the login paths use
        ' with next_login.
        TimeTable.SetTimeout("next_sync", 0, True)

        _ice_client.WakeUp()
    End Sub

    Private Sub ResetGetUpdatesButton_Click(
                    sender As System.Object,
                    e As System.EventArgs
                ) Handles ResetGetUpdatesButton.Click
        ' Same zero-and-wake pattern, for the next_software_update entry.
        TimeTable.SetTimeout("next_software_update", 0, True)
        _ice_client.WakeUp()
    End Sub

    ' TESTING PAGE: each control sets its switch in SpecialSettings at once

    Private Sub OverrideServerCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles OverrideServerCheckbox.CheckedChanged
        ' The server, HTTPS and certificate controls can be used only while the override is on.
        ' Turning it off leaves their SpecialSettings values as they were.
        SpecialSettings.OverrideServer = OverrideServerCheckbox.Checked
        ServerField.Enabled = OverrideServerCheckbox.Checked
        UseHttpsCheckbox.Enabled = OverrideServerCheckbox.Checked
        AllCertificatesCheckbox.Enabled = OverrideServerCheckbox.Checked
    End Sub

    Private Sub ServerField_TextChanged(sender As Object, e As EventArgs) Handles ServerField.TextChanged
        SpecialSettings.Server = ServerField.Text
    End Sub

    Private Sub DevServerButton_Click(sender As Object, e As EventArgs) Handles DevServerButton.Click
        ' Setting Text raises ServerField_TextChanged, which copies the preset into
        ' SpecialSettings.Server.
        ServerField.Text = ICE_SERVER_TEST
    End Sub

    Private Sub ProdServerButton_Click(sender As Object, e As EventArgs) Handles ProdServerButton.Click
        ServerField.Text = ICE_SERVER_PROD
    End Sub

    Private Sub OverrideEpgCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles OverrideEpgCheckbox.CheckedChanged
        SpecialSettings.OverrideEpgUrl = OverrideEpgCheckbox.Checked
        ' Only the URL field depends on this override.
        EpgUrlField.Enabled = OverrideEpgCheckbox.Checked
    End Sub

    Private Sub EpgUrlField_TextChanged(sender As Object, e As EventArgs) Handles EpgUrlField.TextChanged
        SpecialSettings.EpgUrl = EpgUrlField.Text
    End Sub

    Private Sub DevEpgButton_Click(sender As Object, e As EventArgs) Handles DevEpgButton.Click
        ' Like the server presets, the URL reaches SpecialSettings.EpgUrl through
        ' EpgUrlField_TextChanged.
        EpgUrlField.Text = GetEpgUrl_Test()
    End Sub

    Private Sub ProdEpgButton_Click(sender As Object, e As EventArgs) Handles ProdEpgButton.Click
        EpgUrlField.Text = GetEpgUrl_Prod()
    End Sub

    Private Sub UseHttpsCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles UseHttpsCheckbox.CheckedChanged
        SpecialSettings.UseHttps = UseHttpsCheckbox.Checked
    End Sub

    Private Sub AllCertificatesCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles AllCertificatesCheckbox.CheckedChanged
        SpecialSettings.AcceptCertificates = AllCertificatesCheckbox.Checked
    End Sub

    ''' <summary>
    ''' These switches bypass Save, Cancel and the _ignore_events guard, so any change to the
    ''' checkbox, even one made from code, updates SpecialSettings at once.
    ''' </summary>
    Private Sub DisableInbandCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles DisableInbandCheckbox.CheckedChanged
        SpecialSettings.DisableInband = DisableInbandCheckbox.Checked
    End Sub

    Private Sub TrySyncCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles TrySyncCheckbox.CheckedChanged
        SpecialSettings.EnableProcessTasks = TrySyncCheckbox.Checked
    End Sub

    Private Sub TryUpdatesCheckbox_CheckedChanged(sender As Object, e As EventArgs) Handles TryUpdatesCheckbox.CheckedChanged
        SpecialSettings.EnableUpdates = TryUpdatesCheckbox.Checked
    End Sub

End Class
