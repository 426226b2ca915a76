Imports System.Net

Public Class EnrolRulesTests
    ''' <summary>
    ''' Resets SecEnrolClient's defaults, then turns each | into CRLF so a one-line string stands
    ''' for a multi-line reply, and runs it through the given line parser; Nothing means the reply
    ''' was accepted, otherwise the returned text is the error.
    ''' </summary>
    Shared Function Parse(reply As String, pl As SecEnrolClient.ParseLine) As String
        SecEnrolClient.DefaultValues()
        Return SecEnrolClient.ProcessEnrolResponse(reply.Replace("|", vbCrLf), pl)
    End Function

    <Fact>
    Sub GetReplyParsing()
        ' VERSION is zeroed first so the 7200 checked below can only come from the reply. A
        ' RESULT:ERR line comes back as its text after RESULT:, while PASSWORD:yes, an INPUT line
        ' and a line with no colon each give ErrParse in a GET reply.
        SecEnrolClient.VERSION = 0
        Assert.Null(Parse("RESULT:OK|VERSION:7200|PASSWORD:True|", AddressOf SecEnrolClient.ParseLineAuthGetResponse))
        Assert.Equal((7200, True, False).ToString(), (SecEnrolClient.VERSION, SecEnrolClient.bPASSWORD, SecEnrolClient.bPASSCODE).ToString())
        Assert.Equal("ERR Server busy", Parse("RESULT:ERR Server busy|", AddressOf SecEnrolClient.ParseLineAuthGetResponse))
        Assert.Equal(SecEnrolClient.ErrParse, Parse("RESULT:OK|PASSWORD:yes|", AddressOf SecEnrolClient.ParseLineAuthGetResponse))
        Assert.Equal(SecEnrolClient.ErrParse, Parse("RESULT:OK|INPUT:X=1|", AddressOf SecEnrolClient.ParseLineAuthGetResponse))
        Assert.Equal(SecEnrolClient.ErrParse, Parse("no colon here|", AddressOf SecEnrolClient.ParseLineAuthGetResponse))
    End Sub

    <Fact>
    Sub PostReplyParsing()
        ' Login in the prompt is replaced by the configured submit label, the INPUT value is
        ' form-encoded into post (a b becomes a+b), and the colonless line after MESSAGE is joined
        ' to it with CRLF rather than rejected.
        SecEnrolClient.VERSION = 7200
        Ini.StrButtonSubmit = "Submit"
        Assert.Null(Parse("RESULT:OK,CHALLENGE|PROMPT:Type it, Then Press Login|INPUT:ROUND=a b|MESSAGE:first|second|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.Equal(SecEnrolClient.AuthResult.authChallenge, SecEnrolClient.RESULT)
        Assert.Equal("Type it, Then Press Submit", SecEnrolClient.PROMPT)
        Assert.Equal("ROUND=a+b", SecEnrolClient.post)
        Assert.Equal("first" & vbCrLf & "second", SecEnrolClient.MESSAGE)

        ' Empty and blank entries are dropped from a question list: a,,b keeps 2, and a list left
        ' empty, as from " , ", becomes Nothing.
        Assert.Null(Parse("RESULT:OK,GETINFO|QUESTIONS1:a,,b|QUESTIONS3: , |", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.Equal(2, SecEnrolClient.QUESTIONS1.Count)
        Assert.Null(SecEnrolClient.QUESTIONS3)

        ' A non-Boolean ENROL value surfaces as an exception message, a bad SOFTTOKENURL as ERR
        ' with the URL parser's message, an unknown key as ErrParse, and an unknown result such as
        ' OK,LATER is returned as is with RESULT set to authError.
        Assert.StartsWith("Exception: ", Parse("RESULT:OK,GETINFO|INPUT:ENROL=maybe|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.StartsWith("ERR Soft token URL error: Invalid scheme", Parse("RESULT:OK,GETINFO|INPUT:SOFTTOKENURL=http://totp/a|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.Equal(SecEnrolClient.ErrParse, Parse("RESULT:OK,GETINFO|COLOUR:blue|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.Equal("OK,LATER", Parse("RESULT:OK,LATER|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        Assert.Equal(SecEnrolClient.AuthResult.authError, SecEnrolClient.RESULT)
    End Sub

    <Fact>
    Sub PostBuilding()
        SecEnrolClient.DefaultValues()
        SecEnrolClient.post = "stale=1"
        ' The builder replaces any stale post; fields go in the order userid, PASSWORD, PASSCODE,
        ' with space as + and & as %26. When bPASSWORD is set, the form without a password is
        ' refused.
        SecEnrolClient.MakeAuthPOST("a b&c", "pw", "123")
        Assert.Equal("userid=a+b%26c&PASSWORD=pw&PASSCODE=123", SecEnrolClient.post)
        SecEnrolClient.bPASSWORD = True
        Assert.Equal("ERR Need password", SecEnrolClient.MakeAuthPOST("a", "123"))
        SecEnrolClient.DefaultValues()
        ' After DefaultValues no INPUT data has been received, so both follow-up builders refuse
        ' to run.
        Assert.Equal("ERR Expecting POST data", SecEnrolClient.MakeChallengeResponsePOST("123"))
        Assert.Equal("ERR Expecting POST data", SecEnrolClient.MakeGetInfoResponsePOST())

        OnUi(Sub() StartTray())
        Assert.Null(Parse("RESULT:OK,GETINFO|INPUT:SOFTTOKENURL=otpauth://totp/alice?secret=" & ProgramTests.KEY & "|INPUT:USERCREATEPIN=True|INPUT:ENROL=True|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        SecEnrolClient.PIN = "Ab3x9k"
        SecEnrolClient.QUESTION1 = "q1"
        SecEnrolClient.ANSWER1 = "a1"
        SecEnrolClient.QUESTION2 = "q2"
        SecEnrolClient.ANSWER2 = "a2"
        SecEnrolClient.QUESTION3 = Nothing
        Assert.Null(SecEnrolClient.MakeGetInfoResponsePOST())
        ' The three INPUT fields from the reply come first, so CHECKCODE is the fourth field and
        ' must be a valid passcode for KEY; then come the PIN and the two question and answer
        ' pairs, with none for the third question left Nothing.
        Dim fields As String() = SecEnrolClient.post.Split("&"c)
        Assert.StartsWith("CHECKCODE=", fields(3))
        AssertPasscode(ProgramTests.KEY, fields(3).Substring("CHECKCODE=".Length))
        Assert.Equal({"PIN=Ab3x9k", "question1=q1", "answer1=a1", "question2=q2", "answer2=a2"}, fields.Skip(4))
    End Sub

    ''' <summary>
    ''' Parses a GETINFO reply that asks for a PIN of the given length and upper and lower case
    ''' counts plus two question lists, then shows an EnrolViewGetInfo for it and returns the view
    ''' that is current.
    ''' </summary>
    Shared Function GetInfoView(pinlength As Integer, upper As Integer, lower As Integer) As EnrolViewGetInfo
        StartTray()
        SecEnrolClient.DefaultValues()
        Assert.Null(Parse("RESULT:OK,GETINFO|INPUT:USERCREATEPIN=True|PINLENGTH:" & pinlength & "|UPPERCASE:" & upper & "|LOWERCASE:" & lower &
                          "|INPUT:ENROL=True|QUESTIONS1:q1,q2,q3|QUESTIONS2:q1,q2,q3|", AddressOf SecEnrolClient.ParseLineAuthPostResponse))
        App.SwitchView(New EnrolViewGetInfo(), 0, 0, False)
        Return DirectCast(View(), EnrolViewGetInfo)
    End Function

    <Theory>
    <InlineData("123456", "Oakwood", "Pin must not be a raising sequence, this is too weak")>
    <InlineData("654321", "Oakwood", "Pin must not be a falling sequence, this is too weak")>
    <InlineData("111111", "Oakwood", "Pin must not use all the same characters, this is too weak")>
    <InlineData("121212", "ab", "Answer to secret questions must be at least 3 characters long")>
    <InlineData("121212", "Oakwood Street", "Answer to secret questions can not be longer than 13 characters")>
    Sub PinAndAnswerChecksShowTheirMessage(pin As String, answer As String, message As String)
        ' Each row breaks one rule: the first three pins are a rising run, a falling run and a
        ' repeat while 121212 passes, and the answers are 2 and 14 characters against the 3 to 13
        ' allowed; Rex keeps the second answer valid. Submit shows a new view carrying the
        ' message.
        OnUi(Sub()
                 Dim gi As EnrolViewGetInfo = GetInfoView(6, 0, 0)
                 gi.evgiPin.Text = pin
                 gi.evgiAnswer1.Text = answer
                 gi.evgiAnswer2.Text = "Rex"
                 Click(gi.evgiSubmit)
                 Dim again As EnrolViewGetInfo = DirectCast(View(), EnrolViewGetInfo)
                 Assert.NotSame(gi, again)
                 Assert.Equal(message, again.evgi_message.Text)
             End Sub)
    End Sub

    <Fact>
    Sub PinRulesEnableSubmitAndQuestionsStayDistinct()
        OnUi(Sub()
                 ' With length 6 and one upper and one lower case letter required, only Ab1234
                 ' meets all three rules; the key-up event is raised so the view rechecks the pin
                 ' after each change.
                 Dim gi As EnrolViewGetInfo = GetInfoView(6, 1, 1)
                 For Each pin As (String, Boolean) In {("ab1234", False), ("AB1234", False), ("Ab123", False), ("Ab1234", True)}
                     gi.evgiPin.Text = pin.Item1
                     Raise(gi.evgiPin, "OnKeyUp", New KeyEventArgs(Keys.D4))
                     Assert.Equal(pin.Item2, gi.evgiSubmit.Enabled)
                 Next
                 ' Selecting the same question in the second list does not stick: the view keeps
                 ' the two selections different.
                 gi.evgiQuestions2.SelectedIndex = gi.evgiQuestions1.SelectedIndex
                 Assert.NotEqual(gi.evgiQuestions1.SelectedItem, gi.evgiQuestions2.SelectedItem)
             End Sub)
    End Sub

    <Theory>
    <InlineData("https://Enrol.Example/SecEnrol", "https://enrol.example/secenrol/enrol.exe?SoftTokenMode=7200")>
    <InlineData("https://enrol.example/", "https://enrol.example/secenrol/enrol.exe?SoftTokenMode=7200")>
    <InlineData("https://enrol.example", "https://enrol.example/secenrol/enrol.exe?SoftTokenMode=7200")>
    <InlineData("https://enrol.example/secenrol/", "https://enrol.example/secenrol/enrol.exe?SoftTokenMode=7200")>
    Sub TidyEnrolUrlEndsInTheEnrolPage(url As String, expected As String)
        ' The URL is lower-cased, a trailing secenrol part with or without a slash is not
        ' repeated, and the enrol page with SoftTokenMode taken from iProtocolVersion is appended.
        Ini.iProtocolVersion = 7200
        Ini.EnrolURL = url
        Assert.Equal(expected, Ini.TidyEnrolUrl())
    End Sub

    <Fact>
    Sub ProxySettingModes()
        Dim wc As WebClient = New WebClient()
        Dim debug As String = ""
        Dim url As String = "http://enrol.test/"
        ' off clears the proxy, and default uses the platform's default proxy.
        Assert.Equal("OK", LorviLin.Proxy.SetWebClientProxy(wc, "off", url, Nothing, debug))
        Assert.Null(wc.Proxy)
        Assert.Equal("OK", LorviLin.Proxy.SetWebClientProxy(wc, "default", url, Nothing, debug))
        Assert.Same(WebRequest.DefaultWebProxy, wc.Proxy)

        ' A manual setting lists host, port, then either credentials with user and password or
        ' default, then the bypass-local flag; with default, and with system, the caller's
        ' credentials object is used as given.
        Assert.Equal("OK", LorviLin.Proxy.SetWebClientProxy(wc, "manual,127.0.0.1,3128,credentials,u,p,true", url, Nothing, debug))
        Dim p As WebProxy = DirectCast(wc.Proxy, WebProxy)
        Assert.Equal(("http://127.0.0.1:3128/", "u", True).ToString(), (p.Address.ToString(), p.Credentials.GetCredential(p.Address, "Basic").UserName, p.BypassProxyOnLocal).ToString())

        Dim given As New NetworkCredential("carol", "pw", "corp")
        Assert.Equal("OK", LorviLin.Proxy.SetWebClientProxy(wc, "manual,127.0.0.1,3128,default,false", url, given, debug))
        Assert.Same(given, wc.Proxy.Credentials)
        Assert.Equal("OK", LorviLin.Proxy.SetWebClientProxy(wc, "system", url, given, debug))
        Assert.Same(given, wc.Proxy.Credentials)

        ' A non-numeric port, a missing bypass flag or no setting at all each give a result
        ' starting with ERR Exception instead of throwing.
        Assert.StartsWith("ERR Exception", LorviLin.Proxy.SetWebClientProxy(wc, "manual,127.0.0.1,port,default,false", url, Nothing, debug))
        Assert.StartsWith("ERR Exception", LorviLin.Proxy.SetWebClientProxy(wc, "manual,127.0.0.1,3128,default", url, Nothing, debug))
        Assert.StartsWith("ERR Exception", LorviLin.Proxy.SetWebClientProxy(wc, Nothing, url, Nothing, debug))
    End Sub
End Class
