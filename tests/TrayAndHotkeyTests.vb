Imports System.Collections.ObjectModel

''' <summary>
''' The ways into a switch besides the manager: the tray menu and its double-click, a global
''' hotkey, the picker and a forwarded command line.
''' </summary>
Public Class TrayAndHotkeyTests
    Private ReadOnly _manager As ProfileManager

    Public Sub New()
        ResetState()
        _manager = MakeWorkAndHome()
    End Sub

    <Fact>
    Public Sub TrayMenuItemAndDoubleClickSwitch()
        SaveSettings(Sub(s)
                         s.SkipSwitchConfirmation = True
                         s.TrayDoubleClickSwitches = True
                         s.TrayToggleProfileId = _manager.FindByName("Work").Id
                     End Sub)
        Using form = StartProgram()
            form.trayMenu.Show(Point.Empty)
            Dim items = form.trayMenu.Items.OfType(Of ToolStripMenuItem)().ToList()
            Assert.Equal({"Work", "Home", "Open manager", "Settings...", "Exit"}, items.Select(Function(i) i.Text))
            Assert.True(items(0).Checked)
            items(1).PerformClick()
            form.trayMenu.Close()
            Assert.Equal("Home", ActiveName())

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
            Process.Start("xdotool", "key ctrl+shift+k").WaitForExit()
            Assert.True(PumpUntil(Function() ActiveName() = "Home"))
        End Using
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
            Assert.False(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--switch", "Nowhere"})))
            Assert.False(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--tray"})))
            Assert.Equal("Work", ActiveName())
            Assert.True(form.HandleForwardedCommandLine(New ReadOnlyCollection(Of String)({"--switch", "home"})))
            Assert.Equal("Home", ActiveName())
        End Using
    End Sub
End Class
