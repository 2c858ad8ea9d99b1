Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Security.Permissions
Imports System.Linq

Public Class Program
    Inherits ApplicationServices.WindowsFormsApplicationBase
    Private Const SPLASH_CLOSE_TIME As Integer = 2000

    Public Sub New()
        AddHandler Startup, AddressOf Program_Startup
    End Sub

    ' Need to make sure there is no object that makes windows think this is the
    ' initial starup of the application. This happens during install where the
    ' installer lazily starts the application and so the start-up code here
    ' only gets fired after the MSI has exited. HOWEVER, the MainForm may also
    ' be in the process of creating a client. Which we don't want either.
    ' To overcome this, we create a mutex called 'QuareTorInteractiveAppMutex'
    ' just as the application is about ot start for the first time.
    ' The MSI is configured to not start the application if this mutex exists.
    ' The Safe version of mutex creation is below.
    Private Shared Sub CreateInstallerMutex()
        Try
            ' Explicitly declare an unsecured mutex to pass to the API call.
            ' VB uses a secure Mutex, which we do not want in this instance.
            Const NoSecurity As Long = 0
            NativeMethods.CreateMutex(NoSecurity, 0, "QuareTorInteractiveAppMutex")
        Catch ex As System.Exception
            ' Probably because we already created it
        End Try
    End Sub

    Private _ice_client As Client = Nothing
    Private _ice_thread As Thread = Nothing

    ' Runs before the main form is made: the data folder must be writable, the saved timers are
    ' loaded and the client is made with its own background thread (started with the form).
    Private Sub Program_Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        While Not Common.CheckUserAccess()
            Using dialog As New PermissionsDialog()
                If dialog.ShowDialog() <> DialogResult.OK Then
                    e.Cancel = True
                    Exit Sub
                End If
            End Using
        End While

        TimeTable.LoadAll()

        _ice_client = New Client()
        _ice_thread = New Thread(AddressOf _ice_client.Run)
        _ice_thread.IsBackground = True
    End Sub

    Private Sub Handle_NetworkAvailabilityChanged(sender As Object, e As Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
        If _ice_client IsNot Nothing Then
            _ice_client.NetworkChanged(e.IsNetworkAvailable)
        End If
    End Sub

    Private Sub Handle_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        Dim log As Logging.Logger = Common.Log
        If log IsNot Nothing Then
            log.Warn("Application shutdown")
            log.Close()
        End If
        SyncLock Me
            If _ice_client IsNot Nothing Then
                _ice_client.Shutdown()
                _ice_client.WakeUp()
                _ice_thread.Join(SPLASH_CLOSE_TIME)
                If _ice_thread.IsAlive Then
                    _ice_thread.Abort()
                    _ice_thread = Nothing
                End If
                _ice_client = Nothing
            End If
        End SyncLock
    End Sub

    ' This event is fired when the current instance of the App is running, and another instance is
    ' started by double clicking on the program again. This just gets routed to the main form as a ShowMe
    ' command.
    Private Sub Handle_StartupNextInstance(ByVal sender As Object, ByVal e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        e.BringToForeground = True
        NativeMethods.PostMessage(NativeMethods.HWND_BROADCAST, NativeMethods.WM_SHOWME, IntPtr.Zero, IntPtr.Zero)
    End Sub

    Private Sub Handle_UnhandledException(ByVal sender As Object, ByVal e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Dim log As Logging.Logger = Common.Log
        If log IsNot Nothing Then
            log.Warn("Unhandled application exception {0}", e.Exception.ToString())
        End If
        e.ExitApplication = False
    End Sub

    Protected Overrides Sub OnCreateSplashScreen()
        If UserSettings.ShowSplash Then
            Me.SplashScreen = New SplashScreen()
        End If
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Dim form As New MainForm
        Me.MainForm = form
        If UserSettings.StartInSystray AndAlso UserSettings.Authorised Then
            Me.MainForm.WindowState = FormWindowState.Minimized
            Me.MainForm.ShowInTaskbar = False
        Else
            Me.MainForm.WindowState = FormWindowState.Normal
            Me.MainForm.ShowInTaskbar = True
        End If
        If _ice_client IsNot Nothing Then
            form.IceClient = _ice_client
            ' Its loop starts once the form listens to it, after the start-in-tray check above has
            ' read who was authorised (the loop's first login clears that).
            _ice_thread.Start()
        End If
    End Sub

    Private Shared Sub SendShutdownMessage()
        NativeMethods.PostMessage(NativeMethods.HWND_BROADCAST, NativeMethods.WM_SHUTDOWN, IntPtr.Zero, IntPtr.Zero)
    End Sub

    <STAThread()> _
    Public Shared Sub Main(ByVal args As String())

        If args.Contains("/shutdown") Then
            SendShutdownMessage()
            Exit Sub
        End If

        If args.Contains("/uninstall") Then
            SendShutdownMessage()
            Exit Sub
        End If

        CreateInstallerMutex()

        UserSettings.LoadAll()
        UserSettings.SaveAll()

        Dim app As New Program
        app.EnableVisualStyles = True
        app.IsSingleInstance = True
        app.SaveMySettingsOnExit = True
        app.MinimumSplashScreenDisplayTime = SPLASH_CLOSE_TIME
        app.Run(args)
    End Sub

End Class
