''' <summary>
''' Holds the process-wide application name, version and logger. Name and version default to the
''' assembly's title and version until Initialise replaces all three. Log is the logger that other
''' code, such as collection Load and Save, writes through.
''' </summary>
Public Module Globals
    Public Sub Initialise(appName As String, appVersion As String, logger As QuareTor.Logging.Logger)
        _appName = appName
        _appVersion = appVersion
        _logger = logger
    End Sub

    Private _appName As String = My.Application.Info.Title
    Private _appVersion As String = My.Application.Info.Version.ToString

    Private _logger As QuareTor.Logging.Logger = Nothing

    Public Property Log As QuareTor.Logging.Logger
        Get
            Return _logger
        End Get

        Set(ByVal value As QuareTor.Logging.Logger)
            _logger = value
        End Set
    End Property
End Module
