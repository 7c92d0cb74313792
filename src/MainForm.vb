Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The manager window, and the tray icon that stays while it is hidden. It lists the profiles,
''' edits the selected one (name, notes, wallpaper position and a wallpaper per monitor) and
''' switches between them. The tray menu, the picker, global hotkeys, a forwarded command line and
''' virtual-desktop changes all switch through SwitchToProfile.
''' </summary>
Public Class MainForm

    ''' <summary>
    ''' The id under which the picker hotkey is registered; profile ids are never empty.
    ''' </summary>
    Private Const PickerHotkeyId As String = ""

    Private ReadOnly _manager As ProfileManager
    Private _settings As AppSettings
    Private ReadOnly _hotkeys As HotkeyManager
    Private ReadOnly _watcher As VirtualDesktopWatcher
    Private ReadOnly _preview As New ProfilePreviewForm()
    Private ReadOnly _rows As New List(Of MonitorWallpaperRow)

    ''' <summary>
    ''' True while the editor is filled from a profile, so that its change events don't write back.
    ''' </summary>
    Private _loadingEditor As Boolean
    Private _pickerOpen As Boolean
    Private _exiting As Boolean
    ''' <summary>
    ''' Set when the Run entry started the program.
    ''' </summary>
    Private ReadOnly _startHidden As Boolean

    Public Sub New()
        Theme.LoadPersisted()
        _manager = ProfileManager.Load()
        _settings = AppSettings.Load()
        _startHidden = Environment.GetCommandLineArgs().Contains(AppIntegration.StartInTrayArgument)
        BuildUi()
        BuildTray()

        _hotkeys = New HotkeyManager()
        AddHandler _hotkeys.HotkeyPressed, AddressOf OnHotkeyPressed
        RegisterHotkeys()
        _watcher = New VirtualDesktopWatcher()
        AddHandler _watcher.DesktopChanged, AddressOf OnDesktopChanged
        If _settings.AutoSwitchOnVirtualDesktop Then _watcher.Start()

        AddHandler Theme.ThemeChanged, AddressOf OnThemeChanged
        ApplyTheme()
        RefreshProfileList()
    End Sub

    Private Sub BuildUi()
        Text = "BrineLor"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        MaximizeBox = False
        ClientSize = New Size(820, 580)
        Font = New Font("Segoe UI", 9.0F)

        Dim hdrProfiles As New Label With {
            .Text = "Profiles",
            .Font = New Font("Segoe UI Semibold", 10.0F),
            .AutoSize = True,
            .Location = New Point(16, 16)
        }
        Controls.Add(hdrProfiles)

        btnSettings = New FlatButton With {
            .Text = "Settings...",
            .Size = New Size(100, 28),
            .Location = New Point(ClientSize.Width - 116, 10)
        }
        AddHandler btnSettings.Click, Sub() ShowSettings()
        Controls.Add(btnSettings)
        ' The button names the theme it switches to.
        btnTheme = New FlatButton With {
            .Size = New Size(100, 28),
            .Location = New Point(ClientSize.Width - 224, 10)
        }
        AddHandler btnTheme.Click, AddressOf OnThemeClicked
        Controls.Add(btnTheme)

        ' --- Profile list ---
        lstProfiles = New ListView With {
            .View = View.Details,
            .FullRowSelect = True,
            .MultiSelect = False,
            .HideSelection = False,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable,
            .BorderStyle = BorderStyle.FixedSingle,
            .Location = New Point(16, 48),
            .Size = New Size(284, 460)
        }
        lstProfiles.Columns.Add("Profile", 130)
        lstProfiles.Columns.Add("Status", 148)
        AddHandler lstProfiles.SelectedIndexChanged, Sub() LoadEditor()
        Controls.Add(lstProfiles)

        btnNew = New FlatButton With {.Text = "New", .Size = New Size(88, 32), .Location = New Point(16, 516)}
        AddHandler btnNew.Click, AddressOf OnNewClicked
        Controls.Add(btnNew)
        btnDelete = New FlatButton With {.Text = "Delete", .Size = New Size(88, 32), .Location = New Point(110, 516)}
        AddHandler btnDelete.Click, AddressOf OnDeleteClicked
        Controls.Add(btnDelete)
        btnSwitch = New FlatButton With {.Text = "Switch", .IsPrimary = True, .Size = New Size(96, 32), .Location = New Point(204, 516)}
        AddHandler btnSwitch.Click, Sub() SwitchToProfile(SelectedProfile, True)
        Controls.Add(btnSwitch)

        ' --- Editor ---
        Dim x As Integer = 320
        Dim w As Integer = ClientSize.Width - x - 16
        Controls.Add(New Label With {.Text = "Name", .AutoSize = True, .Location = New Point(x, 48)})
        txtName = New TextBox With {.Location = New Point(x, 68), .Width = w, .BorderStyle = BorderStyle.FixedSingle}
        AddHandler txtName.TextChanged, AddressOf OnEditorChanged
        Controls.Add(txtName)

        Controls.Add(New Label With {.Text = "Notes", .AutoSize = True, .Location = New Point(x, 100)})
        txtNotes = New TextBox With {
            .Location = New Point(x, 120),
            .Size = New Size(w, 60),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .BorderStyle = BorderStyle.FixedSingle
        }
        AddHandler txtNotes.TextChanged, AddressOf OnEditorChanged
        Controls.Add(txtNotes)

        Controls.Add(New Label With {.Text = "Wallpaper position", .AutoSize = True, .Location = New Point(x, 195)})
        cboPosition = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(x + 140, 192),
            .Width = 160
        }
        For Each position In [Enum].GetValues(GetType(DesktopWallpaperApi.WallpaperPosition))
            cboPosition.Items.Add(position)
        Next
        AddHandler cboPosition.SelectedIndexChanged, AddressOf OnEditorChanged
        Controls.Add(cboPosition)

        Controls.Add(New Label With {
            .Text = "Wallpaper per monitor",
            .Font = New Font("Segoe UI Semibold", 10.0F),
            .AutoSize = True,
            .Location = New Point(x, 228)
        })
        pnlMonitors = New Panel With {.Location = New Point(x, 252), .Size = New Size(w, 256), .AutoScroll = True}
        Controls.Add(pnlMonitors)
        ' One row per monitor, display 1 at the top. Docked rows stack upwards in the order they
        ' are added, so each new row is sent to the bottom.
        Dim displayIndex As Integer = 1
        For Each monitorId In DesktopWallpaperApi.GetMonitorDevicePaths()
            Dim row As New MonitorWallpaperRow(monitorId, displayIndex, DesktopWallpaperApi.GetMonitorRECT(monitorId))
            AddHandler row.WallpaperChanged, AddressOf OnRowWallpaperChanged
            pnlMonitors.Controls.Add(row)
            row.BringToFront()
            _rows.Add(row)
            displayIndex += 1
        Next

        lblTrial = New Label With {.AutoSize = True, .Location = New Point(16, 556)}
        Controls.Add(lblTrial)
    End Sub

    Private Sub BuildTray()
        trayMenu = New ContextMenuStrip With {.Renderer = New ThemedToolStripRenderer()}
        AddHandler trayMenu.Opening, AddressOf OnTrayMenuOpening
        AddHandler trayMenu.Closed, Sub() _preview.Hide()
        ' Mono places the strip by the size it has before Opening fills it; filled now, the first
        ' opening is placed like the later ones.
        OnTrayMenuOpening(trayMenu, New CancelEventArgs())
        trayIcon = New NotifyIcon With {.Icon = Icon, .Text = "BrineLor", .ContextMenuStrip = trayMenu, .Visible = True}
        AddHandler trayIcon.DoubleClick, AddressOf OnTrayDoubleClick
        AddHandler trayIcon.MouseMove, AddressOf OnTrayMouseMove
    End Sub

    Private ReadOnly Property SelectedProfile As Profile
        Get
            If lstProfiles.SelectedItems.Count = 0 Then Return Nothing
            Return TryCast(lstProfiles.SelectedItems(0).Tag, Profile)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the list, keeping the selection, and the trial line.
    ''' </summary>
    Private Sub RefreshProfileList(Optional selectId As String = Nothing)
        If selectId Is Nothing Then selectId = SelectedProfile?.Id
        lstProfiles.BeginUpdate()
        lstProfiles.Items.Clear()
        For Each p In _manager.Profiles
            Dim status = If(p.Id = _manager.ActiveProfileId, "Active",
                            If(p.LastUsed = Nothing, "Never used", p.LastUsed.ToString("g")))
            Dim item = lstProfiles.Items.Add(p.Name)
            item.SubItems.Add(status)
            item.Tag = p
            If p.Id = selectId Then item.Selected = True
        Next
        lstProfiles.EndUpdate()
        LoadEditor()

        lblTrial.Visible = Not Licensing.IsLicensed()
        lblTrial.Text = $"Trial version: {TrialExpiry.DaysRemaining} day(s) left, ends {TrialExpiry.ExpiryDate.ToString("D")}"
    End Sub

    Private Sub LoadEditor()
        Dim p = SelectedProfile
        Dim hasProfile = p IsNot Nothing
        _loadingEditor = True
        txtName.Text = If(p?.Name, "")
        txtNotes.Text = If(p?.Notes, "")
        cboPosition.SelectedItem = If(hasProfile, CObj(p.WallpaperPosition), Nothing)
        For Each row In _rows
            Dim wallpaper As String = Nothing
            If hasProfile Then p.WallpaperPaths.TryGetValue(row.MonitorId, wallpaper)
            row.WallpaperPath = wallpaper
            row.SetEnabledState(hasProfile)
        Next
        txtName.Enabled = hasProfile
        txtNotes.Enabled = hasProfile
        cboPosition.Enabled = hasProfile
        btnDelete.Enabled = hasProfile
        btnSwitch.Enabled = hasProfile AndAlso p.Id <> _manager.ActiveProfileId
        _loadingEditor = False
    End Sub

    Private Sub OnEditorChanged(sender As Object, e As EventArgs)
        Dim p = SelectedProfile
        If _loadingEditor OrElse p Is Nothing Then Return
        p.Name = txtName.Text
        p.Notes = txtNotes.Text
        If cboPosition.SelectedItem IsNot Nothing Then
            p.WallpaperPosition = CType(cboPosition.SelectedItem, DesktopWallpaperApi.WallpaperPosition)
        End If
        lstProfiles.SelectedItems(0).Text = p.Name
        _manager.Save()
    End Sub

    ''' <summary>
    ''' A cleared row removes the monitor's entry rather than storing an empty path.
    ''' </summary>
    Private Sub OnRowWallpaperChanged(sender As Object, e As EventArgs)
        Dim p = SelectedProfile
        If p Is Nothing Then Return
        Dim row = DirectCast(sender, MonitorWallpaperRow)
        If String.IsNullOrEmpty(row.WallpaperPath) Then
            p.WallpaperPaths.Remove(row.MonitorId)
        Else
            p.WallpaperPaths(row.MonitorId) = row.WallpaperPath
        End If
        _manager.Save()
    End Sub

    Private Sub OnNewClicked(sender As Object, e As EventArgs)
        Dim p = _manager.CreateProfile($"Profile {_manager.Profiles.Count + 1}")
        RefreshProfileList(p.Id)
        txtName.Focus()
        txtName.SelectAll()
    End Sub

    Private Sub OnDeleteClicked(sender As Object, e As EventArgs)
        Dim p = SelectedProfile
        If p Is Nothing Then Return
        If MessageBox.Show(Me, $"Delete the profile ""{p.Name}""? The files kept in its folder are deleted with it.",
                           "Delete profile", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        _manager.DeleteProfile(p)
        RefreshProfileList()
    End Sub

    Private Sub OnThemeClicked(sender As Object, e As EventArgs)
        Theme.Current = If(Theme.Current.IsDark, Theme.BuildLight(), Theme.BuildDark())
        Theme.SavePersisted()
    End Sub

    Private Sub OnThemeChanged(sender As Object, e As EventArgs)
        ApplyTheme()
    End Sub

    Private Sub ApplyTheme()
        Dim t = Theme.Current
        BackColor = t.Background
        ForeColor = t.TextPrimary
        For Each c As Control In Controls
            If TypeOf c Is Label Then
                c.BackColor = t.Background
                c.ForeColor = t.TextPrimary
            ElseIf TypeOf c Is TextBox OrElse TypeOf c Is ComboBox OrElse TypeOf c Is ListView Then
                c.BackColor = t.Surface
                c.ForeColor = t.TextPrimary
            End If
        Next
        lblTrial.ForeColor = t.TextSecondary
        pnlMonitors.BackColor = t.Background
        For Each row In _rows
            row.ApplyTheme()
        Next
        btnTheme.Text = If(t.IsDark, "Light theme", "Dark theme")
        Invalidate(True)
    End Sub

    ''' <summary>
    ''' The one way into a full switch. It is refused once the trial has ended, and asks first
    ''' (askFirst) unless the user switched the question off.
    ''' </summary>
    Friend Function SwitchToProfile(target As Profile, askFirst As Boolean) As Boolean
        If target Is Nothing OrElse target.Id = _manager.ActiveProfileId Then Return False
        If TrialRefused() Then Return False
        If askFirst AndAlso Not _settings.SkipSwitchConfirmation AndAlso
           MessageBox.Show($"Switch to the profile ""{target.Name}""?" & Environment.NewLine &
                           "The desktop's files move into the current profile, and Windows Explorer restarts.",
                           "Switch profile", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return False
        End If
        UseWaitCursor = True
        Try
            _manager.SwitchTo(target, Me)
        Finally
            UseWaitCursor = False
        End Try
        RefreshProfileList()
        Return True
    End Function

    ''' <summary>
    ''' The trial can end while the program stays open; switching stops then.
    ''' </summary>
    Private Function TrialRefused() As Boolean
        If Not TrialExpiry.IsExpired Then Return False
        Licensing.ShowTrialEnded()
        Return True
    End Function

    ''' <summary>
    ''' A second start hands its command line here. "--switch name" switches to that profile and
    ''' returns True; anything else returns False, and the running window comes forward.
    ''' </summary>
    Public Function HandleForwardedCommandLine(commandLine As ReadOnlyCollection(Of String)) As Boolean
        If commandLine.Count < 2 OrElse commandLine(0) <> "--switch" Then Return False
        Dim target = _manager.FindByName(String.Join(" ", commandLine.Skip(1)))
        If target Is Nothing Then Return False
        SwitchToProfile(target, True)
        Return True
    End Function

    ' ── Tray ──────────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Built on every opening, so it shows the profiles and the active one as they are now.
    ''' </summary>
    Private Sub OnTrayMenuOpening(sender As Object, e As CancelEventArgs)
        trayMenu.Items.Clear()
        For Each p In _manager.Profiles
            Dim item As New ToolStripMenuItem(p.Name) With {.Checked = p.Id = _manager.ActiveProfileId, .Tag = p}
            AddHandler item.Click, Sub() SwitchToProfile(p, True)
            AddHandler item.MouseEnter, AddressOf OnTrayProfileItemEnter
            AddHandler item.MouseLeave, Sub() _preview.Hide()
            trayMenu.Items.Add(item)
        Next
        If _manager.Profiles.Count > 0 Then trayMenu.Items.Add(New ToolStripSeparator())
        trayMenu.Items.Add("Open manager", Nothing, Sub() ShowManager())
        trayMenu.Items.Add("Settings...", Nothing, Sub() ShowSettings())
        trayMenu.Items.Add("Exit", Nothing, Sub() ExitApplication())
        ' A strip that was empty when it began to open arrives here cancelled.
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' The preview sits beside the menu, level with the item, on the side where it fits.
    ''' </summary>
    Private Sub OnTrayProfileItemEnter(sender As Object, e As EventArgs)
        Dim item = DirectCast(sender, ToolStripMenuItem)
        _preview.LoadProfile(DirectCast(item.Tag, Profile))
        Dim menuBounds = trayMenu.Bounds
        Dim area = Screen.FromRectangle(menuBounds).WorkingArea
        Dim x = If(menuBounds.Left - _preview.Width >= area.Left, menuBounds.Left - _preview.Width, menuBounds.Right)
        Dim y = Math.Max(area.Top, Math.Min(menuBounds.Top + item.Bounds.Top, area.Bottom - _preview.Height))
        _preview.Location = New Point(x, y)
        _preview.Show()
    End Sub

    Friend Sub OnTrayDoubleClick(sender As Object, e As EventArgs)
        Dim target = _manager.FindById(_settings.TrayToggleProfileId)
        If _settings.TrayDoubleClickSwitches AndAlso target IsNot Nothing Then
            SwitchToProfile(target, True)
        Else
            ShowManager()
        End If
    End Sub

    Private Sub OnTrayMouseMove(sender As Object, e As MouseEventArgs)
        If _settings.ShowPickerOnTrayHover Then ShowPicker()
    End Sub

    ''' <summary>
    ''' One picker at a time; its choice is switched to.
    ''' </summary>
    Friend Sub ShowPicker()
        If _pickerOpen Then Return
        _pickerOpen = True
        Try
            Using picker As New ProfilePickerForm(_manager)
                If picker.ShowDialog() = DialogResult.OK Then SwitchToProfile(picker.SelectedProfile, True)
            End Using
        Finally
            _pickerOpen = False
        End Try
    End Sub

    Private Sub ShowManager()
        Show()
        WindowState = FormWindowState.Normal
        Activate()
    End Sub

    ''' <summary>
    ''' What Settings' OK changed takes effect at once: hotkeys are registered again and the
    ''' virtual-desktop watcher follows its switch.
    ''' </summary>
    Private Sub ShowSettings()
        Using dlg As New SettingsForm(_manager, _settings)
            ' Centred on the manager when it shows; from the tray it has no owner.
            ' It writes captured hotkeys into the settings it is given, so after a Cancel the
            ' running settings go back to what was saved.
            If dlg.ShowDialog(If(Visible, Me, Nothing)) <> DialogResult.OK Then
                _settings = AppSettings.Load()
                Return
            End If
        End Using
        RegisterHotkeys()
        If _settings.AutoSwitchOnVirtualDesktop Then _watcher.Start() Else _watcher.Stop()
    End Sub

    Private Sub ExitApplication()
        _exiting = True
        Close()
    End Sub

    ' ── Hotkeys and virtual desktops ─────────────────────────────────────────

    Private Sub RegisterHotkeys()
        _hotkeys.UnregisterAll()
        For Each binding In _settings.Hotkeys
            _hotkeys.Register(binding.Key, binding.Value.Modifiers, binding.Value.KeyCode)
        Next
        If _settings.PickerHotkey IsNot Nothing Then
            _hotkeys.Register(PickerHotkeyId, _settings.PickerHotkey.Modifiers, _settings.PickerHotkey.KeyCode)
        End If
    End Sub

    Private Sub OnHotkeyPressed(profileId As String)
        If profileId = PickerHotkeyId Then
            ShowPicker()
        Else
            SwitchToProfile(_manager.FindById(profileId), True)
        End If
    End Sub

    ''' <summary>
    ''' The profile named like the new desktop, ignoring case, is applied as AutoSwitchMode says,
    ''' without the question. No such profile: nothing happens. Its wallpapers alone are applied
    ''' even when it is the active one, since the desktop left may have shown another's; a full
    ''' switch to the active one does nothing.
    ''' </summary>
    Private Sub OnDesktopChanged(desktopId As Guid, desktopName As String)
        Dim p = _manager.FindByName(desktopName)
        If p Is Nothing Then Return
        If _settings.AutoSwitchMode = VirtualDesktopAutoSwitchMode.FullProfile Then
            SwitchToProfile(p, False)
        ElseIf Not TrialRefused() Then
            _manager.ApplyWallpapers(p)
        End If
    End Sub

    ' ── Window ───────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Started from the Run entry, the window goes to the tray as soon as it first shows. It is
    ''' shown once rather than never: under Mono a message loop whose main form never showed runs
    ''' no timers, and the virtual-desktop watcher polls on one.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _startHidden Then Hide()
    End Sub

    ''' <summary>
    ''' Closing the window hides it to the tray; only Exit ends the program.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not _exiting AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
