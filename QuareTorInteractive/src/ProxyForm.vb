Public Class ProxyForm
    ''' <summary>
    ''' Each field updates UserSettings and the stored setting together, so both stay in step.
    ''' </summary>
    Private Sub MyAcceptButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyAcceptButton.Click
        'Save the inputs into usersettings
        UserSettings.ProxyUser = ProxyUserField.Text
        SaveSetting("http_proxy_user", UserSettings.ProxyUser)

        UserSettings.ProxyPass = ProxyPassField.Text
        ' An empty password is stored as an empty string, any other is stored encrypted;
        ' UserSettings itself keeps the plain text.
        SaveSetting("http_proxy_pass", CStr(IIf(String.IsNullOrEmpty(UserSettings.ProxyPass), "", Crypt.Encrypt(UserSettings.ProxyPass))))

        UserSettings.ProxyDomain = ProxyDomainField.Text
        SaveSetting("http_proxy_domain", UserSettings.ProxyDomain)

        'No need to return anything to the caller because the caller reads usersettings only
        Me.Close()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub MyCancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyCancelButton.Click
        Me.Close()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
