' Builds rounded outlines for painting and clips windows to rounded shapes. Full, Top and Bottom
' each return a new GraphicsPath traced clockwise from a rectangle and a corner radius, rounding
' all four, the upper two or the lower two corners, then closing the figure. MakeRoundObject
' instead goes through the Win32 region API and late-binds its target, so any object exposing
' Width, Height and Handle can be clipped.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class RoundedRects

    Private Declare Function CreateRoundRectRgn Lib "gdi32" (ByVal X1 As Integer, ByVal Y1 As Integer, _
                                                             ByVal X2 As Integer, ByVal Y2 As Integer, _
                                                             ByVal X3 As Integer, ByVal Y3 As Integer) As Integer

    Private Declare Function SetWindowRgn Lib "user32" (ByVal hWnd As IntPtr, _
                                                        ByVal hRgn As Integer, ByVal bRedraw As Boolean) As Integer

    ''' <summary>
    ''' Shared across every call, these hold the size read on the most recent MakeRoundObject call.
    ''' </summary>
    Private Shared gRoundedObjectHeight As Integer

    Private Shared gRoundedObjectWidth As Integer

    Public Shared Function Full(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath

        Dim gp As GraphicsPath = New GraphicsPath()

        ' Each corner arc is drawn inside a square whose side is the diameter, so radius 5 gives
        ' 10 by 10 corner squares.
        Dim dia As Integer = radius * 2

        ' GraphicsPath joins each segment's end to the next segment's start with a straight line,
        ' so any gap between a line and its arc is bridged.
        gp.AddLine(rect.Left + dia, rect.Top, rect.Right - dia, rect.Top)

        ' The arc starts at -90 degrees and sweeps 90, moving from the top edge down to the right
        ' edge. The later arcs start at 0, 90 and 180 for the remaining corners.
        gp.AddArc(Rectangle.FromLTRB(rect.Right - dia, rect.Top,
                                     rect.Right, rect.Top + dia), -90, 90)

        gp.AddLine(rect.Right, rect.Top + dia, rect.Right, rect.Bottom - dia)

        gp.AddArc(Rectangle.FromLTRB(rect.Right - dia, rect.Bottom - dia,
                                     rect.Right, rect.Bottom), 0, 90)

        gp.AddLine(rect.Right - dia, rect.Bottom, rect.Left + dia, rect.Bottom)

        gp.AddArc(Rectangle.FromLTRB(rect.Left, rect.Bottom - dia,
                                     rect.Left + dia, rect.Bottom), 90, 90)

        gp.AddLine(rect.Left, rect.Bottom - dia, rect.Left, rect.Top + dia)

        gp.AddArc(Rectangle.FromLTRB(rect.Left, rect.Top,
            rect.Left + dia, rect.Top + dia), 180, 90)

        gp.CloseFigure()

        Return gp

    End Function


    ''' <summary>
    ''' Only the upper corners are rounded here; the path runs straight down the right side and back
    ''' along the bottom edge.
    ''' </summary>
    Public Shared Function Top(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath

        Dim gp As GraphicsPath = New GraphicsPath()

        Dim dia As Integer = radius * 2

        gp.AddArc(Rectangle.FromLTRB(rect.Left, rect.Top,
            rect.Left + dia, rect.Top + dia), 180, 90)

        gp.AddLine(rect.Left + dia, rect.Top, rect.Right - dia, rect.Top)

        gp.AddArc(Rectangle.FromLTRB(rect.Right - dia, rect.Top,
                                     rect.Right, rect.Top + dia), -90, 90)

        gp.AddLine(rect.Right, rect.Top + dia, rect.Right, rect.Bottom)

        gp.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom)

        gp.CloseFigure()

        Return gp

    End Function


    ''' <summary>
    ''' Starts with square top corners and rounds only the bottom two.
    ''' </summary>
    Public Shared Function Bottom(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath

        Dim gp As GraphicsPath = New GraphicsPath()

        Dim dia As Integer = radius * 2

        gp.AddLine(rect.Left, rect.Top, rect.Right, rect.Top)
        gp.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom - dia)

        gp.AddArc(Rectangle.FromLTRB(rect.Right - dia, rect.Bottom - dia,
                                     rect.Right, rect.Bottom), 0, 90)

        gp.AddLine(rect.Right - dia, rect.Bottom, rect.Left + dia, rect.Bottom)

        gp.AddArc(Rectangle.FromLTRB(rect.Left, rect.Bottom - dia,
                                     rect.Left + dia, rect.Bottom), 90, 90)

        gp.CloseFigure()

        Return gp

    End Function


    ''' <summary>
    ''' The Object parameter is late-bound, so a target without Width, Height or Handle fails at run
    ''' time, and that failure is caught and logged.
    ''' </summary>
    Public Shared Sub MakeRoundObject(ByRef objObject As Object, ByRef Value As Integer)

        Try
            gRoundedObjectWidth = objObject.Width

            gRoundedObjectHeight = objObject.Height

            ' Value is used as both ellipse width and height, so it acts as a corner diameter:
            ' Value 20 rounds each corner with a 20-pixel ellipse.
            Dim FormRegion As Integer = CreateRoundRectRgn(0, 0, gRoundedObjectWidth, _
                                                           gRoundedObjectHeight, Value, Value)
            ' The True flag makes the window redraw right away. The return values of both API
            ' calls are ignored.
            SetWindowRgn(objObject.Handle, FormRegion, True)
        Catch ex As Exception
            SoftTokenCommon.Log("MakeRound ex: " & ex.Message)
        End Try

    End Sub


End Class
