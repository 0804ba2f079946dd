''' <summary>
''' Checks two dialogs and the parsing of a cached track line without running the program: the login
''' dialog's OK button follows both text fields, the about box shows the assembly version and its
''' two links, and GetTrackInformation splits a pipe-separated line into track fields.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub CredentialsDialogEnablesOkOnlyWhileBothFieldsAreFilled()
        ' OK is enabled only while both fields hold text, so clearing either one disables it
        ' again.
        Using form As New FrmUserCredentials()
            form.TxtUsername.Text = "tester"
            Assert.False(form.BtnOK.Enabled)
            form.TxtPassword.Text = "pw"
            Assert.True(form.BtnOK.Enabled)
            form.TxtUsername.Text = ""
            Assert.False(form.BtnOK.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndLinksHomepageAndMail()
        Using form As New FrmAbout()
            form.Show()
            Assert.Equal("Version: " & GetType(FrmAbout).Assembly.GetName().Version.ToString(), form.LblVersion.Text)
            Assert.Equal("https://www.quanorex.de", form.LlblHomepage.Links(0).LinkData)
            Assert.Equal("mailto:quanorex@gmx.de", form.LlblMail.Links(0).LinkData)
        End Using
    End Sub

    <Fact>
    Public Sub TrackLinesReadBackWithTheirFieldsInOrder()
        ' The fields run tag, duration in milliseconds, title, artist, album, track number and
        ' start time: 180000 gives 180 seconds, and 3/12 gives track number 3.
        Dim cached = Scrobbling.GetTrackInformation("yxQFz|180000|Title|Artist|Album|3/12|" & New DateTime(2026, 12, 1, 20, 15, 0).ToString())
        Assert.Equal({"Title", "Artist", "Album"}, {cached.TrackName, cached.ArtistName, cached.AlbumName})
        Assert.Equal(TimeSpan.FromSeconds(180), cached.Duration)
        Assert.Equal(3, cached.TrackNumber)
        Assert.Equal(New DateTime(2026, 12, 1, 20, 15, 0), cached.WhenStartedPlaying.Value)
        ' A plug-in message has no start time: the track starts now.
        Dim played = Scrobbling.GetTrackInformation("yxQFz|180000|Title|Artist|Album|7")
        Assert.Equal(7, played.TrackNumber)
        ' Without a start field the start time is the time of parsing, so it must lie within the
        ' last minute.
        Assert.InRange(played.WhenStartedPlaying.Value, DateTime.Now.AddMinutes(-1), DateTime.Now)
    End Sub
End Class
