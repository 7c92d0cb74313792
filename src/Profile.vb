''' <summary>
''' Holds one saved profile: a name, a per-monitor map from device path to image file, a wallpaper
''' position and timestamps, with a storage folder derived from the profiles root and the Id. The
''' folder path, the screenshot path and the checks built on them are recomputed, and the disk
''' re-read, on every access. GetRepresentativeWallpaper picks a single image for display,
''' preferring monitors that are connected now.
''' </summary>
Public Class Profile
    ''' <summary>
    ''' Defaults to a new GUID in "N" format, 32 hex digits without hyphens, which also names the
    ''' profile's folder.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = ""

    ' Map from MONITORID (the device-path string from Windows) to the absolute file
    ' path of the image that monitor should display.
    Public Property WallpaperPaths As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Property WallpaperPosition As DesktopWallpaperApi.WallpaperPosition = DesktopWallpaperApi.WallpaperPosition.Fill
    Public Property Notes As String = ""
    Public Property LastUsed As DateTime = DateTime.MinValue
    Public Property Created As DateTime = DateTime.Now

    ''' <summary>
    ''' Recomputed on every read, so changing Id or the profiles root changes where the screenshot
    ''' and stored files are looked for.
    ''' </summary>
    Public ReadOnly Property FolderPath As String
        Get
            Return IO.Path.Combine(ProfileManager.ProfilesRoot, Id)
        End Get
    End Property

    Public ReadOnly Property ScreenshotPath As String
        Get
            Return IO.Path.Combine(FolderPath, "preview.jpg")
        End Get
    End Property

    Public ReadOnly Property HasScreenshot As Boolean
        Get
            Return IO.File.Exists(ScreenshotPath)
        End Get
    End Property

    ''' <summary>
    ''' Counts top-level entries in the folder except layout.dat, preview.jpg and the wallpapers
    ''' entry; each subdirectory counts as one and is not searched. For example, a folder holding
    ''' layout.dat, preview.jpg, wallpapers and notes.txt gives 1, and any I/O error during
    ''' enumeration returns 0.
    ''' </summary>
    Public Function GetStoredFileCount() As Integer
        If Not IO.Directory.Exists(FolderPath) Then Return 0
        Try
            Dim count As Integer = 0
            For Each entry In IO.Directory.EnumerateFileSystemEntries(FolderPath)
                Dim n = IO.Path.GetFileName(entry)
                If n.Equals("layout.dat", StringComparison.OrdinalIgnoreCase) Then Continue For
                If n.Equals("preview.jpg", StringComparison.OrdinalIgnoreCase) Then Continue For
                If n.Equals("wallpapers", StringComparison.OrdinalIgnoreCase) Then Continue For
                count += 1
            Next
            Return count
        Catch
            Return 0
        End Try
    End Function

    Public ReadOnly Property HasAnyWallpaper As Boolean
        Get
            ' True as soon as any monitor has an entry, even when the stored paths point at
            ' missing files.
            Return (WallpaperPaths IsNot Nothing AndAlso WallpaperPaths.Count > 0)
        End Get
    End Property

    ' Returns the first existing wallpaper file, for thumbnail use.
    Public Function GetRepresentativeWallpaper() As String
        If WallpaperPaths Is Nothing OrElse WallpaperPaths.Count = 0 Then Return ""
        ' First pass walks monitors in the order the API returns them and takes the first with an
        ' existing file; the dictionary's case-insensitive comparer lets device paths match
        ' regardless of case.
        For Each deviceId In DesktopWallpaperApi.GetMonitorDevicePaths()
            If WallpaperPaths.ContainsKey(deviceId) AndAlso IO.File.Exists(WallpaperPaths(deviceId)) Then
                Return WallpaperPaths(deviceId)
            End If
        Next
        ' Fallback when no connected monitor has a usable file: the first existing file in the
        ' dictionary's enumeration order, or "" when none exists.
        For Each path In WallpaperPaths.Values
            If IO.File.Exists(path) Then Return path
        Next
        Return ""
    End Function
End Class
