Partial Class SettingsForm
    Inherits Form

    Private chkRunAtStartup As CheckBox
    Private chkSkipConfirm As CheckBox
    Private chkTrayToggle As CheckBox
    Private cboTrayTarget As ComboBox
    Private chkAutoSwitchVD As CheckBox
    Private cboAutoSwitchMode As ComboBox
    Private lblVDHint As Label
    Private chkPickerOnHover As CheckBox
    Private lblPickerHotkey As Label
    Private btnPickerHotkey As FlatButton
    Private btnPickerHotkeyClear As FlatButton
    Private grdHotkeys As DataGridView
    Private btnOk As FlatButton
    Private btnCancel As FlatButton
End Class
