' Label-like control that paints its Text turned a quarter turn counter-clockwise and centred,
' over a solid BackColor fill.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class VerticalLabel
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = Color.FromArgb(18, 60, 105)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 13, FontStyle.Bold)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias

        Using br As New SolidBrush(BackColor)
            g.FillRectangle(br, ClientRectangle)
        End Using

        ' The saved state lets Restore undo the transform; the origin moves to the centre, and
        ' drawing is then rotated by -90 degrees.
        Dim state As GraphicsState = g.Save()
        g.TranslateTransform(Width / 2.0F, Height / 2.0F)
        g.RotateTransform(-90)

        ' In rotated space, the text box swaps the control's dimensions and is centred on the
        ' origin; for example, a 40x200 control gives a 200x40 box starting at (-100,-20).
        Dim textRect As New RectangleF(-Height / 2.0F, -Width / 2.0F, Height, Width)
        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using br As New SolidBrush(ForeColor)
                g.DrawString(Text, Font, br, textRect, sf)
            End Using
        End Using

        g.Restore(state)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' All painting happens in OnPaint, so a repaint is requested for new Text to show.
        Invalidate()
    End Sub

End Class
