' Shows every profile of a ProfileManager as a grid of tiles, most recently used first, and lets
' the user pick one by keyboard or mouse. The constructor sorts the profiles, preselects the
' active one, sizes and centres the form, then builds one TileRect per profile with its bounds and
' a preloaded thumbnail. OnPaint and DrawTile draw only from _tiles, _selectedIndex and
' _hoverIndex, and the mouse and key handlers just change those indices and call Invalidate.
' CommitSelection alone sets SelectedProfile and closes with OK, while Esc, a click outside any
' tile or losing activation close with Cancel.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Borderless, centered picker which displays every saved profile as a
''' tile with its screenshot thumbnail, name and last activity time. Used
''' for fast keyboard-only profile switching (similar to Alt+Tab).
''' Theme-aware: everything is drawn with the colour tokens exposed
''' by <see cref="Theme.Current"/>.
'''
''' Keyboard:
'''   Arrow keys   : navigate
'''   Home / End   : first / last tile
'''   Enter, Space : activate the highlighted profile
'''   Esc          : close the picker without switching
'''   Click        : same as Enter on the clicked tile; outside a tile closes
''' </summary>
Public Class ProfilePickerForm

    ''' <summary>
    ''' One laid-out tile: its client-area rectangle, the profile it stands for, and a thumbnail
    ''' bitmap owned by this form, or Nothing when no image could be loaded.
    ''' </summary>
    Private Structure TileRect
        Public Bounds As Rectangle
        Public Profile As Profile
        Public Image As Image
    End Structure

    ''' <summary>
    ''' Grid geometry in pixels; SetClientSizeAndCenter and BuildTiles both derive from these, so
    ''' changing one constant resizes the form and moves every tile consistently.
    ''' </summary>
    Private Const TilesPerRow As Integer = 3
    Private Const TileWidth As Integer = 220
    Private Const TileHeight As Integer = 200
    Private Const TileGap As Integer = 16
    Private Const OuterPadding As Integer = 24
    Private Const HeaderHeight As Integer = 48
    Private Const FooterHeight As Integer = 32

    Private ReadOnly _manager As ProfileManager
    ''' <summary>
    ''' Sorted snapshot of the manager's profiles; index i here is index i in _tiles.
    ''' </summary>
    Private ReadOnly _profiles As List(Of Profile)
    Private ReadOnly _tiles As New List(Of TileRect)
    ''' <summary>
    ''' Index into _tiles of the keyboard-highlighted tile; stays 0 unless the constructor finds the
    ''' active profile.
    ''' </summary>
    Private _selectedIndex As Integer = 0
    ''' <summary>
    ''' Index of the tile under the mouse, or -1 when the pointer is over no tile.
    ''' </summary>
    Private _hoverIndex As Integer = -1

    ''' <summary>
    ''' The profile chosen by the user (null if cancelled).
    ''' </summary>
    Public Property SelectedProfile As Profile = Nothing

    ''' <summary>
    ''' Creates a picker over the profiles currently held by
    ''' <paramref name="manager"/>.  The profile list is sorted
    ''' most-recently-used first, which roughly matches how an Alt+Tab
    ''' ordering works.
    ''' </summary>
    Public Sub New(manager As ProfileManager)
        If manager Is Nothing Then Throw New ArgumentNullException(NameOf(manager))
        _manager = manager
        ' Descending LastUsed puts the most recent profile at index 0; ToList fixes the order, so
        ' later changes to manager.Profiles do not reach this picker.
        _profiles = manager.Profiles.OrderByDescending(Function(p) p.LastUsed).ToList()

        Text = "Switch Profile"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ' KeyPreview routes navigation keys to OnKeyDown first; DoubleBuffered avoids flicker
        ' because every hover or selection change repaints the whole form.
        KeyPreview = True
        DoubleBuffered = True

        Dim activeId = manager.ActiveProfileId
        If Not String.IsNullOrEmpty(activeId) Then
            Dim activeIndex = _profiles.FindIndex(Function(p) p.Id = activeId)
            If activeIndex >= 0 Then _selectedIndex = activeIndex
        End If

        SetClientSizeAndCenter()
        BuildTiles()
    End Sub

    Private Sub SetClientSizeAndCenter()
        ' At least one row is reserved even with no profiles, leaving room for the empty-state
        ' message. With 4 profiles: rowCount = Ceiling(4/3) = 2, width = 3*220 + 2*16 + 2*24 =
        ' 740, height = 48 + 48 + 2*200 + 16 + 32 = 544.
        Dim count = Math.Max(_profiles.Count, 1)
        Dim rowCount = CInt(Math.Ceiling(count / TilesPerRow))
        Dim contentWidth = TilesPerRow * TileWidth + (TilesPerRow - 1) * TileGap + OuterPadding * 2
        Dim contentHeight = HeaderHeight + OuterPadding * 2 + (rowCount * TileHeight) + ((rowCount - 1) * TileGap) + FooterHeight
        ClientSize = New Size(contentWidth, contentHeight)

        ' Centred on the primary screen's working area whatever monitor the user is on; with no
        ' border, Width and Height already match the ClientSize just set.
        Dim workArea = Screen.PrimaryScreen.WorkingArea
        Location = New Point(
            workArea.X + (workArea.Width - Width) \ 2,
            workArea.Y + (workArea.Height - Height) \ 2)
    End Sub

    Private Sub BuildTiles()
        ' Each tile owns its thumbnail, so bitmaps from a previous build are disposed before the
        ' list is cleared.
        For Each t In _tiles
            If t.Image IsNot Nothing Then t.Image.Dispose()
        Next
        _tiles.Clear()

        Dim startX = OuterPadding
        Dim startY = HeaderHeight + OuterPadding

        For i As Integer = 0 To _profiles.Count - 1
            ' Row-major layout: profile 4 lands at row 1, column 1, so x = 24 + 1*(220+16) = 260
            ' and y = 72 + 1*(200+16) = 288.
            Dim row = i \ TilesPerRow
            Dim col = i Mod TilesPerRow
            Dim x = startX + col * (TileWidth + TileGap)
            Dim y = startY + row * (TileHeight + TileGap)

            Dim tile = New TileRect() With {
                .Bounds = New Rectangle(x, y, TileWidth, TileHeight),
                .Profile = _profiles(i),
                .Image = LoadThumbnail(_profiles(i))
            }
            _tiles.Add(tile)
        Next
    End Sub

    ''' <summary>
    ''' Prefers the profile's screenshot and falls back to its representative wallpaper; returns
    ''' Nothing when neither names an existing file.
    ''' </summary>
    Private Shared Function LoadThumbnail(p As Profile) As Image
        Dim candidate As String = ""
        If p.HasScreenshot Then
            candidate = p.ScreenshotPath
        Else
            candidate = p.GetRepresentativeWallpaper()
        End If

        If String.IsNullOrEmpty(candidate) OrElse Not File.Exists(candidate) Then Return Nothing

        Try
            ' Reading the file into memory and copying into a new Bitmap keeps no handle open on
            ' the file and yields an image that stays valid after the stream is disposed.
            Dim bytes = File.ReadAllBytes(candidate)
            Using ms As New MemoryStream(bytes)
                Using img = Image.FromStream(ms)
                    Return New Bitmap(img)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim t = Theme.Current
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        Using background = New SolidBrush(t.Surface)
            g.FillRectangle(background, ClientRectangle)
        End Using

        Using borderPen = New Pen(t.Border, 1.0F)
            g.DrawRectangle(borderPen, 0, 0, Width - 1, Height - 1)
        End Using

        Using headerFont = New Font("Segoe UI", 14, FontStyle.Regular)
            Using headerBrush = New SolidBrush(t.TextPrimary)
                g.DrawString("Switch profile", headerFont, headerBrush, OuterPadding, 24)
            End Using
        End Using

        Using hintFont = New Font("Segoe UI", 8.5F)
            Using hintBrush = New SolidBrush(t.TextSecondary)
                Dim hint = "← → ↑ ↓ to navigate, Enter to switch, Esc to close"
                Dim hintSize = g.MeasureString(hint, hintFont)
                g.DrawString(hint, hintFont, hintBrush,
                             Width - OuterPadding - hintSize.Width, 30)
            End Using
        End Using

        For i As Integer = 0 To _tiles.Count - 1
            DrawTile(g, _tiles(i), i)
        Next

        ' Centred between header and footer, in the single row SetClientSizeAndCenter reserved.
        If _tiles.Count = 0 Then
            Using emptyFont = New Font("Segoe UI", 10)
                Using brush = New SolidBrush(t.TextSecondary)
                    Using sf = New StringFormat() With {
                            .Alignment = StringAlignment.Center,
                            .LineAlignment = StringAlignment.Center
                        }
                        g.DrawString("No profiles yet. Open the manager to create one.",
                                     emptyFont, brush,
                                     New Rectangle(0, HeaderHeight, Width, Height - HeaderHeight - FooterHeight),
                                     sf)
                    End Using
                End Using
            End Using
        End If
    End Sub

    Private Sub DrawTile(g As Graphics,
                         tile As TileRect,
                         index As Integer)
        Dim t = Theme.Current
        Dim bounds = tile.Bounds
        ' Selection and hover can apply to the same tile: hover changes only the fill, selection
        ' only the border.
        Dim selected = index = _selectedIndex
        Dim hovered = index = _hoverIndex
        ' Read from the manager at paint time, not captured when the picker opened.
        Dim isActive = tile.Profile.Id = _manager.ActiveProfileId

        Dim fillColor = If(hovered, t.SurfaceAlt, t.Surface)
        Using fillBrush = New SolidBrush(fillColor)
            g.FillRectangle(fillBrush, bounds)
        End Using

        Dim borderColor = t.Border
        Dim borderWidth = 1
        If selected Then
            borderColor = t.Accent
            borderWidth = 2
        End If
        Using borderPen = New Pen(borderColor, borderWidth)
            ' A pen strokes centred on the path, so shifting by half its width and shrinking by
            ' the full width keeps the stroke inside the tile: a 2 px border is drawn at X+1, Y+1
            ' with size 218x198.
            Dim inset = CSng(borderWidth / 2)
            g.DrawRectangle(borderPen,
                            bounds.X + inset, bounds.Y + inset,
                            bounds.Width - borderWidth, bounds.Height - borderWidth)
        End Using

        Dim pad = 8
        ' Leaves 50 px under the thumbnail for the name and meta lines; for the default tile this
        ' is 204x134.
        Dim thumbRect = New Rectangle(
            bounds.X + pad,
            bounds.Y + pad,
            bounds.Width - pad * 2,
            bounds.Height - pad * 2 - 50)

        Using thumbBg = New SolidBrush(t.SurfaceAlt)
            g.FillRectangle(thumbBg, thumbRect)
        End Using

        If tile.Image IsNot Nothing Then
            Dim srcImage = tile.Image
            ' Fit-inside scaling: take the full width, then shrink to full height if too tall. A
            ' 1920x1080 image gives drawH = CInt(204/1.78) = 115, which fits in 134, so it is
            ' drawn 204x115 and shifted 9 px down to centre it.
            Dim ratio = srcImage.Width / srcImage.Height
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
            g.DrawImage(srcImage,
                        New Rectangle(drawX, drawY, drawW, drawH))
        Else
            Using phFont = New Font("Segoe UI", 8.5F)
                Using phBrush = New SolidBrush(t.TextSecondary)
                    Using sf = New StringFormat() With {
                            .Alignment = StringAlignment.Center,
                            .LineAlignment = StringAlignment.Center
                        }
                        g.DrawString("(no preview)", phFont, phBrush, thumbRect, sf)
                    End Using
                End Using
            End Using
        End If

        Dim nameRect = New Rectangle(
            bounds.X + pad,
            thumbRect.Bottom + 6,
            bounds.Width - pad * 2,
            18)

        Using nameFont = New Font("Segoe UI Semibold", 9.5F)
            Using nameBrush = New SolidBrush(t.TextPrimary)
                Using sf = New StringFormat() With {
                        .Trimming = StringTrimming.EllipsisCharacter,
                        .FormatFlags = StringFormatFlags.NoWrap
                    }
                    g.DrawString(tile.Profile.Name, nameFont, nameBrush, nameRect, sf)
                End Using
            End Using
        End Using

        Dim metaText As String
        ' Being the active profile takes precedence over any last-used text.
        If isActive Then
            metaText = "● Active"
        ElseIf tile.Profile.LastUsed = Nothing Then
            metaText = "Never used"
        Else
            metaText = "Last used " & FormatRelativeTime(tile.Profile.LastUsed)
        End If

        Dim metaRect = New Rectangle(
            bounds.X + pad,
            nameRect.Bottom + 2,
            bounds.Width - pad * 2,
            16)

        Using metaFont = New Font("Segoe UI", 8.5F)
            Dim metaColor = If(isActive, t.Accent, t.TextSecondary)
            Using metaBrush = New SolidBrush(metaColor)
                Using sf = New StringFormat() With {
                        .Trimming = StringTrimming.EllipsisCharacter,
                        .FormatFlags = StringFormatFlags.NoWrap
                    }
                    g.DrawString(metaText, metaFont, metaBrush, metaRect, sf)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A future time gives a negative delta and reads "just now". CInt rounds, so 90 seconds reads
    ''' "2 min ago"; seven days or more shows day and short month in the current culture.
    ''' </summary>
    Private Shared Function FormatRelativeTime(d As DateTime) As String
        Dim delta = DateTime.Now - d
        If delta.TotalSeconds < 60 Then Return "just now"
        If delta.TotalMinutes < 60 Then Return $"{CInt(delta.TotalMinutes)} min ago"
        If delta.TotalHours < 24 Then Return $"{CInt(delta.TotalHours)} hr ago"
        If delta.TotalDays < 7 Then Return $"{CInt(delta.TotalDays)} d ago"
        Return d.ToString("d MMM")
    End Function

    ''' <summary>
    ''' Repaints only when the hovered tile changes, not on every move.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        Dim idx = HitTest(e.Location)
        If idx <> _hoverIndex Then
            _hoverIndex = idx
            Cursor = If(idx >= 0, Cursors.Hand, Cursors.Default)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        If _hoverIndex >= 0 Then
            _hoverIndex = -1
            Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button acts; a left click on empty space cancels like Esc.
    ''' </summary>
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Dim idx = HitTest(e.Location)
            If idx >= 0 Then
                CommitSelection(idx)
            Else
                DialogResult = DialogResult.Cancel
                Close()
            End If
        End If
    End Sub

    Private Function HitTest(pt As Point) As Integer
        For i As Integer = 0 To _tiles.Count - 1
            Dim t = _tiles(i)
            If t.Bounds.Contains(pt) Then Return i
        Next
        Return -1
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Escape
                DialogResult = DialogResult.Cancel
                Close()
            Case Keys.Enter, Keys.Space
                ' The range check covers the empty list, where _selectedIndex is 0 but no tile
                ' exists.
                If _selectedIndex >= 0 AndAlso _selectedIndex < _tiles.Count Then
                    CommitSelection(_selectedIndex)
                End If
            Case Keys.Left : MoveSelection(-1)
            Case Keys.Right : MoveSelection(+1)
            ' Up and Down step a whole row of TilesPerRow indices; MoveSelection clamps rather
            ' than wraps.
            Case Keys.Up : MoveSelection(-TilesPerRow)
            Case Keys.Down : MoveSelection(+TilesPerRow)
            Case Keys.Home
                _selectedIndex = 0
                Invalidate()
            Case Keys.End
                _selectedIndex = Math.Max(0, _tiles.Count - 1)
                Invalidate()
        End Select
        MyBase.OnKeyDown(e)
    End Sub

    Private Sub MoveSelection(delta As Integer)
        ' Example: with 5 tiles and the selection at 2, Down gives 5, clamped to 4; Up from 1
        ' gives -2, clamped to 0. Nothing repaints when the clamped index is unchanged.
        If _tiles.Count = 0 Then Return
        Dim newIndex = _selectedIndex + delta
        If newIndex < 0 Then newIndex = 0
        If newIndex >= _tiles.Count Then newIndex = _tiles.Count - 1
        If newIndex <> _selectedIndex Then
            _selectedIndex = newIndex
            Invalidate()
        End If
    End Sub

    Private Sub CommitSelection(idx As Integer)
        ' Out-of-range indices are ignored, leaving SelectedProfile Nothing and the form open.
        If idx < 0 OrElse idx >= _tiles.Count Then Return
        SelectedProfile = _tiles(idx).Profile
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Losing activation, for instance to a click in another window, closes the picker as a cancel;
    ''' the Visible check skips this when the form is not shown.
    ''' </summary>
    Protected Overrides Sub OnDeactivate(e As EventArgs)
        MyBase.OnDeactivate(e)
        If Visible Then
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub
End Class
