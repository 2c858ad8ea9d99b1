Imports System.Security.Principal
Imports System.Diagnostics
Imports System.Windows.Forms

Public Class PermissionsDialog
    ''' <summary>
    ''' Built once, the first time the class is used, with the folder path from GetAppPath("")
    ''' placed inside the text.
    ''' </summary>
    Public Shared ReadOnly MSG_DESCRIPTION As String = String.Concat(
        "QuareTor Interactive does not have permission to write to the ", GetAppPath(""),
        " folder. This may have been due to a security setting on this computer. " + vbCrLf + vbCrLf +
        "Click 'Change' to try fix the permissions issue, or" + vbCrLf + vbCrLf +
        "Click 'Exit' to exit the application")

    Public Sub New()
        ' Required by the Windows Form Designer
        InitializeComponent()
        TextBox1.Text = MSG_DESCRIPTION
        AddShieldToButton(Change_Button)
        Image.Image = SystemIcons.Warning.ToBitmap()
    End Sub

    Private Sub AddShieldToButton(ByVal btn As Button)
        ' The button must use the system flat style or the shield icon sent by the next message is
        ' not drawn.
        btn.FlatStyle = FlatStyle.System
        NativeMethods.PostMessage(btn.Handle, NativeMethods.BCM_SETSHIELD, IntPtr.Zero, New IntPtr(1))
    End Sub

    Private Sub Change_Button_Click(sender As Object, e As EventArgs) Handles Change_Button.Click
        Try
            ' Disabling the button stops a second click while the elevated command is running;
            ' Finally turns it back on.
            Change_Button.Enabled = False
            ResetFolderPermissions()
            ' OK is set even when the elevation prompt was declined, because
            ' ResetFolderPermissions swallows that exception.
            DialogResult = System.Windows.Forms.DialogResult.OK
            Close()
        Finally
            Change_Button.Enabled = True
        End Try
    End Sub

    Private Sub Exit_Button_Click(sender As Object, e As EventArgs) Handles Exit_Button.Click
        ' Show abort result
        DialogResult = System.Windows.Forms.DialogResult.Abort
        Close()
    End Sub

    Private Sub ResetFolderPermissions()
        Dim si As New ProcessStartInfo
        si.UseShellExecute = True
        si.ErrorDialog = True
        si.ErrorDialogParentHandle = Me.Handle
        si.WindowStyle = ProcessWindowStyle.Hidden
        si.CreateNoWindow = True
        si.WorkingDirectory = Environment.CurrentDirectory
        si.FileName = "cmd.exe"
        ' "runas" with shell execute asks for elevation through UAC.
        si.Verb = "runas"
        si.Arguments = String.Format("/c icacls ""{0}"" /T /reset", GetAppPath(""))
        ' Because of &&, the grant runs only if the reset succeeded; it gives the current user
        ' inherited Modify rights.
        si.Arguments += String.Format(" && icacls ""{0}"" /T /grant:r ""{1}"":(OI)(CI)(M)", GetAppPath(""), WindowsIdentity.GetCurrent().Name)

        Try
            ' The UI thread blocks here until cmd exits.
            Using p As Process = Process.Start(si)
                ' Must wait until program has returned from executing
                p.WaitForExit()
            End Using
        Catch ex As Exception
            ' assume user canceled
        End Try
    End Sub
End Class
