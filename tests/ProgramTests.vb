Imports System.Threading

Public Class ProgramTests
    Public Const KEY As String = "GEZDGNBVGY3TQOJQ"   ' base32 of "1234567890"

    <Fact>
    Sub StartServesOpenOnSecondLaunchAndExits()
        ' Main reads these settings itself, so they are written without StartTray; StrMenuOpen
        ' renames the first menu item checked below.
        WriteSettings("Fingerprint=user", "RollupSteps=0", "StrMenuOpen=Show")
        ' Closes any view an earlier test left open.
        OnUi(Sub() App.SwitchView(Nothing, 0, 0, False))
        ' Kept so the wait can tell the App that Main creates from the previous one.
        Dim before As App = App.GetInstance()
        ' Main blocks the UI thread until Exit, so it is queued here and its result collected only
        ' after Exit is clicked.
        Dim main As Func(Of Exception) = QueueOnUi(AddressOf SoftToken.Main)
        Assert.True(WaitFor(Function() App.GetInstance() IsNot before AndAlso App.GetInstance().Tray.Visible))
        Dim tray As App = App.GetInstance()
        Thread.Sleep(500)
        ' The third item has empty text and sits between Add and Exit.
        Assert.Equal({"Show", "Add", "", "Exit"}, tray.MainMenu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))

        SoftToken.Main()   ' the second launch returns once it has asked the first
        ' Stored rather than asserted so the Exit below always runs, and Main releases the UI
        ' thread even when the view did not open.
        Dim opened As Boolean = WaitFor(Function() TypeOf View() Is TokenView)

        ' BeginInvoke runs the Exit click, index 3, on the thread that owns the menu, the one
        ' blocked inside Main.
        tray.Tray.ContextMenuStrip.BeginInvoke(New MethodInvoker(Sub() tray.MainMenu.Items(3).PerformClick()))
        Assert.Null(main())
        Assert.True(opened)
    End Sub

    <Fact>
    Sub AnOpenRequestFromAnotherThreadOpensTheTokenView()
        Dim tray As App = Nothing
        OnUi(Sub()
                 tray = StartTray()
                 Dim handle As IntPtr = tray.MainMenu.Handle   ' the menu now belongs to the UI thread
             End Sub)
        ' Keeps the UI thread pumping for up to three seconds so the open request made from this
        ' thread can be carried out there.
        Dim pumped As Func(Of Exception) = QueueOnUi(Sub() WaitFor(Function() View() IsNot Nothing, 3000))
        tray.IPC_OPEN()
        Assert.Null(pumped())
        OnUi(Sub() Assert.IsType(Of TokenView)(View()))
    End Sub

    <Fact>
    Sub LeftClickOpensAndClosesTheTokenViewRightClickIsIgnored()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                 Assert.IsType(Of TokenView)(View())
                 ' A right click leaves the open view in place; the second left click then closes
                 ' it.
                 tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                 Assert.IsType(Of TokenView)(View())
                 tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                 Assert.Null(View())
             End Sub)
    End Sub

    <Fact>
    Sub TokenViewShowsTheStoredTokensPasscodes()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 AddToken("alice", KEY)
                 tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                 Dim tv As TokenView = DirectCast(View(), TokenView)
                 Assert.Equal("alice", tv.tvdesc(0).Text)
                 AssertPasscode(KEY, tv.tvpasscode(0).Text)
             End Sub)
    End Sub

    ''' <summary>
    ''' Add with only manual entry allowed opens the manual entry view.
    ''' </summary>
    Shared Function OpenManualEntry() As ManualView
        ' Turning enrolment off leaves manual entry as the only Add route.
        StartTray("AllowSecEnrol=False").AddClicked(0, 0, False)
        Return DirectCast(View(), ManualView)
    End Function

    <Fact>
    Sub ManualEntryOfA16CharacterKeyStoresIt()
        OnUi(Sub()
                 Dim mv As ManualView = OpenManualEntry()
                 mv.mvdesc.Text = "alice"
                 mv.mvseed.Text = KEY
                 Click(mv.mvok)
                 Dim tv As TokenView = DirectCast(View(), TokenView)
                 Assert.Equal("alice", tv.tvdesc(0).Text)
                 AssertPasscode(KEY, tv.tvpasscode(0).Text)
             End Sub)
    End Sub

    <Fact>
    Sub ManualEntryOfA13CharacterKeyShowsTheResponse()
        OnUi(Sub()
                 Dim mv As ManualView = OpenManualEntry()
                 mv.mvdesc.Text = "bob"
                 ' A 13-character key leads to a response view with an eight-character base32
                 ' code, and the stored seed ends up 16 characters long.
                 mv.mvseed.Text = "GEZDGNBVGY3TQ"
                 Click(mv.mvok)
                 Dim rv As ResponseView = DirectCast(View(), ResponseView)
                 Assert.Matches("^[A-Z2-7]{8}$", rv.rvcode.Text)
                 App.Env.ReadAllTokens()
                 Assert.Equal(1, App.Env.tokens)
                 Assert.Equal(16, App.Env.token(0).seed32.Length)
             End Sub)
    End Sub

    <Fact>
    Sub ManualEntryKeepsFocusOnAnEmptyFieldOrABadKey()
        OnUi(Sub()
                 Dim mv As ManualView = OpenManualEntry()
                 ' Each empty field keeps the focus on itself: the description first, then the
                 ' key.
                 Click(mv.mvok)
                 Assert.Same(mv.mvdesc, mv.ActiveControl)
                 mv.mvdesc.Text = "alice"
                 Click(mv.mvok)
                 Assert.Same(mv.mvseed, mv.ActiveControl)
                 ' A character outside the base32 alphabet keeps the view open and stores nothing.
                 mv.mvseed.Text = "GEZDGNBVGY3TQOJ!"
                 Click(mv.mvok)
                 Assert.Same(mv, View())
                 App.Env.ReadAllTokens()
                 Assert.Equal(0, App.Env.tokens)

                 For i As Integer = 0 To SoftTokenCommon.SE_NUM_TOKENS - 1   ' a full store
                     App.Env.WriteTokenSecure(i, CommonTests.Info("t" & i, KEY))
                 Next
                 ' With every slot taken, even a valid key keeps the manual view open.
                 mv.mvseed.Text = KEY
                 Click(mv.mvok)
                 Assert.Same(mv, View())
             End Sub)
    End Sub

    <Fact>
    Sub CopyPutsThePasscodeOnTheClipboardAndCloses()
        OnUi(Sub()
                 Dim tray As App = StartTray()
                 AddToken("alice", KEY)
                 tray.IconClick(tray.Tray, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                 Click(DirectCast(View(), TokenView).tvcopy(0))
                 ' The copy button closes the view after writing the passcode.
                 AssertPasscode(KEY, Clipboard.GetText())
                 Assert.Null(View())
             End Sub)
    End Sub
End Class
