''' <summary>
''' The manager window's editor: profiles made, edited and deleted, and a wallpaper per monitor.
''' </summary>
Public Class ManagerTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so ResetState runs before every test here and each
    ''' one starts with no profiles, no desktop files and no saved layout.
    ''' </summary>
    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub ProfilesAreMadeEditedAndDeleted()
        Using form = StartProgram()
            ' The first click made a profile while none was active, so CreateProfile made it
            ' active; this second click must also leave the first profile's edits saved, because
            ' the checks below read them back from profiles.json.
            form.btnNew.PerformClick()
            form.txtName.Text = "Work"
            form.txtNotes.Text = "Weekdays"
            form.cboPosition.SelectedItem = DesktopWallpaperApi.WallpaperPosition.Center
            form.btnNew.PerformClick()

            Dim saved = ProfileManager.Load()
            Dim work = saved.FindByName("Work")
            Assert.Equal("Weekdays", work.Notes)
            Assert.Equal(DesktopWallpaperApi.WallpaperPosition.Center, work.WallpaperPosition)
            ' The first profile takes over the desktop; the next one starts with a folder of its own.
            Assert.Equal(work.Id, saved.ActiveProfileId)
            ' CreateProfile sets LastUsed only on the profile that becomes active, so only Work is
            ' expected to have it.
            Assert.NotEqual(Nothing, work.LastUsed)
            ' Profiles keeps the order of creation, so index 1 is the profile made by the second
            ' click.
            Dim second = saved.Profiles(1)
            Assert.True(Directory.Exists(second.FolderPath))

            ' Deleting asks first.
            Assert.Equal({"Delete profile"}, Answer(DialogResult.No, Sub() form.btnDelete.PerformClick()))
            Assert.Equal(2, ProfileManager.Load().Profiles.Count)
            ' Yes deletes the second profile, and DeleteProfile removes its folder with everything
            ' in it.
            Answer(DialogResult.Yes, Sub() form.btnDelete.PerformClick())
            Assert.False(Directory.Exists(second.FolderPath))

            ' Deleting the active profile leaves none active.
            form.lstProfiles.Items(0).Selected = True
            ' DeleteProfile clears ActiveProfileId here but leaves the desktop's files where they
            ' are.
            Answer(DialogResult.Yes, Sub() form.btnDelete.PerformClick())
            saved = ProfileManager.Load()
            Assert.Empty(saved.Profiles)
            Assert.Equal("", saved.ActiveProfileId)
            ' With no profile left, the editor is expected to be disabled.
            Assert.False(form.txtName.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub RowWallpaperReachesTheProfileAndItsFile()
        Dim image = MakeImage("captured", Color.Green)
        Using form = StartProgram()
            form.btnNew.PerformClick()
            Dim row = form.pnlMonitors.Controls.OfType(Of MonitorWallpaperRow)().
                First(Function(r) r.MonitorId = DesktopWallpaperApi.GetMonitorDevicePaths().Last())
            ' The last monitor's wallpaper is set directly through the shell, so Capture has an
            ' image to read back for that row.
            DesktopWallpaperApi.SetWallpaper(row.MonitorId, image)

            ClickRowButton(row, "Capture")
            ' Capture is expected to store the image under the row's own monitor id and save the
            ' list at once.
            Assert.Equal(image, ProfileManager.Load().Profiles(0).WallpaperPaths(row.MonitorId))
            ClickRowButton(row, "Clear")
            ' Clear is expected to remove the monitor's entry rather than store an empty path.
            Assert.Empty(ProfileManager.Load().Profiles(0).WallpaperPaths)
        End Using
    End Sub

    Private Shared Sub ClickRowButton(row As MonitorWallpaperRow, text As String)
        ' First throws if no button has that text, so a renamed button fails the test at this
        ' point.
        row.Controls.OfType(Of FlatButton)().First(Function(b) b.Text = text).PerformClick()
    End Sub
End Class
