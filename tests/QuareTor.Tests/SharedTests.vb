Public Class SharedTests

    <Fact>
    Public Sub CryptTurnsTextIntoCipherAndBack()
        Dim cipher As String = Crypt.Encrypt("s3cret pass")
        Assert.NotEqual("s3cret pass", cipher)
        Assert.Equal("s3cret pass", Crypt.Decrypt(cipher))
        Assert.Equal("", Common.Decrypt("not base64!"))
    End Sub

    <Fact>
    Public Sub UserSettingsKeepValuesThroughTheStore()
        UserSettings.Username = "viewer1"
        UserSettings.Password = "pa55"
        UserSettings.ProxyHost = "127.0.0.1"
        UserSettings.SaveAll()
        Assert.NotEqual("pa55", CStr(Common.LoadSetting("password")))

        UserSettings.Username = "other"
        UserSettings.Password = ""
        UserSettings.ProxyHost = ""
        UserSettings.LoadAll()
        Assert.Equal("viewer1", UserSettings.Username)
        Assert.Equal("pa55", UserSettings.Password)
        Assert.Equal("127.0.0.1", UserSettings.ProxyHost)
    End Sub

    <Fact>
    Public Sub GuideUrlAsksForChangesSinceTheLastSync()
        Dim saved As Date = TimeTable.GetLastSyncTime
        TimeTable.SetLastSyncTime(New DateTime(2026, 12, 16, 9, 5, 7, DateTimeKind.Local))
        Try
            Assert.Contains("&last_mod=20261216090507", Common.GetEpgUrl())
        Finally
            TimeTable.SetLastSyncTime(saved)
        End Try
    End Sub

End Class
