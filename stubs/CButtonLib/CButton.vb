' Stand-in for the CButtonLib control library, which no package registry serves: a small
' self-painting rounded button with only the members that SoftTokenTray calls.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class CButton
    Inherits Control

    Public Enum eFillType
        Solid
        GradientLinear
    End Enum

    ''' <summary>
    ''' The program's handlers take MouseEventArgs, so the click carries the mouse event.
    ''' </summary>
    Public Shadows Event Click(sender As Object, e As MouseEventArgs)

    Public Property FillType As eFillType = eFillType.Solid
    Public Property ColorFillSolid As Color = Color.White
    Public Property ColorFillBlend As cBlendItems = Nothing
    Public Property BorderColor As Color = Color.Black
    Public Property Corners As New CornersProperty(0)
    Public Property TextShadow As Color = Color.Black
    Public Property TextShadowShow As Boolean = False

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left Then RaiseEvent Click(Me, e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim r As New Rectangle(0, 0, Width - 1, Height - 1)
        Using path As GraphicsPath = RoundedPath(r, Math.Min(Corners.All, Math.Min(Width, Height) \ 2))
            If FillType = eFillType.GradientLinear AndAlso ColorFillBlend IsNot Nothing Then
                Using b As New LinearGradientBrush(r, Color.White, Color.Black, LinearGradientMode.Vertical)
                    b.InterpolationColors = New ColorBlend() With {.Colors = ColorFillBlend.iColor, .Positions = ColorFillBlend.iPoint}
                    g.FillPath(b, path)
                End Using
            Else
                Using b As New SolidBrush(ColorFillSolid)
                    g.FillPath(b, path)
                End Using
            End If
            Using p As New Pen(BorderColor)
                g.DrawPath(p, path)
            End Using
        End Using
        Dim flags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine
        If TextShadowShow Then
            TextRenderer.DrawText(g, Text, Font, New Rectangle(1, 1, Width, Height), TextShadow, flags)
        End If
        TextRenderer.DrawText(g, Text, Font, ClientRectangle, ForeColor, flags)
    End Sub

    Private Shared Function RoundedPath(r As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        If radius <= 0 Then
            path.AddRectangle(r)
            Return path
        End If
        Dim d As Integer = radius * 2
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function
End Class

''' <summary>
''' The corner radius, the same for all four corners.
''' </summary>
Public Class CornersProperty
    Public All As Integer

    Public Sub New(radius As Integer)
        All = radius
    End Sub
End Class

''' <summary>
''' The colours of a linear fill and their positions from 0 to 1.
''' </summary>
Public Class cBlendItems
    Public iColor As Color()
    Public iPoint As Single()

    Public Sub New(colors As Color(), points As Single())
        iColor = colors
        iPoint = points
    End Sub
End Class
