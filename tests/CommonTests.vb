''' <summary>
''' Checks SoftTokenCommon's Base32 coding, the device-keyed sealing of stored tokens, seed
''' expansion, adding tokens and reading otpauth URLs. NewCommon writes the Fingerprint setting and
''' rereads Ini before each new SoftTokenCommon, so a test switches devices by passing another
''' fingerprint. Stored tokens persist in the current user's registry between tests, so the tests
''' that count them delete their slots first.
''' </summary>
Public Class CommonTests
    ''' <summary>
    ''' Base32 of the ASCII bytes 1234567890, as the first test asserts.
    ''' </summary>
    Const KEY As String = ProgramTests.KEY

    Shared Function NewCommon(Optional fingerprint As String = "user") As SoftTokenCommon
        WriteSettings("Fingerprint=" & fingerprint)
        Ini.Read()
        Return New SoftTokenCommon(New SoftTokenCommonInterfaceWindows())
    End Function

    Shared Function Info(desc As String, seed As String) As SoftTokenCommon.SoftTokenInfo
        Dim t As New SoftTokenCommon.SoftTokenInfo()
        t.UpdateDesc(desc)
        t.UpdateSeed(seed)
        Return t
    End Function

    <Fact>
    Sub Base32EncodesAndDecodesAndRejectsBadInput()
        ' Decoding accepts lower case; a character outside the alphabet or a 9-character string
        ' gives Nothing.
        Assert.Equal(KEY, SoftTokenCommon.Base32Encode(Text.Encoding.ASCII.GetBytes("1234567890")))
        Assert.Equal("1234567890", Text.Encoding.ASCII.GetString(SoftTokenCommon.Base32Decode(KEY.ToLower())))
        Assert.Null(SoftTokenCommon.Base32Decode("GEZDGNBVGY3TQOJ!"))
        Assert.Null(SoftTokenCommon.Base32Decode("GEZDGNBVG"))
    End Sub

    <Fact>
    Sub TokensAreSealedWithTheDeviceKey()
        Dim common As SoftTokenCommon = NewCommon()
        common.DeleteToken(0)
        Dim t As SoftTokenCommon.SoftTokenInfo = Info("alice", KEY)
        t.period = 60
        Assert.True(common.WriteTokenSecure(-1, t))
        Dim product As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\LorviLin\SoftToken")
        ' The first 24 bytes of Seed0, read as text, must not contain the Base32 key.
        Assert.DoesNotContain(KEY, SoftTokenCommon.ba_to_str(CType(product.GetValue("Seed0"), Byte()), 0, 24))
        product.Close()

        Dim back As SoftTokenCommon.SoftTokenInfo = Nothing
        Assert.True(common.ReadTokenSecure(0, back))
        Assert.Equal(("alice", KEY, 60).ToString(), (back.desc, back.seed32(), back.period).ToString())

        ' Another fingerprint, or one with a non-ASCII letter, cannot open the token sealed under
        ' user.
        Assert.False(NewCommon("otherdevice").ReadTokenSecure(0, back))
        Assert.False(NewCommon("Renée").ReadTokenSecure(0, back))
    End Sub

    <Fact>
    Sub ExpandSeedKeepsTheRootAndDependsOnTheDevice()
        Dim suffix As UInt64 = 0
        Dim expanded As String = NewCommon().ExpandSeed("GEZDGNBVGY3TQ", suffix)
        ' The 13-character root grows to 16 and keeps its first 11; the returned suffix fits in 20
        ' bits and, passed back, reproduces the same expansion.
        Assert.Equal(16, expanded.Length)
        Assert.StartsWith("GEZDGNBVGY3", expanded)
        Assert.InRange(suffix, 0UL, &HFFFFFUL)
        Assert.Equal(expanded, NewCommon().ExpandSeed("GEZDGNBVGY3TQ", suffix))
        Assert.NotEqual(expanded, NewCommon("otherdevice").ExpandSeed("GEZDGNBVGY3TQ", suffix))
        Assert.Null(NewCommon().ExpandSeed("GEZDGNBVGY3T!", suffix))
    End Sub

    <Theory>
    <InlineData("GEZDGNBVGY3TQOJ!", "ERR: Invalid character in seed")>
    <InlineData("GEZDGNBVGY3T!", "ERR: Invalid character in seed")>
    <InlineData("GEZDGNBVGY3TQO", "ERR: Invalid seed length")>
    Sub NewTokenRejectsBadKeys(seed As String, expected As String)
        Dim common As SoftTokenCommon = NewCommon()
        common.DeleteToken(0)
        ' 14 characters fail on length, and a bad character fails in both a 16- and a 13-character
        ' key; nothing is stored either way.
        Assert.Equal(expected, common.NewToken(Info("alice", seed), ""))
        common.ReadAllTokens()
        Assert.Equal(0, common.tokens)
    End Sub

    <Fact>
    Sub NewTokenDummyRunStoresNothingAndARealRunReplacesTheSameDescription()
        Dim common As SoftTokenCommon = NewCommon()
        For i As Integer = 0 To 2
            common.DeleteToken(i)
        Next
        Dim response As String = ""
        Assert.Equal("OK1", common.NewToken(Info("alice", KEY), response, True))
        common.ReadAllTokens()
        Assert.Equal(0, common.tokens)

        Assert.Equal("OK1", common.NewToken(Info("alice", KEY), response))
        Assert.Equal("OK1", common.NewToken(Info("bob", KEY), response))
        ' The same description replaces alice in slot 0 instead of adding a third token; the
        ' 13-character root gives OK2, an 8-character response and a stored seed unlike KEY.
        Assert.Equal("OK2", common.NewToken(Info("alice", "GEZDGNBVGY3TQ"), response))
        Assert.Matches("^[A-Z2-7]{8}$", response)
        common.ReadAllTokens()
        Assert.Equal(2, common.tokens)
        Assert.Equal("alice", common.token(0).desc)
        Assert.NotEqual(KEY, common.token(0).seed32())
        Assert.Equal("bob", common.token(1).desc)
    End Sub

    <Theory>
    <InlineData("http://totp/alice?secret=GEZDGNBVGY3TQOJQ", "Invalid scheme")>
    <InlineData("otpauth://hotp/alice?secret=GEZDGNBVGY3TQOJQ", "Invalid token type")>
    <InlineData("otpauth://totp/alice?secret=GEZDGNBVGY3TQOJQ&period=45", "Error: Invalid period:45")>
    <InlineData("otpauth://totp/alice?secret", "Exception: ")>
    Sub ParseAuthURL2RejectsBadURLs(url As String, expected As String)
        Dim t As SoftTokenCommon.SoftTokenInfo = Nothing
        ' Rejected: a non-otpauth scheme, hotp, period 45, and a secret with no value, which
        ' surfaces as an exception message.
        Assert.StartsWith(expected, NewCommon().ParseAuthURL2(url, t))
    End Sub

    <Fact>
    Sub ParseAuthURL2ReadsKeyPeriodAndDisplayName()
        Dim t As SoftTokenCommon.SoftTokenInfo = Nothing
        ' The display value is joined to the label with a bar, and its + is read as a space.
        Assert.Equal("OK", NewCommon().ParseAuthURL2("otpauth://totp/alice?secret=GEZDGNBVGY3TQOJQ&period=60&display=Home+Bank", t))
        Assert.Equal(("alice|Home Bank", KEY, 60).ToString(), (t.desc, t.seed32(), t.period).ToString())
    End Sub
End Class
