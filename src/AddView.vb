' Offers a choice between enrolment and manual token entry, while a Cancel toolbar button and the
' Escape key both return to the token view. Each choice replaces this form through
' SoftTokenTray.SwitchView. The current Left and Top are passed along so the next view opens in
' the same place.
Imports System.Windows.Forms
Imports System.Windows.Forms.Application

Public Partial Class AddView
    Inherits Form
    Private app As SoftTokenTray = SoftTokenTray.GetInstance()
	Public Sub New()
		InitializeComponent()
		avsecenrol = Buttons.CreateButton(Me, "Enrol")
		avmanual = Buttons.CreateButton(Me, "Manual Entry")
		avcancel = Buttons.CreateToolbarButton(Me, Ini.StrButtonCancel)
	End Sub

	Public Sub layoutcontrols()
		SoftTokenCommon.Log("AV: layoutcontrols: begin")
		Height = 160
		app.PositionCentrally(avsecenrol, Me, SoftTokenTray.BW * 2, SoftTokenTray.TB, SoftTokenTray.BH)
		' The second button starts BH + 10 below the first, which leaves a 10-pixel gap, and both
		' are BW * 2 wide and centred on the form.
		app.PositionCentrally(avmanual, Me, SoftTokenTray.BW * 2, SoftTokenTray.TB + SoftTokenTray.BH + 10, SoftTokenTray.BH)
		app.PositionToolbarButtonLeft(avcancel, Me)
		SoftTokenCommon.Log("AV: layoutcontrols: end")
	End Sub

	Private Sub av_cancelclicked(sender As Object, e As MouseEventArgs) Handles avcancel.Click
		SoftTokenCommon.Log("AV: cancelclicked: begin")
		SoftTokenTray.SwitchView(New TokenView(), Left, Top, False)
		SoftTokenCommon.Log("AV: cancelclicked: end")
	End Sub

	Private Sub av_secenrolclicked(sender As Object, e As MouseEventArgs) Handles avsecenrol.Click
		SoftTokenCommon.Log("AV: secenrolclicked: begin")
		SoftTokenTray.SwitchView(New EnrolViewAuth(), Left, Top, False)
		SoftTokenCommon.Log("AV: secenrolclicked: end")
	End Sub

	Private Sub av_manualclicked(sender As Object, e As MouseEventArgs) Handles avmanual.Click
		SoftTokenCommon.Log("AV: manualclicked: begin")
		SoftTokenTray.SwitchView(New ManualView(), Left, Top, False)
		SoftTokenCommon.Log("AV: manualclicked: end")
	End Sub

	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keydata As Keys) As Boolean
		' Escape, the key code in WParam, acts exactly like Cancel.
		If msg.WParam.ToInt32() = Keys.Escape Then
			'Esc Pressed
			SoftTokenCommon.Log("AV: ProcessCmdKey: Escape pressed")
			' The handler does not use sender or the event arguments, so Nothing is passed.
			' Returning True stops the key from reaching the form's default handling.
			av_cancelclicked(Nothing, Nothing)
			Return True
		Else
			Return MyBase.ProcessCmdKey(msg, keydata)
		End If
	End Function
End Class
