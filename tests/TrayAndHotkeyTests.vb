Imports System.Collections.ObjectModel

''' <summary>
''' The ways into a switch besides the manager: the tray menu and its double-click, a global
''' hotkey, the picker and a forwarded command line.
''' </summary>
Public Class TrayAndHotkeyTests
    Private ReadOnly _manager As ProfileManager

    Public Sub New()
        ResetState()
        ' Each test gets its own instance, so each starts with Work active and holding work.txt,
        ' and Home stored in its folder.
        _manager = MakeWorkAndHome()
    End Sub

    <Fact>
    Public Sub TrayMenuItemAndDoubleClickSwitch()
        ' Skipping the confirmation lets switches run without a message box; the double-click is
        ' set to toggle to Work.
        SaveSettings(Sub(s)
                         s.SkipSwitchConfirmation = True
                         s.TrayDoubleClickSwitches = True
                         s.TrayToggleProfileId = _manager.FindByName("Work").Id
                     End Sub)
        Using form = StartProgram()
            form.trayMenu.Show(Point.Empty)
            Dim items = form.trayMenu.Items.OfType(Of ToolStripMenuItem)().ToList()
            ' OfType keeps only menu items; the profiles are expected first, in list order, then
            ' the three fixed entries.
            Assert.Equal({"Work", "Home", "Open manager", "Settings...", "Exit"}, items.Select(Function(i) i.Text))
            ' Work is active, so its item should be checked.
            Assert.True(items(0).Checked)
            items(1).PerformClick()
            form.trayMenu.Close()
            Assert.Equal("Home", ActiveName())

            ' Home is active now, so the double-click handler, called directly, should switch to
            ' the toggle profile, Work.
            form.OnTrayDoubleClick(form.trayIcon, EventArgs.Empty)
            Assert.Equal("Work", ActiveName())
        End Using
    End Sub

    <Fact>
    Public Sub HotkeyFromSettingsSwitchesWhenPressed()
        SaveSettings(Sub(s)
                         s.SkipSwitchConfirmation = True
                         s.Hotkeys(_manager.FindByName("Home").Id) = New HotkeyBinding With {
                             .Modifiers = HotkeyManager.MOD_CONTROL Or HotkeyManager.MOD_SHIFT, .KeyCode = Keys.K}
                     End Sub)
        Using form = StartProgram()
            ' Delete in the grid drops Home's hotkey; Cancel must take that back, so the next OK
            ' keeps the hotkey as saved.
            InSettings(form, Sub(dlg)
                                 Dim grid = dlg.Controls.OfType(Of DataGridView)().Single()
                                 ' Rows follow the profile order, so row 1 is expected to be
                                 ' Home's.
                                 grid.CurrentCell = grid.Rows(1).Cells(0)
                                 grid.Focus()
                                 ' xdotool sends a real Delete key press to the focused grid;
                                 ' WaitForExit makes sure the key has been sent before pumping
                                 ' starts.
                                 Process.Start("xdotool", "key Delete").WaitForExit()
                                 ' Pumping lets the grid handle the key; its second column should
                                 ' then read "(none)".
                                 Assert.True(PumpUntil(Function() CStr(grid.Rows(1).Cells(1).Value) = "(none)"))
                                 ClickButton(dlg, "Cancel")
                             End Sub)
            ' If Cancel had kept the deletion, this OK would save no hotkey for Home and the key
            ' press below would switch nothing.
            InSettings(form, Sub(dlg) ClickButton(dlg, "OK"))
            Process.Start("xdotool", "key ctrl+shift+k").WaitForExit()
            ' The form only sees the hotkey while the message loop runs, so the test pumps until
            ' Home is active or 20 seconds pass.
            Assert.True(PumpUntil(Function() ActiveName() = "Home"))
        End Using
    End Sub

    ''' <summary>
    ''' Opens Settings from the manager and hands the dialog to use once it shows.
    ''' </summary>
    Private Shared Sub InSettings(form As MainForm, use As Action(Of SettingsForm))
        ' The timer starts before the click because the click is expected to block while the
        ' dialog is open; its ticks still run inside that dialog's message loop.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    Dim dlg = Application.OpenForms.OfType(Of SettingsForm)().FirstOrDefault(Function(f) f.Visible)
                    If dlg Is Nothing Then Return
                    ' Stopping first matters because use pumps messages, and a later tick could
                    ' otherwise call use a second time.
                    timer.Stop()
                    use(dlg)
                End Sub
            timer.Start()
            form.btnSettings.PerformClick()
        End Using
    End Sub

    Private Shared Sub ClickButton(dlg As Form, text As String)
        ' Single throws unless exactly one button has that text.
        dlg.Controls.OfType(Of FlatButton)().Single(Function(b) b.Text = text).PerformClick()
    End Sub

    <Fact>
    Public Sub PickerChoosesAProfileWithTheKeyboard()
        SaveSettings(Sub(s) s.SkipSwitchConfirmation = True)
        Using form = StartProgram()
            ' The picker opens on the active Work; Right moves to Home and Enter switches.
            Using keys = Process.Start("sh", "-c ""sleep 1.5; xdotool key Right Return""")
                form.ShowPicker()
            End Using
            Assert.Equal("Home", ActiveName())
        End Using
    End Sub

    <Fact>
    Public Sub ForwardedSwitchCommandIsHandled()
        SaveSettings(Sub(s) s.SkipSwitchConfirmation = True)
        Using form = StartProgram()
            ' An unknown profile name and a lone --tray are both expected to return False and
            ' switch nothing.
            Assert.False(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--switch", "Nowhere"})))
            Assert.False(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--tray"})))
            Assert.Equal("Work", ActiveName())
            ' The name is matched regardless of case, so "home" switches to Home.
            Assert.True(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--switch", "home"})))
            Assert.Equal("Home", ActiveName())
        End Using
    End Sub
End Class
