''' <summary>
''' Shared user preferences. Each setter stores its value and raises OnSettingChanged with the
''' matching MY_ tag, but only when the value actually differs. LoadAll and SaveAll move every value
''' to and from the settings store under those same tags.
''' </summary>
Public Class UserSettings

#Region " Setting Tags "
    ''' <summary>
    ''' Expected values for ProxyType. The property itself accepts any string, and LoadAll falls
    ''' back to PROXY_TYPE_NONE when nothing is stored.
    ''' </summary>
    Public Const PROXY_TYPE_MANUAL As String = "manual"
    Public Const PROXY_TYPE_SYSTEM As String = "system"
    Public Const PROXY_TYPE_NONE As String = "none"

    ''' <summary>
    ''' These strings are the stored setting names. If one is renamed, LoadAll finds nothing under
    ''' the new name and falls back to the default, leaving the old value unread.
    ''' </summary>
    Public Const MY_SERVER As String = "server"
    Public Const MY_AUTHORISATION As String = "authorised"
    Public Const MY_USERNAME As String = "username"
    Public Const MY_PASSWORD As String = "password"
    Public Const MY_DEVICE_LABEL As String = "device_label"
    Public Const MY_LAST_TASK_UID As String = "last_task_uid"

    Public Const MY_SHOW_SPLASH As String = "show_splash"
    Public Const MY_AUTO_START As String = "auto_start"
    Public Const MY_SYSTRAY As String = "systray"

    Public Const MY_PROXY_TYPE As String = "http_proxy_type"
    Public Const MY_PROXY_HOST As String = "http_proxy_host"
    Public Const MY_PROXY_PORT As String = "http_proxy_port"
    Public Const MY_PROXY_USER As String = "http_proxy_user"
    Public Const MY_PROXY_PASS As String = "http_proxy_pass"
    Public Const MY_PROXY_DOMAIN As String = "http_proxy_domain"

    Public Const MY_PADDING_ENABLED As String = "padding_enabled"
    Public Const MY_PRE_PADDING As String = "pre_padding"
    Public Const MY_POST_PADDING As String = "post_padding"
    Public Const MY_PRE_PADDING_TYPE As String = "pre_padding_type"
    Public Const MY_POST_PADDING_TYPE As String = "post_padding_type"

    Public Const MY_AUTO_SYNC As String = "auto_sync"
    Public Const MY_MANUAL_SYNC As String = "manual_sync"
    Public Const MY_SHOW_CHANNEL_LOGOS As String = "show_channel_logos"
    Public Const MY_SCANNED_CHANNELS_POSTED As String = "scanned_channels_posted"


#End Region

#Region " User Credentials "

    Public Shared Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            ' VB string equality treats Nothing and "" as equal, so assigning Nothing over an
            ' empty value raises no event.
            If (_username = Value) Then Return
            _username = Value
            RaiseEvent OnSettingChanged(MY_USERNAME)
        End Set
    End Property
    Private Shared _username As String = String.Empty

    Public Shared Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            If (_password = Value) Then Return
            _password = Value
            RaiseEvent OnSettingChanged(MY_PASSWORD)
        End Set
    End Property
    Private Shared _password As String = String.Empty

    Public Shared Property DeviceLabel() As String
        Get
            Return _device_label
        End Get
        Set(ByVal Value As String)
            If (_device_label = Value) Then Return
            _device_label = Value
            RaiseEvent OnSettingChanged(MY_DEVICE_LABEL)
        End Set
    End Property
    Private Shared _device_label As String = String.Empty

    Public Shared Property Authorised() As Boolean
        Get
            Return _authorised
        End Get
        Set(ByVal Value As Boolean)
            If (_authorised = Value) Then Return
            _authorised = Value
            RaiseEvent OnSettingChanged(MY_AUTHORISATION)
        End Set
    End Property
    Private Shared _authorised As Boolean = False
    ''' <summary>
    ''' Held in memory only: it has no tag, raises no event, and is neither loaded nor saved.
    ''' </summary>
    Public Shared Property RetryAuth() As Boolean
        Get
            Return _retry_auth
        End Get
        Set(ByVal Value As Boolean)
            If (_retry_auth = Value) Then Return
            _retry_auth = Value
        End Set
    End Property
    Private Shared _retry_auth As Boolean = False

#End Region

#Region " DEFAULT VALUES "
    ' ---------------------------------------------------------------------------------

    Public Const DEFAULT_SHOW_SPLASH As Boolean = True
    Public Const DEFAULT_AUTO_START As Boolean = True
    Public Const DEFAULT_SYSTRAY As Boolean = True
    Public Const DEFAULT_PADDING_ENABLED As Boolean = False
    ''' <summary>
    ''' The default is stored negative: -2 * 60 = -120. PrePadding reports the magnitude, 120.
    ''' </summary>
    Public Const DEFAULT_PRE_PADDING As Integer = -2 * 60
    Public Const DEFAULT_POST_PADDING As Integer = 10 * 60
    ''' <summary>
    ''' Declared ReadOnly rather than Const because the value comes from a function call.
    ''' </summary>
    Public Shared ReadOnly DEFAULT_PRE_PADDING_TYPE As String = PaddingTypeString(PaddingType.Soft)
    Public Shared ReadOnly DEFAULT_POST_PADDING_TYPE As String = PaddingTypeString(PaddingType.Hard)
    Public Const DEFAULT_AUTO_SYNC As Boolean = True
    Public Const DEFAULT_SHOW_CHANNEL_LOGOS As Boolean = True
    Public Const DEFAULT_SCANNED_CHANNELS_POSTED As Boolean = False

#End Region

#Region " General Settings "

    ''' <summary>
    ''' These starting values hold only until LoadAll runs. The padding fields start at 0 and None,
    ''' not at the DEFAULT_ values.
    ''' </summary>
    Private Shared _show_splash As Boolean = True
    Private Shared _auto_start As Boolean = True
    Private Shared _systray As Boolean = True
    Private Shared _video_folder As String = String.Empty
    Private Shared _padding_enabled As Boolean = False
    Private Shared _pre_padding As Integer = 0
    Private Shared _post_padding As Integer = 0
    Private Shared _pre_padding_type As String = PaddingTypeString(PaddingType.None)
    Private Shared _post_padding_type As String = PaddingTypeString(PaddingType.None)
    Private Shared _last_task_uid As ULong = 0

    ' ---------------------------------------------------------------------------------

    Public Shared Property PaddingEnabled() As Boolean
        Get
            Return _padding_enabled
        End Get
        Set(ByVal Value As Boolean)
            If (_padding_enabled = Value) Then Return
            _padding_enabled = Value
            RaiseEvent OnSettingChanged(MY_PADDING_ENABLED)
        End Set
    End Property

    ' ---------------------------------------------------------------------------------

    Public Shared Property PrePadding() As Integer
        Get
            ' Abs is applied here because a loaded value may be negative, as the default -120 is.
            ' Callers always see 120 in that case.
            Return Math.Abs(_pre_padding)
        End Get

        Set(ByVal Value As Integer)
            ' The field always receives the magnitude, so assigning either -90 or 90 leaves 90
            ' stored.
            If (_pre_padding = Value) Then Return
            _pre_padding = Math.Abs(Value)
            RaiseEvent OnSettingChanged(MY_PRE_PADDING)
        End Set
    End Property
    Public Shared Property PrePaddingType() As String
        Get
            Return _pre_padding_type
        End Get

        Set(ByVal Value As String)
            If (_pre_padding_type = Value) Then Return
            _pre_padding_type = Value
            RaiseEvent OnSettingChanged(MY_PRE_PADDING_TYPE)
        End Set
    End Property
    Public Shared Property PostPaddingType() As String
        Get
            Return _post_padding_type
        End Get

        Set(ByVal Value As String)
            If (_post_padding_type = Value) Then Return
            _post_padding_type = Value
            RaiseEvent OnSettingChanged(MY_POST_PADDING_TYPE)
        End Set
    End Property
    Public Shared Property PostPadding() As Integer
        Get
            Return Math.Abs(_post_padding)
        End Get

        Set(ByVal Value As Integer)
            If (_post_padding = Value) Then Return
            _post_padding = Math.Abs(Value)
            RaiseEvent OnSettingChanged(MY_POST_PADDING)
        End Set
    End Property

    ' ---------------------------------------------------------------------------------

    Public Shared Property ShowSplash() As Boolean
        Get
            Return _show_splash
        End Get
        Set(ByVal Value As Boolean)
            If (_show_splash = Value) Then Return
            _show_splash = Value
            RaiseEvent OnSettingChanged(MY_SHOW_SPLASH)
        End Set
    End Property


    Public Shared Property AutoStart() As Boolean
        Get
            Return _auto_start
        End Get
        Set(ByVal Value As Boolean)
            If (_auto_start = Value) Then Return
            _auto_start = Value
            RaiseEvent OnSettingChanged(MY_AUTO_START)
        End Set
    End Property

    Public Shared Property StartInSystray() As Boolean
        Get
            Return _systray
        End Get
        Set(ByVal Value As Boolean)
            If (_systray = Value) Then Return
            _systray = Value
            RaiseEvent OnSettingChanged(MY_SYSTRAY)
        End Set
    End Property

    Public Shared Property LastTaskUid() As ULong
        Get
            Return _last_task_uid
        End Get
        Set(ByVal Value As ULong)
            If (_last_task_uid = Value) Then Return
            _last_task_uid = Value
            RaiseEvent OnSettingChanged(MY_LAST_TASK_UID)
        End Set
    End Property

#End Region

#Region " Proxy Information "
    ' ---------------------------------------------------------------------------------

    Private Shared _proxy_type As String = String.Empty
    Private Shared _proxy_host As String = String.Empty
    Private Shared _proxy_port As String = String.Empty
    Private Shared _proxy_user As String = String.Empty
    Private Shared _proxy_pass As String = String.Empty
    Private Shared _proxy_domain As String = String.Empty

    ''' <summary>
    ''' Any string is accepted. The PROXY_TYPE_ constants are the values expected here.
    ''' </summary>
    Public Shared Property ProxyType() As String
        Get
            Return _proxy_type
        End Get
        Set(ByVal Value As String)
            If (_proxy_type = Value) Then Return
            _proxy_type = Value
            RaiseEvent OnSettingChanged(MY_PROXY_TYPE)
        End Set
    End Property

    Public Shared Property ProxyHost() As String
        Get
            Return _proxy_host
        End Get
        Set(ByVal Value As String)
            If (_proxy_host = Value) Then Return
            _proxy_host = Value
            RaiseEvent OnSettingChanged(MY_PROXY_HOST)
        End Set
    End Property

    ''' <summary>
    ''' The port is kept as text, and nothing here checks that it is numeric.
    ''' </summary>
    Public Shared Property ProxyPort() As String
        Get
            Return _proxy_port
        End Get
        Set(ByVal Value As String)
            If (_proxy_port = Value) Then Return
            _proxy_port = Value
            RaiseEvent OnSettingChanged(MY_PROXY_PORT)
        End Set
    End Property

    Public Shared Property ProxyUser() As String
        Get
            Return _proxy_user
        End Get
        Set(ByVal Value As String)
            If (_proxy_user = Value) Then Return
            _proxy_user = Value
            RaiseEvent OnSettingChanged(MY_PROXY_USER)
        End Set
    End Property

    Public Shared Property ProxyPass() As String
        Get
            Return _proxy_pass
        End Get
        Set(ByVal Value As String)
            If (_proxy_pass = Value) Then Return
            _proxy_pass = Value
            RaiseEvent OnSettingChanged(MY_PROXY_PASS)
        End Set
    End Property

    Public Shared Property ProxyDomain() As String
        Get
            Return _proxy_domain
        End Get
        Set(ByVal Value As String)
            If (_proxy_domain = Value) Then Return
            _proxy_domain = Value
            RaiseEvent OnSettingChanged(MY_PROXY_DOMAIN)
        End Set
    End Property

#End Region

#Region " Sync Settings "

    Private Shared _auto_sync As Boolean = True
    Private Shared _manual_sync As Boolean = False
    Private Shared _show_channel_logos As Boolean = True
    Private Shared _scanned_channels_posted As Boolean = False

    Public Shared Property AutoSync() As Boolean
        Get
            Return _auto_sync
        End Get
        Set(ByVal Value As Boolean)
            If (_auto_sync = Value) Then Return
            _auto_sync = Value
            RaiseEvent OnSettingChanged(MY_AUTO_SYNC)
        End Set
    End Property

    Public Shared Property ManualSync() As Boolean
        Get
            Return _manual_sync
        End Get
        Set(ByVal Value As Boolean)
            If (_manual_sync = Value) Then Return
            _manual_sync = Value
            RaiseEvent OnSettingChanged(MY_MANUAL_SYNC)
        End Set
    End Property

    Public Shared Property ShowChannelLogos() As Boolean
        Get
            Return _show_channel_logos
        End Get
        Set(ByVal Value As Boolean)
            If (_show_channel_logos = Value) Then Return
            _show_channel_logos = Value
            RaiseEvent OnSettingChanged(MY_SHOW_CHANNEL_LOGOS)
        End Set
    End Property

    Public Shared Property ScannedChannelsPosted() As Boolean
        Get
            Return _scanned_channels_posted
        End Get
        Set(ByVal Value As Boolean)
            If (_scanned_channels_posted = Value) Then Return
            _scanned_channels_posted = Value
            RaiseEvent OnSettingChanged(MY_SCANNED_CHANNELS_POSTED)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Handlers run synchronously on the assigning thread before the setter returns. The argument
    ''' is the MY_ tag of the setting that changed.
    ''' </summary>
    Public Delegate Sub OnSettingChangedEventHandler(setting As String)
    Public Shared Event OnSettingChanged As OnSettingChangedEventHandler

    ''' <summary>
    ''' Assigns the fields directly, so no OnSettingChanged events are raised while loading.
    ''' </summary>
    Public Shared Sub LoadAll()

        ' read the settings for the user 
        _username = Common.SafeLoadSetting(MY_USERNAME, "")
        ' The store holds the password encrypted. The next line replaces it with plain text.
        _password = Common.SafeLoadSetting(MY_PASSWORD, "")
        ' Don't try to decrypt blanks
        _password = IIf(String.IsNullOrEmpty(_password), "", Common.Decrypt(_password))
        _authorised = Common.SafeLoadSetting(MY_AUTHORISATION, False)

        _device_label = Common.SafeLoadSetting(MY_DEVICE_LABEL, "")
        _last_task_uid = Common.SafeLoadSetting(MY_LAST_TASK_UID, 0UL)

        _auto_start = Common.SafeLoadSetting(MY_AUTO_START, UserSettings.DEFAULT_AUTO_START)
        _show_splash = Common.SafeLoadSetting(MY_SHOW_SPLASH, UserSettings.DEFAULT_SHOW_SPLASH)
        _systray = Common.SafeLoadSetting(MY_SYSTRAY, UserSettings.DEFAULT_SYSTRAY)

        _padding_enabled = Common.SafeLoadSetting(MY_PADDING_ENABLED, DEFAULT_PADDING_ENABLED)
        ' The raw stored number is kept, so a negative padding such as -120 survives loading. The
        ' getters hide the sign.
        _pre_padding = Common.SafeLoadSetting(MY_PRE_PADDING, DEFAULT_PRE_PADDING)
        _pre_padding_type = Common.SafeLoadSetting(MY_PRE_PADDING_TYPE, DEFAULT_PRE_PADDING_TYPE)
        _post_padding = Common.SafeLoadSetting(MY_POST_PADDING, DEFAULT_POST_PADDING)
        _post_padding_type = Common.SafeLoadSetting(MY_POST_PADDING_TYPE, DEFAULT_POST_PADDING_TYPE)

        _proxy_type = Common.SafeLoadSetting(MY_PROXY_TYPE, UserSettings.PROXY_TYPE_NONE)
        _proxy_host = Common.SafeLoadSetting(MY_PROXY_HOST, "")
        _proxy_port = Common.SafeLoadSetting(MY_PROXY_PORT, "")
        _proxy_user = Common.SafeLoadSetting(MY_PROXY_USER, "")
        _proxy_pass = Common.SafeLoadSetting(MY_PROXY_PASS, "")
        _proxy_pass = IIf(String.IsNullOrEmpty(_proxy_pass), "", Common.Decrypt(_proxy_pass))
        _proxy_domain = Common.SafeLoadSetting(MY_PROXY_DOMAIN, "")

        ' are we auto syncing or just syncing when instructed to do so
        _auto_sync = Common.SafeLoadSetting(MY_AUTO_SYNC, UserSettings.DEFAULT_AUTO_SYNC)
        _show_channel_logos = Common.SafeLoadSetting(MY_SHOW_CHANNEL_LOGOS, UserSettings.DEFAULT_SHOW_CHANNEL_LOGOS)

        ' did we post scanned channels??
        _scanned_channels_posted = Common.SafeLoadSetting(MY_SCANNED_CHANNELS_POSTED, UserSettings.DEFAULT_SCANNED_CHANNELS_POSTED)
    End Sub

    ''' <summary>
    ''' Passwords are written encrypted, and blank ones are written as "", mirroring how LoadAll
    ''' reads them back.
    ''' </summary>
    Public Shared Sub SaveAll()
        SaveSetting(MY_USERNAME, _username)
        SaveSetting(MY_PASSWORD, IIf(String.IsNullOrEmpty(_password), "", Common.Encrypt(_password)))
        SaveSetting(MY_AUTHORISATION, _authorised)
        SaveSetting(MY_DEVICE_LABEL, _device_label)

        SaveSetting(MY_AUTO_START, _auto_start)
        SaveSetting(MY_SHOW_SPLASH, _show_splash)
        SaveSetting(MY_SYSTRAY, _systray)

        SaveSetting(MY_PADDING_ENABLED, _padding_enabled)
        SaveSetting(MY_PRE_PADDING, _pre_padding)
        SaveSetting(MY_PRE_PADDING_TYPE, _pre_padding_type)
        SaveSetting(MY_POST_PADDING, _post_padding)
        SaveSetting(MY_POST_PADDING_TYPE, _post_padding_type)

        SaveSetting(MY_LAST_TASK_UID, _last_task_uid)

        SaveSetting(MY_PROXY_TYPE, _proxy_type)
        SaveSetting(MY_PROXY_HOST, _proxy_host)
        SaveSetting(MY_PROXY_PORT, _proxy_port)
        SaveSetting(MY_PROXY_USER, _proxy_user)
        SaveSetting(MY_PROXY_PASS, IIf(String.IsNullOrEmpty(_proxy_pass), "", Common.Encrypt(_proxy_pass)))
        SaveSetting(MY_PROXY_DOMAIN, _proxy_domain)

        SaveSetting(MY_AUTO_SYNC, _auto_sync)
        SaveSetting(MY_SHOW_CHANNEL_LOGOS, _show_channel_logos)
        SaveSetting(MY_SCANNED_CHANNELS_POSTED, _scanned_channels_posted)

    End Sub

End Class
