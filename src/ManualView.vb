''' <summary>
''' Lets the user create a token by typing a user ID and a key. layoutcontrols places two label and
''' text-box pairs with fixed offsets from the top margin. OK checks that both fields are non-empty
''' and builds a SoftTokenInfo, then hands it to SoftTokenTray.Env.NewToken. The result string picks
''' the next view: TokenView for "OK1", or ResponseView with the returned response for "OK2". Any
''' other result keeps this form open. Cancel and Escape go back to AddView when manual and
''' secondary enrolment are both allowed, and to TokenView otherwise.
''' </summary>
Public Class ManualView

    Public WithEvents mvcancel As CButtonLib.CButton
    Public WithEvents mvok As CButtonLib.CButton
    Dim app As SoftTokenTray = SoftTokenTray.GetInstance

    '-----------------------------------------------------------------------------
    Public Sub New()

        InitializeComponent()

        mvcancel = Buttons.CreateButton(Me, "Cancel")
        mvok = Buttons.CreateButton(Me, "OK")

        mvdesclabel.Text = "Enter UserID"
        mvseedlabel.Text = "Enter your 13 or 16 character key"

    End Sub
    '-----------------------------------------------------------------------------
    Sub layoutcontrols()

        Log("MV: layout: begin")

        Height = 200

        app.PositionFullWidth(mvdesclabel, Me, SoftTokenTray.TB, 0)
        ' Each text box sits 20 pixels below its label, and the second pair starts 46 pixels down,
        ' leaving a 26-pixel gap after the first text box.
        app.PositionFullWidth(mvdesc, Me, SoftTokenTray.TB + 20, 0)

        app.PositionFullWidth(mvseedlabel, Me, SoftTokenTray.TB + 46, 0)
        app.PositionFullWidth(mvseed, Me, SoftTokenTray.TB + 66, 0)

        app.PositionToolbarButtonLeft(mvcancel, Me)
        app.PositionToolbarButtonRight(mvok, Me)

        Log("MV: layout: end")

    End Sub
    '-----------------------------------------------------------------------------
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keydata As Keys) As Boolean

        If msg.WParam.ToInt32 = Keys.Escape Then
            Log("MV: ProcessCmdKey: Escape pressed")
            mv_cancelclicked(Nothing, Nothing)
            ' Returning True marks Escape as handled, so it is not also processed by the base
            ' form.
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keydata)
        End If

    End Function
    '-----------------------------------------------------------------------------
    Private Sub mv_cancelclicked(sender As Object, e As MouseEventArgs) Handles mvcancel.Click

        Log("MV: cancelclicked: begin")

        Dim frm As Form

        ' AddView is chosen only when both Ini flags are true; if either is false, Cancel goes
        ' straight to TokenView.
        If Ini.bAllowManual And Ini.bAllowSecEnrol Then
            frm = New AddView
            SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        Else
            frm = New TokenView
            SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        End If

        Log("MV: cancelclicked: end")

    End Sub
    '-----------------------------------------------------------------------------
    Private Sub mv_okclicked(sender As Object, e As MouseEventArgs) Handles mvok.Click

        Log("MV: okclicked: begin")

        Dim desc As String = mvdesc.Text
        Dim seed As String = mvseed.Text

        Log("MV: okclicked: desc:" & desc)
        ' Only the key's length is logged, so the key text itself stays out of the log.
        Log("MV: okclicked: seed length:" & seed.Length)

        ' The fields are checked in order, user ID first. The first empty one gets focus and the
        ' method returns before any token object is built.
        If desc.Length = 0 Then
            Log("MV: okclicked: desc empty")
            mvdesc.Focus()
            Return
        End If

        If seed.Length = 0 Then
            Log("MV: okclicked: seed empty")
            mvseed.Focus()
            Return
        End If

        Dim tok As SoftTokenInfo = New SoftTokenInfo
        tok.UpdateDesc(desc)
        tok.UpdateSeed(seed)

        Dim response As String = ""
        ' NewToken can fill response through the ByRef argument. The result code alone decides
        ' which view comes next.
        Dim rc As String = SoftTokenTray.Env.NewToken(tok, response, False)

        If (String.Compare(rc, "OK1") = 0) Then
            Log("MV: okclicked: newtoken OK1 -> tv")
            Dim frm As Form = New TokenView
            SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        ElseIf (String.Compare(rc, "OK2") = 0) Then
            Log("MV: okclicked: newtoken OK2 -> rv  [response:" & response & "]")
            Dim frm As Form = New ResponseView(response)
            SoftTokenTray.SwitchView(frm, Me.Left, Me.Top, False)
        Else
            ' On any code other than "OK1" or "OK2" the form stays open with focus on the key
            ' field so it can be corrected.
            mvseed.Focus()
        End If

        Log("MV: okclicked: end")

    End Sub
    '-----------------------------------------------------------------------------
End Class
