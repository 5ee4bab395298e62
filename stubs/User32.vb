' Stand-in for Windows' user32, so that KeyCodeBox runs on Linux under Mono. This is not Windows:
' it is the managed half of libuser32.so (user32.c), whose exports hand their arguments to the
' functions of the same name here, and it holds only what KeyCodeBox, its KeybdHook and its tests
' call. One keyboard layout, US English. Key input: a WH_KEYBOARD_LL hook receives the keys that
' reach the WinForms windows of the program (a message filter) and those that keybd_event sends.
Public Module User32

    Public Delegate Function HookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Structure KBDLLHOOKSTRUCT
        Public vkCode As Integer
        Public scanCode As Integer
        Public flags As Integer
        Public time As Integer
        Public dwExtraInfo As IntPtr
    End Structure

    Private Class HookItem
        Public hHook As IntPtr
        ''' <summary>Mono hands back the caller's own delegate for a pointer it made from one.</summary>
        Public oProc As [Delegate]
    End Class

    Private Const HKL_US As Integer = &H4090409
    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_CHAR As Integer = &H102
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const WM_SYSKEYUP As Integer = &H105
    Private Const WM_SYSCHAR As Integer = &H106
    Private Const LLKHF_EXTENDED As Integer = &H1
    Private Const LLKHF_ALTDOWN As Integer = &H20
    Private Const LLKHF_UP As Integer = &H80
    Private Const KEYEVENTF_EXTENDEDKEY As Integer = &H1
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    Private Const VK_SHIFT As Integer = &H10
    Private Const VK_CONTROL As Integer = &H11
    Private Const VK_MENU As Integer = &H12
    Private Const VK_CAPITAL As Integer = &H14
    Private Const VK_NUMLOCK As Integer = &H90
    Private Const VK_SCROLL As Integer = &H91

    ''' <summary>Keys of the US layout: set-1 scan code (&amp;H100 extended), virtual key, name.</summary>
    Private ReadOnly m_oKeys As New List(Of Object())
    ''' <summary>Characters in the order VkKeyScan searches: virtual key, Caps Lock applies,
    ''' then the character with no modifier, Shift, Ctrl and Shift+Ctrl (-1 for none).</summary>
    Private ReadOnly m_oChars As New List(Of Integer())
    Private ReadOnly m_oHooks As New List(Of HookItem)
    Private ReadOnly m_bKeyState(255) As Byte
    Private m_lLastHook As Integer
    Private m_oFilter As KeyFilter
    Private m_bIsDropChar As Boolean

    Sub New()
        Dim i As Integer
        ' The first scan code of a row of keys, then the keys.
        For Each szRow As String In New String() {"10 QWERTYUIOP", "1E ASDFGHJKL", "2C ZXCVBNM", "02 1234567890"}
            For i = 3 To szRow.Length - 1
                m_oKeys.Add(New Object() {CInt("&H" & Left(szRow, 2)) + i - 3, AscW(szRow(i)), szRow(i).ToString})
            Next
        Next
        For i = 1 To 12
            m_oKeys.Add(New Object() {If(i <= 10, &H3A + i, &H4C + i), &H6F + i, "F" & i})
        Next
        For Each szKey As String In Split("01 1B Esc|0C BD -|0D BB =|0E 08 Backspace|0F 09 Tab|1A DB [|1B DD ]|1C 0D Enter|" & _
                "1D A2 Ctrl|27 BA ;|28 DE '|29 C0 `|2A A0 Shift|2B DC \|33 BC ,|34 BE .|35 BF /|36 A1 Right Shift|" & _
                "37 6A Num *|38 A4 Alt|39 20 Space|3A 14 Caps Lock|45 13 Pause|46 91 Scroll Lock|47 67 Num 7|48 68 Num 8|" & _
                "49 69 Num 9|4A 6D Num -|4B 64 Num 4|4C 65 Num 5|4D 66 Num 6|4E 6B Num +|4F 61 Num 1|50 62 Num 2|51 63 Num 3|" & _
                "52 60 Num 0|53 6E Num Del|56 E2 \|11C 0D Num Enter|11D A3 Right Ctrl|135 6F Num /|137 2C Prnt Scrn|" & _
                "138 A5 Right Alt|145 90 Num Lock|146 03 Break|147 24 Home|148 26 Up|149 21 Page Up|14B 25 Left|14D 27 Right|" & _
                "14F 23 End|150 28 Down|151 22 Page Down|152 2D Insert|153 2E Delete|15B 5B Left Windows|15C 5C Right Windows|" & _
                "15D 5D Application", "|")
            Dim szParts() As String = Split(szKey, " ", 3)
            m_oKeys.Add(New Object() {CInt("&H" & szParts(0)), CInt("&H" & szParts(1)), szParts(2)})
        Next

        m_oChars.Add(New Integer() {&H8, 0, 8, 8, &H7F, -1})
        m_oChars.Add(New Integer() {&H3, 0, 3, 3, 3, -1})
        m_oChars.Add(New Integer() {&H1B, 0, &H1B, &H1B, &H1B, -1})
        m_oChars.Add(New Integer() {&HDB, 0, AscW("["), AscW("{"), &H1B, -1})
        m_oChars.Add(New Integer() {&HDC, 0, AscW("\"), AscW("|"), &H1C, -1})
        m_oChars.Add(New Integer() {&HE2, 0, AscW("\"), AscW("|"), &H1C, -1})
        m_oChars.Add(New Integer() {&HDD, 0, AscW("]"), AscW("}"), &H1D, -1})
        m_oChars.Add(New Integer() {&HD, 0, &HD, &HD, &HA, -1})
        m_oChars.Add(New Integer() {&H20, 0, &H20, &H20, &H20, -1})
        For i = 0 To 25
            m_oChars.Add(New Integer() {&H41 + i, 1, &H61 + i, &H41 + i, 1 + i, -1})
        Next
        m_oChars.Add(New Integer() {&H32, 0, AscW("2"), AscW("@"), -1, 0})
        m_oChars.Add(New Integer() {&H36, 0, AscW("6"), AscW("^"), -1, &H1E})
        m_oChars.Add(New Integer() {&HBD, 0, AscW("-"), AscW("_"), -1, &H1F})
        ' Virtual key, then the character without and with Shift.
        For Each szChars As String In New String() {"00)", "11!", "33#", "44$", "55%", "77&", "88*", "99(", ChrW(&HBA) & ";:", _
                ChrW(&HBB) & "=+", ChrW(&HBC) & ",<", ChrW(&HBE) & ".>", ChrW(&HBF) & "/?", ChrW(&HC0) & "`~", ChrW(&HDE) & "'""", _
                ChrW(&H9) & vbTab & vbTab, ChrW(&H6B) & "++", ChrW(&H6E) & "..", ChrW(&H6F) & "//", ChrW(&H6A) & "**", ChrW(&H6D) & "--"}
            m_oChars.Add(New Integer() {AscW(szChars(0)), 0, AscW(szChars(1)), AscW(szChars(2)), -1, -1})
        Next
        For i = 0 To 9
            m_oChars.Add(New Integer() {&H60 + i, 0, &H30 + i, -1, -1, -1})
        Next
    End Sub

#Region "Layout"

    Public Function GetKeyboardLayout(ByVal idThread As Integer) As Integer
        Return HKL_US
    End Function

    Private Function FindKey(ByVal lColumn As Integer, ByVal lValue As Integer) As Object()
        For Each oKey As Object() In m_oKeys
            If CInt(oKey(lColumn)) = lValue Then
                Return oKey
            End If
        Next
        Return Nothing
    End Function

    Private Function FindChars(ByVal lVirtualKey As Integer) As Integer()
        For Each lRow As Integer() In m_oChars
            If lRow(0) = lVirtualKey Then
                Return lRow
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Map types: 0 virtual key to scan code, 1 scan code to virtual key (no left or right), 2
    ''' virtual key to its unshifted character (capital letters), 3 scan code to virtual key.
    ''' A scan code may carry the extended flag as &amp;H100 or as the &amp;HE0 prefix.
    ''' </summary>
    Public Function MapVirtualKeyExA(ByVal uCode As Integer, ByVal uMapType As Integer, ByVal dwhkl As Integer) As Integer
        Dim oKey As Object() = Nothing
        Dim lRow As Integer()
        If (uCode And &HFF00) = &HE000 Then
            uCode = (uCode And &HFF) Or &H100
        End If
        Select Case uMapType
            Case 0
                If uCode >= VK_SHIFT AndAlso uCode <= VK_MENU Then
                    uCode = &HA0 + (uCode - VK_SHIFT) * 2
                End If
                oKey = FindKey(1, uCode)
                Return If(oKey Is Nothing, 0, CInt(oKey(0)) And &HFF)
            Case 1, 3
                oKey = FindKey(0, uCode)
                If oKey Is Nothing Then
                    Return 0
                ElseIf uMapType = 1 AndAlso CInt(oKey(1)) >= &HA0 AndAlso CInt(oKey(1)) <= &HA5 Then
                    Return VK_SHIFT + (CInt(oKey(1)) - &HA0) \ 2
                End If
                Return CInt(oKey(1))
            Case 2
                lRow = FindChars(uCode)
                If lRow Is Nothing Then
                    Return 0
                End If
                Return lRow(2 + lRow(1))
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The virtual key in the low byte and the modifiers in the high byte (1 Shift, 2 Ctrl) of the
    ''' first key that types the character, or -1.
    ''' </summary>
    Public Function VkKeyScanExA(ByVal ch As Byte, ByVal dwhkl As Integer) As Integer
        Dim lShift As Integer
        For Each lRow As Integer() In m_oChars
            For lShift = 0 To 3
                If lRow(2 + lShift) = ch Then
                    Return (lShift << 8) Or lRow(0)
                End If
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Writes the character of the key under the key state and returns 1, or returns 0. Caps Lock
    ''' inverts Shift for letters, Ctrl picks the control character, Alt alone is ignored and Ctrl
    ''' with Alt types nothing; the number pad types digits only while Num Lock is on.
    ''' </summary>
    Public Function ToAsciiEx(ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByVal lpKeyState As IntPtr, _
                              ByVal lpChar As IntPtr, ByVal uFlags As Integer, ByVal dwhkl As Integer) As Integer
        Dim bState(255) As Byte
        Marshal.Copy(lpKeyState, bState, 0, 256)
        Dim lRow As Integer() = FindChars(uVirtKey And &HFF)
        Dim bIsShift As Boolean = bState(VK_SHIFT) >= 128
        Dim bIsCtrl As Boolean = bState(VK_CONTROL) >= 128
        If lRow Is Nothing OrElse (bIsCtrl AndAlso bState(VK_MENU) >= 128) Then
            Return 0
        End If
        If lRow(0) >= &H60 AndAlso lRow(0) <= &H69 AndAlso (bState(VK_NUMLOCK) And 1) = 0 Then
            Return 0
        End If
        If lRow(1) = 1 AndAlso (bState(VK_CAPITAL) And 1) = 1 AndAlso Not bIsCtrl Then
            bIsShift = Not bIsShift
        End If
        Dim lChar As Integer = lRow(2 + If(bIsShift, 1, 0) + If(bIsCtrl, 2, 0))
        If lChar = -1 Then
            Return 0
        End If
        Marshal.WriteInt16(lpChar, CShort(lChar))
        Return 1
    End Function

    ''' <summary>
    ''' The key name for a key message's lParam (scan code in bits 16-23, extended in bit 24), cut
    ''' to the buffer with its terminating NUL; returns the characters written.
    ''' </summary>
    Public Function GetKeyNameTextA(ByVal lParam As Integer, ByVal lpBuffer As IntPtr, ByVal nSize As Integer) As Integer
        Dim oKey As Object() = FindKey(0, ((lParam >> 16) And &HFF) Or ((lParam >> 16) And &H100))
        If oKey Is Nothing OrElse nSize <= 0 Then
            Return 0
        End If
        Dim bName() As Byte = System.Text.Encoding.Default.GetBytes(Left(CStr(oKey(2)), nSize - 1) & vbNullChar)
        Marshal.Copy(bName, 0, lpBuffer, bName.Length)
        Return bName.Length - 1
    End Function

#End Region

#Region "Windows"

    Private Function FindFocused(ByVal oControl As Control) As Control
        If oControl.Focused Then
            Return oControl
        End If
        For Each oChild As Control In oControl.Controls
            Dim oFocused As Control = FindFocused(oChild)
            If oFocused IsNot Nothing Then
                Return oFocused
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The handle of the WinForms control that has the keyboard focus, or 0.</summary>
    Public Function GetFocus() As Integer
        For Each oForm As Form In Application.OpenForms
            Dim oFocused As Control = FindFocused(oForm)
            If oFocused IsNot Nothing Then
                Return oFocused.Handle.ToInt32
            End If
        Next
        Return 0
    End Function

    Public Function IsWindow(ByVal hWnd As Integer) As Integer
        Dim oControl As Control = Control.FromHandle(New IntPtr(hWnd))
        Return If(oControl IsNot Nothing AndAlso oControl.IsHandleCreated AndAlso Not oControl.IsDisposed, 1, 0)
    End Function

#End Region

#Region "Keyboard input"

    Public Function GetKeyboardState(ByVal lpKeyState As IntPtr) As Integer
        Marshal.Copy(m_bKeyState, 0, lpKeyState, 256)
        Return 1
    End Function

    ''' <summary>Only WH_KEYBOARD_LL is served; the newest hook is called first.</summary>
    Public Function SetWindowsHookExA(ByVal idHook As Integer, ByVal lpfn As IntPtr, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
        If idHook <> WH_KEYBOARD_LL Then
            Return IntPtr.Zero
        End If
        m_lLastHook += 1
        m_oHooks.Insert(0, New HookItem With {.hHook = New IntPtr(m_lLastHook), _
                                              .oProc = Marshal.GetDelegateForFunctionPointer(lpfn, GetType(HookProc))})
        If m_oFilter Is Nothing Then
            m_oFilter = New KeyFilter
            Application.AddMessageFilter(m_oFilter)
        End If
        Return New IntPtr(m_lLastHook)
    End Function

    Public Function UnhookWindowsHookEx(ByVal hHook As IntPtr) As Integer
        Return If(m_oHooks.RemoveAll(Function(oHook) oHook.hHook = hHook) > 0, 1, 0)
    End Function

    Private Function CallHook(ByVal lIndex As Integer, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        If lIndex >= m_oHooks.Count Then
            Return IntPtr.Zero
        End If
        Return CType(m_oHooks(lIndex).oProc.DynamicInvoke(nCode, wParam, lParam), IntPtr)
    End Function

    Public Function CallNextHookEx(ByVal hHook As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Return CallHook(m_oHooks.FindIndex(Function(oHook) oHook.hHook = hHook) + 1, nCode, wParam, lParam)
    End Function

    ''' <summary>
    ''' One key event through the hooks, then into the key state. A generic or missing virtual key
    ''' of Shift, Ctrl, Alt or Windows becomes the left or right one its scan code names. Returns
    ''' True when a hook swallowed the key.
    ''' </summary>
    Private Function SendKey(ByVal lVirtualKey As Integer, ByVal lScanCode As Integer, ByVal lMessage As Integer) As Boolean
        Dim bIsDown As Boolean = (lMessage = WM_KEYDOWN OrElse lMessage = WM_SYSKEYDOWN)
        If lVirtualKey = 0 OrElse (lVirtualKey >= VK_SHIFT AndAlso lVirtualKey <= VK_MENU) Then
            lVirtualKey = MapVirtualKeyExA(lScanCode, 3, HKL_US)
        End If
        Dim tKey As KBDLLHOOKSTRUCT
        tKey.vkCode = lVirtualKey
        tKey.scanCode = lScanCode And &HFF
        tKey.flags = If(lScanCode >= &H100, LLKHF_EXTENDED, 0) Or If(m_bKeyState(VK_MENU) >= 128, LLKHF_ALTDOWN, 0) Or If(bIsDown, 0, LLKHF_UP)
        tKey.time = Environment.TickCount
        Dim pKey As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(tKey))
        Dim bIsSwallowed As Boolean
        Try
            Marshal.StructureToPtr(tKey, pKey, False)
            bIsSwallowed = CallHook(0, 0, New IntPtr(lMessage), pKey) <> IntPtr.Zero
        Finally
            Marshal.FreeHGlobal(pKey)
        End Try

        If bIsDown Then
            If (lVirtualKey = VK_CAPITAL OrElse lVirtualKey = VK_NUMLOCK OrElse lVirtualKey = VK_SCROLL) AndAlso m_bKeyState(lVirtualKey) < 128 Then
                m_bKeyState(lVirtualKey) = m_bKeyState(lVirtualKey) Xor CByte(1)
            End If
            m_bKeyState(lVirtualKey) = m_bKeyState(lVirtualKey) Or CByte(&H80)
        Else
            m_bKeyState(lVirtualKey) = m_bKeyState(lVirtualKey) And CByte(1)
        End If
        For i As Integer = 0 To 2
            m_bKeyState(VK_SHIFT + i) = (m_bKeyState(&HA0 + 2 * i) Or m_bKeyState(&HA1 + 2 * i)) And CByte(&H80)
        Next
        Return bIsSwallowed
    End Function

    ''' <summary>Sends one key event, for tests: flags KEYEVENTF_EXTENDEDKEY and KEYEVENTF_KEYUP.</summary>
    Public Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)
        Dim lMessage As Integer = If((dwFlags And KEYEVENTF_KEYUP) <> 0, WM_KEYUP, WM_KEYDOWN)
        If m_bKeyState(VK_MENU) >= 128 OrElse bVk = VK_MENU OrElse bVk = &HA4 OrElse bVk = &HA5 Then
            lMessage += WM_SYSKEYDOWN - WM_KEYDOWN
        End If
        SendKey(bVk, bScan Or If((dwFlags And KEYEVENTF_EXTENDEDKEY) <> 0, &H100, 0), lMessage)
    End Sub

    ''' <summary>
    ''' The set-1 scan code of an X keycode as Mono puts it in a key message's lParam: the main
    ''' block is keycode - 8, Num Lock is &amp;H45 extended and Pause &amp;H45 plain.
    ''' </summary>
    Private Function XKeycodeToScanCode(ByVal lKeycode As Integer) As Integer
        Dim lExtended() As Integer = {104, &H1C, 105, &H1D, 106, &H35, 107, &H37, 108, &H38, 110, &H47, 111, &H48, 112, &H49, _
                                      113, &H4B, 114, &H4D, 115, &H4F, 116, &H50, 117, &H51, 118, &H52, 119, &H53, _
                                      133, &H5B, 134, &H5C, 135, &H5D, 77, &H45}
        For i As Integer = 0 To lExtended.Length - 1 Step 2
            If lExtended(i) = lKeycode Then
                Return &H100 Or lExtended(i + 1)
            End If
        Next
        If lKeycode = 127 Then
            Return &H45
        End If
        Return If(lKeycode >= 9 AndAlso lKeycode <= 96, lKeycode - 8, 0)
    End Function

    ''' <summary>
    ''' Watches the key messages of the program's windows and hands each to the hooks; a message a
    ''' hook swallowed is dropped, and so is the character message after a swallowed down.
    ''' </summary>
    Private Class KeyFilter
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Select Case m.Msg
                Case WM_KEYDOWN, WM_KEYUP, WM_SYSKEYDOWN, WM_SYSKEYUP
                    Dim bIsSwallowed As Boolean = SendKey(m.WParam.ToInt32 And &HFF, XKeycodeToScanCode(CInt((m.LParam.ToInt64 >> 16) And &HFF)), m.Msg)
                    If m.Msg = WM_KEYDOWN OrElse m.Msg = WM_SYSKEYDOWN Then
                        m_bIsDropChar = bIsSwallowed
                    End If
                    Return bIsSwallowed
                Case WM_CHAR, WM_SYSCHAR
                    If m_bIsDropChar Then
                        m_bIsDropChar = False
                        Return True
                    End If
            End Select
            Return False
        End Function
    End Class

#End Region

End Module
