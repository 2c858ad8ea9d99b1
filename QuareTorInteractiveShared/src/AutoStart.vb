Imports QuareTor.Logging
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' Automatically enables/disables starting the application when the machine boots
''' </summary>
Public Module AutoStart

    ''' <summary>
    ''' Relative path, resolved under HKEY_CURRENT_USER or under HKEY_USERS\&lt;SID&gt; by the
    ''' overloads below.
    ''' </summary>
    Private Const AUTORUNKEY As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    ''' <summary>
    ''' Sets or clears the window auto startup key according to the 
    ''' current user running this app
    ''' </summary>
    Public Sub SetWindowsAutoStart(ByVal appName As String, ByVal appPath As String, ByVal enabled As Boolean)

        If enabled Then
            EnableWindowsAutoStart(appName, appPath)
        Else
            DisableWindowsAutoStart(appName, appPath)
        End If

    End Sub

    ''' <summary>
    ''' Sets or clears the window auto startup key according to the user identified
    ''' </summary>
    Public Sub SetWindowsAutoStart(ByVal sid As SecurityIdentifier, ByVal appName As String, ByVal appPath As String, ByVal enabled As Boolean)

        If enabled Then
            EnableWindowsAutoStart(sid, appName, appPath)
        Else
            DisableWindowsAutoStart(sid, appName, appPath)
        End If

    End Sub

    ''' <summary>
    ''' Sets the window auto startup key according to the 
    ''' current user running this app
    ''' </summary>
    Public Sub EnableWindowsAutoStart(ByVal name As String, ByVal path As String)

        Try
            Dim runKey As RegistryKey
            '' CreateSubKey() fails to return the key, if its already exist.
            '' however, DeleteSubKeyTree() causes to throw an exception
            '' this logic works fine for all scenarios (register and unregister under different users)

            runKey =
                My.Computer.Registry.CurrentUser.OpenSubKey(AUTORUNKEY, True)
            ' OpenSubKey returns Nothing when the key is absent, so only then is it created and
            ' existing values under it are kept.
            If runKey Is Nothing Then
                runKey =
                    My.Computer.Registry.CurrentUser.CreateSubKey(AUTORUNKEY, RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            ' CreateSubKey can also return Nothing; that case is logged as an error rather than
            ' thrown.
            If runKey Is Nothing Then
                Common.Log.Error("failed to create auto-startup key: {0}", AUTORUNKEY)
            Else
                ' Writing overwrites any earlier value with the same name, so enabling twice
                ' leaves one entry holding the latest path.
                runKey.SetValue(name, path, RegistryValueKind.String)
                runKey.Close()
                Common.Log.Info(" Application auto-start is enabled")
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so callers get no signal that the entry was not
            ' written.
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the window auto startup key according to the user identified
    ''' </summary>
    Public Sub EnableWindowsAutoStart(ByVal sid As SecurityIdentifier, ByVal name As String, ByVal path As String)

        Try
            Dim runKey As RegistryKey
            '' CreateSubKey() fails to return the key, if its already exist.
            '' however, DeleteSubKeyTree() causes to throw an exception
            '' this logic works fine for all scenarios (register and unregister under different users)

            runKey =
                My.Computer.Registry.Users.OpenSubKey(sid.Value & "\" & AUTORUNKEY, True)
            If runKey Is Nothing Then
                runKey =
                    My.Computer.Registry.Users.CreateSubKey(sid.Value & "\" & AUTORUNKEY, RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            If runKey Is Nothing Then
                Common.Log.Error("failed to create auto-startup key: {0}", AUTORUNKEY)
            Else
                runKey.SetValue(name, path, RegistryValueKind.String)
                runKey.Close()
                Common.Log.Info(" Application auto-start is enabled")
            End If
        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the window auto startup key according to the 
    ''' current user running this app
    ''' </summary>
    Public Sub DisableWindowsAutoStart(ByVal name As String, ByVal path As String)
        Try
            Dim runKey As RegistryKey
            runKey = My.Computer.Registry.CurrentUser.OpenSubKey(AUTORUNKEY, True)
            ' No Run key means no entry to remove; this returns without logging.
            If runKey Is Nothing Then Return
            If runKey.GetValue(name) IsNot Nothing Then
                ' With throwOnMissingValue set to False, a value removed between the check and
                ' this call does not raise.
                runKey.DeleteValue(name, False)
            End If
            runKey.Close()
            Common.Log.Info("Application auto-start is disabled")
        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the window auto startup key according to the user identified
    ''' </summary>
    Public Sub DisableWindowsAutoStart(ByVal sid As SecurityIdentifier, ByVal name As String, ByVal path As String)
        Try
            Dim runKey As RegistryKey
            runKey = My.Computer.Registry.Users.OpenSubKey(sid.Value & "\" & AUTORUNKEY, True)
            ' Same early return as above, for the given user's hive.
            If runKey Is Nothing Then Return
            If runKey.GetValue(name) IsNot Nothing Then
                runKey.DeleteValue(name, False)
            End If
            runKey.Close()
            Common.Log.Info("Application auto-start is disabled")
        Catch ex As Exception
            Common.Log.Exception(ex, Logger.LogLevels.Error)
        End Try
    End Sub

End Module
