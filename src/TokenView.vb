' Shows one card per token: a gradient description strip above a white passcode strip, with a copy
' button in the card's corner, plus edit, help and add toolbar buttons. layoutcontrols builds the
' cards from Env.tokens and sizes the form, moving the cards into a scrolling panel when the form
' would exceed MaxHeight. Each timer tick reads the current seconds, refreshes the passcodes
' through Env.UpdatePasscodes, recolours them and invalidates only the countdown bar. The paint
' handler draws that bar from TimeRemaining, CDH and CountdownBrush, which layoutcontrols must
' have set up first.
Imports System.Drawing.Drawing2D
Imports SoftTokenTray.SoftTokenTray

Public Class TokenView
    ''' <summary>
    ''' Fills a rectangle with rounded top corners and a vertical gradient, then lets the base Label
    ''' draw its text over the fill.
    ''' </summary>
    Private Class DescLabel
        Inherits Label
        Protected Overrides Sub OnPaint(ByVal pea As PaintEventArgs)
            pea.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            Dim gp As GraphicsPath = RoundedRects.Top(ControlRectOrigin(Me), 8)
            Dim tvdlgb As New LinearGradientBrush(ControlRectOrigin(Me), Color.FromArgb(255, 204, 204, 255), Color.FromArgb(255, 56, 137, 228), 90.0F)
            DrawFilledPath(pea.Graphics, gp, tvdlgb)
            gp.Dispose()
            tvdlgb.Dispose()
            MyBase.OnPaint(pea)
        End Sub
    End Class

    ''' <summary>
    ''' Fills a rectangle with rounded bottom corners in white. Placed under a DescLabel, the pair
    ''' reads as one card 68 pixels tall (20 + 48).
    ''' </summary>
    Private Class PasscodeLabel
        Inherits Label
        Protected Overrides Sub OnPaint(ByVal pea As PaintEventArgs)
            pea.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            Dim gp As GraphicsPath = RoundedRects.Bottom(ControlRectOrigin(Me), 8)
            Dim tvpbrush As New SolidBrush(Color.White)
            DrawFilledPath(pea.Graphics, gp, tvpbrush)
            gp.Dispose()
            tvpbrush.Dispose()
            MyBase.OnPaint(pea)
        End Sub
    End Class

    ''' <summary>
    ''' Index i in these arrays matches Env.token(i) and Env.sPasscode(i).
    ''' </summary>
    Public tvdesc(SE_NUM_TOKENS - 1) As Label
    Public tvpasscode(SE_NUM_TOKENS - 1) As Label
    Public tvcopy(SE_NUM_TOKENS - 1) As CButtonLib.CButton
    Public WithEvents tvedit As CButtonLib.CButton
    Public WithEvents tvhelp As CButtonLib.CButton
    Public WithEvents tvadd As CButtonLib.CButton
    ''' <summary>
    ''' Stays Nothing unless the cards do not fit. The code tests it to choose the parent container
    ''' and to decide whether mouse-wheel forwarding is wired.
    ''' </summary>
    Public WithEvents tvscroll As Panel = Nothing

    Private TimeRemaining As Integer = 0
    Private app As SoftTokenTray = SoftTokenTray.GetInstance
    ''' <summary>
    ''' Starts empty and becomes the countdown bar's area on the first paint.
    ''' </summary>
    Private invalidaterect As Rectangle = New Rectangle(0, 0, 0, 0)
    ''' <summary>
    ''' Holds 61 brushes, enough for indexes 0 to 59 of a 60-second period.
    ''' </summary>
    Private CountdownBrush(60) As Brush
    ''' <summary>
    ''' Height of the countdown bar in pixels, kept a multiple of countdown_period - 1.
    ''' </summary>
    Private CDH As Integer = 0
    Private countdown_period As Integer = 30
    Private DescPath As GraphicsPath
    Private PasscodePath As GraphicsPath
    Private WhiteBrush As New SolidBrush(Color.White)
    Public Const DescHeight As Integer = 20
    Public Const PasscodeHeight As Integer = 48

    Public Sub New()
        InitializeComponent()
        tvedit = Buttons.CreateToolbarButton(Me, Ini.StrButtonEdit)
        tvhelp = Buttons.CreateToolbarButton(Me, Ini.StrButtonHelp)
        tvadd = Buttons.CreateToolbarButton(Me, Ini.StrButtonAdd)
        ' Card stride: a 20-pixel description, a 48-pixel passcode and a 10-pixel gap.
        TS = 78
    End Sub

    Public Sub layoutcontrols()
        Try
            Log("TV: layoutcontrols: begin")
            tvscroll = Nothing
            Dim x As Integer = TX
            Dim y As Integer = TB
            Dim w As Integer = Me.Width - (TX + SB)
            Dim bw As Integer = 40
            Dim m As Integer = 3
            If Env.tokens = 0 Then
                Log("TV: layoutcontrols: no tokens")
                Me.Height = 128
                countdown_period = 30
            Else
                Log("TV: layoutcontrols: tokens>0")
                ' Stays True only when no token has a 30-second period, which selects a 60-second
                ' countdown. Periods 60 and 60 give 60, while any 30 gives 30.
                Dim c30 As Boolean = True
                For i As Integer = 0 To Env.tokens - 1
                    If Env.token(i).period = 30 Then c30 = False
                Next
                If c30 Then
                    countdown_period = 60
                Else
                    countdown_period = 30
                End If
                Log("TV: layoutcontrols: countdown period: " & countdown_period.ToString)
                ' For example, 3 tokens give TB + 234 + BH + 10.
                Me.Height = TB + (TS * Env.tokens) + BH + 10
                If Me.Height > MaxHeight() Then
                    Me.Height = MaxHeight()
                    tvscroll = New Panel()
                End If
                ' Grows the bar until each second maps to a whole number of pixels, and the form
                ' grows with it. With a 30-second period and CDH 240, 240 mod 29 is 8, so CDH
                ' rises by 21 to 261, which is 9 × 29.
                CDH = Me.Height - (TB + BH + 10)
                While CDH Mod (countdown_period - 1) <> 0
                    CDH += 1
                    Me.Height += 1
                End While
                Me.Height += 10
                If tvscroll IsNot Nothing Then
                    tvscroll.AutoScroll = True
                    tvscroll.AutoScrollMargin = New Size(0, 0)
                    tvscroll.Left = x
                    tvscroll.Top = y
                    ' Inside the panel, coordinates are relative to the panel. The width leaves
                    ' room for the scroll bar, and the copy button is narrower with no inset.
                    tvscroll.Width = Me.Width - TX
                    tvscroll.Height = CDH
                    tvscroll.BackColor = Color.Transparent
                    Me.Controls.Add(tvscroll)
                    x = 0
                    y = 0
                    w = tvscroll.Width - ScrollBarWidth
                    bw = 36
                    m = 0
                    ' The form receives the wheel events, so they are forwarded to the panel by
                    ' tv_mousewheel.
                    AddHandler Me.MouseWheel, New MouseEventHandler(AddressOf tv_mousewheel)
                End If
            End If
            Log("TV: layoutcontrols: initializing countdown brushes...")
            ' Builds one brush per second of the period, indexed by TimeRemaining in tv_paint.
            For i As Integer = 0 To countdown_period - 1
                Dim CountdownLevel = i
                ' Halves the level for 60-second periods so countdownColor sees the same 0–29 range
                ' as for 30-second periods. For example, i = 59 gives 29.
                If countdown_period = 60 Then CountdownLevel >>= 1
                Log("TV: layoutcontrols: - countdown brush: " & i.ToString & " --> " & CountdownLevel.ToString)
                CountdownBrush(i) = New SolidBrush(SoftTokenCommonInterfaceWindows.countdownColor(CountdownLevel))
            Next
            Log("TV: layoutcontrols: countdown brushes ok")
            For i As Integer = 0 To Env.tokens - 1
                ' Each card starts TS pixels below the previous one, with its passcode label
                ' directly under its description.
                Dim tvdl As New DescLabel
                tvdl.Text = Env.token(i).CurrentDesc
                tvdl.Left = x
                tvdl.Top = y + TS * i
                tvdl.Width = w
                tvdl.Height = DescHeight
                tvdl.ForeColor = Color.White
                tvdl.BackColor = Color.Transparent
                tvdl.TextAlign = ContentAlignment.BottomCenter
                tvdl.Font = Ini.ffTokenDesc
                tvdesc(i) = tvdl

                Dim tvpl As New PasscodeLabel
                tvpl.Left = tvdl.Left
                tvpl.Top = tvdl.Top + DescHeight
                tvpl.Width = tvdl.Width
                tvpl.Height = PasscodeHeight
                tvpl.ForeColor = Color.Black
                tvpl.BackColor = Color.Transparent
                tvpl.TextAlign = ContentAlignment.BottomCenter
                tvpl.Font = Ini.ffToken
                tvpasscode(i) = tvpl

                Dim b As CButtonLib.CButton = Buttons.CreateButton(Nothing, Ini.StrButtonCopy)
                b.ColorFillSolid = Color.White
                b.BorderColor = Color.DarkGray
                b.Width = bw
                ' Puts the copy button in the passcode label's bottom-right corner, inset by m
                ' pixels.
                b.Left = tvpl.Right - (b.Width + m)
                b.Height = DescHeight
                b.Top = tvpl.Bottom - (b.Height + m)
                b.Font = New Font("Helvetica", 8)
                ' tv_copyclicked parses this index to find the passcode to copy.
                b.Tag = i.ToString
                b.Enabled = Ini.bCopyButton
                b.Visible = Ini.bCopyButton
                tvcopy(i) = b
                AddHandler tvcopy(i).Click, AddressOf tv_copyclicked
                If tvscroll IsNot Nothing Then
                    tvscroll.Controls.Add(tvdl)
                    tvscroll.Controls.Add(tvpl)
                    tvscroll.Controls.Add(b)
                Else
                    Me.Controls.Add(tvdl)
                    Me.Controls.Add(tvpl)
                    Me.Controls.Add(b)
                End If

                ' The button overlaps the passcode label, so it is raised to stay visible and
                ' clickable.
                tvcopy(i).BringToFront()
            Next
            app.PositionToolbarButtonLeft(tvedit, Me)
            app.PositionToolbarButtonCenter(tvhelp, Me)
            app.PositionToolbarButtonRight(tvadd, Me)
            ' Editing makes sense only when at least one token exists.
            Buttons.SetToolbarButtonEnabledState(tvedit, Env.tokens > 0)
            ' Adding is disabled at SE_NUM_TOKENS tokens, the size of the per-token arrays.
            Buttons.SetToolbarButtonEnabledState(tvadd, Env.tokens < SE_NUM_TOKENS)
            Me.Focus()
            If tvscroll IsNot Nothing Then tvscroll.Focus()
            Log("TV: layoutcontrols: end")
        Catch ex As Exception
            Log("TV: layoutcontrols: ex: " & ex.Message)
        End Try
    End Sub

    Private Sub tv_load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub tv_copyclicked(sender As Object, e As EventArgs)
        Log("TV: copyclicked: begin")
        Try
            ' Copies the text currently shown in the label, not a freshly computed passcode.
            Dim id As Integer = Integer.Parse(CStr(CType(sender, Control).Tag))
            Clipboard.SetText(tvpasscode(id).Text)
            If Ini.bCloseOnCopy Then
                ' Stops the timer before leaving so it does not keep updating this view.
                timer.Enabled = False
                SwitchView(Nothing, 0, 0, Rollup.shouldRoll())
            End If

        Catch ex As Exception
            Log("TV: copyclicked: ex:" & ex.Message)
        End Try
        Log("TV: copyclicked: end")
    End Sub

    Private Sub tv_close(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        Log("TV: closing: begin")
        ' Stops the timer so no tick runs while the form closes.
        Me.timer.Enabled = False
        Log("TV: closing: end")
    End Sub

    Public Sub tv_timer(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Tick
        Try
            Log("TV: timer: begin")
            Dim t As Integer = Env.GetCurrentSeconds()
            ' Always falls in 0 to countdown_period - 1.
            TimeRemaining = t Mod countdown_period
            Log("TV::OnTimer:   t=" & t.ToString)
            Log("TV::OnTimer:   r=" & TimeRemaining.ToString)
            Env.UpdatePasscodes(t)
            For i As Integer = 0 To Env.tokens - 1
                tvpasscode(i).Text = Env.sPasscode(i)
                ' Scales the value to the 30-second range. For a 60-second period, 45 / 2 = 22.5,
                ' which CInt rounds half to even to 22.
                tvpasscode(i).ForeColor = SoftTokenCommonInterfaceWindows.passcodeColor(CInt(TimeRemaining / (countdown_period / 30)))
            Next
            ' Repaints only the bar. The labels repaint themselves when their Text changes.
            Me.Invalidate(invalidaterect, False)
        Catch ex As Exception
            Log("TV: timer: ex: " & ex.Message)
        End Try
        Log("TV: timer: end")
    End Sub

    Private Sub tv_paint(ByVal sender As Object, ByVal pea As PaintEventArgs) Handles MyBase.Paint
        Log("TV: paint: begin")
        Dim g As Graphics = pea.Graphics
        ' Common painting happens first, so the bar is drawn on top.
        SharedPaint(sender, pea)
        If Env.tokens <> 0 Then
            ' Pixels per second. This division is exact because layoutcontrols made CDH a multiple
            ' of countdown_period - 1.
            Dim p As Integer = CInt(CDH / (countdown_period - 1))
            Dim cx As Integer = SB
            Dim cw As Integer = 12
            Dim cr As Integer = 4
            invalidaterect = New Rectangle(cx, TB, cw + 1, CDH + 1)
            Dim cdr As Rectangle
            ' At 0 the bar is fully coloured, and at the last second it is fully white. Otherwise
            ' the top is white and the rest is coloured. With CDH 261 and p 9, a value of 10 gives
            ' 90 white pixels above 171 coloured pixels, 261 in total.
            Select Case TimeRemaining
                Case 0
                    cdr = New Rectangle(cx, TB, cw, CDH)
                    DrawFilledPath(g, RoundedRects.Full(cdr, cr), CountdownBrush(TimeRemaining))
                Case countdown_period - 1
                    cdr = New Rectangle(cx, TB, cw, CDH)
                    DrawFilledPath(g, RoundedRects.Full(cdr, cr), WhiteBrush)
                Case Else
                    cdr = New Rectangle(cx, TB, cw, TimeRemaining * p)
                    DrawFilledPath(g, RoundedRects.Top(cdr, cr), WhiteBrush)
                    cdr = New Rectangle(cx, TB + (TimeRemaining * p), cw, ((countdown_period - 1) - TimeRemaining) * p)
                    DrawFilledPath(g, RoundedRects.Bottom(cdr, cr), CountdownBrush(TimeRemaining))
            End Select
            Log("TV: paint: end")
        End If
    End Sub

    Private Sub tv_scroll_scrolled(sender As Object, e As ScrollEventArgs)
        tvscroll.PerformLayout()
    End Sub

    Private Sub tv_mousewheel(sender As Object, e As MouseEventArgs)
        ' OnMouseWheel is protected, so it is reached by reflection to scroll the panel as if the
        ' wheel had been used over it.
        Dim a As System.Reflection.MethodInfo = tvscroll.GetType.GetMethod("OnMouseWheel", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        a.Invoke(tvscroll, New Object() {e})
    End Sub

    Private Sub tv_editclicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvedit.Click
        Log("TV: editclicked: begin")
        Dim f As System.Windows.Forms.Form = New ConfigView
        ' Opens the configuration view at this form's position.
        SwitchView(f, Me.Left, Me.Top, False)
        Log("TV: editclicked: end")
    End Sub

    Private Sub tv_helpclicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvhelp.Click
        Log("TV: helpclicked: begin")
        Dim f As System.Windows.Forms.Form = New HelpView
        SwitchView(f, Me.Left, Me.Top, False)
        Log("TV: helpclicked: end")
    End Sub

    Private Sub tv_addclicked(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvadd.Click
        Log("TV: addclicked: begin")
        ' Adding is delegated to the application object, which receives this form's position.
        app.AddClicked(Me.Left, Me.Top, False)
        Log("TV: addclicked: end")
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keydata As System.Windows.Forms.Keys) As Boolean
        ' Escape closes the view through SharedClose, and returning True marks the key as handled.
        ' Every other key goes to the base class.
        If (msg.WParam.ToInt32 = CInt(Keys.Escape)) Then
            Log("TV: ProcessCmdKey: Escape pressed")
            SharedClose(Nothing, Nothing)
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keydata)
        End If
    End Function
End Class
