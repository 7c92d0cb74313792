Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' The saved profiles, which of them the desktop shows now, and the switch between them. The
''' active profile's files, icon layout and wallpapers are the desktop itself; every other profile
''' keeps its desktop entries, layout.dat and preview.jpg in its folder under ProfilesRoot. The
''' list and the active id are saved together in profiles.json beside theme.txt.
''' </summary>
Public Class ProfileManager

    ''' <summary>
    ''' Where the shell keeps the desktop's icon positions; layout.dat holds a copy of its values.
    ''' </summary>
    Private Const LayoutKeyPath As String = "Software\Microsoft\Windows\Shell\Bags\1\Desktop"

    ''' <summary>
    ''' Entries of a profile folder that belong to the profile rather than to its desktop: the same
    ''' three that Profile.GetStoredFileCount leaves out.
    ''' </summary>
    Private Shared ReadOnly ReservedNames As String() = {"layout.dat", "preview.jpg", "wallpapers"}

    Public Property Profiles As New List(Of Profile)
    Public Property ActiveProfileId As String = ""

    Public Shared ReadOnly Property ProfilesRoot As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BrineLor")
        End Get
    End Property

    Private Shared ReadOnly Property DataFilePath As String
        Get
            Return Path.Combine(ProfilesRoot, "profiles.json")
        End Get
    End Property

    ''' <summary>
    ''' A missing file gives an empty list. Populating fills the lists and dictionaries that the
    ''' constructors made, so Profile.WallpaperPaths keeps its OrdinalIgnoreCase comparer.
    ''' </summary>
    Public Shared Function Load() As ProfileManager
        Dim manager As New ProfileManager()
        If File.Exists(DataFilePath) Then JsonConvert.PopulateObject(File.ReadAllText(DataFilePath), manager)
        Return manager
    End Function

    Public Sub Save()
        Directory.CreateDirectory(ProfilesRoot)
        File.WriteAllText(DataFilePath, JsonConvert.SerializeObject(Me, Formatting.Indented))
    End Sub

    Public Function FindById(id As String) As Profile
        Return Profiles.FirstOrDefault(Function(p) p.Id = id)
    End Function

    Public Function FindByName(name As String) As Profile
        Return Profiles.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' While no profile is active, the new one takes what is on the desktop now as its own and
    ''' becomes the active one; otherwise it starts with an empty desktop of its own.
    ''' </summary>
    Public Function CreateProfile(name As String) As Profile
        Dim p As New Profile With {.Name = name}
        Directory.CreateDirectory(p.FolderPath)
        Profiles.Add(p)
        ' Taking over the desktop is the new profile's first use, as for a switch's target.
        If String.IsNullOrEmpty(ActiveProfileId) Then
            ActiveProfileId = p.Id
            p.LastUsed = DateTime.Now
        End If
        Save()
        Return p
    End Function

    ''' <summary>
    ''' The folder goes with the profile. The active profile's files are on the desktop, not in
    ''' its folder, so they stay there.
    ''' </summary>
    Public Sub DeleteProfile(p As Profile)
        Profiles.Remove(p)
        If p.Id = ActiveProfileId Then ActiveProfileId = ""
        If Directory.Exists(p.FolderPath) Then Directory.Delete(p.FolderPath, True)
        Save()
    End Sub

    ''' <summary>
    ''' The full switch. The outgoing profile keeps a preview while the desktop still shows it,
    ''' then its icon layout and every Desktop entry; the target's entries and layout take their
    ''' place, its wallpapers are applied, and Explorer restarts to read the layout. Switching to
    ''' the active profile does nothing and returns False.
    ''' </summary>
    Public Function SwitchTo(target As Profile, host As Form) As Boolean
        If target Is Nothing OrElse target.Id = ActiveProfileId Then Return False
        Dim desktop = DesktopManager.GetDesktopFolderPath()
        Directory.CreateDirectory(desktop)

        Dim outgoing = FindById(ActiveProfileId)
        If outgoing IsNot Nothing Then
            Directory.CreateDirectory(outgoing.FolderPath)
            ScreenshotHelper.CaptureToFile(outgoing.ScreenshotPath, host)
            SaveLayout(Path.Combine(outgoing.FolderPath, "layout.dat"))
            MoveEntries(desktop, outgoing.FolderPath, False)
        End If

        Directory.CreateDirectory(target.FolderPath)
        MoveEntries(target.FolderPath, desktop, True)
        RestoreLayout(Path.Combine(target.FolderPath, "layout.dat"))
        ApplyWallpapers(target)
        DesktopManager.RestartExplorer()
        DesktopManager.RefreshDesktop()

        target.LastUsed = DateTime.Now
        ActiveProfileId = target.Id
        Save()
        Return True
    End Function

    ''' <summary>
    ''' Wallpapers only: the position and each monitor's image. Files, layout and the active
    ''' profile stay as they are. A remote session has no per-monitor wallpapers, so one image
    ''' covers every monitor there.
    ''' </summary>
    Public Sub ApplyWallpapers(p As Profile)
        If DesktopManager.IsRemoteSession() Then
            DesktopManager.SetWallpaper(p.GetRepresentativeWallpaper())
            Return
        End If
        DesktopWallpaperApi.SetPosition(p.WallpaperPosition)
        For Each entry In p.WallpaperPaths
            If File.Exists(entry.Value) Then DesktopWallpaperApi.SetWallpaper(entry.Key, entry.Value)
        Next
    End Sub

    Private Shared Sub MoveEntries(fromFolder As String, toFolder As String, skipReserved As Boolean)
        For Each entry In Directory.GetFileSystemEntries(fromFolder)
            Dim name = Path.GetFileName(entry)
            If skipReserved AndAlso ReservedNames.Contains(name, StringComparer.OrdinalIgnoreCase) Then Continue For
            If Directory.Exists(entry) Then
                Directory.Move(entry, Path.Combine(toFolder, name))
            Else
                File.Move(entry, Path.Combine(toFolder, name))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each value of the layout key with its kind, so binary layouts come back as they were. A
    ''' missing key is saved as an empty layout.
    ''' </summary>
    Private Shared Sub SaveLayout(layoutFile As String)
        Dim values As New Dictionary(Of String, Object())
        Using key = Registry.CurrentUser.OpenSubKey(LayoutKeyPath, False)
            If key IsNot Nothing Then
                For Each name In key.GetValueNames()
                    values(name) = {key.GetValueKind(name), key.GetValue(name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)}
                Next
            End If
        End Using
        Using stream = File.Create(layoutFile)
            Call New BinaryFormatter().Serialize(stream, values)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the key's values with the saved ones. A profile that never had a layout leaves the
    ''' key as it is.
    ''' </summary>
    Private Shared Sub RestoreLayout(layoutFile As String)
        If Not File.Exists(layoutFile) Then Return
        Dim values As Dictionary(Of String, Object())
        Using stream = File.OpenRead(layoutFile)
            values = CType(New BinaryFormatter().Deserialize(stream), Dictionary(Of String, Object()))
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(LayoutKeyPath)
            For Each name In key.GetValueNames()
                key.DeleteValue(name)
            Next
            For Each entry In values
                key.SetValue(entry.Key, entry.Value(1), CType(entry.Value(0), RegistryValueKind))
            Next
        End Using
    End Sub
End Class
