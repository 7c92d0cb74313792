Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' What a virtual-desktop change applies; the values follow the order of SettingsForm's list.
''' </summary>
Public Enum VirtualDesktopAutoSwitchMode
    WallpapersOnly = 0
    FullProfile = 1
End Enum

''' <summary>
''' The program's choices from SettingsForm, saved as settings.json under ProfilesRoot and loaded
''' at start.
''' </summary>
Public Class AppSettings
    Public Property RunAtStartup As Boolean
    Public Property SkipSwitchConfirmation As Boolean
    Public Property TrayDoubleClickSwitches As Boolean
    Public Property TrayToggleProfileId As String = ""
    Public Property AutoSwitchOnVirtualDesktop As Boolean
    Public Property AutoSwitchMode As VirtualDesktopAutoSwitchMode = VirtualDesktopAutoSwitchMode.WallpapersOnly
    Public Property ShowPickerOnTrayHover As Boolean
    ''' <summary>
    ''' Nothing until a picker hotkey is first set.
    ''' </summary>
    Public Property PickerHotkey As HotkeyBinding
    ''' <summary>
    ''' Profile Id to its hotkey.
    ''' </summary>
    Public Property Hotkeys As New Dictionary(Of String, HotkeyBinding)

    Private Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(ProfileManager.ProfilesRoot, "settings.json")
        End Get
    End Property

    ''' <summary>
    ''' A missing file gives the defaults.
    ''' </summary>
    Public Shared Function Load() As AppSettings
        Dim settings As New AppSettings()
        If File.Exists(FilePath) Then JsonConvert.PopulateObject(File.ReadAllText(FilePath), settings)
        Return settings
    End Function

    Public Sub Save()
        Directory.CreateDirectory(ProfileManager.ProfilesRoot)
        File.WriteAllText(FilePath, JsonConvert.SerializeObject(Me, Formatting.Indented))
    End Sub
End Class
