Imports System.Text

''' <summary>
''' The start: the trial check that comes before everything, the saved settings and profiles, and
''' the manager window that lists them.
''' </summary>
Public Class StartAndStorageTests
    ''' <summary>
    ''' ResetState deletes Software\BrineLor, so each test's first trial check counts as the first
    ''' start.
    ''' </summary>
    Public Sub New()
        ResetState()
    End Sub

    <Fact>
    Public Sub FirstStartPassesAndRecordsTheTrialOnce()
        ' With no recorded start, the check passes and records today, which leaves 30 days.
        Assert.True(TrialExpiry.CheckOnStartup())
        Assert.False(TrialExpiry.IsExpired)
        Assert.Equal(30, TrialExpiry.DaysRemaining)
        ' A later start keeps the first start's date.
        SetTrialStart(Date.Now.AddDays(-10))
        ' Moving the recorded start back 10 days gives 30 - 10 = 20, so the check reads the stored
        ' date rather than recording a new one.
        Assert.True(TrialExpiry.CheckOnStartup())
        Assert.Equal(20, TrialExpiry.DaysRemaining)
    End Sub

    <Fact>
    Public Sub ExpiredTrialStopsTheStartWhateverKeyIsStored()
        ' Going 31 days back puts the start one day past the 30-day trial.
        SetTrialStart(Date.Now.AddDays(-31))
        Using key = Registry.CurrentUser.CreateSubKey("Software\BrineLor")
            ' The stored LicenseKey is two Base64 parts joined by a dot, and the expired trial is
            ' expected to stop the start all the same.
            key.SetValue("LicenseKey", Convert.ToBase64String(Encoding.UTF8.GetBytes("Anyone")) & "." & Convert.ToBase64String(New Byte(255) {}))
        End Using
        ' The variable starts as True, so the assert below shows that CheckOnStartup really
        ' returned False.
        Dim allowed = True
        Assert.Equal({"Trial ended"}, Answer(DialogResult.OK, Sub() allowed = TrialExpiry.CheckOnStartup()))
        Assert.False(allowed)
        Assert.True(TrialExpiry.IsExpired)
        ' After 31 days the remaining count is expected to be 0, not a negative number.
        Assert.Equal(0, TrialExpiry.DaysRemaining)
    End Sub

    <Fact>
    Public Sub SettingsAndProfilesSurviveSaveAndLoad()
        ' With the Win32 modifier flags Alt = 1, Control = 2 and Shift = 4, Modifiers 6 is
        ' Ctrl+Shift and 3 is Ctrl+Alt, which is what the ToString asserts below expect.
        Dim settings As New AppSettings With {
            .SkipSwitchConfirmation = True,
            .TrayDoubleClickSwitches = True,
            .TrayToggleProfileId = "abc",
            .AutoSwitchOnVirtualDesktop = True,
            .AutoSwitchMode = VirtualDesktopAutoSwitchMode.FullProfile,
            .ShowPickerOnTrayHover = True,
            .PickerHotkey = New HotkeyBinding With {.Modifiers = 6, .KeyCode = Keys.P}
        }
        settings.Hotkeys("abc") = New HotkeyBinding With {.Modifiers = 3, .KeyCode = Keys.F5}
        settings.Save()
        Dim loaded = AppSettings.Load()
        Assert.True(loaded.SkipSwitchConfirmation AndAlso loaded.TrayDoubleClickSwitches AndAlso loaded.ShowPickerOnTrayHover)
        Assert.Equal("abc", loaded.TrayToggleProfileId)
        Assert.Equal(VirtualDesktopAutoSwitchMode.FullProfile, loaded.AutoSwitchMode)
        Assert.Equal("Ctrl+Shift+P", loaded.PickerHotkey.ToString())
        Assert.Equal("Ctrl+Alt+F5", loaded.Hotkeys("abc").ToString())

        ' No profiles.json exists yet, so Load gives an empty manager, and CreateProfile makes
        ' Work the active profile.
        Dim manager = ProfileManager.Load()
        Dim work = manager.CreateProfile("Work")
        work.Notes = "Weekdays"
        work.WallpaperPosition = DesktopWallpaperApi.WallpaperPosition.Span
        work.WallpaperPaths("\\?\DISPLAY#A") = "/images/a.png"
        ' Work is the same object held in manager.Profiles, so Save writes the edits made on it.
        manager.Save()
        Dim reloaded = ProfileManager.Load()
        ' FindByName ignores case, so "work" finds "Work".
        Dim saved = reloaded.FindByName("work")
        Assert.Equal(saved.Id, reloaded.ActiveProfileId)
        Assert.Equal("Weekdays", saved.Notes)
        Assert.Equal(DesktopWallpaperApi.WallpaperPosition.Span, saved.WallpaperPosition)
        ' Monitor ids still match whatever their case.
        Assert.Equal("/images/a.png", saved.WallpaperPaths("\\?\display#a"))
    End Sub

    <Fact>
    Public Sub ManagerWindowListsTheSavedProfiles()
        Dim manager = ProfileManager.Load()
        manager.CreateProfile("Work")
        manager.CreateProfile("Home")
        ' Only Travel gets a LastUsed; Home keeps the default and should show "Never used", while
        ' Work is active.
        manager.CreateProfile("Travel").LastUsed = New Date(2026, 3, 4, 5, 6, 0)
        manager.Save()
        Using form = StartProgram()
            Dim rows = form.lstProfiles.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text & ": " & i.SubItems(1).Text)
            ' Rows are expected in creation order; the second column is "Active" for the active
            ' profile, otherwise the date in the culture's short "g" format.
            Assert.Equal({"Work: Active", "Home: Never used", "Travel: " & New Date(2026, 3, 4, 5, 6, 0).ToString("g")}, rows)
            ' The label should show 30 days, because StartProgram's check was this test's first
            ' start.
            Assert.Contains("30 day(s) left", form.lblTrial.Text)
        End Using
    End Sub
End Class
