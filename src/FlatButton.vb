' Draws a button entirely by itself so that it can show flat, theme-coloured states. Mouse and
' property overrides only update flags or values and call Invalidate, and OnPaint reads that state
' on each repaint. OnPaint first covers the client area with the parent's colour, then fills and
' optionally outlines a rounded path from RoundedRect in a theme colour, then draws centred text.
' OnPaintBackground is empty, so OnPaint is the only thing that draws.
Imports System.Drawing.Drawing2D

''' <summary>
''' Owner-drawn button styled to match modern flat application chrome
''' (Visual Studio dialogs, Office backstage, etc). Primary/accent buttons
''' render with a filled accent color; secondary buttons render with a subtle
''' surface/border against whatever background they sit on. Unlike Button
''' subclasses that only override OnPaint, this class fully owns its
''' background.
''' </summary>
Public Class FlatButton
    Inherits Button

    ''' <summary>
    ''' Hover and press flags are set by the mouse overrides and read only by OnPaint to choose the
    ''' state colour.
    ''' </summary>
    Private _isHovered As Boolean
    Private _isPressed As Boolean
    Private _isPrimary As Boolean
    ''' <summary>
    ''' Radius in pixels. The setter clamps it to zero or more, and zero makes RoundedRect return a
    ''' plain rectangle.
    ''' </summary>
    Private _cornerRadius As Integer = 3

    Public Sub New()
        ' UserPaint lets us draw every pixel; AllPaintingInWmPaint +
        ' OptimizedDoubleBuffer kills flicker on hover transitions.
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        FlatStyle = System.Windows.Forms.FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        Cursor = Cursors.Hand
    End Sub

    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.Category("Appearance")>
    Public Property IsPrimary As Boolean
        Get
            Return _isPrimary
        End Get
        Set(value As Boolean)
            _isPrimary = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(3)>
    <System.ComponentModel.Category("Appearance")>
    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            ' A negative value such as -5 is stored as 0, which gives square corners.
            _cornerRadius = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _isHovered = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isHovered = False
        ' Press is cleared on leave as well, so a press that is dragged off the button does not
        ' keep the pressed colour.
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        _isPressed = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics

        ' Fill background with the parent's color so the corners outside
        ' the rounded rect blend into whatever surface we sit on.
        Dim parentBack As Color
        ' With no parent, the theme background is used. If either source throws,
        ' SystemColors.Control is used instead. The corners outside the rounded path keep this
        ' colour.
        Try
            parentBack = If(Parent IsNot Nothing, Parent.BackColor, Theme.Current.Background)
        Catch
            parentBack = SystemColors.Control
        End Try
        Using backBrush As New SolidBrush(parentBack)
            g.FillRectangle(backBrush, ClientRectangle)
        End Using

        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit

        Dim t As Theme
        ' If Theme.Current throws, painting goes on with the light theme instead of failing.
        Try
            t = Theme.Current
        Catch
            t = Theme.BuildLight()
        End Try

        Dim fill As Color
        Dim textColor As Color
        ' Color.Empty means no outline. Only the secondary branches assign a border, so primary
        ' buttons are drawn without one.
        Dim border As Color = Color.Empty

        ' Disabled is checked first, so hover and press have no effect on a disabled button. When
        ' enabled, pressed wins over hovered.
        If Not Enabled Then
            If _isPrimary Then
                ' A disabled primary button should look dimmed, not accented
                fill = If(t.IsDark,
                          Color.FromArgb(60, t.Accent),
                          ControlPaint.Light(t.Accent, 0.7F))
                textColor = If(t.IsDark, t.TextDisabled, Color.FromArgb(200, 255, 255, 255))
            Else
                fill = t.SurfaceAlt
                textColor = t.TextDisabled
                border = t.Border
            End If
        ElseIf _isPrimary Then
            If _isPressed Then
                fill = t.AccentPressed
            ElseIf _isHovered Then
                fill = t.AccentHover
            Else
                fill = t.Accent
            End If
            textColor = t.OnAccent
        Else
            If _isPressed Then
                fill = t.ButtonPressed
            ElseIf _isHovered Then
                fill = t.ButtonHover
            Else
                fill = t.ButtonBackground
            End If
            textColor = t.TextPrimary
            border = t.ButtonBorder
        End If

        ' The rectangle is one pixel smaller than the control so the one-pixel border at the right
        ' and bottom stays inside the client area. For example, a 75x23 button gives a path from 0
        ' to 74 horizontally.
        Using path As GraphicsPath = RoundedRect(New Rectangle(0, 0, Width - 1, Height - 1), _cornerRadius)
            Using fillBrush As New SolidBrush(fill)
                g.FillPath(fillBrush, path)
            End Using
            If border <> Color.Empty Then
                Using borderPen As New Pen(border, 1.0F)
                    g.DrawPath(borderPen, path)
                End Using
            End If
        End Using

        ' Draw centered text; use TextRenderer so ClearType antialias works
        Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or
                                        TextFormatFlags.VerticalCenter Or
                                        TextFormatFlags.NoPrefix Or
                                        TextFormatFlags.EndEllipsis
        ' NoPrefix shows an ampersand as text rather than as a mnemonic underline. EndEllipsis
        ' cuts off long captions with an ellipsis inside the client rectangle.
        TextRenderer.DrawText(g, Text, Font, ClientRectangle, textColor, flags)
    End Sub

    ''' <summary>
    ''' Skipping base background painting is safe because OnPaint fills the whole client rectangle
    ''' before anything else.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        ' Intentionally empty - we fully own the draw surface in OnPaint.
    End Sub

    Private Shared Function RoundedRect(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        If radius <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If
        ' d is the side of each corner arc's bounding square. The arcs go clockwise from the
        ' top-left, and GraphicsPath joins them with straight edges. With radius 3 and rect
        ' (0,0,74,22), d is 6 and the top-right arc sits in the square starting at x = 68.
        Dim d As Integer = radius * 2
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class
