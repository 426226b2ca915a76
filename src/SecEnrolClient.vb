' Runs a line-based authentication and enrolment exchange with a server and keeps all of its
' session state in shared fields, so every caller in the process sees the same values. A caller
' resets state with DefaultValues, builds a form-encoded body with one of the Make…POST functions,
' and passes each server reply to ProcessEnrolResponse together with a ParseLine handler. The
' handler stores what it parses in the shared fields. Those values then shape the next body: the
' challenge flag, the soft token, the PIN and the chosen questions and answers. INPUT lines in a
' reply are copied back into the body that is being built.
Imports System.Web

Public Class SecEnrolClient

    ''' <summary>
    ''' Outcome of the last authentication reply, set from its RESULT line; authUnknown is the reset
    ''' value.
    ''' </summary>
    Public Enum AuthResult
        authAccept = 0
        authDenied = 1
        authChallenge = 2
        authError = 3
        authUnknown = 4
    End Enum
    ''' <summary>
    ''' A handler receives the key/value array from one reply line and returns Nothing to go on, or
    ''' an error text that stops ProcessEnrolResponse.
    ''' </summary>
    Public Delegate Function ParseLine(ByRef a() As String) As String

    ''' <summary>
    ''' Returned for unknown keys, malformed numbers or booleans, and lines without a colon.
    ''' </summary>
    Public Const ErrParse As String = "ERR Response parse error"

    ''' <summary>
    ''' Set from the server's PASSWORD line; the two-argument MakeAuthPOST refuses to build a body
    ''' while it is True.
    ''' </summary>
    Public Shared bPASSWORD As Boolean
    Public Shared bChallenge As Boolean
    Public Shared bPASSCODE As Boolean

    ''' <summary>
    ''' Form-encoded body built up by AddToPOST. Only DefaultValues and the three-argument
    ''' MakeAuthPOST clear it, and the challenge and get-info builders require it to be non-empty.
    ''' </summary>
    Public Shared post As String = ""
    ''' <summary>
    ''' Once a MESSAGE line is seen, every later line of the same reply is appended to MESSAGE
    ''' instead of being parsed.
    ''' </summary>
    Private Shared bMessage As Boolean = False
    Public Shared MESSAGE As String = ""

    ''' <summary>
    ''' DefaultValues does not reset this, so a VERSION parsed from an earlier reply decides the
    ''' default of bPASSCODE on the next reset.
    ''' </summary>
    Public Shared VERSION As Integer = 0
    Public Shared RESULT As AuthResult = AuthResult.authUnknown
    Public Shared SOFTTOKENURL As String = ""
    Public Shared bUSERCREATEPIN As Boolean = False
    Public Shared bGETMBNUMBER As Boolean = False
    Public Shared bENROL As Boolean = False
    Public Shared PROMPT As String = ""

    ''' <summary>
    ''' Counts sent by the server; an empty value is stored as 0.
    ''' </summary>
    Public Shared UPPERCASE As Integer = 0
    Public Shared LOWERCASE As Integer = 0
    Public Shared PIN As String = ""

    Public Shared PINLENGTH As Integer = 0

    ''' <summary>
    ''' Choice lists parsed from comma-separated values; QUESTIONS3 is set to Nothing when its list
    ''' has no entries.
    ''' </summary>
    Public Shared QUESTIONS1 As Collection = Nothing
    Public Shared QUESTIONS2 As Collection = Nothing
    Public Shared QUESTIONS3 As Collection = Nothing

    Public Shared QUESTION1 As String = ""
    Public Shared QUESTION2 As String = ""
    Public Shared QUESTION3 As String = ""
    Public Shared ANSWER1 As String = ""
    Public Shared ANSWER2 As String = ""
    Public Shared ANSWER3 As String = ""

    ''' <summary>
    ''' When True, SOFTTOKENURL is not parsed and no CHECKCODE field is added to the get-info body.
    ''' </summary>
    Public Shared IgnoreSoftTokenURL As Boolean = False
    ''' <summary>
    ''' Filled by Env.ParseAuthURL2 from SOFTTOKENURL and later read to produce the check code.
    ''' </summary>
    Public Shared SOFTTOKEN As SoftTokenCommon.SoftTokenInfo

    ''' <summary>
    ''' Resets per-attempt state. bPASSCODE follows the retained VERSION: 0 or 7100 gives True, and
    ''' 7200 or higher gives False.
    ''' </summary>
    Public Shared Sub DefaultValues()
        SoftTokenCommon.Log("SecEnrolClient: DefaultValues: begin")

        post = ""
        RESULT = AuthResult.authUnknown
        MESSAGE = ""
        bPASSWORD = False
        SoftTokenCommon.Log("SecEnrolClient: DefaultValues: VERSION:" & VERSION.ToString)
        If VERSION < 7200 Then
            bPASSCODE = True
        Else
            bPASSCODE = False
        End If
        bMessage = False
        bENROL = False
        bUSERCREATEPIN = False
        bGETMBNUMBER = False
        PROMPT = ""
        bChallenge = False
        UPPERCASE = 0
        LOWERCASE = 0
        PIN = ""
        PINLENGTH = 0
        SOFTTOKENURL = ""
        SOFTTOKEN = Nothing
        QUESTIONS1 = Nothing
        QUESTIONS2 = Nothing
        QUESTIONS3 = Nothing
        QUESTION1 = ""
        QUESTION2 = ""
        QUESTION3 = ""
        ANSWER1 = ""
        ANSWER2 = ""
        ANSWER3 = ""
        IgnoreSoftTokenURL = False

        SoftTokenCommon.Log("SecEnrolClient: DefaultValues: end")
    End Sub

    ''' <summary>
    ''' Only the value is URL-encoded; the name is used as given, even when it comes from a server
    ''' INPUT line. Example: with post "userid=a", adding ("PIN", "1 2") gives
    ''' "userid=a&amp;PIN=1+2".
    ''' </summary>
    Public Shared Sub AddToPOST(ByVal name As String, ByVal value As String)
        Dim encodedValue As String = HttpUtility.UrlEncode(value)
        If post.Length = 0 Then
            post = name & "=" & encodedValue
        Else
            post = post & "&" & name & "=" & encodedValue
        End If
    End Sub

    ''' <summary>
    ''' Build the POST data for a new authentication attempt.
    ''' </summary>
    ''' <returns>error or null if success</returns>
    Public Shared Function MakeAuthPOST(ByVal userid As String, ByVal password As String, ByVal passcode As String) As String
        ' Starts a fresh body for a new attempt, so INPUT fields echoed from earlier replies are
        ' dropped; this function returns Nothing in every case.
        post = ""
        AddToPOST("userid", userid)
        AddToPOST("PASSWORD", password)
        AddToPOST("PASSCODE", passcode)

        Return Nothing
    End Function
    ''' <summary>
    ''' Does not clear post, so these fields are appended to whatever is already there.
    ''' </summary>
    Public Shared Function MakeAuthPOST(ByVal userid As String, ByVal passcode As String) As String
        If bPASSWORD Then
            Return "ERR Need password"
        End If

        AddToPOST("userid", userid)
        AddToPOST("PASSCODE", passcode)

        Return Nothing
    End Function
    ''' <summary>
    ''' Appends the passcode to the body that already holds the INPUT fields echoed from the
    ''' challenge reply.
    ''' </summary>
    Public Shared Function MakeChallengeResponsePOST(ByVal passcode As String) As String
        If post Is Nothing OrElse post.Length = 0 Then
            Return "ERR Expecting POST data"
        End If

        AddToPOST("PASSCODE", passcode)

        Return Nothing
    End Function
    ''' <summary>
    ''' Adds the fields the server asked for in the last reply: a check code, an optional PIN and
    ''' the chosen security questions with their answers.
    ''' </summary>
    Public Shared Function MakeGetInfoResponsePOST() As String
        SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: begin")

        If post Is Nothing OrElse post.Length = 0 Then
            SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: error, expecting existing post data")
            Return "ERR Expecting POST data"
        End If

        If IgnoreSoftTokenURL Then
            SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: skipping checkcode")
        Else
            Dim response As String = ""
            Dim out As String
            ' "OK1" means the passcode is computed here from SOFTTOKEN; "OK2" means the value
            ' Env.NewToken returns through response is sent as the check code.
            out = Env.NewToken(SOFTTOKEN, response, True)
            If out = "OK1" Then
                SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: newtoken OK1 -> tv")

                ' The counter comes from the token period and the current seconds, and the base32
                ' seed is decoded before the passcode is generated from it.
                Dim counter As Integer = Env.GetCounter(SOFTTOKEN.period, Env.GetCurrentSeconds)
                Dim targetPasscode As String = Env.GetPasscode(SoftTokenCommon.Base32Decode(SOFTTOKEN.seed32), counter)
                SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: first passcode: [hidden]")
                AddToPOST("CHECKCODE", targetPasscode)
            ElseIf out = "OK2" Then
                SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: newtoken OK2 -> rv  [response: hidden]")
                AddToPOST("CHECKCODE", response)
            Else
                ' Any other result stops here, so no PIN or question fields are added either.
                Return "ERR Failed to generated Checkcode"
            End If

        End If

        ' The PIN is sent only when the server's USERCREATEPIN input was True.
        If bUSERCREATEPIN Then
            SoftTokenCommon.Log("SecEnrolClient: MakeGetInfoResponsePOST: adding PIN")
            AddToPOST("PIN", PIN)
        End If
        If bENROL Then
            AddToPOST("question1", QUESTION1)
            AddToPOST("answer1", ANSWER1)
            AddToPOST("question2", QUESTION2)
            AddToPOST("answer2", ANSWER2)
            If QUESTION3 IsNot Nothing Then
                AddToPOST("question3", QUESTION3)
                AddToPOST("answer3", ANSWER3)
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits the reply into lines and skips blank lines and lines starting with "#". Each
    ''' remaining line is split at its first colon and passed to pl, and processing stops at the
    ''' first non-Nothing result. If no line reaches the handler, the result is an empty string
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function ProcessEnrolResponse(ByVal response As String, ByVal pl As ParseLine) As String

        ' Lines end at LF; the Trim below removes a trailing CR from CRLF replies.
        Dim responses() As String = response.Split(vbLf)

        Dim error_out As String = ""
        bMessage = False

        For Each line As String In responses
            line = line.Trim()
            If line.Length = 0 OrElse line.StartsWith("#") Then
                Continue For
            End If
            ' MESSAGE text continues to the end of the reply, including later lines that contain
            ' colons.
            If bMessage Then
                MESSAGE &= vbCrLf & line
                Continue For
            End If

            ' Only the first colon splits, so "KEY:a:b" yields the key "KEY" and the value "a:b".
            Dim kvp() As String = line.Split(":".ToCharArray, 2)
            If kvp.Length <> 2 Then
                error_out = ErrParse
                Exit For
            End If

            Select Case kvp(0)
                Case "INPUT"
                    ' INPUT lines become three elements split at the first "=": "INPUT:ENROL=true"
                    ' gives {"INPUT","ENROL","true"}, and "INPUT:X" gives {"INPUT","X",""}.
                    ReDim Preserve kvp(2)
                    Dim vv() As String = Split(kvp(1), "=".ToCharArray, 2)
                    kvp(1) = vv(0)
                    If vv.Length = 1 Then
                        kvp(2) = ""
                    Else
                        kvp(2) = vv(1)
                    End If
                ' MESSAGE lines never reach the handler.
                Case "MESSAGE"
                    MESSAGE = kvp(1)
                    bMessage = True
                    Continue For
            End Select

            Dim args() As Object = {kvp}

            Try
                ' Exceptions thrown by the handler, such as Boolean.Parse on a non-boolean INPUT
                ' value, are turned into an "Exception: " error text.
                error_out = CStr(pl.DynamicInvoke(args))
            Catch ex As Exception
                error_out = ("Exception: " & ex.Message)
            End Try


            If error_out IsNot Nothing Then
                Exit For
            End If

        Next

        Return error_out

    End Function

    ''' <summary>
    ''' Handles the reply to the first request. It accepts only the RESULT, VERSION and PASSWORD
    ''' keys, and any RESULT other than "OK" is returned as the error text itself.
    ''' </summary>
    Public Shared Function ParseLineAuthGetResponse(ByRef a() As String) As String

        Select Case a(0)

            Case "RESULT"
                If a(1) = "OK" Then
                Else
                    Return a(1)
                End If
            Case "VERSION"
                If Not Integer.TryParse(a(1), VERSION) Then
                    Return ErrParse
                End If

                ' Versions below 7200 leave bPASSCODE unchanged, exactly 7200 clears it, and
                ' higher versions are only logged.
                If VERSION < 7200 Then
                ElseIf VERSION = 7200 Then
                    bPASSCODE = False
                ElseIf VERSION > 7200 Then
                    SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     unexpected version: " & VERSION.ToString)
                End If
            Case "PASSWORD"
                ' TryParse accepts "true" or "false" in any case; on failure bPASSWORD becomes
                ' False before ErrParse is returned.
                If Not Boolean.TryParse(a(1), bPASSWORD) Then
                    SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     malformed value for " & a(0))
                    Return ErrParse
                End If
            Case "INPUT"
                Return ErrParse
            Case Else
                Return ErrParse
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Handles the reply to an authentication POST: RESULT sets the outcome, INPUT lines set flags
    ''' and are echoed into post, and the remaining keys fill prompt, PIN rule and question fields.
    ''' </summary>
    Public Shared Function ParseLineAuthPostResponse(ByRef a() As String) As String

        Select Case a(0)
            Case "RESULT"
                ' "OK,GETINFO" counts as accepted; any value not listed here sets authError and is
                ' returned as the error text.
                Select Case a(1)
                    Case "OK,GETINFO"
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     AUTH SUCCESS")
                        RESULT = AuthResult.authAccept
                    Case "OK,CHALLENGE"
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     AUTH CHALLENGE")
                        RESULT = AuthResult.authChallenge
                        bChallenge = True
                    Case "OK,DENIED"
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     AUTH ACCESS DENIED")
                        RESULT = AuthResult.authDenied
                    Case Else
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     AUTH ATTEMPT ERROR: " & a(1))
                        RESULT = AuthResult.authError
                        Return a(1)
                End Select

            Case "PASSCODE"
                If Not Boolean.TryParse(a(1), bPASSCODE) Then
                    SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     malformed value for " & a(0))
                    Return ErrParse
                End If

            Case "PROMPT"
                PROMPT = a(1)
                ' The rewrite depends on a PASSCODE line that comes before PROMPT in the same
                ' reply, because bPASSCODE is read at this point.
                If bPASSCODE = False Then
                    If PROMPT.Contains("Then Press Login") Then
                        PROMPT = PROMPT.Replace("Then Press Login", "Then Press " & Ini.StrButtonSubmit)
                    End If
                End If


            Case "INPUT"

                ' Known input names update state before the shared echo below. An early return,
                ' such as a failed soft-token URL, skips that echo.
                Select Case a(1)
                    Case "ENROL"
                        ' Boolean.Parse throws on values other than true or false;
                        ' ProcessEnrolResponse turns the exception into an error text.
                        bENROL = Boolean.Parse(a(2))
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     parsed: " & bENROL.ToString)
                    Case "USERCREATEPIN"
                        bUSERCREATEPIN = Boolean.Parse(a(2))
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     parsed: " & bUSERCREATEPIN.ToString)
                    Case "PIN"
                        PIN = a(2)
                    Case "GETMBNUMBER"
                        bGETMBNUMBER = Boolean.Parse(a(2))
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     parsed: " & bGETMBNUMBER.ToString)
                    Case "SOFTTOKENURL"
                        SOFTTOKENURL = a(2)
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     parsed: [url]")

                        ' parse and store values
                        Dim pout As String = ""
                        ' When ignored, SOFTTOKEN keeps its current value and parsing continues as
                        ' if the URL had been read.
                        If IgnoreSoftTokenURL Then
                            SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse: ignoring soft token url")
                            pout = "OK"
                        Else
                            Try
                                pout = Env.ParseAuthURL2(SOFTTOKENURL, SOFTTOKEN)
                            Catch ex As Exception
                                pout = "Exception: " & ex.Message
                            End Try
                        End If

                        If pout <> "OK" Then
                            Return "ERR Soft token URL error: " & pout
                        End If
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse: parsed soft token url: desc: " & SOFTTOKEN.desc)
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse: parsed soft token url: seed: [hidden]")

                    Case Else
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     not handled (just copying back to post)")
                        ' just pass onto next round of POST
                End Select
                ' Every INPUT that gets this far is sent back in the next body under the same
                ' name, with its value URL-encoded.
                AddToPOST(a(1), a(2))

            Case "PINLENGTH"
                If Not Integer.TryParse(a(1), PINLENGTH) Then
                    SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     malformed value for " & a(0))
                    Return ErrParse
                End If

            Case "UPPERCASE"
                ' An empty value means 0; a non-numeric value fails the whole reply.
                If a(1).Length > 0 Then
                    If Not Integer.TryParse(a(1), UPPERCASE) Then
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     malformed value for " & a(0))
                        Return ErrParse
                    End If
                Else
                    UPPERCASE = 0
                End If
            Case "LOWERCASE"
                If a(1).Length > 0 Then
                    If Not Integer.TryParse(a(1), LOWERCASE) Then
                        SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     malformed value for " & a(0))
                        Return ErrParse
                    End If
                Else
                    LOWERCASE = 0
                End If

            Case "QUESTIONS1"
                SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     got QUESTIONS1: ")
                QUESTIONS1 = ParseQuestions(a(1))

            Case "QUESTIONS2"
                SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     got QUESTIONS2: ")
                QUESTIONS2 = ParseQuestions(a(1))

            Case "QUESTIONS3"
                SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     got QUESTIONS3: ")
                QUESTIONS3 = ParseQuestions(a(1))
                ' Setting this to Nothing lets callers treat an empty third list as absent.
                If QUESTIONS3.Count = 0 Then
                    QUESTIONS3 = Nothing
                End If

            Case "QUESTION1"
                QUESTION1 = a(1)

            Case "QUESTION2"
                QUESTION2 = a(1)

            Case "QUESTION3"
                QUESTION3 = a(1)

            Case "ANSWER1"
                ANSWER1 = a(1)

            Case "ANSWER2"
                ANSWER2 = a(1)

            Case "ANSWER3"
                ANSWER3 = a(1)

            Case Else
                SoftTokenCommon.Log("SecEnrolClient: - ParseLineAuthPostResponse:     unknown attribute: " & a(0))
                Return ErrParse
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits on commas and drops entries that are blank after trimming, while the kept entries
    ''' stay untrimmed: "a, b,,c" gives "a", " b", "c". The result is a VB Collection, indexed from
    ''' 1.
    ''' </summary>
    Private Shared Function ParseQuestions(ByRef a As String) As Collection

        Dim qs As New Collection
        Dim q() As String = a.Split(","c)
        For Each line As String In q
            If line.Trim.Length <> 0 Then
                qs.Add(line)
                SoftTokenCommon.Log("SecEnrolClient: - ParseQuestions:       " & line)
            End If
        Next

        Return qs

    End Function

End Class
