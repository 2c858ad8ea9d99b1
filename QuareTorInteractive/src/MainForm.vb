' Declares the main window of the interactive client: a Windows Forms form that also acts as an
' ILogViewer. It holds the controls for the tools, support-report, recording-padding and extras
' pages, the fixed status and prompt texts, and the form's state flags. The constructor builds the
' controls through InitializeComponent and only then sets the read-only values and attaches the
' tray icon's context menu. Load then runs one-time set-up in a fixed order: exception handlers,
' logging, a full refresh of the form, clearing the save state and setting the title.
Imports System.Resources
Imports System.Diagnostics.Process

Imports QuareTor.Logging

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements ILogViewer

#Region " Controls "

    ''' <summary>
    ''' Declared WithEvents so that methods of the class can attach to these controls' events with
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ToolsPage As System.Windows.Forms.TabPage
    Friend WithEvents SyncNowButton As System.Windows.Forms.Button
    Friend WithEvents AutoSyncCheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents MediaCenterReindexTaskLink As System.Windows.Forms.LinkLabel
    Friend WithEvents MediaCenterRecoveryTaskLink As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents SupportDescriptionField As System.Windows.Forms.TextBox
    Friend WithEvents SupportEmailField As System.Windows.Forms.TextBox
    Friend WithEvents SupportUsernameField As System.Windows.Forms.TextBox
    Friend WithEvents SendReportButton As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents RecordingsPage As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents NoPaddingRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents ManualPaddingRadioButton As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' Each padding direction keeps its hard and soft radio buttons in its own panel. Windows Forms
    ''' makes radio buttons exclusive only within one container, so the prepad choice and the
    ''' postpad choice stay independent of each other.
    ''' </summary>
    Friend WithEvents PostpadPanel As System.Windows.Forms.Panel
    Friend WithEvents PrepadPanel As System.Windows.Forms.Panel
    Friend WithEvents PostpadSoftRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents PostpadHardRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents PostpadMinutesSpinner As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PrepadSoftRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents PrepadHardRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents PrepadMinutesSpinner As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ExtrasTab As System.Windows.Forms.TabPage
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents ChannelLogosCheckbox As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label

#End Region 'Controls

#Region " Constants "

    'pre-defined messages
    Private Const MSG_LOGGED_IN As String = "User {0} authorised."
    ''' <summary>
    ''' These are fixed status-line texts. MSG_LOGGED_IN above has a {0} slot, so it needs
    ''' String.Format with the user name, while these are used as they stand.
    ''' </summary>
    Private Const MSG_NOT_LOGGED_IN As String = "Not authorised."
    Private Const MSG_LOGGING_IN As String = "Logging in.."
    Private Const MSG_LOADING_DEVICES As String = "Loading devices.."
    Private Const MSG_LOADING_EPG As String = "Loading EPG.."
    Private Const MSG_CHECKING_TASKS As String = "Checking for new tasks.."
    Private Const MSG_SENDING_UPDATES As String = "Sending updates.."
    Private Const MSG_LOADING_CHANNELS As String = "Loading channels.."
    Private Const MSG_WELCOME_PLEASE_LOGIN As String = "Welcome to QuareTor Interactive. Please Login."
    Private Const MSG_PROXY_AUTH_REQUIRED As String = "Proxy authorisation is required."
    Private Const MSG_INSTALL_UPDATE As String = "Install update"

    ''' <summary>
    ''' These are the three messages for the support-report fields, one each for the name, email and
    ''' description.
    ''' </summary>
    Private Const MSG_SUPPORT_INVALID_USERNAME As String = "You must provide a valid name or username."
    Private Const MSG_SUPPORT_INVALID_EMAIL As String = "You must provide a valid email address."
    Private Const MSG_SUPPORT_INVALID_DESCRIPTION As String = "You must provide a description of the problem"

    Private Const MSG_APP_DISABLED As String = "QuareTor has disabled this application." & _
                                               "A new version is available and must be installed" & _
                                               "to continue using the QuareTor Interactive service." & _
                                               "We apologise for any inconvenience caused."

    ''' <summary>
    ''' The text asks the user to press OK or Cancel, so it belongs in a prompt that offers both
    ''' buttons.
    ''' </summary>
    Private Const MSG_RECOVERY_TASK As String = "A Recovery Task will reset all of your " & _
                                                "Media Center settings, including scanned channels, recordings, and settings. " & _
                                                "Press OK to proceed or Cancel to go back."
    Private Const MSG_REINDEX_TASK As String = "The Media Center Reindex task will run in the background."

    Private Const MSG_CHECK_FOR_UPDATE As String = "Checking for latst update"
    Private Const MSG_UPDATE_AVAILABLE As String = "New version available"

    ' colours
    Private ReadOnly WARNING_COLOR As System.Drawing.Color
    ''' <summary>
    ''' This is ReadOnly rather than Const because a Color or DateTime value can't be a Const. VB
    ''' still lets the constructor assign it, which New does below.
    ''' </summary>
    Private ReadOnly ERROR_COLOR As System.Drawing.Color
    Private ReadOnly NORMAL_COLOR As System.Drawing.Color

    Private ReadOnly NO_DEVICE_LABEL As String

    Private ReadOnly DEFAULT_DATE_TIME As DateTime

    Private ReadOnly BALLOON_NOTIFY_TIME As Integer

    'Maximum log line on the GUI
    Public Const MAX_LOGVIEWER_LINES As Integer = 1000

#End Region 'Constants

#Region " Construction "

    ''' <summary>
    ''' InitializeComponent must run first, because it creates notifyIcon, cxMenuStrip,
    ''' AppDisabledLink and UserStatus. Touching them before that call would throw a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        WARNING_COLOR = System.Drawing.Color.LightYellow
        ERROR_COLOR = System.Drawing.Color.Red
        NORMAL_COLOR = System.Drawing.SystemColors.ControlText
        NO_DEVICE_LABEL = "No device - just guide"
        DEFAULT_DATE_TIME = New DateTime(1970, 1, 1)
        BALLOON_NOTIFY_TIME = 5000

        ' Right-clicking the tray icon then opens the same menu strip the form uses.
        notifyIcon.ContextMenuStrip = cxMenuStrip
        ' The status line shows until the server puts the program into safe mode.
        AppDisabledLink.Visible = False
        ' Mono's fonts need more than the designer's 13 pixels for a line; sized to its text it shows.
        UserStatus.AutoSize = True
    End Sub

    ''' <summary>
    ''' The steps below run once, in order. Each later step relies on the handlers and logging set
    ''' up before it.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Mono raises Load again each time the window handle is remade (ShowInTaskbar does that);
        ' this set-up runs once, as on Windows.
        RemoveHandler MyBase.Load, AddressOf MainForm_Load
        ' The exception handlers are installed before the other steps, so the logging set-up and
        ' the form refresh already run under them.
        InitialiseExceptionHandlers()
        InitialiseLogging()
        UpdateForm_All(True)
        ' This is called after the full refresh, so the form starts with no change marked as
        ' needing a save.
        SaveRequired(False)
        SetTitle()
    End Sub

#End Region

#Region " Private members "

    ''' <summary>
    ''' This is the designer's container for components that aren't controls.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' None of the Boolean fields below has an initialiser, so each starts as False.
    ''' </summary>
    Private _terminating As Boolean
    Private _send_to_systray As Boolean
    ''' <summary>
    ''' It starts at 0 until code in the class assigns it.
    ''' </summary>
    Private _user_state As Integer

    Private _notified_update_available As Boolean

    Private _ignore_events As Boolean

    Private _notified_special_message As Boolean
    ''' <summary>
    ''' It starts as Nothing, so code reading it must allow for that.
    ''' </summary>
    Private _special_message As String

    Private _notified_proxy_auth As Boolean

#End Region 'Private members

End Class
