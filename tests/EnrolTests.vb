''' <summary>
''' Drives the enrolment flow end to end against a separate enrolment server process on loopback.
''' The server is seeded with the users table below, and every step is queued on the UI thread
''' through OnUi. Each test opens the enrolment views through Enrol, types into their fields and
''' clicks through Submit. It then reads which view is current to tell whether the flow advanced,
''' stayed put or fell back. Some tests also check the server's captured output. Others change
''' shared settings such as Ini.EnrolURL or SecEnrolClient.post mid-flow so the next request fails
''' in a chosen way.
''' </summary>
Public Class EnrolTests
    ''' <summary>
    ''' Per the header row, alice needs a PIN and three questions, bob gets a passcode challenge
    ''' with 222333, and carol answers two questions; the tests below depend on these rows.
    ''' </summary>
    Const USERS As String = "# id passcode password challenge pin questions" & vbLf &
                            "alice 123456 secret no yes 3" & vbLf & "bob 222333 secret yes no 0" & vbLf & "carol 444555 secret no no 2" & vbLf

    ''' <summary>
    ''' Add with only enrolment allowed opens the enrolment view, which asks the server first.
    ''' </summary>
    Shared Function Enrol(ParamArray settings As String()) As Form
        Dim tray As App = StartTray({"AllowManual=False"}.Concat(settings).ToArray())
        tray.AddClicked(0, 0, False)
        ' The wait ends once the view stops being an enrolment view showing the please-wait text,
        ' so it also ends on a different view, such as the URL or proxy credentials prompt, which
        ' callers cast to as needed.
        Assert.True(WaitFor(Function() Not (TypeOf View() Is EnrolViewAuth AndAlso DirectCast(View(), EnrolViewAuth).evmessage.Text = Ini.StrPleaseWait)))
        Return View()
    End Function

    Shared Function Submit(eva As EnrolViewAuth, ByVal field As TextBox, value As String) As Form
        ' Returns whatever view is current after the click; callers compare it with Assert.Same to
        ' tell whether the flow stayed on the same form.
        field.Text = value
        Click(eva.evsubmit)
        Return View()
    End Function

    Shared Sub AssertEnrolled(desc As String)
        Dim tv As TokenView = DirectCast(View(), TokenView)
        Dim url As New Uri(SecEnrolClient.SOFTTOKENURL)
        Assert.Equal(desc, tv.tvdesc(0).Text)
        ' Query starts with "?", so skipping the length of "?secret=" (8) and taking 16 characters
        ' reads the key from a URL shaped like "?secret=" plus 16 characters; any other shape
        ' breaks the check.
        AssertPasscode(url.Query.Substring("?secret=".Length, 16), tv.tvpasscode(0).Text)
    End Sub

    <Fact>
    Sub AcceptedUserCreatesAPinAnswersQuestionsAndGetsTheToken()
        Using server As EnrolServerProcess = StartServer(USERS)
            OnUi(Sub()
                     Dim eva As EnrolViewAuth = DirectCast(Enrol("EnrolURL=" & server.URL), EnrolViewAuth)
                     ' With no server options the password box stays hidden.
                     Assert.False(eva.evpassword.Visible)
                     Dim gi As EnrolViewGetInfo = DirectCast(Submit(eva, eva.evuserid, "alice"), EnrolViewGetInfo)
                     gi.evgiPin.Text = "Ab3x9k"
                     ' The submit button is only checked as enabled after a key-up event, so one
                     ' is raised after the PIN is typed.
                     Raise(gi.evgiPin, "OnKeyUp", New KeyEventArgs(Keys.K))
                     Assert.True(gi.evgiSubmit.Enabled)
                     gi.evgiAnswer1.Text = "Oakwood"
                     gi.evgiAnswer2.Text = "Rex"
                     gi.evgiAnswer3.Text = "Leeds"
                     Click(gi.evgiSubmit)
                     AssertEnrolled("alice")
                 End Sub)
            ' Output is read after OnUi returns, once the whole flow has run.
            Assert.Contains("alice enrolled", server.Output.ToString())
        End Using
    End Sub

    <Fact>
    Sub DeniedUserSeesTheServersMessage()
        ' The "password" option makes the server ask for a password, which it rejects for the
        ' value typed below.
        Using server As EnrolServerProcess = StartServer(USERS, "password")
            OnUi(Sub()
                     Dim eva As EnrolViewAuth = DirectCast(Enrol("EnrolURL=" & server.URL), EnrolViewAuth)
                     eva.evpassword.Text = "wrong"
                     Assert.Same(eva, Submit(eva, eva.evuserid, "carol"))
                     Assert.Equal("Wrong password", eva.everror.Text)
                     Assert.True(eva.evuserid.Visible)
                 End Sub)
        End Using
    End Sub

    <Fact>
    Sub ChallengedUserAnswersAndGetsTheToken()
        Using server As EnrolServerProcess = StartServer(USERS)
            OnUi(Sub()
                     Dim eva As EnrolViewAuth = DirectCast(Enrol("EnrolURL=" & server.URL), EnrolViewAuth)
                     ' The challenge keeps the same view and switches it from user id entry to
                     ' passcode entry.
                     Assert.Same(eva, Submit(eva, eva.evuserid, "bob"))
                     Assert.Equal("Enter your passcode, Then Press Submit", eva.evmessage.Text)
                     Assert.False(eva.evuserid.Visible)
                     Assert.True(eva.evpasscode.Visible)
                     SecEnrolClient.post = ""   ' a challenge that came without its round field
                     Assert.Same(eva, Submit(eva, eva.evpasscode, "222333"))
                     ' After the failed round the view returns to user id entry, and a full second
                     ' pass then enrols.
                     Assert.True(eva.evuserid.Visible)
                     Submit(eva, eva.evuserid, "bob")
                     Submit(eva, eva.evpasscode, "222333")
                     AssertEnrolled("bob")
                 End Sub)
        End Using
    End Sub

    <Fact>
    Sub LosingFocusDuringTheFirstRequestStillShowsTheForm()
        Using server As EnrolServerProcess = StartServer(USERS)
            OnUi(Sub()
                     StartTray("AllowManual=False", "EnrolURL=" & server.URL).AddClicked(0, 0, False)
                     ' Deactivates the view while its first request is still pending.
                     Raise(View(), "OnDeactivate", EventArgs.Empty)
                     Assert.True(WaitFor(Function() DirectCast(View(), EnrolViewAuth).evuserid.Visible))
                 End Sub)
        End Using
    End Sub

    <Fact>
    Sub AnEmptyReplyToTheSubmitLeavesTheViewOpen()
        Using server As EnrolServerProcess = StartServer(USERS)
            ' A second listener on a free loopback port answers one request by closing the
            ' response with no body.
            Dim empty As New Net.HttpListener()
            empty.Prefixes.Add("http://127.0.0.1:" & FreePort() & "/")
            empty.Start()
            empty.BeginGetContext(Sub(ar) empty.EndGetContext(ar).Response.Close(), Nothing)
            OnUi(Sub()
                     Dim eva As EnrolViewAuth = DirectCast(Enrol("EnrolURL=" & server.URL), EnrolViewAuth)
                     Dim gi As EnrolViewGetInfo = DirectCast(Submit(eva, eva.evuserid, "carol"), EnrolViewGetInfo)
                     gi.evgiAnswer1.Text = "Oakwood"
                     gi.evgiAnswer2.Text = "Rex"
                     ' Switched only now, so the earlier requests reach the real server and just
                     ' the final submit gets the empty reply.
                     Ini.EnrolURL = empty.Prefixes(0)
                     Click(gi.evgiSubmit)
                     Assert.Same(gi, View())
                 End Sub)
            empty.Close()
        End Using
    End Sub

    <Fact>
    Sub ProxyAsksForCredentialsAndRetriesWithThem()
        Using server As EnrolServerProcess = StartServer(USERS, "proxy")
            OnUi(Sub()
                     ' The host enrol.test is reached only through the manual proxy, which points
                     ' at the server's own port, where the "proxy" option answers 407.
                     Dim pc As EnrolViewGetProxyCredentials = DirectCast(Enrol("EnrolURL=http://enrol.test:" & server.Port & "/", "Proxy=manual,127.0.0.1," & server.Port & ",default,false"), EnrolViewGetProxyCredentials)
                     Assert.Contains("407", pc.evgpc_message.Text)
                     pc.evgpc_username.Text = "carol@corp"
                     pc.evgpc_password.Text = "pw"
                     Click(pc.evgpcOk)
                     ' The typed "carol@corp" is split at "@" into user name and domain.
                     Assert.Equal(("carol", "corp"), (Ini.proxycredentials.UserName, Ini.proxycredentials.Domain))
                     Assert.True(WaitFor(Function() TypeOf View() Is EnrolViewAuth AndAlso DirectCast(View(), EnrolViewAuth).evuserid.Visible))
                 End Sub)
            Assert.Contains("proxy user", server.Output.ToString())
        End Using
    End Sub

    <Fact>
    Sub MissingOrBadURLAsksForTheURLAndRetries()
        Using server As EnrolServerProcess = StartServer(USERS)
            OnUi(Sub()
                     Dim gu As EnrolViewGetURL = DirectCast(Enrol(), EnrolViewGetURL)
                     Assert.Equal(Ini.StrErrNoEnrolURL, gu.evumessage.Text)
                     gu.evguUrl.Text = "ftp://127.0.0.1/"
                     Click(gu.evguOk)
                     ' A rejected URL shows a new URL prompt, so the wait looks for a different
                     ' instance than gu.
                     Assert.True(WaitFor(Function() TypeOf View() Is EnrolViewGetURL AndAlso View() IsNot gu))
                     gu = DirectCast(View(), EnrolViewGetURL)
                     Assert.Equal("Invalid URL (must begin with http:// or https://)", gu.evumessage.Text)
                     gu.evguUrl.Text = server.URL
                     Click(gu.evguOk)
                     Assert.True(WaitFor(Function() TypeOf View() Is EnrolViewAuth AndAlso DirectCast(View(), EnrolViewAuth).evuserid.Visible))
                 End Sub)
        End Using
    End Sub

    <Fact>
    Sub RedirectHttpsRetriesTheSameURLOverHttps()
        Using server As EnrolServerProcess = StartServer(USERS, "redirecthttps")
            OnUi(Sub()
                     Assert.IsType(Of EnrolViewGetURL)(Enrol("EnrolURL=" & server.URL))
                     ' The redirect rewrites EnrolURL to https on the same host and port.
                     Assert.Equal("https://127.0.0.1:" & server.Port & "/", Ini.EnrolURL)
                 End Sub)
            ' Exactly one GET line shows the server saw only the first, plain-http request.
            Assert.Single(server.Output.ToString().Split({vbLf}, StringSplitOptions.None), Function(l) l.StartsWith("EnrolServer: GET"))
        End Using
    End Sub
End Class
