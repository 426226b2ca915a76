Imports System
Imports System.IO
Imports System.Drawing
Imports System.Net

''' <summary>
''' All settings are shared fields, so one copy serves the whole program. Read fills them by
''' applying SetToDefaults and then overlaying each recognised key found in the settings file, and
''' other code reads the fields directly afterwards.
''' </summary>
Public Class Ini

    ''' <summary>
    ''' Every call to Read overwrites these, first with defaults and then with file values, so
    ''' anything assigned in code before Read is lost.
    ''' </summary>
    Public Shared EnrolURL As String
    Public Shared bAllowManual As Boolean
    Public Shared bAllowSecEnrol As Boolean
    Public Shared bSingleClickOpen As Boolean
    Public Shared bSingleClickClose As Boolean
    Public Shared bCloseWhenFocusLost As Boolean
    Public Shared bCloseOnCopy As Boolean
    Public Shared RollupSteps As Integer
    Public Shared RollupInterval As Integer
    Public Shared bAllowHTTP As Boolean
    Public Shared bCopyButton As Boolean
    Public Shared GettingStartedURL As String
    Public Shared Proxy As String
    ''' <summary>
    ''' TidyEnrolUrl appends this as the SoftTokenMode query value; it defaults to 7200 and is
    ''' replaced by the ProtocolVersion key.
    ''' </summary>
    Public Shared iProtocolVersion As Integer
    Public Shared CustomLogo As String
    Public Shared Fingerprint As String
    Public Shared StrMenuOpen As String
    Public Shared StrMenuAdd As String
    Public Shared StrMenuExit As String
    Public Shared StrButtonEdit As String
    Public Shared StrButtonHelp As String
    Public Shared StrButtonAdd As String
    Public Shared StrButtonHome As String
    Public Shared StrButtonCancel As String
    Public Shared StrButtonDelete As String
    Public Shared StrButtonSubmit As String
    Public Shared StrButtonOK As String
    Public Shared StrButtonCopy As String
    Public Shared StrDeletePleaseSelect As String
    Public Shared StrDeleteAreYouSure As String
    Public Shared StrPleaseWait As String
    Public Shared StrEnrolPrompt As String
    Public Shared StrUsername As String
    Public Shared StrPassword As String
    Public Shared StrPasscode As String
    Public Shared StrAccessDenied As String
    Public Shared StrGetURL As String
    Public Shared StrGetProxyCredentials As String
    Public Shared StrGettingStarted As String
    Public Shared StrManage As String
    Public Shared StrErrNoEnrolURL As String

    Public Shared bDebug As Boolean = False

    Public Shared ffLabel As Font = Nothing
    Public Shared ffTextBox As Font = Nothing
    Public Shared ffTokenDesc As Font = Nothing
    Public Shared ffToken As Font = Nothing
    Public Shared ffButton As Font = Nothing

    ''' <summary>
    ''' SetToDefaults and Read never touch this, so it keeps whatever value it holds across repeated
    ''' reads of the settings file.
    ''' </summary>
    Public Shared proxycredentials As NetworkCredential = Nothing

    ''' <summary>
    ''' These hold the key and raw value of the line Read is handling. ReadString, ReadBool, ReadInt
    ''' and the argument-less ParseFontSetting all read from them, so those calls only make sense
    ''' right after Read's loop sets them.
    ''' </summary>
    Private Shared CurrentSetting As String
    Private Shared CurrentValue As String

    ''' <summary>
    ''' Read calls this first, so a missing file, a missing key or an exception part way through
    ''' leaves these values rather than ones from an earlier read.
    ''' </summary>
    Private Shared Sub SetToDefaults()
        EnrolURL = ""
        bDebug = False
        bAllowManual = False
        bAllowSecEnrol = True
        bSingleClickOpen = True
        bSingleClickClose = True
        bCloseWhenFocusLost = False
        bCopyButton = True
        bCloseOnCopy = True
        RollupSteps = 10
        RollupInterval = 10
        bAllowHTTP = False
        GettingStartedURL = "http://www.lorvilin.example/softtoken/pc"
        Proxy = ""
        iProtocolVersion = 7200
        CustomLogo = Nothing
        Fingerprint = Nothing
        StrMenuOpen = "Open"
        StrMenuAdd = "Add"
        StrMenuExit = "Exit"
        StrUsername = "Username"
        StrPassword = "Microsoft Password"
        StrPasscode = "Passcode"
        StrAccessDenied = "Access Denied"
        StrGetURL = "Please enter the URL of your company's LorviLin server secenrol page"
        StrGetProxyCredentials = "Please enter your proxy credentials"
        StrGettingStarted = "Getting Started"
        StrManage = "Manage Your Token Type"
        StrPleaseWait = "Please wait..."
        StrEnrolPrompt = "Please enter the following:"
        StrErrNoEnrolURL = "No enrol URL configured"
        StrButtonEdit = "Edit"
        StrButtonHelp = "Help"
        StrButtonAdd = "Add"
        StrButtonHome = "Home"
        StrButtonCancel = "Cancel"
        StrButtonDelete = "Delete"
        StrButtonSubmit = "Submit"
        StrButtonOK = "OK"
        StrButtonCopy = "Copy"
        StrDeletePleaseSelect = "Please select a token to delete"
        StrDeleteAreYouSure = "Are you sure you want to delete $NUMBER$ tokens?"

        ' Defaults go through the same parser as file values, passing the spec explicitly so
        ' CurrentValue is not consulted; "Helvetica,10,Bold" takes the three-part branch and
        ' yields a bold 10-point font.
        ffLabel = ParseFontSetting("Arial,10")
        ffTextBox = ParseFontSetting("Arial,10")
        ffTokenDesc = ParseFontSetting("Helvetica,10,Bold")
        ffToken = ParseFontSetting("Helvetica,26")
        ffButton = ParseFontSetting("Arial,10")
    End Sub

    Public Shared Function ReadString() As String
        Dim s = CurrentValue
        SoftTokenCommon.Log("INI:ReadStr:  """ + CurrentSetting + """=" + s)
        Return s
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only True or False in any letter case, so values such as 1 or yes
    ''' give False, which replaces even a True default such as AllowSecEnrol's.
    ''' </summary>
    Public Shared Function ReadBool() As Boolean
        Dim b As Boolean = False
        If Boolean.TryParse(CurrentValue, b) Then
            SoftTokenCommon.Log("INI:ReadBool: """ + CurrentSetting + """=" + b.ToString())
        Else
            SoftTokenCommon.Log("INI:ReadBool: """ + CurrentSetting + """=False (parse failed)")
            b = False
        End If
        Return b
    End Function

    ''' <summary>
    ''' An unparsable value yields 0 instead of keeping the default; for example RollupSteps=ten
    ''' sets RollupSteps to 0, not 10.
    ''' </summary>
    Public Shared Function ReadInt() As Integer
        Dim i As Integer = 0
        If Integer.TryParse(CurrentValue, i) Then
            SoftTokenCommon.Log("INI:ReadInt:  """ + CurrentSetting + """=" + i.ToString())
        Else
            SoftTokenCommon.Log("INI:ReadInt: """ + CurrentSetting + """=0 (parse failed)")
            i = 0
        End If
        Return i
    End Function

    ''' <summary>
    ''' Accepts face, face,size or face,size,style, and uses CurrentValue when no argument is given.
    ''' Any exception, such as a non-integer size or an unknown style, is caught and logged, and
    ''' Nothing is returned so callers can keep their current font; more than three parts also gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function ParseFontSetting(Optional ByVal s As String = Nothing) As Font
        If s Is Nothing Then
            s = CurrentValue
        End If
        SoftTokenCommon.Log("INI:ParseFontSetting: """ + s + """")
        Dim f As Font = Nothing
        Try
            Dim strings() As String = s.Split({","c})
            SoftTokenCommon.Log("INI:ParseFontSetting: " + strings.Length.ToString())
            Select Case strings.Length
                Case 0
                ' Invalid font spec
                Case 1
                    ' A face name alone gets a 10-point regular font.
                    f = New Font(strings(0), 10)
                Case 2
                    ' Integer.Parse rejects fractional sizes, so "Arial,10.5" throws and the whole
                    ' spec returns Nothing.
                    f = New Font(strings(0), Integer.Parse(strings(1)))
                Case 3
                    Dim style = FontStyle.Regular
                    ' Enum.Parse takes combined flags only as a comma list, but commas already
                    ' split the spec, so BoldItalic is mapped by hand. Other names go to
                    ' Enum.Parse, which is case-sensitive here, so "bold" throws and the spec is
                    ' dropped.
                    If strings(2) = "BoldItalic" Then
                        style = FontStyle.Bold Or FontStyle.Italic
                    Else
                        style = DirectCast([Enum].Parse(GetType(FontStyle), strings(2)), FontStyle)
                    End If
                    f = New Font(strings(0), Integer.Parse(strings(1)), style)
                Case Else
                ' Invalid font spec - don't set it
            End Select
        Catch ex As Exception
            SoftTokenCommon.Log("INI:ParseFontSetting: error: " + ex.Message)
        End Try

        Return f
    End Function

    ''' <summary>
    ''' Builds the enrolment address ending in /secenrol/enrol.exe with the protocol version as
    ''' SoftTokenMode. For example "A/SecEnrol" lowercases to "a/secenrol", gains a slash, passes
    ''' the /secenrol/ check and becomes "a/secenrol/enrol.exe?SoftTokenMode=7200"; "a/" first
    ''' becomes "a/secenrol/".
    ''' </summary>
    Public Shared Function TidyEnrolUrl() As String

        ' An unset URL is only logged and processing continues: Nothing makes ToLower throw and
        ' the catch returns Nothing, while an empty string produces the bare path
        ' /secenrol/enrol.exe?SoftTokenMode=7200 with the default version.
        If (EnrolURL Is Nothing) OrElse EnrolURL.Length = 0 Then
            SoftTokenCommon.Log("INI: TidyEnrolURL: EnrolURL not set")
        End If

        SoftTokenCommon.Log("INI: TidyEnrolURL: in: " + EnrolURL)
        Dim url As String = EnrolURL
        Try
            ' Lowercasing makes the secenrol checks case-insensitive, but the whole returned
            ' address, query included, is lowercase too.
            url = url.ToLower()
            ' The added slash lets the next check see /secenrol/ and skip appending the segment
            ' twice. A value like "xsecenrol" only gains the slash, fails that check and ends up
            ' as "xsecenrol/secenrol/".
            If (url.EndsWith("secenrol")) Then
                url = url + "/"
            End If
            If (Not url.EndsWith("/secenrol/")) Then
                If (url.EndsWith("/")) Then
                    url = url + "secenrol/"
                Else
                    url = url + "/secenrol/"
                End If
            End If

            url = url + "enrol.exe?SoftTokenMode=" + iProtocolVersion.ToString()
        Catch ex As Exception
            SoftTokenCommon.Log("INI: TidyEnrolURL: ex:" + ex.Message)

            ' return old URL
            url = EnrolURL
        End Try

        SoftTokenCommon.Log("INI: TidyEnrolURL: out:" + url)
        Return url
    End Function

    ''' <summary>
    ''' Always returns True; a missing windir variable, a missing file or any read error only means
    ''' fewer values are overlaid on the defaults.
    ''' </summary>
    Public Shared Function Read() As Boolean
        SetToDefaults()

        Dim windir = System.Environment.GetEnvironmentVariable("windir")
        If Not windir Is Nothing Then
            SoftTokenCommon.Log("INI: Read:%WINDIR%: " + windir)
            Try
                Dim tokensettings As String = windir + "\sesofttoken.ini"
                SoftTokenCommon.Log("INI: Read:opening " + tokensettings + "...")
                Dim sr As New StreamReader(tokensettings)
                Dim sall As String = sr.ReadToEnd()
                SoftTokenCommon.Log("INI: Read:contents:" + vbCrLf + sall)
                sr.Close()

                ' Lines are split on CR alone. With CRLF endings, Trim removes the LF left at the
                ' start of each following line, but a file with LF-only endings arrives as one
                ' line whose value runs to the end of the file.
                Dim lines As String() = sall.Split(New Char() {ControlChars.Cr})
                For Each line As String In lines
                    line = line.Trim()

                    SoftTokenCommon.Log("INI: Read:line: " + line)

                    ' Section headers are skipped rather than tracked, so a key applies whatever
                    ' section it sits in; only # starts a comment, so a line beginning with ; is
                    ' treated as a setting.
                    If (line.Length = 0) OrElse line.StartsWith("[") OrElse line.StartsWith("#") Then
                        SoftTokenCommon.Log("INI: Read:   ignored")
                        Continue For
                    End If

                    ' The limit of 2 keeps later '=' characters in the value, so "EnrolURL=a?x=1"
                    ' gives key EnrolURL and value a?x=1. Key and value are not trimmed
                    ' separately, so "Debug = True" yields key "Debug ", which matches no case.
                    Dim setting_value() = line.Split("=".ToCharArray(), 2)
                    If setting_value.Length <> 2 Then
                        SoftTokenCommon.Log("INI: Read:   ignored (= not found)")
                        Continue For
                    End If


                    CurrentSetting = setting_value(0)
                    CurrentValue = setting_value(1)

                    ' Empty text strings and an empty GettingStartedURL are skipped to keep their
                    ' defaults; other keys apply even when empty, so "RollupSteps=" sets 0 and
                    ' "Debug=" sets False.
                    If (CurrentSetting.StartsWith("Str") OrElse CurrentSetting = "GettingStartedURL") Then
                        If (CurrentValue.Length = 0) Then
                            SoftTokenCommon.Log("INI: Read:ignored (empty value)")
                            Continue For
                        End If
                    End If

                    ' Each match overwrites its field, so a key repeated in the file takes its
                    ' last value.
                    Select Case CurrentSetting
                        Case "EnrolURL"
                            EnrolURL = ReadString()
                        Case "Debug"
                            bDebug = ReadBool()
                        Case "AllowHTTP"
                            bAllowHTTP = ReadBool()
                        Case "AllowManual"
                            bAllowManual = ReadBool()
                        Case "AllowSecEnrol"
                            bAllowSecEnrol = ReadBool()
                        Case "SingleClickOpen"
                            bSingleClickOpen = ReadBool()
                        Case "CopyButton"
                            bCopyButton = ReadBool()
                        Case "CloseOnCopy"
                            bCloseOnCopy = ReadBool()
                        Case "CloseWhenFocusLost"
                            bCloseWhenFocusLost = ReadBool()
                        Case "RollupSteps"
                            RollupSteps = ReadInt()
                        Case "RollupInterval"
                            RollupInterval = ReadInt()
                        Case "GettingStartedURL"
                            GettingStartedURL = ReadString()
                        Case "Proxy"
                            Proxy = ReadString()
                        Case "ProtocolVersion"
                            iProtocolVersion = ReadInt()
                        Case "CustomLogo"
                            CustomLogo = ReadString()
                        Case "Fingerprint"
                            Fingerprint = ReadString()
                        Case "FontFaceLabel"
                            ' The two-argument If returns its second operand when the first is
                            ' Nothing, so a font spec that fails to parse keeps the previous font,
                            ' whether default or from an earlier line.
                            ffLabel = If(ParseFontSetting(), ffLabel)
                        Case "FontFaceTextBox"
                            ffTextBox = If(ParseFontSetting(), ffTextBox)
                        Case "FontFaceTokenDesc"
                            ffTokenDesc = If(ParseFontSetting(), ffTokenDesc)
                        Case "FontFaceTokenPasscode"
                            ffToken = If(ParseFontSetting(), ffToken)
                        Case "FontFaceButton"
                            ffButton = If(ParseFontSetting(), ffButton)
                        Case "StrMenuOpen"
                            StrMenuOpen = ReadString()
                        Case "StrMenuAdd"
                            StrMenuAdd = ReadString()
                        Case "StrMenuExit"
                            StrMenuExit = ReadString()
                        Case "StrUsername"
                            StrUsername = ReadString()
                        Case "StrPassword"
                            StrPassword = ReadString()
                        Case "StrPasscode"
                            StrPasscode = ReadString()
                        Case "StrAccessDenied"
                            StrAccessDenied = ReadString()
                        Case "StrGetURL"
                            StrGetURL = ReadString()
                        Case "StrGetProxyCredentials"
                            StrGetProxyCredentials = ReadString()
                        Case "StrGettingStarted"
                            StrGettingStarted = ReadString()
                        Case "StrManage"
                            StrManage = ReadString()
                        Case "StrErrNoEnrolURL"
                            StrErrNoEnrolURL = ReadString()
                        Case "StrButtonEdit"
                            StrButtonEdit = ReadString()
                        Case "StrButtonHelp"
                            StrButtonHelp = ReadString()
                        Case "StrButtonAdd"
                            StrButtonAdd = ReadString()
                        Case "StrButtonHome"
                            StrButtonHome = ReadString()
                        Case "StrButtonCancel"
                            StrButtonCancel = ReadString()
                        Case "StrButtonDelete"
                            StrButtonDelete = ReadString()
                        Case "StrButtonSubmit"
                            StrButtonSubmit = ReadString()
                        Case "StrButtonOK"
                            StrButtonOK = ReadString()
                        Case "StrButtonCopy"
                            StrButtonCopy = ReadString()
                        Case "StrPleaseWait"
                            StrPleaseWait = ReadString()
                        Case "StrEnrolPrompt"
                            StrEnrolPrompt = ReadString()
                        Case "StrDeletePleaseSelect"
                            StrDeletePleaseSelect = ReadString()
                        Case "StrDeleteAreYouSure"
                            StrDeleteAreYouSure = ReadString()
                        Case Else
                            SoftTokenCommon.Log("INI: Read:  unknown setting (ignored)")
                            Continue For
                    End Select

                Next

            Catch e As Exception
                ' An exception ends parsing at the line where it occurred, but fields assigned
                ' from earlier lines keep their file values.
                SoftTokenCommon.Log("INI: Read:Ini read exception:" + e.Message)
            End Try
        End If
        Return True
    End Function


End Class
