Imports System.ComponentModel
Imports System.Drawing
Imports System.Threading
Imports CButtonLib
Imports System.Windows.Forms

Public Class EnrolViewAuth
  Private app As SoftTokenTray = SoftTokenTray.GetInstance()

  Private response As String = ""
  Private WithEvents bw As BackgroundWorker
  Private bSecEnrolValid As Boolean
  Private bPleaseWait As Boolean
  Private pivot As Integer

  Public WithEvents evcancel As CButton
  Public WithEvents evsubmit As CButton

  Public Sub New()
    InitializeComponent()

    SoftTokenCommon.Log("EVA: NEW: begin")
    evuseridlabel.Text = Ini.StrUsername
    evpasswordlabel.Text = Ini.StrPassword
    evpasscodelabel.Text = Ini.StrPasscode
    everror.Text = ""
    pivot = 0
    For Each l In {evuseridlabel, evpasswordlabel, evpasscodelabel}
      Dim width = TextRenderer.MeasureText(l.Text, Ini.ffLabel).Width
      If (width > pivot) Then
        pivot = width
      End If
    Next l
    ' Pivot is the widest label plus 1.5 SB gap. For example, a widest label of 60 px with SB of 8
    ' gives 72.
    pivot += SoftTokenTray.SB * 1.5
    SoftTokenCommon.Log("EVA: NEW: pivot: " + pivot.ToString())

    evcancel = Buttons.CreateToolbarButton(Me, Ini.StrButtonCancel)
    evsubmit = Buttons.CreateToolbarButton(Me, Ini.StrButtonSubmit)

    bSecEnrolValid = False
    bPleaseWait = True
    evmessage.TextAlign = ContentAlignment.MiddleCenter

    SoftTokenCommon.Log("EVA: NEW: end")
  End Sub

  Public Sub layoutcontrols()
    SoftTokenCommon.Log("EVA: layout: begin (bSecEnrolValid=" & bSecEnrolValid.ToString() & " bPassword=" & SecEnrolClient.bPASSWORD.ToString() & " bPasscode=" & SecEnrolClient.bPASSCODE.ToString() & " bChallenge=" & SecEnrolClient.bChallenge.ToString() & ")")
    Height = 270
    Dim lh = 24
    Dim vPos = SoftTokenTray.TB
    app.PositionFullWidth(evmessage, Me, SoftTokenTray.TB, 40)
    evmessage.TextAlign = ContentAlignment.TopLeft
    vPos += evmessage.Height + 10
    evmessage.Visible = True

    If bPleaseWait Then
      evmessage.Text = Ini.StrPleaseWait
    End If

    ' Username shows except during a challenge, password only when the server asks for it outside
    ' a challenge, and the passcode box also takes the challenge answer.
    Dim bval = bSecEnrolValid AndAlso Not bPleaseWait AndAlso Not SecEnrolClient.bChallenge
    evuserid.Visible = bval
    evuseridlabel.Visible = bval
    bval = bSecEnrolValid AndAlso Not bPleaseWait AndAlso SecEnrolClient.bPASSWORD AndAlso Not SecEnrolClient.bChallenge
    evpassword.Visible = bval
    evpasswordlabel.Visible = bval
    bval = bSecEnrolValid AndAlso Not bPleaseWait AndAlso SecEnrolClient.bPASSCODE
    evpasscode.Visible = bval
    evpasscodelabel.Visible = bval

    ' Secrets are wiped on every re-layout, while the username is kept so it survives an error or
    ' a challenge round.
    evpassword.Text = ""
    evpasscode.Text = ""
    everror.Visible = True

    If bSecEnrolValid Then
      app.PositionTwins(evuseridlabel, evuserid, Me, vPos, lh, pivot)
      If SecEnrolClient.bChallenge Then
        app.PositionTwins(evpasscodelabel, evpasscode, Me, vPos, lh, pivot)
      ElseIf SecEnrolClient.bPASSWORD Then
        app.PositionTwins(evpasswordlabel, evpassword, Me, vPos + lh + 10, lh, pivot)
        app.PositionTwins(evpasscodelabel, evpasscode, Me, vPos + lh + lh + 20, lh, pivot)
      Else
        app.PositionTwins(evpasscodelabel, evpasscode, Me, vPos + lh + 10, lh, pivot)
      End If
    End If

    ' Error text sits below all three possible rows. With lh of 24, the last row spans vPos+68 to
    ' vPos+92 and the error starts at vPos+106.
    app.PositionFullWidth(everror, Me, vPos + lh * 4 + 10, 40)
    everror.TextAlign = ContentAlignment.TopLeft

    ' Sort out focus (location cursor)
    evuseridlabel.TextAlign = ContentAlignment.MiddleRight
    evuseridlabel.AutoSize = False
    evpasswordlabel.TextAlign = ContentAlignment.MiddleRight
    evpasswordlabel.AutoSize = False
    evpasscodelabel.TextAlign = ContentAlignment.MiddleRight
    evpasscodelabel.AutoSize = False
    ' Focus goes to the username only while it is empty, so a kept username moves the cursor
    ' straight to the password or passcode.
    If evuserid.Visible AndAlso evuserid.Text.Length = 0 Then
      evuserid.Focus()
    ElseIf evpassword.Visible Then
      evpassword.Focus()
    ElseIf evpasscode.Visible Then
      evpasscode.Focus()
    Else
      evcancel.Focus()
    End If

    app.PositionToolbarButtonLeft(evcancel, Me)
    app.PositionToolbarButtonRight(evsubmit, Me)
    SoftTokenCommon.Log("EVA: layout: end")
  End Sub

  ' This gets called when a key is pressed anywhere in the form.
  ' e.g. Escape, whatever is focussed.
  ' Updated AddView to ensure it passes the Escape to the underlying EnrolViewAuth.
  ' In future, will need to work only for those appropriate keys.
  Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keydata As Keys) As Boolean
    ' Escape is caught here whichever control has focus and acts as Cancel without reaching the
    ' base class.
    If (msg.WParam.ToInt32() = CInt(Keys.Escape)) Then
      SoftTokenCommon.Log("EVA: ProcessCmdKey: Escape pressed")
      EVA_cancelclicked(Nothing, Nothing)
      Return True
    Else
      ' Call the base class
      Return MyBase.ProcessCmdKey(msg, keydata)
    End If
  End Function
  Private Sub EVA_cancelclicked(ByVal sender As Object, ByVal e As EventArgs) Handles evcancel.Click
    SoftTokenCommon.Log("EVA: cancelclicked: begin")
    ' Dropping the session cookie makes the next enrolment start a new session.
    HTTP.EndSession() ' Chuck away the session cookie...
    ' Cancel returns to AddView only when both manual entry and secure enrolment are allowed;
    ' otherwise it goes to TokenView.
    If (Ini.bAllowManual And Ini.bAllowSecEnrol) Then
      Dim a As Form = New AddView()
      SoftTokenTray.SwitchView(a, Left, Top, False)
    Else
      Dim a As Form = New TokenView()
      SoftTokenTray.SwitchView(a, Left, Top, False)
    End If
    SoftTokenCommon.Log("EVA: cancelclicked: end")
  End Sub

  Private Sub EVA_KeyPressed(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles evpasscode.KeyPress, evpassword.KeyPress, evuserid.KeyPress
    ' Enter in any of the three boxes submits.
    If e.KeyChar = ControlChars.Cr Then
      SoftTokenCommon.Log("EVA: keypressed: ENTER")
      EVA_submitclicked(Nothing, Nothing)
    End If
  End Sub

  Private Sub EVA_load(sender As Object, e As EventArgs) Handles MyBase.Load
    SoftTokenCommon.Log("EVA: activated: begin")
    ' Flags from an earlier attempt are reset before the GET response is parsed.
    SecEnrolClient.DefaultValues()

    bw = New BackgroundWorker()
    bw.RunWorkerAsync()
    SoftTokenCommon.Log("EVA: activated: end")
  End Sub

  Private Sub EVA_closed(sender As Object, e As EventArgs) Handles MyBase.FormClosed
    SoftTokenCommon.Log("EVA: deactivated: begin")
    If bw IsNot Nothing Then bw = Nothing
    SoftTokenCommon.Log("EVA: deactivated: end")
  End Sub

  Private Sub bw_DoWork(sender As Object, e As DoWorkEventArgs) Handles bw.DoWork
    ThreadStart()
  End Sub

  Private Sub bw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bw.RunWorkerCompleted
    ThreadFinished()
  End Sub

  Private Sub ThreadStart()
    SoftTokenCommon.Log("EVA: ThreadStart: begin")
    ' An empty URL or a bad scheme produces a RESULT:ERR response without any network call, so
    ' ThreadFinished handles it like a server error.
    If Ini.EnrolURL.Length = 0 Then
      response = "RESULT:ERR " + Ini.StrErrNoEnrolURL

    Else
      Dim url = Ini.TidyEnrolUrl()
      Dim bHttp As Boolean = url.StartsWith("http://")
      Dim bHttps As Boolean = url.StartsWith("https://")

      response = ""
      If Not (bHttp Or bHttps) Then
        response = "RESULT:ERR Invalid URL (must begin with http:// or https://)"
      ElseIf Not Ini.bAllowHTTP And bHttp Then 'http
        response = "RESULT:ERR Http not allowed"

      Else
        ' HTTP GET "enrol" 
        ' may include cookie
        ' will end up with next step in prompting for userid/password/ passcode, or failing at this point, depending on soft token server config.
        SoftTokenCommon.Log("EVA: ThreadStart: HTTP GET /secenrol ...")
        response = HTTP.HTTPGet(url, True)
      End If
      ' Response should end up containing theftcode or error or ""
    End If
    SoftTokenCommon.Log("EVA: ThreadStart: end")
  End Sub

  ''' <summary>
  ''' This runs from RunWorkerCompleted on the UI thread, so it can update controls directly.
  ''' </summary>
  Private Sub ThreadFinished()
    SoftTokenCommon.Log("EVA: ThreadFinished: begin")
    SoftTokenCommon.Log("EVA: ThreadFinished: parsing response...")
    Dim err As String = SecEnrolClient.ProcessEnrolResponse(response, AddressOf SecEnrolClient.ParseLineAuthGetResponse)
    If err IsNot Nothing Then
      If (err = "REDIRECTHTTPS") Then
        SoftTokenCommon.Log("EVA: ThreadFinished: Redirect to https...")
        ' The secure gateway has redirected the http request to https.
        ' This essentially only tidies up the default "https://" reported by the invalid URL error.
        Dim url = Ini.TidyEnrolUrl()
        If (Not url.StartsWith("http://")) Then
          SoftTokenCommon.Log("EVA: ThreadFinished: Unexpected")
        End If
        err = Nothing
        Ini.EnrolURL = Ini.EnrolURL.ToLower().Replace("http://", "https://")
        SoftTokenCommon.Log("EVA: ThreadFinished: URL updated to: " + Ini.EnrolURL)
        ' NEW: instead of prompting the user to resubmit, just resubmit automatically
        SoftTokenCommon.Log("EVA: ThreadFinished: Trying again...")
        ' This restarts the GET from the completion handler with the https address now stored in
        ' Ini.EnrolURL, which ThreadStart reads again through TidyEnrolUrl.
        bw.RunWorkerAsync()
        Exit Sub
      End If

      If err IsNot Nothing Then
        SoftTokenCommon.Log("EVA: ThreadFinished: Error: " + err)
        ' Any error mentioning 407, the proxy authentication status, asks for proxy credentials;
        ' every other error returns to the URL entry view.
        If (err.Contains("407")) Then
          SoftTokenCommon.Log("EVA: ThreadFinished: 407: Prompting for proxy credentials")
          Dim [next] As Form = New EnrolViewGetProxyCredentials(app.TidyErr(err))
          SoftTokenTray.SwitchView([next], Left, Top, False)

        Else
          SoftTokenCommon.Log("EVA: ThreadFinished: Prompting for URL")
          ' Go back to get a full form.
          Dim a As Form = New EnrolViewGetURL(app.TidyErr(err))
          SoftTokenTray.SwitchView(a, Left, Top, False)
        End If
        Exit Sub
      End If

      ' REF: Fall thorugh if no error
    End If

    ' Carry on and display the auth form
    ' The form will be shown even if there are no visible components.
    SoftTokenCommon.Log("EVA: ThreadFinished: OK")
    ' The flags must be set before layoutcontrols so the input fields become visible.
    bSecEnrolValid = True
    bPleaseWait = False
    evmessage.Text = Ini.StrEnrolPrompt
    layoutcontrols()
    bw = Nothing
  End Sub

  Private Sub EVA_submitclicked(sender As Object, e As EventArgs) Handles evsubmit.Click
    SoftTokenCommon.Log("EVA: submitclicked: begin")
    ' Copy the field values before layoutcontrols runs, because layoutcontrols clears the password
    ' and passcode boxes.
    Dim sUserid As String = evuserid.Text
    Dim sPassword As String = evpassword.Text
    Dim sPasscode As String = evpasscode.Text
    Dim err As String = "ERR Unknown"

    ' The POST below runs on the UI thread, so Refresh forces the please-wait text to paint before
    ' it blocks.
    bPleaseWait = True
    everror.Text = ""
    layoutcontrols()
    Refresh()
    SoftTokenCommon.Log("EVA: submitclicked: Textbox: Userid:   " + sUserid)
    SoftTokenCommon.Log("EVA: submitclicked: Textbox: Password: [hidden]")
    SoftTokenCommon.Log("EVA: submitclicked: Textbox: Passcode: [hidden]")
    ' There are three request shapes: a challenge sends only the answer, password mode sends
    ' username, password and passcode, and otherwise username and passcode are sent.
    If SecEnrolClient.bChallenge Then
      err = SecEnrolClient.MakeChallengeResponsePOST(sPasscode)
    ElseIf SecEnrolClient.bPASSWORD Then '
      err = SecEnrolClient.MakeAuthPOST(sUserid, sPassword, sPasscode)
    Else
      err = SecEnrolClient.MakeAuthPOST(sUserid, sPasscode)
    End If
    If err Is Nothing Then
      ' HTTP POST authentication
      ' POST will include cookie
      ' POST will include userid das_token_userid=
      ' NOTE: POST might include base64 encoded password form parameter
      '       das_token_password={UNJAM(sPassword+sPasscode)}
      ' May respond with DAS_RESULT about further prompting or the final SoftToken_URL
      Dim response As String = HTTP.HTTPPost(Ini.TidyEnrolUrl(), SecEnrolClient.post, True)

      ' A POST has been sent to the enrolment server. We have a response.
      ' Re-render the form in case further fields need to be displayed.
      everror.Text = ""
      ' DefaultValues resets the flags before the response is parsed, but a true bPASSWORD is
      ' carried over so the password row keeps its layout.
      If SecEnrolClient.bPASSWORD Then
        SecEnrolClient.DefaultValues()
        SecEnrolClient.bPASSWORD = True
      Else
        SecEnrolClient.DefaultValues()
      End If

      bPleaseWait = False
      err = SecEnrolClient.ProcessEnrolResponse(response, AddressOf SecEnrolClient.ParseLineAuthPostResponse)
      If err Is Nothing Then
        ' Changed for v0.3.1; don't throw an error unless DAS_URL was not found.
        ' This should allow for the Challenge response stuff,
        ' which would be rejected since changes already made on server (DAS_RESULT=ERR in response).
        Select Case SecEnrolClient.RESULT
          Case SecEnrolClient.AuthResult.authAccept
            ' Acceptance counts only if the response carried a soft token URL.
            If SecEnrolClient.SOFTTOKENURL.Length = 0 Then ' SoftToken_URL was missing
              err = "ERR Soft token not found in response"
            End If

          ' On a challenge the form stays open with the server's prompt, and the fields follow the
          ' flags left by parsing.
          Case SecEnrolClient.AuthResult.authChallenge
            evmessage.ForeColor = Color.White
            evmessage.Text = SecEnrolClient.PROMPT
            layoutcontrols()
            Exit Sub

          Case SecEnrolClient.AuthResult.authDenied
            If SecEnrolClient.MESSAGE.Length > 0 Then
              err = SecEnrolClient.MESSAGE
            Else
              err = Ini.StrAccessDenied
            End If

          Case SecEnrolClient.AuthResult.authError
            err = "ERR Unexpected authentication error"

          Case SecEnrolClient.AuthResult.authUnknown
            err = "ERR Unknown authentication error"
        End Select
      End If
    End If

    If err IsNot Nothing Then
      SoftTokenCommon.Log("EVA: submitclicked:  error: " + err)
      ' Clearing the challenge flag sends the next layout back to the normal username form.
      SecEnrolClient.bChallenge = False
      bPleaseWait = False
      evmessage.Text = ""
      everror.Text = app.TidyErr(err)
      evpassword.Text = ""
      evpasscode.Text = ""
      layoutcontrols()
      ' The colour is set after layoutcontrols so the error stays red.
      everror.ForeColor = Color.Red

      Exit Sub
    End If

    ' This covers the webseal case when the user needs to supply a username and authcode.
    If SecEnrolClient.bUSERCREATEPIN Or SecEnrolClient.bGETMBNUMBER Or SecEnrolClient.bENROL Then
      SoftTokenCommon.Log("EVA: submitclicked:  Need to get info from user. Switching to EnrolGetInfo...")
      Dim [next] As Form = New EnrolViewGetInfo(Nothing, Nothing, Nothing, Nothing, Nothing, -1, -1, -1)
      SoftTokenTray.SwitchView([next], Left, Top, False)

    Else
      SoftTokenCommon.Log("EVA: submitclicked:  Nothing needed from user. Submitting...")
      ' Submit is disabled while EnrolSubmit runs so the button cannot start a second enrolment.
      evsubmit.Enabled = False
      app.EnrolSubmit(Ini.TidyEnrolUrl(), Left, Top)
      evsubmit.Enabled = True
    End If

    SoftTokenCommon.Log("EVA: submitclicked: end")
  End Sub
End Class
