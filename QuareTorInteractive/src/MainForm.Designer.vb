Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Dim DataGridViewCellStyle28 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle29 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.progressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.notifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.headingPicture = New System.Windows.Forms.PictureBox()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.formStartupTimer = New System.Windows.Forms.Timer(Me.components)
        Me.cxMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserStatus = New System.Windows.Forms.Label()
        Me.CheckVersionLink = New System.Windows.Forms.LinkLabel()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.MyCancelButton = New System.Windows.Forms.Button()
        Me.ClearLogButton = New System.Windows.Forms.Button()
        Me.AppDisabledLink = New System.Windows.Forms.LinkLabel()
        Me.RefreshChannelsButton = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.InteractiveHomeLink = New System.Windows.Forms.LinkLabel()
        Me.TestingPage1 = New System.Windows.Forms.TabPage()
        Me.TestingGroup = New System.Windows.Forms.GroupBox()
        Me.ResetGetUpdatesButton = New System.Windows.Forms.Button()
        Me.ResetGetTasksButton = New System.Windows.Forms.Button()
        Me.ProdEpgButton = New System.Windows.Forms.Button()
        Me.DevEpgButton = New System.Windows.Forms.Button()
        Me.ProdServerButton = New System.Windows.Forms.Button()
        Me.DevServerButton = New System.Windows.Forms.Button()
        Me.OverrideEpgCheckbox = New System.Windows.Forms.CheckBox()
        Me.OverrideServerCheckbox = New System.Windows.Forms.CheckBox()
        Me.DisableInbandCheckbox = New System.Windows.Forms.CheckBox()
        Me.TrySyncCheckbox = New System.Windows.Forms.CheckBox()
        Me.TryUpdatesCheckbox = New System.Windows.Forms.CheckBox()
        Me.EpgUrlField = New System.Windows.Forms.TextBox()
        Me.ServerField = New System.Windows.Forms.TextBox()
        Me.AllCertificatesCheckbox = New System.Windows.Forms.CheckBox()
        Me.UseHttpsCheckbox = New System.Windows.Forms.CheckBox()
        Me.LogPage = New System.Windows.Forms.TabPage()
        Me.LogViewer = New System.Windows.Forms.DataGridView()
        Me.Timestamp = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Severity = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Message = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StartupPage = New System.Windows.Forms.TabPage()
        Me.startupGroupBox = New System.Windows.Forms.GroupBox()
        Me.StartInSystrayCheckbox = New System.Windows.Forms.CheckBox()
        Me.ShowSplashCheckbox = New System.Windows.Forms.CheckBox()
        Me.AutoStartCheckbox = New System.Windows.Forms.CheckBox()
        Me.InternetPage = New System.Windows.Forms.TabPage()
        Me.proxyGroup = New System.Windows.Forms.GroupBox()
        Me.ProxyDomainField = New System.Windows.Forms.TextBox()
        Me.ProxyDomainLabel = New System.Windows.Forms.Label()
        Me.ProxyPassField = New System.Windows.Forms.TextBox()
        Me.ProxyPassLabel = New System.Windows.Forms.Label()
        Me.ProxyUserField = New System.Windows.Forms.TextBox()
        Me.ProxyUserLabel = New System.Windows.Forms.Label()
        Me.ProxyManualButton = New System.Windows.Forms.RadioButton()
        Me.ProxySystemButton = New System.Windows.Forms.RadioButton()
        Me.ProxyNoneButton = New System.Windows.Forms.RadioButton()
        Me.ProxyPortField = New System.Windows.Forms.TextBox()
        Me.ProxyPortLabel = New System.Windows.Forms.Label()
        Me.ProxyHostLabel = New System.Windows.Forms.Label()
        Me.ProxyHostField = New System.Windows.Forms.TextBox()
        Me.AccountPage = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.SyncNowButton = New System.Windows.Forms.Button()
        Me.AutoSyncCheckbox = New System.Windows.Forms.CheckBox()
        Me.DeviceGroup = New System.Windows.Forms.GroupBox()
        Me.AccountSetupLink = New System.Windows.Forms.LinkLabel()
        Me.DeviceList = New System.Windows.Forms.ComboBox()
        Me.ReloadDevicesButton = New System.Windows.Forms.Button()
        Me.logonGroupBox = New System.Windows.Forms.GroupBox()
        Me.LoginButton = New System.Windows.Forms.Button()
        Me.logoPicture = New System.Windows.Forms.PictureBox()
        Me.usernameLabel = New System.Windows.Forms.Label()
        Me.PasswordField = New System.Windows.Forms.TextBox()
        Me.passwordLabel = New System.Windows.Forms.Label()
        Me.UsernameField = New System.Windows.Forms.TextBox()
        Me.InteractiveTabs = New System.Windows.Forms.TabControl()
        Me.ToolsPage = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.MediaCenterReindexTaskLink = New System.Windows.Forms.LinkLabel()
        Me.MediaCenterRecoveryTaskLink = New System.Windows.Forms.LinkLabel()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.SupportDescriptionField = New System.Windows.Forms.TextBox()
        Me.SupportEmailField = New System.Windows.Forms.TextBox()
        Me.SupportUsernameField = New System.Windows.Forms.TextBox()
        Me.SendReportButton = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RecordingsPage = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.PostpadPanel = New System.Windows.Forms.Panel()
        Me.PostpadSoftRadioButton = New System.Windows.Forms.RadioButton()
        Me.PostpadHardRadioButton = New System.Windows.Forms.RadioButton()
        Me.PostpadMinutesSpinner = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PrepadPanel = New System.Windows.Forms.Panel()
        Me.PrepadSoftRadioButton = New System.Windows.Forms.RadioButton()
        Me.PrepadHardRadioButton = New System.Windows.Forms.RadioButton()
        Me.PrepadMinutesSpinner = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.NoPaddingRadioButton = New System.Windows.Forms.RadioButton()
        Me.ManualPaddingRadioButton = New System.Windows.Forms.RadioButton()
        Me.ExtrasTab = New System.Windows.Forms.TabPage()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.ChannelLogosCheckbox = New System.Windows.Forms.CheckBox()
        CType(Me.headingPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cxMenuStrip.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TestingPage1.SuspendLayout()
        Me.TestingGroup.SuspendLayout()
        Me.LogPage.SuspendLayout()
        CType(Me.LogViewer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StartupPage.SuspendLayout()
        Me.startupGroupBox.SuspendLayout()
        Me.InternetPage.SuspendLayout()
        Me.proxyGroup.SuspendLayout()
        Me.AccountPage.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.DeviceGroup.SuspendLayout()
        Me.logonGroupBox.SuspendLayout()
        CType(Me.logoPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.InteractiveTabs.SuspendLayout()
        Me.ToolsPage.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.RecordingsPage.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.PostpadPanel.SuspendLayout()
        CType(Me.PostpadMinutesSpinner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PrepadPanel.SuspendLayout()
        CType(Me.PrepadMinutesSpinner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ExtrasTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'progressBar
        '
        Me.progressBar.Name = "progressBar"
        Me.progressBar.Size = New System.Drawing.Size(100, 16)
        '
        'notifyIcon
        '
        Me.notifyIcon.Icon = CType(resources.GetObject("notifyIcon.Icon"), System.Drawing.Icon)
        Me.notifyIcon.Visible = True
        '
        'headingPicture
        '
        Me.headingPicture.BackColor = System.Drawing.Color.FromArgb(CType(CType(13, Byte), Integer), CType(CType(16, Byte), Integer), CType(CType(23, Byte), Integer))
        Me.headingPicture.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.headingPicture.Image = My.Resources.Resources.SplashImage
        Me.headingPicture.Location = New System.Drawing.Point(0, 0)
        Me.headingPicture.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.headingPicture.Name = "headingPicture"
        Me.headingPicture.Size = New System.Drawing.Size(334, 46)
        Me.headingPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.headingPicture.TabIndex = 4
        Me.headingPicture.TabStop = False
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Location = New System.Drawing.Point(514, 342)
        Me.CloseButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(65, 23)
        Me.CloseButton.TabIndex = 10
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'cxMenuStrip
        '
        Me.cxMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingsToolStripMenuItem, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.cxMenuStrip.Name = "contextMenuStrip"
        Me.cxMenuStrip.Size = New System.Drawing.Size(239, 54)
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.SettingsToolStripMenuItem.Text = "Show QuareTor Interactive Settings"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(235, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'UserStatus
        '
        Me.UserStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.UserStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.UserStatus.Location = New System.Drawing.Point(9, 347)
        Me.UserStatus.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.UserStatus.Name = "UserStatus"
        Me.UserStatus.Size = New System.Drawing.Size(289, 13)
        Me.UserStatus.TabIndex = 11
        Me.UserStatus.Text = "Welcome to QuareTor"
        '
        'CheckVersionLink
        '
        Me.CheckVersionLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckVersionLink.AutoSize = True
        Me.CheckVersionLink.BackColor = System.Drawing.Color.Transparent
        Me.CheckVersionLink.LinkColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.CheckVersionLink.Location = New System.Drawing.Point(37, 7)
        Me.CheckVersionLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.CheckVersionLink.Name = "CheckVersionLink"
        Me.CheckVersionLink.Size = New System.Drawing.Size(89, 13)
        Me.CheckVersionLink.TabIndex = 29
        Me.CheckVersionLink.TabStop = True
        Me.CheckVersionLink.Text = "Check for update"
        '
        'SaveButton
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.Location = New System.Drawing.Point(444, 342)
        Me.SaveButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(65, 23)
        Me.SaveButton.TabIndex = 22
        Me.SaveButton.Text = "Apply"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'MyCancelButton
        '
        Me.MyCancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MyCancelButton.Location = New System.Drawing.Point(374, 342)
        Me.MyCancelButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MyCancelButton.Name = "MyCancelButton"
        Me.MyCancelButton.Size = New System.Drawing.Size(65, 23)
        Me.MyCancelButton.TabIndex = 23
        Me.MyCancelButton.Text = "Cancel"
        Me.MyCancelButton.UseVisualStyleBackColor = True
        '
        'ClearLogButton
        '
        Me.ClearLogButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ClearLogButton.Location = New System.Drawing.Point(444, 342)
        Me.ClearLogButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ClearLogButton.Name = "ClearLogButton"
        Me.ClearLogButton.Size = New System.Drawing.Size(65, 23)
        Me.ClearLogButton.TabIndex = 24
        Me.ClearLogButton.Text = "Clear"
        Me.ClearLogButton.UseVisualStyleBackColor = True
        Me.ClearLogButton.Visible = False
        '
        'AppDisabledLink
        '
        Me.AppDisabledLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AppDisabledLink.AutoSize = True
        Me.AppDisabledLink.Location = New System.Drawing.Point(10, 347)
        Me.AppDisabledLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.AppDisabledLink.Name = "AppDisabledLink"
        Me.AppDisabledLink.Size = New System.Drawing.Size(153, 13)
        Me.AppDisabledLink.TabIndex = 25
        Me.AppDisabledLink.TabStop = True
        Me.AppDisabledLink.Text = "Why is the appliction disabled?"
        '
        'RefreshChannelsButton
        '
        Me.RefreshChannelsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RefreshChannelsButton.Location = New System.Drawing.Point(302, 342)
        Me.RefreshChannelsButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.RefreshChannelsButton.Name = "RefreshChannelsButton"
        Me.RefreshChannelsButton.Size = New System.Drawing.Size(65, 23)
        Me.RefreshChannelsButton.TabIndex = 26
        Me.RefreshChannelsButton.Text = "Refresh"
        Me.RefreshChannelsButton.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.AutoSize = True
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(10, Byte), Integer), CType(CType(13, Byte), Integer), CType(CType(17, Byte), Integer))
        Me.Panel1.Controls.Add(Me.InteractiveHomeLink)
        Me.Panel1.Controls.Add(Me.CheckVersionLink)
        Me.Panel1.Location = New System.Drawing.Point(332, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(268, 46)
        Me.Panel1.TabIndex = 27
        '
        'InteractiveHomeLink
        '
        Me.InteractiveHomeLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.InteractiveHomeLink.AutoSize = True
        Me.InteractiveHomeLink.BackColor = System.Drawing.Color.Transparent
        Me.InteractiveHomeLink.DisabledLinkColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.InteractiveHomeLink.LinkColor = System.Drawing.Color.Silver
        Me.InteractiveHomeLink.Location = New System.Drawing.Point(37, 26)
        Me.InteractiveHomeLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.InteractiveHomeLink.Name = "InteractiveHomeLink"
        Me.InteractiveHomeLink.Size = New System.Drawing.Size(168, 13)
        Me.InteractiveHomeLink.TabIndex = 30
        Me.InteractiveHomeLink.TabStop = True
        Me.InteractiveHomeLink.Text = "Visit the QuareTor Interactive website"
        '
        'TestingPage1
        '
        Me.TestingPage1.BackColor = System.Drawing.SystemColors.Window
        Me.TestingPage1.Controls.Add(Me.TestingGroup)
        Me.TestingPage1.Location = New System.Drawing.Point(4, 22)
        Me.TestingPage1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.TestingPage1.Name = "TestingPage1"
        Me.TestingPage1.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.TestingPage1.Size = New System.Drawing.Size(580, 265)
        Me.TestingPage1.TabIndex = 10
        Me.TestingPage1.Text = "Testing"
        '
        'TestingGroup
        '
        Me.TestingGroup.Controls.Add(Me.ResetGetUpdatesButton)
        Me.TestingGroup.Controls.Add(Me.ResetGetTasksButton)
        Me.TestingGroup.Controls.Add(Me.ProdEpgButton)
        Me.TestingGroup.Controls.Add(Me.DevEpgButton)
        Me.TestingGroup.Controls.Add(Me.ProdServerButton)
        Me.TestingGroup.Controls.Add(Me.DevServerButton)
        Me.TestingGroup.Controls.Add(Me.OverrideEpgCheckbox)
        Me.TestingGroup.Controls.Add(Me.OverrideServerCheckbox)
        Me.TestingGroup.Controls.Add(Me.DisableInbandCheckbox)
        Me.TestingGroup.Controls.Add(Me.TrySyncCheckbox)
        Me.TestingGroup.Controls.Add(Me.TryUpdatesCheckbox)
        Me.TestingGroup.Controls.Add(Me.EpgUrlField)
        Me.TestingGroup.Controls.Add(Me.ServerField)
        Me.TestingGroup.Controls.Add(Me.AllCertificatesCheckbox)
        Me.TestingGroup.Controls.Add(Me.UseHttpsCheckbox)
        Me.TestingGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.TestingGroup.Location = New System.Drawing.Point(8, 8)
        Me.TestingGroup.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.TestingGroup.Name = "TestingGroup"
        Me.TestingGroup.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.TestingGroup.Size = New System.Drawing.Size(564, 184)
        Me.TestingGroup.TabIndex = 0
        Me.TestingGroup.TabStop = False
        Me.TestingGroup.Text = "Options"
        '
        'ResetGetUpdatesButton
        '
        Me.ResetGetUpdatesButton.Location = New System.Drawing.Point(405, 42)
        Me.ResetGetUpdatesButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ResetGetUpdatesButton.Name = "ResetGetUpdatesButton"
        Me.ResetGetUpdatesButton.Size = New System.Drawing.Size(60, 18)
        Me.ResetGetUpdatesButton.TabIndex = 54
        Me.ResetGetUpdatesButton.Text = "Reset"
        Me.ResetGetUpdatesButton.UseVisualStyleBackColor = True
        '
        'ResetGetTasksButton
        '
        Me.ResetGetTasksButton.Location = New System.Drawing.Point(405, 21)
        Me.ResetGetTasksButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ResetGetTasksButton.Name = "ResetGetTasksButton"
        Me.ResetGetTasksButton.Size = New System.Drawing.Size(60, 18)
        Me.ResetGetTasksButton.TabIndex = 48
        Me.ResetGetTasksButton.Text = "Reset"
        Me.ResetGetTasksButton.UseVisualStyleBackColor = True
        '
        'ProdEpgButton
        '
        Me.ProdEpgButton.Location = New System.Drawing.Point(225, 150)
        Me.ProdEpgButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProdEpgButton.Name = "ProdEpgButton"
        Me.ProdEpgButton.Size = New System.Drawing.Size(18, 18)
        Me.ProdEpgButton.TabIndex = 47
        Me.ProdEpgButton.Text = "P"
        Me.ProdEpgButton.UseVisualStyleBackColor = True
        '
        'DevEpgButton
        '
        Me.DevEpgButton.Location = New System.Drawing.Point(206, 150)
        Me.DevEpgButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DevEpgButton.Name = "DevEpgButton"
        Me.DevEpgButton.Size = New System.Drawing.Size(18, 18)
        Me.DevEpgButton.TabIndex = 46
        Me.DevEpgButton.Text = "D"
        Me.DevEpgButton.UseVisualStyleBackColor = True
        '
        'ProdServerButton
        '
        Me.ProdServerButton.Location = New System.Drawing.Point(225, 106)
        Me.ProdServerButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProdServerButton.Name = "ProdServerButton"
        Me.ProdServerButton.Size = New System.Drawing.Size(18, 18)
        Me.ProdServerButton.TabIndex = 45
        Me.ProdServerButton.Text = "P"
        Me.ProdServerButton.UseVisualStyleBackColor = True
        '
        'DevServerButton
        '
        Me.DevServerButton.Location = New System.Drawing.Point(206, 106)
        Me.DevServerButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DevServerButton.Name = "DevServerButton"
        Me.DevServerButton.Size = New System.Drawing.Size(18, 18)
        Me.DevServerButton.TabIndex = 44
        Me.DevServerButton.Text = "D"
        Me.DevServerButton.UseVisualStyleBackColor = True
        '
        'OverrideEpgCheckbox
        '
        Me.OverrideEpgCheckbox.AutoSize = True
        Me.OverrideEpgCheckbox.Location = New System.Drawing.Point(21, 130)
        Me.OverrideEpgCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.OverrideEpgCheckbox.Name = "OverrideEpgCheckbox"
        Me.OverrideEpgCheckbox.Size = New System.Drawing.Size(94, 17)
        Me.OverrideEpgCheckbox.TabIndex = 41
        Me.OverrideEpgCheckbox.Text = "Override EPG:"
        Me.OverrideEpgCheckbox.UseVisualStyleBackColor = True
        '
        'OverrideServerCheckbox
        '
        Me.OverrideServerCheckbox.AutoSize = True
        Me.OverrideServerCheckbox.Location = New System.Drawing.Point(21, 87)
        Me.OverrideServerCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.OverrideServerCheckbox.Name = "OverrideServerCheckbox"
        Me.OverrideServerCheckbox.Size = New System.Drawing.Size(103, 17)
        Me.OverrideServerCheckbox.TabIndex = 40
        Me.OverrideServerCheckbox.Text = "Override Server:"
        Me.OverrideServerCheckbox.UseVisualStyleBackColor = True
        '
        'DisableInbandCheckbox
        '
        Me.DisableInbandCheckbox.AutoSize = True
        Me.DisableInbandCheckbox.Checked = True
        Me.DisableInbandCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DisableInbandCheckbox.Location = New System.Drawing.Point(21, 22)
        Me.DisableInbandCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DisableInbandCheckbox.Name = "DisableInbandCheckbox"
        Me.DisableInbandCheckbox.Size = New System.Drawing.Size(96, 17)
        Me.DisableInbandCheckbox.TabIndex = 38
        Me.DisableInbandCheckbox.Text = "Disable inband"
        Me.DisableInbandCheckbox.UseVisualStyleBackColor = True
        '
        'TrySyncCheckbox
        '
        Me.TrySyncCheckbox.AutoSize = True
        Me.TrySyncCheckbox.Checked = True
        Me.TrySyncCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TrySyncCheckbox.Location = New System.Drawing.Point(305, 22)
        Me.TrySyncCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.TrySyncCheckbox.Name = "TrySyncCheckbox"
        Me.TrySyncCheckbox.Size = New System.Drawing.Size(50, 17)
        Me.TrySyncCheckbox.TabIndex = 31
        Me.TrySyncCheckbox.Text = "Sync"
        Me.TrySyncCheckbox.UseVisualStyleBackColor = True
        '
        'TryUpdatesCheckbox
        '
        Me.TryUpdatesCheckbox.AutoSize = True
        Me.TryUpdatesCheckbox.Checked = True
        Me.TryUpdatesCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TryUpdatesCheckbox.Location = New System.Drawing.Point(305, 44)
        Me.TryUpdatesCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.TryUpdatesCheckbox.Name = "TryUpdatesCheckbox"
        Me.TryUpdatesCheckbox.Size = New System.Drawing.Size(98, 17)
        Me.TryUpdatesCheckbox.TabIndex = 30
        Me.TryUpdatesCheckbox.Text = "Check updates"
        Me.TryUpdatesCheckbox.UseVisualStyleBackColor = True
        '
        'EpgUrlField
        '
        Me.EpgUrlField.Enabled = False
        Me.EpgUrlField.Location = New System.Drawing.Point(21, 150)
        Me.EpgUrlField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.EpgUrlField.Name = "EpgUrlField"
        Me.EpgUrlField.Size = New System.Drawing.Size(181, 20)
        Me.EpgUrlField.TabIndex = 29
        '
        'ServerField
        '
        Me.ServerField.Enabled = False
        Me.ServerField.Location = New System.Drawing.Point(21, 107)
        Me.ServerField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ServerField.Name = "ServerField"
        Me.ServerField.Size = New System.Drawing.Size(181, 20)
        Me.ServerField.TabIndex = 26
        '
        'AllCertificatesCheckbox
        '
        Me.AllCertificatesCheckbox.AutoSize = True
        Me.AllCertificatesCheckbox.Enabled = False
        Me.AllCertificatesCheckbox.Location = New System.Drawing.Point(21, 66)
        Me.AllCertificatesCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.AllCertificatesCheckbox.Name = "AllCertificatesCheckbox"
        Me.AllCertificatesCheckbox.Size = New System.Drawing.Size(92, 17)
        Me.AllCertificatesCheckbox.TabIndex = 28
        Me.AllCertificatesCheckbox.Text = "All Certificates"
        Me.AllCertificatesCheckbox.UseVisualStyleBackColor = True
        '
        'UseHttpsCheckbox
        '
        Me.UseHttpsCheckbox.AutoSize = True
        Me.UseHttpsCheckbox.Enabled = False
        Me.UseHttpsCheckbox.Location = New System.Drawing.Point(21, 44)
        Me.UseHttpsCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.UseHttpsCheckbox.Name = "UseHttpsCheckbox"
        Me.UseHttpsCheckbox.Size = New System.Drawing.Size(84, 17)
        Me.UseHttpsCheckbox.TabIndex = 27
        Me.UseHttpsCheckbox.Text = "Use HTTPS"
        Me.UseHttpsCheckbox.UseVisualStyleBackColor = True
        '
        'LogPage
        '
        Me.LogPage.BackColor = System.Drawing.SystemColors.Window
        Me.LogPage.Controls.Add(Me.LogViewer)
        Me.LogPage.Location = New System.Drawing.Point(4, 22)
        Me.LogPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.LogPage.Name = "LogPage"
        Me.LogPage.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.LogPage.Size = New System.Drawing.Size(580, 265)
        Me.LogPage.TabIndex = 12
        Me.LogPage.Text = "Log"
        Me.LogPage.UseVisualStyleBackColor = True
        '
        'LogViewer
        '
        Me.LogViewer.AllowUserToAddRows = False
        Me.LogViewer.AllowUserToDeleteRows = False
        Me.LogViewer.AllowUserToResizeRows = False
        Me.LogViewer.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.LogViewer.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.LogViewer.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.LogViewer.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Timestamp, Me.Severity, Me.Message})
        DataGridViewCellStyle28.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle28.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle28.Font = New System.Drawing.Font("DejaVu Sans Mono", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle28.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle28.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle28.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle28.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.LogViewer.DefaultCellStyle = DataGridViewCellStyle28
        Me.LogViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LogViewer.GridColor = System.Drawing.SystemColors.ControlLight
        Me.LogViewer.Location = New System.Drawing.Point(8, 8)
        Me.LogViewer.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.LogViewer.Name = "LogViewer"
        Me.LogViewer.ReadOnly = True
        Me.LogViewer.RowHeadersVisible = False
        Me.LogViewer.RowTemplate.Height = 24
        Me.LogViewer.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.LogViewer.ShowCellErrors = False
        Me.LogViewer.ShowCellToolTips = False
        Me.LogViewer.ShowEditingIcon = False
        Me.LogViewer.ShowRowErrors = False
        Me.LogViewer.Size = New System.Drawing.Size(564, 249)
        Me.LogViewer.TabIndex = 2
        '
        'Timestamp
        '
        Me.Timestamp.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Timestamp.HeaderText = "Timestamp"
        Me.Timestamp.MinimumWidth = 180
        Me.Timestamp.Name = "Timestamp"
        Me.Timestamp.ReadOnly = True
        Me.Timestamp.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Timestamp.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Timestamp.Width = 180
        '
        'Severity
        '
        Me.Severity.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.Severity.FillWeight = 178.7234!
        Me.Severity.HeaderText = "Severity"
        Me.Severity.MinimumWidth = 70
        Me.Severity.Name = "Severity"
        Me.Severity.ReadOnly = True
        Me.Severity.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Severity.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Severity.Width = 70
        '
        'Message
        '
        Me.Message.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        DataGridViewCellStyle29.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Message.DefaultCellStyle = DataGridViewCellStyle29
        Me.Message.FillWeight = 21.2766!
        Me.Message.HeaderText = "Message"
        Me.Message.MinimumWidth = 1024
        Me.Message.Name = "Message"
        Me.Message.ReadOnly = True
        Me.Message.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Message.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'StartupPage
        '
        Me.StartupPage.BackColor = System.Drawing.SystemColors.Window
        Me.StartupPage.Controls.Add(Me.startupGroupBox)
        Me.StartupPage.Location = New System.Drawing.Point(4, 22)
        Me.StartupPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.StartupPage.Name = "StartupPage"
        Me.StartupPage.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.StartupPage.Size = New System.Drawing.Size(580, 265)
        Me.StartupPage.TabIndex = 8
        Me.StartupPage.Text = "Startup"
        '
        'startupGroupBox
        '
        Me.startupGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.startupGroupBox.Controls.Add(Me.StartInSystrayCheckbox)
        Me.startupGroupBox.Controls.Add(Me.ShowSplashCheckbox)
        Me.startupGroupBox.Controls.Add(Me.AutoStartCheckbox)
        Me.startupGroupBox.Location = New System.Drawing.Point(8, 8)
        Me.startupGroupBox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.startupGroupBox.Name = "startupGroupBox"
        Me.startupGroupBox.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.startupGroupBox.Size = New System.Drawing.Size(567, 117)
        Me.startupGroupBox.TabIndex = 0
        Me.startupGroupBox.TabStop = False
        Me.startupGroupBox.Text = "Options"
        '
        'StartInSystrayCheckbox
        '
        Me.StartInSystrayCheckbox.AutoSize = True
        Me.StartInSystrayCheckbox.Checked = True
        Me.StartInSystrayCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.StartInSystrayCheckbox.Location = New System.Drawing.Point(35, 84)
        Me.StartInSystrayCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.StartInSystrayCheckbox.Name = "StartInSystrayCheckbox"
        Me.StartInSystrayCheckbox.Size = New System.Drawing.Size(114, 17)
        Me.StartInSystrayCheckbox.TabIndex = 9
        Me.StartInSystrayCheckbox.Text = "Start in system tray"
        Me.StartInSystrayCheckbox.UseVisualStyleBackColor = True
        '
        'ShowSplashCheckbox
        '
        Me.ShowSplashCheckbox.AutoSize = True
        Me.ShowSplashCheckbox.Checked = True
        Me.ShowSplashCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ShowSplashCheckbox.Location = New System.Drawing.Point(35, 53)
        Me.ShowSplashCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ShowSplashCheckbox.Name = "ShowSplashCheckbox"
        Me.ShowSplashCheckbox.Size = New System.Drawing.Size(121, 17)
        Me.ShowSplashCheckbox.TabIndex = 8
        Me.ShowSplashCheckbox.Text = "Show splash screen"
        Me.ShowSplashCheckbox.UseVisualStyleBackColor = True
        '
        'AutoStartCheckbox
        '
        Me.AutoStartCheckbox.AutoSize = True
        Me.AutoStartCheckbox.Checked = True
        Me.AutoStartCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AutoStartCheckbox.Location = New System.Drawing.Point(35, 22)
        Me.AutoStartCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.AutoStartCheckbox.Name = "AutoStartCheckbox"
        Me.AutoStartCheckbox.Size = New System.Drawing.Size(150, 17)
        Me.AutoStartCheckbox.TabIndex = 7
        Me.AutoStartCheckbox.Text = "Run when Windows starts"
        Me.AutoStartCheckbox.UseVisualStyleBackColor = True
        '
        'InternetPage
        '
        Me.InternetPage.BackColor = System.Drawing.SystemColors.Window
        Me.InternetPage.Controls.Add(Me.proxyGroup)
        Me.InternetPage.Location = New System.Drawing.Point(4, 22)
        Me.InternetPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.InternetPage.Name = "InternetPage"
        Me.InternetPage.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.InternetPage.Size = New System.Drawing.Size(580, 265)
        Me.InternetPage.TabIndex = 9
        Me.InternetPage.Text = "Internet"
        '
        'proxyGroup
        '
        Me.proxyGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.proxyGroup.Controls.Add(Me.ProxyDomainField)
        Me.proxyGroup.Controls.Add(Me.ProxyDomainLabel)
        Me.proxyGroup.Controls.Add(Me.ProxyPassField)
        Me.proxyGroup.Controls.Add(Me.ProxyPassLabel)
        Me.proxyGroup.Controls.Add(Me.ProxyUserField)
        Me.proxyGroup.Controls.Add(Me.ProxyUserLabel)
        Me.proxyGroup.Controls.Add(Me.ProxyManualButton)
        Me.proxyGroup.Controls.Add(Me.ProxySystemButton)
        Me.proxyGroup.Controls.Add(Me.ProxyNoneButton)
        Me.proxyGroup.Controls.Add(Me.ProxyPortField)
        Me.proxyGroup.Controls.Add(Me.ProxyPortLabel)
        Me.proxyGroup.Controls.Add(Me.ProxyHostLabel)
        Me.proxyGroup.Controls.Add(Me.ProxyHostField)
        Me.proxyGroup.Location = New System.Drawing.Point(8, 10)
        Me.proxyGroup.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.proxyGroup.Name = "proxyGroup"
        Me.proxyGroup.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.proxyGroup.Size = New System.Drawing.Size(567, 247)
        Me.proxyGroup.TabIndex = 1
        Me.proxyGroup.TabStop = False
        Me.proxyGroup.Text = "HTTP Proxy"
        '
        'ProxyDomainField
        '
        Me.ProxyDomainField.Location = New System.Drawing.Point(75, 166)
        Me.ProxyDomainField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyDomainField.Name = "ProxyDomainField"
        Me.ProxyDomainField.Size = New System.Drawing.Size(134, 20)
        Me.ProxyDomainField.TabIndex = 11
        '
        'ProxyDomainLabel
        '
        Me.ProxyDomainLabel.Location = New System.Drawing.Point(8, 167)
        Me.ProxyDomainLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.ProxyDomainLabel.Name = "ProxyDomainLabel"
        Me.ProxyDomainLabel.Size = New System.Drawing.Size(62, 14)
        Me.ProxyDomainLabel.TabIndex = 10
        Me.ProxyDomainLabel.Text = "Domain:"
        Me.ProxyDomainLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyPassField
        '
        Me.ProxyPassField.Location = New System.Drawing.Point(75, 138)
        Me.ProxyPassField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyPassField.Name = "ProxyPassField"
        Me.ProxyPassField.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ProxyPassField.Size = New System.Drawing.Size(134, 20)
        Me.ProxyPassField.TabIndex = 9
        '
        'ProxyPassLabel
        '
        Me.ProxyPassLabel.Location = New System.Drawing.Point(8, 140)
        Me.ProxyPassLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.ProxyPassLabel.Name = "ProxyPassLabel"
        Me.ProxyPassLabel.Size = New System.Drawing.Size(62, 14)
        Me.ProxyPassLabel.TabIndex = 8
        Me.ProxyPassLabel.Text = "Password:"
        Me.ProxyPassLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyUserField
        '
        Me.ProxyUserField.Location = New System.Drawing.Point(75, 109)
        Me.ProxyUserField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyUserField.Name = "ProxyUserField"
        Me.ProxyUserField.Size = New System.Drawing.Size(134, 20)
        Me.ProxyUserField.TabIndex = 7
        '
        'ProxyUserLabel
        '
        Me.ProxyUserLabel.Location = New System.Drawing.Point(8, 110)
        Me.ProxyUserLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.ProxyUserLabel.Name = "ProxyUserLabel"
        Me.ProxyUserLabel.Size = New System.Drawing.Size(62, 14)
        Me.ProxyUserLabel.TabIndex = 6
        Me.ProxyUserLabel.Text = "Username:"
        Me.ProxyUserLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyManualButton
        '
        Me.ProxyManualButton.AutoSize = True
        Me.ProxyManualButton.Location = New System.Drawing.Point(10, 22)
        Me.ProxyManualButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyManualButton.Name = "ProxyManualButton"
        Me.ProxyManualButton.Size = New System.Drawing.Size(60, 17)
        Me.ProxyManualButton.TabIndex = 1
        Me.ProxyManualButton.Text = "Manual"
        Me.ProxyManualButton.UseVisualStyleBackColor = True
        '
        'ProxySystemButton
        '
        Me.ProxySystemButton.AutoSize = True
        Me.ProxySystemButton.Location = New System.Drawing.Point(75, 22)
        Me.ProxySystemButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxySystemButton.Name = "ProxySystemButton"
        Me.ProxySystemButton.Size = New System.Drawing.Size(108, 17)
        Me.ProxySystemButton.TabIndex = 2
        Me.ProxySystemButton.Text = "Same As Browser"
        Me.ProxySystemButton.UseVisualStyleBackColor = True
        '
        'ProxyNoneButton
        '
        Me.ProxyNoneButton.AutoSize = True
        Me.ProxyNoneButton.Checked = True
        Me.ProxyNoneButton.Location = New System.Drawing.Point(192, 22)
        Me.ProxyNoneButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyNoneButton.Name = "ProxyNoneButton"
        Me.ProxyNoneButton.Size = New System.Drawing.Size(51, 17)
        Me.ProxyNoneButton.TabIndex = 3
        Me.ProxyNoneButton.TabStop = True
        Me.ProxyNoneButton.Text = "None"
        Me.ProxyNoneButton.UseVisualStyleBackColor = True
        '
        'ProxyPortField
        '
        Me.ProxyPortField.Location = New System.Drawing.Point(75, 80)
        Me.ProxyPortField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyPortField.Name = "ProxyPortField"
        Me.ProxyPortField.Size = New System.Drawing.Size(134, 20)
        Me.ProxyPortField.TabIndex = 5
        '
        'ProxyPortLabel
        '
        Me.ProxyPortLabel.Location = New System.Drawing.Point(33, 82)
        Me.ProxyPortLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.ProxyPortLabel.Name = "ProxyPortLabel"
        Me.ProxyPortLabel.Size = New System.Drawing.Size(38, 14)
        Me.ProxyPortLabel.TabIndex = 0
        Me.ProxyPortLabel.Text = "Port:"
        Me.ProxyPortLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyHostLabel
        '
        Me.ProxyHostLabel.Location = New System.Drawing.Point(33, 54)
        Me.ProxyHostLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.ProxyHostLabel.Name = "ProxyHostLabel"
        Me.ProxyHostLabel.Size = New System.Drawing.Size(38, 14)
        Me.ProxyHostLabel.TabIndex = 0
        Me.ProxyHostLabel.Text = "Host:"
        Me.ProxyHostLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyHostField
        '
        Me.ProxyHostField.Location = New System.Drawing.Point(75, 51)
        Me.ProxyHostField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ProxyHostField.Name = "ProxyHostField"
        Me.ProxyHostField.Size = New System.Drawing.Size(270, 20)
        Me.ProxyHostField.TabIndex = 4
        '
        'AccountPage
        '
        Me.AccountPage.BackColor = System.Drawing.SystemColors.Window
        Me.AccountPage.Controls.Add(Me.GroupBox1)
        Me.AccountPage.Controls.Add(Me.DeviceGroup)
        Me.AccountPage.Controls.Add(Me.logonGroupBox)
        Me.AccountPage.Location = New System.Drawing.Point(4, 22)
        Me.AccountPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.AccountPage.Name = "AccountPage"
        Me.AccountPage.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.AccountPage.Size = New System.Drawing.Size(580, 265)
        Me.AccountPage.TabIndex = 0
        Me.AccountPage.Text = "Account"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.SyncNowButton)
        Me.GroupBox1.Controls.Add(Me.AutoSyncCheckbox)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 184)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.GroupBox1.Size = New System.Drawing.Size(567, 74)
        Me.GroupBox1.TabIndex = 12
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Synchronisation"
        '
        'SyncNowButton
        '
        Me.SyncNowButton.Location = New System.Drawing.Point(381, 29)
        Me.SyncNowButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SyncNowButton.Name = "SyncNowButton"
        Me.SyncNowButton.Size = New System.Drawing.Size(81, 22)
        Me.SyncNowButton.TabIndex = 1
        Me.SyncNowButton.Text = "Sync Now"
        Me.SyncNowButton.UseVisualStyleBackColor = True
        '
        'AutoSyncCheckbox
        '
        Me.AutoSyncCheckbox.AutoSize = True
        Me.AutoSyncCheckbox.Checked = True
        Me.AutoSyncCheckbox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AutoSyncCheckbox.Location = New System.Drawing.Point(26, 32)
        Me.AutoSyncCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.AutoSyncCheckbox.Name = "AutoSyncCheckbox"
        Me.AutoSyncCheckbox.Size = New System.Drawing.Size(275, 17)
        Me.AutoSyncCheckbox.TabIndex = 0
        Me.AutoSyncCheckbox.Text = "Automatically synchronise data with the QuareTor server"
        Me.AutoSyncCheckbox.UseVisualStyleBackColor = True
        '
        'DeviceGroup
        '
        Me.DeviceGroup.Controls.Add(Me.AccountSetupLink)
        Me.DeviceGroup.Controls.Add(Me.DeviceList)
        Me.DeviceGroup.Controls.Add(Me.ReloadDevicesButton)
        Me.DeviceGroup.Dock = System.Windows.Forms.DockStyle.Top
        Me.DeviceGroup.Location = New System.Drawing.Point(8, 117)
        Me.DeviceGroup.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DeviceGroup.Name = "DeviceGroup"
        Me.DeviceGroup.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.DeviceGroup.Size = New System.Drawing.Size(564, 62)
        Me.DeviceGroup.TabIndex = 10
        Me.DeviceGroup.TabStop = False
        Me.DeviceGroup.Text = "Device"
        '
        'AccountSetupLink
        '
        Me.AccountSetupLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AccountSetupLink.AutoSize = True
        Me.AccountSetupLink.BackColor = System.Drawing.Color.Transparent
        Me.AccountSetupLink.DisabledLinkColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.AccountSetupLink.LinkColor = System.Drawing.SystemColors.ControlText
        Me.AccountSetupLink.Location = New System.Drawing.Point(377, 26)
        Me.AccountSetupLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.AccountSetupLink.Name = "AccountSetupLink"
        Me.AccountSetupLink.Size = New System.Drawing.Size(131, 13)
        Me.AccountSetupLink.TabIndex = 31
        Me.AccountSetupLink.TabStop = True
        Me.AccountSetupLink.Text = "Open account setup page"
        '
        'DeviceList
        '
        Me.DeviceList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DeviceList.FormattingEnabled = True
        Me.DeviceList.Location = New System.Drawing.Point(25, 23)
        Me.DeviceList.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.DeviceList.Name = "DeviceList"
        Me.DeviceList.Size = New System.Drawing.Size(178, 21)
        Me.DeviceList.TabIndex = 28
        '
        'ReloadDevicesButton
        '
        Me.ReloadDevicesButton.Location = New System.Drawing.Point(207, 22)
        Me.ReloadDevicesButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ReloadDevicesButton.Name = "ReloadDevicesButton"
        Me.ReloadDevicesButton.Size = New System.Drawing.Size(58, 22)
        Me.ReloadDevicesButton.TabIndex = 27
        Me.ReloadDevicesButton.Text = "Reload"
        Me.ReloadDevicesButton.UseVisualStyleBackColor = True
        '
        'logonGroupBox
        '
        Me.logonGroupBox.BackColor = System.Drawing.Color.Transparent
        Me.logonGroupBox.Controls.Add(Me.LoginButton)
        Me.logonGroupBox.Controls.Add(Me.logoPicture)
        Me.logonGroupBox.Controls.Add(Me.usernameLabel)
        Me.logonGroupBox.Controls.Add(Me.PasswordField)
        Me.logonGroupBox.Controls.Add(Me.passwordLabel)
        Me.logonGroupBox.Controls.Add(Me.UsernameField)
        Me.logonGroupBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.logonGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.logonGroupBox.Location = New System.Drawing.Point(8, 8)
        Me.logonGroupBox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.logonGroupBox.Name = "logonGroupBox"
        Me.logonGroupBox.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.logonGroupBox.Size = New System.Drawing.Size(564, 109)
        Me.logonGroupBox.TabIndex = 9
        Me.logonGroupBox.TabStop = False
        Me.logonGroupBox.Text = "Logon Information"
        '
        'LoginButton
        '
        Me.LoginButton.Location = New System.Drawing.Point(207, 72)
        Me.LoginButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.LoginButton.Name = "LoginButton"
        Me.LoginButton.Size = New System.Drawing.Size(58, 22)
        Me.LoginButton.TabIndex = 28
        Me.LoginButton.Text = "Login"
        Me.LoginButton.UseVisualStyleBackColor = True
        '
        'logoPicture
        '
        Me.logoPicture.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.logoPicture.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.logoPicture.Image = My.Resources.Resources.quaretor_logo
        Me.logoPicture.Location = New System.Drawing.Point(377, 12)
        Me.logoPicture.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.logoPicture.Name = "logoPicture"
        Me.logoPicture.Size = New System.Drawing.Size(150, 86)
        Me.logoPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.logoPicture.TabIndex = 20
        Me.logoPicture.TabStop = False
        '
        'usernameLabel
        '
        Me.usernameLabel.Location = New System.Drawing.Point(22, 20)
        Me.usernameLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.usernameLabel.Name = "usernameLabel"
        Me.usernameLabel.Size = New System.Drawing.Size(136, 14)
        Me.usernameLabel.TabIndex = 0
        Me.usernameLabel.Text = "QuareTor User ID:"
        '
        'PasswordField
        '
        Me.PasswordField.Location = New System.Drawing.Point(25, 74)
        Me.PasswordField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PasswordField.Name = "PasswordField"
        Me.PasswordField.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordField.Size = New System.Drawing.Size(178, 20)
        Me.PasswordField.TabIndex = 2
        Me.PasswordField.UseSystemPasswordChar = True
        '
        'passwordLabel
        '
        Me.passwordLabel.Location = New System.Drawing.Point(22, 57)
        Me.passwordLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.passwordLabel.Name = "passwordLabel"
        Me.passwordLabel.Size = New System.Drawing.Size(134, 14)
        Me.passwordLabel.TabIndex = 0
        Me.passwordLabel.Text = "Password:"
        '
        'UsernameField
        '
        Me.UsernameField.BackColor = System.Drawing.SystemColors.Window
        Me.UsernameField.Location = New System.Drawing.Point(25, 37)
        Me.UsernameField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.UsernameField.Name = "UsernameField"
        Me.UsernameField.Size = New System.Drawing.Size(178, 20)
        Me.UsernameField.TabIndex = 1
        '
        'InteractiveTabs
        '
        Me.InteractiveTabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InteractiveTabs.Controls.Add(Me.AccountPage)
        Me.InteractiveTabs.Controls.Add(Me.ToolsPage)
        Me.InteractiveTabs.Controls.Add(Me.RecordingsPage)
        Me.InteractiveTabs.Controls.Add(Me.InternetPage)
        Me.InteractiveTabs.Controls.Add(Me.StartupPage)
        Me.InteractiveTabs.Controls.Add(Me.ExtrasTab)
        Me.InteractiveTabs.Controls.Add(Me.LogPage)
        Me.InteractiveTabs.Controls.Add(Me.TestingPage1)
        Me.InteractiveTabs.Location = New System.Drawing.Point(0, 46)
        Me.InteractiveTabs.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.InteractiveTabs.Name = "InteractiveTabs"
        Me.InteractiveTabs.SelectedIndex = 0
        Me.InteractiveTabs.Size = New System.Drawing.Size(588, 291)
        Me.InteractiveTabs.TabIndex = 0
        '
        'ToolsPage
        '
        Me.ToolsPage.Controls.Add(Me.GroupBox2)
        Me.ToolsPage.Controls.Add(Me.GroupBox4)
        Me.ToolsPage.Location = New System.Drawing.Point(4, 22)
        Me.ToolsPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ToolsPage.Name = "ToolsPage"
        Me.ToolsPage.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ToolsPage.Size = New System.Drawing.Size(580, 265)
        Me.ToolsPage.TabIndex = 13
        Me.ToolsPage.Text = "Tools"
        Me.ToolsPage.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.MediaCenterReindexTaskLink)
        Me.GroupBox2.Controls.Add(Me.MediaCenterRecoveryTaskLink)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.GroupBox2.Size = New System.Drawing.Size(569, 79)
        Me.GroupBox2.TabIndex = 13
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Media Center Tasks"
        '
        'MediaCenterReindexTaskLink
        '
        Me.MediaCenterReindexTaskLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MediaCenterReindexTaskLink.AutoSize = True
        Me.MediaCenterReindexTaskLink.BackColor = System.Drawing.Color.Transparent
        Me.MediaCenterReindexTaskLink.DisabledLinkColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.MediaCenterReindexTaskLink.LinkColor = System.Drawing.SystemColors.ControlText
        Me.MediaCenterReindexTaskLink.Location = New System.Drawing.Point(36, 33)
        Me.MediaCenterReindexTaskLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.MediaCenterReindexTaskLink.Name = "MediaCenterReindexTaskLink"
        Me.MediaCenterReindexTaskLink.Size = New System.Drawing.Size(158, 13)
        Me.MediaCenterReindexTaskLink.TabIndex = 36
        Me.MediaCenterReindexTaskLink.TabStop = True
        Me.MediaCenterReindexTaskLink.Text = "Run Media Center Reindex task"
        '
        'MediaCenterRecoveryTaskLink
        '
        Me.MediaCenterRecoveryTaskLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.MediaCenterRecoveryTaskLink.AutoSize = True
        Me.MediaCenterRecoveryTaskLink.BackColor = System.Drawing.Color.Transparent
        Me.MediaCenterRecoveryTaskLink.DisabledLinkColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.MediaCenterRecoveryTaskLink.LinkColor = System.Drawing.SystemColors.ControlText
        Me.MediaCenterRecoveryTaskLink.Location = New System.Drawing.Point(320, 33)
        Me.MediaCenterRecoveryTaskLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.MediaCenterRecoveryTaskLink.Name = "MediaCenterRecoveryTaskLink"
        Me.MediaCenterRecoveryTaskLink.Size = New System.Drawing.Size(169, 13)
        Me.MediaCenterRecoveryTaskLink.TabIndex = 34
        Me.MediaCenterRecoveryTaskLink.TabStop = True
        Me.MediaCenterRecoveryTaskLink.Text = "Run Media Center Recovery Task"
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.PictureBox1)
        Me.GroupBox4.Controls.Add(Me.SupportDescriptionField)
        Me.GroupBox4.Controls.Add(Me.SupportEmailField)
        Me.GroupBox4.Controls.Add(Me.SupportUsernameField)
        Me.GroupBox4.Controls.Add(Me.SendReportButton)
        Me.GroupBox4.Controls.Add(Me.Label4)
        Me.GroupBox4.Controls.Add(Me.Label2)
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 92)
        Me.GroupBox4.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Padding = New System.Windows.Forms.Padding(8, 8, 8, 8)
        Me.GroupBox4.Size = New System.Drawing.Size(569, 171)
        Me.GroupBox4.TabIndex = 12
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Support Request"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.Help
        Me.PictureBox1.Location = New System.Drawing.Point(434, 18)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(132, 113)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'SupportDescriptionField
        '
        Me.SupportDescriptionField.Location = New System.Drawing.Point(151, 68)
        Me.SupportDescriptionField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SupportDescriptionField.Multiline = True
        Me.SupportDescriptionField.Name = "SupportDescriptionField"
        Me.SupportDescriptionField.Size = New System.Drawing.Size(279, 91)
        Me.SupportDescriptionField.TabIndex = 8
        '
        'SupportEmailField
        '
        Me.SupportEmailField.Location = New System.Drawing.Point(151, 45)
        Me.SupportEmailField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SupportEmailField.Name = "SupportEmailField"
        Me.SupportEmailField.Size = New System.Drawing.Size(279, 20)
        Me.SupportEmailField.TabIndex = 7
        '
        'SupportUsernameField
        '
        Me.SupportUsernameField.Location = New System.Drawing.Point(151, 18)
        Me.SupportUsernameField.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SupportUsernameField.Name = "SupportUsernameField"
        Me.SupportUsernameField.Size = New System.Drawing.Size(279, 20)
        Me.SupportUsernameField.TabIndex = 6
        '
        'SendReportButton
        '
        Me.SendReportButton.Location = New System.Drawing.Point(434, 135)
        Me.SendReportButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.SendReportButton.Name = "SendReportButton"
        Me.SendReportButton.Size = New System.Drawing.Size(132, 23)
        Me.SendReportButton.TabIndex = 5
        Me.SendReportButton.Text = "Send Report"
        Me.SendReportButton.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(35, 70)
        Me.Label4.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(104, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Problem Description:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(65, 47)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Email Address:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(52, 20)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(91, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name/Username:"
        '
        'RecordingsPage
        '
        Me.RecordingsPage.Controls.Add(Me.GroupBox5)
        Me.RecordingsPage.Location = New System.Drawing.Point(4, 22)
        Me.RecordingsPage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.RecordingsPage.Name = "RecordingsPage"
        Me.RecordingsPage.Size = New System.Drawing.Size(580, 265)
        Me.RecordingsPage.TabIndex = 14
        Me.RecordingsPage.Text = "Recordings"
        Me.RecordingsPage.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.GroupBox5.Controls.Add(Me.PostpadPanel)
        Me.GroupBox5.Controls.Add(Me.PrepadPanel)
        Me.GroupBox5.Controls.Add(Me.NoPaddingRadioButton)
        Me.GroupBox5.Controls.Add(Me.ManualPaddingRadioButton)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox5.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.GroupBox5.Size = New System.Drawing.Size(567, 250)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Padding"
        '
        'PostpadPanel
        '
        Me.PostpadPanel.Controls.Add(Me.PostpadSoftRadioButton)
        Me.PostpadPanel.Controls.Add(Me.PostpadHardRadioButton)
        Me.PostpadPanel.Controls.Add(Me.PostpadMinutesSpinner)
        Me.PostpadPanel.Controls.Add(Me.Label7)
        Me.PostpadPanel.Controls.Add(Me.Label3)
        Me.PostpadPanel.Enabled = False
        Me.PostpadPanel.Location = New System.Drawing.Point(37, 114)
        Me.PostpadPanel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PostpadPanel.Name = "PostpadPanel"
        Me.PostpadPanel.Size = New System.Drawing.Size(495, 62)
        Me.PostpadPanel.TabIndex = 20
        '
        'PostpadSoftRadioButton
        '
        Me.PostpadSoftRadioButton.AutoSize = True
        Me.PostpadSoftRadioButton.Location = New System.Drawing.Point(198, 31)
        Me.PostpadSoftRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PostpadSoftRadioButton.Name = "PostpadSoftRadioButton"
        Me.PostpadSoftRadioButton.Size = New System.Drawing.Size(139, 17)
        Me.PostpadSoftRadioButton.TabIndex = 26
        Me.PostpadSoftRadioButton.Text = "If possible (soft padding)"
        Me.PostpadSoftRadioButton.UseVisualStyleBackColor = True
        '
        'PostpadHardRadioButton
        '
        Me.PostpadHardRadioButton.AutoSize = True
        Me.PostpadHardRadioButton.Checked = True
        Me.PostpadHardRadioButton.Location = New System.Drawing.Point(347, 31)
        Me.PostpadHardRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PostpadHardRadioButton.Name = "PostpadHardRadioButton"
        Me.PostpadHardRadioButton.Size = New System.Drawing.Size(129, 17)
        Me.PostpadHardRadioButton.TabIndex = 25
        Me.PostpadHardRadioButton.TabStop = True
        Me.PostpadHardRadioButton.Text = "Always (hard padding)"
        Me.PostpadHardRadioButton.UseVisualStyleBackColor = True
        '
        'PostpadMinutesSpinner
        '
        Me.PostpadMinutesSpinner.Location = New System.Drawing.Point(95, 14)
        Me.PostpadMinutesSpinner.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PostpadMinutesSpinner.Maximum = New Decimal(New Integer() {600, 0, 0, 0})
        Me.PostpadMinutesSpinner.Name = "PostpadMinutesSpinner"
        Me.PostpadMinutesSpinner.Size = New System.Drawing.Size(96, 20)
        Me.PostpadMinutesSpinner.TabIndex = 24
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(196, 15)
        Me.Label7.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(204, 13)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "minutes after the finish time (post-padding)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 15)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 22
        Me.Label3.Text = "Stop recording:"
        '
        'PrepadPanel
        '
        Me.PrepadPanel.Controls.Add(Me.PrepadSoftRadioButton)
        Me.PrepadPanel.Controls.Add(Me.PrepadHardRadioButton)
        Me.PrepadPanel.Controls.Add(Me.PrepadMinutesSpinner)
        Me.PrepadPanel.Controls.Add(Me.Label6)
        Me.PrepadPanel.Controls.Add(Me.Label5)
        Me.PrepadPanel.Enabled = False
        Me.PrepadPanel.Location = New System.Drawing.Point(37, 47)
        Me.PrepadPanel.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PrepadPanel.Name = "PrepadPanel"
        Me.PrepadPanel.Size = New System.Drawing.Size(495, 62)
        Me.PrepadPanel.TabIndex = 19
        '
        'PrepadSoftRadioButton
        '
        Me.PrepadSoftRadioButton.AutoSize = True
        Me.PrepadSoftRadioButton.Checked = True
        Me.PrepadSoftRadioButton.Location = New System.Drawing.Point(198, 32)
        Me.PrepadSoftRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PrepadSoftRadioButton.Name = "PrepadSoftRadioButton"
        Me.PrepadSoftRadioButton.Size = New System.Drawing.Size(139, 17)
        Me.PrepadSoftRadioButton.TabIndex = 27
        Me.PrepadSoftRadioButton.TabStop = True
        Me.PrepadSoftRadioButton.Text = "If possible (soft padding)"
        Me.PrepadSoftRadioButton.UseVisualStyleBackColor = True
        '
        'PrepadHardRadioButton
        '
        Me.PrepadHardRadioButton.AutoSize = True
        Me.PrepadHardRadioButton.Location = New System.Drawing.Point(350, 32)
        Me.PrepadHardRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PrepadHardRadioButton.Name = "PrepadHardRadioButton"
        Me.PrepadHardRadioButton.Size = New System.Drawing.Size(129, 17)
        Me.PrepadHardRadioButton.TabIndex = 26
        Me.PrepadHardRadioButton.Text = "Always (hard padding)"
        Me.PrepadHardRadioButton.UseVisualStyleBackColor = True
        '
        'PrepadMinutesSpinner
        '
        Me.PrepadMinutesSpinner.Location = New System.Drawing.Point(95, 14)
        Me.PrepadMinutesSpinner.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.PrepadMinutesSpinner.Maximum = New Decimal(New Integer() {600, 0, 0, 0})
        Me.PrepadMinutesSpinner.Name = "PrepadMinutesSpinner"
        Me.PrepadMinutesSpinner.Size = New System.Drawing.Size(96, 20)
        Me.PrepadMinutesSpinner.TabIndex = 25
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(196, 16)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(204, 13)
        Me.Label6.TabIndex = 23
        Me.Label6.Text = "minutes before the start time (pre-padding)"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 16)
        Me.Label5.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(79, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "Start recording:"
        '
        'NoPaddingRadioButton
        '
        Me.NoPaddingRadioButton.AutoSize = True
        Me.NoPaddingRadioButton.Checked = True
        Me.NoPaddingRadioButton.Location = New System.Drawing.Point(20, 197)
        Me.NoPaddingRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.NoPaddingRadioButton.Name = "NoPaddingRadioButton"
        Me.NoPaddingRadioButton.Size = New System.Drawing.Size(297, 17)
        Me.NoPaddingRadioButton.TabIndex = 18
        Me.NoPaddingRadioButton.TabStop = True
        Me.NoPaddingRadioButton.Text = "No Padding - Use Media Center's default padding settings"
        Me.NoPaddingRadioButton.UseVisualStyleBackColor = True
        '
        'ManualPaddingRadioButton
        '
        Me.ManualPaddingRadioButton.AutoSize = True
        Me.ManualPaddingRadioButton.Location = New System.Drawing.Point(20, 26)
        Me.ManualPaddingRadioButton.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ManualPaddingRadioButton.Name = "ManualPaddingRadioButton"
        Me.ManualPaddingRadioButton.Size = New System.Drawing.Size(473, 17)
        Me.ManualPaddingRadioButton.TabIndex = 14
        Me.ManualPaddingRadioButton.Text = "Manual Padding - Specify additional recording time before the start and after the" & _
    " end of a show."
        Me.ManualPaddingRadioButton.UseVisualStyleBackColor = True
        '
        'ExtrasTab
        '
        Me.ExtrasTab.Controls.Add(Me.Label10)
        Me.ExtrasTab.Controls.Add(Me.Label9)
        Me.ExtrasTab.Controls.Add(Me.Label8)
        Me.ExtrasTab.Controls.Add(Me.CheckBox2)
        Me.ExtrasTab.Controls.Add(Me.CheckBox1)
        Me.ExtrasTab.Controls.Add(Me.ChannelLogosCheckbox)
        Me.ExtrasTab.Location = New System.Drawing.Point(4, 22)
        Me.ExtrasTab.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ExtrasTab.Name = "ExtrasTab"
        Me.ExtrasTab.Size = New System.Drawing.Size(580, 265)
        Me.ExtrasTab.TabIndex = 15
        Me.ExtrasTab.Text = "Extras"
        Me.ExtrasTab.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Enabled = False
        Me.Label10.Location = New System.Drawing.Point(45, 152)
        Me.Label10.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(236, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "(uses broadcast events to adjust start/end times)"
        Me.Label10.Visible = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Enabled = False
        Me.Label9.Location = New System.Drawing.Point(43, 98)
        Me.Label9.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(210, 13)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "(will not effect previously scheduled shows)"
        Me.Label9.Visible = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(43, 45)
        Me.Label8.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(197, 13)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = "(changes will take effect after next sync)"
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Enabled = False
        Me.CheckBox2.Location = New System.Drawing.Point(29, 133)
        Me.CheckBox2.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(200, 17)
        Me.CheckBox2.TabIndex = 2
        Me.CheckBox2.Text = "Use the inband guide start/end times"
        Me.CheckBox2.UseVisualStyleBackColor = True
        Me.CheckBox2.Visible = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(29, 78)
        Me.CheckBox1.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(224, 17)
        Me.CheckBox1.TabIndex = 1
        Me.CheckBox1.Text = "Apply hard padding to local recordings too"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        '
        'ChannelLogosCheckbox
        '
        Me.ChannelLogosCheckbox.AutoSize = True
        Me.ChannelLogosCheckbox.Location = New System.Drawing.Point(29, 26)
        Me.ChannelLogosCheckbox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ChannelLogosCheckbox.Name = "ChannelLogosCheckbox"
        Me.ChannelLogosCheckbox.Size = New System.Drawing.Size(134, 17)
        Me.ChannelLogosCheckbox.TabIndex = 0
        Me.ChannelLogosCheckbox.Text = "Display Channel Logos"
        Me.ChannelLogosCheckbox.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(587, 373)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.RefreshChannelsButton)
        Me.Controls.Add(Me.headingPicture)
        Me.Controls.Add(Me.InteractiveTabs)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.MyCancelButton)
        Me.Controls.Add(Me.ClearLogButton)
        Me.Controls.Add(Me.AppDisabledLink)
        Me.Controls.Add(Me.UserStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.MaximumSize = New System.Drawing.Size(800002, 800007)
        Me.MinimumSize = New System.Drawing.Size(603, 412)
        Me.Name = "MainForm"
        Me.Text = "QuareTor Interactive"
        CType(Me.headingPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cxMenuStrip.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TestingPage1.ResumeLayout(False)
        Me.TestingGroup.ResumeLayout(False)
        Me.TestingGroup.PerformLayout()
        Me.LogPage.ResumeLayout(False)
        CType(Me.LogViewer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StartupPage.ResumeLayout(False)
        Me.startupGroupBox.ResumeLayout(False)
        Me.startupGroupBox.PerformLayout()
        Me.InternetPage.ResumeLayout(False)
        Me.proxyGroup.ResumeLayout(False)
        Me.proxyGroup.PerformLayout()
        Me.AccountPage.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.DeviceGroup.ResumeLayout(False)
        Me.DeviceGroup.PerformLayout()
        Me.logonGroupBox.ResumeLayout(False)
        Me.logonGroupBox.PerformLayout()
        CType(Me.logoPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.InteractiveTabs.ResumeLayout(False)
        Me.ToolsPage.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.RecordingsPage.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.PostpadPanel.ResumeLayout(False)
        Me.PostpadPanel.PerformLayout()
        CType(Me.PostpadMinutesSpinner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PrepadPanel.ResumeLayout(False)
        Me.PrepadPanel.PerformLayout()
        CType(Me.PrepadMinutesSpinner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ExtrasTab.ResumeLayout(False)
        Me.ExtrasTab.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
