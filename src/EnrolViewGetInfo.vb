Imports System.ComponentModel

''' <summary>
''' Enrolment form for choosing a PIN and two or three security questions. Throughout this class,
''' QUESTIONS3 being Nothing means two-question mode; otherwise the third question and answer are in
''' use.
''' </summary>
Public Class EnrolViewGetInfo

    ''' <summary>
    ''' Shared tray instance, used for layout helpers and for the final submit.
    ''' </summary>
    Dim app As SoftTokenTray = SoftTokenTray.GetInstance()

    ''' <summary>
    ''' Constructor for enrol view get info.
    ''' </summary>
    ''' <param name="message">Message passed to be displayed when message is invalid.</param>
    ''' <param name="pin">pin previoulsy in the textbox</param>
    ''' <param name="answer1">text of answer1 previously selected by user</param>
    ''' <param name="answer2">text of answer2 previously selected by user</param>
    ''' <param name="answer3">text of answer3 previously selected by user (can be null when in two question mode)</param>
    ''' <param name="questionindex1">index of question for dropdown 1</param>
    ''' <param name="questionindex2">index of question for dropdown 2</param>
    ''' <param name="questionindex3">index of question for dropdown 3 (can be -1 when in two question mode)</param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal message As String = Nothing, Optional ByVal pin As String = Nothing,
                Optional ByVal answer1 As String = Nothing, Optional ByVal answer2 As String = Nothing,
                Optional ByVal answer3 As String = Nothing,
                Optional ByVal questionindex1 As Integer = -1, Optional ByVal questionindex2 As Integer = -1,
                Optional ByVal questionindex3 As Integer = -1)

        ' This call is required by the designer.
        InitializeComponent()

        Log("EVGI: NEW: begin")

        ' Add any initialization after the InitializeComponent() call.
        evgiCancel = CreateToolbarButton(Me, Ini.StrButtonCancel)
        ' The Cancel and Submit buttons are created here rather than in the designer, so
        ' layoutcontrols positions them.
        evgiSubmit = CreateToolbarButton(Me, Ini.StrButtonSubmit)

        'pass in the message(s) and PIN on init up
        evgi_message.Text = IIf(message Is Nothing, "", message)

        '* default: display the already entered PIN (if previously entered)
        evgiPin.Text = IIf(pin Is Nothing, SecEnrolClient.PIN, pin)

        'set the tag for the three comboboxes
        '(these tags are used in the common_select() event handler)
        evgiQuestions1.Tag = "1"
        evgiQuestions2.Tag = "2"
        evgiQuestions3.Tag = "3"
        ' These count list positions while the stored questions are searched for, and then become
        ' the starting dropdown indices.
        Dim index1 As Integer = 0
        Dim index2 As Integer = 0
        Dim index3 As Integer = 0

        'three conditions that can lead to running through the form:
        '1 - FIRST TIME run through registration
        '2 - REPEAT running through reg, user has answered secret questions before
        '3 - REPEAT running through reg, as part of an ::_SK_SRV_FEEDBACK
        '4 - REPEAT highlighting a configured question in the dropdown
        'if answer1 is nothing, proceed...
        If answer1 Is Nothing AndAlso answer2 Is Nothing Then
            '* user is running through enrolment
            If SecEnrolClient.QUESTION1.Length > 0 AndAlso SecEnrolClient.QUESTION2.Length > 0 Then
                '* secret questions have been answered before...
                Log("EVGI: NEW: user has answered secret questions before: " + _
                    "QUESTION1:" + SecEnrolClient.QUESTION1 + " " + _
                    "QUESTION2:" + SecEnrolClient.QUESTION2)
                '
                '* question1 check
                For Each question1 In SecEnrolClient.QUESTIONS1
                    ' index1 is the position of question1 in QUESTIONS1 and only advances when
                    ' that entry does not match.
                    Log("EVGI: NEW: -- 1. checking against index:" + index1.ToString + " question:" + question1)
                    '
                    If question1 = SecEnrolClient.QUESTION1 Then
                        '
                        '* question2 check
                        For Each question2 In SecEnrolClient.QUESTIONS2
                            Log("EVGI: NEW: -- 2. checking against index:" + index2.ToString + " question:" + question2)
                            '
                            If question2 = SecEnrolClient.QUESTION2 Then
                                '
                                '* question3 check
                                If Not SecEnrolClient.QUESTIONS3 Is Nothing AndAlso _
                                    Not SecEnrolClient.QUESTION3 Is Nothing AndAlso _
                                    SecEnrolClient.QUESTION3.Length > 0 Then
                                    '
                                    For Each question3 In SecEnrolClient.QUESTIONS3
                                        Log("EVGI: NEW: -- 3. checking against index:" + index3.ToString + " question:" + question3)
                                        '
                                        If question3 = SecEnrolClient.QUESTION3 Then
                                            ' Stored answers are restored only when all three
                                            ' stored questions are found in their lists. The GoTo
                                            ' keeps the matched indices and skips the 0/1/2
                                            ' defaults below.
                                            evgiAnswer1.Text = SecEnrolClient.ANSWER1
                                            evgiAnswer2.Text = SecEnrolClient.ANSWER2
                                            evgiAnswer3.Text = SecEnrolClient.ANSWER3
                                            GoTo initdropdowns
                                        End If
                                        index3 += 1
                                    Next
                                Else
                                    ' In two-question mode, matches on the first two stored
                                    ' questions are enough.
                                    evgiAnswer1.Text = SecEnrolClient.ANSWER1
                                    evgiAnswer2.Text = SecEnrolClient.ANSWER2
                                    evgiAnswer3.Text = SecEnrolClient.ANSWER3
                                    GoTo initdropdowns
                                End If
                            End If
                            index2 += 1
                        Next
                    End If
                    index1 += 1
                Next
            End If
            ' Reached when nothing is stored or no full match is found. The dropdowns then start
            ' on three different entries.
            index1 = 0
            index2 = 1
            index3 = 2
        Else
            ' A re-shown form passes its previous values. An answer passed as Nothing shows as
            ' empty, but only when the other first answer is present. If both are Nothing, the
            ' branch above runs instead and the passed indices are ignored.
            Log("EVGI: NEW: reseting answers...")
            '* default: display the answers
            evgiAnswer1.Text = IIf(answer1 Is Nothing, "", answer1)
            evgiAnswer2.Text = IIf(answer2 Is Nothing, "", answer2)
            ' The third answer is only restored in three-question mode.
            If Not SecEnrolClient.QUESTIONS3 Is Nothing Then evgiAnswer3.Text = IIf(answer3 Is Nothing, "", answer3)

            '* default: display first items in both questions
            index1 = IIf(questionindex1 < 0, 0, questionindex1)
            index2 = IIf(questionindex2 < 0, 1, questionindex2)
            index3 = IIf(questionindex3 < 0, 2, questionindex3)
        End If

initdropdowns:
        Log("EVGI: NEW: initializing dropdowns...")
        'set the dropdown to show the questions
        If Not SecEnrolClient.QUESTIONS1 Is Nothing Then
            ' DropDownList stops free typing, so SelectedItem is always an entry from the list.
            evgiQuestions1.DropDownStyle = ComboBoxStyle.DropDownList
            evgiQuestions1.DataSource = SecEnrolClient.QUESTIONS1
            ' Setting the data and index raises SelectedIndexChanged, so evgi_questionselected may
            ' move a duplicate choice before the form is shown.
            evgiQuestions1.SelectedIndex = index1
            '
            If Not SecEnrolClient.QUESTIONS2 Is Nothing Then
                evgiQuestions2.DropDownStyle = ComboBoxStyle.DropDownList
                evgiQuestions2.DataSource = SecEnrolClient.QUESTIONS2
                evgiQuestions2.SelectedIndex = index2
                '
                If Not SecEnrolClient.QUESTIONS3 Is Nothing Then
                    Log("EVGI: NEW: showing question 3...")
                    evgiQuestions3.DropDownStyle = ComboBoxStyle.DropDownList
                    evgiQuestions3.DataSource = SecEnrolClient.QUESTIONS3
                    evgiQuestions3.SelectedIndex = index3
                    ' The third row is shown or hidden here to match the mode. layoutcontrols
                    ' leaves space for it only in three-question mode.
                    evgiQuestions3.Show()
                    evgiAnswer3.Show()
                Else
                    Log("EVGI: NEW: hiding question 3...")
                    evgiQuestions3.Hide()
                    evgiAnswer3.Hide()
                End If
            End If
        End If

        Log("EVGI: NEW: end")

    End Sub 'Enrolview_getinfo

    ''' <summary>
    ''' Layout controls - needed by SwitchView().
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub layoutcontrols()

        Log("EVGI: layout: begin")

        ' The height is reset before growing by the content below, so calling this again does not
        ' add to the previous height.
        Me.Height = 100

        '
        '* set form control visibility before calculating the height of the form
        evgiPinLabel.Visible = SecEnrolClient.bUSERCREATEPIN
        evgiPin.Visible = SecEnrolClient.bUSERCREATEPIN
        evgiQuestionsLabel.Visible = SecEnrolClient.bENROL
        evgiQuestions1.Visible = SecEnrolClient.bENROL
        evgiAnswer1.Visible = SecEnrolClient.bENROL
        evgiQuestions2.Visible = SecEnrolClient.bENROL
        evgiAnswer2.Visible = SecEnrolClient.bENROL

        '
        Dim verticalOffset As Integer = SoftTokenTray.TB
        '
        '* PIN create/enter (PIN)
        If SecEnrolClient.bUSERCREATEPIN Then
            '
            Dim pinmessage As String
            pinmessage = "Please choose $EN_INDEFINITE_ARTICLE$ $PINLENGTH$-character PIN. "
            ' "eight" starts with a vowel sound, so an 8-character PIN reads "an 8-character PIN"
            ' and a 6-character one reads "a 6-character PIN".
            If SecEnrolClient.PINLENGTH = 8 Then
                pinmessage = pinmessage.Replace("$EN_INDEFINITE_ARTICLE$", "an")
            Else
                pinmessage = pinmessage.Replace("$EN_INDEFINITE_ARTICLE$", "a")
            End If
            pinmessage = pinmessage.Replace("$PINLENGTH$", SecEnrolClient.PINLENGTH.ToString)
            'build the message - show uppercase text if there is more than one uppercase required
            If SecEnrolClient.UPPERCASE > 0 Or SecEnrolClient.LOWERCASE > 0 Then
                pinmessage &= " (Must contain at least $UPPERCASE$ uppercase and at least $LOWERCASE$ " + _
                    "lowercase characters)."
                pinmessage = pinmessage.Replace("$UPPERCASE$", SecEnrolClient.UPPERCASE.ToString)
                pinmessage = pinmessage.Replace("$LOWERCASE$", SecEnrolClient.LOWERCASE.ToString)
            End If
            '
            evgiPinLabel.Text = pinmessage
            '
            app.PositionFullWidth(evgiPinLabel, Me, verticalOffset, 50)
            ' Each row moves the next one down by its own height plus a 10 pixel gap.
            verticalOffset += evgiPinLabel.Height + 10
            app.PositionFullWidth(evgiPin, Me, verticalOffset, 50)
            verticalOffset += evgiPin.Height + 10
            '
            SetButtonEnabledState(evgiSubmit, CheckPIN)
            '
        End If

        '
        '* Security Questions (ENROL)
        '
        If SecEnrolClient.bENROL = True Then
            evgiQuestionsLabel.Text = "Please select " & IIf(SecEnrolClient.QUESTIONS3 Is Nothing, "two", "three") & " questions and provide answers"
            app.PositionFullWidth(evgiQuestionsLabel, Me, verticalOffset, 50)
            verticalOffset += evgiQuestionsLabel.Height + 10
            app.PositionFullWidth(evgiQuestions1, Me, verticalOffset, 50)
            verticalOffset += evgiQuestions1.Height + 10
            app.PositionFullWidth(evgiAnswer1, Me, verticalOffset, 50)
            verticalOffset += evgiAnswer1.Height + 10
            app.PositionFullWidth(evgiQuestions2, Me, verticalOffset, 50)
            verticalOffset += evgiQuestions2.Height + 10
            app.PositionFullWidth(evgiAnswer2, Me, verticalOffset, 50)
            verticalOffset += evgiAnswer2.Height + 10
            '
            '* three or two question mode:
            If Not SecEnrolClient.QUESTIONS3 Is Nothing Then
                ' The third question row only takes space in three-question mode.
                app.PositionFullWidth(evgiQuestions3, Me, verticalOffset, 50)
                verticalOffset += evgiQuestions3.Height + 10
                app.PositionFullWidth(evgiAnswer3, Me, verticalOffset, 50)
                verticalOffset += evgiAnswer3.Height + 10
            End If
        End If

        '
        '* MESSAGE
        app.PositionFullWidth(evgi_message, Me, verticalOffset, 80)
        ' The extra 80 matches the message height set just below.
        Me.Height += verticalOffset + 80
        evgi_message.ForeColor = Color.Red
        evgi_message.Visible = True
        evgi_message.Height = 80
        '
        '* log
        Log(evgi_message.Top.ToString)
        Log(evgi_message.Left.ToString)
        Log(evgi_message.Width.ToString)
        Log(evgi_message.Height.ToString)
        Log(evgi_message.Text)

        '
        '* ESCAPE processing
        app.PositionToolbarButtonLeft(evgiCancel, Me)

        '
        '* ENTER processing
        app.PositionToolbarButtonRight(evgiSubmit, Me)

        Log("EVGI: layout: end")

    End Sub

#Region " KEY EVENTS "

    ''' <summary>
    ''' Catch escape keypressed.
    ''' <remarks>ESCAPE = 27</remarks>
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="keydata"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keydata As Keys) As Boolean

        ' Escape is only logged and is not handed to the base handler.
        If msg.WParam.ToInt32() = Keys.Escape Then
            '
            '* [esc] closes the application
            Log("EVGI: ProcessCmdKey: Escape pressed")
            '
        Else
            Return MyBase.ProcessCmdKey(msg, keydata)

        End If

    End Function 'ProcessCmdKey

#End Region

#Region " CHECK PIN "

    ''' <summary>
    ''' True when the typed PIN has exactly PINLENGTH characters and at least UPPERCASE upper-case
    ''' and LOWERCASE lower-case letters. Digits and symbols count toward neither. With length 6 and
    ''' one of each, "Ab1234" passes and "ab1234" fails. When the user does not create a PIN, this
    ''' always passes.
    ''' </summary>
    Private Function CheckPIN() As Boolean
        '
        If SecEnrolClient.bUSERCREATEPIN = False Then
            CheckPIN = True
            Exit Function
        End If
        '
        Dim s As String = evgiPin.Text
        '
        '* check for pattern
        Dim pin_cUpperCase As Integer = 0
        Dim pin_cLowerCase As Integer = 0
        ' Char.IsUpper and Char.IsLower also accept non-ASCII letters.
        For Each c As Char In s
            If Char.IsUpper(c) Then
                pin_cUpperCase += 1
            ElseIf Char.IsLower(c) Then
                pin_cLowerCase += 1
            End If
        Next
        '
        '* T/F - can have a false if length is not met...
        CheckPIN = (pin_cUpperCase >= SecEnrolClient.UPPERCASE) AndAlso _
                   (pin_cLowerCase >= SecEnrolClient.LOWERCASE) AndAlso _
                    s.Length = SecEnrolClient.PINLENGTH
        '
    End Function

    ''' <summary>
    ''' Check PIN is of sufficient complexity.
    ''' </summary>
    ''' <returns>Returns either nothing or an error message.</returns>
    ''' <remarks></remarks>
    Private Function CheckPINAdvanced() As String
        '
        Dim pin1 As Char
        Dim pin2 As Char
        Dim i As Int16

        ' Substring below needs at least PINLENGTH characters, which CheckPIN's exact-length rule
        ' requires.
        Dim s As String = evgiPin.Text
        Dim ct As Short

        '* if we have an bad pin sequence keep count of it here.
        ct = 0
        '* now we walk the pin until the end keeping one ahead from
        '* the current position we check for a run of characters that
        '* raises too high.
        For i = 0 To SecEnrolClient.PINLENGTH - 2
            ' Each pass compares a character with the next one, so there are PINLENGTH - 1
            ' comparisons.
            pin1 = s.Substring(i, 1)
            pin2 = s.Substring(i + 1, 1)
            Log("pin.checking position " + i.ToString + " and " + (i + 1).ToString + " for raising sequence")
            '* "Asc(pin1) + 1 = Asc(pin2)" is the easiest way to express
            '* this, but we could jazz it up with a calculation using the
            '* min/max digit/cases but I fear that the clarity wins anyway.
            If Asc(pin1) + 1 = Asc(pin2) Then
                Log("pin.raising sequence found")
                ' The PIN is rejected only if every neighbouring pair rises by one. With length 6,
                ' "123456" gives 5 and is rejected, while "123457" gives 4 and passes.
                ct += 1
            End If
        Next

        '* we need at least one good possibly silly sequence...
        If ct = SecEnrolClient.PINLENGTH - 1 Then
            Log("pin.pin must not be raising sequence")
            Return "Pin must not be a raising sequence, this is too weak"
        End If

        '* again we check to see if a character comes before the one we 
        '* are looking at... Log and check to see lowering sequences.
        '* now we walk the pin until the end keeping one ahead from
        '* the current position we check for a run of characters that
        '* drops too low.
        ct = 0
        ' Falling check: "654321" gives 5 out of 5 and is rejected.
        For i = 0 To SecEnrolClient.PINLENGTH - 2
            pin1 = s.Substring(i, 1)
            pin2 = s.Substring(i + 1, 1)
            Log("pin.checking position " + i.ToString + " and " + (i + 1).ToString + " for falling sequence")
            '* "Asc(pin1) - 1 = Asc(pin2)" is the easiest way to express
            '* this, but we could jazz it up with a calculation using the
            '* min/max digit/cases but I fear that the clarity wins anyway.
            If Asc(pin1) = Asc(pin2) + 1 Then
                Log("pin.falling sequence found")
                ct += 1
            End If
        Next

        '* we need at least one that kinds of sucks...
        If ct = SecEnrolClient.PINLENGTH - 1 Then
            Log("pin.pin must not be a falling sequence")
            Return "Pin must not be a falling sequence, this is too weak"
        End If

        '* a rare but little more strict check for the same char repeating
        '* this likely requires some sort of suggested PIN...
        ct = 0
        ' Same-character check: "111111" gives 5 out of 5 and is rejected. A mixed pattern such as
        ' "121212" is caught by none of the three checks.
        For i = 0 To SecEnrolClient.PINLENGTH - 2
            pin1 = s.Substring(i, 1)
            pin2 = s.Substring(i + 1, 1)
            Log("pin.checking position " + i.ToString + " and " + (i + 1).ToString + " for the same")
            If Asc(pin1) = Asc(pin2) Then
                Log("pin.same sequence found")
                ct += 1
            End If
        Next

        '* we need at least one that kinds of REALLY sucks...
        If ct = SecEnrolClient.PINLENGTH - 1 Then
            Log("pin.pin must not use all the same characters")
            Return "Pin must not use all the same characters, this is too weak"
        End If


        ' Nothing means the PIN passed all three checks. The caller tests Is Nothing, and the
        ' first failing check's message wins.
        Return Nothing

    End Function

#End Region

#Region " EVENT HANDLERS "

    ''' <summary>
    ''' Event handler to set button state once a key is released in pin textbox.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub evgiPin_keyup(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles evgiPin.KeyUp

        ' The submit state is re-evaluated on every key release, so the button follows the PIN
        ' rules as the user types.
        SetButtonEnabledState(evgiSubmit, CheckPIN())

        ' Any earlier error message is cleared once the user edits the PIN.
        evgi_message.Text = ""

    End Sub 'evgipin_keyup

    Private Sub evgiPin_keypressed(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles evgiPin.KeyPress

        ' Enter only submits in PIN-only mode, and only when CheckPIN passes. In enrolment mode,
        ' Enter in this box does nothing here.
        If Not SecEnrolClient.bENROL Then
            If CheckPIN() Then
                If e.KeyChar = ControlChars.Cr Then
                    Log("EVGI: keypressed: ENTER")
                    ' The handler does not read sender or e, so Nothing is passed for both.
                    evgi_submitclicked(Nothing, Nothing)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only answers 1 and 2 are wired here, so typing in answer 3 leaves the message shown.
    ''' </summary>
    Private Sub evgiAnswer_keypressed(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles evgiAnswer1.KeyUp, evgiAnswer2.KeyUp

        evgi_message.Text = ""

    End Sub

    Private Sub evgi_questionselected(ByVal sender As Object, ByVal e As System.EventArgs) Handles evgiQuestions1.SelectedIndexChanged, evgiQuestions2.SelectedIndexChanged, evgiQuestions3.SelectedIndexChanged
        ' Any exception is only logged, so a failed check never leaves this event handler.
        Try
            '
            Dim sender_combobox As ComboBox
            Dim first_combobox As ComboBox = Nothing
            Dim second_combobox As ComboBox = Nothing
            '
            sender_combobox = DirectCast(sender, ComboBox)
            Log("EVGI: evgi_questionselected: begin: index:" + sender_combobox.SelectedIndex.ToString)
            '
            '* two-question mode
            If SecEnrolClient.QUESTIONS3 Is Nothing Then
                ' In two-question mode, a duplicate choice moves the changed box by one entry.
                ' Index 0 moves forward and any other index moves back, so both on 3 puts the
                ' sender on 2. That change raises the event again, which then sees different
                ' items.
                If evgiQuestions1.SelectedItem = evgiQuestions2.SelectedItem Then
                    '
                    '* if they are the same selection, then choose the other one...
                    Log("EVGI: evgi_questionselected: same as other selection:")
                    If sender_combobox.SelectedIndex = 0 Then
                        sender_combobox.SelectedIndex += 1
                        Log("EVGI: evgi_questionselected: nudged forward")
                    Else
                        sender_combobox.SelectedIndex -= 1
                        Log("EVGI: evgi_questionselected: nudged backward")
                    End If
                Else
                    Log("EVGI: evgi_questionselected: selection ok")
                End If
                '
                '* three question mode
            Else
                '
                Log("EVGI: evgi_questionselected: sender: tag: " + sender_combobox.Tag)
                '* select the other two selected comboboxes
                Select Case sender_combobox.Tag
                    ' The tags "1", "2" and "3" are set in the constructor and pick the other two
                    ' boxes.
                    Case "1"
                        first_combobox = evgiQuestions2
                        second_combobox = evgiQuestions3
                    Case "2"
                        first_combobox = evgiQuestions1
                        second_combobox = evgiQuestions3
                    Case "3"
                        first_combobox = evgiQuestions1
                        second_combobox = evgiQuestions2
                End Select
                Log("EVGI: evgi_questionselected: other 1: tag: " + first_combobox.Tag)
                Log("EVGI: evgi_questionselected: other 2: tag: " + second_combobox.Tag)
                '
                '* check other combo1 not equal to current selected
                '* check other combo2 not equal to current selected
                If sender_combobox.SelectedItem <> first_combobox.SelectedItem AndAlso _
                   sender_combobox.SelectedItem <> second_combobox.SelectedItem Then
                    Log("EVGI: evgi_questionselected: ok")
                Else
                    '
                    '* we do \not\ have a unique selection, therefore find a unique one
                    For index As Integer = 0 To sender_combobox.Items.Count - 1
                        Log("EVGI: evgi_questionselected: checking " + index.ToString + ": " + sender_combobox.Items(index))
                        '
                        '* we do have a unique selection, so iterate this selection to it (no flicker)
                        If sender_combobox.Items(index) <> first_combobox.SelectedItem AndAlso _
                           sender_combobox.Items(index) <> second_combobox.SelectedItem Then
                            sender_combobox.SelectedIndex = index
                            Log("EVGI: evgi_questionselected: ok")
                            Exit For
                        End If
                    Next index
                End If
            End If
            '
            Log("EVGI: evgi_questionselected: end")
            '
        Catch ex As Exception
            Log("EVGI: questionselected: ex:" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Event handler for clicking on SUBMIT button.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub evgi_submitclicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles evgiSubmit.Click

        Log("EVGI: submitclicked: begin")
        Dim msg As String
        Dim newview As Form

        '
        '* Create PIN
        '
        If SecEnrolClient.bUSERCREATEPIN = True Then
            '
            '* check if PIN selection OK (loops back to show message)
            msg = CheckPINAdvanced()
            ' A non-Nothing message means the PIN failed a complexity check. The form is rebuilt
            ' with the message and nothing is stored.
            If Not msg Is Nothing Then
                '
                '* something wrong with PIN choice: restart
                Log("EVGI: submitclicked: pin issue, reloading evgi with message...")
                '
                '* recreate a whole enrolview-getinfo with message
                If SecEnrolClient.bENROL Then
                    ' PIN is passed as Nothing, so the new view fills the PIN box from
                    ' SecEnrolClient.PIN rather than from the rejected text.
                    newview = New EnrolViewGetInfo(msg, Nothing, _
                                                   evgiAnswer1.Text, evgiAnswer2.Text, evgiAnswer3.Text, _
                                                   evgiQuestions1.SelectedIndex, evgiQuestions2.SelectedIndex, _
                                                   evgiQuestions3.SelectedIndex)
                Else
                    newview = New EnrolViewGetInfo(msg, Nothing, _
                                                   Nothing, Nothing, Nothing, _
                                                   -1, -1, -1)
                End If
                SoftTokenTray.SwitchView(newview, Me.Left, Me.Top, False)
                Exit Sub
            End If
            '
        End If

        '
        '* check for answers validity before going to the web (loops back to show message)
        '*
        If SecEnrolClient.bENROL Then
            '
            '* check all answers are at least 3 chars long
            Dim ans1 As String = evgiAnswer1.Text
            Dim ans2 As String = evgiAnswer2.Text
            ' In two-question mode, ans3 gets a 5-character placeholder that passes both the 3 and
            ' 13 limits.
            Dim ans3 As String = IIf(SecEnrolClient.QUESTIONS3 Is Nothing, ".....", evgiAnswer3.Text)
            Dim index1 As Integer = evgiQuestions1.SelectedIndex
            Dim index2 As Integer = evgiQuestions2.SelectedIndex
            Dim index3 As Integer = evgiQuestions3.SelectedIndex
            If ans1.Length < 3 OrElse ans2.Length < 3 OrElse _
               ans3.Length < 3 Then
                Log("EVGI: submitclicked: a secret question answer is too short, reloading evgi with message...")
                Dim msg1 As String = "Answer to secret questions must be at least 3 characters long"
                ' The PIN is only carried over when the user is creating one.
                Dim pin As String = IIf(SecEnrolClient.bUSERCREATEPIN, evgiPin.Text, Nothing)
                ' Answers that break the rule go back as Nothing, so those boxes come back empty.
                ' If both ans1 and ans2 are Nothing, the constructor ignores the passed indices
                ' and reloads the stored or default questions.
                ans1 = IIf(ans1.Length < 3, Nothing, ans1)
                ans2 = IIf(ans2.Length < 3, Nothing, ans2)
                ans3 = IIf(ans3.Length < 3, Nothing, ans3)
                newview = New EnrolViewGetInfo(msg1, pin, ans1, ans2, ans3, index1, index2, index3)
                SoftTokenTray.SwitchView(newview, Me.Left, Me.Top, False)
                Exit Sub
            End If
            '
            '* other answers are longer than 13 chars
            If ans1.Length > 13 OrElse ans2.Length > 13 OrElse _
               ans3.Length > 13 Then
                Log("EVGI: submitclicked: a secret question answer is too long, reloading evgi with message...")
                Dim msg2 As String = "Answer to secret questions can not be longer than 13 characters"
                Dim pin As String = IIf(SecEnrolClient.bUSERCREATEPIN, evgiPin.Text, Nothing)
                ans1 = IIf(ans1.Length > 13, Nothing, ans1)
                ans2 = IIf(ans2.Length > 13, Nothing, ans2)
                ans3 = IIf(ans3.Length > 13, Nothing, ans3)
                newview = New EnrolViewGetInfo(msg2, pin, ans1, ans2, ans3, index1, index2, index3)
                SoftTokenTray.SwitchView(newview, Me.Left, Me.Top, False)
                Exit Sub
            End If
        End If
        '

        '* pass all data to global variables... ENROL part, IF OK, rest is processed in EnrolProgress()

        SecEnrolClient.QUESTION1 = evgiQuestions1.SelectedItem
        SecEnrolClient.ANSWER1 = evgiAnswer1.Text
        SecEnrolClient.QUESTION2 = evgiQuestions2.SelectedItem
        SecEnrolClient.ANSWER2 = evgiAnswer2.Text
        If Not SecEnrolClient.QUESTIONS3 Is Nothing Then
            SecEnrolClient.QUESTION3 = evgiQuestions3.SelectedItem
            SecEnrolClient.ANSWER3 = evgiAnswer3.Text
        End If
        SecEnrolClient.PIN = evgiPin.Text
        ' Submit stays disabled while EnrolSubmit runs, so a second click cannot start another
        ' submit, and it is re-enabled once the call returns.
        evgiSubmit.Enabled = False

        '
        '* proceed: go to enrolprogress
        app.EnrolSubmit(Ini.TidyEnrolUrl(), Me.Left, Me.Top)

        evgiSubmit.Enabled = True

    End Sub

    ''' <summary>
    ''' Event handler for CANCEL button.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub evgi_cancelclicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles evgiCancel.Click

        Log("EVGI: cancelclicked: begin")

        ' Cancel returns to the token view without storing any of the entered values.
        Dim newview As Form = New TokenView
        SoftTokenTray.SwitchView(newview, Me.Left, Me.Top, False)

        Log("EVGI: cancelclicked: end")

    End Sub

#End Region

End Class
