' A settings window that shows one row per stored token, each with an editable description box and
' a delete check box, plus three toolbar buttons. layoutcontrols builds the rows from
' SoftTokenTray.Env and must run before any button is clicked, because the click handlers read
' cvdesc and cvdelete by token index. Home writes changed descriptions back and switches to
' TokenView. Trash removes the checked tokens and then opens a fresh ConfigView. Add hands off to
' the tray application. Escape returns to TokenView without writing anything.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class ConfigView
    ''' <summary>
    ''' Room for SE_NUM_TOKENS rows, indexed by token number.
    ''' </summary>
    Public cvdesc(SE_NUM_TOKENS - 1) As TextBox
    ''' <summary>
    ''' Parallel to cvdesc: the check box at index i marks token i for deletion.
    ''' </summary>
    Public cvdelete(SE_NUM_TOKENS - 1) As CheckBox
    Public WithEvents cvtrash As CButtonLib.CButton
    Public WithEvents cvhome As CButtonLib.CButton
    Public WithEvents cvadd As CButtonLib.CButton
    ''' <summary>
    ''' Set only when the rows would make the form taller than MaxHeight; otherwise the rows sit
    ''' directly on the form.
    ''' </summary>
    Public WithEvents cvscroll As Panel = Nothing
    Private app As SoftTokenTray = SoftTokenTray.GetInstance

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' for some reason these didn't initialize themselves so I have to do it here.
        cvtrash = Buttons.CreateToolbarButton(Me, Ini.StrButtonDelete)
        cvhome = Buttons.CreateToolbarButton(Me, Ini.StrButtonHome)
        cvadd = Buttons.CreateToolbarButton(Me, Ini.StrButtonAdd)
    End Sub 'New

    Public Sub layoutcontrols()
        Log("CV: layoutcontrols: begin")
        Dim iDesiredWidth As Integer = Me.Width
        If (SoftTokenTray.Env.tokens < 2) Then
            ' a little vertical room for `Add' button.
            Me.Height = 128
        Else
            ' For example, 3 tokens give TB + 96 + BH + 10: the top band, 32 px per row and the
            ' toolbar strip.
            Me.Height = SoftTokenTray.TB + (32 * SoftTokenTray.Env.tokens) + SoftTokenTray.BH + 10
            If (Me.Height > SoftTokenTray.MaxHeight) Then
                Me.Height = SoftTokenTray.MaxHeight
                cvscroll = New Panel
                cvscroll.AutoScroll = True
                cvscroll.AutoScrollMargin = New Size(0, 0)
                cvscroll.Top = SoftTokenTray.TB
                cvscroll.Left = 0
                cvscroll.Width = Me.Width
                ' The panel fills the gap between the top band and the toolbar, so only that area
                ' scrolls.
                cvscroll.Height = (Me.Height - (SoftTokenTray.TB + SoftTokenTray.BH + 10))
                cvscroll.BackColor = Color.Transparent
                Me.Controls.Add(cvscroll)
                ' Rows are narrowed by the scroll bar's width so the bar does not cover them.
                iDesiredWidth = cvscroll.Width - SoftTokenTray.ScrollBarWidth
                ' Mouse wheel events arrive at the form, so they are forwarded to the panel; the
                ' handler is attached only here, when cvscroll exists.
                AddHandler MouseWheel, AddressOf cv_mousewheel
            Else
                cvscroll = Nothing
            End If
        End If
        ' Horizontal room kept beside each text box for its check box.
        Dim itokendelete As Integer = 16
        For i As Integer = 0 To SoftTokenTray.Env.tokens - 1
            Dim newdesc As New TextBox
            newdesc.Text = SoftTokenTray.Env.token(i).CurrentDesc()
            newdesc.TextAlign = HorizontalAlignment.Left
            cvdesc(i) = newdesc
            Dim newdel As New CheckBox
            newdel.BackColor = Color.Transparent
            cvdelete(i) = newdel
            If cvscroll IsNot Nothing Then
                cvscroll.Controls.Add(newdesc)
                cvscroll.Controls.Add(newdel)
            Else
                Me.Controls.Add(newdesc)
                Me.Controls.Add(newdel)
            End If
            ' Row i sits at TB + 30*i. Its text width is iDesiredWidth - 1.5*SB - 16, so a width
            ' of 200 with SB = 10 gives 169.
            app.PositionTwins(newdesc, newdel, Me, SoftTokenTray.TB + (30 * i), 24, CInt((iDesiredWidth - (SoftTokenTray.SB * 1.5) - itokendelete)))
        Next
        app.PositionToolbarButtonLeft(cvtrash, Me)
        app.PositionToolbarButtonCenter(cvhome, Me)
        app.PositionToolbarButtonRight(cvadd, Me)
        ' Trash is greyed out when there is nothing to delete.
        Buttons.SetToolbarButtonEnabledState(cvtrash, (SoftTokenTray.Env.tokens > 0))
        Log("CV: layoutcontrols: end")
        Return
    End Sub

    Private Sub cv_mousewheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' OnMouseWheel is protected, so reflection is the only way to call it on the panel from
        ' this form.
        Dim mi As System.Reflection.MethodInfo = cvscroll.GetType.GetMethod("OnMouseWheel", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        mi.Invoke(cvscroll, New Object() {e})
    End Sub

    Private Sub cv_homeclicked(ByVal sender As Object, ByVal e As MouseEventArgs) Handles cvhome.Click
        Log("CV: homeclicked: begin")
        Dim tmf As New SoftTokenInfo
        For i As Integer = 0 To SoftTokenTray.Env.tokens - 1
            ' The first failed secure read ends the loop, so edits to that token and later ones
            ' are not saved, but the view still switches.
            If (Not SoftTokenTray.Env.ReadTokenSecure(i, tmf)) Then
                ' darn, couldn't even get the secrets. No use to going on.
                Exit For
            Else
                Dim desc As String = Me.cvdesc(i).Text
                ' The comparison is case-sensitive, so a change of case alone counts as an edit
                ' and is written.
                If (String.Compare(tmf.CurrentDesc(), desc) = 0) Then
                    ' token may have changed but descriptions are the same.
                Else
                    tmf.UpdateDesc(desc)
                    ' WriteToken keeps the stored first field and adds the new name after "|".
                    tmf.desc = tmf.CurrentDesc()
                    SoftTokenTray.Env.WriteTokenSecure(i, tmf)
                End If
            End If
        Next
        Dim tmp As Form = New TokenView
        SoftTokenTray.SwitchView(tmp, Me.Left, Me.Top, False)
        Log("CV: homeclicked: end")
    End Sub

    Private Sub cv_addclicked(ByVal sender As Object, ByVal e As MouseEventArgs) Handles cvadd.Click
        Log("CV: addclicked: begin")
        app.AddClicked(Me.Left, Me.Top, False)
        Log("CV: addclicked: end")
    End Sub

    Private Sub cv_trashclicked(ByVal sender As Object, ByVal e As MouseEventArgs) Handles cvtrash.Click
        Log("CV: trashclicked: begin")
        Dim ifound As Integer = 0
        For i As Integer = 0 To SoftTokenTray.Env.tokens - 1
            If (cvdelete(i).Checked) Then
                ' Every entry is set, not only the checked ones, so marks from an earlier attempt
                ' cannot carry into DeleteTokens.
                SoftTokenTray.Env.selected(i) = True
                ifound += 1
            Else
                SoftTokenTray.Env.selected(i) = False
            End If
        Next
        If (ifound = 0) Then
            MessageBox.Show(Ini.StrDeletePleaseSelect, SoftTokenTray.DialogCaption)
            Log("delete: end: no tokens")
            Return
        Else
            ' $NUMBER$ becomes the count of checked rows, for example "2".
            If (MessageBox.Show(Ini.StrDeleteAreYouSure.Replace("$NUMBER$", ifound.ToString), SoftTokenTray.DialogCaption, MessageBoxButtons.OKCancel) = DialogResult.Cancel) Then
                Log("delete: end: cancelled")
                ' Cancelling clears every mark so the next attempt starts from nothing.
                For i As Integer = 0 To SoftTokenTray.Env.tokens - 1
                    cvdelete(i).Checked = False
                Next
                Return
            Else
                ' Description edits are not saved on this path, only on Home.
                SoftTokenTray.Env.DeleteTokens()
                ' A new ConfigView is built because the token count changed and the existing rows
                ' no longer match.
                Dim tmp As Form = New ConfigView
                SoftTokenTray.SwitchView(tmp, Me.Left, Me.Top, False)
            End If
        End If
        Log("CV: trashclicked: end")
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keydata As Keys) As Boolean
        ' Escape leaves without saving descriptions.
        If msg.WParam.ToInt32 = Keys.Escape Then
            Log("CV: ProcessCmdKey: Escape pressed")
            Dim tmp As Form = New TokenView
            SoftTokenTray.SwitchView(tmp, Me.Left, Me.Top, False)
            Return True
        Else
            ' Keys other than Escape get normal processing.
            Return MyBase.ProcessCmdKey(msg, keydata)
        End If
    End Function

End Class
