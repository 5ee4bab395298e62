''' <summary>
''' The Windows low-level keyboard hook (WH_KEYBOARD_LL) that KeyCodeBox records through. Every key
''' event is raised as KeyDown or KeyUp with the virtual key as the hook reports it, the set-1 scan
''' code with &amp;H100 added for an extended key, and the character ToAsciiEx gives for the key, or
''' -1. A handler that sets bIsHandled swallows the key; otherwise it goes on to the next hook.
''' </summary>
Friend Class KeybdHook

#Region "Windows API"

    Private Delegate Function LowLevelKeyboardProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" _
        (ByVal idHook As Integer, ByVal lpfn As LowLevelKeyboardProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr

    Private Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As IntPtr) As Boolean

    Private Declare Function CallNextHookEx Lib "user32" _
        (ByVal hHook As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Declare Function GetKeyboardState Lib "user32" (ByRef pbKeyState As Byte) As Boolean

    Private Declare Function ToAsciiEx Lib "user32" (ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByRef lpKeyState As Byte, ByRef lpChar As Integer, ByVal uFlags As Integer, ByVal dwhkl As Integer) As Integer

    ''' <summary>
    ''' What lParam points to for each key event of a low-level keyboard hook.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure KBDLLHOOKSTRUCT
        Public vkCode As Integer
        Public scanCode As Integer
        Public flags As Integer
        Public time As Integer
        Public dwExtraInfo As IntPtr
    End Structure

    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const HC_ACTION As Integer = 0
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const WM_SYSKEYUP As Integer = &H105
    Private Const LLKHF_EXTENDED As Integer = &H1

    Private Const VK_SHIFT As Integer = &H10
    Private Const VK_CONTROL As Integer = &H11
    Private Const VK_MENU As Integer = &H12
    Private Const VK_CAPITAL As Integer = &H14
    Private Const VK_NUMLOCK As Integer = &H90
    Private Const VK_SCROLL As Integer = &H91
    Private Const VK_LSHIFT As Integer = &HA0
    Private Const VK_RSHIFT As Integer = &HA1
    Private Const VK_LCONTROL As Integer = &HA2
    Private Const VK_RCONTROL As Integer = &HA3
    Private Const VK_LMENU As Integer = &HA4
    Private Const VK_RMENU As Integer = &HA5

    Private Const SCAN_CODE1_EXTENDED_MASK As Integer = &H100

#End Region

#Region "Private Variables"

    Private m_hHook As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Held here so the delegate handed to user32 stays alive while the hook is installed.
    ''' </summary>
    Private m_oHookProc As LowLevelKeyboardProc

    ''' <summary>
    ''' The hook's own key state: &amp;H80 while a key is held, bit &amp;H1 the toggle of Caps
    ''' Lock, Num Lock and Scroll Lock.
    ''' </summary>
    Private m_bKeyStates(255) As Byte

#End Region

#Region "Public Events And Functions"

    Public Event KeyDown(ByRef bIsHandled As Boolean, ByVal iVKeyCode As Short, ByVal iScanCode As Short, ByVal lASCII As Integer)

    Public Event KeyUp(ByRef bIsHandled As Boolean, ByVal iVKeyCode As Short, ByVal iScanCode As Short, ByVal lASCII As Integer)

    ''' <summary>
    ''' Installs the hook; while it is installed a second call installs nothing.
    ''' </summary>
    Public Sub HookKeyboard()
        If m_hHook = IntPtr.Zero Then
            m_oHookProc = New LowLevelKeyboardProc(AddressOf KeyboardHookProc)
            m_hHook = SetWindowsHookEx(WH_KEYBOARD_LL, m_oHookProc, Marshal.GetHINSTANCE(GetType(KeybdHook).Module), 0)
        End If
    End Sub

    Public Sub UnHookKeyboard()
        If m_hHook <> IntPtr.Zero Then
            UnhookWindowsHookEx(m_hHook)
            m_hHook = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Takes the current key state from Windows, so keys already held and the lock toggles are
    ''' right from the first event.
    ''' </summary>
    Public Sub SetFocus()
        GetKeyboardState(m_bKeyStates(0))
    End Sub

    Public Function GetKeyState(ByVal lVirtualKey As Integer) As Byte
        GetKeyState = m_bKeyStates(lVirtualKey And &HFF)
    End Function

    ''' <summary>
    ''' The held modifiers in the bits GetASCIIKeyShift returns: KB_FLAG_SHIFT, KB_FLAG_CTRL and
    ''' KB_FLAG_ALT.
    ''' </summary>
    Public Function GetShiftKeysDownFlag() As Integer

        Dim lFlag As Integer = 0

        If GetKeyState(VK_SHIFT) >= 128 Then
            lFlag = lFlag Or KB_FLAG_SHIFT
        End If
        If GetKeyState(VK_CONTROL) >= 128 Then
            lFlag = lFlag Or KB_FLAG_CTRL
        End If
        If GetKeyState(VK_MENU) >= 128 Then
            lFlag = lFlag Or KB_FLAG_ALT
        End If

        GetShiftKeysDownFlag = lFlag

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' The handlers see the key state as it was before this event; it is updated afterwards.
    ''' </summary>
    Private Function KeyboardHookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

        If nCode = HC_ACTION Then

            Dim tKey As KBDLLHOOKSTRUCT = CType(Marshal.PtrToStructure(lParam, GetType(KBDLLHOOKSTRUCT)), KBDLLHOOKSTRUCT)
            Dim bIsHandled As Boolean = False
            Dim lChar As Integer = 0
            Dim lASCII As Integer = -1
            Dim iVKeyCode As Short = CShort(tKey.vkCode And &HFF)
            Dim iScanCode As Short = CShort(tKey.scanCode And &HFF)

            If (tKey.flags And LLKHF_EXTENDED) <> 0 Then
                iScanCode = iScanCode Or SCAN_CODE1_EXTENDED_MASK
            End If

            If ToAsciiEx(tKey.vkCode, tKey.scanCode, m_bKeyStates(0), lChar, 0, GetCurrentKeyLayout()) = 1 Then
                lASCII = lChar And &HFF
            End If

            Select Case wParam.ToInt32
                Case WM_KEYDOWN, WM_SYSKEYDOWN
                    RaiseEvent KeyDown(bIsHandled, iVKeyCode, iScanCode, lASCII)
                    UpdateKeyState(iVKeyCode, True)
                Case WM_KEYUP, WM_SYSKEYUP
                    RaiseEvent KeyUp(bIsHandled, iVKeyCode, iScanCode, lASCII)
                    UpdateKeyState(iVKeyCode, False)
            End Select

            If bIsHandled Then
                Return New IntPtr(1)
            End If

        End If

        Return CallNextHookEx(m_hHook, nCode, wParam, lParam)

    End Function

    ''' <summary>
    ''' A down flips the toggle of a lock key that was up; a left or right modifier also sets the
    ''' generic VK_SHIFT, VK_CONTROL or VK_MENU while either side is held.
    ''' </summary>
    Private Sub UpdateKeyState(ByVal lVirtualKey As Integer, ByVal bIsDown As Boolean)

        If bIsDown Then
            Select Case lVirtualKey
                Case VK_CAPITAL, VK_NUMLOCK, VK_SCROLL
                    If m_bKeyStates(lVirtualKey) < 128 Then
                        m_bKeyStates(lVirtualKey) = m_bKeyStates(lVirtualKey) Xor CByte(1)
                    End If
            End Select
            m_bKeyStates(lVirtualKey) = m_bKeyStates(lVirtualKey) Or CByte(&H80)
        Else
            m_bKeyStates(lVirtualKey) = m_bKeyStates(lVirtualKey) And CByte(&H7F)
        End If

        Select Case lVirtualKey
            Case VK_LSHIFT, VK_RSHIFT
                m_bKeyStates(VK_SHIFT) = (m_bKeyStates(VK_LSHIFT) Or m_bKeyStates(VK_RSHIFT)) And CByte(&H80)
            Case VK_LCONTROL, VK_RCONTROL
                m_bKeyStates(VK_CONTROL) = (m_bKeyStates(VK_LCONTROL) Or m_bKeyStates(VK_RCONTROL)) And CByte(&H80)
            Case VK_LMENU, VK_RMENU
                m_bKeyStates(VK_MENU) = (m_bKeyStates(VK_LMENU) Or m_bKeyStates(VK_RMENU)) And CByte(&H80)
        End Select

    End Sub

#End Region

End Class
