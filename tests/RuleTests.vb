''' <summary>The rules the jobs rest on, related cases grouped, each on its own path.</summary>
Public Class RuleTests

    ''' <summary>
    ''' Y reuses A's virtual-key and scan codes, so the steps below can name a second held key
    ''' without defining new codes.
    ''' </summary>
    Private Const VK_Y As Byte = Host.VK_A, SC_Y As Byte = Host.SC_A
    Private Const VK_CAPITAL As Byte = &H14, SC_CAPITAL As Byte = &H3A
    Private Const VK_X As Byte = &H58, SC_X As Byte = &H2D

    <Fact>
    Public Sub FoldsModifiersOnlyAroundWhatTheyExplainAndBackSpaceRestores()
        Using oHost As New Host
            With oHost
                ' A scan-code press inside the block keeps Shift explicit and stores A by scan code.
                .Down(Host.VK_SHIFT, Host.SC_SHIFT)
                .Press(Host.VK_A, Host.SC_A)
                ' The third argument sets this press apart from the plain press of A above it; the
                ' expected stream shows the two stored differently.
                .Press(Host.VK_INSERT, Host.SC_INSERT, True)
                .Up(Host.VK_SHIFT, Host.SC_SHIFT)
                Assert.Equal("F1 2A F3 1E F7 52 F2 2A FF", .Hex())
                ' BackSpace takes Insert, gives A its character back and folds Shift again.
                .Click("cmdBackSpace")
                ' After BackSpace the check goes through Values, which reads the stored list with
                ' its terminator, rather than through Hex.
                Assert.Equal("41 FF", .Values())
                ' Keys held across the fold stay: only a down and up of one key pair off.
                .Click("cmdClear")
                .Down(VK_Y, SC_Y)
                .Down(Host.VK_B, Host.SC_B)
                .Down(Host.VK_SHIFT, Host.SC_SHIFT)
                ' Y is released while B is still held, so only Y's down and up form a pair that
                ' can fold.
                .Up(VK_Y, SC_Y)
                .Up(Host.VK_SHIFT, Host.SC_SHIFT)
                Assert.Equal("F1 1E F1 30 F2 1E FF", .Hex())
                ' B is released after the check, so its up is not part of the asserted stream.
                .Up(Host.VK_B, Host.SC_B)
                ' After B's pair folds, X's down is compared with the entry beside it, not a stale one.
                .Click("cmdClear")
                .Down(VK_X, SC_X)
                .Down(Host.VK_B, Host.SC_B)
                .Down(Host.VK_SHIFT, Host.SC_SHIFT)
                .Up(Host.VK_B, Host.SC_B)
                ' A is pressed after B's pair has gone, so the next comparison for X's up has to
                ' use the entry now beside it.
                .Press(Host.VK_A, Host.SC_A)
                .Up(VK_X, SC_X)
                .Up(Host.VK_SHIFT, Host.SC_SHIFT)
                Assert.Equal("F1 2D 41 F2 2D FF", .Hex())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub DropsAnAutoRepeatedDown()
        Using oHost As New Host
            With oHost
                .Down(Host.VK_A, Host.SC_A)
                ' A second down of the same key with no up between counts as auto-repeat and must
                ' add no entry.
                .Down(Host.VK_A, Host.SC_A)
                .Up(Host.VK_A, Host.SC_A)
                Assert.Equal("61 FF", .Hex())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub CapsLockToggleIsKeptByTheHook()
        Using oHost As New Host
            With oHost
                .Press(VK_CAPITAL, SC_CAPITAL)
                .Press(Host.VK_A, Host.SC_A)
                .Press(VK_CAPITAL, SC_CAPITAL)
                ' With the toggle back off, A is stored in the same single-byte form as in the
                ' auto-repeat test.
                .Press(Host.VK_A, Host.SC_A)
                Assert.Equal("F3 3A F3 1E F3 3A 61 FF", .Hex())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub RefusesADownOnceMaxLengthIsReached()
        Using oHost As New Host
            With oHost
                .Box.MaxLength = 2
                .Press(Host.VK_A, Host.SC_A)
                .Press(Host.VK_B, Host.SC_B)
                ' Pump is called before and after C's down, so the length check sees that down
                ' fully handled; the length stays at 2 and C's up later adds nothing.
                .Pump()
                .Down(Host.VK_C, Host.SC_C)
                .Pump()
                Assert.Equal(2, .Box.Length)
                .Up(Host.VK_C, Host.SC_C)
                Assert.Equal("61 62", .Hex())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub BackSpaceCollapsesTheDownAndUpAroundARemovedEntry()
        Using oHost As New Host
            With oHost
                ' The list holds an entry between a down and an up of the same scan code;
                ' BackSpace removes it and the two marks merge into one press.
                .Box.SetValues(New Byte() {&HF5, &H52, &H61, &HF6, &H52, &HFF})
                .Click("cmdBackSpace")
                Assert.Equal("F7 52 FF", .Values())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub GetValuesOfAnEmptyOrLongListAtMaxLength()
        Using oHost As New Host
            With oHost
                ' An empty list still yields its terminator.
                Assert.Equal("FF", .Values())
                .Box.IsFixValueLength = True
                .Box.MaxLength = 3
                ' With a fixed value length, the result is padded with terminators up to
                ' MaxLength, three here.
                Assert.Equal("FF FF FF", .Values())
                .Box.IsFixValueLength = False
                .Box.SetValues(New Byte() {&HF7, &H52, &H61, &H62, &HFF})
                ' MaxLength is still 3, so the five-byte list is cut to its first three bytes and
                ' no terminator is returned.
                Assert.Equal("F7 52 61", .Values())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub SetValuesReadsEscapedCharactersAndExceptionMarks()
        Using oHost As New Host
            With oHost
                .Box.SetValues(New Byte() {&HF0, &HF5, &HF4, &H41, &HF4, &HC0, &HFF, &H61})
                ' The byte after the terminator is dropped, while the six bytes before it are kept
                ' as they are.
                Assert.Equal("F0 F5 F4 41 F4 C0 FF", .Values())
                Assert.Equal(6, .Box.Length)
                Assert.EndsWith("{+Print Screen}{Pause}", .Box.TextWithKeyCode)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub ReadsHIDAndSet2Values()
        Using oHost As New Host
            With oHost
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeHID
                ' Values written under one code type are converted when the type changes, so
                ' reading them back under Set1 gives Set1 codes.
                .Box.SetValues(New Byte() {&HF1, &H49, &HF3, &H4, &HFF})
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet1
                Assert.Equal("F5 52 F3 1E FF", .Values())
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet2
                .Box.SetValues(New Byte() {&HF6, &H70, &HF3, &H1C, &HFF})
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet1
                Assert.Equal("F6 52 F3 1E FF", .Values())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub TaggedTextKeepsUnknownNamesAndReadsPlusAndMinusAsPresses()
        Dim lSet1 As KeyCodeBox.KeyCodeTypeConstants = KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet1
        ' Unknown tag names stay as literal ASCII; the ten bytes read are exactly the length of
        ' the input.
        Assert.Equal("{Foo}<Bar>", Text.Encoding.ASCII.GetString(KeyCodeBox.TextWithKeyCodeToBytes(lSet1, "{Foo}<Bar>"), 0, 10))
        Assert.Equal(New Byte() {&HF3, &HC, &HFF}, KeyCodeBox.TextWithKeyCodeToBytes(lSet1, "{-}").Take(3).ToArray())
        ' Masking with &HFB clears one bit, so &HF3 and &HF7 both compare equal to &HF3, and
        ' either first byte passes.
        Assert.Equal(&HF3, KeyCodeBox.TextWithKeyCodeToBytes(lSet1, "{+}")(0) And &HFB)
        ' Both a null and an empty input give Nothing instead of an empty array.
        Assert.Null(KeyCodeBox.TextWithKeyCodeToBytes(lSet1, Nothing))
        Assert.Null(KeyCodeBox.TextWithKeyCodeToBytes(lSet1, ""))
    End Sub

End Class
