''' <summary>One test for each job of the library, through a KeyCodeBox on a shown form.</summary>
Public Class JobTests

    <Fact>
    Public Sub RecordsKeysThroughTheHook()
        Using oHost As New Host
            With oHost
                .Down(Host.VK_SHIFT, Host.SC_SHIFT)
                .Press(Host.VK_A, Host.SC_A)
                .Up(Host.VK_SHIFT, Host.SC_SHIFT)
                Assert.Equal("41 FF", .Hex())
                .Press(Host.VK_A, Host.SC_A)
                .Press(Host.VK_INSERT, Host.SC_INSERT, True)
                Assert.Equal("41 61 F7 52 FF", .Hex())
                Assert.StartsWith("Aa{Insert", .View.Text)
                Assert.True(.Changes > 0)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub EditsWhatWasRecorded()
        Using oHost As New Host
            With oHost
                .Press(Host.VK_A, Host.SC_A)
                .Press(Host.VK_B, Host.SC_B)
                .Click("cmdBackSpace")
                Assert.Equal("61 FF", .Values())
                .Click("cmdClear")
                Assert.Equal("FF", .Values())
                .Press(Host.VK_A, Host.SC_A)
                Assert.Equal("61 FF", .Hex())
                GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
                    .Invoke(.View, New Object() {EventArgs.Empty})
                Assert.Equal("FF", .Values())
                Assert.Equal("", .View.Text.Trim())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheValueInEachCodeSet()
        Using oHost As New Host
            With oHost
                .Press(Host.VK_INSERT, Host.SC_INSERT, True)
                .Press(Host.VK_A, Host.SC_A)
                .Pump()
                Assert.Equal("F7 52 61 FF", .Values())
                Assert.Equal(.Box.GetValues, CType(.Box.Value, Byte()))
                Assert.Equal("F7 52 61 FF", .Box.ToHexString())
                Assert.Equal(3, .Box.Length)
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeHID
                Assert.Equal("F3 49 61 FF", .Values())
                .Box.KeyCodeType = KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet2
                Assert.Equal("F7 70 61 FF", .Values())
                .Box.IsFixValueLength = True
                .Box.MaxLength = 5
                Assert.Equal("F7 70 61 FF FF", .Values())
                Assert.Equal("F7-70-61-FF-FF", .Box.ToHexString("-"))
                .Box.MaxLength = 2
                Assert.Equal("F7 70", .Values())
                .Box.ValueType = KeyCodeBox.ValueTypeConstants.ValueTypeText
                Assert.IsType(Of String)(.Box.Value)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub LoadsAValue()
        Using oHost As New Host
            With oHost
                .Box.SetValues(New Byte() {&HF5, &H52, &H61, &HF6, &H52, &HFF, &H62})
                Assert.Equal("F5 52 61 F6 52 FF", .Values())
                .Pump()
                Assert.Contains("Insert", .View.Text)
                .Box.Value = "ab"
                Assert.Equal("61 62 FF", .Values())
                .Box.Value = CByte(&H41)
                Assert.Equal("41 FF", .Values())
                .Box.Value = New Byte() {&H42}
                Assert.Equal("42 FF", .Values())
                .Box.Value = CShort(&H4241)
                Assert.Equal("41 42 FF", .Values())
                .Box.Value = &H41
                Assert.Equal("41 00 00 00 FF", .Values())
                .Box.Value = CLng(&H41)
                Assert.Equal("41 00 00 00 00 00 00 00 FF", .Values())
                .Pump()
                Assert.StartsWith("A<NUL>", .View.Text)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub TurnsAValueIntoTaggedTextAndBack()
        Using oHost As New Host
            With oHost
                .Box.TextWithKeyCode = "{+Shift}a{-Shift}<TAB>"
                Assert.Equal("F1 2A 61 F2 2A 09 FF", .Values())
                Assert.Equal("{+Shift}a{-Shift}<TAB>", .Box.TextWithKeyCode)
                Dim bBytes() As Byte = KeyCodeBox.TextWithKeyCodeToBytes(KeyCodeBox.KeyCodeTypeConstants.KeyCodeHID, "x{Insert}<TAB>")
                Assert.Equal(New Byte() {&H78, &HF3, &H49, &HF0, &H9, &HFF}, bBytes.Take(6).ToArray())
                Assert.Equal("x{Insert}<TAB>", KeyCodeBox.TextWithKeyCodeToString(KeyCodeBox.KeyCodeTypeConstants.KeyCodeHID, bBytes))
                ' Text, not tags: an opener right after an opener, and a tag left open at the end.
                Assert.Equal("<<x{ab", Text.Encoding.ASCII.GetString(KeyCodeBox.TextWithKeyCodeToBytes(KeyCodeBox.KeyCodeTypeConstants.KeyCodeSet1, "<<x{ab"), 0, 6))
            End With
        End Using
    End Sub

    <Fact>
    Public Sub DisablesAndLocks()
        Using oHost As New Host(bIsLocked:=True)
            With oHost
                .Box.Enabled = False
                Assert.False(.View.Enabled OrElse .Child("cmdBackSpace").Enabled OrElse .Child("cmdClear").Enabled)
                .Box.Enabled = True
                Assert.True(.View.Enabled AndAlso .Child("cmdBackSpace").Enabled AndAlso .Child("cmdClear").Enabled)
                .View.Focus()
                .Pump()
                .Press(Host.VK_A, Host.SC_A)
                Assert.Equal("FF", .Hex())
                Assert.True(.View.ReadOnly)
                .Box.IsLocked = False
                Assert.False(.View.ReadOnly)
                .Press(Host.VK_A, Host.SC_A)
                Assert.Equal("61 FF", .Hex())
            End With
        End Using
    End Sub

    <Fact>
    Public Sub LooksAsSet()
        Using oHost As New Host
            With oHost
                .Box.MultiLine = True
                .Box.ScrollBars = RichTextBoxScrollBars.Both
                .Box.WordWrap = False
                .Box.Font = New Font(FontFamily.GenericMonospace, 9)
                .Box.BackSpaceToolTipText = "Back"
                .Box.DeleteAllToolTipText = "All"
                Assert.True(.View.Multiline)
                Assert.Equal(RichTextBoxScrollBars.Both, .View.ScrollBars)
                Assert.False(.View.WordWrap)
                Assert.Equal(9, .View.Font.Size)
                Assert.Equal("Back", .Box.BackSpaceToolTipText)
                Assert.Equal("All", .Box.DeleteAllToolTipText)
                .Press(Host.VK_A, Host.SC_A)
                Assert.Equal("61 FF", .Hex())
            End With
        End Using
    End Sub

End Class
