' Paints tool strips and menus from Theme.Current instead of the stock professional colours.
' ThemedToolStripRenderer overrides strip background, border, item highlight, text, separator,
' arrow, image margin and check mark, and ThemedColorTable answers the base renderer's other
' colour lookups with the menu background, hover or border colour. Because every override and
' getter reads Theme.Current at paint time, a theme switch appears on the next repaint without a
' new renderer. Nothing here subscribes to ThemeChanged.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Public Class ThemedToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    Public Property RoundedSelectionRectangles As Boolean = True

    Public Sub New()
        ' Passing the themed table means base-class drawing that isn't overridden here, such as
        ' drop-down backgrounds, also picks up theme colours.
        MyBase.New(New ThemedColorTable())
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using b As New SolidBrush(Theme.Current.MenuBackground)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    ''' <summary>
    ''' Left empty so that no outline is drawn around strips.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim item = e.Item
        ' The rectangle starts at the origin because it is in the item's own coordinates and
        ' covers the whole item.
        Dim rect = New Rectangle(Point.Empty, item.Size)
        ' The highlight shows while the item is hovered or while its submenu is open, so a parent
        ' stays lit as the mouse moves into its drop-down; otherwise nothing is drawn and the
        ' strip background shows through.
        If item.Selected OrElse (TypeOf item Is ToolStripMenuItem AndAlso DirectCast(item, ToolStripMenuItem).DropDown.Visible) Then
            Using b As New SolidBrush(Theme.Current.MenuHover)
                e.Graphics.FillRectangle(b, rect)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' Disabled items take TextDisabled from the main palette, because no menu-specific
        ' disabled colour exists; the base call then draws with whichever colour was set.
        If e.Item.Enabled Then
            e.TextColor = Theme.Current.MenuText
        Else
            e.TextColor = Theme.Current.TextDisabled
        End If
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        Dim r = e.Item.ContentRectangle
        ' Integer division places the line at the vertical middle; for example, Top 0 and Height 7
        ' give y = 3.
        Dim y = r.Top + r.Height \ 2
        Using p As New Pen(Theme.Current.Border)
            ' The line is inset 8 pixels at each end; a content rectangle from Left 0 to Right 100
            ' gives a line from x 8 to x 92.
            e.Graphics.DrawLine(p, r.Left + 8, y, r.Right - 8, y)
        End Using
    End Sub

    Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
        ' The colour is set before the base call so that the base draws submenu arrows in the
        ' secondary text colour.
        e.ArrowColor = Theme.Current.TextSecondary
        MyBase.OnRenderArrow(e)
    End Sub

    Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
        ' Fills the image column with the flat menu background, matching the table's margin
        ' gradient entries.
        Using b As New SolidBrush(Theme.Current.MenuBackground)
            e.Graphics.FillRectangle(b, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemCheck(e As ToolStripItemImageRenderEventArgs)
        Dim r = e.ImageRectangle
        Using checkPen As New Pen(Theme.Current.Accent, 2.0F)
            checkPen.StartCap = LineCap.Round
            checkPen.EndCap = LineCap.Round
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' The check is a three-point polyline inside ImageRectangle; for a 16 by 16 rectangle
            ' at 0,0 it runs from (2,8) down to (7,13) and up to (14,2).
            Dim p1 = New Point(r.Left + 2, r.Top + r.Height \ 2)
            Dim p2 = New Point(r.Left + r.Width \ 2 - 1, r.Bottom - 3)
            Dim p3 = New Point(r.Right - 2, r.Top + 2)
            e.Graphics.DrawLines(checkPen, {p1, p2, p3})
        End Using
    End Sub
End Class

''' <summary>
''' Overrides only the menu, image margin, menu strip, status strip, border and separator colours,
''' and each getter rereads Theme.Current; all other lookups keep the base defaults.
''' </summary>
Friend Class ThemedColorTable
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' This and the five entries after it all return MenuHover, which makes the selected and
    ''' pressed gradients flat and the item border blend into the highlight.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return Theme.Current.MenuHover
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    ''' <summary>
    ''' Begin, middle and end are the same colour, so the margin gradient is flat.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Theme.Current.Border
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientBegin As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientEnd As Color
        Get
            Return Theme.Current.MenuBackground
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder As Color
        Get
            Return Theme.Current.Border
        End Get
    End Property

    ''' <summary>
    ''' Both separator shades use Border, although OnRenderSeparator above draws its own single
    ''' line.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Theme.Current.Border
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Theme.Current.Border
        End Get
    End Property
End Class
