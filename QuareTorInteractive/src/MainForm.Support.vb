Imports System.Net.NetworkInformation

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements Logging.ILogViewer
#Region "Application shutdown support"

    Private Sub Terminate()
        Log.Info("Application shutdown requested..")
        _terminating = True
        Me.Close()
    End Sub

    Private Sub ShutdownAndRun(ByVal url As String)
        'Activate waiting app, terminate this one
        If Spawn(url) Then
            Terminate()
        End If
    End Sub

#End Region

#Region "Web Navigation"

    ' The web links and pictures start their address here too: it is logged, and a failure to start
    ' it is logged rather than thrown from the click (under Mono that leaves the mouse captured).
    Private Function Spawn(ByVal url As String) As Boolean
        Log.Debug("Executing {0}", url)
        Dim p As Process = Nothing

        Try
            p = New Process()

            p.StartInfo.FileName = url
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            p.StartInfo.UseShellExecute = True
            p.Start()
            p.Dispose()

            Return True
        Catch e As Exception
            Log.Error("failed to execute {0}", url)
            Log.Exception(e, Logging.Logger.LogLevels.Warning)
        End Try

        Return False
    End Function

#End Region


#Region "Support Section"

    Private Sub SendReportButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendReportButton.Click
        Dim description As String
        Dim username As String
        Dim email As String

        username = Me.SupportUsernameField.Text
        email = Me.SupportEmailField.Text
        description = Me.SupportDescriptionField.Text

        If String.IsNullOrEmpty(username) Then
            MessageBox.Show(MSG_SUPPORT_INVALID_USERNAME, "Support Request", MessageBoxButtons.OK)
            Exit Sub
        End If

        If String.IsNullOrEmpty(email) Then
            MessageBox.Show(MSG_SUPPORT_INVALID_EMAIL, "Support Request", MessageBoxButtons.OK)
            Exit Sub
        End If

        If String.IsNullOrEmpty(description) Then
            MessageBox.Show(MSG_SUPPORT_INVALID_DESCRIPTION, "Support Request", MessageBoxButtons.OK)
            Exit Sub
        End If

        SendReportButton.Enabled = False
        _ice_client.SubmitReport(username, email, description)

    End Sub

#End Region

#Region "Log Tab Support"

    Delegate Sub AppendLogViewerHandler(ByVal logTime As DateTime, ByVal level As Logging.Logger.LogLevels, ByVal text As String)

    ' Need to keep a parallel list around to be able to copy to clipboard.
    Private Structure LogEntry
        Dim LogTime As DateTime
        Dim LogLevel As Logging.Logger.LogLevels
        Dim LogText As String
    End Structure

#End Region

    Private Delegate Sub OnStatisticChangedHandler(ByVal key As String)
    Private Delegate Sub OnTimeTableChangedHandler(ByVal key As String)

End Class
