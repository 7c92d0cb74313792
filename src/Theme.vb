' Holds two fixed colour palettes, builds a fresh instance of either on demand, and keeps one
' shared current palette that starts as the light one. Assigning Current replaces the shared
' palette and raises ThemeChanged so listeners can restyle, while the tool strip renderer reads
' Current directly whenever it paints. LoadPersisted and SavePersisted store the choice as the
' word "dark" or "light" in a text file under the profiles root, and both ignore any I/O error.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

''' <summary>
''' Light and dark palettes plus the shared current theme. Setting
''' <see cref="Current"/> raises <see cref="ThemeChanged"/>; ThemedToolStripRenderer
''' re-reads Theme.Current on every paint.
''' </summary>
Public Class Theme

    ' ── Palette properties ────────────────────────────────────────────────────
    Public Property Background       As Color
    Public Property Surface          As Color
    Public Property SurfaceAlt       As Color
    Public Property Border           As Color

    Public Property TextPrimary      As Color
    Public Property TextSecondary    As Color
    Public Property TextDisabled     As Color

    Public Property Accent           As Color
    Public Property AccentHover      As Color
    Public Property AccentPressed    As Color
    Public Property OnAccent         As Color

    Public Property ButtonBackground As Color
    Public Property ButtonHover      As Color
    Public Property ButtonPressed    As Color
    Public Property ButtonBorder     As Color

    Public Property SelectionBackground As Color
    Public Property SelectionText       As Color
    Public Property MenuBackground      As Color
    Public Property MenuText            As Color
    Public Property MenuHover           As Color

    ''' <summary>
    ''' Only SavePersisted reads this flag to decide what to write; no colour is derived from it.
    ''' </summary>
    Public Property IsDark As Boolean

    ' ── Builders ─────────────────────────────────────────────────────────────
    Public Shared Function BuildLight() As Theme
        ' Each call returns a new instance, so changing one built palette never affects another;
        ' selection background and menu hover share the same pale blue.
        Return New Theme With {
            .IsDark              = False,
            .Background          = Color.FromArgb(245, 245, 247),
            .Surface             = Color.White,
            .SurfaceAlt          = Color.FromArgb(249, 249, 251),
            .Border              = Color.FromArgb(225, 225, 230),
            .TextPrimary         = Color.FromArgb(28, 28, 30),
            .TextSecondary       = Color.FromArgb(110, 110, 115),
            .TextDisabled        = Color.FromArgb(170, 170, 175),
            .Accent              = Color.FromArgb(0, 120, 212),
            .AccentHover         = Color.FromArgb(16, 110, 190),
            .AccentPressed       = Color.FromArgb(0, 90, 160),
            .OnAccent            = Color.White,
            .ButtonBackground    = Color.White,
            .ButtonHover         = Color.FromArgb(240, 240, 245),
            .ButtonPressed       = Color.FromArgb(225, 225, 232),
            .ButtonBorder        = Color.FromArgb(210, 210, 215),
            .SelectionBackground = Color.FromArgb(230, 240, 252),
            .SelectionText       = Color.FromArgb(28, 28, 30),
            .MenuBackground      = Color.FromArgb(250, 250, 252),
            .MenuText            = Color.FromArgb(28, 28, 30),
            .MenuHover           = Color.FromArgb(230, 240, 252)
        }
    End Function

    Public Shared Function BuildDark() As Theme
        ' OnAccent is near-black here, whereas the light palette uses white, because this accent
        ' is the lighter blue.
        Return New Theme With {
            .IsDark              = True,
            .Background          = Color.FromArgb(28, 28, 32),
            .Surface             = Color.FromArgb(38, 38, 44),
            .SurfaceAlt          = Color.FromArgb(44, 44, 50),
            .Border              = Color.FromArgb(60, 60, 68),
            .TextPrimary         = Color.FromArgb(240, 240, 245),
            .TextSecondary       = Color.FromArgb(170, 170, 180),
            .TextDisabled        = Color.FromArgb(110, 110, 120),
            .Accent              = Color.FromArgb(76, 166, 255),
            .AccentHover         = Color.FromArgb(110, 185, 255),
            .AccentPressed       = Color.FromArgb(48, 138, 230),
            .OnAccent            = Color.FromArgb(16, 16, 20),
            .ButtonBackground    = Color.FromArgb(58, 58, 66),
            .ButtonHover         = Color.FromArgb(72, 72, 82),
            .ButtonPressed       = Color.FromArgb(48, 48, 56),
            .ButtonBorder        = Color.FromArgb(85, 85, 95),
            .SelectionBackground = Color.FromArgb(40, 80, 130),
            .SelectionText       = Color.White,
            .MenuBackground      = Color.FromArgb(32, 32, 38),
            .MenuText            = Color.FromArgb(230, 230, 235),
            .MenuHover           = Color.FromArgb(55, 55, 65)
        }
    End Function

    ' ── Reactive state ───────────────────────────────────────────────────────
    Private Shared _current As Theme = BuildLight()

    ''' <summary>
    ''' A shared event holds its handlers for the life of the process, so a form that subscribes
    ''' must remove its handler when it closes.
    ''' </summary>
    Public Shared Event ThemeChanged As EventHandler

    Public Shared Property Current As Theme
        Get
            Return _current
        End Get
        Set(value As Theme)
            ' There is no check for an unchanged value or for Nothing, so assigning the same
            ' instance still raises ThemeChanged.
            _current = value
            RaiseThemeChanged()
        End Set
    End Property

    Private Shared Sub RaiseThemeChanged()
        ' The sender is Nothing because the event is shared; handlers read Theme.Current instead
        ' of the sender.
        RaiseEvent ThemeChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Sub LoadPersisted()
        Try
            Dim filePath = SettingsFilePath()
            ' The match ignores case and surrounding whitespace, so " Dark" followed by a line
            ' break selects dark; a missing file, any other content or a read error falls through
            ' to light.
            If File.Exists(filePath) AndAlso File.ReadAllText(filePath).Trim().ToLowerInvariant() = "dark" Then
                Current = BuildDark()
                Return
            End If
        Catch
        End Try
        ' Every path that isn't dark lands here, so each LoadPersisted call raises ThemeChanged
        ' exactly once.
        Current = BuildLight()
    End Sub

    Public Shared Sub SavePersisted()
        Try
            ' Creates the profiles folder when it is absent so that the first save can succeed; if
            ' anything fails, the earlier file is left as it was.
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFilePath()))
            ' Writes only the two words that LoadPersisted recognises, so a saved dark choice
            ' round-trips.
            File.WriteAllText(SettingsFilePath(), If(_current.IsDark, "dark", "light"))
        Catch
        End Try
    End Sub

    Private Shared Function SettingsFilePath() As String
        ' The path is rebuilt on each call, so it follows ProfilesRoot if that value changes.
        Return Path.Combine(ProfileManager.ProfilesRoot, "theme.txt")
    End Function
End Class
