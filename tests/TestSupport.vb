Imports System.Drawing.Imaging

' The tests share one Desktop, registry and X display, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a clean start for each test, the program started as My.Application
''' starts it, message boxes answered as a user would, and the message loop pumped while a timer,
''' a hotkey or a virtual-desktop change is awaited.
''' </summary>
Public Module TestSupport
    Public Const LayoutKeyPath As String = "Software\Microsoft\Windows\Shell\Bags\1\Desktop"
    Public Const VirtualDesktopsPath As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\VirtualDesktops"

    Public ReadOnly Property Desktop As String
        Get
            Return DesktopManager.GetDesktopFolderPath()
        End Get
    End Property

    ''' <summary>
    ''' No profiles, settings, desktop files, trial record, layout, virtual desktops or wallpapers.
    ''' </summary>
    Public Sub ResetState()
        For Each folder In {ProfileManager.ProfilesRoot, Desktop}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        Directory.CreateDirectory(Desktop)
        For Each key In {"Software\BrineLor", LayoutKeyPath, VirtualDesktopsPath}
            Registry.CurrentUser.DeleteSubKeyTree(key, False)
        Next
        File.Delete(Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".wallpaper-standin"))
    End Sub

    ''' <summary>
    ''' As My.Application does: the trial check first, then the manager window.
    ''' </summary>
    Public Function StartProgram() As MainForm
        Assert.True(TrialExpiry.CheckOnStartup())
        Dim form As New MainForm()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Runs the action, answering every message box that it shows; returns their captions.
    ''' </summary>
    Public Function Answer(result As DialogResult, action As Action) As List(Of String)
        Dim captions As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox") AndAlso f.Visible).ToList()
                        captions.Add(box.Text)
                        box.DialogResult = result
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return captions
    End Function

    Public Function PumpUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 20000) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    Public Sub Pump(milliseconds As Integer)
        PumpUntil(Function() False, milliseconds)
    End Sub

    Public Function MakeImage(name As String, color As Color) As String
        Dim folder = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "images")
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, name & ".png")
        Using bmp As New Bitmap(64, 40)
            Using g = Graphics.FromImage(bmp)
                g.Clear(color)
            End Using
            bmp.Save(file, ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Two profiles as a user leaves them: "Work" made first, so it holds the desktop with
    ''' work.txt, and "Home" with home.txt in its folder; each with its own image on every monitor.
    ''' </summary>
    Public Function MakeWorkAndHome() As ProfileManager
        File.WriteAllText(Path.Combine(Desktop, "work.txt"), "work")
        Dim manager = ProfileManager.Load()
        Dim work = manager.CreateProfile("Work")
        Dim home = manager.CreateProfile("Home")
        File.WriteAllText(Path.Combine(home.FolderPath, "home.txt"), "home")
        Dim workImage = MakeImage("work", Color.Red)
        Dim homeImage = MakeImage("home", Color.Blue)
        For Each monitor In DesktopWallpaperApi.GetMonitorDevicePaths()
            work.WallpaperPaths(monitor) = workImage
            home.WallpaperPaths(monitor) = homeImage
        Next
        manager.Save()
        Return manager
    End Function

    ''' <summary>
    ''' Moves the recorded first start; tests only ever move it back.
    ''' </summary>
    Public Sub SetTrialStart(start As Date)
        Using key = Registry.CurrentUser.CreateSubKey("Software\BrineLor")
            key.SetValue("TrialStart", start.ToString("o", Globalization.CultureInfo.InvariantCulture))
        End Using
    End Sub

    Public Sub SaveSettings(change As Action(Of AppSettings))
        Dim settings = AppSettings.Load()
        change(settings)
        settings.Save()
    End Sub

    Public Function ActiveName() As String
        Dim manager = ProfileManager.Load()
        Return manager.FindById(manager.ActiveProfileId)?.Name
    End Function

    Public Function DesktopEntries() As String()
        Return Directory.GetFileSystemEntries(Desktop).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>
    ''' Every monitor's wallpaper as the shell reports it.
    ''' </summary>
    Public Function Wallpapers() As String()
        Return DesktopWallpaperApi.GetMonitorDevicePaths().Select(Function(m) DesktopWallpaperApi.GetWallpaper(m)).Distinct().ToArray()
    End Function

    ''' <summary>
    ''' What Windows records when the user moves to the desktop of that name.
    ''' </summary>
    Public Sub SetVirtualDesktop(name As String)
        Dim id = Guid.NewGuid()
        Using desktopKey = Registry.CurrentUser.CreateSubKey($"{VirtualDesktopsPath}\Desktops\{{{id.ToString().ToUpperInvariant()}}}")
            desktopKey.SetValue("Name", name)
        End Using
        Using current = Registry.CurrentUser.CreateSubKey(VirtualDesktopsPath)
            current.SetValue("CurrentVirtualDesktop", id.ToByteArray(), RegistryValueKind.Binary)
        End Using
    End Sub
End Module
