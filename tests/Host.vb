''' <summary>
''' A shown form hosting one KeyCodeBox, as a program hosts it; keys reach it through the
''' stand-in's keybd_event and the control's own keyboard hook.
''' </summary>
Friend Class Host
    Implements IDisposable

    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As IntPtr)

    Public Const VK_SHIFT As Byte = &HA0, SC_SHIFT As Byte = &H2A
    Public Const VK_A As Byte = &H41, SC_A As Byte = &H1E
    Public Const VK_B As Byte = &H42, SC_B As Byte = &H30
    Public Const VK_C As Byte = &H43, SC_C As Byte = &H2E
    Public Const VK_INSERT As Byte = &H2D, SC_INSERT As Byte = &H52

    Public ReadOnly Form As New Form
    Public ReadOnly Box As New KeyCodeBox
    Private ReadOnly m_oOther As New Button
    Public Changes As Integer

    ''' <summary>Shows the form and gives the control's view the focus, locked or not.</summary>
    Public Sub New(Optional ByVal bIsLocked As Boolean = False)
        Form.Controls.Add(Box)
        Form.Controls.Add(m_oOther)
        m_oOther.Top = 100
        AddHandler Box.OnValueChanged, Sub() Changes += 1
        Box.IsLocked = bIsLocked
        Form.Show()
        View.Focus()
        Pump()
    End Sub

    Public Function Child(ByVal szName As String) As Control
        Return Box.Controls(szName)
    End Function

    Public ReadOnly Property View As RichTextBox
        Get
            Return CType(Child("txtView"), RichTextBox)
        End Get
    End Property

    ''' <summary>Runs the message loop long enough for the 50 ms hook and 20 ms change timers.</summary>
    Public Sub Pump()
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While oWatch.ElapsedMilliseconds < 150
    End Sub

    Public Sub Down(ByVal bVk As Byte, ByVal bScan As Byte, Optional ByVal bIsExtended As Boolean = False)
        keybd_event(bVk, bScan, If(bIsExtended, 1, 0), IntPtr.Zero)
    End Sub

    Public Sub Up(ByVal bVk As Byte, ByVal bScan As Byte, Optional ByVal bIsExtended As Boolean = False)
        keybd_event(bVk, bScan, If(bIsExtended, 3, 2), IntPtr.Zero)
    End Sub

    Public Sub Press(ByVal bVk As Byte, ByVal bScan As Byte, Optional ByVal bIsExtended As Boolean = False)
        Down(bVk, bScan, bIsExtended)
        Up(bVk, bScan, bIsExtended)
    End Sub

    Public Sub Click(ByVal szButton As String)
        CType(Child(szButton), Button).PerformClick()
        Pump()
    End Sub

    ''' <summary>GetValues as hex, byte by byte.</summary>
    Public Function Values() As String
        Return BitConverter.ToString(Box.GetValues).Replace("-", " ")
    End Function

    ''' <summary>GetValues as hex once the control's timers have run.</summary>
    Public Function Hex() As String
        Pump()
        Return Values()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oOther.Focus()
        Pump()
        Form.Dispose()
    End Sub

End Class
