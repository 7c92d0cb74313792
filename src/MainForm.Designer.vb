Partial Class MainForm
    Inherits Form

    Friend lstProfiles As ListView
    Friend btnNew As FlatButton
    Friend btnDelete As FlatButton
    Friend btnSwitch As FlatButton
    Friend btnSettings As FlatButton
    Friend btnTheme As FlatButton
    Friend txtName As TextBox
    Friend txtNotes As TextBox
    Friend cboPosition As ComboBox
    Friend pnlMonitors As Panel
    Friend lblTrial As Label
    Friend trayIcon As NotifyIcon
    Friend trayMenu As ContextMenuStrip

    ''' <summary>
    ''' The tray icon, hotkeys and watcher live as long as the window, hidden or not.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler Theme.ThemeChanged, AddressOf OnThemeChanged
            trayIcon.Dispose()
            _watcher.Dispose()
            _preview.Dispose()
            Try
                _hotkeys.Dispose()
            Catch ex As InvalidCastException
                ' Mono's X11 driver throws when it destroys a NativeWindow that is no Control; the
                ' hotkeys were unregistered before that.
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
