Imports System.Text
Imports CYTEREN.NF.Windows.Controls.modKeyCodes
Imports CYTEREN.NF.Windows.Controls.KeyCodeBox

<System.Drawing.ToolboxBitmap(GetType(KeyCodeBox), "KeyCodeBox.ToolboxBitmap")> _
Public Class KeyCodeBox

    Private Declare Function GetFocus Lib "user32" () As Integer

    Private Declare Function IsWindow Lib "user32" (ByVal hWnd As Integer) As Boolean

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
        UserControl_Initialize()
    End Sub

#Region "Constant Variables"

    ''' <summary>
    ''' Entry cap; AppendKey ignores events once it is reached.
    ''' </summary>
    Private Const MAX_KEY_BUFFER_SIZE As Integer = 1024

    ''' <summary>
    ''' Same values as CODE_STATUS_DOWN, UP and PRESS; both sets are compared with lStatus.
    ''' </summary>
    Private Const KEY_STATUS_DOWN As Integer = 1
    Private Const KEY_STATUS_UP As Integer = 2
    Private Const KEY_STATUS_PRESS As Integer = 3

    ''' <summary>
    ''' Bytes at or above &amp;HF0 are marks in the value stream. Their low two bits give the status
    ''' and &amp;H4 marks an extended key. &amp;HF4, status 0 with the extended bit, is reserved for
    ''' Print Screen and Pause.
    ''' </summary>
    Private Const CODE_ESC_MASK As Integer = &HF0
    Private Const CODE_KEY_STATUS_MASK As Integer = &H3
    Private Const CODE_EXTENDED_KEY As Integer = &H4
    Private Const CODE_EXCEPTION_KEY As Integer = &HF4

    Private Const CODE_STATUS_MASK As Integer = &HF
    Private Const CODE_STATUS_ASCII As Integer = &H0
    Private Const CODE_STATUS_DOWN As Integer = &H1
    Private Const CODE_STATUS_UP As Integer = &H2
    Private Const CODE_STATUS_PRESS As Integer = &H3
    Private Const CODE_STATUS_END_OF_CODE As Integer = &HF

    ''' <summary>
    ''' &amp;HFF ends the stream and also pads it to MaxLength.
    ''' </summary>
    Private Const CODE_END_OF_CODE As Integer = &HFF

    Private Const VK_CAPITAL As Integer = 20
    Private Const VK_NUMLOCK As Integer = 144
    Private Const VK_SCROLL As Integer = 145
    Private Const VK_LSHIFT As Integer = 160
    Private Const VK_RSHIFT As Integer = 161
    Private Const VK_LCONTROL As Integer = 162
    Private Const VK_RCONTROL As Integer = 163
    Private Const VK_LMENU As Integer = 164
    Private Const VK_RMENU As Integer = 165
    Private Const VK_LWIN As Integer = 91
    Private Const VK_RWIN As Integer = 92
    Private Const VK_HANKAKU As Integer = 243
    Private Const VK_PAUSE As Integer = 19
    Private Const VK_SNAPSHOT As Integer = 44

    Private Const EXCEPTION_KEY_PAUSE As Integer = 0
    Private Const EXCEPTION_KEY_SNAPSHOT As Integer = 1

    ''' <summary>
    ''' Set-1 codes of extended keys carry &amp;H100; only the low byte is written, and the flag
    ''' moves into the mark.
    ''' </summary>
    Private Const SCAN_CODE1_EXTENDED_MASK As Integer = &H100
    Private Const SCAN_CODE1_SNAPSHOT As Integer = 311
    Private Const SCAN_CODE1_NUM_LOCK As Integer = 69
    Private Const SCAN_CODE1_PAUSE As Integer = 32837
    Private Const SCAN_CODE1_SYS_NUM_LOCK As Integer = 325
    Private Const SCAN_CODE1_SYS_PAUSE As Integer = 69

#End Region


#Region "Private User Define Type"

    ''' <summary>
    ''' One recorded event. lStatus is CODE_STATUS_DOWN, UP or PRESS, and lASCII is -1 for a key
    ''' stored by scan code. lOriginalASCII keeps the character after CheckShiftKeys sets lASCII to
    ''' -1. bKeyFlag holds the modifier bits the layout needs for the character.
    ''' </summary>
    Private Structure KeyInfoStruct
        Public lStatus As Integer
        Public lVirtualKey As Integer
        Public lScanCode As Integer
        Public lASCII As Integer
        Public lOriginalASCII As Integer
        Public bKeyFlag As Byte
        Public szName As String
    End Structure

#End Region

#Region "Private Variables"

    Private WithEvents m_oKeybdHook As KeybdHook

    ''' <summary>
    ''' Only indices below m_lKeyTableCount are valid; the array keeps spare slots.
    ''' </summary>
    Private m_tKeys() As KeyInfoStruct


    '  Key List
    Private m_lKeyTableCount As Integer

    Private m_lKeyCodeType As KeyCodeTypeConstants

    Private m_lValueType As ValueTypeConstants

    Private m_bIsSkipKeypress As Boolean

    Private m_iKeyCodes As Short()

    Private m_hCurrentKeyLayout As Integer

    Private m_lMaxLength As Integer
    Private m_lValueLength As Integer
    Private m_bIsKeyUpOrLenChanged As Boolean
    Private m_bIsFixValueLength As Boolean

    Private m_hViewWnd As Integer

    Private m_bIsEnabled As Boolean
    Private m_bIsLocked As Boolean
    Private m_bIsGetFocus As Boolean

    Private m_bIsViewSelChanged As Boolean
    Private m_bIsWinNT As Boolean

#End Region


#Region "Private Functions"

    Private Shared Function BytesSize(ByVal bDataBytes() As Byte) As Integer

        Dim lSize As Integer = 0

        If Not (bDataBytes Is Nothing) Then
            lSize = UBound(bDataBytes) + 1
        End If

        BytesSize = lSize

    End Function

    ''' <summary>
    ''' Bytes the string takes in the ANSI code page; Nothing counts as 0.
    ''' </summary>
    Private Shared Function LenX(ByVal szData As String) As Integer

        Dim lLength As Integer = 0

        If Not (szData Is Nothing) Then
            lLength = System.Text.Encoding.Default.GetByteCount(szData)
        End If

        LenX = lLength

    End Function

    ''' <summary>
    ''' Accepts Byte, Byte(), String in the ANSI code page, Short, Integer and Long. Numbers give
    ''' their bytes in machine byte order: on little-endian machines Integer &amp;H41 is 41 00 00
    ''' 00, which SetValues reads as A followed by three NUL characters. Any other type gives
    ''' Nothing, which SetValues turns into an empty list.
    ''' </summary>
    Private Shared Function VarToBytes(ByVal oData As Object) As Byte()

        Dim bBytes() As Byte = Nothing

        If TypeOf oData Is Byte Then

            ' Byte
            ReDim bBytes(0)
            bBytes(0) = CByte(oData)

        ElseIf TypeOf oData Is Byte() Then

            ' Bytes
            bBytes = CType(oData, Byte())

        ElseIf TypeOf oData Is String Then

            ' String
            bBytes = System.Text.Encoding.Default.GetBytes(CType(oData, String))

        ElseIf TypeOf oData Is Short Then

            ' Short
            bBytes = BitConverter.GetBytes(CType(oData, Short))

        ElseIf TypeOf oData Is Integer Then

            ' Integer
            bBytes = BitConverter.GetBytes(CType(oData, Integer))

        ElseIf TypeOf oData Is Long Then

            ' Long
            bBytes = BitConverter.GetBytes(CType(oData, Long))

        End If

        VarToBytes = bBytes

    End Function

#End Region


#Region "Public Properties Of KeyCodeBox"

    Public Event OnValueChanged As OnValueChangedEventHandler

    Public Property KeyCodeType() As KeyCodeTypeConstants
        Get
            KeyCodeType = m_lKeyCodeType
        End Get
        Set(ByVal lKeyCodeType As KeyCodeTypeConstants)

            ' Out-of-range values are clamped to KeyCodeHID or KeyCodeSet2. Entries keep set-1
            ' codes, so a new type only changes the conversion on output and input.
            If lKeyCodeType < KeyCodeTypeConstants.KeyCodeHID Then
                lKeyCodeType = KeyCodeTypeConstants.KeyCodeHID
            ElseIf lKeyCodeType > KeyCodeTypeConstants.KeyCodeSet2 Then
                lKeyCodeType = KeyCodeTypeConstants.KeyCodeSet2
            End If

            m_lKeyCodeType = lKeyCodeType

            ' Switching off before on restarts the 20 ms countdown, so only the last of several
            ' changes triggers the tick.
            With TimerChanged
                .Enabled = False
                .Enabled = True
            End With

        End Set
    End Property

    Public Property IsFixValueLength() As Boolean
        Get
            IsFixValueLength = m_bIsFixValueLength
        End Get
        Set(ByVal bIsFixValueLength As Boolean)
            m_bIsFixValueLength = bIsFixValueLength
            With TimerChanged
                .Enabled = False
                .Enabled = True
            End With
        End Set
    End Property

    Private Sub KeyCodeBox_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
        With Me.Font
            txtView.Font = CType(.Clone, Font)
            txtBuffer.Font = CType(.Clone, Font)
        End With
        ' Changing these properties can recreate the RichTextBox window, and key events compare
        ' GetFocus with m_hViewWnd, so the handle is read again.
        m_hViewWnd = txtView.Handle.ToInt32
    End Sub

    Public Property MaxLength() As Integer
        Get
            MaxLength = m_lMaxLength
        End Get
        Set(ByVal lMaxLength As Integer)

            ' Negative values become 0, which means no limit.
            If lMaxLength < 0 Then
                lMaxLength = 0
            End If

            m_lMaxLength = lMaxLength

            With TimerMaxLengthChange
                .Enabled = False
                .Enabled = True
            End With


        End Set
    End Property

    Public Property MultiLine() As Boolean
        Get
            MultiLine = txtView.Multiline
        End Get
        Set(ByVal bMultiLine As Boolean)
            txtView.Multiline = bMultiLine
            ' The window may have been recreated; m_hViewWnd must follow it.
            m_hViewWnd = txtView.Handle.ToInt32
        End Set
    End Property

    Public Property ScrollBars() As RichTextBoxScrollBars
        Get
            ScrollBars = txtView.ScrollBars
        End Get
        Set(ByVal oScrollBarsType As RichTextBoxScrollBars)
            txtView.ScrollBars = oScrollBarsType
            ' The window may have been recreated; m_hViewWnd must follow it.
            m_hViewWnd = txtView.Handle.ToInt32
        End Set
    End Property

    ''' <summary>
    ''' Bytes GetValues writes for the current entries before the terminator, ignoring MaxLength and
    ''' keys still held.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get

            Dim lRealKeyCount As Integer = 0
            Dim i As Integer

            For i = 0 To m_lKeyTableCount - 1
                With m_tKeys(i)
                    Select Case .lStatus
                        Case KEY_STATUS_DOWN
                            lRealKeyCount = lRealKeyCount + 2
                        Case KEY_STATUS_UP
                            lRealKeyCount = lRealKeyCount + 2
                        Case KEY_STATUS_PRESS
                            If .lASCII = -1 Then
                                lRealKeyCount = lRealKeyCount + 2
                            ElseIf .lASCII >= CODE_ESC_MASK Then
                                lRealKeyCount = lRealKeyCount + 2
                            Else
                                lRealKeyCount = lRealKeyCount + 1
                            End If
                        Case Else
                            lRealKeyCount = lRealKeyCount + 1
                    End Select
                End With
            Next

            Length = lRealKeyCount

        End Get
    End Property

    Public Property ValueType() As ValueTypeConstants
        Get
            ValueType = m_lValueType
        End Get
        Set(ByVal lValueType As ValueTypeConstants)
            m_lValueType = lValueType
        End Set
    End Property


    Public Property Value() As Object
        Get
            Dim bValues() As Byte = Me.GetValues

            ' In text mode the bytes, including the &HFF terminator, are decoded with the ANSI
            ' code page.
            If m_lValueType = ValueTypeConstants.ValueTypeBinary Then
                Value = bValues
            Else
                Value = System.Text.Encoding.Default.GetString(bValues)
            End If

        End Get
        Set(ByVal oData As Object)
            Dim bBytes() As Byte

            bBytes = VarToBytes(oData)
            Me.SetValues(bBytes)

        End Set
    End Property

    ''' <summary>
    ''' Shadows Control.Enabled so the child controls follow. The change check here and the mismatch
    ''' check in KeyCodeBox_EnabledChanged keep the two from calling each other endlessly.
    ''' </summary>
    Public Overloads Property Enabled() As Boolean
        Get
            Enabled = m_bIsEnabled
        End Get
        Set(ByVal bEnabled As Boolean)

            If m_bIsEnabled <> bEnabled Then

                m_bIsEnabled = bEnabled

                txtView.Enabled = m_bIsEnabled
                txtBuffer.Enabled = m_bIsEnabled

                cmdBackSpace.Enabled = m_bIsEnabled
                cmdClear.Enabled = m_bIsEnabled

                MyBase.Enabled = m_bIsEnabled

            End If

        End Set
    End Property

    ''' <summary>
    ''' Keeps m_bIsEnabled in step when MyBase.Enabled changes by another route.
    ''' </summary>
    Private Sub KeyCodeBox_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        If MyBase.Enabled <> m_bIsEnabled Then
            Enabled = MyBase.Enabled
        End If
    End Sub

    Public Property IsLocked() As Boolean
        Get
            IsLocked = m_bIsLocked
        End Get
        Set(ByVal bIsLocked As Boolean)
            m_bIsLocked = bIsLocked

            txtView.ReadOnly = m_bIsLocked

            ' Unlocking while focused re-installs the hook at once; while locked the handlers pass
            ' every key through.
            If (Not m_bIsLocked) AndAlso m_bIsGetFocus Then
                With m_oKeybdHook
                    .SetFocus()
                    .HookKeyboard()
                End With
            End If
        End Set
    End Property

    Public Property BackSpaceToolTipText() As String
        Get
            BackSpaceToolTipText = ToolTip1.GetToolTip(cmdBackSpace)
        End Get
        Set(ByVal value As String)
            Me.ToolTip1.SetToolTip(Me.cmdBackSpace, value)
        End Set
    End Property

    Public Property DeleteAllToolTipText() As String
        Get
            DeleteAllToolTipText = ToolTip1.GetToolTip(cmdClear)
        End Get
        Set(ByVal value As String)
            Me.ToolTip1.SetToolTip(Me.cmdClear, value)
        End Set
    End Property

    Private Sub cmdBackSpace_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdBackSpace.Click

        BackSpace()
        ' Recomputed with pending ups counted, since AppendKey compares this value with MaxLength.
        m_lValueLength = CalcValueLength(True, Nothing)
        ' Key events are taken only while txtView has the OS focus, which the button click took
        ' away.
        txtView.Focus()

    End Sub

    Private Sub cmdClear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClear.Click

        ' Clears without touching the array; slots past the count are overwritten later.
        m_lKeyTableCount = 0
        m_lValueLength = 0

        ShowText()

        With TimerChanged
            .Enabled = False
            .Enabled = True
        End With

        txtView.Focus()

    End Sub

    ''' <summary>
    ''' True when a character reported by the hook should be stored as a plain key instead. This
    ''' happens when the held modifiers differ from those the character needs. It also happens when
    ''' the non-character entries since the last character are not all completed down/up pairs.
    ''' Walking back, ups are queued and each down must match the first queued up, so overlapping
    ''' keys such as a down, b down, b up, a up count as well. Modifier entries are ignored.
    ''' </summary>
    Private Function IsCannotInputASCII(ByVal lASCII As Integer) As Boolean

        Dim bIsTrue As Boolean = False 'Is Can't Input This ASCII?

        If m_oKeybdHook.GetShiftKeysDownFlag() <> GetASCIIKeyShift(lASCII) Then

            bIsTrue = True

        ElseIf m_lKeyTableCount > 0 Then

            Dim i As Integer
            Dim lKeyUps As Generic.List(Of Integer) = New Generic.List(Of Integer)

            For i = (m_lKeyTableCount - 1) To 0 Step -1
                With m_tKeys(i)
                    If .lASCII <> -1 Then
                        Exit For
                    ElseIf (.lVirtualKey = VK_LSHIFT) OrElse (.lVirtualKey = VK_RSHIFT) Then
                        ' Shift
                    ElseIf (.lVirtualKey = VK_LCONTROL) OrElse (.lVirtualKey = VK_RCONTROL) Then
                        ' Ctrl
                    ElseIf (.lVirtualKey = VK_LMENU) OrElse (.lVirtualKey = VK_RMENU) Then
                        ' Alt
                    ElseIf .lStatus = KEY_STATUS_DOWN Then

                        If lKeyUps.Count = 0 Then
                            bIsTrue = True
                            Exit For
                        ElseIf lKeyUps(0) <> .lVirtualKey Then
                            bIsTrue = True
                            Exit For
                        End If
                        lKeyUps.RemoveAt(0)

                    ElseIf .lStatus = KEY_STATUS_UP Then
                        lKeyUps.Add(.lVirtualKey)
                    End If
                End With
            Next

        End If

        Return bIsTrue

    End Function

    ''' <summary>
    ''' Events are recorded only while the OS focus is the view window and the control is unlocked;
    ''' otherwise bIsHandled stays False and the key reaches its normal target.
    ''' </summary>
    Private Sub m_oKeybdHook_KeyDown(ByRef bIsHandled As Boolean, ByVal iVKeyCode As Short, ByVal iScanCode As Short, ByVal lASCII As Integer) Handles m_oKeybdHook.KeyDown

        Dim hGetFocus As Integer = GetFocus()

        If hGetFocus <> m_hViewWnd OrElse m_bIsLocked Then

            bIsHandled = False

        Else

            ' A character the current key state cannot produce is dropped, so the key is stored by
            ' scan code.
            If lASCII <> -1 Then
                If IsCannotInputASCII(lASCII) Then
                    lASCII = -1
                End If
            End If

            AppendKey(bIsHandled, CODE_STATUS_DOWN, iVKeyCode, iScanCode, lASCII, GetKeyName(iScanCode, False))

            If (Not bIsHandled) AndAlso (lASCII <> -1) Then
                AppendKey(bIsHandled, CODE_STATUS_PRESS, -1, -1, lASCII, ToCharacter(lASCII))
            End If

            ' Recorded keys are swallowed so the view never edits its own text. Caps Lock, Num
            ' Lock, Scroll Lock and VK_HANKAKU are passed on so their toggle state still changes.
            bIsHandled = True

            Select Case iVKeyCode
                Case VK_CAPITAL, VK_NUMLOCK, VK_SCROLL, VK_HANKAKU
                    bIsHandled = False
            End Select

        End If

    End Sub

    Private Sub m_oKeybdHook_KeyUp(ByRef bIsHandled As Boolean, ByVal iVKeyCode As Short, ByVal iScanCode As Short, ByVal lASCII As Integer) Handles m_oKeybdHook.KeyUp

        Dim hGetFocus As Integer = GetFocus()

        If hGetFocus <> m_hViewWnd OrElse m_bIsLocked Then

            bIsHandled = False

        Else

            If lASCII <> -1 Then
                If IsCannotInputASCII(lASCII) Then
                    lASCII = -1
                End If
            End If

            AppendKey(bIsHandled, CODE_STATUS_UP, iVKeyCode, iScanCode, lASCII, GetKeyName(iScanCode, False))

            ' A release is where MaxLength trimming can run, so the next TimerChanged tick checks
            ' the length.
            m_bIsKeyUpOrLenChanged = True

            bIsHandled = True

            Select Case iVKeyCode
                Case VK_CAPITAL, VK_NUMLOCK, VK_SCROLL, VK_HANKAKU
                    bIsHandled = False
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Once every key is up, drops the newest input through BackSpace until the value fits
    ''' MaxLength; while keys are held the length is only recorded. The loop ends when BackSpace no
    ''' longer shortens the value, so an entry it cannot remove does not loop forever.
    ''' </summary>
    Private Sub CheckValueLength()
        Dim bIsAllKeyUp As Boolean
        Dim lLast As Integer

        If m_lMaxLength > 0 Then

            m_bIsKeyUpOrLenChanged = False

            lLast = CalcValueLength(True, bIsAllKeyUp)

            If bIsAllKeyUp Then
                Do While lLast > m_lMaxLength
                    Dim lPrevLast As Integer = lLast
                    BackSpace()
                    lLast = CalcValueLength(True, bIsAllKeyUp)
                    If lLast = lPrevLast Then
                        Exit Do
                    End If
                Loop
            End If

            m_lValueLength = lLast

        End If
    End Sub

    ''' <summary>
    ''' Debounced refresh: every change restarts TimerChanged, so a burst of events leads to one
    ''' redraw and one OnValueChanged. The event is raised on every tick, also after property
    ''' changes that left the value as it was.
    ''' </summary>
    Private Sub TimerChanged_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerChanged.Tick
        TimerChanged.Enabled = False

        If m_bIsKeyUpOrLenChanged Then
            m_bIsKeyUpOrLenChanged = False
            CheckValueLength()
        End If

        ShowText()

        RaiseEvent OnValueChanged(Me, New OnValueChangedEventArgs(Me))

    End Sub

    ''' <summary>
    ''' MaxLength changes take effect 250 ms after the last one and are trimmed on the following
    ''' TimerChanged tick.
    ''' </summary>
    Private Sub TimerMaxLengthChange_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerMaxLengthChange.Tick
        TimerMaxLengthChange.Enabled = False
        m_bIsKeyUpOrLenChanged = True

        With TimerChanged
            .Enabled = False
            .Enabled = True
        End With

    End Sub

#End Region


#Region "EHs For Subclassing view Object."


    Private Sub txtView_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtView.DoubleClick

        ' Double-clicking the view clears it like cmdClear.
        cmdClear_Click(cmdClear, New System.EventArgs)

    End Sub

    ''' <summary>
    ''' The view never receives typed characters: every KeyChar is replaced by 0 and marked handled,
    ''' and ShowText rebuilds the display. m_bIsSkipKeypress consumes the one KeyPress that follows
    ''' an event AppendKey ignored on non-NT systems.
    ''' </summary>
    Private Sub txtView_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtView.KeyPress

        Dim bIsHandled As Boolean

        Dim iView_KeyAscii As Short = Asc(eventArgs.KeyChar)

        Select Case iView_KeyAscii
            Case 0 To 255

                If m_bIsSkipKeypress Then
                    m_bIsSkipKeypress = False
                Else
                    bIsHandled = False
                    AppendKey(bIsHandled, CODE_STATUS_PRESS, -1, -1, iView_KeyAscii, Chr(iView_KeyAscii))
                End If

        End Select

        iView_KeyAscii = 0
        eventArgs.KeyChar = Chr(iView_KeyAscii)
        If iView_KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

#End Region


#Region "EHs For User Control"


    ''' <summary>
    ''' Hooking happens 50 ms after Enter and re-checks focus and lock at the tick, so a Leave in
    ''' between leaves no hook installed.
    ''' </summary>
    Private Sub TimerCheckHook_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerCheckHook.Tick
        TimerCheckHook.Enabled = False 'Cancel Call this EH

        If Not m_bIsLocked Then

            If m_bIsGetFocus Then

                With m_oKeybdHook
                    .SetFocus()
                    .HookKeyboard()
                End With

            End If

        End If

    End Sub

    ''' <summary>
    ''' Pins the caret to the end of the view. Moving it raises SelectionChanged again, which
    ''' m_bIsViewSelChanged turns into a no-op; exceptions from the view are ignored.
    ''' </summary>
    Private Sub ViewSelChanged(ByVal oView As RichTextBox)

        If Not m_bIsViewSelChanged Then

            m_bIsViewSelChanged = True

            Dim szValue As String
            Dim oException As Exception

            Try
                With oView
                    szValue = .Text
                    .SelectionStart = Len(szValue)
                End With
            Catch oException
            End Try

            m_bIsViewSelChanged = False

        End If

    End Sub

    Private Sub txtView_SelectionChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtView.SelectionChanged
        ViewSelChanged(txtView)
    End Sub

    Private Sub KeyCodeBox_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Enter

        m_bIsGetFocus = True
        With TimerCheckHook
            .Enabled = False
            .Enabled = True
        End With

    End Sub

    Private Sub KeyCodeBox_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Leave

        m_bIsGetFocus = False
        ' The hook is removed as soon as focus leaves the control.
        m_oKeybdHook.UnHookKeyboard()

    End Sub

    ''' <summary>
    ''' Reading txtView.Handle creates the window, so m_hViewWnd is valid before the first key
    ''' event. The closing assignments set the defaults: no MaxLength limit, set-1 output, binary
    ''' Value, enabled and unlocked.
    ''' </summary>
    Private Sub UserControl_Initialize()

        m_bIsWinNT = False

        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' Is Windows NT or later.
            m_bIsWinNT = True
        End If

        m_bIsEnabled = MyBase.Enabled

        m_bIsLocked = False

        ' Get the handle to the click view.
        m_hViewWnd = txtView.Handle.ToInt32

        ' Set up for ReDim Preserve m_tKeys.
        ReDim m_tKeys(0 To 15)

        m_oKeybdHook = New KeybdHook()

        m_hCurrentKeyLayout = GetCurrentKeyLayout()
        ' The layout table must exist before the first key arrives; AppendKey rebuilds it when the
        ' layout changes.
        MakeKLTable(m_hCurrentKeyLayout, KBCodeTypeConstants.KB_CODE_TYPE_SET1, m_iKeyCodes)

        If IsWindow(m_hViewWnd) = False Then
            ' Get the handle to the click view.
            m_hViewWnd = txtView.Handle.ToInt32
        End If


        m_lMaxLength = 0
        m_lKeyCodeType = KeyCodeTypeConstants.KeyCodeSet1
        m_lValueType = ValueTypeConstants.ValueTypeBinary
        m_bIsEnabled = True
        m_bIsLocked = False

    End Sub

    ''' <summary>
    ''' Draws the entries into the hidden txtBuffer with per-entry formatting, then copies its RTF
    ''' to txtView in one assignment. Downs are red underlined and ups red struck out. Scan-code
    ''' presses and control characters are blue, other characters black. Names longer than one
    ''' character appear as {name} for keys and &lt;name&gt; for characters; unlike the tagged text,
    ''' down and up are told apart only by style.
    ''' </summary>
    Private Sub ShowText()

        Dim lKeyPressCount As Integer
        Dim i As Integer
        Dim lTextCurPos As Integer

        With txtBuffer

            .Text = vbNullString

            For i = 0 To m_lKeyTableCount - 1
                Select Case m_tKeys(i).lStatus
                    Case CODE_STATUS_DOWN
                        .SelectionColor = Color.Red
                        .SelectionFont = New Font(.SelectionFont, FontStyle.Underline)
                        lKeyPressCount = lKeyPressCount + 1
                    Case CODE_STATUS_UP
                        .SelectionColor = Color.Red
                        .SelectionFont = New Font(.SelectionFont, FontStyle.Strikeout)
                        If lKeyPressCount > 0 Then
                            lKeyPressCount = lKeyPressCount - 1
                        End If
                    Case CODE_STATUS_PRESS

                        .SelectionFont = New Font(.SelectionFont, FontStyle.Regular)

                        If m_tKeys(i).lASCII = -1 Then
                            .SelectionColor = Color.Blue
                        Else
                            Select Case m_tKeys(i).lASCII
                                Case 0 To 31
                                    .SelectionColor = Color.Blue

                                Case Else
                                    .SelectionColor = Color.Black
                            End Select
                        End If

                    Case Else
                        .SelectionFont = New Font(.SelectionFont, FontStyle.Regular)

                End Select

                If Len(m_tKeys(i).szName) > 1 Then
                    If m_tKeys(i).lASCII = -1 Then
                        .SelectedText = "{" & m_tKeys(i).szName & "}"
                    Else
                        .SelectedText = "<" & m_tKeys(i).szName & ">"
                    End If
                Else
                    .SelectedText = m_tKeys(i).szName
                End If
            Next

            lTextCurPos = .SelectionStart

        End With


        With txtView
            .Rtf = txtBuffer.Rtf
            ' Keeps the caret after the last entry.
            .SelectionStart = lTextCurPos
        End With

    End Sub

    Private Function ToCharacter(ByVal lValue As Integer) As String

        Try
            ToCharacter = ChrW(lValue)
        Catch oException As Exception
            ToCharacter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Applies one hook event to the entry list and returns whether an entry was added. A down is
    ''' refused while the same key is still down or when MaxLength is used up. An up without a
    ''' pending down is dropped, and an up usually folds its down into one press instead of being
    ''' stored. Every call restarts TimerChanged, even when nothing changed.
    ''' </summary>
    Private Function AppendKey(ByRef bIsHandled As Boolean, _
                                ByVal lKeyState As Integer, _
                                ByVal lVirtualKey As Integer, _
                                ByVal lScanCode As Integer, _
                                ByVal lASCII As Integer, _
                                Optional ByVal szKeyName As String = Nothing) As Boolean

        Dim bIsChanged As Boolean
        Dim bIsOk As Boolean
        Dim bIsOnly As Boolean

        Dim bUsedKeyFlag As Byte
        Dim bShiftKeys As Byte
        Dim bIsExist As Boolean
        Dim bIsDone As Boolean

        Dim hCurKL As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer


        On Error GoTo LError


        ' The layout table supplies the modifier flags for each character, so it is rebuilt
        ' whenever the active keyboard layout differs from the one seen at the last event.
        hCurKL = GetCurrentKeyLayout()
        If m_hCurrentKeyLayout <> hCurKL Then
            m_hCurrentKeyLayout = hCurKL
            MakeKLTable(m_hCurrentKeyLayout, KBCodeTypeConstants.KB_CODE_TYPE_SET1, m_iKeyCodes)
        End If


        ' Once MAX_KEY_BUFFER_SIZE entries exist, new events are ignored.
        If m_lKeyTableCount < MAX_KEY_BUFFER_SIZE Then

            If m_lKeyTableCount >= UBound(m_tKeys) Then
                ReDim Preserve m_tKeys(0 To m_lKeyTableCount + 16)
            End If


            bIsOnly = True
            bUsedKeyFlag = KEY_STATUS_UP
            If m_oKeybdHook.GetKeyState(lVirtualKey) >= 128 Then
                bUsedKeyFlag = KEY_STATUS_DOWN
            End If

            ' If the hook reports the key already in the incoming state, the event adds no entry.
            ' On NT it is marked handled; otherwise the next KeyPress of the view is skipped
            ' instead.
            If bUsedKeyFlag = lKeyState Then
                If m_bIsWinNT Then
                    bIsHandled = True
                Else
                    m_bIsSkipKeypress = True
                End If
            Else
                Select Case lKeyState
                    Case KEY_STATUS_DOWN
                        Dim lTempNotUseShiftKeysLength As Integer

                        ' Trailing modifier downs that CheckShiftKeys would later fold away do not
                        ' count against MaxLength.
                        lTempNotUseShiftKeysLength = GetNotUseShiftKeysLength(True)

                        ' MaxLength 0 means no limit.
                        If (m_lValueLength - lTempNotUseShiftKeysLength) < m_lMaxLength OrElse m_lMaxLength = 0 Then

                            '  Key-Down
                            For i = (m_lKeyTableCount - 1) To 0 Step -1
                                ' A key whose newest entry is still a down is not recorded again
                                ' until its up arrives.
                                If m_tKeys(i).lScanCode = lScanCode Then
                                    If m_tKeys(i).lStatus = KEY_STATUS_DOWN Then
                                        bIsOnly = False
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next

                        Else
                            bIsOnly = False
                        End If

                        If bIsOnly Then
                            Dim lKeyDownIndex As Integer
                            Dim lKeyPressIndex As Integer
                            ' If the last entry is a press of another character and the entry
                            ' before it is a down with that same character and scan code, the
                            ' press is dropped before the new down is stored.
                            lKeyDownIndex = (m_lKeyTableCount - 2)
                            lKeyPressIndex = lKeyDownIndex + 1
                            If lKeyPressIndex >= 0 Then
                                With m_tKeys(lKeyPressIndex)
                                    If .lStatus = CODE_STATUS_PRESS Then
                                        bIsExist = (.lASCII = lASCII)
                                        If Not bIsExist Then
                                            If lKeyDownIndex >= 0 Then
                                                If m_tKeys(lKeyDownIndex).lStatus = CODE_STATUS_DOWN Then
                                                    bIsExist = (m_tKeys(lKeyDownIndex).lASCII = m_tKeys(lKeyPressIndex).lASCII)
                                                    If bIsExist Then
                                                        bIsExist = (m_tKeys(lKeyDownIndex).lScanCode = m_tKeys(lKeyPressIndex).lScanCode)
                                                    End If
                                                    If bIsExist Then
                                                        m_lKeyTableCount = m_lKeyTableCount - 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    Case KEY_STATUS_UP
                        bIsOnly = False

                        '  KEY-UP
                        For i = (m_lKeyTableCount - 1) To 0 Step -1
                            With m_tKeys(i)
                                If .lScanCode = lScanCode Then
                                    If .lStatus = KEY_STATUS_DOWN Then
                                        bIsOnly = True
                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            End With
                        Next

                        If bIsOnly Then

                            bShiftKeys = 0
                            Select Case lVirtualKey
                                Case VK_LSHIFT, VK_RSHIFT
                                    bShiftKeys = KB_FLAG_SHIFT
                                Case VK_LCONTROL, VK_RCONTROL
                                    bShiftKeys = KB_FLAG_CTRL
                                Case VK_LMENU, VK_RMENU
                                    bShiftKeys = KB_FLAG_ALT
                            End Select

                            ' Releasing Shift, Ctrl or Alt: if everything since its down is
                            ' characters whose bKeyFlag equals this modifier's bit, the down is
                            ' removed and no up is stored, because the characters already imply
                            ' it. For example Shift down, A, Shift up leaves just A.
                            If bShiftKeys > 0 Then
                                ' Try to find primitive DOWN KEY, and remove it's to PRESS KEY and followers.
                                bIsDone = True

                                ' Walking back, characters flagged with this modifier are skipped;
                                ' a scan-code press, a character needing other modifiers or a down
                                ' of another key ends the search.
                                For i = (m_lKeyTableCount - 1) To 0 Step -1
                                    If m_tKeys(i).lStatus = CODE_STATUS_PRESS Then
                                        If m_tKeys(i).lASCII = -1 Then
                                            Exit For
                                        End If
                                        If (m_tKeys(i).bKeyFlag And &HF) <> bShiftKeys Then
                                            Exit For
                                        Else
                                            Continue For
                                        End If
                                    End If
                                    If m_tKeys(i).lStatus = CODE_STATUS_DOWN Then
                                        If m_tKeys(i).lScanCode = lScanCode Then
                                            bIsOnly = False
                                            For j = i To (m_lKeyTableCount - 2)
                                                m_tKeys(j) = m_tKeys(j + 1)
                                            Next
                                            m_lKeyTableCount = m_lKeyTableCount - 1
                                            j = i
                                            i = i - 1
                                            Do While i >= 0 AndAlso i < m_lKeyTableCount AndAlso m_lKeyTableCount >= 2
                                                If m_tKeys(i).lScanCode <> m_tKeys(j).lScanCode Then
                                                    Exit Do
                                                End If
                                                If m_tKeys(i).lStatus <> KEY_STATUS_DOWN Then
                                                    Exit Do
                                                End If
                                                If m_tKeys(j).lStatus <> KEY_STATUS_UP Then
                                                    Exit Do
                                                End If
                                                For j = i To (m_lKeyTableCount - 2)
                                                    m_tKeys(j) = m_tKeys(j + 2)
                                                Next
                                                j = i
                                                m_lKeyTableCount = m_lKeyTableCount - 2
                                                i = i - 1
                                            Loop
                                            Exit For
                                        Else
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        If bIsOnly Then

                            ' An up that directly follows its own down turns that down into one
                            ' press, renamed to the character when it is printable (above 31).
                            i = m_lKeyTableCount - 2
                            j = i + 1
                            If j >= 0 Then
                                With m_tKeys(j)
                                    If .lStatus = CODE_STATUS_DOWN Then
                                        With m_tKeys(j)
                                            bIsExist = (.lVirtualKey = lVirtualKey)
                                            If bIsExist Then
                                                bIsExist = (.lScanCode = lScanCode)
                                            End If
                                            If bIsExist Then
                                                m_tKeys(j).lStatus = CODE_STATUS_PRESS
                                                If lASCII > 31 Then
                                                    m_tKeys(j).szName = ToCharacter(lASCII)
                                                End If
                                                bIsOnly = False
                                            End If
                                        End With
                                    ' Last entry is a press: when the entry before it has this key
                                    ' and the same character, both merge into one press at the
                                    ' earlier slot.
                                    ElseIf .lStatus = CODE_STATUS_PRESS Then
                                        If lASCII <> -1 Then
                                            With m_tKeys(j)

                                                bIsExist = (.lASCII = m_tKeys(i).lASCII)
                                                If bIsExist Then
                                                    bIsExist = (m_tKeys(i).lVirtualKey = lVirtualKey)
                                                End If
                                                If bIsExist Then
                                                    bIsExist = (m_tKeys(i).lScanCode = lScanCode)
                                                End If
                                                If bIsExist Then
                                                    bIsExist = (m_tKeys(i).lASCII = lASCII)
                                                End If
                                                If bIsExist Then
                                                    m_tKeys(i) = m_tKeys(j)
                                                    m_tKeys(i).lStatus = CODE_STATUS_PRESS
                                                    If lASCII > 31 Then
                                                        m_tKeys(i).szName = ToCharacter(lASCII)
                                                    End If
                                                    m_lKeyTableCount = m_lKeyTableCount - 1
                                                    bIsOnly = False
                                                Else
                                                    ' Otherwise a last press whose character differs
                                                    ' from this up's but equals the entry before it is
                                                    ' dropped.
                                                    If m_tKeys(j).lASCII <> lASCII Then
                                                        If m_tKeys(j).lASCII = m_tKeys(i).lASCII Then
                                                            m_lKeyTableCount = m_lKeyTableCount - 1
                                                        End If
                                                    End If
                                                End If
                                            End With
                                        End If
                                    End If
                                End With

                                If bIsOnly Then

                                    ' Last resort: an earlier entry of this key with the same
                                    ' character becomes a press, as long as only character entries
                                    ' lie between. For a modifier's up the walk also stops at an
                                    ' entry whose bKeyFlag is not KB_FLAG_SHIFT.
                                    For k = (m_lKeyTableCount - 1) To 0 Step -1
                                        With m_tKeys(k)
                                            If .lASCII = -1 Then
                                                Exit For
                                            ElseIf (.bKeyFlag <> KB_FLAG_SHIFT) AndAlso bShiftKeys <> 0 Then
                                                Exit For
                                            ElseIf .lScanCode = lScanCode AndAlso .lASCII = lASCII Then
                                                .lStatus = CODE_STATUS_PRESS
                                                If lASCII > 31 Then
                                                    .szName = ToCharacter(lASCII)
                                                End If
                                                bIsOnly = False
                                                Exit For
                                            End If
                                        End With
                                    Next
                                End If
                            End If
                        End If 'bIsOnly

                    ' A press request never adds an entry here; press entries come only from a
                    ' down folded with its up, or from SetValues.
                    Case CODE_STATUS_PRESS
                        bIsOnly = False
                    Case Else
                        bIsOnly = False
                End Select

                If bIsOnly Then
                    ' The merges above can leave the array full, so capacity is checked again
                    ' before writing at m_lKeyTableCount.
                    If m_lKeyTableCount > UBound(m_tKeys) Then
                        ReDim Preserve m_tKeys(0 To m_lKeyTableCount + 16)
                    End If

                    With m_tKeys(m_lKeyTableCount)
                        .lStatus = lKeyState
                        .lVirtualKey = lVirtualKey
                        .lScanCode = lScanCode
                        Select Case lASCII
                            Case 0 To CODE_END_OF_CODE
                                ' bKeyFlag is the high byte of the layout table entry for the
                                ' character; its low nibble is compared with 1, 2 and 4 for Shift,
                                ' Ctrl and Alt.
                                .bKeyFlag = CByte(m_iKeyCodes(lASCII) >> 8)
                            Case Else
                                .bKeyFlag = &H0
                        End Select
                        .lASCII = lASCII
                        .lOriginalASCII = .lASCII
                        Select Case lASCII
                            Case 0 To 31
                                .szName = ToASCIIName(CByte(lASCII))
                            Case 32 To CODE_END_OF_CODE
                                ' With Caps Lock on, a key name containing lower-case letters
                                ' toggles KB_FLAG_SHIFT in bKeyFlag, since Caps Lock inverts
                                ' whether Shift is needed for letters.
                                If szKeyName <> UCase(szKeyName) Then
                                    If m_oKeybdHook.GetKeyState(VK_CAPITAL) = 1 Then
                                        .bKeyFlag = CByte(.bKeyFlag Xor KB_FLAG_SHIFT)
                                    End If
                                End If
                                .szName = szKeyName
                            Case Else
                                .szName = szKeyName
                        End Select
                    End With
                    m_lKeyTableCount = m_lKeyTableCount + 1
                    bIsChanged = True
                End If
            End If

            ' Releasing a modifier may leave a down/up block around characters it explains;
            ' CheckShiftKeys folds or marks that block.
            If bIsDone Then
                CheckShiftKeys()
            End If

        End If

LCleanUp:

        With TimerChanged
            .Enabled = False
            .Enabled = True
        End With

        AppendKey = bIsChanged

        Exit Function

LError:

        ' Subscript out of range once: grow the array by 16 past the count and retry the failing
        ' statement. A second error or any other error goes to LCleanUp with no further change.
        If (Not bIsOk) AndAlso Err.Number = 9 Then
            bIsOk = True
            ReDim Preserve m_tKeys(0 To m_lKeyTableCount + 16)
            Resume
        Else
            Resume LCleanUp
        End If

    End Function

    ''' <summary>
    ''' Folds a trailing block of modifier ups with the matching block of modifier downs before it.
    ''' Each of Shift, Ctrl and Alt may appear once per block, and at least two entries must stay in
    ''' front of the ups. If every press between the blocks is a character whose required modifiers
    ''' are all in the block, both blocks are removed: Shift down, A, Shift up becomes A. Otherwise
    ''' the blocks stay and those character presses become scan-code presses, so the modifiers
    ''' remain explicit.
    ''' </summary>
    Private Sub CheckShiftKeys()

        Dim i As Integer
        Dim lLowPos As Integer
        Dim lAfterCnt1 As Integer
        Dim lAfterCnt2 As Integer
        Dim bCheckWhatSum1 As Byte
        Dim bNowWhatKeysSum1 As Byte
        Dim bNowWhatKeysSum2 As Byte
        Dim bIsFind As Boolean


        If m_lKeyTableCount >= 3 Then

            bNowWhatKeysSum1 = 0

            lLowPos = -1
            bIsFind = False

            For i = (m_lKeyTableCount - 1) To 2 Step -1

                With m_tKeys(i)

                    If .lStatus = CODE_STATUS_UP Then

                        Select Case .lVirtualKey
                            Case VK_LSHIFT, VK_RSHIFT
                                If (bNowWhatKeysSum1 And KB_FLAG_SHIFT) = 0 Then
                                    bNowWhatKeysSum1 = (bNowWhatKeysSum1 Or KB_FLAG_SHIFT)
                                    lAfterCnt1 = lAfterCnt1 + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LCONTROL, VK_RCONTROL
                                If (bNowWhatKeysSum1 And KB_FLAG_CTRL) = 0 Then
                                    bNowWhatKeysSum1 = (bNowWhatKeysSum1 Or KB_FLAG_CTRL)
                                    lAfterCnt1 = lAfterCnt1 + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LMENU, VK_RMENU
                                If (bNowWhatKeysSum1 And KB_FLAG_ALT) = 0 Then
                                    bNowWhatKeysSum1 = (bNowWhatKeysSum1 Or KB_FLAG_ALT)
                                    lAfterCnt1 = lAfterCnt1 + 1
                                Else
                                    Exit For
                                End If

                            Case Else
                                Exit For

                        End Select

                    Else
                        Exit For
                    End If

                End With

            Next

            If lAfterCnt1 > 0 Then

                bIsFind = False

                lLowPos = -1

                bNowWhatKeysSum2 = 0

                For i = (m_lKeyTableCount - lAfterCnt1 - 1) To 0 Step -1

                    With m_tKeys(i)

                        If .lStatus = CODE_STATUS_PRESS Then

                            ' Once every released modifier has found its down, stop; presses
                            ' further back are not part of this block.
                            If lAfterCnt2 = lAfterCnt1 Then
                                Exit For
                            End If
                            If .lASCII = -1 Then
                                bIsFind = True
                            ElseIf Not bIsFind Then
                                bCheckWhatSum1 = GetASCIIKeyShift(m_tKeys(i).lASCII)
                                ' A character needing a modifier outside the released block cannot
                                ' be explained by it.
                                If bCheckWhatSum1 <> (bNowWhatKeysSum1 And bCheckWhatSum1) Then
                                    bIsFind = True
                                End If
                            End If

                        ElseIf .lStatus = CODE_STATUS_DOWN Then

                            Select Case .lVirtualKey
                                Case VK_LSHIFT, VK_RSHIFT
                                    If (bNowWhatKeysSum2 And KB_FLAG_SHIFT) = 0 Then
                                        bNowWhatKeysSum2 = (bNowWhatKeysSum2 Or KB_FLAG_SHIFT)
                                        lAfterCnt2 = lAfterCnt2 + 1
                                        lLowPos = i
                                    Else
                                        Exit For
                                    End If
                                Case VK_LCONTROL, VK_RCONTROL
                                    If (bNowWhatKeysSum2 And KB_FLAG_CTRL) = 0 Then
                                        bNowWhatKeysSum2 = (bNowWhatKeysSum2 Or KB_FLAG_CTRL)
                                        lAfterCnt2 = lAfterCnt2 + 1
                                        lLowPos = i
                                    Else
                                        Exit For
                                    End If
                                Case VK_LMENU, VK_RMENU
                                    If (bNowWhatKeysSum2 And KB_FLAG_ALT) = 0 Then
                                        bNowWhatKeysSum2 = (bNowWhatKeysSum2 Or KB_FLAG_ALT)
                                        lAfterCnt2 = lAfterCnt2 + 1
                                        lLowPos = i
                                    Else
                                        Exit For
                                    End If
                                Case Else
                                    Exit For

                            End Select

                        End If

                    End With

                Next

                ' Act only when downs and ups pair off one to one.
                If lAfterCnt1 = lAfterCnt2 Then
                    If bIsFind Then

                        For i = (lLowPos + lAfterCnt2) To (m_lKeyTableCount - lAfterCnt1 - 1)
                            With m_tKeys(i)
                                If .lStatus = CODE_STATUS_PRESS Then
                                    ' lOriginalASCII keeps the character, so BackSpace can restore
                                    ' it.
                                    .lASCII = -1
                                    .szName = GetKeyName(IntegerToShort(.lScanCode), False)
                                End If
                            End With
                        Next

                    Else
                        ' Shift the rest left over the downs; the ups at the end fall off through
                        ' the reduced count.
                        For i = lLowPos To (m_lKeyTableCount - lAfterCnt2 - lAfterCnt1 - 1)
                            m_tKeys(i) = m_tKeys(i + lAfterCnt2)
                        Next
                        m_lKeyTableCount = m_lKeyTableCount - lAfterCnt2 - lAfterCnt1
                    End If
                End If

            End If


        End If

    End Sub

    ''' <summary>
    ''' Bytes that modifier downs at the end of the list add to the value, with their ups if already
    ''' typed, but that CheckShiftKeys would fold away. AppendKey subtracts this before comparing
    ''' with MaxLength. With bIsCanNoKeyUp each down counts 4 bytes: its own 2 plus 2 for the up
    ''' still to come, matching CalcValueLength(True). The result is 0 with fewer than three entries
    ''' or when a press in the block cannot be explained by the modifiers. Example, if A requires
    ''' only Shift: x, Shift down, A with MaxLength 3 gives a value length of 1 + 2 + 1 + 2 = 6;
    ''' minus 4 leaves 2, below 3, so another down is accepted.
    ''' </summary>
    Private Function GetNotUseShiftKeysLength(ByVal bIsCanNoKeyUp As Boolean) As Integer

        Dim i As Integer
        Dim lLen As Integer
        Dim lLowPos As Integer
        Dim lAfterUpCnt As Integer
        Dim bWhatKeysSum As Byte
        Dim bCheckWhatSum As Byte
        Dim bNowWhatKeysSum As Byte
        Dim bIsFind As Boolean

        If m_lKeyTableCount >= 3 Then

            bWhatKeysSum = 0
            bNowWhatKeysSum = 0

            ' Get bWhatKeysSum And lAfterUpCnt.
            bIsFind = False

            For i = (m_lKeyTableCount - 1) To 2 Step -1

                With m_tKeys(i)

                    If .lStatus = CODE_STATUS_UP Then

                        Select Case .lVirtualKey
                            Case VK_LSHIFT, VK_RSHIFT
                                If (bWhatKeysSum And KB_FLAG_SHIFT) = 0 Then
                                    bWhatKeysSum = (bWhatKeysSum Or KB_FLAG_SHIFT)
                                    lAfterUpCnt = lAfterUpCnt + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LCONTROL, VK_RCONTROL
                                If (bWhatKeysSum And KB_FLAG_CTRL) = 0 Then
                                    bWhatKeysSum = (bWhatKeysSum Or KB_FLAG_CTRL)
                                    lAfterUpCnt = lAfterUpCnt + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LMENU, VK_RMENU
                                If (bWhatKeysSum And KB_FLAG_ALT) = 0 Then
                                    bWhatKeysSum = (bWhatKeysSum Or KB_FLAG_ALT)
                                    lAfterUpCnt = lAfterUpCnt + 1
                                Else
                                    Exit For
                                End If

                            Case Else
                                Exit For

                        End Select

                    Else
                        Exit For
                    End If

                End With

            Next

            lLowPos = -1
            lLen = 0

            For i = (m_lKeyTableCount - lAfterUpCnt - 1) To 0 Step -1

                With m_tKeys(i)

                    If .lStatus = CODE_STATUS_DOWN Then


                        Select Case .lVirtualKey
                            Case VK_LSHIFT, VK_RSHIFT
                                If (bNowWhatKeysSum And KB_FLAG_SHIFT) = 0 Then
                                    bNowWhatKeysSum = (bNowWhatKeysSum Or KB_FLAG_SHIFT)
                                    lLowPos = i
                                    lLen = lLen + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LCONTROL, VK_RCONTROL
                                If (bNowWhatKeysSum And KB_FLAG_CTRL) = 0 Then
                                    bNowWhatKeysSum = (bNowWhatKeysSum Or KB_FLAG_CTRL)
                                    lLowPos = i
                                    lLen = lLen + 1
                                Else
                                    Exit For
                                End If

                            Case VK_LMENU, VK_RMENU
                                If (bNowWhatKeysSum And KB_FLAG_ALT) = 0 Then
                                    bNowWhatKeysSum = (bNowWhatKeysSum Or KB_FLAG_ALT)
                                    lLowPos = i
                                    lLen = lLen + 1
                                Else
                                    Exit For
                                End If

                            Case Else
                                Exit For

                        End Select


                    Else
                        ' Non-down entries after the last modifier down are skipped; once a down
                        ' has been counted, any other entry ends the block.
                        If lLen > 0 Then
                            Exit For
                        End If
                    End If

                End With

            Next

            If lLowPos <> -1 Then
                bIsFind = False
                For i = lLowPos To (m_lKeyTableCount - lAfterUpCnt - 1)
                    With m_tKeys(i)
                        If .lStatus = CODE_STATUS_PRESS Then
                            If .lASCII = -1 Then
                                bIsFind = True
                            ElseIf Not bIsFind Then
                                bCheckWhatSum = GetASCIIKeyShift(m_tKeys(i).lASCII)
                                If bCheckWhatSum <> (bNowWhatKeysSum And bCheckWhatSum) Then
                                    bIsFind = True
                                End If
                            End If
                        End If
                    End With
                Next
            End If

            If Not bIsFind Then

                If bIsCanNoKeyUp Then
                    GetNotUseShiftKeysLength = (lLen * 4)
                Else
                    ' Without the pending-up allowance, only a complete block where every down
                    ' already has its up counts, at 2 bytes per entry.
                    If lAfterUpCnt = lLen Then
                        GetNotUseShiftKeysLength = ((lAfterUpCnt + lLen) * 2)
                    End If
                End If

            End If

        End If

    End Function

    Private Function IntegerToHex(ByVal iValue As Integer, Optional ByVal iLength As Integer = 2) As String

        Dim iLen As Integer

        ' Keeps only the rightmost iLength digits, so wide or negative values still fill a fixed
        ' width: &H1F5 gives F5, -1 gives FF.
        IntegerToHex = iValue.ToString("X").PadLeft(iLength, "0"c)
        iLen = IntegerToHex.Length
        If iLen > iLength Then
            IntegerToHex = Mid(IntegerToHex, iLen - iLength + 1)
        End If

    End Function

    ''' <summary>
    ''' Same layout as GetValues written as two-digit hex, each byte prefixed with szDelimiter. A
    ''' down of &amp;H1E then a gives F1 1E 61 FF. F5, F6 and F7 are the GetValues marks with
    ''' &amp;H4 set.
    ''' </summary>
    Public Function ToHexString(Optional ByVal szDelimiter As String = " ") As String

        Dim i As Integer
        Dim iScanCode As Integer
        Dim bIsExtendKey As Boolean
        Dim bIsException As Boolean
        Dim lRealKeyCount As Integer

        Dim oBuf As StringBuilder = New StringBuilder
        Dim lDelimiterLength As Integer


        lDelimiterLength = Len(szDelimiter)

        For i = 0 To m_lKeyTableCount - 1

            If lDelimiterLength > 0 Then
                oBuf.Append(szDelimiter)
            End If

            iScanCode = m_tKeys(i).lScanCode

            If m_lKeyCodeType = KeyCodeTypeConstants.KeyCodeHID Then
                iScanCode = ScanCode1ToHID(IntegerToShort(iScanCode))

            ElseIf m_lKeyCodeType = KeyCodeTypeConstants.KeyCodeSet2 Then
                iScanCode = ScanCode1To2(IntegerToShort(iScanCode))

            End If

            bIsExtendKey = False
            bIsException = False

            If m_lKeyCodeType <> KeyCodeTypeConstants.KeyCodeHID Then
                If (iScanCode And SCAN_CODE1_EXTENDED_MASK) <> 0 Then
                    bIsExtendKey = True
                End If

                Select Case m_tKeys(i).lVirtualKey
                    Case VK_SNAPSHOT
                        bIsException = True
                        iScanCode = EXCEPTION_KEY_SNAPSHOT
                    Case VK_PAUSE
                        bIsException = True
                        iScanCode = EXCEPTION_KEY_PAUSE
                End Select
            End If

            Select Case m_tKeys(i).lStatus
                Case CODE_STATUS_DOWN
                    If bIsException Then
                        iScanCode = (iScanCode And &H3FS) Or &H40S
                        oBuf.Append(IntegerToHex(CODE_EXCEPTION_KEY, 2))
                    ElseIf bIsExtendKey Then
                        oBuf.Append(IntegerToHex(&HF5S, 2))
                    Else
                        oBuf.Append(IntegerToHex(CODE_STATUS_DOWN + CODE_ESC_MASK, 2))
                    End If
                    oBuf.Append(szDelimiter & IntegerToHex(iScanCode And &HFFS, 2))
                    lRealKeyCount = (lRealKeyCount + 2)
                Case CODE_STATUS_UP
                    If bIsException Then
                        iScanCode = (iScanCode And &H3FS) Or &H80S
                        oBuf.Append(IntegerToHex(CODE_EXCEPTION_KEY, 2))
                    ElseIf bIsExtendKey Then
                        oBuf.Append(IntegerToHex(&HF6S, 2))
                    Else
                        oBuf.Append(IntegerToHex(CODE_STATUS_UP + CODE_ESC_MASK, 2))
                    End If
                    oBuf.Append(szDelimiter & IntegerToHex(iScanCode And &HFFS, 2))
                    lRealKeyCount = (lRealKeyCount + 2)
                Case CODE_STATUS_PRESS
                    If m_tKeys(i).lASCII = -1 Then
                        If bIsException Then
                            iScanCode = (iScanCode And &H3FS) Or &HC0S
                            oBuf.Append(IntegerToHex(CODE_EXCEPTION_KEY, 2))
                        ElseIf bIsExtendKey Then
                            oBuf.Append(IntegerToHex(&HF7S, 2))
                        Else
                            oBuf.Append(IntegerToHex(CODE_STATUS_PRESS + CODE_ESC_MASK, 2))
                        End If
                        oBuf.Append(szDelimiter & IntegerToHex(iScanCode And &HFFS, 2))
                        lRealKeyCount = (lRealKeyCount + 2)
                    ElseIf m_tKeys(i).lASCII >= CODE_ESC_MASK Then
                        oBuf.Append(IntegerToHex(CODE_ESC_MASK, 2))
                        oBuf.Append(szDelimiter & IntegerToHex(m_tKeys(i).lASCII And &HFFS, 2))
                        lRealKeyCount = (lRealKeyCount + 2)
                    Else
                        oBuf.Append(IntegerToHex(m_tKeys(i).lASCII And &HFFS, 2))
                        lRealKeyCount = (lRealKeyCount + 1)
                    End If

            End Select

            If m_lMaxLength > 0 Then
                If lRealKeyCount >= m_lMaxLength Then
                    Exit For
                End If
            End If

        Next

        If lRealKeyCount < m_lMaxLength OrElse m_lMaxLength = 0 Then
            If m_bIsFixValueLength AndAlso m_lMaxLength > 0 Then
                For i = lRealKeyCount To (m_lMaxLength - 1)
                    If lDelimiterLength > 0 Then
                        oBuf.Append(szDelimiter)
                    End If
                    oBuf.Append("FF")
                Next
            Else
                If lDelimiterLength > 0 Then
                    oBuf.Append(szDelimiter)
                End If
                oBuf.Append("FF")
            End If
        End If

        ' Every item was prefixed, so dropping one delimiter from the front leaves delimiters only
        ' between items.
        If lDelimiterLength > 0 Then
            oBuf.Remove(0, lDelimiterLength)
        End If

        ToHexString = oBuf.ToString

    End Function

    ''' <summary>
    ''' Encodes the entries as the byte stream SetValues reads. A character below &amp;HF0 is one
    ''' raw byte, and a character at or above &amp;HF0 is &amp;HF0 followed by the byte. A key event
    ''' is a mark byte, &amp;HF1 down, &amp;HF2 up or &amp;HF3 press with &amp;H4 added for an
    ''' extended key, followed by the low byte of the scan code. The stream ends with &amp;HFF
    ''' unless MaxLength is reached, and with IsFixValueLength it is padded with &amp;HFF to exactly
    ''' MaxLength. Example with set 1: down of &amp;H11D, character a, up of &amp;H11D gives F5 1D
    ''' 61 F6 1D FF.
    ''' </summary>
    Public Function GetValues() As Byte()

        Dim i As Integer
        Dim bValueBytes() As Byte
        Dim lValueLength As Integer
        Dim iScanCode As Integer
        Dim bIsExtendKey As Boolean
        Dim bIsException As Boolean

        ' Two bytes per entry plus one terminator is the most any entry list needs.
        ReDim bValueBytes((m_lKeyTableCount * 2))

        lValueLength = 0

        For i = 0 To (m_lKeyTableCount - 1)

            iScanCode = m_tKeys(i).lScanCode

            If m_lKeyCodeType = KeyCodeTypeConstants.KeyCodeHID Then
                iScanCode = ScanCode1ToHID(IntegerToShort(iScanCode))

            ElseIf m_lKeyCodeType = KeyCodeTypeConstants.KeyCodeSet2 Then
                iScanCode = ScanCode1To2(IntegerToShort(iScanCode))

            End If

            bIsExtendKey = False
            bIsException = False

            ' The extended flag and the Print Screen/Pause exception apply only to set-1 and set-2
            ' output; HID codes are written as they are.
            If m_lKeyCodeType <> KeyCodeTypeConstants.KeyCodeHID Then

                If (iScanCode And SCAN_CODE1_EXTENDED_MASK) <> 0 Then
                    bIsExtendKey = True
                End If

                ' Print Screen and Pause are recognised by virtual key, not scan code, and
                ' replaced by exception codes 1 and 0.
                Select Case m_tKeys(i).lVirtualKey
                    Case VK_SNAPSHOT
                        bIsException = True
                        iScanCode = EXCEPTION_KEY_SNAPSHOT
                    Case VK_PAUSE
                        bIsException = True
                        iScanCode = EXCEPTION_KEY_PAUSE
                End Select
            End If


            Select Case m_tKeys(i).lStatus
                Case CODE_STATUS_DOWN
                    ' The status goes into the top two bits of the code byte, &H40 down, &H80 up,
                    ' &HC0 press, with 1 or 0 below; Print Screen up is F4 81.
                    If bIsException Then
                        bValueBytes(lValueLength) = CODE_EXCEPTION_KEY
                        iScanCode = (iScanCode And &H3FS) Or &H40S
                    Else
                        bValueBytes(lValueLength) = (CODE_STATUS_DOWN + CODE_ESC_MASK)
                        If bIsExtendKey Then
                            bValueBytes(lValueLength) = (bValueBytes(lValueLength) Or CODE_EXTENDED_KEY)
                        End If
                    End If
                    lValueLength = lValueLength + 1
                    bValueBytes(lValueLength) = CByte(iScanCode And CODE_END_OF_CODE)
                    lValueLength = lValueLength + 1
                Case CODE_STATUS_UP
                    If bIsException Then
                        bValueBytes(lValueLength) = CODE_EXCEPTION_KEY
                        iScanCode = (iScanCode And &H3FS) Or &H80S
                    Else
                        bValueBytes(lValueLength) = (CODE_STATUS_UP + CODE_ESC_MASK)
                        If bIsExtendKey Then
                            bValueBytes(lValueLength) = (bValueBytes(lValueLength) Or CODE_EXTENDED_KEY)
                        End If
                    End If
                    lValueLength = lValueLength + 1
                    bValueBytes(lValueLength) = CByte(iScanCode And CODE_END_OF_CODE)
                    lValueLength = lValueLength + 1
                Case CODE_STATUS_PRESS
                    If m_tKeys(i).lASCII = -1 Then
                        If bIsException Then
                            bValueBytes(lValueLength) = CODE_EXCEPTION_KEY
                            iScanCode = (iScanCode And &H3FS) Or &HC0S
                        Else
                            bValueBytes(lValueLength) = (CODE_STATUS_PRESS + CODE_ESC_MASK)
                            If bIsExtendKey Then
                                bValueBytes(lValueLength) = (bValueBytes(lValueLength) Or CODE_EXTENDED_KEY)
                            End If
                        End If
                        lValueLength = lValueLength + 1
                        bValueBytes(lValueLength) = CByte((iScanCode And CODE_END_OF_CODE))
                        lValueLength = lValueLength + 1
                    ElseIf m_tKeys(i).lASCII >= CODE_ESC_MASK Then
                        bValueBytes(lValueLength) = CODE_ESC_MASK
                        lValueLength = lValueLength + 1
                        bValueBytes(lValueLength) = CByte((m_tKeys(i).lASCII And CODE_END_OF_CODE))
                        lValueLength = lValueLength + 1
                    Else
                        bValueBytes(lValueLength) = CByte((m_tKeys(i).lASCII And CODE_END_OF_CODE))
                        lValueLength = lValueLength + 1
                    End If
                Case Else
                    bValueBytes(lValueLength) = CByte((m_tKeys(i).lASCII And CODE_END_OF_CODE))
                    lValueLength = lValueLength + 1

            End Select

            ' The loop stops at the first entry that brings the length to MaxLength or beyond, and
            ' no terminator follows then.
            If m_lMaxLength > 0 Then
                If lValueLength >= m_lMaxLength Then
                    Exit For
                End If
            End If

        Next

        If lValueLength > 0 Then

            If lValueLength < m_lMaxLength OrElse m_lMaxLength = 0 Then
                If m_bIsFixValueLength AndAlso m_lMaxLength > 0 Then
                    ReDim Preserve bValueBytes(0 To (m_lMaxLength - 1))
                    For i = lValueLength To m_lMaxLength - 1
                        bValueBytes(i) = CODE_END_OF_CODE
                    Next
                Else
                    ReDim Preserve bValueBytes(0 To lValueLength)
                    bValueBytes(lValueLength) = CODE_END_OF_CODE
                End If
            Else
                ReDim Preserve bValueBytes(0 To (lValueLength - 1))
            End If

        Else

            ' An empty list gives MaxLength bytes of &HFF or a single &HFF, never an empty array.
            If m_bIsFixValueLength AndAlso m_lMaxLength > 0 Then
                ReDim bValueBytes(0 To (m_lMaxLength - 1))
                For i = lValueLength To m_lMaxLength - 1
                    bValueBytes(i) = CODE_END_OF_CODE
                Next
            Else
                ReDim bValueBytes(0)
                bValueBytes(0) = CODE_END_OF_CODE
            End If

        End If


        GetValues = bValueBytes

    End Function

    ''' <summary>
    ''' Replaces all entries with those decoded from a GetValues-style stream. Bytes below &amp;HF0
    ''' are characters, &amp;HFF ends the input, and any other byte is a mark for the next byte.
    ''' Scan codes are converted to set 1 for storage and virtual keys are looked up from them.
    ''' Nothing or an empty array leaves an empty list.
    ''' </summary>
    Public Sub SetValues(ByVal bValueBytes() As Byte)


        Dim i As Integer
        Dim lEscMark As Integer
        Dim lNowKeyTableIndex As Integer
        Dim lScanCode As Integer
        Dim bIsExtendKey As Boolean
        Dim bIsException As Boolean
        Dim lBytesSize As Integer


        lBytesSize = BytesSize(bValueBytes)
        ' Every entry consumes at least one byte, so as many slots as bytes suffice; the old
        ' entries are discarded anyway.
        If (lBytesSize >= UBound(m_tKeys)) Then
            ReDim m_tKeys(0 To (lBytesSize - 1))
        End If
        m_lKeyTableCount = 0

        lEscMark = -1

        For i = 0 To (lBytesSize - 1)
            If lEscMark = -1 Then
                If bValueBytes(i) < CODE_ESC_MASK Then
                    ' Text
                    lNowKeyTableIndex = m_lKeyTableCount
                    With m_tKeys(lNowKeyTableIndex)
                        .bKeyFlag = 0
                        .lASCII = bValueBytes(i)
                        .lOriginalASCII = .lASCII
                        .lScanCode = 0
                        .lStatus = CODE_STATUS_PRESS
                        .lVirtualKey = 0
                        .szName = ToASCIIName(bValueBytes(i))
                    End With
                    m_lKeyTableCount = (m_lKeyTableCount + 1)
                ElseIf bValueBytes(i) = CODE_END_OF_CODE Then
                    ' End of Bytes.
                    Exit For
                Else
                    lEscMark = bValueBytes(i)
                End If
            Else
                bIsExtendKey = False
                bIsException = False
                If m_lKeyCodeType <> KeyCodeTypeConstants.KeyCodeHID Then
                    If (lEscMark And CODE_EXTENDED_KEY) <> 0 Then
                        ' &HF4 has the extended bit set, so it must be told apart before the bit
                        ' is read as extended. For HID no mark is treated as extended or
                        ' exceptional.
                        If lEscMark = CODE_EXCEPTION_KEY Then
                            bIsException = True
                        Else
                            bIsExtendKey = True
                            lEscMark = (lEscMark And CODE_KEY_STATUS_MASK)
                        End If
                    End If
                End If

                ' After masking, mark &HF0 gives status 0, meaning the next byte is a literal
                ' character; this is how characters at or above &HF0 are carried.
                lEscMark = (lEscMark And CODE_STATUS_MASK)
                If lEscMark = CODE_STATUS_ASCII Then
                    ' Text
                    lNowKeyTableIndex = m_lKeyTableCount
                    With m_tKeys(lNowKeyTableIndex)
                        .bKeyFlag = 0
                        .lASCII = bValueBytes(i)
                        .lOriginalASCII = .lASCII
                        .lScanCode = 0
                        .lStatus = CODE_STATUS_PRESS
                        .lVirtualKey = 0
                        .szName = ToASCIIName(bValueBytes(i))
                    End With
                    m_lKeyTableCount = (m_lKeyTableCount + 1)
                Else
                    lScanCode = bValueBytes(i)
                    lNowKeyTableIndex = m_lKeyTableCount
                    With m_tKeys(lNowKeyTableIndex)
                        .bKeyFlag = 0
                        .lASCII = -1
                        .lOriginalASCII = .lASCII
                        .lScanCode = lScanCode
                        If bIsExtendKey Then
                            ' Source Set=1: The system provided extended scan code.
                            .lScanCode = (.lScanCode Or SCAN_CODE1_EXTENDED_MASK)
                        ElseIf bIsException Then
                            ' Key-Codes Set=1: The user defined exception scan-codes.
                            ' Key-Codes Set=2: The system defined exception scan-codes.
                            lEscMark = (.lScanCode >> 6)
                            ' The top two bits give the status and the low six bits pick the key:
                            ' F4 41 is a Print Screen down, F4 C0 a Pause press.
                            Select Case (.lScanCode And &H3FS)
                                Case EXCEPTION_KEY_SNAPSHOT
                                    .lScanCode = SCAN_CODE1_SNAPSHOT
                                    .lVirtualKey = VK_SNAPSHOT
                                Case EXCEPTION_KEY_PAUSE
                                    .lScanCode = SCAN_CODE1_PAUSE
                                    .lVirtualKey = VK_PAUSE
                            End Select
                        End If
                        If Not bIsException Then
                            Select Case m_lKeyCodeType
                                Case KeyCodeTypeConstants.KeyCodeHID
                                    ' Key-Codes Set=3: The system defined Scan-Codes.
                                    .lScanCode = HIDToScanCode1(CShort(.lScanCode)) And &HFFFF
                                Case KeyCodeTypeConstants.KeyCodeSet2
                                    ' Key-Codes Set=2: The system defined Scan-Codes.
                                    .lScanCode = ScanCode2To1(CShort(.lScanCode)) And &HFFFF
                                Case Else
                                    ' Do nothing.
                            End Select
                            ' Pause maps straight to VK_PAUSE; other codes pass through
                            ' TableSet1ToSysSet1 first because the table and the system use
                            ' different codes for Num Lock and Pause.
                            If .lScanCode = SCAN_CODE1_PAUSE Then
                                .lVirtualKey = VK_PAUSE
                            Else
                                .lVirtualKey = ScanCode1ToVirtualKey(TableSet1ToSysSet1(.lScanCode))
                            End If
                        End If
                        .lStatus = lEscMark
                        .szName = GetKeyName(IntegerToShort(.lScanCode), False)
                    End With
                    m_lKeyTableCount = m_lKeyTableCount + 1
                End If
                lEscMark = -1
            End If
        Next

        With TimerChanged
            .Enabled = False
            .Enabled = True
        End With

    End Sub

    ''' <summary>
    ''' Removes one entry. When the entries on both sides are a down and an up of the same scan
    ''' code, they also collapse into one press: removing a from down x, a, up x leaves press x.
    ''' </summary>
    Private Sub RemoveKey(ByVal lIndex As Integer)

        Dim i As Integer
        Dim lLowPos As Integer
        Dim lHiPos As Integer
        Dim lMinLen As Integer

        lMinLen = 1
        lLowPos = lIndex - 1
        lHiPos = lIndex + 1

        If lLowPos >= 0 AndAlso lHiPos < m_lKeyTableCount Then
            With m_tKeys(lLowPos)
                If .lScanCode = m_tKeys(lHiPos).lScanCode Then
                    If .lStatus = CODE_STATUS_DOWN Then
                        If m_tKeys(lHiPos).lStatus = CODE_STATUS_UP Then
                            .lStatus = CODE_STATUS_PRESS
                            lMinLen = (lMinLen + 1)
                        End If
                    End If
                End If
            End With
        End If

        For i = lIndex To m_lKeyTableCount - 2
            m_tKeys(i) = m_tKeys(i + lMinLen)
        Next

        ' The count never drops by more than the number of entries from lIndex to the end.
        lLowPos = m_lKeyTableCount - lIndex
        If lMinLen > lLowPos Then
            lMinLen = lLowPos
        End If

        m_lKeyTableCount = (m_lKeyTableCount - lMinLen)

    End Sub

    ''' <summary>
    ''' Removes the newest input. A trailing down is removed alone. Otherwise, walking back, the
    ''' first press found is removed, or the first down together with its up, whichever comes first.
    ''' Afterwards trailing presses of Shift, Ctrl, Alt and Windows keys are removed too, and
    ''' CheckShiftKeys re-folds what remains.
    ''' </summary>
    Private Sub BackSpace()

        '
        ' Try to remove the last input of the this.m_tKeys(). . . 
        '

        Dim bIsOk As Boolean
        Dim bIsDone As Boolean

        Dim i As Integer
        Dim j As Integer
        Dim lIndex As Integer
        Dim lScanCode As Integer


        lIndex = (m_lKeyTableCount - 1)
        If lIndex >= 0 Then

            If m_tKeys(lIndex).lStatus = CODE_STATUS_DOWN Then

                RemoveKey(lIndex)
                bIsDone = True

            Else


                ' Try to remove Last All successful pair.
                For i = lIndex To 0 Step -1

                    If m_tKeys(i).lStatus = CODE_STATUS_PRESS Then

                        ' Remove the last Key-Pressed.
                        RemoveKey(i)

                        bIsOk = False

                        ' Change Key-Pressed to the Key-Downs.
                        For j = (i - 1) To 0 Step -1

                            ' Presses just before the removed one get their character back from
                            ' lOriginalASCII, undoing CheckShiftKeys. The walk stops at the first
                            ' entry that is not a press or never had a character.
                            If m_tKeys(j).lStatus = CODE_STATUS_PRESS Then
                                If m_tKeys(j).lOriginalASCII <> -1 Then
                                    bIsOk = True
                                    With m_tKeys(j)
                                        .lASCII = .lOriginalASCII
                                        .szName = ToASCIIName(CByte(.lASCII))
                                    End With
                                Else
                                    ' Not is OriginalASCII
                                    Exit For
                                End If
                            Else
                                ' Not PRESS Key
                                Exit For
                            End If

                        Next
                        If bIsOk Then
                            CheckShiftKeys()
                        End If

                        ' One Key-Pressed be removed.
                        bIsDone = True
                        Exit For

                    ElseIf m_tKeys(i).lStatus = CODE_STATUS_DOWN Then

                        ' If Found one the previous Key or Key-Down, try to remove him and it Pair;
                        ' If the removes was successful do exit for;

                        lScanCode = m_tKeys(i).lScanCode

                        For j = (i + 1) To (m_lKeyTableCount - 1)
                            If m_tKeys(j).lScanCode = lScanCode Then
                                ' The up is removed before its down: it sits at a higher index, so
                                ' removing it first leaves index i on the down.
                                If m_tKeys(j).lStatus = CODE_STATUS_UP Then
                                    ' Remove the KEY-PREVIOUS-UP.
                                    RemoveKey(j)
                                    ' Remove it's Key-DOWN.
                                    RemoveKey(i)
                                    bIsDone = True
                                    Exit For
                                End If
                            End If
                        Next

                        If bIsDone Then
                            Exit For
                        End If

                    End If

                Next

            End If


            '
            ' Remove All shift keys status before the Press or Down.
            ' Maybe is Ctrl+Z, Shift+2(@), or Ctrl+Alt+Insert Key Event 
            ' for move to control face to up or down in the Microsoft Access 2003.
            '

            If bIsDone Then
                For i = (m_lKeyTableCount - 1) To 0 Step -1

                    With m_tKeys(i)

                        If .lStatus <> CODE_STATUS_PRESS Then
                            Exit For
                        End If

                        Select Case .lVirtualKey

                            Case VK_LSHIFT, VK_RSHIFT, _
                                    VK_LCONTROL, VK_RCONTROL, _
                                    VK_LMENU, VK_RMENU, _
                                    VK_LWIN, VK_RWIN

                                RemoveKey(i)
                                bIsDone = True

                            Case Else
                                Exit For

                        End Select

                    End With


                Next

            Else

                'Try to remove the shift keys.
                i = (m_lKeyTableCount - 1)

                If i >= 0 Then
                    With m_tKeys(i)
                        If .lStatus = CODE_STATUS_DOWN Then
                            RemoveKey(i)
                            bIsDone = True
                        End If
                    End With
                End If

            End If

        End If

        If bIsDone Then
            CheckShiftKeys()
            With TimerChanged
                .Enabled = False
                .Enabled = True
            End With
        End If

    End Sub

    Private Function FoundScanCodeIndex(ByVal lScanCodes() As Integer, _
                                        ByVal lCount As Integer, _
                                        ByVal lFoundValue As Integer) As Integer

        Dim i As Integer
        Dim lIndex As Integer

        lIndex = -1

        For i = 0 To lCount - 1
            If lScanCodes(i) = lFoundValue Then
                lIndex = i
                Exit For
            End If
        Next

        FoundScanCodeIndex = lIndex

    End Function

    ''' <summary>
    ''' Bytes the entries take in the value, without the terminator. Each down, up, scan-code press
    ''' or character at &amp;HF0 and above takes 2, and any other character takes 1. With
    ''' bIsWithKeyUp each key still down adds 2 for the up it will get. bIsAllKeyUp is False while
    ''' downs and ups do not balance. Example: down, a, key still held gives 2 + 1 + 2 = 5.
    ''' </summary>
    Private Function CalcValueLength(ByVal bIsWithKeyUp As Boolean, _
                                     ByRef bIsAllKeyUp As Boolean) As Integer

        Dim i As Integer
        Dim lIdx As Integer
        Dim lLen As Integer
        Dim lScanCodes(0 To 15) As Integer
        Dim lDownCnt As Integer

        lLen = 0
        bIsAllKeyUp = True

        Dim lDownScanCodeUsedCount As Integer = 0

        For i = 0 To m_lKeyTableCount - 1

            With m_tKeys(i)
                Select Case .lStatus

                    Case CODE_STATUS_DOWN

                        lDownScanCodeUsedCount = lDownScanCodeUsedCount + 1

                        If bIsWithKeyUp Then
                            If lDownCnt >= UBound(lScanCodes) Then
                                ReDim Preserve lScanCodes(0 To (lDownCnt + 15))
                            End If
                            ' Slots of released keys hold -1 and are reused before the list grows.
                            lIdx = FoundScanCodeIndex(lScanCodes, lDownCnt, -1)
                            If lIdx <> -1 Then
                                lScanCodes(lIdx) = .lScanCode
                            Else
                                lScanCodes(lDownCnt) = .lScanCode
                                lDownCnt = lDownCnt + 1
                            End If
                        End If

                        lLen = lLen + 2

                    Case CODE_STATUS_UP

                        lDownScanCodeUsedCount = lDownScanCodeUsedCount - 1

                        If bIsWithKeyUp Then
                            lIdx = FoundScanCodeIndex(lScanCodes, lDownCnt, .lScanCode)
                            If lIdx <> -1 Then
                                lScanCodes(lIdx) = -1
                            End If
                        End If

                        lLen = lLen + 2

                    Case CODE_STATUS_PRESS
                        If .lASCII = -1 Then
                            lLen = lLen + 2
                        ElseIf .lASCII >= CODE_ESC_MASK Then
                            lLen = lLen + 2
                        Else
                            lLen = lLen + 1
                        End If

                    Case Else

                        bIsAllKeyUp = False

                End Select
            End With

        Next

        If lDownScanCodeUsedCount <> 0 Then
            bIsAllKeyUp = False
        End If


        If bIsWithKeyUp Then

            For i = 0 To lDownCnt - 1
                If lScanCodes(i) <> -1 Then
                    lLen = lLen + 2
                End If
            Next

        End If

        CalcValueLength = lLen

    End Function


    ''' <summary>
    ''' Reinterprets the low 16 bits as a signed Short instead of converting by value, so codes
    ''' above 32767 do not overflow: SCAN_CODE1_PAUSE, 32837 (&amp;H8045), becomes -32699.
    ''' </summary>
    Private Shared Function IntegerToShort(ByVal iValue As Integer) As Short

        Dim iShort As Short

        iShort = (iValue And &H7FFF)
        If (iValue And &H8000) <> 0 Then
            iShort = (iShort Or &H8000S)
        End If

        IntegerToShort = iShort

    End Function

    ''' <summary>
    ''' The key table and the system disagree on two set-1 codes: the table's Num Lock &amp;H45 is
    ''' the system's &amp;H145, and the table's Pause &amp;H8045 is the system's &amp;H45.
    ''' </summary>
    Private Function TableSet1ToSysSet1(ByVal lScanCode As Integer) As Integer

        If lScanCode = SCAN_CODE1_NUM_LOCK Then
            lScanCode = SCAN_CODE1_SYS_NUM_LOCK
        ElseIf lScanCode = SCAN_CODE1_PAUSE Then
            lScanCode = SCAN_CODE1_SYS_PAUSE
        End If

        TableSet1ToSysSet1 = lScanCode

    End Function

    Private Function SysSet1ToTableSet1(ByVal lScanCode As Integer) As Integer

        If lScanCode = SCAN_CODE1_SYS_NUM_LOCK Then
            lScanCode = SCAN_CODE1_NUM_LOCK
        ElseIf lScanCode = SCAN_CODE1_SYS_PAUSE Then
            lScanCode = SCAN_CODE1_PAUSE
        End If

        SysSet1ToTableSet1 = lScanCode

    End Function

#End Region

#Region "KeyCodeBox Property Wrapper"

    Public Enum ValueTypeConstants
        ValueTypeText = 0
        ValueTypeBinary = 1
    End Enum

    Public Enum KeyCodeTypeConstants
        KeyCodeHID = 0
        KeyCodeSet1 = 1
        KeyCodeSet2 = 2
    End Enum

    Public Delegate Sub OnValueChangedEventHandler(ByVal Sender As Object, ByVal e As OnValueChangedEventArgs)

    <System.Runtime.InteropServices.ProgId("OnValueChangedEventArgs_NET.OnValueChangedEventArgs")> Public NotInheritable Class OnValueChangedEventArgs
        Inherits EventArgs
        Public oSender As KeyCodeBox

        Public Sub New(ByVal oSender As KeyCodeBox)
            MyBase.New()
            Me.oSender = oSender
        End Sub
    End Class

    Public Property WordWrap() As Boolean
        Get
            WordWrap = txtView.WordWrap
        End Get
        Set(ByVal bWordWrap As Boolean)
            txtView.WordWrap = bWordWrap
            ' The window may have been recreated; m_hViewWnd must follow it.
            m_hViewWnd = txtView.Handle.ToInt32
        End Set
    End Property

    ''' <summary>
    ''' Both directions use the current KeyCodeType, so the same text gives different bytes under
    ''' HID, set 1 and set 2.
    ''' </summary>
    Public Property TextWithKeyCode() As String
        Get
            'Returns a String value . . .
            TextWithKeyCode = KeyCodeBox.TextWithKeyCodeToString(m_lKeyCodeType, _
                                                                 GetValues)
        End Get
        Set(ByVal szTextWithKeyCode As String)
            Call SetValues(KeyCodeBox.TextWithKeyCodeToBytes(m_lKeyCodeType, _
                                                             szTextWithKeyCode))
        End Set
    End Property

    ''' <summary>
    ''' Renders a byte stream as tagged text for display. Characters appear as themselves and
    ''' multi-letter character names as &lt;name&gt;. Key events appear as {+name} down, {-name} up
    ''' and {name} press. A literal &lt; or { is held in bConCharFlag together with the single
    ''' characters after it until a tag character arrives.
    ''' </summary>
    Public Shared Function TextWithKeyCodeToString(ByVal iKeyCodeType As KeyCodeTypeConstants, _
                                                   ByVal bTextWithKeyCodes() As Byte) As String

        ' To String for only read.

        Dim bIsExtend As Boolean
        Dim bIsException As Boolean
        Dim bConCharFlag As Char
        Dim lScanCode As Integer
        Dim lActivity As Integer
        Dim lDataLen As Integer
        Dim lCurCode As Integer
        Dim bCurCode As Integer
        Dim szName As String
        Dim oSBTemp As StringBuilder
        Dim oRet As StringBuilder = New StringBuilder

        oSBTemp = New StringBuilder
        lDataLen = KeyCodeBox.BytesSize(bTextWithKeyCodes)
        bCurCode = -1
        bConCharFlag = ChrW(0)

        For lCurCode = 0 To lDataLen - 1

            ' 0=ASCII, 1=Down, 2=UP, 3=PRESS
            lActivity = -1
            szName = Nothing

            If bCurCode = -1 Then

                If bTextWithKeyCodes(lCurCode) < CODE_ESC_MASK Then

                    szName = ToASCIIName(bTextWithKeyCodes(lCurCode))
                    lActivity = CODE_STATUS_ASCII

                Else

                    If bTextWithKeyCodes(lCurCode) = CODE_END_OF_CODE Then
                        Exit For
                    Else
                        bCurCode = bTextWithKeyCodes(lCurCode)
                    End If

                End If

            Else

                bIsExtend = False
                bIsException = False

                ' Get Extend Key Flag In the bCurCode.

                If iKeyCodeType <> KeyCodeTypeConstants.KeyCodeHID Then

                    If (bCurCode And CODE_EXTENDED_KEY) <> 0 Then
                        ' Same mark rules as SetValues: &HF4 is the exception mark, any other mark
                        ' with &H4 is extended, and HID ignores both.
                        If bCurCode = CODE_EXCEPTION_KEY Then
                            bIsException = True
                        Else
                            bIsExtend = True
                            bCurCode = (bCurCode And CODE_KEY_STATUS_MASK)
                        End If
                    End If

                End If


                bCurCode = (bCurCode And CODE_STATUS_MASK)

                If bCurCode = CODE_STATUS_ASCII Then

                    ' The KeyCode is a Text.

                    szName = ToASCIIName(bTextWithKeyCodes(lCurCode))
                    lActivity = CODE_STATUS_ASCII

                Else

                    ' The KeyCode is a Key.

                    lScanCode = bTextWithKeyCodes(lCurCode)

                    If bIsException Then
                        ' Key-Codes Set=1: The user defined exception scan-codes.
                        ' Key-Codes Set=2: The system defined exception scan-codes.
                        bCurCode = lScanCode >> 6
                        ' Exception byte: the top two bits give the status, and the low six bits
                        ' are 1 for Print Screen or 0 for Pause.
                        Select Case lScanCode And &H3FS
                            Case EXCEPTION_KEY_SNAPSHOT
                                lScanCode = SCAN_CODE1_SNAPSHOT
                            Case EXCEPTION_KEY_PAUSE
                                lScanCode = SCAN_CODE1_PAUSE
                        End Select
                    Else
                        Select Case iKeyCodeType
                            Case KeyCodeTypeConstants.KeyCodeHID
                                ' Key-Codes Set=3: The system defined Scan-Codes.
                                lScanCode = HIDToScanCode1(CShort(lScanCode)) And &HFFFF
                            Case KeyCodeTypeConstants.KeyCodeSet2
                                ' Key-Codes Set=2: The system defined Scan-Codes.
                                lScanCode = ScanCode2To1(CShort(lScanCode)) And &HFFFF
                            Case Else
                                ' Do nothing.
                        End Select
                        ' The extended flag came from the mark byte, so it is added back after the
                        ' scan byte is converted.
                        If bIsExtend Then
                            ' Source Set=1: The system provided extended scan code.
                            lScanCode = (lScanCode Or SCAN_CODE1_EXTENDED_MASK)
                        End If
                    End If

                    szName = GetKeyName(IntegerToShort(lScanCode), False)
                    lActivity = bCurCode

                End If

                bCurCode = -1

            End If

            Select Case lActivity
                Case CODE_STATUS_ASCII
                    If Not szName Is Nothing Then
                        If szName.Length > 1 Then
                            szName = "<" & szName & ">"
                        End If
                    End If
                Case CODE_STATUS_DOWN
                    szName = "{+" & szName & "}"
                Case CODE_STATUS_UP
                    szName = "{-" & szName & "}"
                Case CODE_STATUS_PRESS
                    szName = "{" & szName & "}"
            End Select

            If Not szName Is Nothing Then

                If szName.Length = 1 Then

                    If bConCharFlag <> ChrW(0) Then
                        ' Only one of the tag characters ends the held run; any other single
                        ' character joins the text after the held opener.
                        If InStr("<>{}", _
                                 szName) > 0 Then
                            Dim szCode As String
                            Dim lTmpCode As Integer

                            szCode = Nothing

                            With oSBTemp
                                If .Length > 0 Then
                                    szCode = .ToString
                                    .Remove(0, .Length)
                                End If
                            End With
                            oRet.Append(bConCharFlag)

                            ' The opener is written a second time only when the run closes with
                            ' its matching character and the enclosed text is a known
                            ' control-character or key name.
                            If szName = ">" AndAlso bConCharFlag = "<" Then
                                lTmpCode = ASCIICtrlNameToCode(szCode)
                                If lTmpCode <> -1 Then
                                    oRet.Append(bConCharFlag)
                                End If
                            ElseIf szName = "}" AndAlso bConCharFlag = "{" Then
                                lTmpCode = FindKeyNameScanCode1(szCode)
                                If lTmpCode <> -1 Then
                                    oRet.Append(bConCharFlag)
                                End If
                            End If

                            If Not szCode Is Nothing AndAlso szCode.Length > 0 Then
                                oRet.Append(szCode)
                            End If

                            Select Case szName
                                Case "<", "{"
                                    bConCharFlag = CChar(szName)
                                Case Else
                                    oRet.Append(szName)
                                    bConCharFlag = ChrW(0)
                            End Select

                        Else
                            oSBTemp.Append(szName)
                        End If
                    Else
                        Select Case szName
                            Case "<", "{"
                                bConCharFlag = CChar(szName)
                            Case Else
                                oRet.Append(szName)
                        End Select
                    End If
                Else
                    ' A multi-letter name ends any held run, which is written out as plain text
                    ' before it.
                    If bConCharFlag <> ChrW(0) Then
                        oRet.Append(bConCharFlag)
                        With oSBTemp
                            If .Length <> 0 Then
                                oRet.Append(.ToString)
                                .Remove(0, .Length)
                            End If
                        End With
                        bConCharFlag = ChrW(0)
                    End If
                    oRet.Append(szName)
                End If

            End If

        Next

        ' A run still open at the end of the input is written as plain text.
        If bConCharFlag <> ChrW(0) Then
            oRet.Append(bConCharFlag)
            With oSBTemp
                oRet.Append(.ToString)
                .Remove(0, .Length)
            End With
            bConCharFlag = ChrW(0)
        End If

        Return oRet.ToString
    End Function

    '
    ' Description:
    ' If is Raise Input-Error, Not changed this.m_tKeys()!
    '
    Public Shared Function TextWithKeyCodeToBytes(ByVal iKeyCodeType As KeyCodeTypeConstants, _
                                                  ByVal szTextWithKeyCode As String) As Byte()

        ' High-Level API:
        ' Create a Bytes Array for SetValues(ByVal bValueBytes() As Byte).

        Dim bIsConcat As Boolean
        Dim bFlagCode As Char
        Dim lKeyActivity As Integer
        Dim lScanCode As Integer
        Dim lLen As Integer
        Dim bBytes() As Byte
        Dim lByteIdx As Integer
        Dim lCurCode As Integer
        Dim sLastTag As Char
        Dim sbTag As StringBuilder = New StringBuilder
        Dim szTag As String

        ' Nothing or an empty string returns Nothing, not a terminated array; SetValues treats
        ' Nothing as an empty list.
        bBytes = Nothing

        If Not szTextWithKeyCode Is Nothing Then
            lLen = szTextWithKeyCode.Length
        Else
            lLen = 0
        End If

        If lLen > 0 Then

            ' Starts with one slot per character plus the terminator and grows by 16 when more is
            ' needed.
            ReDim Preserve bBytes(0 To lLen)
            bFlagCode = ChrW(0)
            lByteIdx = 0

            For lCurCode = 0 To lLen - 1

                bIsConcat = False
                lScanCode = -1
                szTag = Nothing
                sLastTag = szTextWithKeyCode.Chars(lCurCode)

                ' Inside a tag opened by < or {, characters collect in sbTag until a closer.
                If bFlagCode <> ChrW(0) Then

                    Select Case sLastTag

                        '  {}|<>
                        Case "<"c, "{"c
                            bIsConcat = True
                            ' Directly after an opener the first one stays held, so both are
                            ' written below as text.
                            If sbTag.Length <> 0 Then
                                ' New <<TAG>>.
                                bFlagCode = sLastTag
                            End If

                        ' A closing > resolves the collected text as a control-character name.
                        ' When that gives -1, the text is emitted below as literal characters.
                        Case ">"c
                            bIsConcat = True
                            If bFlagCode = "<"c Then
                                lKeyActivity = CODE_STATUS_ASCII
                                szTag = sbTag.ToString
                                lScanCode = ASCIICtrlNameToCode(szTag)
                            End If

                        Case "}"c
                            bIsConcat = True
                            If bFlagCode = "{"c Then
                                lKeyActivity = CODE_STATUS_PRESS
                                szTag = sbTag.ToString
                                ' A leading + or - marks down or up only when more follows, so {+}
                                ' and {-} look up the names + and - as presses.
                                If szTag.Length > 1 Then
                                    If szTag.StartsWith("+") Then
                                        lKeyActivity = CODE_STATUS_DOWN
                                    ElseIf szTag.StartsWith("-") Then
                                        lKeyActivity = CODE_STATUS_UP
                                    End If
                                End If
                                If lKeyActivity <> CODE_STATUS_PRESS Then
                                    szTag = Mid(szTag, 2)
                                End If
                                ' Only a found code is read as unsigned (Pause's &H8045); -1 stays -1.
                                lScanCode = FindKeyNameScanCode1(szTag)
                                If lScanCode <> -1 Then
                                    lScanCode = lScanCode And &HFFFF
                                End If
                            Else
                                bIsConcat = True
                            End If

                        Case Else
                            sbTag.Append(sLastTag)

                    End Select

                    If lScanCode <> -1 Then
                        With sbTag
                            .Remove(0, .Length)
                        End With
                        If lByteIdx >= bBytes.Length Then
                            ReDim Preserve bBytes(0 To (lByteIdx + 15))
                        End If

                        Select Case iKeyCodeType
                            Case KeyCodeTypeConstants.KeyCodeHID
                                ' Key-Codes Set=3: The system defined exception scan-codes.
                                ' None.
                            Case Else
                                ' Key-Codes Set=1: The user defined exception scan-codes.
                                ' Key-Codes Set=2: The system defined exception scan-codes.
                                Select Case lScanCode
                                    ' Pause always encodes as F4 C0, a press, whatever prefix it
                                    ' had. Print Screen keeps its status in the top two bits, so a
                                    ' down gives F4 41.
                                    Case SCAN_CODE1_PAUSE
                                        lScanCode = &HC0
                                        lKeyActivity = CODE_EXCEPTION_KEY
                                    Case SCAN_CODE1_SNAPSHOT
                                        lScanCode = ((lKeyActivity And CODE_KEY_STATUS_MASK) << 6) Or EXCEPTION_KEY_SNAPSHOT
                                        lKeyActivity = CODE_EXCEPTION_KEY
                                End Select
                        End Select

                        If lKeyActivity <> CODE_EXCEPTION_KEY Then

                            ' A control character from <name> is no scan code and is never converted.
                            Select Case If(lKeyActivity = CODE_STATUS_ASCII, KeyCodeTypeConstants.KeyCodeSet1, iKeyCodeType)
                                Case KeyCodeTypeConstants.KeyCodeHID
                                    ' Key-Codes Set=3: The system defined Scan-Codes.
                                    lScanCode = ScanCode1ToHID(CShort(lScanCode))
                                Case KeyCodeTypeConstants.KeyCodeSet2
                                    ' Key-Codes Set=2: The system defined Scan-Codes.
                                    lScanCode = ScanCode1To2(CShort(lScanCode))
                                Case Else
                                    ' Do nothing.
                            End Select

                            ' Ordinary key: the mark is &HF0 or'ed with the status, plus &H4 when
                            ' the code has the extended bit &H100, followed by the low byte of the
                            ' scan code. With set 1, a down of &H11D writes F5 1D.
                            lKeyActivity = lKeyActivity Or CODE_ESC_MASK
                            If (lScanCode And SCAN_CODE1_EXTENDED_MASK) <> 0 Then
                                lKeyActivity = lKeyActivity Or CODE_EXTENDED_KEY
                            End If

                        End If
                        bBytes(lByteIdx) = CByte(lKeyActivity And CODE_END_OF_CODE)
                        lByteIdx = lByteIdx + 1
                        bBytes(lByteIdx) = CByte(lScanCode And CODE_END_OF_CODE)
                        lByteIdx = lByteIdx + 1
                        bFlagCode = ChrW(0)
                        bIsConcat = False
                    Else
                        ' When nothing was resolved, the current bFlagCode is emitted first, then
                        ' the collected characters, and then the character just read.
                        If bIsConcat Then
                            sbTag.Append(sLastTag)
                            sLastTag = bFlagCode
                            bFlagCode = ChrW(0)
                        End If
                    End If

                Else

                    Select Case sLastTag
                        Case "<"c, "{"c
                            bFlagCode = sLastTag

                        Case Else
                            ' Outside a tag every other character becomes one literal byte through
                            ' Asc.
                            bIsConcat = True
                    End Select

                End If


                If bIsConcat Then

                    Do

                        If lByteIdx >= bBytes.Length Then
                            ReDim Preserve bBytes(0 To (lByteIdx + 15))
                        End If
                        bBytes(lByteIdx) = CByte(Asc(sLastTag))
                        lByteIdx = lByteIdx + 1

                        If sbTag.Length = 0 Then
                            Exit Do
                        Else
                            sLastTag = sbTag.Chars(0)
                            sbTag.Remove(0, 1)
                        End If

                    Loop

                End If

            Next

            ' A tag still open at the end is text: its opener and what followed it. Each takes
            ' a character of the input, so the bytes still fit in front of the terminator.
            If bFlagCode <> ChrW(0) Then
                For Each sLastTag In bFlagCode & sbTag.ToString
                    bBytes(lByteIdx) = CByte(Asc(sLastTag))
                    lByteIdx = lByteIdx + 1
                Next
            End If

            ' The stream always ends with &HFF, which is where SetValues stops.
            If lByteIdx >= bBytes.Length Then
                ReDim Preserve bBytes(0 To (lByteIdx))
            End If
            bBytes(lByteIdx) = CODE_END_OF_CODE

        End If

        TextWithKeyCodeToBytes = bBytes

    End Function

#End Region

End Class
