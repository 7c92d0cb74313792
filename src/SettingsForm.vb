''' <summary>
''' Modal dialog that edits the shared AppSettings object against the profile list from
''' ProfileManager. The constructor builds every control, fills them from the settings, then themes
''' them. Checkbox and combo values are copied back into the settings only when OK is pressed, and
''' that is also the only place Save is called. Hotkey edits made through the grid, the picker
''' button or Clear are written into the settings object as soon as each capture dialog returns.
''' Combo indices map directly to profile list positions and to VirtualDesktopAutoSwitchMode values.
''' </summary>
Public Class SettingsForm

    Private ReadOnly _manager As ProfileManager
    Private ReadOnly _settings As AppSettings

    ''' <summary>
    ''' Order matters: LoadFromSettings needs the controls BuildUi creates, and ApplyTheme walks the
    ''' Controls collection, so it must run after every control has been added.
    ''' </summary>
    Public Sub New(manager As ProfileManager, settings As AppSettings)
        _manager = manager
        _settings = settings
        BuildUi()
        LoadFromSettings()
        ApplyTheme()
    End Sub

    Private Sub BuildUi()
        Text = "Settings"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ' The grid height and the OK/Cancel positions below are computed from this client size, so
        ' changing it moves them too.
        ClientSize = New Size(540, 660)
        Font = New Font("Segoe UI", 9.0F)

        ' --- General section ---
        Dim y As Integer = 16
        ' y is a running vertical cursor; each control is placed at the current y and then y is
        ' advanced by that row's height plus spacing.
        Dim hdrGeneral As New Label With {
            .Text = "General",
            .Font = New Font("Segoe UI Semibold", 10.0F),
            .AutoSize = True,
            .Location = New Point(16, y)
        }
        Controls.Add(hdrGeneral)
        y += 26

        chkRunAtStartup = New CheckBox With {
            .Text = "Start with Windows (minimized to tray)",
            .Location = New Point(20, y),
            .AutoSize = True
        }
        Controls.Add(chkRunAtStartup)
        y += 26

        chkSkipConfirm = New CheckBox With {
            .Text = "Don't ask for confirmation when switching profiles",
            .Location = New Point(20, y),
            .AutoSize = True
        }
        Controls.Add(chkSkipConfirm)
        y += 26

        chkTrayToggle = New CheckBox With {
            .Text = "Double-click tray icon switches to:",
            .Location = New Point(20, y),
            .AutoSize = True
        }
        Controls.Add(chkTrayToggle)
        ' Placed 3 pixels above the checkbox row so the taller combo box lines up with the
        ' checkbox text.
        cboTrayTarget = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(260, y - 3),
            .Width = 240
        }
        Controls.Add(cboTrayTarget)
        ' Keeps the target combo usable only while the tray toggle is on; LoadFromSettings sets
        ' the same state explicitly because this event fires only when the value actually changes.
        AddHandler chkTrayToggle.CheckedChanged, Sub() cboTrayTarget.Enabled = chkTrayToggle.Checked
        y += 36

        chkAutoSwitchVD = New CheckBox With {
            .Text = "Auto-switch profile when Microsoft Virtual Desktop name matches",
            .Location = New Point(20, y),
            .AutoSize = True
        }
        Controls.Add(chkAutoSwitchVD)
        y += 26
        Dim lblAutoSwitchMode As New Label With {
            .Text = "When switching:",
            .Location = New Point(40, y + 3),
            .AutoSize = True
        }
        Controls.Add(lblAutoSwitchMode)
        cboAutoSwitchMode = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(160, y),
            .Width = 220
        }
        ' Item order must match VirtualDesktopAutoSwitchMode, because the index is cast to and
        ' from that enum in LoadFromSettings and OnOk: index 0 is wallpapers only and index 1 is
        ' the full profile.
        cboAutoSwitchMode.Items.Add("Apply wallpapers only")
        cboAutoSwitchMode.Items.Add("Apply full profile")
        Controls.Add(cboAutoSwitchMode)
        y += 30

        lblVDHint = New Label With {
            .ForeColor = SystemColors.GrayText,
            .Location = New Point(40, y),
            .Size = New Size(480, 70),
            .AutoSize = False
        }
        Controls.Add(lblVDHint)
        y += 76

        ' Toggling auto-switch enables the mode label and combo together and rewrites the hint so
        ' it describes the new state.
        AddHandler chkAutoSwitchVD.CheckedChanged,
            Sub()
                lblAutoSwitchMode.Enabled = chkAutoSwitchVD.Checked
                cboAutoSwitchMode.Enabled = chkAutoSwitchVD.Checked
                UpdateAutoSwitchHint()
            End Sub
        AddHandler cboAutoSwitchMode.SelectedIndexChanged, Sub() UpdateAutoSwitchHint()

        ' --- Profile picker section ---
        Dim hdrPicker As New Label With {
            .Text = "Profile picker",
            .Font = New Font("Segoe UI Semibold", 10.0F),
            .AutoSize = True,
            .Location = New Point(16, y)
        }
        Controls.Add(hdrPicker)
        y += 22

        chkPickerOnHover = New CheckBox With {
            .Text = "Show profile picker when hovering the tray icon",
            .Location = New Point(20, y),
            .AutoSize = True
        }
        Controls.Add(chkPickerOnHover)
        y += 26

        lblPickerHotkey = New Label With {
            .Text = "Picker hotkey:",
            .Location = New Point(40, y + 6),
            .AutoSize = True
        }
        Controls.Add(lblPickerHotkey)
        btnPickerHotkey = New FlatButton With {
            .Location = New Point(160, y),
            .Size = New Size(180, 28),
            .Text = "(none)"
        }
        AddHandler btnPickerHotkey.Click, AddressOf OnPickerHotkeyClicked
        Controls.Add(btnPickerHotkey)
        btnPickerHotkeyClear = New FlatButton With {
            .Location = New Point(348, y),
            .Size = New Size(60, 28),
            .Text = "Clear"
        }
        ' Clearing replaces the binding in the settings object at once rather than waiting for OK.
        AddHandler btnPickerHotkeyClear.Click,
            Sub()
                _settings.PickerHotkey = New HotkeyBinding()
                UpdatePickerHotkeyButton()
            End Sub
        Controls.Add(btnPickerHotkeyClear)
        y += 38

        ' --- Hotkeys section ---
        Dim hdrHotkeys As New Label With {
            .Text = "Global hotkeys",
            .Font = New Font("Segoe UI Semibold", 10.0F),
            .AutoSize = True,
            .Location = New Point(16, y)
        }
        Controls.Add(hdrHotkeys)
        y += 22

        Dim hint As New Label With {
            .Text = "Click a cell to set or change a hotkey. Press Delete to clear.",
            .ForeColor = SystemColors.GrayText,
            .AutoSize = True,
            .Location = New Point(20, y)
        }
        Controls.Add(hint)
        y += 20

        ' The grid fills the space left above the buttons. With the layout above, y reaches 390,
        ' so the height is 660 - 390 - 56 = 214. The grid then ends at 604, just above the buttons
        ' at 616. It never shrinks below 100 pixels.
        Dim gridHeight As Integer = ClientSize.Height - y - 56
        If gridHeight < 100 Then gridHeight = 100
        grdHotkeys = New DataGridView With {
            .Location = New Point(20, y),
            .Size = New Size(500, gridHeight),
            .RowHeadersVisible = False,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing,
            .ColumnHeadersHeight = 28
        }
        ' Both columns are read-only; hotkeys are changed only through the click and Delete
        ' handlers, not by in-cell editing.
        grdHotkeys.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = "Profile",
            .ReadOnly = True,
            .Width = 230
        })
        grdHotkeys.Columns.Add(New DataGridViewTextBoxColumn With {
            .HeaderText = "Hotkey",
            .ReadOnly = True,
            .Width = 250
        })
        AddHandler grdHotkeys.CellClick, AddressOf OnHotkeyCellClick
        AddHandler grdHotkeys.KeyDown, AddressOf OnHotkeyGridKeyDown
        Controls.Add(grdHotkeys)

        ' --- Buttons ---
        btnOk = New FlatButton With {
            .Text = "OK",
            .IsPrimary = True,
            .Size = New Size(90, 32),
            .Location = New Point(ClientSize.Width - 200, ClientSize.Height - 44)
        }
        ' Buttons are anchored to the bottom-right. OK spans x 340 to 430 and Cancel spans x 436
        ' to 526, both at y 616.
        AddHandler btnOk.Click, AddressOf OnOk
        Controls.Add(btnOk)
        btnCancel = New FlatButton With {
            .Text = "Cancel",
            .Size = New Size(90, 32),
            .Location = New Point(ClientSize.Width - 104, ClientSize.Height - 44)
        }
        AddHandler btnCancel.Click, Sub() Close()
        Controls.Add(btnCancel)

        ' Enter triggers OK (save and close) and Escape triggers Cancel.
        AcceptButton = btnOk
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Copies the current settings into the controls and rebuilds the tray-target list and the
    ''' hotkey grid from ProfileManager.Profiles, in list order.
    ''' </summary>
    Private Sub LoadFromSettings()
        chkRunAtStartup.Checked = _settings.RunAtStartup
        chkSkipConfirm.Checked = _settings.SkipSwitchConfirmation
        chkTrayToggle.Checked = _settings.TrayDoubleClickSwitches
        chkAutoSwitchVD.Checked = _settings.AutoSwitchOnVirtualDesktop
        ' Assumes the stored enum value is 0 or 1 so it is a valid item index. Setting it raises
        ' SelectedIndexChanged, which refreshes the hint.
        cboAutoSwitchMode.SelectedIndex = CInt(_settings.AutoSwitchMode)
        ' Set explicitly because the CheckedChanged handler does not run when the checkbox is
        ' already in the loaded state.
        cboAutoSwitchMode.Enabled = chkAutoSwitchVD.Checked
        UpdateAutoSwitchHint()
        chkPickerOnHover.Checked = _settings.ShowPickerOnTrayHover
        UpdatePickerHotkeyButton()

        cboTrayTarget.Items.Clear()
        Dim selectedIdx As Integer = -1
        ' Combo item i is profile i, which OnOk relies on to turn the selection back into an Id.
        ' If several profiles share the stored Id, the last one wins. For example, if the Id
        ' matches profile B in the list A, B, C, selectedIdx becomes 1.
        For i As Integer = 0 To _manager.Profiles.Count - 1
            cboTrayTarget.Items.Add(_manager.Profiles(i).Name)
            If _manager.Profiles(i).Id = _settings.TrayToggleProfileId Then selectedIdx = i
        Next
        ' With no matching profile the combo stays unselected, and OnOk then stores an empty
        ' target Id.
        If selectedIdx >= 0 Then cboTrayTarget.SelectedIndex = selectedIdx
        cboTrayTarget.Enabled = chkTrayToggle.Checked

        grdHotkeys.Rows.Clear()
        For Each profile In _manager.Profiles
            Dim rowIdx As Integer = grdHotkeys.Rows.Add(profile.Name, "")
            ' The Profile object is kept on the row so the click and Delete handlers can find its
            ' Id without relying on the row's position or text.
            grdHotkeys.Rows(rowIdx).Tag = profile
            If _settings.Hotkeys.ContainsKey(profile.Id) Then
                grdHotkeys.Rows(rowIdx).Cells(1).Value = _settings.Hotkeys(profile.Id).ToString()
            Else
                grdHotkeys.Rows(rowIdx).Cells(1).Value = "(none)"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the capture dialog for a profile's Hotkey cell and writes the result straight into the
    ''' settings' Hotkeys dictionary and the cell text.
    ''' </summary>
    Private Sub OnHotkeyCellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Ignores header clicks (RowIndex -1) and clicks on the Profile column.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return
        Dim row = grdHotkeys.Rows(e.RowIndex)
        Dim profile = TryCast(row.Tag, Profile)
        If profile Is Nothing Then Return

        Using dlg As New HotkeyCaptureForm
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' A dialog confirmed with no key is treated as a request to clear; removing a key
                ' that is absent is guarded so nothing changes.
                If dlg.KeyCode = Keys.None Then
                    ' No key captured: treat as clear
                    If _settings.Hotkeys.ContainsKey(profile.Id) Then _settings.Hotkeys.Remove(profile.Id)
                    row.Cells(1).Value = "(none)"
                Else
                    ' The indexer adds a new entry or overwrites an existing one for this profile
                    ' Id.
                    _settings.Hotkeys(profile.Id) = New HotkeyBinding With {.Modifiers = dlg.Modifiers, .KeyCode = dlg.KeyCode}
                    row.Cells(1).Value = _settings.Hotkeys(profile.Id).ToString()
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Delete clears the hotkey of the selected row. When that profile has no binding, the key
    ''' press changes nothing.
    ''' </summary>
    Private Sub OnHotkeyGridKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Delete AndAlso grdHotkeys.CurrentRow IsNot Nothing Then
            Dim profile = TryCast(grdHotkeys.CurrentRow.Tag, Profile)
            If profile IsNot Nothing AndAlso _settings.Hotkeys.ContainsKey(profile.Id) Then
                _settings.Hotkeys.Remove(profile.Id)
                grdHotkeys.CurrentRow.Cells(1).Value = "(none)"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Captures the picker hotkey the same way as profile hotkeys. An OK with no key stores an
    ''' empty binding, and a cancelled dialog leaves the current binding untouched.
    ''' </summary>
    Private Sub OnPickerHotkeyClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New HotkeyCaptureForm
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            If dlg.KeyCode = Keys.None Then
                _settings.PickerHotkey = New HotkeyBinding()
            Else
                _settings.PickerHotkey = New HotkeyBinding With {.Modifiers = dlg.Modifiers, .KeyCode = dlg.KeyCode}
            End If
            UpdatePickerHotkeyButton()
        End Using
    End Sub

    Private Sub UpdatePickerHotkeyButton()
        ' Shows "(none)" both when the binding is Nothing and when its key is Keys.None, so an
        ' empty binding and a missing one look the same.
        If _settings.PickerHotkey Is Nothing OrElse _settings.PickerHotkey.KeyCode = Keys.None Then
            btnPickerHotkey.Text = "(none)"
        Else
            btnPickerHotkey.Text = _settings.PickerHotkey.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Copies the control states into the settings, persists them with Save, and then passes the
    ''' startup choice to AppIntegration.
    ''' </summary>
    Private Sub OnOk(ByVal sender As Object, ByVal e As EventArgs)
        _settings.RunAtStartup = chkRunAtStartup.Checked
        _settings.SkipSwitchConfirmation = chkSkipConfirm.Checked
        _settings.TrayDoubleClickSwitches = chkTrayToggle.Checked
        _settings.AutoSwitchOnVirtualDesktop = chkAutoSwitchVD.Checked
        ' Without a selection the existing mode is kept rather than cast from -1.
        If cboAutoSwitchMode.SelectedIndex >= 0 Then
            _settings.AutoSwitchMode = CType(cboAutoSwitchMode.SelectedIndex, VirtualDesktopAutoSwitchMode)
        End If
        _settings.ShowPickerOnTrayHover = chkPickerOnHover.Checked
        ' The target Id is cleared when the toggle is off, so an unchecked box also forgets the
        ' chosen profile.
        If chkTrayToggle.Checked AndAlso cboTrayTarget.SelectedIndex >= 0 Then
            _settings.TrayToggleProfileId = _manager.Profiles(cboTrayTarget.SelectedIndex).Id
        Else
            _settings.TrayToggleProfileId = ""
        End If
        _settings.Save()
        AppIntegration.SetRunAtStartup(_settings.RunAtStartup)
        ' Setting DialogResult before Close lets the caller tell OK apart from Cancel, whose plain
        ' Close leaves a modal dialog's result as Cancel.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Chooses the hint text from the checkbox and mode combo; it is called from both of their
    ''' change handlers and from LoadFromSettings.
    ''' </summary>
    Private Sub UpdateAutoSwitchHint()
        If Not chkAutoSwitchVD.Checked Then
            lblVDHint.Text = "Auto-switch is off. Profile switches happen only via the manager, hotkeys, or tray menu."
            Return
        End If
        ' Only index 1 selects the full-profile text. Index 0 and an unselected combo (-1) both
        ' fall to the wallpapers-only description.
        Select Case cboAutoSwitchMode.SelectedIndex
            Case 1  ' Apply full profile
                lblVDHint.Text = "Rename your virtual desktops (Task View → right-click → Rename) to match profile names. " &
                    "On match, the full profile is applied: files, icons, wallpapers, with Windows Explorer briefly restarting each time. " &
                    "Recommended only if you rarely change virtual desktops."
            Case Else
                lblVDHint.Text = "Rename your virtual desktops (Task View → right-click → Rename) to match profile names. " &
                    "Only wallpapers are auto-applied on a virtual desktop change. Icons and files require a manual switch from the manager or hotkey."
        End Select
    End Sub

    ''' <summary>
    ''' Colors the form from Theme.Current; the combos and grid are styled separately because the
    ''' loop below covers only labels and checkboxes.
    ''' </summary>
    Private Sub ApplyTheme()
        Dim t = Theme.Current
        BackColor = t.Background
        ForeColor = t.TextPrimary
        ' Covers every top-level Label and CheckBox, including the section headers and hint
        ' labels. Their gray foreground from BuildUi is overwritten with the primary text color.
        For Each lbl As Control In Controls
            If TypeOf lbl Is Label OrElse TypeOf lbl Is CheckBox Then
                lbl.BackColor = t.Background
                lbl.ForeColor = t.TextPrimary
            End If
        Next
        cboTrayTarget.BackColor = t.Surface : cboTrayTarget.ForeColor = t.TextPrimary
        cboAutoSwitchMode.BackColor = t.Surface : cboAutoSwitchMode.ForeColor = t.TextPrimary
        grdHotkeys.BackgroundColor = t.Surface
        grdHotkeys.DefaultCellStyle.BackColor = t.Surface
        grdHotkeys.DefaultCellStyle.ForeColor = t.TextPrimary
        grdHotkeys.DefaultCellStyle.SelectionBackColor = t.SelectionBackground
        grdHotkeys.DefaultCellStyle.SelectionForeColor = t.SelectionText
        grdHotkeys.ColumnHeadersDefaultCellStyle.BackColor = t.SurfaceAlt
        grdHotkeys.ColumnHeadersDefaultCellStyle.ForeColor = t.TextSecondary
        ' Header colors set above take effect only once visual styles for headers are turned off.
        grdHotkeys.EnableHeadersVisualStyles = False
        grdHotkeys.GridColor = t.Border
    End Sub
End Class
