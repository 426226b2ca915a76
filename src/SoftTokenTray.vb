' Runs the notification-area application: it builds the tray icon and its menu, loads the header,
' background-tile and footer bitmaps, and swaps one borderless popup window between views. Icon
' clicks, the Open and Add menu items and IPC requests all end in OPEN, which either closes the
' open view or builds a new one and hands it to SwitchView. SwitchView closes earlier forms,
' styles and positions the new one at the taskbar corner, adds a close button, and records it in
' the shared Forms collection and the bOpen flag. SharedClose reacts to that button and to focus
' loss, the positioning helpers and sizing fields lay out controls inside the views, and
' EnrolSubmit finishes a secure enrolment exchange by storing the token and switching view.
Imports System
Imports System.Windows.forms
Imports System.Drawing
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports CButtonLib.CButton

''' <summary>
''' An ApplicationContext keeps the message loop alive with no main form, so the tray icon and the
''' popups it opens are the whole user interface; the one constructed instance is kept in _instance.
''' </summary>
Public Class SoftTokenTray
    Inherits ApplicationContext

#Region "Declarations"
    Friend WithEvents Tray As NotifyIcon
    Friend WithEvents MainMenu As ContextMenuStrip
    Private WithEvents miOpen As ToolStripMenuItem
    Private WithEvents miAdd As ToolStripMenuItem
    Private WithEvents miExit As ToolStripMenuItem


    ''' <summary>
    ''' True once SwitchView has shown a form and False as soon as it starts closing them; OPEN, the
    ''' click handlers and SharedClose use it to choose between opening and closing.
    ''' </summary>
    Friend Shared bOpen As Boolean = False
    ''' <summary>
    ''' While True, SharedClose ignores both close clicks and focus loss.
    ''' </summary>
    Shared bMessageBox As Boolean = False
    ''' <summary>
    ''' Set by the constructor and used to read and write tokens for the views.
    ''' </summary>
    Public Shared Env As SoftTokenCommon = Nothing
    Shared _instance As SoftTokenTray


    ''' <summary>
    ''' Width given to every form in SwitchView; it matches the 260-pixel width the logo must have.
    ''' </summary>
    Public Shared DW As Integer = 260
    Public Shared DH As Integer = 160
    ''' <summary>
    ''' Margin used by the positioning helpers and added to the logo height to give TB.
    ''' </summary>
    Public Shared SB As Integer = 10
    Public Shared TB As Integer = 0    ' = Logo.Height + SB; Set by New()
    Public Shared TS As Integer = 0
    Public Shared TX As Integer = 36
    ''' <summary>
    ''' Width and height of the bottom toolbar buttons placed by the PositionToolbarButton helpers.
    ''' </summary>
    Public Shared BW As Integer = 60
    Public Shared BH As Integer = 24
    ''' <summary>
    ''' Passed to RoundedRects.MakeRoundObject when each form's outline is shaped.
    ''' </summary>
    Public Shared FR As Integer = 16
    Public Shared ScrollBarWidth As Integer = 24

    ''' <summary>
    ''' Header image painted by SharedPaint; either the custom logo file or the embedded one.
    ''' </summary>
    Shared Logo As Bitmap = Nothing
    Shared BGTile As Bitmap = Nothing
    Shared BlueBar As Bitmap = Nothing

    ''' <summary>
    ''' Because this field is WithEvents, assigning a new form moves the Deactivate handler
    ''' (SharedClose) onto that form.
    ''' </summary>
    Public Shared WithEvents currentform As Form = Nothing
    ''' <summary>
    ''' Recreated for each view in SwitchView; WithEvents routes its Click to SharedClose.
    ''' </summary>
    Public Shared WithEvents close As CButtonLib.CButton = Nothing

    Public Shared DialogCaption As String = "LorviLin Soft Token"

    ''' <summary>
    ''' Subkey names under SOFTWARE that OpenProductKey opens or creates.
    ''' </summary>
    Const KEY_COMPANY As String = "LorviLin"
    Const KEY_PRODUCT As String = "SoftToken"

#End Region

#Region "Tray Menu"

    ''' <summary>
    ''' Env is set first, the menu and tray follow, and the bitmaps are loaded before TB is
    ''' computed; IPC_OPEN runs last because opening a view needs all of these.
    ''' </summary>
    Public Sub New(ByVal _env As SoftTokenCommon)
        SoftTokenCommon.Log("App: New(): begin")

        Env = _env

        miOpen = New ToolStripMenuItem(Ini.StrMenuOpen)
        miAdd = New ToolStripMenuItem(Ini.StrMenuAdd)
        miExit = New ToolStripMenuItem(Ini.StrMenuExit)
        MainMenu = New ContextMenuStrip()
        ' The separator keeps Exit apart from Open and Add.
        MainMenu.Items.AddRange(New ToolStripItem(3) {miOpen, miAdd, New ToolStripSeparator(), miExit})

        Tray = New NotifyIcon()
        Tray.Icon = My.Resources.Icon1
        Tray.ContextMenuStrip = MainMenu
        Tray.Text = "LorviLin Soft Token"
        Tray.Visible = True

        ' Stored before any view can be opened so GetInstance returns this object to code running
        ' inside the views.
        _instance = Me

        Dim stream As IO.Stream = Nothing
        ' A custom logo is kept only if it is exactly 260 by 34 pixels; a 300 by 34 image, for
        ' example, is logged, disposed and set to Nothing so the embedded logo is loaded below. A
        ' file that cannot be read as an image throws, which is logged and also leaves Logo as
        ' Nothing.
        If (Ini.CustomLogo IsNot Nothing) Then
            Try
                If Ini.CustomLogo.Length > 0 Then
                    Logo = New Bitmap(Ini.CustomLogo)
                    If Logo.Width <> 260 Then
                        SoftTokenCommon.Log("App: New(): CustomLogo: Invalid Width:" & Logo.Width.ToString & ". Should be 260.")
                        Logo.Dispose()
                        Logo = Nothing
                    ElseIf Logo.Height <> 34 Then
                        SoftTokenCommon.Log("App: New(): CustomLogo: Invalid Height:" & Logo.Height.ToString & ". Should be 34.")
                        Logo.Dispose()
                        Logo = Nothing
                    End If
                    SoftTokenCommon.Log("App: New(): CustomLogo: OK")
                End If
            Catch ex As Exception
                SoftTokenCommon.Log("App: New(): CustomLogo: Exception: " & ex.Message)
                SoftTokenCommon.Log("App: New(): File might not be a valid supported image file.")
            End Try
        End If
        If Logo Is Nothing Then
            SoftTokenCommon.Log("App: New(): Using standard logo")
            ' Embedded resource names take the form root namespace, dot, file name.
            stream = Me.GetType().Assembly.GetManifestResourceStream("SoftTokenTray.logo260x34.png")
            Logo = New Bitmap(stream)
            stream.Close()
        End If

        ' With the standard 34-pixel logo and SB of 10, TB becomes 44.
        TB = Logo.Height + SB

        stream = Me.GetType().Assembly.GetManifestResourceStream("SoftTokenTray.bgtile.png")
        BGTile = New Bitmap(stream)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("SoftTokenTray.bluebar260x34.png")
        BlueBar = New Bitmap(stream)
        stream.Close()

        ' When the process was started with an open request over IPC, the popup is shown at once
        ' instead of waiting for a click.
        If SoftToken.ipc_tv_open Then
            IPC_OPEN()
        End If

        SoftTokenCommon.Log("App: New(): end")
        SoftTokenCommon.Log("================================")
    End Sub

    Public Shared Function GetInstance() As SoftTokenTray
        Return _instance
    End Function

    ''' <summary>
    ''' Hiding the icon on exit stops it lingering in the notification area after the process ends.
    ''' </summary>
    Private Sub AppContext_ThreadExit(sender As Object, e As EventArgs) Handles Me.ThreadExit
        SoftTokenCommon.Log("App: ThreadExit: begin")
        Tray.Visible = False
        SoftTokenCommon.Log("App: ThreadExit: end")
    End Sub


    ''' <summary>
    ''' Returns the product key, or Nothing when SOFTWARE is missing, when a key is absent
    ''' and write is False, when creation fails, or on an exception. The parent keys are closed
    ''' here; the returned key is left open for the caller to close.
    ''' </summary>
    Public Shared Function OpenProductKey(root As RegistryKey, write As Boolean) As RegistryKey
        Dim software As RegistryKey = Nothing
        Dim company As RegistryKey = Nothing
        Dim product As RegistryKey = Nothing

        Try
            SoftTokenCommon.Log("App: OpenProductKey: begin: root=" & root.ToString & " write=" & write.ToString)

            ' SOFTWARE is opened writable even for read requests, so the child keys can be created
            ' under it when write is True.
            software = root.OpenSubKey("SOFTWARE", True)
            If software Is Nothing Then
                SoftTokenCommon.Log("App: OpenProductKey: /Software not found")
                ' Each GoTo _done skips to the cleanup so that whatever parent keys were opened
                ' are still closed.
                GoTo _done
            End If

            company = software.OpenSubKey(KEY_COMPANY, True)
            If company Is Nothing Then
                If write Then
                    company = software.CreateSubKey(KEY_COMPANY)
                    If company Is Nothing Then
                        SoftTokenCommon.Log("App: OpenProductKey: /Software/LorviLin key not found, and failed to create")
                        GoTo _done
                    End If
                Else
                    SoftTokenCommon.Log("App: OpenProductKey: /Software/LorviLin key not found")
                    GoTo _done
                End If
            End If

            ' When write is False and this key is absent, product stays Nothing and the code falls
            ' through to the cleanup.
            product = company.OpenSubKey(KEY_PRODUCT, True)
            If product Is Nothing Then
                If write Then
                    product = company.CreateSubKey(KEY_PRODUCT)
                    If product Is Nothing Then
                        SoftTokenCommon.Log("App: OpenProductKey: /Software/LorviLin/SoftToken key not found, and failed to create")
                        GoTo _done
                    End If
                Else
                    SoftTokenCommon.Log("App: OpenProductKey: /Software/LorviLin/SoftToken key not found")
                End If
            End If

        Catch ex As Exception
            SoftTokenCommon.Log("App: OpenProductKey: Exception: " & ex.Message)
            ' An exception always returns Nothing; any parent keys that were already opened are
            ' still closed at _done.
            product = Nothing
        End Try

_done:
        If Not software Is Nothing Then software.Close()
        If Not company Is Nothing Then company.Close()

        Return product
    End Function

    ''' <summary>
    ''' A double click raises MouseClick before MouseDoubleClick; this records whether the single
    ''' click already toggled the window, so the double click does not toggle it back.
    ''' </summary>
    Private bClickConsumed As Boolean = False  ' Prevents double click

    Public Sub IconClick(sender As Object, m As MouseEventArgs) Handles Tray.MouseClick
        SoftTokenCommon.Log("App: IconClick")

        bClickConsumed = False
        ' The Ini flags choose which gesture opens and which closes. For example, with
        ' bSingleClickOpen True and bSingleClickClose False, a single click opens a closed window,
        ' but while it is open only a double click closes it.
        If (bOpen AndAlso Ini.bSingleClickClose) OrElse (Not bOpen AndAlso Ini.bSingleClickOpen) Then
            bClickConsumed = True
            OPEN(sender, m)
        End If
    End Sub

    Private Sub IconDoubleClick(ByVal sender As Object, m As MouseEventArgs) Handles Tray.MouseDoubleClick
        SoftTokenCommon.Log("App: IconDoubleClick")

        ' Runs only when the preceding single click did nothing, and acts only for the state whose
        ' single-click flag is off.
        If Not bClickConsumed Then
            If (bOpen AndAlso Not Ini.bSingleClickClose) OrElse (Not bOpen AndAlso Not Ini.bSingleClickOpen) Then
                OPEN(sender, m)
            End If
        End If
    End Sub

    ''' <summary>
    ''' May be called from the IPC side; Invoke runs this same method again on the thread that owns
    ''' MainMenu, where the else branch opens the view. OPEN receives plain EventArgs, so the
    ''' left-button check there is skipped.
    ''' </summary>
    Friend Sub IPC_OPEN()
        SoftTokenCommon.Log("App: IPC_OPEN: begin")

        If MainMenu.InvokeRequired Then
            SoftTokenCommon.Log("App: IPC_OPEN: invoke required")
            MainMenu.Invoke(New MethodInvoker(AddressOf IPC_OPEN))
        Else
            SoftTokenCommon.Log("App: IPC_OPEN: invoke not required")
            OPEN(Me, New EventArgs)
        End If

        SoftTokenCommon.Log("App: IPC_OPEN: end")
    End Sub

    ''' <summary>
    ''' Shared by the Open and Add menu items and by both icon handlers; when a view is already
    ''' open, every caller closes it whichever item was used.
    ''' </summary>
    Friend Sub OPEN(ByVal sender As Object, e As EventArgs) Handles miOpen.Click, miAdd.Click
        SoftTokenCommon.Log("")
        SoftTokenCommon.Log("")
        SoftTokenCommon.Log("")
        SoftTokenCommon.Log("****************************************************************")
        SoftTokenCommon.Log("App: OPEN: begin: sender=" & sender.GetType.ToString & " eventargs=" & e.GetType.ToString)
        SoftTokenCommon.Log("App: OPEN: current status: open=" & bOpen.ToString)

        ' Only mouse events are filtered, and only left-button clicks get through, so a right
        ' click can show the context menu without toggling the window.
        Dim m As MouseEventArgs = TryCast(e, MouseEventArgs)
        If m IsNot Nothing Then

            SoftTokenCommon.Log("App: OPEN: Mouse button event: button=" & m.Button.ToString)
            SoftTokenCommon.Log("App: OPEN: Mouse button event: clicks=" & m.Clicks.ToString)

            'As this is a mouse event, only open if you clicked the left button 
            If m.Button <> System.Windows.Forms.MouseButtons.Left Then
                Return
            End If
        End If

        ' Rollup decides whether to animate, but opens requested over IPC never roll.
        Dim bRoll As Boolean = Rollup.shouldRoll()

        If TypeOf sender Is SoftToken.IpcObject Then
            bRoll = False
        End If

        ' Passing Nothing makes SwitchView close the current forms and open nothing.
        If bOpen Then
            Dim f As Form = Nothing
            SwitchView(f, 0, 0, bRoll)
        Else
            ' Where to open the frame?
            Dim x As Integer = Control.MousePosition.X
            Dim y As Integer = Control.MousePosition.Y

            ' Called from the menu
            Dim t As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            ' Add opens one of the add views through AddClicked; any other caller opens the token
            ' list.
            If t IsNot Nothing AndAlso t Is miAdd Then
                SoftTokenCommon.Log("App: OPEN:   Menu->Add clicked")
                AddClicked(x, y, bRoll)
            Else
                Dim f As Form = New TokenView
                SwitchView(f, x, y, bRoll)
            End If
        End If
        SoftTokenCommon.Log("App: OPEN: end")

    End Sub


#End Region

    Private Sub MenuExitClicked(ByVal sender As Object, ByVal e As EventArgs) Handles miExit.Click
        SoftTokenCommon.Log("App: MenuExitClicked begin")
        Application.Exit()

        SoftTokenCommon.Log("App: MenuExitClicked: end")
    End Sub

    ''' <summary>
    ''' A Visual Basic Collection, so it is indexed from 1 and Forms(1) is the first form shown.
    ''' </summary>
    Public Shared Forms As New Collection

    ''' <summary>
    ''' Closes whatever is open, then shows f if it is not Nothing. The x and y arguments are
    ''' replaced below by a position worked out from the screen's working area.
    ''' </summary>
    Public Shared Sub SwitchView(ByRef f As Form, ByVal x As Integer, ByVal y As Integer, ByVal bRoll As Boolean)
        SoftTokenCommon.Log("App: SwitchView: begin")

        currentform = f

        SoftTokenCommon.Log("App: SwitchView: closing open views...")
        SoftTokenCommon.Log("App: SwitchView: open forms count: " & Forms.Count.ToString)

        Dim oldform As Form = Nothing
        ' A single form may be closed with the Rollup animation; several forms are always closed
        ' directly and the collection is cleared.
        Select Case Forms.Count
            Case 0
                SoftTokenCommon.Log("App: SwitchView: nothing to close")
                bOpen = False
            Case 1
                oldform = Forms(1)
                If bRoll Then
                    SoftTokenCommon.Log("App: SwitchView: roll close")
                    oldform.TopMost = True
                    Rollup.InitRollClose(oldform)
                    bOpen = False
                Else
                    SoftTokenCommon.Log("App: SwitchView: simple close")
                    bOpen = False
                    oldform.Close()
                    Forms.Clear()
                End If
            Case Else
                bOpen = False
                For Each oldform In Forms
                    SoftTokenCommon.Log("App: SwitchView: simple close (multiple windows)")
                    oldform.Close()
                Next
                Forms.Clear()
        End Select

        GC.Collect()

        ' Do we open a new form into the same window?
        If f IsNot Nothing Then

            Dim tv As TokenView = Nothing
            ' Tokens are reloaded before a TokenView or ConfigView is laid out, and the TokenView
            ' timer is enabled only when at least one token exists.
            If TypeOf f Is TokenView Then
                Env.ReadAllTokens()

                If Env.tokens > 0 Then
                    tv = TryCast(f, TokenView)
                    If tv IsNot Nothing Then
                        tv.timer.Enabled = True
                    End If
                End If
            ElseIf TypeOf f Is ConfigView Then
                Env.ReadAllTokens()
            End If

            SoftTokenCommon.Log("App: SwitchView: opening " & f.GetType.ToString)

            f.FormBorderStyle = FormBorderStyle.None
            f.Width = DW
            ' A form that is about to roll open is not made TopMost; otherwise it is.
            f.TopMost = Not bRoll
            f.Text = "LorviLin Soft Token"
            f.ShowInTaskbar = False ' Counter-intuitively this hides it in ALT TAB
            f.BackColor = Color.Black
            f.StartPosition = FormStartPosition.Manual
            f.Icon = My.Resources.Icon1
            ' Views other than TokenView get their tiled background, logo and footer bar from
            ' SharedPaint.
            If Not TypeOf f Is TokenView Then
                AddHandler currentform.Paint, AddressOf SharedPaint
            End If

            ' Close button
            close = New CButtonLib.CButton
            close.Text = "x"
            close.FillType = eFillType.Solid
            close.ForeColor = Color.Black
            close.TextShadowShow = False
            close.TextShadow = Color.Transparent
            close.BorderColor = Color.Transparent
            close.Corners = New CButtonLib.CornersProperty(8)
            close.BackColor = Color.Transparent
            close.ColorFillSolid = Color.White
            f.Controls.Add(close)
            close.Width = 16
            close.Height = close.Width
            close.Top = 5
            ' With a form width of 260 and a 16-pixel button, Left is 260 - 21 = 239, leaving 5
            ' pixels at the right edge.
            close.Left = f.Width - (close.Width + 5)

            ' Each known view lays out its own controls once width and close button are in place;
            ' any other form type gets no layout call here.
            If TypeOf f Is TokenView Then
                DirectCast(f, TokenView).layoutcontrols()
            ElseIf TypeOf f Is ConfigView Then
                DirectCast(f, ConfigView).layoutcontrols()
            ElseIf TypeOf f Is AddView Then
                DirectCast(f, AddView).layoutcontrols()

            ElseIf TypeOf f Is ManualView Then
                DirectCast(f, ManualView).layoutcontrols()

            ElseIf TypeOf f Is ResponseView Then
                DirectCast(f, ResponseView).layoutcontrols()

            ElseIf TypeOf f Is EnrolViewAuth Then
                DirectCast(f, EnrolViewAuth).layoutcontrols()

            ElseIf TypeOf f Is EnrolViewGetURL Then
                DirectCast(f, EnrolViewGetURL).layoutcontrols()

            ElseIf TypeOf f Is EnrolViewGetInfo Then
                DirectCast(f, EnrolViewGetInfo).layoutcontrols()

            ElseIf TypeOf f Is EnrolViewGetProxyCredentials Then
                DirectCast(f, EnrolViewGetProxyCredentials).layoutcontrols()

            ElseIf TypeOf f Is HelpView Then
                DirectCast(f, HelpView).layoutcontrols()
            End If

            ' One tick of the timer is run by hand so the token display is filled before the form
            ' is shown.
            If Not tv Is Nothing Then
                tv.tv_timer(Nothing, Nothing)
            End If

            ControlRect(f)
            ' The form is given a rounded outline after layout, because the outline depends on the
            ' final size.
            RoundedRects.MakeRoundObject(f, FR)

            Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
            SoftTokenCommon.Log("App: SwitchView: screen: " & wa.ToString)

            ' The default corner is 5 pixels in from the right and 10 above the bottom of the
            ' working area. For a 1920 by 1040 working area and a 260 by 200 form, x is 1655 and y
            ' is 830; the taskbar side then picks which of these to use, for example Top = 1040 -
            ' 200 = 840 with a bottom taskbar.
            x = wa.Width - 5 - f.Width
            y = wa.Height - 10 - f.Height

            Select Case Rollup.getTaskBarPosition()
                Case Rollup.TaskBarPosition.Top
                    f.Left = x
                    f.Top = wa.Top
                Case Rollup.TaskBarPosition.Bottom
                    f.Left = x
                    f.Top = wa.Height - f.Height
                Case Rollup.TaskBarPosition.Left
                    f.Left = wa.Left
                    f.Top = y
                Case Rollup.TaskBarPosition.Right
                    f.Left = wa.Width - f.Width
                    f.Top = y
            End Select

            ' Rollup starts the opening animation from the position just set.
            If bRoll Then
                Rollup.InitRollOpen(f)
            End If

            ' Show and Activate must run on the thread that owns the form, so they are marshalled
            ' through Invoke when called from another thread.
            If f.InvokeRequired Then
                SoftTokenCommon.Log("App: SwitchView: InvokeRequired")
                f.Invoke(New FormShowDelegate(AddressOf f.Show))
                f.Invoke(New FormActivateDelegate(AddressOf f.Activate))
            Else
                SoftTokenCommon.Log("App: SwitchView: InvokeRequired false")
                f.Show()
                f.Activate()
            End If

            ' bOpen and Forms are updated only after the form has been shown.
            bOpen = True
            Forms.Add(f)
            currentform = f
        End If

        SoftTokenCommon.Log("App: SwitchView: end")
    End Sub

    ''' <summary>
    ''' Delegate types used with Invoke to call the form's Show and Activate.
    ''' </summary>
    Delegate Sub FormActivateDelegate()
    Delegate Sub FormShowDelegate()

    ''' <summary>
    ''' Handles both the close button's Click, where the sender is the button and so not a Form, and
    ''' the current form's Deactivate, where the sender is the form; the TryCast below tells them
    ''' apart.
    ''' </summary>
    Public Shared Sub SharedClose(ByVal sender As Object, e As System.EventArgs) Handles close.Click, currentform.Deactivate
        SoftTokenCommon.Log("================================")
        If sender Is Nothing Then
            SoftTokenCommon.Log("App: LostFocus: begin: sender=Nothing")

        Else
            SoftTokenCommon.Log("App: LostFocus: begin: sender=" & sender.ToString)
        End If

        SoftTokenCommon.Log("App: LostFocus: forms:" & Forms.Count.ToString)

        If bOpen And Not bMessageBox Then

            Dim bClose As Boolean = False

            Dim f As Form = TryCast(sender, Form)
            If f Is Nothing Then
                SoftTokenCommon.Log("App: LostFocus:  Close button clicked")

                ' The close button always closes, and it resets enrolment state and the HTTP
                ' session. Losing focus closes only when Ini.bCloseWhenFocusLost is set; otherwise the
                ' window is put back on top.
                SecEnrolClient.DefaultValues()

                'Make sure any active HTTP session is ended.
                HTTP.EndSession()
                bClose = True

            Else
                SoftTokenCommon.Log("App: LostFocus:  Form lost focus")
                ' On focus loss the window closes only when Ini.bCloseWhenFocusLost is set.
                bClose = Ini.bCloseWhenFocusLost
            End If

            If bClose Then
                SoftTokenCommon.Log("App: LostFocus:  Closing...")
                ' We need to close the form
                Dim bRoll As Boolean = Rollup.shouldRoll()
                Dim ff As Form = Nothing
                SwitchView(ff, 0, 0, bRoll)
            ElseIf f IsNot Nothing Then
                SoftTokenCommon.Log("App: LostFocus:  Setting top most...")
                ' When the window stays open after losing focus, it is kept above other windows.
                f.TopMost = True
            End If
        End If

        SoftTokenCommon.Log("App: LostFocus: end")
        SoftTokenCommon.Log("================================")

    End Sub

    ''' <summary>
    ''' Tiles BGTile across the whole form from the top-left corner, then draws the logo over the
    ''' first 34 rows and BlueBar along the bottom 34 rows, both 260 pixels wide. A 64-pixel tile on
    ''' a 260-pixel form, for example, is drawn at x = 0, 64, 128, 192 and 256, the last one
    ''' clipped.
    ''' </summary>
    Public Shared Sub SharedPaint(sender As Object, e As PaintEventArgs)
        Dim f As Form = TryCast(sender, Form)
        If Not f Is Nothing Then

            ' Draw the background colour.
            For y As Integer = 0 To f.Height - 1 Step BGTile.Height
                For x As Integer = 0 To f.Width - 1 Step BGTile.Width
                    e.Graphics.DrawImage(BGTile, x, y)
                Next
            Next

            e.Graphics.DrawImage(Logo, 0, 0, 260, 34)
            e.Graphics.DrawImage(BlueBar, 0, f.Height - 34, 260, BlueBar.Height)

        End If


    End Sub

    ''' <summary>
    ''' When both manual entry and secure enrolment are allowed, the AddView chooser opens;
    ''' otherwise the one allowed view opens directly. When neither is allowed, nothing is opened
    ''' and the popup stays closed.
    ''' </summary>
    Public Sub AddClicked(ByVal x As Integer, ByVal y As Integer, ByVal bRoll As Boolean)
        Dim f As Form
        If Ini.bAllowManual And Ini.bAllowSecEnrol Then
            f = New AddView
            SwitchView(f, x, y, bRoll)
        Else
            If Ini.bAllowManual Then
                f = New ManualView
                SwitchView(f, x, y, bRoll)
            ElseIf Ini.bAllowSecEnrol Then
                f = New EnrolViewAuth
                SwitchView(f, x, y, bRoll)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Label height is measured with word wrap at the label's current width, so the width must
    ''' already be set; PositionCentrally and PositionTwins set it before calling here.
    ''' Integer.MaxValue leaves the height unlimited while measuring.
    ''' </summary>
    Public Sub SetDefaultControlProperties(ByVal c As Control)

        If TypeOf c Is Label Then
            Dim l As Label = DirectCast(c, Label)

            l.TextAlign = ContentAlignment.MiddleCenter
            l.ForeColor = Color.White
            l.BackColor = Color.Transparent
            l.Font = Ini.ffLabel
            l.AutoSize = False

            Dim s As System.Drawing.Size = New Drawing.Size(l.Width, Integer.MaxValue)
            s = TextRenderer.MeasureText(l.Text, l.Font, s, TextFormatFlags.WordBreak)
            l.Height = s.Height

        ElseIf TypeOf c Is TextBox Then
            Dim tb As TextBox = DirectCast(c, TextBox)
            tb.TextAlign = HorizontalAlignment.Left
            tb.Font = Ini.ffTextBox

        End If

    End Sub

    Sub PositionCentrally(ByVal c As Control, ByVal container As Control, ByVal w As Integer, ByVal y As Integer, ByVal h As Integer)
        ' The / operator gives a Double that is rounded to even when stored as an Integer: a
        ' 75-pixel control in a 260-pixel container gives 92.5, which becomes 92.
        c.Left = (container.Width - w) / 2
        c.Top = y
        c.Width = w
        c.Height = h
        SetDefaultControlProperties(c)
    End Sub

    Sub PositionFullWidth(ByVal c As Control, ByVal container As Control, ByVal y As Integer, ByVal h As Integer)
        ' Leaves a margin of SB on each side: in a 260-pixel container the control is 240 wide at
        ' Left 10.
        PositionCentrally(c, container, container.Width - SB * 2, y, h)
    End Sub

    ''' <summary>
    ''' Splits the row at pivotx with a gap of SB between the two controls and a margin of SB at
    ''' each edge. With SB of 10, pivotx of 130 and a width of 260, c1 spans 10 to 125 and c2 spans
    ''' 135 to 250.
    ''' </summary>
    Sub PositionTwins(ByVal c1 As Control, ByVal c2 As Control, ByVal container As Control, ByVal y As Integer, ByVal h As Integer, ByVal pivotx As Integer)
        c1.Left = SB
        c1.Width = pivotx - SB * 1.5
        c1.Top = y
        c1.Height = h

        c2.Left = pivotx + SB * 0.5
        c2.Width = container.Width - pivotx - SB * 1.5
        c2.Top = y
        c2.Height = h

        SetDefaultControlProperties(c1)
        SetDefaultControlProperties(c2)

    End Sub

    ''' <summary>
    ''' Same split as the overload above, but x is used as the margin in place of SB.
    ''' </summary>
    Sub PositionTwins(ByVal c1 As Control, ByVal c2 As Control, ByVal container As Control, ByVal x As Integer, ByVal y As Integer, ByVal h As Integer, ByVal pivotx As Integer)
        c1.Left = x
        c1.Width = pivotx - x * 1.5
        c1.Top = y
        c1.Height = h

        c2.Left = pivotx + x * 0.5
        c2.Width = container.Width - pivotx - x * 1.5
        c2.Top = y
        c2.Height = h

        SetDefaultControlProperties(c1)
        SetDefaultControlProperties(c2)

    End Sub

    ''' <summary>
    ''' Puts the button in the bottom toolbar row, 5 pixels above the form's bottom edge; a form 200
    ''' high gives Top = 171.
    ''' </summary>
    Public Sub PositionToolbarButtonCommon(ByVal b As CButtonLib.CButton, ByVal f As Form)
        b.Width = BW
        b.Height = BH
        b.Top = f.Height - (5 + BH)
    End Sub

    Public Sub PositionToolbarButtonLeft(ByVal b As CButtonLib.CButton, ByVal f As Form)
        PositionToolbarButtonCommon(b, f)
        b.Left = SB
    End Sub

    Public Sub PositionToolbarButtonCenter(ByVal b As CButtonLib.CButton, ByVal f As Form)
        PositionToolbarButtonCommon(b, f)
        ' On a 260-pixel form a 60-pixel button starts at 130 - 30 = 100.
        b.Left = (f.Width / 2) - (b.Width / 2)
    End Sub

    Public Sub PositionToolbarButtonRight(ByVal b As CButtonLib.CButton, ByVal f As Form)
        PositionToolbarButtonCommon(b, f)
        ' On a 260-pixel form a 60-pixel button starts at 260 - 70 = 190.
        b.Left = f.Width - (b.Width + SB)
    End Sub

    ''' <summary>
    ''' Antialiasing is switched on only for this fill and the caller's smoothing mode is restored
    ''' afterwards.
    ''' </summary>
    Public Shared Sub DrawFilledPath(ByVal g As Graphics, ByVal gp As Drawing2D.GraphicsPath, ByVal b As Brush)
        Dim oldsm As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.FillPath(b, gp)
        g.SmoothingMode = oldsm
    End Sub

    Public Shared Sub DrawPath(ByVal g As Graphics, ByVal gp As Drawing2D.GraphicsPath, ByVal p As Pen)
        Dim oldsm As SmoothingMode = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.DrawPath(p, gp)
        g.SmoothingMode = oldsm
    End Sub

    ''' <summary>
    ''' Bounds of the control in its parent's coordinates.
    ''' </summary>
    Public Shared Function ControlRect(ByVal c As Control) As Rectangle
        Return New Rectangle(c.Left, c.Top, c.Width, c.Height)
    End Function

    ''' <summary>
    ''' The child's bounds moved by the container's position, giving them in the container's
    ''' parent's coordinates.
    ''' </summary>
    Public Shared Function ControlRect(ByVal container As Control, ByVal child As Control) As Rectangle
        Return New Rectangle(container.Left + child.Left, container.Top + child.Top, child.Width, child.Height)
    End Function

    ''' <summary>
    ''' Same size as the control, with the origin at 0,0.
    ''' </summary>
    Public Shared Function ControlRectOrigin(ByVal c As Control) As Rectangle
        Return New Rectangle(0, 0, c.Width, c.Height)
    End Function

    ''' <summary>
    ''' The primary screen's working-area height less 32 pixels.
    ''' </summary>
    Public Shared Function MaxHeight() As Integer
        Return Screen.PrimaryScreen.WorkingArea.Height - 32
    End Function

#Region "SecEnrol Async to SoftTokenCommand"

    ''' <summary>
    ''' Builds the GETINFO response, posts it to url and branches on the prefix of the server's
    ''' reply: a complete result stores the token and shows the token list, a repeated GETINFO
    ''' request opens the info view again, and anything else ends the HTTP session. The returned
    ''' string is always "OK"; the outcome shows only through the view that is switched to.
    ''' </summary>
    Function EnrolSubmit(ByVal url As String, ByVal x As Integer, ByVal y As Integer) As String

        Dim returncode As String = ""

        SecEnrolClient.MakeGetInfoResponsePOST()
        returncode = HTTP.HTTPPost(url, SecEnrolClient.post, False)
        ' Only the first line of the reply is logged.
        SoftTokenCommon.Log("App: EnrolSubmit: Server returned:" & returncode.Split({vbCrLf}, StringSplitOptions.None)(0))

        If returncode.StartsWith("RESULT:OK,COMPLETE") Then
            SoftTokenCommon.Log("App: EnrolSubmit: SUCCESS!")

            ' PERSIST (SECURE)
            If Env.WriteTokenSecure(-2, SecEnrolClient.SOFTTOKEN) Then
                SoftTokenCommon.Log("App: EnrolSubmit: WriteToken success")
            Else
                SoftTokenCommon.Log("App: EnrolSubmit: WriteToken error")
            End If

            ' The HTTP session is ended before the token view is shown, whether or not the token
            ' was written.
            HTTP.EndSession()

            'Show them the token
            Dim tf As Form = New TokenView
            SwitchView(tf, x, y, False)

        ElseIf returncode.StartsWith("RESULT:OK,GETINFO") Then
            ' We sent a getinfo response in error. Repeat.
            SoftTokenCommon.Log("App: EnrolSubmit: our GETINFO response failed, lets try again")
            ' The reply is parsed again with the auth-response line parser; the info view reopens
            ' only when that returns Nothing, the result is an accept and at least one of the
            ' three request flags is set.
            SecEnrolClient.IgnoreSoftTokenURL = True
            Dim sReturnCode As String = SecEnrolClient.ProcessEnrolResponse(returncode, AddressOf SecEnrolClient.ParseLineAuthPostResponse)
            If sReturnCode Is Nothing Then
                If SecEnrolClient.RESULT = SecEnrolClient.AuthResult.authAccept Then
                    If SecEnrolClient.bUSERCREATEPIN Or SecEnrolClient.bGETMBNUMBER Or SecEnrolClient.bENROL Then
                        Dim etv As Form = New EnrolViewGetInfo(SecEnrolClient.MESSAGE, Nothing, Nothing, Nothing, Nothing, -1, -1, -1)
                        SwitchView(etv, x, y, False)
                    End If
                Else
                    SoftTokenCommon.Log("App: EnrolSubmit: Unexpected")
                End If
            End If
        Else
            SoftTokenCommon.Log("App: EnrolSubmit: Failed")
            HTTP.EndSession()
        End If

        Return "OK"

    End Function

    ''' <summary>
    ''' Removes a leading "ERR " in any letter case, using the current culture: "err timeout"
    ''' becomes "timeout", and other strings are returned unchanged.
    ''' </summary>
    Function TidyErr(ByVal s As String) As String
        If s.StartsWith("ERR ", StringComparison.CurrentCultureIgnoreCase) Then
            TidyErr = s.Substring(4)
        Else
            TidyErr = s
        End If
    End Function

#End Region


End Class
