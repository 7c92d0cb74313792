''' <summary>
''' Switching: the full profile with its files, layout and wallpapers, wallpapers only, the remote
''' session, and the trial's end.
''' </summary>
Public Class SwitchingTests
    Public Sub New()
        ResetState()
    End Sub

    ''' <summary>
    ''' The text is stored as a Binary value, and SaveLayout keeps each value's kind, so a layout
    ''' that is saved and restored can be read back as the same string.
    ''' </summary>
    Private Shared Sub SetLayout(layout As String)
        Using key = Registry.CurrentUser.CreateSubKey(LayoutKeyPath)
            key.SetValue("IconLayouts", Text.Encoding.ASCII.GetBytes(layout), RegistryValueKind.Binary)
        End Using
    End Sub

    Private Shared Function GetLayout() As String
        Using key = Registry.CurrentUser.OpenSubKey(LayoutKeyPath)
            Return Text.Encoding.ASCII.GetString(CType(key.GetValue("IconLayouts"), Byte()))
        End Using
    End Function

    <Fact>
    Public Sub FullSwitchMovesFilesLayoutAndWallpapersAndBack()
        ' Work is active and holds work.txt on the desktop; Home's home.txt is in Home's folder.
        Dim manager = MakeWorkAndHome()
        Dim workImage = manager.FindByName("Work").GetRepresentativeWallpaper()
        Dim homeImage = manager.FindByName("Home").GetRepresentativeWallpaper()
        ' This is the layout while Work is active; switching away should save it into Work's
        ' layout.dat.
        SetLayout("work layout")
        Using form = StartProgram()
            ' Items follow the order of Profiles, so Work is first and Home second.
            Dim work = DirectCast(form.lstProfiles.Items(0).Tag, Profile)
            Dim home = DirectCast(form.lstProfiles.Items(1).Tag, Profile)
            form.lstProfiles.Items(1).Selected = True
            ' The question comes first, and No leaves everything as it was.
            Assert.Equal({"Switch profile"}, Answer(DialogResult.No, Sub() form.btnSwitch.PerformClick()))
            Assert.Equal({"work.txt"}, DesktopEntries())

            ' Yes runs SwitchTo: it captures a preview, saves the layout, moves work.txt into
            ' Work's folder, then moves home.txt onto the desktop.
            Answer(DialogResult.Yes, Sub() form.btnSwitch.PerformClick())
            Assert.Equal("Home", ActiveName())
            Assert.Equal({"home.txt"}, DesktopEntries())
            Assert.True(File.Exists(Path.Combine(work.FolderPath, "work.txt")))
            Assert.True(File.Exists(Path.Combine(work.FolderPath, "layout.dat")))
            Assert.True(work.HasScreenshot)
            ' GetStoredFileCount leaves out layout.dat, preview.jpg and wallpapers, so only
            ' work.txt counts, giving 1.
            Assert.Equal(1, work.GetStoredFileCount())
            ' Wallpapers() is Distinct over all monitors, so every monitor showing Home's image
            ' gives one element.
            Assert.Equal({homeImage}, Wallpapers())
            Assert.NotEqual(Date.MinValue, ProfileManager.Load().FindByName("Home").LastUsed)

            ' Home's layout is changed here; switching back saves it into Home's layout.dat and
            ' restores "work layout" from Work's file.
            SetLayout("home layout")
            ' This call runs with no Answer, so it is expected to show no message box.
            Assert.True(form.SwitchToProfile(work, False))
            Assert.Equal({"work.txt"}, DesktopEntries())
            Assert.True(File.Exists(Path.Combine(home.FolderPath, "home.txt")))
            ' RestoreLayout deleted the key's values before writing Work's saved ones, so the home
            ' layout is gone.
            Assert.Equal("work layout", GetLayout())
            Assert.Equal({workImage}, Wallpapers())
            ' Switching to the active profile does nothing.
            Assert.False(form.SwitchToProfile(work, False))
        End Using
    End Sub

    <Fact>
    Public Sub WallpapersOnlyLeaveFilesAndTheActiveProfile()
        Dim manager = MakeWorkAndHome()
        Dim home = manager.FindByName("Home")
        ' Only the wallpapers are applied here: no files move and there is no Explorer restart.
        manager.ApplyWallpapers(home)
        Assert.Equal({home.GetRepresentativeWallpaper()}, Wallpapers())
        Assert.Equal({"work.txt"}, DesktopEntries())
        Assert.Equal("Work", ActiveName())
    End Sub

    <Fact>
    Public Sub RemoteSessionSetsOneWallpaperOnEveryMonitor()
        Dim manager = MakeWorkAndHome()
        Dim home = manager.FindByName("Home")
        Dim monitors = DesktopWallpaperApi.GetMonitorDevicePaths()
        ' The last monitor gets a different image, so a per-monitor apply would leave two distinct
        ' wallpapers; the remote path should use the single representative image instead.
        home.WallpaperPaths(monitors.Last()) = MakeImage("second", Color.Orange)
        ' This is an RDP session name, which the test expects IsRemoteSession to report as remote.
        Environment.SetEnvironmentVariable("SESSIONNAME", "RDP-Tcp#0")
        Try
            manager.ApplyWallpapers(home)
            ' Each monitor's reading answers with the one desktop wallpaper.
            Assert.Equal(home.GetRepresentativeWallpaper(), DesktopWallpaperApi.GetWallpaper(monitors.Last()))
        Finally
            ' The variable is cleared in Finally because the tests run one at a time in one
            ' process, and later tests must see a local session.
            Environment.SetEnvironmentVariable("SESSIONNAME", Nothing)
        End Try
        Assert.Equal(home.GetRepresentativeWallpaper(), DesktopManager.GetCurrentWallpaper())
        ' With the session local again, every monitor still reports the one image.
        Assert.Equal({home.GetRepresentativeWallpaper()}, Wallpapers())
    End Sub

    <Fact>
    Public Sub SwitchIsRefusedOnceTheTrialHasEnded()
        MakeWorkAndHome()
        Using form = StartProgram()
            ' The trial expires after the window has started, so the start check passed and only
            ' the switch's own check can refuse.
            SetTrialStart(Date.Now.AddDays(-31))
            Dim switched = True
            Dim home = DirectCast(form.lstProfiles.Items(1).Tag, Profile)
            ' The switch is expected to show "Trial ended" and return False before any file moves.
            Assert.Equal({"Trial ended"}, Answer(DialogResult.OK, Sub() switched = form.SwitchToProfile(home, False)))
            Assert.False(switched)
            Assert.Equal("Work", ActiveName())
            Assert.Equal({"work.txt"}, DesktopEntries())
        End Using
    End Sub
End Class
