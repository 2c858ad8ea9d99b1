<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProxyForm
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
        Me.ProxyPassField = New System.Windows.Forms.TextBox
        Me.ProxyUserField = New System.Windows.Forms.TextBox
        Me.ProxyPassLabel = New System.Windows.Forms.Label
        Me.ProxyUserLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.ProxyDomainField = New System.Windows.Forms.TextBox
        Me.HorizontalLine = New System.Windows.Forms.Label
        Me.MyAcceptButton = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.MyCancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ProxyPassField
        '
        Me.ProxyPassField.Location = New System.Drawing.Point(98, 95)
        Me.ProxyPassField.Name = "ProxyPassField"
        Me.ProxyPassField.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.ProxyPassField.Size = New System.Drawing.Size(201, 22)
        Me.ProxyPassField.TabIndex = 11
        '
        'ProxyUserField
        '
        Me.ProxyUserField.Location = New System.Drawing.Point(98, 58)
        Me.ProxyUserField.Name = "ProxyUserField"
        Me.ProxyUserField.Size = New System.Drawing.Size(201, 22)
        Me.ProxyUserField.TabIndex = 10
        '
        'ProxyPassLabel
        '
        Me.ProxyPassLabel.Location = New System.Drawing.Point(14, 97)
        Me.ProxyPassLabel.Name = "ProxyPassLabel"
        Me.ProxyPassLabel.Size = New System.Drawing.Size(78, 18)
        Me.ProxyPassLabel.TabIndex = 13
        Me.ProxyPassLabel.Text = "Password:"
        Me.ProxyPassLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyUserLabel
        '
        Me.ProxyUserLabel.Location = New System.Drawing.Point(14, 60)
        Me.ProxyUserLabel.Name = "ProxyUserLabel"
        Me.ProxyUserLabel.Size = New System.Drawing.Size(78, 18)
        Me.ProxyUserLabel.TabIndex = 12
        Me.ProxyUserLabel.Text = "Username:"
        Me.ProxyUserLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(14, 136)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 18)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Domain:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ProxyDomainField
        '
        Me.ProxyDomainField.Location = New System.Drawing.Point(98, 134)
        Me.ProxyDomainField.Name = "ProxyDomainField"
        Me.ProxyDomainField.Size = New System.Drawing.Size(201, 22)
        Me.ProxyDomainField.TabIndex = 15
        '
        'HorizontalLine
        '
        Me.HorizontalLine.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.HorizontalLine.Location = New System.Drawing.Point(2, 181)
        Me.HorizontalLine.Name = "HorizontalLine"
        Me.HorizontalLine.Size = New System.Drawing.Size(430, 2)
        Me.HorizontalLine.TabIndex = 17
        '
        'MyAcceptButton
        '
        Me.MyAcceptButton.Location = New System.Drawing.Point(42, 186)
        Me.MyAcceptButton.Name = "MyAcceptButton"
        Me.MyAcceptButton.Size = New System.Drawing.Size(95, 28)
        Me.MyAcceptButton.TabIndex = 18
        Me.MyAcceptButton.Text = "&Accept"
        Me.MyAcceptButton.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(28, 18)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(279, 17)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Please enter your proxy server credentials."
        '
        'MyCancelButton
        '
        Me.MyCancelButton.Location = New System.Drawing.Point(204, 186)
        Me.MyCancelButton.Name = "MyCancelButton"
        Me.MyCancelButton.Size = New System.Drawing.Size(95, 28)
        Me.MyCancelButton.TabIndex = 20
        Me.MyCancelButton.Text = "&Cancel"
        Me.MyCancelButton.UseVisualStyleBackColor = True
        '
        'ProxyForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 218)
        Me.Controls.Add(Me.MyCancelButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.MyAcceptButton)
        Me.Controls.Add(Me.HorizontalLine)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProxyDomainField)
        Me.Controls.Add(Me.ProxyPassLabel)
        Me.Controls.Add(Me.ProxyUserLabel)
        Me.Controls.Add(Me.ProxyPassField)
        Me.Controls.Add(Me.ProxyUserField)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ProxyForm"
        Me.Text = "Proxy Authorisation Required"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProxyPassField As System.Windows.Forms.TextBox
    Friend WithEvents ProxyUserField As System.Windows.Forms.TextBox
    Friend WithEvents ProxyPassLabel As System.Windows.Forms.Label
    Friend WithEvents ProxyUserLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ProxyDomainField As System.Windows.Forms.TextBox
    Friend WithEvents HorizontalLine As System.Windows.Forms.Label
    Friend WithEvents MyAcceptButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents MyCancelButton As System.Windows.Forms.Button

End Class
