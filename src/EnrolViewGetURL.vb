''' <summary>
''' Shows an enrolment step where the user confirms or edits the enrolment URL, pre-filled from
''' Ini.EnrolURL, under an optional red message. The constructor fills the text and creates the two
''' toolbar buttons, and layoutcontrols stacks the message, label and URL box from the top margin.
''' OK (or Enter in the URL box) stores the edited URL back into Ini.EnrolURL and moves on to
''' EnrolViewAuth. Cancel returns to TokenView. Each switch passes this form's Left and Top to
''' SoftTokenTray.SwitchView.
''' </summary>
Public Class EnrolViewGetURL

    Public WithEvents evguCancel As CButtonLib.CButton
    Public WithEvents evguOk As CButtonLib.CButton
    Dim app As SoftTokenTray = SoftTokenTray.GetInstance

    '-----------------------------------------------------------------------------
    Public Sub New(Optional message As String = Nothing)

        InitializeComponent()

        ' A null message keeps the designer text, so the caller can leave the message area
        ' unchanged by omitting the argument.
        If message IsNot Nothing Then
            evumessage.Text = message
        End If

        ' AutoSize is turned off so the 200-pixel full-width area set in layoutcontrols holds and
        ' long messages wrap inside it instead of resizing the label.
        evumessage.AutoSize = False
        evulabel.Text = Ini.StrGetURL
        evguUrl.Text = Ini.EnrolURL

        evguCancel = Buttons.CreateToolbarButton(Me, Ini.StrButtonCancel)
        evguOk = Buttons.CreateToolbarButton(Me, Ini.StrButtonOK)

    End Sub
    '-----------------------------------------------------------------------------
    Sub layoutcontrols()

        Log("EVU: layout: begin")

        Height = 300

        app.PositionFullWidth(evumessage, Me, SoftTokenTray.TB, 200)
        evumessage.ForeColor = Color.Red
        evumessage.TextAlign = ContentAlignment.TopLeft

        ' Each control's top is the previous control's top plus its Height plus a 10-pixel gap, so
        ' the stack follows whatever heights PositionFullWidth has just applied.
        app.PositionFullWidth(evulabel, Me, SoftTokenTray.TB + evumessage.Height + 10, 80)
        evulabel.TextAlign = ContentAlignment.TopLeft

        app.PositionFullWidth(evguUrl, Me, SoftTokenTray.TB + evumessage.Height + 10 + evulabel.Height + 10, 80)

        ' The final height replaces the 300 set above. It adds the three control heights to the
        ' top margin, the button band BH and 40 more pixels. For example, with heights 200, 80 and
        ' 80 the form becomes TB + BH + 400.
        Height = SoftTokenTray.TB + evumessage.Height + evulabel.Height + evguUrl.Height + SoftTokenTray.BH + 40


        app.PositionToolbarButtonLeft(evguCancel, Me)
        app.PositionToolbarButtonRight(evguOk, Me)

        Log("EVU: layout: end")

    End Sub
    '-----------------------------------------------------------------------------
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keydata As Keys) As Boolean

        ' Escape is only logged here and never reaches MyBase.ProcessCmdKey; every other key goes
        ' through normal handling.
        If msg.WParam.ToInt32 = Keys.Escape Then
            Log("EVA: ProcessCmdKey: Escape pressed")
        Else
            Return MyBase.ProcessCmdKey(msg, keydata)
        End If

    End Function
    '-----------------------------------------------------------------------------
    Private Sub evgu_cancelclicked(sender As Object, e As MouseEventArgs) Handles evguCancel.Click

        Log("EVGU: cancelclicked: begin")
        Dim frm As Form = New TokenView
        SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        Log("EVGU: cancelclicked: end")
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub evgu_okclicked(sender As Object, e As MouseEventArgs) Handles evguOk.Click

        Log("EVGU: okclicked: begin")
        ' The edited URL is saved before the view switch, so the next time this form is built its
        ' constructor shows the last value entered.
        Ini.EnrolURL = evguUrl.Text
        Dim frm As Form = New EnrolViewAuth
        SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        Log("EVGU: okclicked: end")
    End Sub
    '-----------------------------------------------------------------------------
    Private Sub evgu_keypressed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles evguUrl.KeyPress
        If (e.KeyChar = ControlChars.Cr) Then
            Log("EVGU: keypressed: ENTER")
            ' The handler ignores its arguments, so passing Nothing runs the same
            ' save-and-continue path as clicking OK.
            evgu_okclicked(Nothing, Nothing)
        End If
    End Sub
End Class
