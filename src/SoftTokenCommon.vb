''' <summary>
''' Keeps up to 64 time-based passcode tokens for a host that supplies storage, a device id, logging
''' and colour tables through the shared STCI interface set by the constructor. Seeds enter through
''' ParseAuthURL2 or NewToken and are stored by WriteTokenSecure; ReadAllTokens loads them back
''' through ReadTokenSecure into token, and UpdatePasscodes fills sPasscode from those entries. Each
''' record is the seed permuted by GetMapTable tables, XOR-masked with bytes GetKey derives from the
''' device id, and followed by a masked check value from GenerateSeedHash. Slots are kept contiguous
''' from 0, and loading and free-slot search stop at the first gap.
''' </summary>
Public Class SoftTokenCommon
    ''' <summary>
    ''' Size of every per-token array and the upper bound of all slot scans; slot indices run 0 to
    ''' 63.
    ''' </summary>
    Public Const SE_NUM_TOKENS As Integer = 64

    Public Const cvDeletePleaseSelect As String = "Please select a token to delete"
    ''' <summary>
    ''' The $NUMBER$ placeholder is carried literally; no code in this class substitutes it.
    ''' </summary>
    Public Const cvDeleteAreYouSure As String = "Are you sure you want to delete $NUMBER$ tokens?"
    Public Const avLabelText As String = "Browse to the /secenrol URL of your company's LorviLin server and follow the instructions."
    Public Const avScanButton As String = "Scan QRCode"
    Public Const avManualButton As String = "Manual Entry"
    Public Const mvDescLabelText As String = "Enter UserID"
    ''' <summary>
    ''' The 13 and 16 character lengths named in these prompts are the only seed lengths NewToken
    ''' accepts.
    ''' </summary>
    Public Const mvSeedLabelText As String = "Enter your 13 or 16 character key"
    Public Const mvDescError As String = "Please enter UserID"
    Public Const mvSeedError As String = "Please enter your 13 or 16 character key"
    Public Const rvLabelText As String = "Enter this code in step 4"
    Public Const rvLabelText2 As String = "Choose A Description"
    Public Const rvConfirm As String = "Have you entered the 8-digit code in the browser? You must do this to complete the enrolment."
    Public Const hvGettingStarted As String = "Getting Started"
    Public Const hvDemoVideoNew As String = "Demo video (new users)"
    Public Const hvDemoVideoExisting As String = "Demo video (existing users)"
    Public Const hvOnlineHelp As String = "Online Help"
    Public Const hvAbout As String = "About"
    Public Const pvLabelText As String = "Enter your PIN / Password"

    ''' <summary>
    ''' Tokens loaded by ReadAllTokens, filled contiguously from index 0; entries at and beyond
    ''' tokens may be Nothing or left over from an earlier load.
    ''' </summary>
    Public token(SE_NUM_TOKENS - 1) As SoftTokenInfo
    ''' <summary>
    ''' Current passcode for each loaded token, written by UpdatePasscodes at the same index as
    ''' token.
    ''' </summary>
    Public sPasscode(SE_NUM_TOKENS - 1) As String
    ''' <summary>
    ''' Count of consecutive readable slots found by the last ReadAllTokens; DeleteTokens,
    ''' UpdatePasscodes and bAllTokensArePeriod60 only look at indices below it.
    ''' </summary>
    Public tokens As Integer = 0
    ''' <summary>
    ''' Selection flags by loaded-token position; DeleteTokens deletes the flagged entries and
    ''' clears their flags.
    ''' </summary>
    Public selected(SE_NUM_TOKENS - 1) As Boolean
    ''' <summary>
    ''' NewToken sets -2 (overwrite by original description) and passes it ByRef to
    ''' WriteTokenSecure, which replaces it with the slot actually written; a dummy run leaves it at
    ''' -2.
    ''' </summary>
    Public newtokenindex As Integer = -1

    ''' <summary>
    ''' Shared host interface: the last constructed instance sets it for every instance, and Log
    ''' skips host logging while it is Nothing.
    ''' </summary>
    Public Shared STCI As SoftTokenCommonInterface = Nothing

    ''' <summary>
    ''' When true, Log also appends each timestamped line plus CRLF to debugbuffer.
    ''' </summary>
    Public Shared bDebug As Boolean = False
    Public Shared debugbuffer As String = ""

    ''' <summary>
    ''' Unix epoch used by GetCurrentSeconds; DateTime subtraction ignores Kind, so subtracting it
    ''' from UtcNow gives seconds since the epoch in UTC.
    ''' </summary>
    Private Shared DateTimeEpoch As New System.DateTime(1970, 1, 1)
    ''' <summary>
    ''' Shared error flag: the Base32 map functions set it to 1 on an unmappable input, and
    ''' Base32Decode clears it before decoding and checks it after each 8-character group.
    ''' </summary>
    Private Shared base32err As Integer = 0

    ''' <summary>
    ''' Fills the host's two 30-entry colour tables: countdown entries 0-18 get (0,1,0), 19-24 step
    ''' the first value up and then the second down, and 25-29 get (0.8,0,0); passcode entries 0-21
    ''' are all zero, 22-24 rise 0.2, 0.4, 0.6 in the first value, and 25-29 hold 0.8.
    ''' </summary>
    Public Sub New(ByVal commonInterface As SoftTokenCommonInterface)
        Log("COMMON::New: begin")
        ' Must come before GetKey and the colour calls, which all go through STCI.
        STCI = commonInterface
        Dim i As Integer
        For i = 0 To SE_NUM_TOKENS - 1
            token(i) = Nothing
        Next

        Dim key() As Byte = GetKey()

        For i = 0 To (20 - 2)
            STCI.initCountdownColor(i, 0.0, 1.0, 0.0)
        Next
        ' The For loop leaves i at 19, so the hand-written steps start right after the last green
        ' entry and the next loop fills from 25 up to 29.
        STCI.initCountdownColor(i, 0.3, 1.0, 0.0)
        i = i + 1
        STCI.initCountdownColor(i, 0.6, 1.0, 0.0)
        i = i + 1
        STCI.initCountdownColor(i, 0.8, 1.0, 0.0)
        i = i + 1
        STCI.initCountdownColor(i, 0.8, 0.8, 0.0)
        i = i + 1
        STCI.initCountdownColor(i, 0.8, 0.6, 0.0)
        i = i + 1
        STCI.initCountdownColor(i, 0.8, 0.3, 0.0)
        i = i + 1
        For i = i To 29
            STCI.initCountdownColor(i, 0.8, 0.0, 0.0)
        Next

        For i = 0 To 22 - 1
            STCI.initPasscodeColor(i, 0.0, 0.0, 0.0)
        Next
        ' i is 22 here, one past the loop's last index.
        STCI.initPasscodeColor(i, 0.2, 0.0, 0.0)
        i = i + 1
        STCI.initPasscodeColor(i, 0.4, 0.0, 0.0)
        i = i + 1
        STCI.initPasscodeColor(i, 0.6, 0.0, 0.0)
        i = i + 1
        For i = i To 29
            STCI.initPasscodeColor(i, 0.8, 0.0, 0.0)
        Next
        Log("COMMON::New: end")
    End Sub

    ''' <summary>
    ''' Prefixes the UTC time of day, forwards to the host when one is set and copies into
    ''' debugbuffer when bDebug is on; it can run before the constructor because STCI is checked for
    ''' Nothing.
    ''' </summary>
    Public Shared Sub Log(ByVal message As String)
        message = "[" & System.DateTime.UtcNow.ToLongTimeString() & "] " & message
        If Not STCI Is Nothing Then
            STCI.log(message)
        End If
        If bDebug Then
            debugbuffer = debugbuffer & message & vbCrLf
        End If
    End Sub

    Public Shared Sub LogSensitive(ByVal message As String)
        message = "[" & System.DateTime.UtcNow.ToLongTimeString() & "] " & message
    End Sub

    ''' <summary>
    ''' Returns str.Length+extrabytes bytes holding the low 8 bits of each UTF-16 unit, with the
    ''' extra bytes zero; e.g. ("AB", 2) gives 65,66,0,0. WriteTokenSecure uses the spare bytes for
    ''' the 8-character check value.
    ''' </summary>
    Public Shared Function str_to_ba(ByVal str As String, ByVal extrabytes As Integer) As Byte()
        Dim ba(str.Length + extrabytes - 1) As Byte
        For i As Integer = 0 To (str.Length - 1)
            ba(i) = AscW(str.Chars(i)) And 255
        Next i
        Return ba
    End Function

    ''' <summary>
    ''' In-place overload: writes the same low 8 bits into ba starting at offset o; the caller must
    ''' size ba so that o+str.Length fits.
    ''' </summary>
    Public Sub str_to_ba(ByVal str As String, ByRef ba() As Byte, o As Integer)
        Dim i As Integer
        For i = 0 To (str.Length - 1)
            ba(o + i) = AscW(str.Chars(i)) And 255
        Next i
    End Sub

    ''' <summary>
    ''' Turns n bytes from offset o into characters with codes 0-255, reversing str_to_ba exactly
    ''' for text whose characters are all below 256.
    ''' </summary>
    Public Shared Function ba_to_str(ByVal ba() As Byte, ByVal o As Integer, ByVal n As Integer) As String
        Dim str As String = ""
        Dim i As Integer
        For i = 0 To (n - 1)
            str = str + ChrW(ba(o + i))
        Next i
        Return str
    End Function

    ''' <summary>
    ''' XORs n bytes of b from bo into a from ao in place; applying it twice with the same b
    ''' restores a, which is how reading and writing share one mask. With the 16-byte key as b, bo+n
    ''' must stay at most 16.
    ''' </summary>
    Public Sub ba_xor(ByRef a() As Byte, ByVal ao As Integer, ByVal b() As Byte, ByVal bo As Integer, ByVal n As Integer)
        For i As Integer = 0 To (n - 1)
            a(ao + i) = a(ao + i) Xor b(bo + i)
        Next i
    End Sub

    ''' <summary>
    ''' Reverses WriteTokenSecure for one slot: reads description, masked text and period from the
    ''' host, splits off and unmasks the trailing 8-character check value, unmasks the seed bytes,
    ''' undoes the bit and then the byte permutation, and accepts the seed only if GenerateSeedHash
    ''' of it equals the check value. A 13-character seed is expanded to 16 before being stored, and
    ''' tokenout is assigned only on success, so on any failure the caller's variable keeps its
    ''' previous value.
    ''' </summary>
    Public Function ReadTokenSecure(ByVal index As Integer, ByRef tokenout As SoftTokenInfo) As Boolean
        Log("COMMON:ReadTokenSecure: begin: index=" & index.ToString)
        Dim bResult As Boolean = False
        Dim desc As String = ""
        Dim enc As String = ""
        Dim period As Integer = 0
        Dim key() As Byte = GetKey()
        bResult = STCI.ReadToken(index, desc, enc, period)
        If bResult = False Then
            Log("COMMON:ReadTokenSecure: ReadToken failed")
            Return False
        End If

        Dim hash As String
        Dim seed As String = ""
        Dim xsh() As Byte
        Dim xs() As Byte
        Dim inp() As Byte
        Dim outp() As Byte
        Dim c1 As Integer
        Dim c2 As Integer
        Dim hash2 As String
        ' Stored text is the seed plus 8 check characters, so only 13+8 and 16+8 are accepted.
        Select Case enc.Length
            Case 21
                Log("COMMON:ReadTokenSecure:   Length 21:")
            Case 24
                Log("COMMON:ReadTokenSecure:   Length 24:")
            Case Else
                Log("COMMON:ReadTokenSecure:   Length invalid: returning false")
                Return False
        End Select

        seed = desc
        hash = ""

        ' The last 8 characters are the check value; they were masked with key bytes 0-7, the same
        ' bytes used for the start of the seed.
        hash = enc.Substring(enc.Length - 8)
        xsh = str_to_ba(hash, 0)
        ba_xor(xsh, 0, key, 0, xsh.Length)
        hash = ba_to_str(xsh, 0, xsh.Length)
        Log("COMMON:ReadTokenSecure:   H: length:" & hash.Length.ToString)

        enc = enc.Substring(0, enc.Length - 8)
        xs = str_to_ba(enc, 0)
        ba_xor(xs, 0, key, 0, xs.Length)

        ' Bit map: bit j of each stored byte moves back to bit inp(j); j=8 never matches because a
        ' byte has no bit 8.
        inp = GetMapTable(key, 8)
        For i As Integer = 0 To xs.Length - 1
            Dim value As UInt32 = xs(i)
            Dim result As UInt32 = 0
            For j As Integer = 0 To 9 - 1
                If value And (CLng(1) << j) Then
                    result = result Or (CLng(1) << inp(j))
                End If
            Next j
            xs(i) = result
        Next i

        ' Byte-position map sized to the seed length; stored byte i returns to position inp(i),
        ' undoing the out(j)=ba(p(j)) step of WriteTokenSecure.
        inp = GetMapTable(key, xs.Length)
        outp = New Byte(xs.Length - 1) {}
        For i As Integer = 0 To xs.Length - 1
            outp(inp(i)) = xs(i)
        Next i
        xs = outp

        seed = ba_to_str(xs, 0, xs.Length)

        ' Two HOTP counters derived from the key, each from 0 to 65025 (255*255); they must equal
        ' the ones WriteTokenSecure used.
        c1 = key(0)
        c1 = c1 * key(1)
        c2 = key(2)
        c2 = c2 * key(3)
        hash2 = GenerateSeedHash(seed, c1, c2)

        ' String.Compare is nonzero when the strings differ, which VB treats as True.
        If String.Compare(hash, hash2) Then
            Log("COMMON:ReadTokenSecure:   Hash compare failed")
            bResult = False
        Else
            ' Stored 13-character seeds are expanded here so the loaded token carries the
            ' 16-character form used for passcodes.
            If seed.Length = 13 Then
                Log("COMMON:ReadTokenSecure: length=13 -> expanding...")
                Dim suffix As UInt64 = 0
                seed = ExpandSeed(seed, suffix)
            End If

            If Base32Decode(seed) Is Nothing Then
                Log("COMMON:ReadTokenSecure: base32 decode failed")
                bResult = False
            End If

            If bResult Then
                tokenout = New SoftTokenInfo()
                tokenout.desc = desc
                tokenout.UpdateSeed(seed)
                tokenout.period = period
            End If
        End If
        Log("COMMON:ReadTokenSecure: end: returning " + bResult.ToString)
        Return bResult
    End Function


    ''' <summary>
    ''' Masks token.seed32 and stores it through the host. Index -1 means the first free slot, -2
    ''' means replace the slot whose OriginalDesc matches the token's (falling back to the first
    ''' free slot), and any other value is written as given; because index is ByRef the caller sees
    ''' the slot chosen. Returns False when there is no key, no check value or no free slot,
    ''' otherwise the host's result.
    ''' </summary>
    Public Function WriteTokenSecure(ByRef index As Integer, ByRef token As SoftTokenInfo) As Boolean
        Log("COMMON:WriteTokenSecure: begin: index=" & index.ToString & " desc:" & token.desc)
        Dim bResult As Boolean = False
        Dim key() As Byte = GetKey()
        If key Is Nothing Then
            Log("COMMON:WriteTokenSecure:   GetKey failed")
            Return False
        End If

        Dim c1 As Integer = key(0)
        c1 = c1 * key(1)
        Dim c2 As Integer = key(2)
        c2 = c2 * key(3)
        Dim hash As String = GenerateSeedHash(token.seed32, c1, c2)
        If hash Is Nothing Then
            Log("COMMON:WriteTokenSecure:   GenerateSeedHash failed")
            Return False
        End If

        ' Seed bytes plus 8 spare bytes for the check value appended at the end.
        Dim ba() As Byte = str_to_ba(token.seed32, 8)
        Dim out(ba.Length - 1) As Byte
        Dim i As Integer
        ' Byte permutation: out(j) takes ba(p(j)), e.g. with p = 1,2,0 the seed bytes a,b,c become
        ' b,c,a.
        Dim p() As Byte = GetMapTable(key, token.seed32.Length)
        For i = 0 To token.seed32.Length - 1
            Dim j As Integer
            For j = 0 To 16 - 1
                If (p(j) = i) Then
                    out(j) = ba(i)
                    Exit For
                End If
            Next j
        Next i
        ba = out
        ' Bit permutation: bit j moves to the bit k where p(k)=j, the inverse of the move
        ' ReadTokenSecure applies.
        p = GetMapTable(key, 8)
        For i = 0 To token.seed32.Length - 1
            Dim j As Integer
            Dim value As UInt32 = ba(i)
            Dim result As UInt32 = 0
            For j = 0 To 8 - 1
                Dim k As Integer
                For k = 0 To 8 - 1
                    If (p(k) = j) Then
                        If (value And (CLng(1) << j)) Then
                            result = result Or (CLng(1) << k)
                        End If
                    End If
                Next k
            Next j
            ba(i) = result
        Next i

        ' Seed bytes are masked with key bytes from 0, and the check value placed after them is
        ' masked again starting from key byte 0.
        ba_xor(ba, 0, key, 0, token.seed32.Length)
        str_to_ba(hash, ba, token.seed32.Length)
        ba_xor(ba, token.seed32.Length, key, 0, hash.Length)
        Dim enc As String = ba_to_str(ba, 0, ba.Length)

        ' Overwrite mode scans only the contiguous readable slots; a match is deleted and index
        ' stays on it so the new record takes its place, while reaching a gap or the end falls
        ' through to free-slot search.
        If index = -2 Then
            Log("COMMON:WriteTokenSecure:   [Overwrite mode] Searching for matching desc...")
            Dim toki2 As SoftTokenInfo = Nothing
            For index = 0 To SE_NUM_TOKENS - 1
                If Not ReadTokenSecure(index, toki2) Then
                    index = -1
                    Exit For
                End If
                Log("COMMON:WriteTokenSecure:   [Overwrite mode] Comparing original descriptions: " + toki2.OriginalDesc + " " + token.OriginalDesc())
                If String.Compare(toki2.OriginalDesc(), token.OriginalDesc()) = 0 Then
                    Log("COMMON:WriteTokenSecure:   [Overwrite mode] Found match at index: " + index.ToString)
                    DeleteToken(index)
                    Exit For
                End If
            Next
            If index = SE_NUM_TOKENS Then
                index = -1
            End If
        End If

        ' The first unreadable slot is taken as free, which keeps stored tokens contiguous from
        ' slot 0.
        If index = -1 Then
            Log("COMMON:WriteTokenSecure:   Finding available slot...")
            Dim toki2 As SoftTokenInfo = Nothing
            For index = 0 To SE_NUM_TOKENS - 1
                If Not ReadTokenSecure(index, toki2) Then
                    Exit For
                End If
            Next
            ' Index is 64 only when every slot read successfully.
            If index = SE_NUM_TOKENS Then
                Log("COMMON:WriteTokenSecure:   No free slots: returning false")
                Return False
            Else
                Log("COMMON:WriteTokenSecure:   Using index: " + index.ToString)
            End If
        End If

        bResult = STCI.WriteToken(index, token.desc, enc, token.period)
        Log("COMMON:WriteTokenSecure: end: returning " + bResult.ToString)
        Return bResult
    End Function

    ''' <summary>
    ''' Delegates to the host; the in-memory arrays are not touched.
    ''' </summary>
    Public Function DeleteToken(ByVal index As Integer) As Boolean
        Return STCI.DeleteToken(index)
    End Function

    ''' <summary>
    ''' Deletes each flagged loaded token and compacts storage: i walks the selection flags while ti
    ''' tracks the storage slot entry i occupies after earlier deletions, and each deletion moves
    ''' later readable slots down one by read, write and delete. E.g. tokens=3 with only entry 1
    ''' flagged: ti becomes 1, slot 1 is deleted, slot 2 moves to 1, and entry 2 is skipped as
    ''' unflagged. The token and tokens fields are not refreshed here.
    ''' </summary>
    Public Sub DeleteTokens()
        Dim ti As Integer = 0
        Log("COMMON:DeleteTokens: beginning delete loop:")
        For i As Integer = 0 To tokens - 1
            Log("COMMON:DeleteTokens:   start of loop: i=" & i.ToString & " ti:" & ti.ToString)
            If selected(i) = True Then
                Log("COMMON:DeleteTokens:     selected:" & i.ToString)
                DeleteToken(ti)
                Log("COMMON:DeleteTokens:     beginning shift loop:")
                For j As Integer = ti + 1 To tokens - 1
                    Log("COMMON:DeleteTokens:       start of loop: i=" & i.ToString & " ti:" & ti.ToString & " j:" & j.ToString)
                    Dim t As SoftTokenInfo = Nothing
                    If ReadTokenSecure(j, t) Then
                        WriteTokenSecure(j - 1, t)
                        DeleteToken(j)
                    End If
                Next j
                selected(i) = False
            Else
                ti += 1
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Loads slots from 0 upward and stops at the first that fails to read, so tokens counts only
    ''' the leading run; a readable slot after a gap is not loaded.
    ''' </summary>
    Public Sub ReadAllTokens()
        Log("COMMON:readAllTokens: begin")
        tokens = 0
        For i As Integer = 0 To SE_NUM_TOKENS - 1
            Log("COMMON:readAllTokens:   reading " & i.ToString & "...")

            If ReadTokenSecure(i, token(i)) Then
                Log("COMMON:readAllTokens:   found token " & i.ToString)
                tokens += 1
            Else
                Log("COMMON:readAllTokens:   not found - token " & i.ToString)
                Exit For
            End If
        Next
        Log("COMMON:readAllTokens: end (found " & tokens.ToString & " tokens)")
    End Sub

    ''' <summary>
    ''' Validates and stores a seed, returning "OK2" for a 13-character seed, "OK1" for a
    ''' 16-character one, or an "ERR:" message. For 13 characters it also sets response to 8 Base32
    ''' characters packing the 20 bits of the previous step's passcode and the 20-bit suffix from
    ''' ExpandSeed. bDummyRun skips storage; otherwise the token goes through WriteTokenSecure in
    ''' overwrite mode.
    ''' </summary>
    Public Function NewToken(ByRef token As SoftTokenCommon.SoftTokenInfo, ByRef response As String, Optional ByVal bDummyRun As Boolean = False) As String
        Log("================================================================")
        Log("Common: NewToken: begin: seed length: " + token.seed32.Length.ToString)
        newtokenindex = -2

        Select Case token.seed32.Length
            Case 13
                Log("Common: NewToken: Secure mode")
                ' Padding with AAA to 16 characters only checks the characters, since Base32Decode
                ' needs a multiple of 8.
                If SoftTokenCommon.Base32Decode(token.seed32 & "AAA") Is Nothing Then
                    Log("Common: NewToken: invalid character in seed")
                    Log("================================================================")
                    Return "ERR: Invalid character in seed"
                End If

                Dim suffix As UInt32 = 0
                Dim seed As Byte() = SoftTokenCommon.Base32Decode(ExpandSeed(token.seed32, suffix))

                ' Count-1 selects the passcode of the time step before the current one.
                Dim Count As Integer = GetCounter(token.period, GetCurrentSeconds)
                Dim p_str As String = GetPasscode(seed, Count - 1)
                Log("Common: NewToken: p(str):" & p_str)
                Dim p_int As UInt32 = UInt32.Parse(p_str)
                Log("Common: NewToken: p(int): " & p_int.ToString & " - " & Convert.ToString(p_int, 16) & " - " & Convert.ToString(p_int, 2))
                Log("Common: NewToken: suffix: " & suffix.ToString & " - " & Convert.ToString(suffix, 16) & " - " & Convert.ToString(p_int, 2))
                ' Packs two 20-bit numbers into 5 bytes: e.g. passcode 123456 (0x1E240) and suffix
                ' 0xABCDE give 1E 24 0A BC DE, which encode to 8 Base32 characters.
                Dim response_bin(5 - 1) As Byte
                response_bin(0) = CByte((p_int And &HFF000I) >> 12)
                response_bin(1) = CByte((p_int And &HFF0I) >> 4)
                response_bin(2) = CByte(((p_int And &HFI) << 4) Or ((suffix And &HF0000I) >> 16))
                response_bin(3) = CByte((suffix And &HFF00I) >> 8)
                response_bin(4) = CByte(suffix And &HFFI)
                response = SoftTokenCommon.Base32Encode(response_bin)
                Log("Common: NewToken: response:" & response)

                If bDummyRun Then
                    Log("Common: NewToken: dummy run, not writing")
                Else
                    ' The token keeps its 13-character seed32, so the stored record is 21
                    ' characters and ReadTokenSecure expands it on load.
                    If Not WriteTokenSecure(newtokenindex, token) Then Return "ERR: Failed to store token"
                    ' newtokenindex now contains the index number it's written to...
                End If
                Log("================================================================")
                Return "OK2"

            Case 16
                Log("Common: NewToken: Google compatibility mode")
                If SoftTokenCommon.Base32Decode(token.seed32) Is Nothing Then
                    Log("Common: NewToken: invalid character in seed")
                    Log("================================================================")
                    Return "ERR: Invalid character in seed"
                End If

                If bDummyRun Then
                    Log("Common: NewToken: dummy run, not writing")
                Else
                    If Not WriteTokenSecure(newtokenindex, token) Then Return "ERR: Failed to store token"
                    ' newtokenindex now contains the index number it's written to...
                End If
                Log("================================================================")
                Return "OK1"

            Case Else
                Log("Common: NewToken: invalid seed length")
                Log("================================================================")
                Return "ERR: Invalid seed length"
        End Select
    End Function

    ''' <summary>
    ''' Turns a 13-character seed into 16: decodes it padded with AAA to 10 bytes, derives four
    ''' counters from the key and seed bytes 0-5, reduces their sum to 20 bits, and writes those
    ''' bits over the low nibble of byte 7 and all of bytes 8 and 9. The result keeps the value of
    ''' the first 12 characters and carries the suffix in the last 4; suffix returns the same
    ''' number. Returns Nothing if decoding or key derivation fails.
    ''' </summary>
    Public Function ExpandSeed(ByVal root As String, ByRef suffix As UInt64) As String
        Log("COMMON:ExpandSeed: begin")
        Dim seed() As Byte = Base32Decode(root + "AAA")
        If seed Is Nothing Then
            Return Nothing
        End If
        Dim key() As Byte = GetKey()
        If key Is Nothing Then
            Return Nothing
        End If
        Dim i As UInt32
        Dim j As UInt32
        Dim c(4 - 1) As UInt64
        For i = 0 To (16 - 1) Step 4
            c(i >> 2) = CType(key(i) << 24 Xor key(i + 1) << 16 Xor (key(i + 2) << 8 Xor key(i + 3)), UInt32)
        Next
        For i = 0 To (4 - 1)
            For j = 0 To (6 - 1)
                Dim k As UInt32 = seed(j)
                c(i) = c(i) Xor (k << j * 5)
            Next j
        Next i
        Dim nsuffix As UInt64 = c(0) Mod 3579699 + c(1) Mod 1382121 + c(2) Mod 2407017 + c(3) Mod 1207317
        ' Clearing everything above bit 19 keeps the suffix below 1048576, so it fits the 20 bits
        ' written into bytes 7-9.
        nsuffix = nsuffix And Not &HFFF00000
        seed(7) = CByte(seed(7) And &HF0 Or CInt(CLng(nsuffix) >> 16) And &HFF)
        seed(8) = CByte(CInt(CLng(nsuffix) >> 8) And &HFF)
        seed(9) = CByte(nsuffix And &HFF)
        Try
            suffix = nsuffix
        Catch ex As Exception

        End Try
        Return SoftTokenCommon.Base32Encode(seed)
    End Function

    Public Function ParseAuthURL_old(ByVal url As String, ByRef desc As String, ByRef seed32 As String) As String
        Dim needle As String = ""
        Try
            needle = "otpauth://totp/"
            Dim needleLength As Integer = needle.Length
            If needle.Equals(url.Substring(0, needleLength)) = False Then
                Return "failed to match " + needle
            End If

            Dim position As Integer = url.IndexOf("?")
            If position = -1 Then
                Return "failed to find '?'"
            End If
            Log("ParseAuthURL: found '?' at position " & position.ToString)
            desc = url.Substring(needleLength, position - needleLength)
            Log("ParseAuthURL: extracted desc: " & desc)

            needle = "?secret="
            needleLength = needle.Length
            If needle.Equals(url.Substring(position, needleLength)) = False Then
                Return "failed to match " + needle
            End If

            position = url.IndexOf("=")
            If position = -1 Then
                Return "failed to find '='"
            End If
            Log("ParseAuthURL: found '=' at position " & position.ToString)
            seed32 = url.Substring(position + 1)
            LogSensitive("ParseAuthURL: extracted seed:" & seed32)

        Catch ex As Exception
            Return "Exception: " & ex.Message
        End Try

        Return "OK"
    End Function

    ''' <summary>
    ''' Parses an otpauth URL with System.Uri into a new SoftTokenInfo: the host must be totp, the
    ''' path becomes the description, and the secret, display and period parameters set the seed, a
    ''' display description and the period. Returns "OK", a reason, or an "Exception:" message;
    ''' malformed URLs, a parameter without '=' or a non-numeric period land in the catch. token is
    ''' replaced only after the URI parses.
    ''' </summary>
    Public Function ParseAuthURL2(ByVal url As String, ByRef token As SoftTokenInfo) As String
        Log("ParseAuthURL2: begin")

        Try
            Dim parsedUrl As New System.Uri(url)
            token = new SoftTokenInfo()

            Log("ParseAuthURL2: url scheme:      " & parsedUrl.Scheme)
            Log("ParseAuthURL2: url host:        " & parsedUrl.Host)
            Log("ParseAuthURL2: url path:        " & parsedUrl.AbsolutePath)

            If parsedUrl.Scheme <> "otpauth" Then
                Return "Invalid scheme"
            End If
            If parsedUrl.Host <> "totp" Then
                Return "Invalid token type"
            End If

            Dim desc As String = parsedUrl.AbsolutePath
            If desc.StartsWith("/") Then
                desc = desc.Substring(1)
            End If
            token.UpdateDesc(desc)

            Dim query As String = parsedUrl.Query
            If query.StartsWith("?") Then
                query = query.Substring(1)
            End If
            ' A repeated parameter overwrites the earlier one; unknown parameters are ignored.
            For Each paramvalue As String In query.Split("&"c)
                Dim result() = paramvalue.Split("="c)
                Dim param As String = result(0)
                Dim value As String = result(1)

                If param = "secret" Then
                    token.UpdateSeed(value)
                ElseIf param = "display" Then
                    ' Because the path was applied first, a non-empty label yields "label|display"
                    ' through UpdateDesc.
                    token.UpdateDesc(value)
                ElseIf param = "period" Then
                    token.period = Integer.Parse(value)
                    If token.period <> 30 AndAlso token.period <> 60 Then
                        Return "Error: Invalid period:" + token.period.ToString()
                    End If
                End If
            Next
            
        Catch ex As Exception
            Log("ParseAuthURL2: ex: " + ex.Message)
            Return "Exception: " & ex.Message
        End Try
        
        Log("ParseAuthURL2: end")
        Return "OK"
    End Function

    ''' <summary>
    ''' Derives a 16-byte key from the host's device id, or Nothing when the id is 0. The id is
    ''' doubled until its top bit is set and XORed with the original; 256 rounds then fold shifted
    ''' bytes of that value into key(i Mod 16), ORing on multiples of 22 and XORing otherwise. The
    ''' same id yields the same key, and every stored record is masked with it, so records decode
    ''' only under the id they were written with.
    ''' </summary>
    Public Function GetKey() As Byte()
        Dim key(256 / 16 - 1) As Byte
        Dim i As Integer
        Dim deviceid As UInt32 = STCI.GetDeviceId
        If deviceid = 0 Then
            Log("COMMON:    GK: end: returning null ")
            Return Nothing
        End If
        Dim psn As UInt32 = deviceid
        ' Ends because deviceid is nonzero: each doubling moves the highest set bit up until it
        ' reaches bit 31.
        While (psn And &H80000000) = 0
            psn = CLng(psn) * 2
        End While
        psn = psn Xor deviceid
        For i = 0 To (256 - 1)
            If i Mod 22 = 0 Then
                Try
                    key(i Mod 16) = key(i Mod 16) Or ((&HFFL And CLng(psn) >> 6 * (i Mod 5)) And &HFFFFFFFFL)
                Catch ex As OverflowException
                End Try
            Else
                Try
                    key(i Mod 16) = key(i Mod 16) Xor ((&HFFL And CLng(psn) >> 5 * (i Mod 6)) And &HFFFFFFFFL)
                Catch ex As Exception
                End Try
            End If
        Next
        Log("COMMON:    GK: end: success")
        Return key
    End Function
    ''' <summary>
    ''' Builds a permutation of 0..length-1 from key bytes: value i goes to slot k(i) Mod length or,
    ''' if taken, the next free slot with wrap-around. E.g. length 3 and k = 5,2,8 give t = 1,2,0.
    ''' 255 marks an empty slot, and k needs at least length bytes, so with the 16-byte key length
    ''' is at most 16.
    ''' </summary>
    Public Function GetMapTable(ByVal k() As Byte, ByVal length As Integer) As Byte()
        Dim t(length - 1) As Byte
        Dim i As Byte
        For i = 0 To (length - 1)
            t(i) = &HFF
        Next i
        For i = 0 To (length - 1)
            Dim j As Integer = k(i) Mod length
            While t(j) <> &HFF
                If (j + 1) = length Then
                    j = 0
                Else
                    j += 1
                End If
            End While
            t(j) = i
        Next i
        Return t
    End Function
    ''' <summary>
    ''' Check value for a seed: decodes it (13 characters padded with AAA), takes the 6-digit
    ''' passcodes at counter1 and counter2, and packs their 20 bits each into 5 bytes,
    ''' Base32-encoded as 8 characters. E.g. 123456 and 654321 give bytes 1E 24 09 FB F1. Returns
    ''' Nothing for a bad length or bad characters.
    ''' </summary>
    Public Function GenerateSeedHash(ByVal seed32 As String, ByVal counter1 As Integer, ByVal counter2 As Integer) As String
        Dim cn1 As Integer
        Dim cn2 As Integer
        Dim bi(4) As Byte

        Dim b32 As String
        Select Case seed32.Length

            Case 13
                b32 = seed32 + "AAA"
                Exit Select
            Case 16
                b32 = seed32
                Exit Select
            Case Else
                Log("COMMON::    GenerateSeedHash: length failed")
                Return Nothing
        End Select

        Dim ba() As Byte = Base32Decode(b32)
        If ba Is Nothing Then
            Log("COMMON::    GenerateSeedHash: base32 decode failed")
            Return Nothing
        End If

        Dim ss As String
        ss = GetPasscode(ba, counter1)
        If ss Is Nothing Then
            Log("COMMON::    GenerateSeedHash: error 1")
            Return Nothing
        End If
        If Int32.TryParse(ss, cn1) = False Then
            Log("COMMON::    GenerateSeedHash: error 1i")
            Return Nothing
        End If
        ss = GetPasscode(ba, counter2)
        If ss Is Nothing Then
            Log("COMMON::    GenerateSeedHash: error 2")
            Return Nothing
        End If
        If Int32.TryParse(ss, cn2) = False Then
            Log("COMMON::    GenerateSeedHash: error 2i")
            Return Nothing
        End If

        bi(0) = CByte(&HFF And ((cn1 And &HFF000) >> 12))
        bi(1) = CByte(&HFF And ((cn1 And &HFF0) >> 4))
        bi(2) = CByte(&HFF And (cn1 And &HF) << 4 Or cn2 >> 16)
        bi(3) = CByte(&HFF And cn2 >> 8)
        bi(4) = CByte(&HFF And (cn2 And &HFF))
        Dim seed As String = SoftTokenCommon.Base32Encode(bi)
        If seed Is Nothing Then
            Log("COMMON::    GenerateSeedHash: base32 encode failed")
            Return Nothing
        End If

        Log("COMMON::    GenerateSeedHash: success")
        Return seed
    End Function
    ''' <summary>
    ''' CInt rounds the fractional seconds to the nearest whole number, ties to even, rather than
    ''' truncating.
    ''' </summary>
    Public Function GetCurrentSeconds() As Integer
        Return CInt((System.DateTime.UtcNow - DateTimeEpoch).TotalSeconds)
    End Function
    ''' <summary>
    ''' Standard HOTP: HMAC-SHA1 of the counter as an 8-byte big-endian number, dynamic truncation
    ''' at the offset given by the last byte's low nibble, then the low 6 decimal digits left-padded
    ''' with zeros (1234 becomes "001234"). A negative counter makes CULng throw.
    ''' </summary>
    Public Function GetPasscode(ByRef seed() As Byte, ByVal counter As Integer) As String
        Dim tosign() As Byte = BitConverter.GetBytes(CULng(counter))
        If BitConverter.IsLittleEndian Then
            Log("COMMON::        GetPasscode: LE")
            Array.Reverse(tosign)
        Else
            Log("COMMON::        GetPasscode: BE")
        End If
        Log("COMMON::        GetPasscode: tosign:" & BitConverter.ToString(tosign))
        Dim hmac As New System.Security.Cryptography.HMACSHA1(seed)
        Dim hmac_result() As Byte = hmac.ComputeHash(tosign)
        hmac.Dispose()
        Dim hmac_offset As Integer = (hmac_result(hmac_result.Length - 1) And &HF)
        Dim p_int As Int32 = ((hmac_result(hmac_offset) And &H7F) << 24 Or (hmac_result(hmac_offset + 1) And &HFF) << 16 Or (hmac_result(hmac_offset + 2) And &HFF) << 8 Or (hmac_result(hmac_offset + 3) And &HFF)) And &H7FFFFFFF
        Dim p_str As String = (p_int Mod 1000000).ToString
        If p_str.Length < 6 Then
            Dim pref As String = ""
            For i As Integer = 1 To 6 - p_str.Length
                pref = pref & "0"
            Next i
            p_str = pref & p_str
        End If
        LogSensitive("COMMON::        GetPasscode: returning " + p_str)
        Return p_str
    End Function
    ''' <summary>
    ''' Computes each loaded token's passcode for time t; relies on ReadAllTokens having filled
    ''' token(0) to token(tokens-1). Always returns True.
    ''' </summary>
    Public Function UpdatePasscodes(ByVal t As Integer) As Boolean
        Log("COMMON::UpdatePasscodes")
        Dim i As Integer
        For i = 0 To tokens - 1
            Dim lC As Integer = GetCounter(Me.token(i).period, t)
            Log("COMMON::UpdatePasscodes: [token:" + i.ToString + "]: counter=" + lC.ToString)
            Me.sPasscode(i) = Me.GetPasscode(Me.token(i).seed(), lC)
        Next
        Return True
    End Function
    ''' <summary>
    ''' Time step number, e.g. t=95 and period 30 give 3; a zero period makes the quotient infinite
    ''' or NaN and CInt throws.
    ''' </summary>
    Public Function GetCounter(ByVal period As Integer, ByVal t As Integer) As Integer
        Return CInt(Math.Floor(t / period))
    End Function
    ''' <summary>
    ''' Builds "U=..&amp;P=..&amp;p=..&amp;p2=.." with user name and PIN escaped, XORs each
    ''' character code with a one-byte value derived from the first six characters of passcode2, and
    ''' returns that byte followed by the masked bytes as uppercase hex without separators. Each
    ''' character contributes only its low 8 bits.
    ''' </summary>
    Public Function GenerateOneswipeQrcodeContents(ByVal username As String, ByVal pin As String, ByVal passcode as String, ByVal passcode2 as String) As String
        Dim spacer As Integer = 1
        username = URI.EscapeDataString(username)
        pin = URI.EscapeDataString(pin)
        Dim ostr As String = "U=" + username + "&P=" + pin + "&p=" + passcode + "&p2=" + passcode2

        ' Needs at least 6 characters in passcode2. E.g. "123456" gives 18732, and masking with
        ' 255 leaves 44 (0x2C); "000000" leaves 1.
        For i As Integer = 0 To 6 - 1
            spacer += ( Convert.ToInt32(passcode2.Chars(i) ) - 48 )
            spacer *= ( Convert.ToInt32(passcode2.Chars(i) ) - 47 )
        Next i

        spacer = spacer And 255
        
        If spacer < 0 Then
            spacer *= -1
        End If

        Dim l As Integer = ostr.Length

        Dim bytes(0 To l) As Byte
        bytes(0) = CByte(spacer)

        For i As Integer = 0 To l - 1
            Dim c As Integer = Convert.ToInt32(ostr.Chars(i)) Xor spacer
            bytes(i + 1) = CByte(c And 255)
        Next i

        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function
    ''' <summary>
    ''' False as soon as any loaded token has period exactly 30; other periods count as 60, and with
    ''' no tokens loaded the answer is True.
    ''' </summary>
    Public Function bAllTokensArePeriod60() As Boolean
        Dim answer As Boolean = True
        For i As Integer = 0 To tokens - 1
            If token(i).period = 30 Then
                answer = False
                Exit For
            End If
        Next
        Return answer
    End Function
    ''' <summary>
    ''' Seconds into the current 30-second half of the token's period, 0 to 29 for 30 and 60 second
    ''' tokens, matching the 30 entries the constructor sets in each colour table. A 60-second token
    ''' gives 0 in its first 30 seconds and remainder-30 after, in either mode; a 30-second token
    ''' gives its remainder without bCountdown60 and 0 with it. E.g. time 100, period 60: remainder
    ''' 40, result 10.
    ''' </summary>
    Public Function GetPasscodeColor(ByVal tokenindex As Integer, ByVal bCountdown60 As Boolean, ByVal time As Integer) As Integer
        Dim newt As Integer = 0
        Log("COMMON::GetPasscodeColor: begin: index=" + tokenindex.ToString + " bCountdown60:" + bCountdown60.ToString + " time:" + time.ToString)
        Dim remainder As Integer = time Mod token(tokenindex).period
        If bCountdown60 Then
            If token(tokenindex).period = 60 Then
                If remainder < 30 Then
                    Log("COMMON::GetPasscodeColor: branch: 60 second countdown, 60 second token, remainder<30")
                Else
                    Log("COMMON::GetPasscodeColor: branch: 60 second countdown, 60 second token, remainder>=30")
                    newt = remainder - 30
                End If
            Else
                Log("COMMON::GetPasscodeColor: branch 60 second countdown, 30 second token (unexpected!)")
            End If
        Else
            If token(tokenindex).period = 60 Then
                If remainder < 30 Then
                    Log("COMMON::GetPasscodeColor: branch 30 second countdown, 60 second token, remainder<30")
                    newt = 0
                Else
                    Log("COMMON::GetPasscodeColor: branch 30 second countdown, 30 second token, remainder>=30")
                    newt = remainder - 30
                End If
            Else
                Log("COMMON::GetPasscodeColor: branch 30 second countdown, 30 second token")
                newt = remainder
            End If
        End If
        Log("COMMON::GetPasscodeColor: end:" + newt.ToString)
        Return newt
    End Function

    ''' <summary>
    ''' Maps letters of either case to 0-25, "0" to 14, "1" to 8 and "2"-"7" to 26-31; "8", "9" and
    ''' any other character set base32err and return 0.
    ''' </summary>
    Public Shared Function Base32DecodeMap(ByVal encoded As Char) As Byte
        Dim value As Integer = AscW(encoded)
        If encoded >= "A"c AndAlso encoded <= "Z"c Then
            Return CByte(value - 65)
        ElseIf encoded >= "a"c AndAlso encoded <= "z"c Then
            Return CByte(value - 97)
        ElseIf Char.IsDigit(encoded) Then
            Select Case encoded
                Case "0"c
                    Return 14
                Case "1"c
                    Return 8
                Case "2"c To "7"c
                    Return CByte(26 + (value - 50))
            End Select
        End If
        base32err = base32err Or 1
        Return 0
    End Function

    ''' <summary>
    ''' Decodes unpadded Base32 in groups of 8 characters to 5 bytes, so 16 characters give 10
    ''' bytes; a length not divisible by 8 or any unmapped character yields Nothing.
    ''' </summary>
    Public Shared Function Base32Decode(ByVal encoded As String) As Byte()
        Dim length As Integer = encoded.Length
        If encoded.Length Mod 8 <> 0 Then
            Log("COMMON::Base32Decode: Length not divisible of 8. returning NULL")
            Return Nothing
        End If
        Dim i As Integer
        Dim o As Integer
        Dim decoded(CInt(length / 8) * 5 - 1) As Byte
        base32err = 0
        i = 0
        o = 0
        While i < length
            ' Shifting a Byte keeps the result 8-bit in VB, so bits pushed past bit 7 fall off and
            ' only the wanted low bits of each 5-bit value remain.
            decoded(o + 0) = (Base32DecodeMap(encoded.Chars(i + 0)) << 3) Or (Base32DecodeMap(encoded.Chars(i + 1)) >> 2)
            decoded(o + 1) = (Base32DecodeMap(encoded.Chars(i + 1)) << 6) Or (Base32DecodeMap(encoded.Chars(i + 2)) << 1) Or (Base32DecodeMap(encoded.Chars(i + 3)) >> 4)
            decoded(o + 2) = (Base32DecodeMap(encoded.Chars(i + 3)) << 4) Or (Base32DecodeMap(encoded.Chars(i + 4)) >> 1)
            decoded(o + 3) = (Base32DecodeMap(encoded.Chars(i + 4)) << 7) Or (Base32DecodeMap(encoded.Chars(i + 5)) << 2) Or (Base32DecodeMap(encoded.Chars(i + 6)) >> 3)
            decoded(o + 4) = (Base32DecodeMap(encoded.Chars(i + 6)) << 5) Or Base32DecodeMap(encoded.Chars(i + 7))
            If base32err > 0 Then
                Return Nothing
            End If
            i += 8
            o += 5
        End While
        Return decoded
    End Function

    ''' <summary>
    ''' Inverse of the decode map for 0-31: "A"-"Z" then "2"-"7"; larger values set base32err and
    ''' give character 0.
    ''' </summary>
    Public Shared Function Base32EncodeMap(ByVal decoded As UInt32) As Char
        If decoded >= 0 And decoded <= 25 Then
            Return ChrW(65 + decoded)
        ElseIf decoded >= 26 And decoded <= 31 Then
            Return ChrW(50 + (decoded - 26))
        Else
            base32err = base32err Or 1
            Return ChrW(0)
        End If
    End Function

    ''' <summary>
    ''' Zero-pads the input to a multiple of 5 bytes and emits 8 characters per 5 bytes with no "="
    ''' padding, e.g. 5 bytes give 8 characters and 13 bytes give 24.
    ''' </summary>
    Public Shared Function Base32Encode(ByVal decoded() As Byte) As String
        Dim length As Integer
        Dim blocks As Integer
        Dim i As Integer
        Dim encoded As String = ""
        length = decoded.Length
        blocks = length \ 5
        If length Mod 5 > 0 Then
            blocks += 1
        End If
        Dim padded(blocks * 5 - 1) As Byte
        Dim j As Integer
        For j = 0 To length - 1
            padded(j) = decoded(j)
        Next
        For j = j To padded.Length - 1
            padded(j) = 0
        Next
        length = padded.Length
        i = 0
        While i < length
            encoded &= Base32EncodeMap(padded(i + 0) >> 3)
            encoded &= Base32EncodeMap((padded(i + 0) And 7) << 2 Or padded(i + 1) >> 6)
            encoded &= Base32EncodeMap(padded(i + 1) >> 1 And 31)
            encoded &= Base32EncodeMap((padded(i + 1) And 1) << 4 Or padded(i + 2) >> 4)
            encoded &= Base32EncodeMap((padded(i + 2) And 15) << 1 Or padded(i + 3) >> 7)
            encoded &= Base32EncodeMap(padded(i + 3) >> 2 And 31)
            encoded &= Base32EncodeMap((padded(i + 3) And 3) << 3 Or padded(i + 4) >> 5)
            encoded &= Base32EncodeMap(padded(i + 4) And 31)
            i += 5
        End While
        Return encoded
    End Function

    ''' <summary>
    ''' Folds characters into a 32-bit value: digits give 0-9, letters 10-35 by case, others 0; each
    ''' value is shifted into byte n Mod 4 and ORed in at positions divisible by 7, XORed elsewhere.
    ''' E.g. "1A" gives 1, then 1 Xor 2560 = 2561.
    ''' </summary>
    Public Shared Function BigHexStringToUInt32(ByVal s As String) As UInt32
        Dim result As UInt32
        Dim n As Integer = 0
        For Each ch As Char In s
            Dim value As Integer = AscW(ch)
            If Char.IsDigit(ch) Then
                value -= 48
            ElseIf Char.IsUpper(ch) Then
                value -= 55
            ElseIf Char.IsLower(ch) Then
                value -= 87
            Else
                value = 0
            End If
            If n Mod 7 <> 0 Then
                result = result Xor (value << 8 * (n Mod 4))
            Else
                result = result Or (value << 8 * (n Mod 4))
            End If
            n += 1
        Next
        Return result
    End Function

    ''' <summary>
    ''' Scales 0.0-1.0 to 0-255; CByte rounds to nearest with ties to even (0.3 gives 76.5, stored
    ''' as 76) and throws for results outside 0-255.
    ''' </summary>
    Public Shared Function ColorDoubleToByte(ByVal d As Double) As Byte
        d *= 255.0
        Return CByte(d)
    End Function

    ''' <summary>
    ''' One token: description, Base32 seed text with its decoded bytes, and period in seconds (30
    ''' unless set).
    ''' </summary>
    Public Class SoftTokenInfo
        ''' <summary>
        ''' May hold "original|current"; OriginalDesc and CurrentDesc split it at the first "|".
        ''' </summary>
        Public desc As String = ""
        Private _seed32 As String = ""
        Private _seed() As Byte = Nothing
        Public [type] As TokenType
        Public digits As Integer = 6
        Public counter As Integer = 0
        Public period As Integer = 30

        ''' <summary>
        ''' Text before the first "|", or the whole description when there is none.
        ''' </summary>
        Public Function OriginalDesc() As String
            If desc.Contains("|") Then
                Return desc.Substring(0, desc.IndexOf("|"))
            Else
                Return desc
            End If
        End Function

        ''' <summary>
        ''' Text after the first "|", or the whole description when there is none.
        ''' </summary>
        Public Function CurrentDesc() As String
            If desc.Contains("|") Then
                Return desc.Substring(desc.IndexOf("|") + 1)
            Else
                Return desc
            End If
        End Function

        ''' <summary>
        ''' Strips "|" from the new text, turns "+" and encoded plus or space into spaces, then
        ''' URL-unescapes. The first non-empty description is kept as the original and later calls
        ''' replace only the part after it: "alice", then "Work%20Phone", then "X" give "alice",
        ''' "alice|Work Phone", "alice|X".
        ''' </summary>
        Public Sub UpdateDesc(ByVal newdesc As String)
            If newdesc.Contains("|") Then
                newdesc = newdesc.Replace("|", "")
            End If
            newdesc = newdesc.Replace("%2b", " ")
            newdesc = newdesc.Replace("%2B", " ")
            newdesc = newdesc.Replace("%20", " ")
            newdesc = newdesc.Replace("+", " ")
            newdesc = System.Uri.UnescapeDataString(newdesc)
            If OriginalDesc().Length > 0 Then
                desc = OriginalDesc() & "|" & newdesc
            Else
                desc = newdesc
            End If
            SoftTokenCommon.Log("SoftTokenInfo: UpdateDesc:" & desc)
        End Sub

        ''' <summary>
        ''' Stores the text even when it does not decode; _seed is then Nothing, so seed() returns
        ''' Nothing for such a token.
        ''' </summary>
        Public Sub UpdateSeed(ByVal seed32 As String)
            SoftTokenCommon.LogSensitive("SoftTokenInfo: UpdateSeed:" & seed32.Length.ToString())
            _seed32 = seed32
            _seed = SoftTokenCommon.Base32Decode(Me.seed32())
            If _seed Is Nothing Then
                SoftTokenCommon.Log("SoftTokenInfo: UpdateSeed: failed to base32decode")
                Return
            End If
            SoftTokenCommon.Log("SoftTokenInfo: UpdateSeed: ok")
        End Sub

        Public Function seed32() As String
            Return _seed32
        End Function

        Public Function seed() As Byte()
            Return _seed
        End Function

        Public Enum TokenType As Integer
            Hotp = 0
            Totp = 1
        End Enum
    End Class
End Class
