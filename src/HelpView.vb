' Gives a help panel three full-width buttons, for getting started, managing enrolment and an
' about box, plus a toolbar button that returns to the token view. The constructor creates the
' buttons with captions mostly taken from Ini, and layoutcontrols then stacks them, so the buttons
' must exist before layout runs. Each click handler logs its begin and end, then either opens a
' page in the shell's browser, shows a dialog or swaps this form for a new view.
Imports CButtonLib
Imports System.Runtime.InteropServices

Partial Public Class HelpView

    Dim app As SoftTokenTray = SoftTokenTray.GetInstance

    Public WithEvents hvGettingStarted As CButtonLib.CButton
    Public WithEvents hvManage As CButtonLib.CButton
    Public WithEvents hvAbout As CButtonLib.CButton
    Public WithEvents hvHome As CButtonLib.CButton

    Public Sub New()
        InitializeComponent()
        SoftTokenCommon.Log("HV: NEW: begin")

        hvGettingStarted = Buttons.CreateButton(Me, Ini.StrGettingStarted)

        hvManage = Buttons.CreateButton(Me, Ini.StrManage)
        hvAbout = Buttons.CreateButton(Me, "About")

        hvHome = Buttons.CreateToolbarButton(Me, Ini.StrButtonHome)

        SoftTokenCommon.Log("HV: NEW: end")
    End Sub

    Public Sub layoutcontrols()
        Height = 182
        app.PositionFullWidth(hvGettingStarted, Me, SoftTokenTray.TB, SoftTokenTray.BH)
        ' Rows are spaced at a pitch of BH plus 10, so with BH = 30 the three buttons start at TB,
        ' TB+40 and TB+80.
        app.PositionFullWidth(hvManage, Me, SoftTokenTray.TB + (SoftTokenTray.BH + 10), SoftTokenTray.BH)
        app.PositionFullWidth(hvAbout, Me, SoftTokenTray.TB + (SoftTokenTray.BH + 10) * 2, SoftTokenTray.BH)
        app.PositionToolbarButtonLeft(hvHome, Me)

    End Sub

    ''' <summary>
    ''' With UseShellExecute set, the shell opens the URL using its default handler. Any failure is
    ''' logged and swallowed, so a click handler never raises.
    ''' </summary>
    Private Sub SpawnBrowser(url As String)
        SoftTokenCommon.Log("HV: SpawnBrowser: begin: url:" + url)
        Try
            Dim Proc As New Process()
            Dim info As New ProcessStartInfo(url)
            info.UseShellExecute = True
            Proc.StartInfo = info
            Proc.Start()
        Catch ex As Exception
            SoftTokenCommon.Log("HV: SpawnBrowser: ex:" + ex.Message)
        End Try
        SoftTokenCommon.Log("HV: SpawnBrowser: end")
    End Sub

    Private Sub hv_gettingstartedclicked(sender As Object, e As MouseEventArgs) Handles hvGettingStarted.Click
        SoftTokenCommon.Log("HV: gettingstartedclicked: begin")
        SpawnBrowser(Ini.GettingStartedURL)
        SoftTokenCommon.Log("HV: gettingstartedclicked: end")
    End Sub

    Private Sub hv_manageclicked(sender As Object, e As MouseEventArgs) Handles hvManage.Click
        SoftTokenCommon.Log("HV: manageclicked: begin")
        ' An empty enrol URL shows an error and opens nothing.
        If Ini.EnrolURL.Length = 0 Then
            MessageBox.Show(Ini.StrErrNoEnrolURL, SoftTokenTray.DialogCaption)
        Else
            Dim url As String = Ini.TidyEnrolUrl()
            ' Keeps only the text before the first "?", dropping the existing query, so "a/b?x=1"
            ' becomes "a/b".
            url = url.Substring(0, url.IndexOf("?"))

            ' A userid is added only when there is exactly one token, and EscapeDataString turns a
            ' space into %20. With zero or several tokens, the bare page opens.
            If SoftTokenTray.Env.tokens = 1 Then
                url += "?userid=" + Uri.EscapeDataString(SoftTokenTray.Env.token(0).OriginalDesc())
            End If
            SpawnBrowser(url)
        End If
        SoftTokenCommon.Log("HV: manageclicked: end")
    End Sub

    Private Sub hv_aboutclicked(sender As Object, e As MouseEventArgs) Handles hvAbout.Click
        SoftTokenCommon.Log("HV: aboutclicked: begin")
        Dim nl = ControlChars.NewLine
        MessageBox.Show("LorviLin Soft Token for Windows" + nl + _
                        "Version 7.3.501 (Patch TLS 1.1/1.2, 64 tokens)" + nl + _
                        "Copyright 2012-2018 LorviLin Limited" + nl + _
                        "http://www.lorvilin.com" + nl, SoftTokenTray.DialogCaption)
        SoftTokenCommon.Log("HV: aboutclicked: end")
    End Sub

    Private Sub hv_homeclicked(sender As Object, e As MouseEventArgs) Handles hvHome.Click
        SoftTokenCommon.Log("HV: homeclicked: begin")
        Dim form As Form = New TokenView
        ' Passes this form's position so the new view appears in the same place.
        SoftTokenTray.SwitchView(form, Me.Left, Me.Top, False)
        SoftTokenCommon.Log("HV: homeclicked: end")
    End Sub

End Class
