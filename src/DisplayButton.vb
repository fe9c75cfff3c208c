' Paints a display-choice tile using CandyButton's state flags, colours and RoundedRect, but
' replaces the whole face: a large icon centred near the top, a label in a band along the bottom,
' and a selected state that overrides the fill and thickens the border. Setting IsSelected
' repaints the tile at once.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class DisplayButton
    Inherits CandyButton

    ' DisplayButton reuses CandyButton's fill/border/hover logic with
    ' a centered vertical layout and a selected highlight for display switching.

    Private _isSelected As Boolean = False

    ''' <summary>
    ''' The empty constructor still runs CandyButton's constructor implicitly, so the paint styles
    ''' and default colours are inherited.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            ' The tile repaints on every set, even when the value is unchanged.
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(pe As PaintEventArgs)
        Dim g As Graphics = pe.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        Dim rect As New Rectangle(0, 0, Width - 1, Height - 1)
        Using path As GraphicsPath = RoundedRect(rect, CornerRadius)
            Dim fill As Color = ColorUp
            If Not Enabled Then
                fill = ColorDisabled
            ElseIf _pressed Then
                fill = ColorDown
            ElseIf _hovering Then
                fill = ColorHover
            End If

            ' The selected state overrides every other state, including disabled, with a fixed
            ' blue, so hovering or pressing no longer changes the fill of a selected tile.
            If _isSelected Then
                fill = Color.FromArgb(0, 140, 220)
            End If

            Using brush As New SolidBrush(fill)
                g.FillPath(brush, path)
            End Using
            ' Selected tiles get a 2-pixel white border; all others get a 1-pixel BorderColor
            ' border.
            Dim borderW As Single = If(_isSelected, 2.0F, 1.0F)
            Dim borderC As Color = If(_isSelected, Color.White, BorderColor)
            Using pen As New Pen(borderC, borderW)
                g.DrawPath(pen, path)
            End Using
        End Using

        If IconImage IsNot Nothing Then
            ' The icon side is Height-34 clamped to the range 32 to 56, placed 10 pixels from the
            ' top. A height of 100 is capped at 56, a height of 80 gives 46, and the default
            ' height of 42 gives 8, which is raised to 32.
            Dim iconSize As Integer = Math.Max(32, Math.Min(Height - 34, 56))
            Dim iconRect As New Rectangle((Width - iconSize) \ 2, 10, iconSize, iconSize)
            g.DrawImage(IconImage, iconRect)
        End If

        Dim textColor As Color = If(Enabled, ForeColor, Color.FromArgb(120, 120, 120))
        ' The label band is 22 pixels high and ends 4 pixels above the bottom. This override
        ' ignores VerticalLayout and always uses this layout.
        Dim textRect As New Rectangle(4, Height - 26, Width - 8, 22)
        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using textBrush As New SolidBrush(textColor)
                g.DrawString(Text, Font, textBrush, textRect, sf)
            End Using
        End Using
    End Sub

End Class
