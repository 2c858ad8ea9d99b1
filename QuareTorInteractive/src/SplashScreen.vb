Public NotInheritable Class SplashScreen

    ' a delay on the exit to let the user read the screen
    Public Const SPLASH_CLOSE_TIME As Integer = 2000 'milliseconds

    ''' <summary>
    ''' Replaces the designer placeholder text; the version comes from the assembly info, so it
    ''' follows each build.
    ''' </summary>
    Private Sub SplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set up the version number
        Me.versionLabel.Text = String.Format("Version {0}", My.Application.Info.Version.ToString)

        Me.buildConfig.Text = "For Windows 7"
        Me.buildType.Text = ""

    End Sub

End Class
