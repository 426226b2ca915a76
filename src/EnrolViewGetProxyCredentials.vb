' Collects a proxy username and password, stores them as the shared proxy credentials and moves on
' to the enrolment authentication view, or returns to the token view on cancel. The constructor
' fills the label texts and measures the labels; layoutcontrols then stacks the message, heading
' and two label/textbox rows and sizes the form, so it must run after construction. OK, Enter in
' the password box and Cancel each replace this form through SoftTokenTray.SwitchView at the same
' screen position.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports CButtonLib

Public Class EnrolViewGetProxyCredentials
    Dim app As SoftTokenTray = SoftTokenTray.GetInstance()

    Public WithEvents evgpcCancel As CButtonLib.CButton
    Public WithEvents evgpcOk As CButtonLib.CButton
    Dim pivot As Integer

    ''' <summary>
    ''' When a message is given, it replaces the designer text of the message area, which
    ''' layoutcontrols later colors red.
    ''' </summary>
    Public Sub New(Optional ByVal message As String = Nothing)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        If message IsNot Nothing Then
            evgpc_message.Text = message
        End If
        evgpc_message.AutoSize = False
        evgpc_label.Text = Ini.StrGetProxyCredentials
        evgpc_username_label.Text = Ini.StrUsername
        evgpc_password_label.Text = Ini.StrPassword
        evgpc_username.Text = ""
        evgpc_password.Text = ""

        ' pivot ends as the width of the wider of the two row labels in the label font, plus 1.5
        ' times SoftTokenTray.SB, converted back to Integer. Both PositionTwins calls use it, so
        ' the text boxes line up. For example, widths of 58 and 71 give 71 + 1.5·SB.
        pivot = 0
        For Each l As Label In {evgpc_username_label, evgpc_password_label}
            Dim s As Integer = TextRenderer.MeasureText(l.Text, Ini.ffLabel).Width
            If s > pivot Then
                pivot = s
            End If
        Next
        pivot += SoftTokenTray.SB * 1.5
        SoftTokenCommon.Log("EVA: NEW: pivot: " & pivot.ToString())

        ' Create the buttons (not show)
        evgpcCancel = Buttons.CreateToolbarButton(Me, Ini.StrButtonCancel)
        ' Both toolbar buttons join the form's controls now, but layoutcontrols is what places
        ' them.
        evgpcOk = Buttons.CreateToolbarButton(Me, Ini.StrButtonOK)
    End Sub
    Public Sub layoutcontrols()
        SoftTokenCommon.Log("EVU: layout: begin")
        Me.Height = 300
        app.PositionFullWidth( _
                                evgpc_message,
                                Me,
                                SoftTokenTray.TB,
                                200
                        )
        evgpc_message.ForeColor = Color.Red
        evgpc_message.TextAlign = ContentAlignment.TopLeft
        ' Each row's top is TB plus the heights of all rows above it plus a 10-pixel gap after
        ' each of them, so a taller message pushes every row below it down.
        app.PositionFullWidth( _
                                evgpc_label,
                                Me,
                                SoftTokenTray.TB + evgpc_message.Height + 10,
                                80
                        )
        evgpc_label.TextAlign = ContentAlignment.TopLeft

        app.PositionTwins( _
                            evgpc_username_label,
                            evgpc_username,
                            Me,
                            SoftTokenTray.TB + evgpc_message.Height + 10 + evgpc_label.Height + 10,
                            80,
                            pivot
                    )

        app.PositionTwins( _
                            evgpc_password_label,
                            evgpc_password,
                            Me,
                            SoftTokenTray.TB + evgpc_message.Height + 10 + evgpc_label.Height + 10 + evgpc_username_label.Height + 10,
                            80,
                            pivot
                    )

        ' The final height adds TB, the four row heights, the button height BH and 60 pixels to
        ' cover the gaps and the bottom margin.
        Me.Height = SoftTokenTray.TB + evgpc_message.Height + evgpc_label.Height + evgpc_username_label.Height + evgpc_password_label.Height + SoftTokenTray.BH + 60

        ' The toolbar buttons are positioned only after the final height has been set.
        app.PositionToolbarButtonLeft(evgpcCancel, Me)
        app.PositionToolbarButtonRight(evgpcOk, Me)
        SoftTokenCommon.Log("EVU: layout: end")
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keydata As Keys) As Boolean
        ' Escape is detected through the message's WParam rather than keydata. It is only logged;
        ' the base handler is skipped and the function falls through to return False.
        If (msg.WParam.ToInt32 = Keys.Escape) Then
            SoftTokenCommon.Log("EVGPC: ProcessCmdKey: Escape pressed")
        Else
            Return MyBase.ProcessCmdKey(msg, keydata)
        End If
    End Function

    Private Sub evgpc_cancelclicked(sender As Object, e As MouseEventArgs) Handles evgpcCancel.Click
        SoftTokenCommon.Log("EVGPC: cancelclicked: begin")
        Dim f As Form = New TokenView()
        SoftTokenTray.SwitchView(f, Me.Left, Me.Top, False)
        SoftTokenCommon.Log("EVGPC: cancelclicked: end")
    End Sub

    Private Sub evgpc_okclicked(sender As Object, e As MouseEventArgs) Handles evgpcOk.Click
        SoftTokenCommon.Log("evgpc: okclicked: begin")
        Dim username As String = evgpc_username.Text
        Dim password As String = evgpc_password.Text
        Dim domain As String = Nothing
        Dim i As Integer = username.IndexOf("@")
        Dim j As Integer = username.IndexOf("\")
        SoftTokenCommon.Log("evgpc: okclicked: username:" & username)
        If i >= 0 Then ' domain in username
            SoftTokenCommon.Log("evgpc: okclicked: @ found")
            domain = username.Substring(i + 1)
            username = username.Substring(0, i)
        ElseIf j >= 0 Then
            SoftTokenCommon.Log("evgpc: okclicked: \ found")
            domain = username.Substring(0, j)
            username = username.Substring(j + 1)
        Else
            SoftTokenCommon.Log("evgpc: okclicked: no domain info in username")
        End If
        ' Without a domain, the two-argument NetworkCredential is used. Either way, the result is
        ' stored in Ini.proxycredentials before the view switches to EnrolViewAuth.
        If domain IsNot Nothing Then
            SoftTokenCommon.Log("evgpc: okclicked: using credentials: username:" & username & " domain:" & domain)
            Ini.proxycredentials = New System.Net.NetworkCredential(username, password, domain)
        Else
            SoftTokenCommon.Log("evgpc: okclicked: using credentials: username:" & username)
            Ini.proxycredentials = New System.Net.NetworkCredential(username, password)
        End If
        Dim f As Form = New EnrolViewAuth()
        SoftTokenTray.SwitchView(f, Me.Left, Me.Top, False)
        SoftTokenCommon.Log("evgpc: okclicked: end")
    End Sub
    Private Sub evgpc_keypressed(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles evgpc_password.KeyPress
        ' Enter in the password box acts as OK; the OK handler uses neither sender nor event
        ' arguments, so Nothing is passed for both.
        If e.KeyChar = ControlChars.Cr Then
            SoftTokenCommon.Log("EVGPC: keypressed: ENTER")
            Call evgpc_okclicked(Nothing, Nothing)
        End If
    End Sub

End Class
