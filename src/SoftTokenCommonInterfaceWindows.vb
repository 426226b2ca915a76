' Stores tokens as registry values under the current user's product key, named Desc, Seed and
' Period followed by the token index. Each method opens and closes the key itself and reports
' failure as False instead of throwing. GetDeviceId hashes hardware and user identifiers into a
' 32-bit value cached in deviceid. Those identifiers are read through WMI by GetManagementProperty
' or chosen by Ini.Fingerprint. log appends to a size-capped text file only when Ini.bDebug is
' set.
Imports System.Threading
Imports System.Security.Principal

Public Class SoftTokenCommonInterfaceWindows
	Implements SoftTokenCommonInterface

	Private Const KEY_DESC As String = "Desc"
	Private Const KEY_SEED As String = "Seed"
	Private Const KEY_PERIOD As String = "Period"

	''' <summary>
	''' Zero means the id has not been computed yet, and GetDeviceId fills it in on first success.
	''' </summary>
	Dim deviceid As UInteger = 0
	''' <summary>
	''' These parts are joined at use into the WMI class names Win32_Processor and Win32_BIOS and
	''' the property names UniqueId, ProcessorId and SerialNumber.
	''' </summary>
	Dim win32 As String = "Win32"
	Dim processor As String = "Processor"
	Dim id As String = "Id"
	Dim unique As String = "Unique"
	Dim bios As String = "Bios".ToUpper
	Dim sn As String = "SerialNumber"

	Public Function ReadToken(index As Integer, ByRef desc As String, ByRef seed As String, ByRef period As Integer) As Boolean Implements SoftTokenCommonInterface.ReadToken
		SoftTokenCommon.Log("        INT: ReadToken: begin: index=" & index.ToString())
		Dim bStatus As Boolean = False
		Dim key As Microsoft.Win32.RegistryKey = Nothing
		Dim seed_ba() As Byte
		' Exit Try jumps past End Try, so every early exit still closes the key. Note that desc
		' and seed may already be set when the call returns False.
		Try
			key = SoftTokenTray.OpenProductKey(Microsoft.Win32.Registry.CurrentUser, False)
			If key Is Nothing Then
				SoftTokenCommon.Log("        INT: ReadToken: OpenProductKey failed")
				Exit Try
			End If
			desc = key.GetValue(KEY_DESC & index.ToString(), Nothing)
			If desc Is Nothing Then
				SoftTokenCommon.Log("        INT: ReadToken: GetValue for desc failed")
				Exit Try
			End If
			seed_ba = key.GetValue(KEY_SEED & index.ToString(), Nothing)
			If seed_ba Is Nothing Then
				SoftTokenCommon.Log("        INT: ReadToken: GetValue for seed failed")
				Exit Try
			End If
			' The seed is kept in the registry as a binary value and is turned back into a string
			' here.
			seed = SoftTokenCommon.ba_to_str(seed_ba, 0, seed_ba.Length)
			If seed Is Nothing Then
				SoftTokenCommon.Log("        INT: ReadToken: To string failed")
				Exit Try
			End If
			' A missing period defaults to 30, and any stored value other than 30 or 60 makes the
			' read fail.
			period = key.GetValue(KEY_PERIOD & index.ToString(), 30)
			If period <> 30 AndAlso period <> 60 Then
				SoftTokenCommon.Log("        INT: ReadToken: Invalid period: " & period)
				Exit Try
			End If
			SoftTokenCommon.Log("        INT: ReadToken: desc: " & desc)
			SoftTokenCommon.Log("        INT: ReadToken: seed: ...")
			SoftTokenCommon.Log("        INT: ReadToken: period: " & period.ToString)
			bStatus = True
		Catch ex As Exception
			SoftTokenCommon.Log("        INT: ReadToken: Exception: " & ex.Message)
			bStatus = False
		End Try
		If key IsNot Nothing Then
			key.Close()
		End If
		SoftTokenCommon.Log("        INT: ReadToken: end: returning " & bStatus.ToString)
		Return bStatus
	End Function

	Public Function WriteToken(index As Integer, wdesc As String, wseed32 As String, period As Integer) As Boolean Implements SoftTokenCommonInterface.WriteToken
		SoftTokenCommon.Log("        INT: WriteToken: begin: index=" & index.ToString() & " wdesc=" & wdesc)
		Dim bStatus As Boolean = False
		Dim key As Microsoft.Win32.RegistryKey = Nothing
		Try
			key = SoftTokenTray.OpenProductKey(Microsoft.Win32.Registry.CurrentUser, True)
			If key Is Nothing Then
				SoftTokenCommon.Log("        INT: WriteToken: OpenProductKey failed")
				Exit Try
			End If
			' The stored description keeps its first field before '|'. With no '|', 'Old' plus
			' 'New' gives 'Old|New'; with one, 'Old|Mid' plus 'New' gives 'Old|New'; with two or
			' more, the new text is written unchanged.
			Dim existing As String = key.GetValue(KEY_DESC & index.ToString(), Nothing)
			If existing Is Nothing Then
				SoftTokenCommon.Log("        INT: WriteToken: Desc: No existing desc")
			Else
				SoftTokenCommon.Log("        INT: WriteToken: Desc: Existing desc: " & existing)
				If (existing.Contains("|")) Then
					Dim words As String() = existing.Split("|")
					If words.Length = 2 Then
						SoftTokenCommon.Log("        INT: WriteToken: Desc: Split to: " & words(0) & " - " & words(1))
						wdesc = words(0) & "|" & wdesc
					Else
						key.SetValue(KEY_DESC & index.ToString(), wdesc)
						SoftTokenCommon.Log("        INT: WriteToken: Desc: Unexpected no. of fields after split")
					End If
				Else
					SoftTokenCommon.Log("        INT: WriteToken: Desc: No | found")
					wdesc = existing & "|" & wdesc
				End If
			End If
			SoftTokenCommon.Log("        INT: WriteToken: Writing desc: " & wdesc & " ...")
			key.SetValue(KEY_DESC & index.ToString(), wdesc)
			SoftTokenCommon.Log("        INT: WriteToken: Writing seed: ...")
			' The seed string is stored as bytes, which ReadToken turns back into a string, and
			' the period is stored as a DWORD.
			key.SetValue(KEY_SEED & index.ToString(), SoftTokenCommon.str_to_ba(wseed32, 0))
			SoftTokenCommon.Log("        INT: WriteToken: Writing period: " & period.ToString)
			key.SetValue(KEY_PERIOD & index.ToString(), period)
			bStatus = True
		Catch ex As Exception
			SoftTokenCommon.Log("        INT: WriteToken: Exception: " & ex.Message)
			bStatus = False
		End Try
		If key IsNot Nothing Then
			key.Close()
		End If
		SoftTokenCommon.Log("        INT: WriteToken: end: returning " & bStatus.ToString)
		Return bStatus
	End Function

	Public Function DeleteToken(index As Integer) As Boolean Implements SoftTokenCommonInterface.DeleteToken
		SoftTokenCommon.Log("        INT: DeleteToken: begin: index=" & index.ToString())
		Dim bStatus As Boolean = False
		Dim key As Microsoft.Win32.RegistryKey = Nothing
		Try
			key = SoftTokenTray.OpenProductKey(Microsoft.Win32.Registry.CurrentUser, False)
			If key Is Nothing Then
				SoftTokenCommon.Log("        INT: DeleteToken: OpenProductKey failed")
				Exit Try
			End If
			' The three values are removed in order, and if one throws, the rest remain and the
			' call returns False.
			key.DeleteValue(KEY_DESC & index.ToString())
			key.DeleteValue(KEY_SEED & index.ToString())
			key.DeleteValue(KEY_PERIOD & index.ToString())
			bStatus = True
		Catch ex As Exception
			SoftTokenCommon.Log("        INT: DeleteToken: Exception: " & ex.Message)
			bStatus = False
		End Try
		If key IsNot Nothing Then
			key.Close()
		End If
		SoftTokenCommon.Log("        INT: DeleteToken: end: returning " & bStatus.ToString)
		Return bStatus
	End Function

	Public Function GetManagementProperty(mclass As String, mproperty As String) As String
		Dim value As String = ""
		Dim wmiClass As Management.ManagementClass = New Management.ManagementClass(mclass)
		Dim instances As Management.ManagementObjectCollection = wmiClass.GetInstances()
		' Only the first instance is read. A missing or null property leaves the empty string, as
		' does a class with no instances.
		For Each instance As Management.ManagementObject In instances
			If value.Length = 0 Then
				Try
					value = instance(mproperty).ToString()
				Catch ex As Exception
				End Try
				Exit For
			End If
		Next
		Return value
	End Function

	Public Function GetDeviceId() As UInteger Implements SoftTokenCommonInterface.GetDeviceId
		' A computed id of 0 is not cached, so it is recomputed on each call.
		If (deviceid > 0) Then
			Return deviceid
		End If
		Dim key As UInteger = 0
		Dim generate As String = ""

		' Without a fingerprint setting, the source string joins the processor ids, the BIOS
		' serial, the user's SID and the user name.
		If Ini.Fingerprint Is Nothing Then
			generate &= GetManagementProperty(win32 & "_" & processor, unique & id)
			generate &= GetManagementProperty(win32 & "_" & processor, processor & id)
			generate &= GetManagementProperty(win32 & "_" & bios, sn)
			generate &= WindowsIdentity.GetCurrent().User.ToString()
			generate &= Environment.UserName
		Else
			' Fingerprint is a comma list whose items are not trimmed. 'sid' and 'user' append the
			' SID or user name, while any other item replaces everything gathered so far with its
			' own text, so 'sid,abc' gives just 'abc'.
			For Each item As String In Ini.Fingerprint.Split(",")
				Select Case item.ToLower()
					Case "sid"
						generate &= WindowsIdentity.GetCurrent().User.ToString()
					Case "user"
						generate &= Environment.UserName
					Case Else
						generate = item
				End Select
			Next
		End If

		Dim group As Integer = 0
		For Each ch As Char In generate
			' ASCII digits map to 0-9 and ASCII letters of either case to 10-35, so 'a' and 'A'
			' both give 10; punctuation and spaces give 0.
			Dim val As Integer = AscW(ch)
			If (Char.IsDigit(ch)) Then
				val -= Asc("0")
			ElseIf (Char.IsUpper(ch)) Then
				val -= Asc("A") - 10
			ElseIf (Char.IsLower(ch)) Then
				val -= Asc("a") - 10
			Else
				val = 0
			End If

			' Each character lands in byte lane group Mod 4, a shift of 0, 8, 16 or 24, and the key
			' keeps the low 32 bits. Every seventh character, starting with the first, is ORed in
			' and the rest are XORed. For "1A", 1 ORed gives 1, then 10 << 8 XORed gives 2561.
			If (group Mod 7 <> 0) Then
				key = CUInt((key Xor (val << (8 * (group Mod 4)))) And &HFFFFFFFFL)
			Else
				key = CUInt((key Or (val << (8 * (group Mod 4)))) And &HFFFFFFFFL)
			End If
			group += 1
		Next

		deviceid = key
		Return key
	End Function

	Public Sub log(message As String) Implements SoftTokenCommonInterface.log
		' Exceptions are swallowed here, so a failed write never reaches the caller.
		If Ini.bDebug Then
			Try
				Dim folderName As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
				If folderName.Length > 0 Then
					Dim filename As String = folderName & "\softtoken.txt"
					Dim appendstatus As IO.FileMode = IO.FileMode.Append
					' Past 4 MB (4,194,304 bytes) the file is reopened with append off, which
					' overwrites it from the start. appendstatus only feeds that Boolean.
					If IO.File.Exists(filename) AndAlso FileLen(filename) > 4 * 1024 * 1024 Then
						appendstatus = IO.FileMode.Truncate
					End If
					Dim writer As New IO.StreamWriter(filename, appendstatus = IO.FileMode.Append)
					' Each line is prefixed with the process and managed thread ids as
					' [pid:thread], and the writer is opened and closed for each message.
					writer.WriteLine("[" & Diagnostics.Process.GetCurrentProcess().Id.ToString() & ":" & Thread.CurrentThread.ManagedThreadId.ToString() & "]" & message)
					writer.Flush()
					writer.Close()
				End If
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Color(29) gives 30 entries, indices 0 to 29. The tables are shared by all instances, and an
	''' index outside that range throws.
	''' </summary>
	Public Shared countdownColor As Drawing.Color() = New Drawing.Color(29) {}
	Public Sub initCountdownColor(index As Integer, r As Double, g As Double, b As Double) Implements SoftTokenCommonInterface.initCountdownColor
		countdownColor(index) = Drawing.Color.FromArgb(255, SoftTokenCommon.ColorDoubleToByte(r), SoftTokenCommon.ColorDoubleToByte(g), SoftTokenCommon.ColorDoubleToByte(b))
	End Sub
	Public Shared passcodeColor As Drawing.Color() = New Drawing.Color(29) {}
	Public Sub initPasscodeColor(index As Integer, r As Double, g As Double, b As Double) Implements SoftTokenCommonInterface.initPasscodeColor
		passcodeColor(index) = Drawing.Color.FromArgb(255, SoftTokenCommon.ColorDoubleToByte(r), SoftTokenCommon.ColorDoubleToByte(g), SoftTokenCommon.ColorDoubleToByte(b))
	End Sub
End Class
