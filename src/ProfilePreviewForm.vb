' Floating popup that shows one profile's thumbnail, name and a details line without taking focus.
' LoadProfile does the work: it releases the previous bitmap, builds the name and details strings,
' loads the screenshot or wallpaper into _previewImage and invalidates, and OnPaint then draws
' only from those three fields. Until LoadProfile is called the form paints an empty name and the
' "(no wallpaper)" placeholder.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Floating, theme-aware preview for a single saved profile.
''' Shows the screenshot or wallpaper thumbnail (if present) plus a
''' couple of lines of metadata: name, stored file count and last-used time.
'''
''' Shown without activation so it doesn't steal focus.
''' </summary>
Public Class ProfilePreviewForm

    ''' <summary>
    ''' Owned by this form and replaced only through LoadProfile, which disposes the previous bitmap
    ''' first.
    ''' </summary>
    Private _previewImage As Image
    Private _profileName As String = ""
    Private _detailsLine As String = ""

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        Size = New Size(280, 220)
        DoubleBuffered = True
    End Sub

    ''' <summary>
    ''' Together with the extra window styles below, keeps showing the popup from taking focus from
    ''' the window the user is in.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' Extra extended style bits are OR-ed onto the base parameters so the defaults are
            ' kept.
            cp.ExStyle = cp.ExStyle Or &H80 Or &H8000000
            Return cp
        End Get
    End Property

    Public Sub LoadProfile(p As Profile)
        ' Disposing first means a missing or failed load leaves no stale image from the previous
        ' profile.
        DisposeImage()
        _profileName = p.Name
        Dim fileCount = p.GetStoredFileCount()
        ' "g" is the current culture's short date plus short time.
        Dim lastUsed = If(p.LastUsed = Nothing, "never used", "last used " & p.LastUsed.ToString("g"))
        _detailsLine = $"{fileCount} file(s)  ·  {lastUsed}"

        Dim wallpaper As String = ""
        If p.HasScreenshot Then
            wallpaper = p.ScreenshotPath
        Else
            wallpaper = p.GetRepresentativeWallpaper()
        End If

        If Not String.IsNullOrEmpty(wallpaper) AndAlso File.Exists(wallpaper) Then
            Try
                ' Bytes are copied into memory and then into a new Bitmap so the file is not held
                ' open and the bitmap outlives the stream.
                Dim bytes = File.ReadAllBytes(wallpaper)
                Using ms As New MemoryStream(bytes)
                    Using img = Image.FromStream(ms)
                        _previewImage = New Bitmap(img)
                    End Using
                End Using
            Catch
                ' Decode errors fall back to the placeholder.
                _previewImage = Nothing
            End Try
        End If

        Invalidate()
    End Sub

    Private Sub DisposeImage()
        If _previewImage IsNot Nothing Then
            _previewImage.Dispose()
            _previewImage = Nothing
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim t = Theme.Current
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        Using bg = New SolidBrush(t.Surface)
            g.FillRectangle(bg, ClientRectangle)
        End Using
        Using border = New Pen(t.Border)
            g.DrawRectangle(border, 0, 0, Width - 1, Height - 1)
        End Using

        ' At the default 280 px width this is 264x140.
        Dim thumbRect As New Rectangle(8, 8, Width - 16, 140)
        Using bg = New SolidBrush(t.SurfaceAlt)
            g.FillRectangle(bg, thumbRect)
        End Using

        If _previewImage IsNot Nothing Then
            ' Same fit-inside scaling as the picker tiles: a 1920x1080 image first gives 264x148,
            ' too tall, so it becomes 249x140 drawn at X = 8 + (264-249)\2 = 15.
            Dim ratio = _previewImage.Width / _previewImage.Height
            Dim availW = thumbRect.Width
            Dim availH = thumbRect.Height
            Dim drawW = availW
            Dim drawH = CInt(drawW / ratio)
            If drawH > availH Then
                drawH = availH
                drawW = CInt(drawH * ratio)
            End If
            Dim drawX = thumbRect.X + (thumbRect.Width - drawW) \ 2
            Dim drawY = thumbRect.Y + (thumbRect.Height - drawH) \ 2
            g.DrawImage(_previewImage, New Rectangle(drawX, drawY, drawW, drawH))
        Else
            Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Using br = New SolidBrush(t.TextSecondary)
                    Using f As New Font("Segoe UI", 9)
                        g.DrawString("(no wallpaper)", f, br, thumbRect, sf)
                    End Using
                End Using
            End Using
        End If

        Using br = New SolidBrush(t.TextPrimary)
            Using f As New Font("Segoe UI Semibold", 10.5F)
                ' Name and details sit at fixed offsets below the thumbnail, whose bottom is at y
                ' 148.
                g.DrawString(_profileName, f, br, New PointF(10, 158))
            End Using
        End Using

        Using br = New SolidBrush(t.TextSecondary)
            Using f As New Font("Segoe UI", 9)
                g.DrawString(_detailsLine, f, br, New PointF(10, 184))
            End Using
        End Using
    End Sub
End Class
