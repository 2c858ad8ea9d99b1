Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.ApplicationServices

' The main window's own jobs, run through its controls and handlers as a user would.
Public Class MainFormTests
    Implements IDisposable

    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly _form As MainForm

    Public Sub New()
        QuareTor.IceLink.Globals.Initialise(Common.GetAppName(), Common.GetAppVersion(), Common.Log)
        UserSettings.LoadAll()
        UserSettings.Authorised = False
        _form = New MainForm()
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.Log.SetLogViewer(Nothing, False)
        Discard(_form)
    End Sub

    ' The form has no Dispose of its own for its tray icon, which Mono must not leave to a finaliser.
    Private Shared Sub Discard(form As Form)
        Dim icon As NotifyIcon = Part(Of NotifyIcon)(form, "notifyIcon")
        If icon IsNot Nothing Then icon.Dispose()
        form.Dispose()
    End Sub

    ' A control or component of a form by its (Friend or Private) name.
    Private Shared Function Part(Of T)(owner As Object, name As String) As T
        Return CType(owner.GetType().GetProperty(name, Hidden).GetValue(owner), T)
    End Function

    Private Function C(Of T)(name As String) As T
        Return Part(Of T)(_form, name)
    End Function

    Private Shared Sub Raise(target As Object, method As String, args As EventArgs)
        target.GetType().GetMethod(method, Hidden).Invoke(target, {args})
    End Sub

    Private Sub ClickLink(name As String)
        Dim link As LinkLabel = C(Of LinkLabel)(name)
        Raise(link, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(link.Links(0)))
    End Sub

    Private Shared Function Buttons(parent As Control) As IEnumerable(Of Button)
        Return parent.Controls.OfType(Of Button)().Concat(parent.Controls.Cast(Of Control)().SelectMany(AddressOf Buttons))
    End Function

    ' Runs act while a timer presses the button of the modal window that act opens; gives that
    ' window's title.
    Private Shared Function Answering(button As String, act As Action) As String
        Dim title As String = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    If f.Modal Then
                        For Each b As Button In Buttons(f)
                            If b.Text = button Then
                                timer.Stop()
                                title = f.Text
                                b.PerformClick()
                                Exit Sub
                            End If
                        Next
                    End If
                Next
            End Sub
        timer.Start()
        Try
            act()
        Finally
            timer.Dispose()
        End Try
        Return title
    End Function

    <Fact>
    Public Sub ApplySavesEachSettingToTheStore()
        Dim apply As Button = C(Of Button)("SaveButton")
        Assert.False(apply.Enabled)
        C(Of RadioButton)("ManualPaddingRadioButton").PerformClick()
        Assert.True(apply.Enabled AndAlso C(Of Button)("MyCancelButton").Enabled)
        Assert.True(C(Of Panel)("PrepadPanel").Enabled)
        C(Of NumericUpDown)("PrepadMinutesSpinner").Value = 5
        C(Of RadioButton)("PrepadHardRadioButton").PerformClick()
        C(Of NumericUpDown)("PostpadMinutesSpinner").Value = 15
        C(Of RadioButton)("PostpadSoftRadioButton").PerformClick()
        C(Of RadioButton)("ProxyManualButton").PerformClick()
        Assert.True(C(Of TextBox)("ProxyHostField").Enabled)
        C(Of TextBox)("ProxyHostField").Text = "127.0.0.1"
        C(Of TextBox)("ProxyPortField").Text = "8080"
        C(Of TextBox)("ProxyUserField").Text = "puser"
        C(Of TextBox)("ProxyPassField").Text = "ppass"
        C(Of TextBox)("ProxyDomainField").Text = "pdom"
        C(Of CheckBox)("ShowSplashCheckbox").Checked = False
        C(Of CheckBox)("StartInSystrayCheckbox").Checked = False
        C(Of CheckBox)("AutoStartCheckbox").Checked = True
        C(Of CheckBox)("ChannelLogosCheckbox").Checked = False
        C(Of CheckBox)("AutoSyncCheckbox").Checked = False
        apply.PerformClick()
        Assert.False(apply.Enabled)

        UserSettings.ProxyDomain = ""
        UserSettings.PrePadding = 0
        UserSettings.LoadAll()
        Assert.True(UserSettings.PaddingEnabled)
        Assert.Equal({300, 900}, {UserSettings.PrePadding, UserSettings.PostPadding})
        Assert.Equal({"hard", "soft"}, {UserSettings.PrePaddingType, UserSettings.PostPaddingType})
        Assert.Equal({"manual", "127.0.0.1", "8080", "puser", "ppass", "pdom"},
                     {UserSettings.ProxyType, UserSettings.ProxyHost, UserSettings.ProxyPort,
                      UserSettings.ProxyUser, UserSettings.ProxyPass, UserSettings.ProxyDomain})
        Assert.Equal({False, False, True, False, False},
                     {UserSettings.ShowSplash, UserSettings.StartInSystray, UserSettings.AutoStart,
                      UserSettings.ShowChannelLogos, UserSettings.AutoSync})
        Dim run As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run")
        Assert.Equal(Application.ExecutablePath, run.GetValue(run.GetValueNames().Single()))

        C(Of CheckBox)("AutoStartCheckbox").Checked = False
        apply.PerformClick()
        Assert.Empty(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run").GetValueNames())
    End Sub

    <Fact>
    Public Sub CancelBringsBackTheSavedSettings()
        UserSettings.ProxyType = "manual"
        UserSettings.ProxyHost = "saved.host"
        UserSettings.SaveAll()
        C(Of RadioButton)("ProxyNoneButton").PerformClick()
        Assert.False(C(Of TextBox)("ProxyHostField").Enabled)
        C(Of RadioButton)("ProxySystemButton").PerformClick()
        Assert.False(C(Of TextBox)("ProxyHostField").Enabled)
        Assert.True(C(Of TextBox)("ProxyDomainField").Enabled)
        C(Of CheckBox)("ChannelLogosCheckbox").Checked = Not UserSettings.ShowChannelLogos

        C(Of Button)("MyCancelButton").PerformClick()
        Assert.True(C(Of RadioButton)("ProxyManualButton").Checked)
        Assert.Equal("saved.host", C(Of TextBox)("ProxyHostField").Text)
        Assert.True(C(Of TextBox)("ProxyHostField").Enabled)
        Assert.Equal(UserSettings.ShowChannelLogos, C(Of CheckBox)("ChannelLogosCheckbox").Checked)
        Assert.False(C(Of Button)("SaveButton").Enabled OrElse C(Of Button)("MyCancelButton").Enabled)
    End Sub

    Private Class StartingProgram
        Inherits Program
        Public Function CreateForm() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    <Fact>
    Public Sub AnAuthorisedUserStartsInTheTrayWithNoTaskbarButton()
        UserSettings.StartInSystray = True
        UserSettings.Authorised = True
        Dim form As Form = New StartingProgram().CreateForm()
        Assert.Equal(FormWindowState.Minimized, form.WindowState)
        Assert.False(form.ShowInTaskbar)
        Discard(form)
        UserSettings.Authorised = False
        form = New StartingProgram().CreateForm()
        Assert.Equal(FormWindowState.Normal, form.WindowState)
        Assert.True(form.ShowInTaskbar)
        Discard(form)
    End Sub

    <Fact>
    Public Sub LogTabShowsLinesColouredAndClearRotatesTheFile()
        Dim grid As DataGridView = C(Of DataGridView)("LogViewer")
        Common.Log.Warn("careful {0}", 1)
        Common.Log.Error("broken")
        Dim warning As DataGridViewRow = grid.Rows(grid.RowCount - 2)
        Assert.IsType(Of Date)(warning.Cells(0).Value)
        Assert.Equal(Logger.LogLevels.Warning, warning.Cells(1).Value)
        Assert.Equal("careful 1", warning.Cells(2).Value)
        Assert.Equal(Drawing.Color.LightYellow, warning.DefaultCellStyle.BackColor)
        Assert.Equal(Drawing.Color.Red, grid.Rows(grid.RowCount - 1).DefaultCellStyle.BackColor)
        For i As Integer = 1 To MainForm.MAX_LOGVIEWER_LINES
            _form.Append(Now, Logger.LogLevels.Info, "line")
        Next
        Assert.Equal(MainForm.MAX_LOGVIEWER_LINES, grid.RowCount)

        Dim tabs As TabControl = C(Of TabControl)("InteractiveTabs")
        tabs.SelectedTab = C(Of TabPage)("LogPage")
        C(Of Button)("ClearLogButton").PerformClick()
        Assert.Equal(0, grid.RowCount)
        Assert.Contains("broken", File.ReadAllText(Common.GetAppPath("ice.log.1")))
        Assert.DoesNotContain("broken", File.ReadAllText(Common.GetAppPath("ice.log")))
    End Sub

    <Fact>
    Public Sub TrayHidesShowsAndExits()
        C(Of Button)("CloseButton").PerformClick()
        Assert.False(_form.Visible OrElse _form.ShowInTaskbar)
        C(Of ToolStripMenuItem)("SettingsToolStripMenuItem").PerformClick()
        Assert.True(_form.Visible AndAlso _form.ShowInTaskbar)
        _form.Close()
        Assert.False(_form.Visible)
        Assert.False(_form.IsDisposed)

        C(Of ToolStripMenuItem)("ExitToolStripMenuItem").PerformClick()
        Assert.True(_form.IsDisposed)
        Assert.Contains("Application shutdown requested..", File.ReadAllText(Common.GetAppPath("ice.log")))
    End Sub

    <Fact>
    Public Sub UpdateAvailableShowsABalloon()
        Dim shown As Boolean = False
        AddHandler C(Of NotifyIcon)("notifyIcon").BalloonTipShown, Sub() shown = True
        _form.GetType().GetMethod("HandleClientEvent", Hidden).Invoke(_form, {Nothing, New ClientEvents.ClientEventArgs(ClientEvents.ClientEvent.SoftwareUpdateAvailable)})
        Application.DoEvents()
        Assert.True(shown)
        Assert.Equal("Install update", C(Of LinkLabel)("CheckVersionLink").Text)
    End Sub

    <Fact>
    Public Sub ToolsLinksSetTheReindexTimerAndWakeTheClient()
        Dim client As New Client()
        _form.IceClient = client
        Dim woken As FieldInfo = GetType(Client).GetField("_wake_up", Hidden)

        TimeTable.SetTimeout("next_reindex", 60, True)
        Assert.Equal("Notice", Answering("OK", Sub() ClickLink("MediaCenterReindexTaskLink")))
        Assert.True(TimeTable.Expired("next_reindex") AndAlso CBool(woken.GetValue(client)))

        woken.SetValue(client, False)
        TimeTable.SetTimeout("next_reindex", 60, True)
        Assert.Equal("Important!", Answering("Cancel", Sub() ClickLink("MediaCenterRecoveryTaskLink")))
        Assert.False(TimeTable.Expired("next_reindex") OrElse CBool(woken.GetValue(client)))
        Answering("OK", Sub() ClickLink("MediaCenterRecoveryTaskLink"))
        Assert.True(TimeTable.Expired("next_reindex") AndAlso CBool(woken.GetValue(client)))
    End Sub

    ' Under Mono a shell start of an address runs the file of that name under the current folder,
    ' so a script there records each address the links start.
    <Fact>
    Public Sub LinksStartAddressesOnTheCurrentServer()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim record As String = Path.Combine(dir, "started")
        Dim saved As String = Environment.CurrentDirectory
        Dim opener As String = "#!/bin/sh" & vbLf & "echo ""$0"" >> '" & record & "'" & vbLf
        For Each target As String In {"home/http:/links.example", "pages/http:/links.example/interactive", "pages/http:/links.example/cgi-bin/webmembers.cgi?op=editSubscription"}
            Dim file As String = Path.Combine(dir, target)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, opener)
            Process.Start("chmod", "+x """ & file & """").WaitForExit()
        Next
        SpecialSettings.Server = "links.example"
        SpecialSettings.OverrideServer = True
        Try
            Environment.CurrentDirectory = Path.Combine(dir, "home")
            Raise(C(Of PictureBox)("logoPicture"), "OnClick", EventArgs.Empty)
            Environment.CurrentDirectory = Path.Combine(dir, "pages")
            Raise(C(Of PictureBox)("headingPicture"), "OnClick", EventArgs.Empty)
            ClickLink("InteractiveHomeLink")
            ClickLink("AccountSetupLink")
            Dim started As String() = {}
            For i As Integer = 1 To 50
                If IO.File.Exists(record) Then started = IO.File.ReadAllLines(record)
                If started.Length = 4 Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal({"home/http://links.example", "pages/http://links.example/interactive",
                          "pages/http://links.example/interactive",
                          "pages/http://links.example/cgi-bin/webmembers.cgi?op=editSubscription"},
                         started.Select(Function(s) s.Substring(dir.Length + 1)).OrderBy(Function(s) s.Length).ToArray())
        Finally
            SpecialSettings.OverrideServer = False
            Environment.CurrentDirectory = saved
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub PermissionsDialogOpensWhenTheDataFolderCannotBeWrittenAndExitEndsTheStart()
        Dim epg As String = Common.GetAppPath(Common.FILE_EPG)
        IO.File.Delete(epg)
        Directory.CreateDirectory(epg)
        Try
            Dim program As New Program()
            Dim e As New StartupEventArgs(New ReadOnlyCollection(Of String)(New List(Of String)()))
            Dim title As String = Answering("Exit", Sub() GetType(Program).GetMethod("Program_Startup", Hidden).Invoke(program, {program, e}))
            Assert.Equal("Permissions Check - QuareTor Interactive", title)
            Assert.True(e.Cancel)
        Finally
            Directory.Delete(epg)
        End Try

        ' Change gives the user, and no one else, write access (cmd.exe is a script in the current folder)
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim cmd As String = Path.Combine(dir, "cmd.exe")
        Directory.CreateDirectory(dir)
        IO.File.WriteAllText(cmd, "#!/bin/sh" & vbLf & "echo ""$*"" > '" & cmd & ".args'" & vbLf)
        Process.Start("chmod", "+x """ & cmd & """").WaitForExit()
        Dim saved As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = dir
        Try
            Using dialog As New PermissionsDialog()
                Answering("Change", Sub() dialog.ShowDialog())
            End Using
            Assert.EndsWith(" /T /grant:r " & Security.Principal.WindowsIdentity.GetCurrent().Name & ":(OI)(CI)(M)", IO.File.ReadAllText(cmd & ".args").Trim())
        Finally
            Environment.CurrentDirectory = saved
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
