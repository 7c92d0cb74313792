''' <summary>
''' Asks for one hotkey: shows the combination as it is pressed and keeps the last key with its
''' modifiers. OK with no key pressed leaves KeyCode None, which callers read as "clear".
''' </summary>
Public Class HotkeyCaptureForm

    Public Property KeyCode As Keys = Keys.None

    ''' <summary>
    ''' In HotkeyBinding's bits: 1 Alt, 2 Ctrl, 4 Shift, 8 Win.
    ''' </summary>
    Public Property Modifiers As Integer

    Public Sub New()
        BuildUi()
        ApplyTheme()
    End Sub

    Private Sub BuildUi()
        Text = "Set hotkey"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(340, 150)
        Font = New Font("Segoe UI", 9.0F)

        lblPrompt = New Label With {
            .Text = "Press the key combination, then click OK.",
            .AutoSize = True,
            .Location = New Point(16, 16)
        }
        Controls.Add(lblPrompt)

        lblCombination = New Label With {
            .Text = "(none)",
            .Font = New Font("Segoe UI Semibold", 12.0F),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Location = New Point(16, 44),
            .Size = New Size(308, 40)
        }
        Controls.Add(lblCombination)

        btnOk = New FlatButton With {
            .Text = "OK",
            .IsPrimary = True,
            .Size = New Size(90, 32),
            .Location = New Point(ClientSize.Width - 200, ClientSize.Height - 44),
            .DialogResult = DialogResult.OK
        }
        Controls.Add(btnOk)
        btnCancel = New FlatButton With {
            .Text = "Cancel",
            .Size = New Size(90, 32),
            .Location = New Point(ClientSize.Width - 104, ClientSize.Height - 44),
            .DialogResult = DialogResult.Cancel
        }
        Controls.Add(btnCancel)
    End Sub

    ''' <summary>
    ''' Every key goes to the capture, Enter, Esc and Tab included, so that any of them can be
    ''' part of a hotkey; the buttons take the mouse. A modifier alone is not a hotkey yet.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim key = keyData And Keys.KeyCode
        If key = Keys.ControlKey OrElse key = Keys.ShiftKey OrElse key = Keys.Menu OrElse
           key = Keys.LWin OrElse key = Keys.RWin Then Return True
        Dim mods As Integer = 0
        If (keyData And Keys.Alt) <> 0 Then mods = mods Or HotkeyManager.MOD_ALT
        If (keyData And Keys.Control) <> 0 Then mods = mods Or HotkeyManager.MOD_CONTROL
        If (keyData And Keys.Shift) <> 0 Then mods = mods Or HotkeyManager.MOD_SHIFT
        KeyCode = key
        Modifiers = mods
        lblCombination.Text = New HotkeyBinding With {.Modifiers = mods, .KeyCode = key}.ToString()
        Return True
    End Function

    Private Sub ApplyTheme()
        Dim t = Theme.Current
        BackColor = t.Background
        ForeColor = t.TextPrimary
        lblPrompt.ForeColor = t.TextSecondary
        lblCombination.BackColor = t.Surface
        lblCombination.ForeColor = t.TextPrimary
    End Sub
End Class
