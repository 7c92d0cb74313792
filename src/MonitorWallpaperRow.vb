' Builds a fixed-layout panel for one monitor: a zoomed thumbnail on the left, and to its right a
' title, the chosen file's name and three buttons. The Browse, Capture and Clear handlers and
' outside code all change the selection through the WallpaperPath property, whose setter reloads
' the thumbnail and the file-name text. Only the button handlers then raise WallpaperChanged, so
' setting the path from code raises nothing. When no image is loaded, the thumbnail's Paint
' handler draws an "(empty)" placeholder instead. ApplyTheme must be called again after the
' current theme changes, because colours are copied into the controls rather than bound.
Imports System.IO

''' <summary>
''' One row in the profile editor, representing a single monitor and its
''' chosen wallpaper. Shows a thumbnail (or placeholder), the monitor's
''' display label, the selected wallpaper filename, and Browse / Capture /
''' Clear buttons.
''' </summary>
Public Class MonitorWallpaperRow
    Inherits Panel

    ''' <summary>
    ''' Raised only after a user action through Browse, Capture or Clear has changed the path, and
    ''' never by the WallpaperPath setter itself.
    ''' </summary>
    Public Event WallpaperChanged As EventHandler

    Private ReadOnly _monitorId As String
    Private ReadOnly _monitorLabel As String
    ''' <summary>
    ''' Never Nothing, because it starts as "" and the setter maps Nothing to "", so callers can
    ''' test it with String.IsNullOrEmpty.
    ''' </summary>
    Private _wallpaperPath As String = ""

    Private ReadOnly _titleLabel As Label
    Private ReadOnly _thumb As PictureBox
    Private ReadOnly _browseBtn As FlatButton
    Private ReadOnly _captureBtn As FlatButton
    Private ReadOnly _clearBtn As FlatButton
    Private ReadOnly _pathLabel As Label

    Public Sub New(monitorId As String, displayIndex As Integer, rect As Rectangle)
        _monitorId = monitorId
        ' For example, display 2 with a 1920 by 1080 rectangle becomes "Display 2  ·  1920 ×
        ' 1080", while an empty rectangle drops the size part and gives "Display 2".
        If rect.IsEmpty Then
            _monitorLabel = $"Display {displayIndex}"
        Else
            _monitorLabel = $"Display {displayIndex}  ·  {rect.Width} × {rect.Height}"
        End If

        ' Fixed pixel layout: the thumbnail spans x 0 to 110 and every other control starts at x
        ' 120, and the buttons sit at 120, 210 and 292, each 6 px after the previous one ends.
        Me.Height = 84
        Me.Dock = DockStyle.Top
        Me.Padding = New Padding(0, 4, 0, 4)

        _thumb = New PictureBox() With {
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Width = 110,
            .Height = 70,
            .Left = 0,
            .Top = 6,
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' The handler draws the placeholder whenever Image is Nothing, which is how a missing or
        ' unreadable file appears.
        AddHandler _thumb.Paint, AddressOf OnThumbPaint
        Me.Controls.Add(_thumb)

        _titleLabel = New Label() With {
            .AutoSize = False,
            .Left = 120,
            .Top = 8,
            .Width = 260,
            .Height = 18,
            .Font = New Font("Segoe UI Semibold", 9.0!),
            .Text = _monitorLabel
        }
        Me.Controls.Add(_titleLabel)

        _pathLabel = New Label() With {
            .AutoSize = False,
            .Left = 120,
            .Top = 28,
            .Width = 260,
            .Height = 16,
            .Font = New Font("Segoe UI", 8.5!),
            .AutoEllipsis = True,
            .Text = ""
        }
        Me.Controls.Add(_pathLabel)

        _browseBtn = New FlatButton() With {.Text = "Browse...", .Left = 120, .Top = 50, .Width = 84, .Height = 28}
        AddHandler _browseBtn.Click, AddressOf OnBrowseClicked
        Me.Controls.Add(_browseBtn)

        _captureBtn = New FlatButton() With {.Text = "Capture", .Left = 210, .Top = 50, .Width = 76, .Height = 28}
        AddHandler _captureBtn.Click, AddressOf OnCaptureClicked
        Me.Controls.Add(_captureBtn)

        _clearBtn = New FlatButton() With {.Text = "Clear", .Left = 292, .Top = 50, .Width = 64, .Height = 28}
        AddHandler _clearBtn.Click, AddressOf OnClearClicked
        Me.Controls.Add(_clearBtn)
    End Sub

    Public Property WallpaperPath As String
        Get
            Return _wallpaperPath
        End Get
        Set(value As String)
            ' Both refreshes run on every assignment, even when the value is unchanged, so
            ' assigning the same path reloads the image from disk.
            _wallpaperPath = If(value, "")
            UpdateThumb()
            UpdatePathLabel()
        End Set
    End Property

    Public ReadOnly Property MonitorId As String
        Get
            Return _monitorId
        End Get
    End Property

    Private Sub UpdateThumb()
        ' The previous image is detached before Dispose so the PictureBox never holds a disposed
        ' bitmap.
        If _thumb.Image IsNot Nothing Then
            Dim old = _thumb.Image
            _thumb.Image = Nothing
            old.Dispose()
        End If
        ' A missing file, or a decode failure caught below, leaves Image as Nothing, and
        ' Invalidate forces a repaint so the placeholder replaces the old picture.
        If String.IsNullOrEmpty(_wallpaperPath) OrElse Not File.Exists(_wallpaperPath) Then
            _thumb.Invalidate()
            Return
        End If
        Try
            ' Load without locking the file. The copy into a new Bitmap is needed because an image
            ' from a stream needs that stream for its whole life.
            Using fs As New FileStream(_wallpaperPath, FileMode.Open, FileAccess.Read)
                Using img = Image.FromStream(fs)
                    _thumb.Image = New Bitmap(img)
                End Using
            End Using
        Catch
            _thumb.Invalidate()
        End Try
    End Sub

    Private Sub UpdatePathLabel()
        If String.IsNullOrEmpty(_wallpaperPath) Then
            _pathLabel.Text = "(no image)"
            _pathLabel.ForeColor = Theme.Current.TextSecondary
        Else
            _pathLabel.Text = Path.GetFileName(_wallpaperPath)
            _pathLabel.ForeColor = Theme.Current.TextPrimary
        End If
    End Sub

    Private Sub OnThumbPaint(sender As Object, e As PaintEventArgs)
        If _thumb.Image Is Nothing Then
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                Using b As New SolidBrush(Theme.Current.TextSecondary)
                    Using f As New Font("Segoe UI", 8.0!)
                        e.Graphics.DrawString("(empty)", f, b, _thumb.ClientRectangle, sf)
                    End Using
                End Using
            End Using
        End If
    End Sub

    Private Sub OnBrowseClicked(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Image files|*.jpg;*.jpeg;*.png;*.bmp|All files|*.*"
            dlg.Title = $"Choose wallpaper for {_monitorLabel}"
            ' Only an existing previous file pre-selects the dialog's folder and file name;
            ' otherwise the dialog opens in its default location.
            If Not String.IsNullOrEmpty(_wallpaperPath) AndAlso File.Exists(_wallpaperPath) Then
                dlg.InitialDirectory = Path.GetDirectoryName(_wallpaperPath)
                dlg.FileName = _wallpaperPath
            End If
            ' Cancelling leaves the path unchanged and raises nothing.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Me.WallpaperPath = dlg.FileName
                RaiseEvent WallpaperChanged(Me, EventArgs.Empty)
            End If
        End Using
    End Sub

    Private Sub OnCaptureClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Asks the wallpaper API for the image currently shown on this monitor's id and stores
        ' that path as returned.
        Dim current = DesktopWallpaperApi.GetWallpaper(_monitorId)
        ' An empty answer or a file that no longer exists shows a message and keeps the previous
        ' selection, without raising WallpaperChanged.
        If String.IsNullOrEmpty(current) OrElse Not File.Exists(current) Then
            MessageBox.Show(Me.FindForm(),
                $"Could not determine the current wallpaper for {_monitorLabel}, " &
                "or the file no longer exists." & Environment.NewLine &
                "Use Browse... to pick an image manually.",
                "Capture current wallpaper",
                MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return
        End If
        Me.WallpaperPath = current
        RaiseEvent WallpaperChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnClearClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Clearing goes through the setter, which disposes the thumbnail and shows "(no image)".
        Me.WallpaperPath = ""
        RaiseEvent WallpaperChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub ApplyTheme()
        Me.BackColor = Theme.Current.Background
        _titleLabel.BackColor = Theme.Current.Background
        _titleLabel.ForeColor = Theme.Current.TextPrimary
        _pathLabel.BackColor = Theme.Current.Background
        ' Re-run because the path label's text colour depends on whether a path is set: secondary
        ' when empty, primary otherwise.
        UpdatePathLabel()
        _thumb.BackColor = Theme.Current.Surface
        ' Invalidated so the placeholder text is redrawn in the new secondary colour.
        _thumb.Invalidate()
        For Each btn In {_browseBtn, _captureBtn, _clearBtn}
            btn.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Only the three buttons are toggled; the labels and the thumbnail stay as they are.
    ''' </summary>
    Public Sub SetEnabledState(value As Boolean)
        _browseBtn.Enabled = value
        _captureBtn.Enabled = value
        _clearBtn.Enabled = value
    End Sub
End Class
