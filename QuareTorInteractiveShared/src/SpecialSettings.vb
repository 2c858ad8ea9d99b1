Imports QuareTor.Logging

''' <summary>
''' Process-wide switches held in Shared fields. Nothing here reads or writes the settings store, so
''' every value returns to the defaults below on restart. No setter in this class raises a change
''' event.
''' </summary>
Public Class SpecialSettings
    ' ---------------------------------------------------------------------------------

    Public Shared Property UseHttps() As Boolean
        Get
            Return _use_https
        End Get
        Set(ByVal Value As Boolean)
            _use_https = Value
        End Set
    End Property
    ''' <summary>
    ''' Off by default, and nothing in this class ties it to Server or EpgUrl.
    ''' </summary>
    Private Shared _use_https As Boolean = False

    ' ---------------------------------------------------------------------------------

    Public Shared Property AcceptCertificates() As Boolean
        Get
            Return _all_certificates
        End Get
        Set(ByVal Value As Boolean)
            ' the over-ride can not be reset
            _all_certificates = True
        End Set
    End Property
    Private Shared _all_certificates As Boolean = False

    ' ---------------------------------------------------------------------------------

    Public Shared Property DisableInband() As Boolean
        Get
            Return _disable_inband
        End Get
        Set(ByVal Value As Boolean)
            _disable_inband = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike UseHttps and the job switches, this one starts True.
    ''' </summary>
    Private Shared _disable_inband As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableUpdates() As Boolean
        Get
            Return _enable_updates
        End Get
        Set(ByVal Value As Boolean)
            _enable_updates = Value
        End Set
    End Property
    Private Shared _enable_updates As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableGetChannels() As Boolean
        Get
            Return _enable_get_channels
        End Get
        Set(ByVal Value As Boolean)
            _enable_get_channels = Value
        End Set
    End Property
    Private Shared _enable_get_channels As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableGetEPG() As Boolean
        Get
            Return _enable_get_epg
        End Get
        Set(ByVal Value As Boolean)
            _enable_get_epg = Value
        End Set
    End Property
    Private Shared _enable_get_epg As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableGetTasks() As Boolean
        Get
            Return _enable_get_tasks
        End Get
        Set(ByVal Value As Boolean)
            _enable_get_tasks = Value
        End Set
    End Property
    Private Shared _enable_get_tasks As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableSendTasks() As Boolean
        Get
            Return _enable_send_tasks
        End Get
        Set(ByVal Value As Boolean)
            _enable_send_tasks = Value
        End Set
    End Property
    Private Shared _enable_send_tasks As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableProcessTasks() As Boolean
        Get
            Return _enable_proc_tasks
        End Get
        Set(ByVal Value As Boolean)
            _enable_proc_tasks = Value
        End Set
    End Property
    Private Shared _enable_proc_tasks As Boolean = True

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableGetJobs() As Boolean
        Get
            Return _enable_get_jobs
        End Get
        Set(ByVal Value As Boolean)
            _enable_get_jobs = Value
        End Set
    End Property
    ''' <summary>
    ''' The three job switches start False while the matching task switches start True, so job
    ''' handling is off until turned on.
    ''' </summary>
    Private Shared _enable_get_jobs As Boolean = False

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableSendJobs() As Boolean
        Get
            Return _enable_send_jobs
        End Get
        Set(ByVal Value As Boolean)
            _enable_send_jobs = Value
        End Set
    End Property
    Private Shared _enable_send_jobs As Boolean = False

    ' ---------------------------------------------------------------------------------

    Public Shared Property EnableProcessJobs() As Boolean
        Get
            Return _enable_proc_jobs
        End Get
        Set(ByVal Value As Boolean)
            _enable_proc_jobs = Value
        End Set
    End Property
    Private Shared _enable_proc_jobs As Boolean = False

    ' ---------------------------------------------------------------------------------

    Public Shared Property OverrideServer() As Boolean
        Get
            Return _override_server
        End Get
        Set(ByVal Value As Boolean)
            _override_server = Value
        End Set
    End Property
    ''' <summary>
    ''' Independent of Server: assigning Server leaves this flag alone, and setting the flag leaves
    ''' Server unchanged.
    ''' </summary>
    Private Shared _override_server As Boolean = False

#If DEBUG Then
    ' agents
    Private Shared _server As String = "remote-mce2.tvguide.example"
#Else
    ' live
    Private Shared _server As String = "remote-mce2.tvguide.example"
#End If

    ''' <summary>
    ''' The DEBUG and release builds start with the same host, so changing the build configuration
    ''' alone does not change the server.
    ''' </summary>
    Public Shared Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal Value As String)
            _server = Value
        End Set
    End Property

    ' ---------------------------------------------------------------------------------

    Public Shared Property OverrideEpgUrl() As Boolean
        Get
            Return _override_epg_url
        End Get
        Set(ByVal Value As Boolean)
            _override_epg_url = Value
        End Set
    End Property
    Private Shared _override_epg_url As Boolean = False

    ''' <summary>
    ''' Independent of OverrideEpgUrl, in the same way that Server is independent of OverrideServer.
    ''' </summary>
    Public Shared Property EpgUrl() As String
        Get
            Return _epg_url
        End Get
        Set(ByVal Value As String)
            _epg_url = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared initialisers run once, in declaration order, when the class is first used. GetEpgUrl
    ''' is called then and never again here, so EpgUrl keeps that value until it is assigned.
    ''' </summary>
    Private Shared _epg_url As String = GetEpgUrl()

End Class
