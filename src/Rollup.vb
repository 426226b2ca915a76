' Slides a form in from, or out toward, the taskbar edge of the primary screen using a WinForms
' timer. InitRollOpen or InitRollClose sets the shared step counter X or Y from Ini.RollupSteps
' and the pixel size Chunk, then starts the timer. Each tick moves or trims the form by one Chunk
' and moves the counter one step toward zero. At zero the timer is dropped, and for a close the
' view is removed with SwitchView(Nothing). All of this state is shared, so only one animation
' runs at a time.
Imports System
Imports System.Drawing
Imports System.Windows.Forms


Public Class Rollup
	Private Shared X As Integer = 0
	Private Shared Y As Integer = 0
	Private Shared Chunk As Integer = 0
	Private Shared WithEvents rolluptimer As System.Windows.Forms.Timer = Nothing
	Private Shared f As Form = Nothing
	Private Shared bClose As Boolean = False

	Public enum TaskBarPosition
		Top
		Bottom
		Left
		Right
		Unknown
	End enum


	Public Shared Function getTaskBarPosition() As TaskBarPosition
		' A full-width working area means a horizontal taskbar: Top if the area is pushed down,
		' otherwise Bottom. A full-height area means Left if pushed right, otherwise Right. A
		' working area equal to the whole screen reports Bottom.
		Dim interSectArea As Rectangle = Rectangle.Intersect(Screen.PrimaryScreen.WorkingArea, Screen.PrimaryScreen.Bounds)
		Dim taskBarPosition As TaskBarPosition

		If interSectArea.Width = Screen.PrimaryScreen.Bounds.Width Then
			If interSectArea.Y <> 0 Then
				taskBarPosition = TaskBarPosition.Top
			Else
				taskBarPosition = TaskBarPosition.Bottom
			End If
		Else If interSectArea.Height = Screen.PrimaryScreen.Bounds.Height Then
			If interSectArea.X <> 0 Then
				taskBarPosition = TaskBarPosition.Left
			Else
				taskBarPosition = TaskBarPosition.Right
			End If
		Else
			taskBarPosition = TaskBarPosition.Unknown
		End If

		Return taskBarPosition
	End Function

	Public Shared Function shouldRoll() As Boolean
		' Zero steps or a zero interval turns the animation off, and only Bottom and Right
		' taskbars get it.
		If Ini.RollupSteps = 0 Or Ini.RollupInterval = 0 Then
			Return False
		End If

		Dim position As TaskBarPosition = getTaskBarPosition()
		If (position = TaskBarPosition.Bottom Or position = TaskBarPosition.Right) Then
			Return True
		Else
			Return False
		End If
	End Function



	Public Shared Sub InitRollOpen(ff As Form)
		SoftTokenCommon.Log("ROLLUP: InitRollOpen:")
		X = 0
		Y = 0

		Select Case getTaskBarPosition()
			Case TaskBarPosition.Top
				Y = -Ini.RollupSteps
			Case TaskBarPosition.Bottom
				Y = Ini.RollupSteps
			Case TaskBarPosition.Left
				X = -Ini.RollupSteps
			Case TaskBarPosition.Right
				X = Ini.RollupSteps
		End Select
		CalcChunk(ff)
		' Opening first pushes the form off by steps * Chunk, for example 10 * 16 = 160 pixels
		' down for a bottom taskbar, and the ticks then bring it back.
		ShiftForm(ff)
		RollupTimerStart(ff, False)

	End Sub

	Public Shared Sub InitRollClose(ff As Form)
		SoftTokenCommon.Log("ROLLUP: InitRollClose:")

		X = 0
		Y = 0
		Select Case getTaskBarPosition()
			Case TaskBarPosition.Top
				Y = Ini.RollupSteps
			Case TaskBarPosition.Bottom
				Y = -Ini.RollupSteps
			Case TaskBarPosition.Left
				X = Ini.RollupSteps
			Case TaskBarPosition.Right
				X = -Ini.RollupSteps
		End Select
		CalcChunk(ff)
		RollupTimerStart(ff, True)
	End Sub

	Public Shared Sub CalcChunk(ff As Form)
		If Y <> 0 Then
			' For a 160-pixel-high form and 10 steps, Chunk is 16, so ten ticks cover the whole
			' height. CInt rounds to the nearest integer.
			Chunk = CInt(ff.Height / Math.Abs(Y))
		Else If X <> 0 Then
			Chunk = CInt(ff.Width / Math.Abs(X))
		Else
			Chunk = 0
		End If
	End Sub

	Public Shared Sub ShiftForm(f As Form)
		If Y <> 0 Then
			If Y > 0 Then
				f.Top += Y * Chunk
			Else If Y < 0 Then
				f.Top -= Y * Chunk
			End If
		End If
		If X <> 0 Then
			If X > 0 Then
				f.Left += X * Chunk
			Else If X < 0 Then
				f.Left -= X * Chunk
			End If
		End If
	End Sub


	Private Shared Sub RollupTimerStart(ff As Form, bRollupClose As Boolean)
		SoftTokenCommon.Log("ROLLUP: Start: begin")
		If rolluptimer IsNot Nothing Then
			SoftTokenCommon.Log("ROLLUP: Start: Stopping existing timer")
			rolluptimer.Stop()
			' A close that is still running is finished at once, so its form is not left
			' half-trimmed when the new animation takes over.
			If bClose AndAlso f IsNot Nothing Then
				SoftTokenCommon.Log("ROLLUP: Start: Closing existing form")
				SoftTokenTray.SwitchView(Nothing, 0, 0, False)
			End If
		End If
		bClose = bRollupClose
		' Assigning the WithEvents field wires RollupTimerTick to the new timer's Tick event.
		rolluptimer = New System.Windows.Forms.Timer()
		rolluptimer.Interval = Ini.RollupInterval
		f = ff
		rolluptimer.Start()
		SoftTokenCommon.Log("ROLLUP: Start: end")
	End Sub

	Public Shared Sub RollupTimerTick() Handles rolluptimer.Tick
		SoftTokenCommon.Log("ROLLUP: Tick: begin")
		If Y > 0 Then
			Y -= 1
			f.Top -= Chunk
		Else If Y < 0 Then
			Y += 1
			'Keep the bottom of the form visible (above the taskbar)
			f.Bounds = New Rectangle(f.Left, f.Top + Chunk, f.Width, f.Height - Chunk)
		End If
		If X > 0 Then
			X -= 1
			f.Left -= Chunk
		Else If X < 0 Then
			X += 1
			'Keep the right of the form visible (left of the taskbar)
			f.Bounds = New Rectangle(f.Left + Chunk, f.Top, f.Width - Chunk, f.Height)
		End If
		SoftTokenCommon.Log("ROLLUP: Tick: X=" & X.ToString() & " Y=" & Y.ToString() & "  form top: " & f.Top.ToString() & "  left: " & f.Left.ToString())

		If X = 0 AndAlso Y = 0 Then
			SoftTokenCommon.Log("ROLLUP: Tick: Finished")
			rolluptimer.Stop()
			rolluptimer = Nothing
			If bClose Then
				SoftTokenCommon.Log("ROLLUP: Tick: Closing form")
				SoftTokenTray.SwitchView(Nothing, 0, 0, False)
			End If
			f = Nothing
		End If
		SoftTokenCommon.Log("ROLLUP: Tick: end")
	End Sub

End Class
