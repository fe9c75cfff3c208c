' Draws a Button entirely by itself: a rounded, filled and bordered shape, then an optional icon
' and centred text, arranged either side by side or with the icon above the text. The fill colour
' depends on whether the button is enabled, pressed or hovered. The mouse overrides set two
' protected flags and call Invalidate, and OnPaint reads those flags on the next repaint.
' RoundedRect builds the outline that both the fill and the border use. It is protected so that a
' subclass painting its own face can reuse it along with the flags.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class CandyButton
    Inherits Button

    ' Custom-painted button with solid fills, rounded corners,
    ' anti-aliased borders, optional icon, and optional vertical label layout.

    Protected _hovering As Boolean = False
    ''' <summary>
    ''' _pressed is set only for the left mouse button and is cleared on any mouse up or on leaving
    ''' the control; when painting, it takes priority over _hovering.
    ''' </summary>
    Protected _pressed As Boolean = False

    ''' <summary>
    ''' The state colours are read only at paint time, and setting them does not call Invalidate, so
    ''' a change shows on the next repaint.
    ''' </summary>
    Public Property ColorUp As Color = Color.FromArgb(70, 70, 70)
    Public Property ColorHover As Color = Color.FromArgb(95, 95, 95)
    Public Property ColorDown As Color = Color.FromArgb(55, 55, 55)
    Public Property ColorDisabled As Color = Color.FromArgb(45, 45, 45)
    Public Property BorderColor As Color = Color.FromArgb(120, 120, 120)
    ''' <summary>
    ''' RoundedRect clamps this radius to half the shorter side, so a large value gives a pill shape
    ''' instead of failing.
    ''' </summary>
    Public Property CornerRadius As Integer = 8
    ''' <summary>
    ''' Dispose disposes the image assigned here together with the button.
    ''' </summary>
    Public Property IconImage As Image = Nothing
    Public Property VerticalLayout As Boolean = False

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint routes all drawing through OnPaintBackground, which
        ' shows the parent at the corners behind the transparent back colour, and OnPaint. Double
        ' buffering avoids flicker on hover and press repaints.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.SupportsTransparentBackColor, True)

        ' Flat style with zero border width and visual-style back colour turned off keep the base
        ' Button's own frame and themed background out of the custom look.
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        UseVisualStyleBackColor = False
        BackColor = Color.Transparent
        Cursor = Cursors.Hand
        ForeColor = Color.FromArgb(235, 235, 235)
        Font = New Font("Segoe UI", 10, FontStyle.Bold)
        Height = 42
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _hovering = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _hovering = False
        ' Leaving also clears _pressed, so dragging off a held button drops the pressed look, and
        ' coming back while still holding the button does not restore it.
        _pressed = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _pressed = True
            Invalidate()
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _pressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        ' Enabled has no flag of its own; OnPaint reads it directly, so a repaint is needed to
        ' switch to or from ColorDisabled.
        Invalidate()
        MyBase.OnEnabledChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(pe As PaintEventArgs)
        Dim g As Graphics = pe.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' One pixel is taken off the width and height so the one-pixel border stays inside the
        ' client area; for example, a 100x42 button is outlined on a 99x41 rectangle.
        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)
        Using path As GraphicsPath = RoundedRect(rect, CornerRadius)
            Dim fill As Color = ColorUp
            ' The order of checks is disabled, then pressed, then hover, then ColorUp, so a
            ' disabled button under the mouse still paints ColorDisabled.
            If Not Enabled Then
                fill = ColorDisabled
            ElseIf _pressed Then
                fill = ColorDown
            ElseIf _hovering Then
                fill = ColorHover
            End If

            Using brush As New SolidBrush(fill)
                g.FillPath(brush, path)
            End Using
            Using pen As New Pen(BorderColor)
                g.DrawPath(pen, path)
            End Using
        End Using

        ' Disabled text uses a fixed grey, whatever ForeColor is set to.
        Dim textColor As Color = If(Enabled, ForeColor, Color.FromArgb(120, 120, 120))

        If VerticalLayout Then
            Dim textRect As Rectangle
            If IconImage IsNot Nothing Then
                ' The icon side is Height-24 clamped to the range 16 to 32. The default height of
                ' 42 gives 18, a height of 70 is capped at 32, and a height of 30 gives 6, which
                ' is raised to 16.
                Dim iconSize As Integer = Math.Max(16, Math.Min(Height - 24, 32))
                Dim iconRect As New Rectangle((Width - iconSize) \ 2, 6, iconSize, iconSize)
                g.DrawImage(IconImage, iconRect)
                ' The text takes a 20-pixel band ending 2 pixels above the bottom edge, with
                ' 4-pixel side margins, whether or not an icon is drawn.
                textRect = New Rectangle(4, Height - 22, Width - 8, 20)
            Else
                textRect = New Rectangle(4, Height - 22, Width - 8, 20)
            End If
            Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Using textBrush As New SolidBrush(textColor)
                    g.DrawString(Text, Font, textBrush, textRect, sf)
                End Using
            End Using
            ' Returning here stops the horizontal layout below from drawing the text a second
            ' time.
            Return
        End If

        ' Without an icon, the text area starts 6 pixels in; with one, it starts after an 8-pixel
        ' margin, the icon and a 6-pixel gap.
        Dim iconReserve As Integer = 6
        If IconImage IsNot Nothing Then
            ' The icon side is Height-10 clamped to the range 16 to 28. At the default height of
            ' 42, the value 32 is capped to 28, so iconReserve becomes 8+28+6 = 42.
            Dim iconSize As Integer = Math.Max(16, Math.Min(Height - 10, 28))
            Dim iconRect As New Rectangle(8, (Height - iconSize) \ 2, iconSize, iconSize)
            g.DrawImage(IconImage, iconRect)
            iconReserve = 8 + iconSize + 6
        End If

        ' The text is centred in the remaining width minus a 6-pixel right margin, so with an icon
        ' it centres in the space to the right of the icon rather than on the whole button.
        Dim textRectHorizontal As New Rectangle(iconReserve, 0, Width - iconReserve - 6, Height)
        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using textBrush As New SolidBrush(textColor)
                g.DrawString(Text, Font, textBrush, textRectHorizontal, sf)
            End Using
        End Using
    End Sub

    Protected Function RoundedRect(r As Rectangle, radius As Integer) As GraphicsPath
        ' The radius is clamped between 0 and half the shorter side. For a 99x41 rectangle, a
        ' radius of 8 stays 8, a radius of 30 becomes 20 (41\2), and a negative radius becomes 0.
        radius = Math.Max(0, Math.Min(radius, Math.Min(r.Width, r.Height) \ 2))
        Dim d As Integer = radius * 2
        Dim path As New GraphicsPath()

        ' The four corner arcs of diameter d run clockwise from the top-left corner at 180
        ' degrees, and CloseFigure closes the outline with the straight edges between them; a zero
        ' radius falls back to a plain rectangle.
        If radius > 0 Then
            path.AddArc(r.X, r.Y, d, d, 180, 90)
            path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
            path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
            path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
            path.CloseFigure()
        Else
            path.AddRectangle(r)
        End If

        ' The caller owns the returned path and disposes it, as OnPaint does with Using.
        Return path
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' This runs only when disposing is true; the property is also cleared, so the disposed
            ' image is never drawn again.
            If IconImage IsNot Nothing Then
                IconImage.Dispose()
                IconImage = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
