Imports System.IO

Public Class ViewTests
    Const KEY As String = ProgramTests.KEY
    ''' <summary>
    ''' The debug log in the user's Personal folder, which the Debug=True tests read back.
    ''' </summary>
    Shared ReadOnly LogFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "softtoken.txt")

    Shared Function OpenTokenView(tray As App) As TokenView
        tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Return DirectCast(View(), TokenView)
    End Function

    Shared Function OpenEdit(tray As App) As ConfigView
        Click(OpenTokenView(tray).tvedit)
        Return DirectCast(View(), ConfigView)
    End Function

    Shared Function Logged() As String
        ' FileShare.ReadWrite lets the test read the log while the program may still hold it open
        ' for writing.
        Using r As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return r.ReadToEnd()
        End Using
    End Function

    <Fact>
    Sub RenameShowsTheNewNameAndKeepsTheOriginal()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 AddToken("alice", KEY)
                 Dim cv As ConfigView = OpenEdit(tray)
                 cv.cvdesc(0).Text = "Bank"
                 Click(cv.cvhome)
                 Assert.Equal("Bank", DirectCast(View(), TokenView).tvdesc(0).Text)
                 ' The stored description keeps the original name, then "|", then the new one,
                 ' while the view shows only the new name.
                 Assert.Equal("alice|Bank", App.Env.token(0).desc)
             End Sub)
    End Sub

    <Fact>
    Sub EscapeInEditLeavesWithoutSaving()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 AddToken("alice", KEY)
                 Dim cv As ConfigView = OpenEdit(tray)
                 cv.cvdesc(0).Text = "Bank"
                 ' Escape goes through ProcessCmdKey and returns to the token view without keeping
                 ' the edit.
                 PressKey(cv, Keys.Escape)
                 Assert.Equal("alice", DirectCast(View(), TokenView).tvdesc(0).Text)
             End Sub)
    End Sub

    <Fact>
    Sub DeleteAsksAndRemovesOnlyTheTickedTokens()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 Dim keys As String() = {KEY, "JBSWY3DPEHPK3PXP", "GEZDGNBVGY3TQOJR"}
                 For i As Integer = 0 To 2
                     AddToken("t" & i, keys(i))
                 Next
                 Dim cv As ConfigView = OpenEdit(tray)
                 ' With nothing ticked, the trash button only asks the user to select tokens.
                 Assert.Equal(Ini.StrDeletePleaseSelect, AnswerMessageBox(Sub() Click(cv.cvtrash), DialogResult.OK))

                 cv.cvdelete(1).Checked = True
                 Assert.Equal("Are you sure you want to delete 1 tokens?", AnswerMessageBox(Sub() Click(cv.cvtrash), DialogResult.Cancel))
                 ' Cancelling clears the tick and leaves the edit view open.
                 Assert.False(cv.cvdelete(1).Checked)
                 Assert.Same(cv, View())

                 cv.cvdelete(1).Checked = True
                 AnswerMessageBox(Sub() Click(cv.cvtrash), DialogResult.OK)
                 ' After OK the current view is fetched again rather than reusing cv.
                 Click(DirectCast(View(), ConfigView).cvhome)
                 Dim tv As TokenView = DirectCast(View(), TokenView)
                 ' The remaining tokens close up: t2 moves to row 1, row 2 has no label, and each
                 ' row keeps its own key.
                 Assert.Equal({"t0", "t2"}, {tv.tvdesc(0).Text, tv.tvdesc(1).Text})
                 Assert.Null(tv.tvdesc(2))
                 AssertPasscode(keys(0), tv.tvpasscode(0).Text)
                 AssertPasscode(keys(2), tv.tvpasscode(1).Text)
             End Sub)
    End Sub

    <Fact>
    Sub HelpOpensGettingStartedAboutAndHome()
        OnUi(Sub()
                 ' Debug=True makes the program log its browser launches, which the test checks in
                 ' place of a browser.
                 Dim tray As App = StartTray("Debug=True", "GettingStartedURL=https://help.example/start")
                 Click(OpenTokenView(tray).tvhelp)
                 Dim hv As HelpView = DirectCast(View(), HelpView)
                 Click(hv.hvGettingStarted)
                 Assert.Contains("HV: SpawnBrowser: begin: url:https://help.example/start", Logged())
                 Assert.StartsWith("LorviLin Soft Token for Windows", AnswerMessageBox(Sub() Click(hv.hvAbout), DialogResult.OK))
                 Click(hv.hvHome)
                 Assert.IsType(Of TokenView)(View())
             End Sub)
    End Sub

    <Fact>
    Sub ManageOpensTheEnrolPageForTheOneTokenOrSaysThereIsNoURL()
        OnUi(Sub()
                 Dim tray As App = StartTray("Debug=True", "EnrolURL=https://enrol.example/")
                 AddToken("alice", KEY)
                 Click(OpenTokenView(tray).tvhelp)
                 Click(DirectCast(View(), HelpView).hvManage)
                 ' The manage URL is EnrolURL plus "secenrol/enrol.exe?userid=" and the only
                 ' token's description; the trailing newline shows nothing follows the user id.
                 Assert.Contains("HV: SpawnBrowser: begin: url:https://enrol.example/secenrol/enrol.exe?userid=alice" & Environment.NewLine, Logged())

                 Ini.EnrolURL = ""
                 ' With EnrolURL empty, manage shows the no-URL error instead.
                 Assert.Equal(Ini.StrErrNoEnrolURL, AnswerMessageBox(Sub() Click(DirectCast(View(), HelpView).hvManage), DialogResult.OK))
             End Sub)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Sub LosingFocusClosesOnlyWithTheSetting(close As Boolean)
        OnUi(Sub()
                 Dim tray As App = StartTray("CloseWhenFocusLost=" & close)
                 Dim tv As TokenView = OpenTokenView(tray)
                 ' TopMost is cleared first so the case that stays open shows deactivation turning
                 ' it back on.
                 tv.TopMost = False
                 Raise(tv, "OnDeactivate", EventArgs.Empty)
                 If close Then
                     Assert.Null(View())
                 Else
                     Assert.Same(tv, View())
                     Assert.True(tv.TopMost)
                 End If
             End Sub)
    End Sub

    <Fact>
    Sub DebugLogStartsOverPastFourMegabytes()
        OnUi(Sub()
                 ' One byte over 4 MiB, 4,194,305 bytes; after start-up the file is between 1 byte
                 ' and 1 MiB, so it was started over and then written to.
                 File.WriteAllText(LogFile, New String("x"c, 4 * 1024 * 1024 + 1))
                 StartTray("Debug=True")
                 Assert.InRange(New FileInfo(LogFile).Length, 1, 1024 * 1024)
                 Assert.Contains("App: New(): end", Logged())
             End Sub)
    End Sub

    <Theory>
    <InlineData(260, 34, False)>
    <InlineData(200, 34, True)>
    <InlineData(260, 40, True)>
    Sub CustomLogoMustBe260By34(width As Integer, height As Integer, standard As Boolean)
        OnUi(Sub()
                 Directory.CreateDirectory(SettingsDir)
                 Dim logo As String = Path.Combine(SettingsDir, "logo.png")
                 Using b As New Bitmap(width, height)
                     b.Save(logo, Imaging.ImageFormat.Png)
                 End Using
                 ' Deleted so the log holds only this start-up's lines.
                 File.Delete(LogFile)
                 StartTray("Debug=True", "CustomLogo=" & logo)
                 ' Only 260 by 34 is used; a wrong width or height logs a fallback to the standard
                 ' logo.
                 Assert.Equal(standard, Logged().Contains("App: New(): Using standard logo"))
                 ' App.TB stays 44 whichever logo is used.
                 Assert.Equal(44, App.TB)
             End Sub)
    End Sub

    <Fact>
    Sub TextAndFontSettingsReachTheViews()
        OnUi(Sub()
                 Dim tray As App = StartTray("StrButtonEdit=Bearbeiten", "StrMenuExit=Beenden", "FontFaceButton=Arial,12,Bold")
                 ' Index 3 is the Exit item, after the open and Add items and the empty one.
                 Assert.Equal("Beenden", tray.MainMenu.Items(3).Text)
                 Dim tv As TokenView = OpenTokenView(tray)
                 Assert.Equal("Bearbeiten", tv.tvedit.Text)
                 ' "Arial,12,Bold" gives size 12 and bold style on the edit button.
                 Assert.Equal((12.0F, FontStyle.Bold), (tv.tvedit.Font.Size, tv.tvedit.Font.Style))
             End Sub)
    End Sub

    <Fact>
    Sub TokensThatDoNotFitScroll()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 ' Thirty tokens are more than one view's height holds.
                 For i As Integer = 1 To 30
                     AddToken("token" & i, KEY)
                 Next
                 Assert.NotNull(OpenTokenView(tray).tvscroll)
                 ' The height stays within App.MaxHeight plus 40, with the rest reached by
                 ' scrolling.
                 Assert.InRange(View().Height, 1, App.MaxHeight() + 40)
                 Click(DirectCast(View(), TokenView).tvedit)
                 ' The edit view also gets a scroll bar for the same tokens.
                 Assert.NotNull(DirectCast(View(), ConfigView).cvscroll)
             End Sub)
    End Sub

    <Fact>
    Sub IniReadParsesTheSettingsFile()
        ' Covers a section header, a commented-out line, a value containing "=", a non-boolean, a
        ' non-number, an empty value, a line without "=", an unknown key and three font forms.
        WriteSettings("[SoftToken]", "# AllowManual=True", "EnrolURL=https://enrol.example/?a=b", "AllowManual=yes", "AllowSecEnrol=False",
                      "RollupSteps=ten", "RollupInterval=25", "StrMenuAdd=", "no equals sign", "Unknown=1",
                      "FontFaceLabel=Arial,12,BoldItalic", "FontFaceTextBox=Arial", "FontFaceTokenDesc=Arial,big")
        Ini.Read()
        ' The line is split at its first "=" only, so "?a=b" survives whole.
        Assert.Equal("https://enrol.example/?a=b", Ini.EnrolURL)
        ' "yes" reads as False, "ten" leaves RollupSteps at 0, and the empty StrMenuAdd keeps
        ' "Add".
        Assert.Equal((False, False, 0, 25, "Add").ToString(), (Ini.bAllowManual, Ini.bAllowSecEnrol, Ini.RollupSteps, Ini.RollupInterval, Ini.StrMenuAdd).ToString())
        Assert.Equal((12.0F, FontStyle.Bold Or FontStyle.Italic), (Ini.ffLabel.Size, Ini.ffLabel.Style))
        ' A font with no size falls back to 10 points.
        Assert.Equal(10.0F, Ini.ffTextBox.Size)
        ' A size that is not a number also gives 10 points, here with bold style.
        Assert.Equal((10.0F, FontStyle.Bold), (Ini.ffTokenDesc.Size, Ini.ffTokenDesc.Style))
    End Sub
End Class
