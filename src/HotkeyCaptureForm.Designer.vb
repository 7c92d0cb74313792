Partial Class HotkeyCaptureForm
    Inherits Form

    Private lblPrompt As Label
    Private lblCombination As Label
    Private btnOk As FlatButton
    Private btnCancel As FlatButton
End Class
