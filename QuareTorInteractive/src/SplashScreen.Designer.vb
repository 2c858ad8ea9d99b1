<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SplashScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.versionLabel = New System.Windows.Forms.Label
        Me.buildConfig = New System.Windows.Forms.Label
        Me.buildType = New System.Windows.Forms.Label
        Me.CloseTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'versionLabel
        '
        Me.versionLabel.AutoSize = True
        Me.versionLabel.BackColor = System.Drawing.Color.Transparent
        Me.versionLabel.Font = New System.Drawing.Font("Trebuchet MS", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.versionLabel.ForeColor = System.Drawing.Color.White
        Me.versionLabel.Location = New System.Drawing.Point(241, 186)
        Me.versionLabel.Name = "versionLabel"
        Me.versionLabel.Size = New System.Drawing.Size(57, 18)
        Me.versionLabel.TabIndex = 0
        Me.versionLabel.Text = "Version"
        '
        'buildConfig
        '
        Me.buildConfig.AutoSize = True
        Me.buildConfig.BackColor = System.Drawing.Color.Transparent
        Me.buildConfig.Font = New System.Drawing.Font("Trebuchet MS", 6.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.buildConfig.ForeColor = System.Drawing.Color.White
        Me.buildConfig.Location = New System.Drawing.Point(241, 215)
        Me.buildConfig.Name = "buildConfig"
        Me.buildConfig.Size = New System.Drawing.Size(62, 15)
        Me.buildConfig.TabIndex = 1
        Me.buildConfig.Text = "BuildConfig"
        '
        'buildType
        '
        Me.buildType.AutoSize = True
        Me.buildType.BackColor = System.Drawing.Color.Transparent
        Me.buildType.Font = New System.Drawing.Font("Trebuchet MS", 6.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.buildType.ForeColor = System.Drawing.Color.White
        Me.buildType.Location = New System.Drawing.Point(241, 240)
        Me.buildType.Name = "buildType"
        Me.buildType.Size = New System.Drawing.Size(54, 15)
        Me.buildType.TabIndex = 2
        Me.buildType.Text = "BuildType"
        '
        'SplashScreen
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = My.Resources.Resources.SplashImage
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(469, 283)
        Me.ControlBox = False
        Me.Controls.Add(Me.buildType)
        Me.Controls.Add(Me.buildConfig)
        Me.Controls.Add(Me.versionLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SplashScreen"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents versionLabel As System.Windows.Forms.Label
    Friend WithEvents buildConfig As System.Windows.Forms.Label
    Friend WithEvents buildType As System.Windows.Forms.Label
    Friend WithEvents CloseTimer As System.Windows.Forms.Timer

End Class
