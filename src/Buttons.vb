' Builds CButton controls in two fixed styles, a flat dark-gray button and a gradient toolbar
' button, and toggles how they look when enabled or disabled. Each factory sets the visual
' properties and the shared button font from Ini, then adds the control to the given form, so
' callers only have to position it.
Imports System.Drawing
Imports System.Windows.Forms
Imports CButtonLib

Public Class Buttons

    ''' <summary>
    ''' Two-stop gradient shared by every toolbar button: the first color at position 0 fades into
    ''' the second at position 1.
    ''' </summary>
    Public Shared ToolbarBlend As New CButtonLib.cBlendItems(New Color() {Color.FromArgb(255, 102, 122, 155), Color.FromArgb(255, 1, 35, 89)}, New Single() {0.0F, 1.0F})

    Public Shared Function CreateButton(f As Form, t As String) As CButtonLib.CButton
        Dim b As CButtonLib.CButton
        b = New CButtonLib.CButton
        b.Text = t
        b.FillType = CButtonLib.CButton.eFillType.Solid
        b.ForeColor = Color.Black
        b.TextShadowShow = False
        b.TextShadow = Color.Transparent
        b.BorderColor = Color.White
        b.Corners = New CButtonLib.CornersProperty(4)
        b.BackColor = Color.Transparent
        b.ColorFillSolid = Color.DarkGray
        b.Font = Ini.ffButton
        ' A Nothing form is accepted here and yields a button with no parent; the toolbar factory
        ' below has no such check and needs a form.
        If (f IsNot Nothing) Then
            f.Controls.Add(b)
        End If
        Return b
    End Function

    Public Shared Function CreateToolbarButton(f As Form, t As String) As CButtonLib.CButton
        Dim b As CButtonLib.CButton
        b = New CButtonLib.CButton
        b.Text = t
        b.FillType = CButtonLib.CButton.eFillType.GradientLinear
        b.ForeColor = Color.White
        b.TextShadowShow = False
        b.TextShadow = Color.Transparent
        b.BorderColor = Color.Transparent
        b.Corners = New CButtonLib.CornersProperty(4)
        b.BackColor = Color.Transparent
        b.ColorFillBlend = Buttons.ToolbarBlend
        b.Font = Ini.ffButton
        f.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Disabled plain buttons get light-gray text while disabled toolbar buttons below get dark
    ''' gray; enabled text is white in both.
    ''' </summary>
    Public Shared Sub SetButtonEnabledState(b As CButtonLib.CButton, e As Boolean)
        If e Then
            b.ForeColor = Color.White
            b.Enabled = True
        Else
            b.ForeColor = Color.LightGray
            b.Enabled = False
        End If
    End Sub

    Public Shared Sub SetToolbarButtonEnabledState(b As CButtonLib.CButton, e As Boolean)
        If e Then
            b.ForeColor = Color.White
            b.Enabled = True
        Else
            b.ForeColor = Color.DarkGray
            b.Enabled = False
        End If
    End Sub
End Class
