Imports System.Runtime.InteropServices

Friend Module modKeyCodes
#Region "Kegboard Constrant defince"
    ''' <summary>
    ''' Get the system default keyboard layout(Microsoft Windows)
    ''' </summary> 
    Public Const KB_DEFAULT_LAYOUT As Integer = -1
    ''' <summary>
    ''' Get the cruuent keyboard layout of current thread.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_CURRENT_LAYOUT As Integer = 0

    ''' <summary>
    ''' The key is undefine.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KEY_UNDEFINE As Integer = &H0

    ''' <summary>
    ''' The key codes
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KEY_ERROR_DEFINE As Integer = &HFFFFFFFF

    ''' <summary>
    ''' Either SHIFT key is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_SHIFT As Integer = &H1
    ''' <summary>
    ''' Either CTRL key is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_CTRL As Integer = &H2
    ''' <summary>
    ''' Either ALT key is pressed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_ALT As Integer = &H4
    ''' <summary>
    ''' Use Alt+ASCII Code(The Hankaku key is pressed)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_HANKAKU As Integer = &H8

    ''' <summary>
    ''' Use Alt+ASCII Code
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_ALT_ASCII As Integer = KB_FLAG_HANKAKU
    ''' <summary>
    ''' The Hankako key is pressed
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_WIN As Integer = KB_FLAG_HANKAKU
    ''' <summary>
    ''' Press the space after pessing some key
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_SPACE As Integer = &H10

    ''' <summary>
    '''Set CapsLock by KB_FLAG_CAPSLOCK
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_SET_CAPSLOCK As Integer = &H20

    ''' <summary>
    ''' The CapsLock effect Shift features.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_CAPSLOCK As Integer = &H40

    ''' <summary>
    ''' Expand Key
    ''' </summary>
    ''' <remarks></remarks>
    Public Const KB_FLAG_EXPAND_KEY As Integer = &H80

    ' Virtual key codes
    Private Const VK_SHIFT As Integer = &H10
    Private Const VK_CONTROL As Integer = &H11
    Private Const VK_MENU As Integer = &H12
    Private Const VK_CAPITAL As Integer = &H14
    Private Const VK_SPACE As Integer = &H20
    Private Const VK_LSHIFT As Integer = &HA0
    Private Const VK_RSHIFT As Integer = &HA1
    Private Const VK_LCONTROL As Integer = &HA2
    Private Const VK_RCONTROL As Integer = &HA3
    Private Const VK_LMENU As Integer = &HA4
    Private Const VK_RMENU As Integer = &HA5
    ''' <summary>
    ''' This is an index into the 256-byte key state. MakeKLTable sets its low bit to toggle
    ''' Hankaku.
    ''' </summary>
    Private Const VK_HANKAKU As Integer = &HF3
#End Region

    ''' <summary>
    ''' The table structure is used to keep the relation ship of the keys.
    ''' </summary>
    ''' <remarks></remarks>
    Private Structure KeyCodeRow
        ''' <summary>
        ''' The fields are Int16, so every value in the table must lie in -32768 to 32767.
        ''' </summary>
        Dim iHIDUsageID As Int16
        Dim iPS2Set1Make As Int16
        Dim iPS2Set1Break As Int16
        Dim iPS2Set2Make As Int16
        Dim iPS2Set2Break As Int16
        Dim szKeyName As String

        ''' <summary>
        ''' Initial the table item
        ''' </summary>
        ''' <param name="iNewHIDUsageID"></param>
        ''' <param name="iNewPS2Set1Make"></param>
        ''' <param name="iNewPS2Set1Break"></param>
        ''' <param name="iNewPS2Set2Make"></param>
        ''' <param name="iNewPS2Set2Break"></param>
        ''' <remarks></remarks>
        Sub New(iNewHIDUsageID As Int16, iNewPS2Set1Make As Int16, iNewPS2Set1Break As Int16, _
                iNewPS2Set2Make As Int16, iNewPS2Set2Break As Int16, szNewKeyName As String)
            iHIDUsageID = iNewHIDUsageID
            iPS2Set1Make = iNewPS2Set1Make
            iPS2Set1Break = iNewPS2Set1Break
            iPS2Set2Make = iNewPS2Set2Make
            iPS2Set2Break = iNewPS2Set2Break
            szKeyName = szNewKeyName
        End Sub
    End Structure

    ''' <summary>
    ''' Each row holds a HID usage ID, the PS/2 set 1 make and break, the set 2 make and break,
    ''' and a name. -1 means no code in that column. Extended keys carry &amp;H100 in their set
    ''' 1 and set 2 codes. Set 1 break is make Or &amp;H80 and set 2 break is make Or &amp;H200
    ''' in most rows, e.g. A is &amp;H1E/&amp;H9E and &amp;H1C/&amp;H21C. Keyboard-page HID
    ''' values include &amp;H7000, e.g. &amp;H7004 for A. Every lookup scans from the top and
    ''' stops at the first match. Where codes repeat, such as &amp;H7031 and &amp;H7032 both on
    ''' set 1 &amp;H2B, the earlier row wins. Rows with HID -1 are reached only by scan code, so
    ''' row order is part of the mapping.
    ''' </summary>
    Private m_tKeyTable() As KeyCodeRow = { _
    New KeyCodeRow(&H1081, &H15E, &H1DE, &H137, &H337, Nothing), _
    New KeyCodeRow(&H1082, &H15F, &H1DF, &H13F, &H33F, Nothing), _
    New KeyCodeRow(&H1083, &H163, &H1E3, &H15E, &H35E, Nothing), _
    New KeyCodeRow(&H7000, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7001, &HFF, -1, &H0, -1, Nothing), _
    New KeyCodeRow(&H7002, &HFC, -1, &HFC, -1, Nothing), _
    New KeyCodeRow(&H7003, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7004, &H1E, &H9E, &H1C, &H21C, "A"), _
    New KeyCodeRow(&H7005, &H30, &HB0, &H32, &H232, "B"), _
    New KeyCodeRow(&H7006, &H2E, &HAE, &H21, &H221, "C"), _
    New KeyCodeRow(&H7007, &H20, &HA0, &H23, &H223, "D"), _
    New KeyCodeRow(&H7008, &H12, &H92, &H24, &H224, "E"), _
    New KeyCodeRow(&H7009, &H21, &HA1, &H2B, &H22B, "F"), _
    New KeyCodeRow(&H700A, &H22, &HA2, &H34, &H234, "G"), _
    New KeyCodeRow(&H700B, &H23, &HA3, &H33, &H233, "H"), _
    New KeyCodeRow(&H700C, &H17, &H97, &H43, &H243, "I"), _
    New KeyCodeRow(&H700D, &H24, &HA4, &H3B, &H23B, "J"), _
    New KeyCodeRow(&H700E, &H25, &HA5, &H42, &H242, "K"), _
    New KeyCodeRow(&H700F, &H26, &HA6, &H4B, &H24B, "L"), _
    New KeyCodeRow(&H7010, &H32, &HB2, &H3A, &H23A, "M"), _
    New KeyCodeRow(&H7011, &H31, &HB1, &H31, &H231, "N"), _
    New KeyCodeRow(&H7012, &H18, &H98, &H44, &H244, "O"), _
    New KeyCodeRow(&H7013, &H19, &H99, &H4D, &H24D, "P"), _
    New KeyCodeRow(&H7014, &H10, &H90, &H15, &H215, "Q"), _
    New KeyCodeRow(&H7015, &H13, &H93, &H2D, &H22D, "R"), _
    New KeyCodeRow(&H7016, &H1F, &H9F, &H1B, &H21B, "S"), _
    New KeyCodeRow(&H7017, &H14, &H94, &H2C, &H22C, "T"), _
    New KeyCodeRow(&H7018, &H16, &H96, &H3C, &H23C, "U"), _
    New KeyCodeRow(&H7019, &H2F, &HAF, &H2A, &H22A, "V"), _
    New KeyCodeRow(&H701A, &H11, &H91, &H1D, &H21D, "W"), _
    New KeyCodeRow(&H701B, &H2D, &HAD, &H22, &H222, "X"), _
    New KeyCodeRow(&H701C, &H15, &H95, &H35, &H235, "Y"), _
    New KeyCodeRow(&H701D, &H2C, &HAC, &H1A, &H21A, "Z"), _
    New KeyCodeRow(&H701E, &H2, &H82, &H16, &H216, "1"), _
    New KeyCodeRow(&H701F, &H3, &H83, &H1E, &H21E, "2"), _
    New KeyCodeRow(&H7020, &H4, &H84, &H26, &H226, "3"), _
    New KeyCodeRow(&H7021, &H5, &H85, &H25, &H225, "4"), _
    New KeyCodeRow(&H7022, &H6, &H86, &H2E, &H22E, "5"), _
    New KeyCodeRow(&H7023, &H7, &H87, &H36, &H236, "6"), _
    New KeyCodeRow(&H7024, &H8, &H88, &H3D, &H23D, "7"), _
    New KeyCodeRow(&H7025, &H9, &H89, &H3E, &H23E, "8"), _
    New KeyCodeRow(&H7026, &HA, &H8A, &H46, &H246, "9"), _
    New KeyCodeRow(&H7027, &HB, &H8B, &H45, &H245, "0"), _
    New KeyCodeRow(&H7028, &H1C, &H9C, &H5A, &H25A, "Enter"), _
    New KeyCodeRow(&H7029, &H1, &H81, &H76, &H276, "Esc"), _
    New KeyCodeRow(&H702A, &HE, &H8E, &H66, &H266, "Backspace"), _
    New KeyCodeRow(&H702B, &HF, &H8F, &HD, &H20D, "Tab"), _
    New KeyCodeRow(&H702C, &H39, &HB9, &H29, &H229, "Space"), _
    New KeyCodeRow(&H702D, &HC, &H8C, &H4E, &H24E, "-"), _
    New KeyCodeRow(&H702E, &HD, &H8D, &H55, &H255, "="), _
    New KeyCodeRow(&H702F, &H1A, &H9A, &H54, &H254, "["), _
    New KeyCodeRow(&H7030, &H1B, &H9B, &H5B, &H25B, "]"), _
    New KeyCodeRow(&H7031, &H2B, &HAB, &H5D, &H25D, "\"), _
    New KeyCodeRow(&H7032, &H2B, &HAB, &H5D, &H25D, "\"), _
    New KeyCodeRow(&H7033, &H27, &HA7, &H4C, &H24C, ";"), _
    New KeyCodeRow(&H7034, &H28, &HA8, &H52, &H252, "'"), _
    New KeyCodeRow(&H7035, &H29, &HA9, &HE, &H20E, "`"), _
    New KeyCodeRow(&H7036, &H33, &HB3, &H41, &H241, ","), _
    New KeyCodeRow(&H7037, &H34, &HB4, &H49, &H249, "."), _
    New KeyCodeRow(&H7038, &H35, &HB5, &H4A, &H24A, "/"), _
    New KeyCodeRow(&H7039, &H3A, &HBA, &H58, &H258, "Caps Lock"), _
    New KeyCodeRow(&H703A, &H3B, &HBB, &H5, &H205, "F1"), _
    New KeyCodeRow(&H703B, &H3C, &HBC, &H6, &H206, "F2"), _
    New KeyCodeRow(&H703C, &H3D, &HBD, &H4, &H204, "F3"), _
    New KeyCodeRow(&H703D, &H3E, &HBE, &HC, &H20C, "F4"), _
    New KeyCodeRow(&H703E, &H3F, &HBF, &H3, &H203, "F5"), _
    New KeyCodeRow(&H703F, &H40, &HC0, &HB, &H20B, "F6"), _
    New KeyCodeRow(&H7040, &H41, &HC1, &H83, &H283, "F7"), _
    New KeyCodeRow(&H7041, &H42, &HC2, &HA, &H20A, "F8"), _
    New KeyCodeRow(&H7042, &H43, &HC3, &H1, &H201, "F9"), _
    New KeyCodeRow(&H7043, &H44, &HC4, &H9, &H209, "F10"), _
    New KeyCodeRow(&H7044, &H57, &HD7, &H78, &H278, "F11"), _
    New KeyCodeRow(&H7045, &H58, &HD8, &H7, &H207, "F12"), _
    New KeyCodeRow(&H7046, &H137, &H1B7, &H17C, &H37C, "Prnt Scrn"), _
    New KeyCodeRow(&H7047, &H46, &HC6, &H7E, &H27E, "Scroll Lock"), _
    New KeyCodeRow(&H7048, -32699, -1, -32649, -1, "Pause"), _
    New KeyCodeRow(&H7049, &H152, &H1D2, &H170, &H370, "Insert"), _
    New KeyCodeRow(&H704A, &H147, &H1C7, &H16C, &H36C, "Home"), _
    New KeyCodeRow(&H704B, &H149, &H1C9, &H17D, &H37D, "Page Up"), _
    New KeyCodeRow(&H704C, &H153, &H1D3, &H171, &H371, "Delete"), _
    New KeyCodeRow(&H704D, &H14F, &H1CF, &H169, &H369, "End"), _
    New KeyCodeRow(&H704E, &H151, &H1D1, &H17A, &H37A, "Page Down"), _
    New KeyCodeRow(&H704F, &H14D, &H1CD, &H174, &H374, "Right"), _
    New KeyCodeRow(&H7050, &H14B, &H1CB, &H16B, &H36B, "Left"), _
    New KeyCodeRow(&H7051, &H150, &H1D0, &H172, &H372, "Down"), _
    New KeyCodeRow(&H7052, &H148, &H1C8, &H175, &H375, "Up"), _
    New KeyCodeRow(&H7053, &H45, &HC5, &H77, &H277, "Pause"), _
    New KeyCodeRow(&H7054, &H135, &H1B5, &H14A, &H34A, "Num /"), _
    New KeyCodeRow(&H7055, &H37, &HB7, &H7C, &H27C, "Num *"), _
    New KeyCodeRow(&H7056, &H4A, &HCA, &H7B, &H27B, "Num -"), _
    New KeyCodeRow(&H7057, &H4E, &HCE, &H79, &H279, "Num +"), _
    New KeyCodeRow(&H7058, &H11C, &H19C, &H15A, &H35A, "Num Enter"), _
    New KeyCodeRow(&H7059, &H4F, &HCF, &H69, &H269, "Num 1"), _
    New KeyCodeRow(&H705A, &H50, &HD0, &H72, &H272, "Num 2"), _
    New KeyCodeRow(&H705B, &H51, &HD1, &H7A, &H27A, "Num 3"), _
    New KeyCodeRow(&H705C, &H4B, &HCB, &H6B, &H26B, "Num 4"), _
    New KeyCodeRow(&H705D, &H4C, &HCC, &H73, &H273, "Num 5"), _
    New KeyCodeRow(&H705E, &H4D, &HCD, &H74, &H274, "Num 6"), _
    New KeyCodeRow(&H705F, &H47, &HC7, &H6C, &H26C, "Num 7"), _
    New KeyCodeRow(&H7060, &H48, &HC8, &H75, &H275, "Num 8"), _
    New KeyCodeRow(&H7061, &H49, &HC9, &H7D, &H27D, "Num 9"), _
    New KeyCodeRow(&H7062, &H52, &HD2, &H70, &H270, "Num 0"), _
    New KeyCodeRow(&H7063, &H53, &HD3, &H71, &H271, "Num Del"), _
    New KeyCodeRow(&H7064, &H56, &HD6, &H61, &H261, "\"), _
    New KeyCodeRow(&H7065, &H15D, &H1DD, &H12F, &H32F, "Application"), _
    New KeyCodeRow(&H7066, &H15E, &H1DE, &H137, &H337, Nothing), _
    New KeyCodeRow(&H7067, &H59, &HD9, &HF, &H20F, Nothing), _
    New KeyCodeRow(&H7068, &H64, &HE4, &H8, &H208, Nothing), _
    New KeyCodeRow(&H7069, &H65, &HE5, &H10, &H210, Nothing), _
    New KeyCodeRow(&H706A, &H66, &HE6, &H18, &H218, Nothing), _
    New KeyCodeRow(&H706B, &H67, &HE7, &H20, &H220, Nothing), _
    New KeyCodeRow(&H706C, &H68, &HE8, &H28, &H228, Nothing), _
    New KeyCodeRow(&H706D, &H69, &HE9, &H30, &H230, Nothing), _
    New KeyCodeRow(&H706E, &H6A, &HEA, &H38, &H238, Nothing), _
    New KeyCodeRow(&H706F, &H6B, &HEB, &H40, &H240, Nothing), _
    New KeyCodeRow(&H7070, &H6C, &HEC, &H48, &H248, Nothing), _
    New KeyCodeRow(&H7071, &H6D, &HFFFFFFFF, &H50, &H250, Nothing), _
    New KeyCodeRow(&H7072, &H6E, &HEE, &H57, &H257, Nothing), _
    New KeyCodeRow(&H7073, &H76, &HF6, &H5F, &H25F, Nothing), _
    New KeyCodeRow(&H7074, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7075, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7076, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7077, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7078, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7079, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707A, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707B, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707C, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707D, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707E, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H707F, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7080, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7081, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7082, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7083, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7084, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7085, &H7E, &HFE, &H6D, &H26D, "F15"), _
    New KeyCodeRow(&H7086, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7087, &H73, &HF3, &H51, &H251, Nothing), _
    New KeyCodeRow(&H7088, &H70, &HF0, &H13, &H213, Nothing), _
    New KeyCodeRow(&H7089, &H7D, &HFD, &H6A, &H26A, "F14"), _
    New KeyCodeRow(&H708A, &H79, &HF9, &H64, &H264, Nothing), _
    New KeyCodeRow(&H708B, &H7B, &HFB, &H67, &H267, Nothing), _
    New KeyCodeRow(&H708C, &H5C, &HDC, &H27, &H227, Nothing), _
    New KeyCodeRow(&H708D, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H708E, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H708F, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7090, &HF2, -1, &HF2, -1, Nothing), _
    New KeyCodeRow(&H7091, &HF1, -1, &HF1, -1, Nothing), _
    New KeyCodeRow(&H7092, &H78, &HF8, &H63, &H263, Nothing), _
    New KeyCodeRow(&H7093, &H77, &HF7, &H62, &H262, Nothing), _
    New KeyCodeRow(&H7094, &H76, &HF6, &H5F, &H25F, Nothing), _
    New KeyCodeRow(&H7095, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7096, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7097, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7098, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H7099, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709A, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709B, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709C, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709D, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709E, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H709F, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70A0, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70A1, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70A2, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70A3, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70A4, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(&H70E0, &H1D, &H9D, &H14, &H214, "Ctrl"), _
    New KeyCodeRow(&H70E1, &H2A, &HAA, &H12, &H212, "Shift"), _
    New KeyCodeRow(&H70E2, &H38, &HB8, &H11, &H211, "Alt"), _
    New KeyCodeRow(&H70E3, &H15B, &H1DB, &H11F, &H31F, "Left Windows"), _
    New KeyCodeRow(&H70E4, &H11D, &H19D, &H114, &H314, "Right Ctrl"), _
    New KeyCodeRow(&H70E5, &H36, &HB6, &H59, &H259, "Right Shift"), _
    New KeyCodeRow(&H70E6, &H138, &H1B8, &H111, &H311, "Right Alt"), _
    New KeyCodeRow(&H70E7, &H15C, &H1DC, &H127, &H327, "Right Windows"), _
    New KeyCodeRow(-16203, &H119, &H199, &H14D, &H34D, "P"), _
    New KeyCodeRow(-16202, &H110, &H190, &H115, &H315, "Q"), _
    New KeyCodeRow(-16201, &H124, &H1A4, &H13B, &H33B, "J"), _
    New KeyCodeRow(-16179, &H122, &H1A2, &H134, &H334, "G"), _
    New KeyCodeRow(-16158, &H120, &H1A0, &H123, &H323, "D"), _
    New KeyCodeRow(-16155, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-16153, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-16151, &H130, &H1B0, &H132, &H332, "B"), _
    New KeyCodeRow(-16150, &H12E, &H1AE, &H121, &H321, "C"), _
    New KeyCodeRow(-16046, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-16045, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-16044, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-16043, -1, -1, -1, -1, Nothing), _
    New KeyCodeRow(-15997, &H16D, &H1ED, &H150, &H350, Nothing), _
    New KeyCodeRow(-15990, &H16C, &H1EC, &H148, &H348, Nothing), _
    New KeyCodeRow(-15982, &H121, &H1A1, &H12B, &H32B, "F"), _
    New KeyCodeRow(-15980, &H16B, &H1EB, &H140, &H340, Nothing), _
    New KeyCodeRow(-15839, &H165, &H1E5, &H110, &H310, Nothing), _
    New KeyCodeRow(-15837, &H132, &H1B2, &H13A, &H33A, "M"), _
    New KeyCodeRow(-15836, &H16A, &H1EA, &H138, &H338, Nothing), _
    New KeyCodeRow(-15835, &H169, &H1E9, &H130, &H330, Nothing), _
    New KeyCodeRow(-15834, &H168, &H1E8, &H128, &H328, Nothing), _
    New KeyCodeRow(-15833, &H167, &H1E7, &H120, &H320, Nothing), _
    New KeyCodeRow(-15830, &H166, &H1E6, &H118, &H318, Nothing), _
    New KeyCodeRow(-1, &H0, &H80, -1, -1, Nothing), _
    New KeyCodeRow(-1, &H60, &H100, &H47, &H247, Nothing), _
    New KeyCodeRow(-1, &H61, &HE1, &H4F, &H24F, Nothing), _
    New KeyCodeRow(-1, &H7A, &HFA, &H65, &H265, Nothing), _
    New KeyCodeRow(-1, &H7C, &HFC, &H68, &H268, "F13"), _
    New KeyCodeRow(-1, &H7F, &HFF, &H6E, &H26E, "F16"), _
    New KeyCodeRow(-1, &H160, &H100, &H147, &H347, Nothing), _
    New KeyCodeRow(-1, &H161, &H1E1, &H14F, &H34F, Nothing), _
    New KeyCodeRow(-1, &H17A, &H1FA, &H165, &H365, Nothing), _
    New KeyCodeRow(-1, &H17B, &H1FB, &H167, &H367, Nothing), _
    New KeyCodeRow(-1, &H17C, &H1FC, &H168, &H368, "  "), _
    New KeyCodeRow(-1, &H17D, &H1FD, &H16A, &H36A, Nothing), _
    New KeyCodeRow(-1, &H17E, &H1FE, &H16D, &H36D, Nothing), _
    New KeyCodeRow(-1, &H17F, &H1FF, &H16E, &H36E, Nothing), _
    New KeyCodeRow(-1, &H54, &HD4, &H7F, &H27F, "Sys Req"), _
    New KeyCodeRow(-1, &H54, &HD4, &H84, &H284, "Sys Req"), _
    New KeyCodeRow(-1, &H55, &HD5, &H60, &H260, Nothing), _
    New KeyCodeRow(-1, &H5A, &HDA, &H17, &H217, Nothing), _
    New KeyCodeRow(-1, &H5B, &HDB, &H1F, &H21F, Nothing), _
    New KeyCodeRow(-1, &H62, &HE2, &H56, &H256, Nothing), _
    New KeyCodeRow(-1, &H63, &HE3, &H5E, &H25E, Nothing), _
    New KeyCodeRow(-1, &H64, &HE4, &H8, &H208, Nothing), _
    New KeyCodeRow(-1, &H65, &HE5, &H10, &H210, Nothing), _
    New KeyCodeRow(-1, &H66, &HE6, &H18, &H218, Nothing), _
    New KeyCodeRow(-1, &H67, &HE7, &H20, &H220, Nothing), _
    New KeyCodeRow(-1, &H68, &HE8, &H28, &H228, Nothing), _
    New KeyCodeRow(-1, &H69, &HE9, &H30, &H230, Nothing), _
    New KeyCodeRow(-1, &H6A, &HEA, &H38, &H238, Nothing), _
    New KeyCodeRow(-1, &H6B, &HEB, &H40, &H240, Nothing), _
    New KeyCodeRow(-1, &H6C, &HEC, &H48, &H248, Nothing), _
    New KeyCodeRow(-1, &H6D, &HFFFFFFFF, &H50, &H250, Nothing), _
    New KeyCodeRow(-1, &H6E, &HEE, &H57, &H257, Nothing), _
    New KeyCodeRow(-1, &H6F, &HEF, &H6F, &H26F, Nothing), _
    New KeyCodeRow(-1, &H71, &HF1, &H19, &H219, Nothing), _
    New KeyCodeRow(-1, &H72, &HF2, &H39, &H239, Nothing), _
    New KeyCodeRow(-1, &H74, &HF4, &H53, &H253, Nothing), _
    New KeyCodeRow(-1, &H75, &HF5, &H5C, &H25C, Nothing), _
    New KeyCodeRow(-1, &H101, &H181, &H176, &H376, Chr(27)), _
    New KeyCodeRow(-1, &H102, &H182, &H116, &H316, "1"), _
    New KeyCodeRow(-1, &H103, &H183, &H11E, &H31E, "2"), _
    New KeyCodeRow(-1, &H104, &H184, &H126, &H326, "3"), _
    New KeyCodeRow(-1, &H105, &H185, &H125, &H325, "4"), _
    New KeyCodeRow(-1, &H106, &H186, &H12E, &H32E, "5"), _
    New KeyCodeRow(-1, &H107, &H187, &H136, &H336, "6"), _
    New KeyCodeRow(-1, &H108, &H188, &H13D, &H33D, "7"), _
    New KeyCodeRow(-1, &H109, &H189, &H13E, &H33E, "8"), _
    New KeyCodeRow(-1, &H10A, &H10A, &H146, &H346, "9"), _
    New KeyCodeRow(-1, &H10B, &H10B, &H145, &H345, "0"), _
    New KeyCodeRow(-1, &H10C, &H10C, &H14E, &H34E, "-"), _
    New KeyCodeRow(-1, &H10D, &H10D, &H155, &H355, "="), _
    New KeyCodeRow(-1, &H10E, &H10E, &H166, &H366, Chr(8)), _
    New KeyCodeRow(-1, &H10F, &H10F, &H10D, &H30D, "  "), _
    New KeyCodeRow(-1, &H111, &H191, &H11D, &H31D, "W"), _
    New KeyCodeRow(-1, &H112, &H192, &H124, &H324, "E"), _
    New KeyCodeRow(-1, &H113, &H193, &H12D, &H32D, "R"), _
    New KeyCodeRow(-1, &H114, &H194, &H12C, &H32C, "T"), _
    New KeyCodeRow(-1, &H115, &H195, &H135, &H335, "Y"), _
    New KeyCodeRow(-1, &H116, &H196, &H13C, &H33C, "U"), _
    New KeyCodeRow(-1, &H117, &H197, &H143, &H343, "I"), _
    New KeyCodeRow(-1, &H118, &H198, &H144, &H344, "O"), _
    New KeyCodeRow(-1, &H11A, &H19A, &H154, &H354, "["), _
    New KeyCodeRow(-1, &H11B, &H19B, &H15B, &H35B, "]"), _
    New KeyCodeRow(-1, &H11E, &H19E, &H11C, &H31C, "A"), _
    New KeyCodeRow(-1, &H11F, &H19F, &H11B, &H31B, "S"), _
    New KeyCodeRow(-1, &H123, &H1A3, &H133, &H333, "H"), _
    New KeyCodeRow(-1, &H125, &H1A5, &H142, &H342, "K"), _
    New KeyCodeRow(-1, &H126, &H1A6, &H14B, &H34B, "L"), _
    New KeyCodeRow(-1, &H127, &H1A7, &H14C, &H34C, ";"), _
    New KeyCodeRow(-1, &H128, &H1A8, &H152, &H352, "'"), _
    New KeyCodeRow(-1, &H129, &H1A9, &H10E, &H30E, "`"), _
    New KeyCodeRow(-1, &H12A, &H1AA, &H112, &H312, Nothing), _
    New KeyCodeRow(-1, &H12B, &H1AB, &H15D, &H35D, "\"), _
    New KeyCodeRow(-1, &H12C, &H1AC, &H11A, &H31A, "Z"), _
    New KeyCodeRow(-1, &H12D, &H1AD, &H122, &H322, "X"), _
    New KeyCodeRow(-1, &H12F, &H1AF, &H12A, &H32A, "V"), _
    New KeyCodeRow(-1, &H131, &H1B1, &H131, &H331, "N"), _
    New KeyCodeRow(-1, &H133, &H1B3, &H141, &H341, ","), _
    New KeyCodeRow(-1, &H134, &H1B4, &H149, &H349, "."), _
    New KeyCodeRow(-1, &H136, &H1B6, &H159, &H359, Nothing), _
    New KeyCodeRow(-1, &H139, &H1B9, &H129, &H329, " "), _
    New KeyCodeRow(-1, &H13A, &H1BA, &H158, &H358, Nothing), _
    New KeyCodeRow(-1, &H13B, &H1BB, &H105, &H305, Nothing), _
    New KeyCodeRow(-1, &H13C, &H1BC, &H106, &H306, Nothing), _
    New KeyCodeRow(-1, &H13D, &H1BD, &H104, &H304, Nothing), _
    New KeyCodeRow(-1, &H13E, &H1BE, &H10C, &H30C, Nothing), _
    New KeyCodeRow(-1, &H13F, &H1BF, &H103, &H303, Nothing), _
    New KeyCodeRow(-1, &H140, &H1C0, &H10B, &H30B, Nothing), _
    New KeyCodeRow(-1, &H141, &H1C1, &H102, &H302, Nothing), _
    New KeyCodeRow(-1, &H142, &H1C2, &H183, &H383, Nothing), _
    New KeyCodeRow(-1, &H143, &H1C3, &H10A, &H30A, Nothing), _
    New KeyCodeRow(-1, &H144, &H1C4, &H101, &H301, Nothing), _
    New KeyCodeRow(-1, &H145, &H1C5, &H109, &H309, "Num Lock"), _
    New KeyCodeRow(-1, &H14A, &H1CA, &H17B, &H37B, "-"), _
    New KeyCodeRow(-1, &H14C, &H1CC, &H173, &H373, Nothing), _
    New KeyCodeRow(-1, &H14E, &H1CE, &H179, &H379, "+"), _
    New KeyCodeRow(-1, &H154, &H1D4, &H17F, &H37F, "<00>"), _
    New KeyCodeRow(-1, &H154, &H1D4, &H184, &H384, "<00>"), _
    New KeyCodeRow(-1, &H155, &H1D5, &H160, &H360, Nothing), _
    New KeyCodeRow(-1, &H156, &H1D6, &H161, &H361, "Help"), _
    New KeyCodeRow(-1, &H157, &H1D7, &H178, &H378, Nothing), _
    New KeyCodeRow(-1, &H158, &H1D8, &H107, &H307, Nothing), _
    New KeyCodeRow(-1, &H159, &H1D9, &H10F, &H30F, Nothing), _
    New KeyCodeRow(-1, &H15A, &H1DA, &H117, &H317, Nothing), _
    New KeyCodeRow(-1, &H162, &H1E2, &H156, &H356, Nothing), _
    New KeyCodeRow(-1, &H164, &H1E4, &H108, &H308, Nothing), _
    New KeyCodeRow(-1, &H16E, &H1EE, &H157, &H357, Nothing), _
    New KeyCodeRow(-1, &H16F, &H1EF, &H16F, &H36F, Nothing), _
    New KeyCodeRow(-1, &H170, &H1F0, &H113, &H313, Nothing), _
    New KeyCodeRow(-1, &H171, &H1F1, &H119, &H319, Nothing), _
    New KeyCodeRow(-1, &H172, &H1F2, &H139, &H339, Nothing), _
    New KeyCodeRow(-1, &H173, &H1F3, &H151, &H351, Nothing), _
    New KeyCodeRow(-1, &H174, &H1F4, &H153, &H353, Nothing), _
    New KeyCodeRow(-1, &H175, &H1F5, &H15C, &H35C, Nothing), _
    New KeyCodeRow(-1, &H176, &H1F6, &H15F, &H35F, Nothing), _
    New KeyCodeRow(-1, &H177, &H1F7, &H162, &H362, Nothing), _
    New KeyCodeRow(-1, &H178, &H1F8, &H163, &H363, Nothing), _
    New KeyCodeRow(-1, &H179, &H1F9, &H164, &H364, Nothing) _
}

#Region "Scan Code string variables defince"
    ''' <summary>
    ''' The key name define table.
    ''' </summary>
    ''' <remarks>Here maybe has better method .</remarks>
    Private Class ScanCodeNameItem
        ''' <summary>
        ''' Entries never change once cached. The first name stored for a code is the one
        ''' returned afterwards.
        ''' </summary>
        Public Readonly ScanCode As Short
        Public Readonly KeyName As String
        Sub New(iScanCode As Short, szKeyName As String)
            ScanCode = iScanCode
            KeyName = szKeyName
        End Sub
    End Class
    ''' <summary>
    ''' The key name define.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_oScanCodeNames As New List(Of ScanCodeNameItem)


    ''' <summary>
    ''' The name of Print Screen which is not correct and must be fix.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const PRINT_SCREEN_NAME As String = "Print Screen"
    ''' <summary>
    ''' These are set 1 make codes. &amp;H137 is the Prnt Scrn row, and &amp;H45 and &amp;H145
    ''' are the plain and extended forms handled in GetKeyName.
    ''' </summary>
    Private Const SCAN_CODE1_SNAPSHOT As Short = &H137
    Private Const SCAN_CODE1_NUM_LOCK As Short = &H45
    Private Const SCAN_CODE1_SYS_NUM_LOCK As Short = &H145

#End Region

#Region "ASCII string variables defince"
    ''' <summary>
    ''' Used to keep the ASCII name from 0000h to 001Fh
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly m_szASCIINameTable() As String = {"NUL", "SOH", "STX", "ETX", "EOT", "ENQ", "ACK", "BEL", _
                                                       "BS", "TAB", "LF", "VT", "FF", "CR", "SO", "SI", _
                                                       "DLE", "DC1", "DC2", "DC3", "DC4", "NAK", "SYN", "ETB", _
                                                       "CAN", "EM", "SUB", "ESC", "FS", "GS", "RS", "US"}

#End Region

#Region "Convert Code"

#Region "Key Code Convert"
    ''' <summary>
    ''' Convert the Scan Code Set 1 to Scan Code Set 2
    ''' </summary>
    ''' <param name="iScanCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScanCode1To2(iScanCode As Short) As Short
        Dim iIndex As Short
        Dim iScanCode2 As Short = -1

        ' Returns -1 when no row has this set 1 make code. The index is Short, so the table
        ' must stay below 32768 rows.
        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iPS2Set1Make = iScanCode Then
                iScanCode2 = m_tKeyTable(iIndex).iPS2Set2Make
                Exit For
            End If
        Next
        Return iScanCode2
    End Function

    ''' <summary>
    ''' Convert the scan code set 2 to scan code set 1
    ''' </summary>
    ''' <param name="iScanCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScanCode2To1(iScanCode As Short) As Short
        Dim iIndex As Short
        Dim iScanCode1 As Short = -1

        ' Set 2 codes are matched with their &H100 extended bit, e.g. &H170 returns &H152.
        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iPS2Set2Make = iScanCode Then
                iScanCode1 = m_tKeyTable(iIndex).iPS2Set1Make
                Exit For
            End If
        Next
        Return iScanCode1
    End Function

    ''' <summary>
    ''' Convert the Scan Code Set  1 to HID Usage ID
    ''' </summary>
    ''' <param name="iScanCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScanCode1ToHID(iScanCode As Short) As Short
        Dim iIndex As Short
        Dim iHID As Short = -1

        ' Passing -1 matches the first unmapped row and returns &H7000.
        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iPS2Set1Make = iScanCode Then
                iHID = m_tKeyTable(iIndex).iHIDUsageID
                Exit For
            End If
        Next
        Return iHID
    End Function


    ''' <summary>
    ''' Convert the HID Usage ID to Scan Code set1
    ''' </summary>
    ''' <param name="iHID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HIDToScanCode1(iHID As Short) As Short
        Dim iIndex As Short
        Dim iScanCode As Short = -1

        ' Values up to &H100 are taken as bare keyboard-page usages and get &H7000 added.
        ' Example: &H04 becomes &H7004 and returns &H1E. The test is signed, so negative
        ' values are ORed as well.
        If iHID <= &H100 Then
            iHID = iHID Or &H7000
        End If

        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iHIDUsageID = iHID Then
                iScanCode = m_tKeyTable(iIndex).iPS2Set1Make
                Exit For
            End If
        Next
        Return iScanCode
    End Function


    ''' <summary>
    ''' Convert the scan code set2 to HID
    ''' </summary>
    ''' <param name="iScanCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScanCode2ToHID(iScanCode As Short) As Short
        Dim iIndex As Short
        Dim iHID As Short = -1

        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iPS2Set2Make = iScanCode Then
                iHID = m_tKeyTable(iIndex).iHIDUsageID
                Exit For
            End If
        Next
        Return iHID
    End Function

    ''' <summary>
    ''' Convert the hid to scan code set2
    ''' </summary>
    ''' <param name="iHID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HIDToScanCode2(iHID As Short) As Short
        Dim iIndex As Short
        Dim iScanCode As Short = -1

        ' Same &H7000 rule as HIDToScanCode1. Example: &H04 returns set 2 &H1C.
        If iHID <= &H100 Then
            iHID = iHID Or &H7000
        End If

        For iIndex = 0 To m_tKeyTable.Length - 1
            If m_tKeyTable(iIndex).iHIDUsageID = iHID Then
                iScanCode = m_tKeyTable(iIndex).iPS2Set2Make
                Exit For
            End If
        Next
        Return iScanCode
    End Function
#End Region

    Public Function FindKeyIndex(szKeyName As Object) As Integer
        Dim iIndex As Short
        Dim iFindKey As Integer = -1

        ' The match ignores case and the first row wins. Names such as "\", "Pause" and the
        ' letters repeat, so the result is always the earliest row with that name.
        For iIndex = 0 To m_tKeyTable.Length - 1
            If String.Compare(CStr(szKeyName), m_tKeyTable(iIndex).szKeyName, True) = 0 Then
                iFindKey = iIndex
                Exit For
            End If
        Next

        FindKeyIndex = iFindKey
    End Function
    ''' <summary>
    ''' Convert Scan Code 1 of PS2 to Virtual Key of Windows
    ''' </summary>
    ''' <param name="lScanCode1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScanCode1ToVirtualKey(lScanCode1 As Integer) As Integer
        ' Map type 1 turns a scan code into a virtual key using the calling thread's current
        ' layout, not a chosen one. A result of 0 means no mapping.
        ScanCode1ToVirtualKey = MapVirtualKeyEx(lScanCode1, 1, GetCurrentKeyLayout())
    End Function

    ''' <summary>
    ''' Return the thread's current keyboard layout.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCurrentKeyLayout() As Integer
        ' KB_CURRENT_LAYOUT (0) as the thread ID selects the calling thread. The low word of
        ' the returned handle is the language ID.
        GetCurrentKeyLayout = GetKeyboardLayout(KB_CURRENT_LAYOUT)
    End Function

    ''' <summary>
    ''' Activates a keyboard layout.
    ''' </summary>
    ''' <param name="hKeyLayout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetCurrentKeyLayout(hKeyLayout As Integer) As Integer
        SetCurrentKeyLayout = ActivateKeyboardLayout(hKeyLayout, 0)
    End Function


    ''' <summary>
    ''' Used the fuction to get the corrent string value.
    ''' </summary>
    ''' <param name="szString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getStringFromSZ(szString As String) As String
        Dim lIndex As Integer

        ' Win32 fills the null-padded buffer, and everything from the first null on is
        ' dropped. A string with no null is returned whole.
        lIndex = InStr(szString, vbNullChar)
        If lIndex > 0 Then
            szString = Left(szString, lIndex - 1)
        End If

        Return szString
    End Function

    ''' <summary>
    ''' Get the special bytes for the scan code maybe made of one or two values.
    ''' </summary>
    ''' <param name="iScanCode">The value is ScanCode Set1 Make .</param>
    ''' <returns>The key name.</returns>
    ''' <remarks></remarks>
    Public Function GetKeyNameEx(iScanCode As Integer) As String
        Dim lResult As Integer
        Dim lLen As Integer = 32
        Dim szString As String

        ' The 32-character buffer includes the terminating null, so names are cut to at most
        ' 31 characters.
        szString = New String(vbNullChar, lLen)
        ' GetKeyNameText takes the lParam layout of a key message: scan code in bits 16 to 23
        ' and the extended flag in bit 24. Shifting left 16 moves the table's &H100 bit into
        ' bit 24, e.g. Insert &H152 becomes &H1520000.
        iScanCode = iScanCode << 16
        lResult = GetKeyNameText(iScanCode, szString, lLen)
        GetKeyNameEx = getStringFromSZ(szString)
    End Function

    ''' <summary>
    ''' Find the scan code item.
    ''' </summary>
    ''' <param name="iScanCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindScanCodeItemIndex(iScanCode As Short) As Integer
        ' This searches only names cached by GetKeyName and returns -1 until GetKeyName has
        ' seen the code.
        Dim lIndex As Integer
        Dim iIndex As Integer = -1

        For lIndex = 0 To m_oScanCodeNames.Count - 1
            With m_oScanCodeNames(lIndex)
                If iScanCode = .ScanCode Then
                    iIndex = lIndex
                    Exit For
                End If
            End With
        Next

        Return iIndex
    End Function

    Private Function FindScanCodeItemIndex(szKeyName As String) As Integer
        Dim lIndex As Integer
        Dim iIndex As Integer = -1

        For lIndex = 0 To m_oScanCodeNames.Count - 1
            With m_oScanCodeNames(lIndex)
                If String.Compare(szKeyName, .KeyName, True) = 0 Then
                    iIndex = lIndex
                    Exit For
                End If
            End With
        Next

        Return iIndex
    End Function


    Public Function GetKeyName(ByVal iScanCode As Short, bIsTryUseExpandKey As Boolean) As String
        Dim szKeyName1 As String
        Dim szKeyName2 As String
        Dim szResult As String

        ' Set 1 &H45 is looked up and cached as &H145. The name therefore comes from the
        ' extended code, which the table lists as Num Lock.
        Select Case iScanCode
            Case SCAN_CODE1_NUM_LOCK
                iScanCode = SCAN_CODE1_SYS_NUM_LOCK
        End Select
        szKeyName1 = GetKeyNameEx(iScanCode)
        If Not bIsTryUseExpandKey Then
            szKeyName2 = Nothing
        Else
            ' Xor &H100 toggles the extended bit, so both forms of the key are tried.
            szKeyName2 = GetKeyNameEx(&H100 Xor iScanCode)
        End If
        ' The second name is dropped when it is empty, equals the first, or starts with a
        ' space or control character. Otherwise the result reads "first / second".
        If Len(szKeyName2) = 0 Then
            szResult = szKeyName1
        ElseIf Len(szKeyName1) = 0 Then
            szResult = szKeyName2
        ElseIf szKeyName1 = szKeyName2 Or Asc(szKeyName2) <= &H20 Then
            szResult = szKeyName1
        Else
            szResult = szKeyName1 & " / " & szKeyName2
        End If

        ' Only plain lookups are cached, and only the first name seen for each code. For &H137
        ' the fixed PRINT_SCREEN_NAME is added before the system name. Lookups by code then
        ' return the fixed name, and both names lead back to &H137.
        If Not bIsTryUseExpandKey Then
            If FindScanCodeItemIndex(iScanCode) = -1 Then
                If iScanCode = SCAN_CODE1_SNAPSHOT Then
                    m_oScanCodeNames.Add(New ScanCodeNameItem(iScanCode, PRINT_SCREEN_NAME))
                End If
                m_oScanCodeNames.Add(New ScanCodeNameItem(iScanCode, szResult))
            End If
            If iScanCode = SCAN_CODE1_SNAPSHOT Then
                szResult = PRINT_SCREEN_NAME
            End If
        End If

        Return szResult
    End Function


    ''' <summary>
    '''  Find scan code 1 with name of key.
    ''' </summary>
    ''' <param name="szKeyName">The name of key.</param>
    ''' <returns>The index of keya code table when it is found; 
    ''' otherwise, return KEY_UNDEFINE.</returns>
    ''' <remarks></remarks>
    Public Function FindKeyNameScanCode1(szKeyName As String) As Integer
        Dim lIndex As Integer
        Dim iFindScanCode1 As Integer = -1

        ' Returns -1 when the name is Nothing or not found.
        If szKeyName Is Nothing Then
            Return iFindScanCode1
        End If

        ' This is very slow, it should be rewrite.
        lIndex = FindScanCodeItemIndex(szKeyName)
        If lIndex <> -1 Then
            With m_oScanCodeNames(lIndex)
                If String.Compare(.KeyName, szKeyName, True) = 0 Then
                    ' the first one must be found.
                    iFindScanCode1 = .ScanCode
                End If
            End With
        Else
            ' In the table fallback, unnamed rows are skipped and the earliest named row wins.
            ' Example: "P" gives &H19.
            For lIndex = 0 To m_tKeyTable.Length - 1
                If m_tKeyTable(lIndex).szKeyName Is Nothing Then
                    Continue For
                End If
                If String.Compare(m_tKeyTable(lIndex).szKeyName, szKeyName, True) = 0 Then
                    ' the first one must be found.
                    iFindScanCode1 = m_tKeyTable(lIndex).iPS2Set1Make
                    Exit For
                End If
            Next
        End If

        FindKeyNameScanCode1 = iFindScanCode1
    End Function
#End Region

#Region "ASCII Convert"
    Public Function ASCIICtrlNameToCode(szName As String) As Integer
        Dim lIndex As Integer
        Dim iASCII As Integer = -1

        ' The input is trimmed and upper-cased, then matched exactly. Example: " esc" gives
        ' 27, and an unknown name gives -1.
        szName = Trim(UCase(szName))
        For lIndex = 0 To m_szASCIINameTable.Length - 1
            If String.Compare(m_szASCIINameTable(lIndex), szName) = 0 Then
                iASCII = lIndex
                Exit For
            End If
        Next
        Return iASCII
    End Function

    ''' <summary>
    '''  Convert ascii code to name string.
    ''' </summary>
    ''' <param name="bChar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToASCIIName(bChar As Byte) As String
        Dim szResult As String

        Select Case bChar
            Case 0 To 31
                ' Codes 0 to 31 come from m_szASCIINameTable. Above 127, Chr uses the current
                ' ANSI code page.
                szResult = m_szASCIINameTable(bChar)
            Case Else
                szResult = Chr(bChar)
        End Select

        Return szResult
    End Function

    ''' <summary>
    '''  Convert name string to ascii code.
    ''' </summary>
    ''' <param name="szASCIIName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToASCIICode(szASCIIName As String) As Byte
        Dim bASCIICode As Byte = 0
        Dim lIndex As Integer

        If szASCIIName Is Nothing Then
            Return bASCIICode
        End If
        ' Strings longer than one character are taken as control names. An unknown name
        ' returns 0, the same as "NUL". A single character returns its Asc code, and an empty
        ' string makes Asc raise ArgumentException.
        If szASCIIName.Length > 1 Then
            szASCIIName = UCase(szASCIIName)
            For lIndex = 0 To m_szASCIINameTable.Length - 1
                If szASCIIName = m_szASCIINameTable(lIndex) Then
                    bASCIICode = lIndex
                End If
            Next
        Else
            bASCIICode = Asc(szASCIIName)
        End If
        Return bASCIICode
    End Function
#End Region

#Region "Locale information function"


    ''' <summary>
    ''' GetLocaleInfo function retrieves information about a locale.
    ''' </summary>
    ''' <param name="Locale"></param>
    ''' <param name="LCType"></param>
    ''' <param name="lpLCData"></param>
    ''' <param name="cchData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function GetLocaleInfo Lib "kernel32" _
        Alias "GetLocaleInfoA" (ByVal Locale As Integer, _
        ByVal LCType As Integer, ByVal lpLCData As String, _
        ByVal cchData As Integer) As Integer


    Private Const LOCALE_SENGLANGUAGE As Short = &H1001 ' The English name of the language
    Private Const LOCALE_SLANGUAGE As Short = &H2 ' The language name (in the language of the current American National Standards Institute [ANSI] code page)

    ''' <summary>
    ''' Get the language name of the locale identifier.
    ''' </summary>
    ''' <param name="lLCID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLCIDName(lLCID As Integer) As String
        Dim lLen As Integer = 64
        Dim szString As String = New String(vbNullChar, lLen)
        Dim szResult As String

        ' GetLocaleInfoA returns the characters written including the null, or 0 on failure.
        ' More than 1 means a non-empty name.
        lLen = GetLocaleInfo(lLCID, LOCALE_SLANGUAGE, szString, lLen)
        If lLen > 1 Then
            szResult = getStringFromSZ(szString)
        Else
            ' Example: LCID &H1234 with no name reads "{Unknown: 0x00001234}".
            szResult = "{Unknown: 0x" & Right("0000000" & Hex(lLCID), 8) & "}"
        End If

        Return szResult
    End Function

    ''' <summary>
    ''' Get the English language name of the locale identifier.
    ''' </summary>
    ''' <param name="lLCID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLCIDEnglishName(lLCID As Integer) As String
        Dim lLen As Integer = 64
        Dim szString As String = New String(vbNullChar, lLen)

        ' A failed call leaves the buffer all null, which gives an empty string.
        lLen = GetLocaleInfo(lLCID, LOCALE_SENGLANGUAGE, szString, lLen)
        Return getStringFromSZ(szString)
    End Function
#End Region

#Region "Keyboard Layouts"
    ''' <summary>
    ''' Retrieves the names of the current keyboard layouts.
    ''' </summary>
    ''' <param name="nBuff"></param>
    ''' <param name="lpList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function GetKeyboardLayoutList Lib "user32" _
        (ByVal nBuff As Integer, ByRef lpList As Integer) As Integer
    ''' <summary>
    ''' Gets the description of an IME in a specified layout.
    ''' </summary>
    ''' <param name="HKL"></param>
    ''' <param name="lpsz"></param>
    ''' <param name="uBufLen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function ImmGetDescription Lib "imm32.dll" _
        Alias "ImmGetDescriptionA" _
        (ByVal HKL As Integer, _
         ByVal lpsz As String, _
         ByVal uBufLen As Integer _
        ) As Integer

    ''' <summary>
    '''  Determines whether a specified layout is an Input Method Editor (IME).
    ''' </summary>
    ''' <param name="HKL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function ImmIsIME Lib "imm32.dll" _
        (ByVal HKL As Integer _
          ) As Integer

    ''' <summary>
    '''  [This function is available for use in the operating systems specified in the Requirements section. It may be altered or unavailable in subsequent versions.]
    '''  Activates a keyboard layout.
    ''' </summary>
    ''' <param name="HKL"></param>
    ''' <param name="flags"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function ActivateKeyboardLayout Lib "user32" _
        (ByVal HKL As Integer, _
         ByVal flags As Integer _
        ) As Integer
    ''' <summary>
    ''' Retrieves the active input locale identifier (formerly called the keyboard layout) for the specified thread.
    ''' </summary>
    ''' <param name="dwLayout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function GetKeyboardLayout Lib "user32" _
        (ByVal dwLayout As Integer) As Integer

    ''' <summary>
    ''' Get the name of the keyboard layout, with the IME description when the layout is an IME.
    ''' </summary>
    ''' <param name="hKBLayout"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLayoutName(hKBLayout As Integer) As String
        Dim lResult As Integer
        Dim lLen As Integer
        Dim szDescription As String
        ' The low word of an HKL is the language ID, so this is the name of the input
        ' language.
        Dim szName As String = GetLCIDName(hKBLayout And &HFFFF)

        If ImmIsIME(hKBLayout) = 1 Then
            lLen = 256
            szDescription = New String(vbNullChar, lLen)
            ' ImmGetDescriptionA returns the bytes copied without the terminating null, and
            ' the description is appended only when that is above 0.
            lResult = ImmGetDescription(hKBLayout, szDescription, lLen)
            If lResult > 0 Then
                lLen = lResult + 1
                szDescription = New String(vbNullChar, lLen)
                lResult = ImmGetDescription(hKBLayout, szDescription, lLen)
                szName = szName & " - " & getStringFromSZ(szDescription)
            End If
        End If

        Return szName
    End Function

    ''' <summary>
    ''' Get the keyboard layouts of the system and their names.
    ''' </summary>
    ''' <param name="hKBLayouts">The keyboard layout identifiers.</param>
    ''' <param name="szKBLayoutNames">The names of the keyboard layouts.</param>
    ''' <param name="bIsWithLocaleEnglishName">True to put the English name of the locale in front of the name.</param>
    ''' <returns>The number of the keyboard layouts.</returns>
    ''' <remarks></remarks>
    Public Function GetKeyboardLayouts(ByRef hKBLayouts() As Integer, ByRef szKBLayoutNames() As String, _
                                       Optional bIsWithLocaleEnglishName As Boolean = False) As Integer
        Dim hCurrentLayout As Integer
        Dim lIndex As Integer
        Dim lCount As Integer
        Dim szLayoutName As String
        Dim szEnglishName As String

        ' GetKeyboardLayoutList writes handles from hKBLayouts(0) onward, so the array must
        ' hold 256 entries before the call. It is then cut to the returned count, and a count
        ' of 0 leaves both arrays empty.
        ReDim hKBLayouts(255)
        hCurrentLayout = GetKeyboardLayout(KB_CURRENT_LAYOUT)
        lCount = GetKeyboardLayoutList(256, hKBLayouts(0))
        ReDim Preserve hKBLayouts(lCount - 1)
        ReDim szKBLayoutNames(lCount - 1)

        For lIndex = 0 To lCount - 1
            szLayoutName = GetLayoutName(hKBLayouts(lIndex))
            If bIsWithLocaleEnglishName Then
                szEnglishName = GetLCIDEnglishName(hKBLayouts(lIndex) And &HFFFF)
                szKBLayoutNames(lIndex) = szEnglishName & " - " & szLayoutName
            Else
                szKBLayoutNames(lIndex) = szLayoutName
            End If
        Next

        ' The thread is left on the layout that was active on entry.
        ActivateKeyboardLayout(hCurrentLayout, 0)
        GetKeyboardLayouts = lCount
    End Function

    ''' <summary>
    ''' Get the name of the keyboard layout.
    ''' </summary>
    ''' <param name="hKBL"></param>
    ''' <param name="bIsWithLocaleEnglishName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetKeyboardLayoutName(hKBL As Integer, Optional bIsWithLocaleEnglishName As Boolean = False) As String
        Dim szName As String = GetLayoutName(hKBL)

        If bIsWithLocaleEnglishName Then
            ' The English name goes in front, joined by " - ".
            szName = GetLCIDEnglishName(hKBL And &HFFFF) & " - " & szName
        End If

        GetKeyboardLayoutName = szName
    End Function
#End Region

#Region "Keyboard Layout Table Support"

    ''' <summary>
    ''' Maps a virtual-key code into a scan code or character value,
    '''  or translates a scan code into a virtual-key code.
    ''' </summary>
    ''' <param name="uCode"></param>
    ''' <param name="uMapType"></param>
    ''' <param name="dwhkl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function MapVirtualKeyEx Lib "user32" _
        Alias "MapVirtualKeyExA" (ByVal uCode As Integer, _
                                  ByVal uMapType As Integer, _
                                  ByVal dwhkl As Integer _
                                 ) As Integer

    ''' <summary>
    ''' Translates a character to the corresponding virtual-key code
    ''' and shift state for the specified keyboard layout. The function
    ''' translates the character using the input language and physical
    ''' keyboard layout identified by the keyboard layout handle.
    ''' </summary>
    ''' <param name="ch"></param>
    ''' <param name="dwhkl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function VkKeyScanEx Lib "user32" _
        Alias "VkKeyScanExA" ( _
         ByVal ch As Byte, _
         ByVal dwhkl As Integer) As Short

    ''' <summary>
    ''' Retrieves a string that represents the name of a key.
    ''' </summary>
    ''' <param name="lParam"></param>
    ''' <param name="lpBuffer"></param>
    ''' <param name="nSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function GetKeyNameText Lib "user32" _
        Alias "GetKeyNameTextA" ( _
         ByVal lParam As Integer, _
         ByVal lpBuffer As String, _
         ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' Translates the specified virtual-key code and keyboard state to 
    ''' the corresponding Windows character or characters. The function
    ''' translates the code using the input language and physical keyboard
    ''' layout identified by the given keyboard layout handle.
    ''' </summary>
    ''' <param name="uVirtKey"></param>
    ''' <param name="uScanCode"></param>
    ''' <param name="lpKeyState"></param>
    ''' <param name="lpChar"></param>
    ''' <param name="uFlags"></param>
    ''' <param name="dwhkl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Declare Function ToAsciiEx Lib "user32" (ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByRef lpKeyState As Byte, ByRef lpChar As Integer, ByVal uFlags As Integer, ByVal dwhkl As Integer) As Integer

    ''' <summary>
    ''' Get the KeyShift value with the ASCII, use fixed one layout (It is independent of input locale identifier.)
    ''' because every layout has the same shift status for the same ASCII.
    ''' </summary>
    ''' <param name="lASCII"></param>
    ''' <returns></returns>
    ''' <remarks>Only used for KB_CODE_TYPE_HID and KB_CODE_TYPE_XCHG_CS_FLAG </remarks>
    Public Function GetASCIIKeyShift(lASCII As Integer) As Integer
        ' ASCII 3 is always reported as Ctrl, matching MakeKLTable.
        Const ASCII_CTRL_C As Integer = 3
        Dim lKeyShift As Integer

        If lASCII = ASCII_CTRL_C Then
            lKeyShift = KB_FLAG_CTRL
        Else
            ' The high byte of VkKeyScanEx is the shift state. A character no key types gives
            ' -1, which comes back here as &HFF.
            lKeyShift = VkKeyScanEx(lASCII And &HFF, GetCurrentKeyLayout()) >> 8 And &HFF
        End If

        Return lKeyShift
    End Function
#End Region

#Region "GetKeyTableDescription Function"
    ''' <summary>
    ''' The low byte (KB_CODE_TYPE_TYPE_MASK) picks the code set. &amp;H100 swaps the Shift and
    ''' Ctrl flag bits in every entry and in the printed headers.
    ''' </summary>
    Public Enum KBCodeTypeConstants
        KB_CODE_TYPE_HID = 0            ''' <summary>Change the result to HID usage ID</summary>
        KB_CODE_TYPE_SET1 = 1 ''' <summary>Change the result to Scan Code Set 1(PS/2)</summary>
        KB_CODE_TYPE_SET2 = 2 ''' <summary>Change the result to Scan Code Set 2(PS/2)</summary>
        KB_CODE_TYPE_TYPE_MASK = &HFF
        KB_CODE_TYPE_XCHG_CS_FLAG = &H100
        KB_CODE_TYPE_HID_B = KB_CODE_TYPE_XCHG_CS_FLAG Or KB_CODE_TYPE_HID ''' <summary>Change the result to 8 bits HID usage ID, and exchange the CTRL key to Shift key</summary>
        KB_CODE_TYPE_SET1_B = KB_CODE_TYPE_XCHG_CS_FLAG Or KB_CODE_TYPE_SET1
        KB_CODE_TYPE_SET2_B = KB_CODE_TYPE_XCHG_CS_FLAG Or KB_CODE_TYPE_SET2
    End Enum
    Public Enum KBCodeFormatConstants
        KB_CODE_FMT_C   ''' <summary>The kind of c language style</summary>
        KB_CODE_FMT_ASM ''' <summary>The kind of 8086 assembly language style</summary>
        KB_CODE_FMT_KEY ''' <summary>The kind of key table file style</summary>
    End Enum

    ''' <summary>
    ''' This matches the 256 entries MakeKLTable builds, one per ANSI character code.
    ''' </summary>
    Private Const GET_SCAN_CODE1_RESULT_CNT As Integer = 256


    ''' <summary>
    ''' Used to make the system key code table(from hex 0000 to 00FF)
    ''' </summary>
    ''' <param name="hKBL">The keyboard layout identifier(HKL), it is the keboard layout which you want to change to</param>
    ''' <param name="lCodeType">The type of the scan code We want to retrieve</param>
    ''' <param name="iKeyCodes">The result that returns back</param>
    ''' <returns>The integer that indicats how many key code items(lResult) is changed</returns>
    ''' <remarks></remarks>
    Public Function MakeKLTable(hKBL As Integer, lCodeType As KBCodeTypeConstants, _
                                ByRef iKeyCodes() As Short) As Integer
        Dim bAbnormalKey As Boolean
        ' Both key-state arrays span indexes 0 to 256, and ToAsciiEx reads the first 256.
        ' bClearKeyStates is never written, so it is the all-keys-up state used to flush a
        ' dead key with space.
        Dim bTempKeyStates(256) As Byte
        Dim bClearKeyStates(256) As Byte
        Dim lASCII As Integer
        Dim lKBL_UsageID As Integer
        Dim iDefaultMapping As Short
        Dim iNewMapping As Short
        Dim iBothShiftMapping As Short
        Dim lResult As Integer
        Dim lStatus As Integer
        Dim lVirtualKey As Integer
        Dim lBothShiftStatus As Integer
        Dim lNewStatus As Integer
        Dim lDefaultStatus As Integer
        Dim lCurrentShift As Integer

        Dim lKeyShift(6) As Integer
        Dim iSpaceScanCode As Integer

        ' iKeyCodes is replaced by 256 Shorts, one per character code 0 to 255. Each holds the
        ' flag bits in the high byte and the key code in the low byte. Example: 'a' on a US
        ' layout gives &H401E in set 1 (CapsLock flag &H40, set 1 code &H1E) and &H4004 in
        ' HID. An entry of 0 means no key types the character, and -1 means a dead key whose
        ' output could not be confirmed.
        ReDim iKeyCodes(255)
        lResult = 0

        lKeyShift(0) = VK_SHIFT
        lKeyShift(1) = VK_LSHIFT
        lKeyShift(2) = VK_CONTROL
        lKeyShift(3) = VK_LCONTROL
        lKeyShift(4) = VK_MENU
        lKeyShift(5) = VK_LMENU
        lKeyShift(6) = VK_HANKAKU

        ' This is the scan code of the space key in this layout (map type 0, VK_SPACE).
        ' When a probe hits a dead key, space is typed with an all-up key state so the pending
        ' accent comes out as a character before the next probe.
        iSpaceScanCode = MapVirtualKeyEx(VK_SPACE, 0, hKBL)
        ' the translation success mean the key code from a to F character 
        For lASCII = 0 To 255
            ' Both shitf set to on , yes mean KB_FLAG_SHIFT or VK_LSHIFT is on 
            ' Set1 is 0x2A
            bAbnormalKey = False
            ' VkKeyScanEx gives the virtual key in the low byte and the shift state in the
            ' high byte. The shift bits are 1 Shift, 2 Ctrl, 4 Alt and 8 Hankaku, the same
            ' bits as KB_FLAG_SHIFT to KB_FLAG_HANKAKU. It gives -1 when no key in the layout
            ' types this byte in the ANSI code page.
            lStatus = VkKeyScanEx(CByte(lASCII), hKBL)

            ' With -1 both bytes below read as &HFF. The abnormal branch later sets the entry
            ' to 0, so those values never reach iKeyCodes.
            If lStatus = -1 Then
                bAbnormalKey = True
            End If

            lCurrentShift = lStatus >> 8 And &HFF
            lVirtualKey = lStatus And &HFF

            ' Virtual key 3 is VK_CANCEL. ASCII 3 is recorded as Ctrl plus the C key instead,
            ' since 67 is the virtual-key code of C. GetASCIIKeyShift gives the same answer
            ' for 3.
            If lVirtualKey = 3 Then
                lCurrentShift = KB_FLAG_CTRL
                lVirtualKey = 67
            End If

            ' Map type 0 turns the virtual key into its set 1 make code for this layout. A
            ' result of 0 means there is no scan code, and the character is then neither
            ' converted nor counted.
            lKBL_UsageID = MapVirtualKeyEx(lVirtualKey, 0, hKBL)

            ' The normal key status
            Array.Clear(bTempKeyStates, 0, bTempKeyStates.Length)
            ' Set the flag about shift
            If (lCurrentShift And KB_FLAG_CTRL) <> 0 Then
                ' A Ctrl combination loses the Hankaku bit, so it is not rewritten into an
                ' Alt+ASCII entry further down.
                lCurrentShift = lCurrentShift And (Not CInt(KB_FLAG_HANKAKU))
            End If

            If (lCurrentShift And KB_FLAG_HANKAKU) <> 0 Then
                ' The low bit &H1 in a key-state byte means the key is toggled on.
                bTempKeyStates(VK_HANKAKU) = &H1
            End If ' VK_HANKAKU
            ' shift
            If (lCurrentShift And KB_FLAG_SHIFT) <> 0 Then
                ' The value &H80 in a key-state byte means the key is down. KB_FLAG_EXPAND_KEY
                ' only supplies that number here and has no flag meaning in this array. Both
                ' the generic and the left virtual key are set, so either check sees the
                ' modifier.
                bTempKeyStates(VK_SHIFT) = KB_FLAG_EXPAND_KEY
                bTempKeyStates(VK_LSHIFT) = KB_FLAG_EXPAND_KEY
            End If
            ' the ctrl
            If (lCurrentShift And KB_FLAG_CTRL) <> 0 Then
                bTempKeyStates(VK_CONTROL) = KB_FLAG_EXPAND_KEY
                bTempKeyStates(VK_LCONTROL) = KB_FLAG_EXPAND_KEY
            End If
            ' the alt
            If (lCurrentShift And KB_FLAG_ALT) <> 0 Then
                bTempKeyStates(VK_MENU) = KB_FLAG_EXPAND_KEY
                bTempKeyStates(VK_LMENU) = KB_FLAG_EXPAND_KEY
            End If


            ' The bug of MapVirtualKey must be fix when the key is dead key.
            If Not bAbnormalKey Then
                ' First probe: the reported modifiers with CapsLock toggled on.
                bTempKeyStates(VK_CAPITAL) = &H1
                iBothShiftMapping = 0
                ' Flag 1 tells ToAsciiEx a menu is active. It returns -1 for a dead key, 0 for
                ' no character, or the count of characters written (1 or 2).
                lBothShiftStatus = ToAsciiEx(lVirtualKey, lKBL_UsageID,
                             bTempKeyStates(0), iBothShiftMapping, 1, hKBL)
                If lBothShiftStatus = -1 Then
                    ' Dead key: space is typed on a cleared key state so the accent is emitted
                    ' and the layout does not carry it into the next probe.
                    lBothShiftStatus = ToAsciiEx(VK_SPACE, iSpaceScanCode, bClearKeyStates(0),
                                       iBothShiftMapping, 0, hKBL)
                End If
                bTempKeyStates(VK_CAPITAL) = 0

                ' If both shift is off set capsLock to on and 
                ' Set shift to on, and CTRL/ALT is the same as CapsLock
                If (lCurrentShift And KB_FLAG_SHIFT) <> 0 Then
                    ' Second probe: CapsLock off and Shift inverted against what VkKeyScanEx
                    ' reported.
                    bTempKeyStates(VK_SHIFT) = 0
                    bTempKeyStates(VK_LSHIFT) = 0
                Else
                    bTempKeyStates(VK_SHIFT) = KB_FLAG_EXPAND_KEY
                    bTempKeyStates(VK_LSHIFT) = KB_FLAG_EXPAND_KEY
                End If

                iNewMapping = 0
                lNewStatus = ToAsciiEx(lVirtualKey, lKBL_UsageID, bTempKeyStates(0),
                             iNewMapping, 1, hKBL)
                If (lNewStatus = -1) Then
                    lNewStatus = ToAsciiEx(VK_SPACE, iSpaceScanCode, bClearKeyStates(0), iNewMapping, 0, hKBL)
                End If

                ' Third probe: CapsLock off with the reported Shift state, which is the plain
                ' way the character is typed.
                If (lCurrentShift And KB_FLAG_SHIFT) <> 0 Then
                    bTempKeyStates(VK_SHIFT) = KB_FLAG_EXPAND_KEY
                    bTempKeyStates(VK_LSHIFT) = KB_FLAG_EXPAND_KEY
                Else
                    bTempKeyStates(VK_SHIFT) = 0
                    bTempKeyStates(VK_LSHIFT) = 0
                End If

                iDefaultMapping = 0
                lDefaultStatus = ToAsciiEx(lVirtualKey, lKBL_UsageID, bTempKeyStates(0),
                             iDefaultMapping, 1, hKBL)
                ' On a dead key, if the space flush yields this very character, the entry
                ' becomes the key followed by space (KB_FLAG_SPACE). Any other result marks
                ' both the character and the scan code as KEY_ERROR_DEFINE (-1), which shows
                ' up later as an error line in the text output.
                If lDefaultStatus = -1 Then
                    lDefaultStatus = ToAsciiEx(VK_SPACE, iSpaceScanCode, bClearKeyStates(0), iDefaultMapping, 0, hKBL)
                    If lDefaultStatus > 0 And lASCII = iDefaultMapping Then
                        lCurrentShift = lCurrentShift Or KB_FLAG_SPACE
                    Else
                        iDefaultMapping = KEY_ERROR_DEFINE
                        lKBL_UsageID = KEY_ERROR_DEFINE
                    End If
                End If

                ' Normal and abnormal key
                If (iDefaultMapping <> iBothShiftMapping) And (lBothShiftStatus <> 0) And
                    (lDefaultStatus <> 0) Then
                    ' For the deferent key usage ID between the current layout and US layout 
                    If (lCurrentShift And KB_FLAG_HANKAKU) = 0 Then  ' The result maybe not correct as follow
                        ' This runs only when CapsLock changes the character, both probes
                        ' produced output and Hankaku is not involved. If inverting Shift
                        ' gives the same result as CapsLock, CapsLock works like Shift for
                        ' this key (KB_FLAG_CAPSLOCK). Otherwise the CapsLock state must be
                        ' set explicitly (KB_FLAG_SET_CAPSLOCK). In that case KB_FLAG_CAPSLOCK
                        ' also marks "on" when the CapsLock-on result is the wanted character.
                        ' Example for 'a' on a US layout: CapsLock gives 'A' and Shift gives
                        ' 'A', so the flags are &H40.
                        If iNewMapping = iBothShiftMapping Then
                            lCurrentShift = lCurrentShift Or KB_FLAG_CAPSLOCK
                        Else
                            lCurrentShift = lCurrentShift Or KB_FLAG_SET_CAPSLOCK
                            If lASCII = iBothShiftMapping Then
                                lCurrentShift = lCurrentShift Or KB_FLAG_CAPSLOCK
                            End If
                        End If

                    End If
                End If
            Else
                ' No key types this character, so the entry is 0 and is not counted.
                iDefaultMapping = 0
                lKBL_UsageID = 0
            End If

            ' Only a positive set 1 code is converted and counted. A 0 (no key) or -1
            ' (unresolved dead key) is stored as it is.
            If lKBL_UsageID > 0 Then
                ' All key's flags include the unknow key.
                Select Case lCodeType And KBCodeTypeConstants.KB_CODE_TYPE_TYPE_MASK
                    Case KBCodeTypeConstants.KB_CODE_TYPE_HID
                        ' The table lookups return -1 when the set 1 code has no row.
                        lKBL_UsageID = ScanCode1ToHID(lKBL_UsageID)
                    Case KBCodeTypeConstants.KB_CODE_TYPE_SET2
                        lKBL_UsageID = ScanCode1To2(lKBL_UsageID)
                End Select

                ' This swaps flag bits 0 and 1 and keeps bits 2 to 7. Example: Shift only
                ' (&H1) becomes &H2, Ctrl only (&H2) becomes &H1, and &H43 stays &H43.
                If lCodeType And KBCodeTypeConstants.KB_CODE_TYPE_XCHG_CS_FLAG Then
                    lCurrentShift = lCurrentShift And &HFC Or
                        ((lCurrentShift And KB_FLAG_SHIFT) << 1) Or
                        ((lCurrentShift And KB_FLAG_CTRL) >> 1)
                End If
                If lKBL_UsageID = -1 Then ' The key map is empty
                    iKeyCodes(lASCII) = 0
                Else
                    ' Bit &H100 of a code marks an extended key. It moves into flag bit 7
                    ' because only the low byte of the code is kept. Example: set 2 &H170 is
                    ' stored as code &H70 with KB_FLAG_EXPAND_KEY. For HID the And also drops
                    ' the page, so &H7004 becomes &H04.
                    If (lKBL_UsageID And &H100) <> 0 Then
                        lCurrentShift = lCurrentShift Or KB_FLAG_EXPAND_KEY
                    End If
                    lKBL_UsageID = lKBL_UsageID And &HFF ' Convert to bytes usage ID
                End If
                ' The alt binding ASCII code
                If lCurrentShift And KB_FLAG_HANKAKU Then ' The Alt
                    ' A character typed through Hankaku keeps only that flag and the
                    ' placeholder code &HFF, giving &H08FF. The output headers describe this
                    ' as Alt+ASCII Code.
                    lCurrentShift = KB_FLAG_HANKAKU
                    lKBL_UsageID = &HFF
                End If

                ' Thie modification is dependent on the fact that the key mapping in current for 
                ' The ALT_HAKAKU
                iKeyCodes(lASCII) = lCurrentShift << 8 Or lKBL_UsageID
                lResult += 1
            Else
                iKeyCodes(lASCII) = lKBL_UsageID
            End If
        Next lASCII

        ' The count covers only characters that got a flags-and-code entry, not the 0 and -1
        ' entries.
        MakeKLTable = lResult
    End Function

    ''' <summary>
    ''' Convert the integer value to hex value of defined string length
    ''' </summary>
    ''' <param name="lValue">The value that need to convert to hex value.</param>
    ''' <param name="lLen">The length of hex value that we want.</param>
    ''' <returns>Returns a string that hex value from lValue.</returns>
    ''' <remarks></remarks>
    Private Function ToHex(lValue As Integer, _
                                 Optional ByVal lLen As Integer = 2) As String
        ' Adding &H1000000 gives at least seven hex digits with leading zeros. Right then pads
        ' small values and takes the low digits of negatives. Examples: ToHex(&H1E) is "1E",
        ' ToHex(-1) is "FF", ToHex(&H61, 4) is "0061". Negative values pad correctly for lLen
        ' up to 6.
        Return Right(Hex(16777216 + lValue), lLen)
    End Function

    ''' <summary>
    ''' Gets the description of keyboard layout table (from hex 0000 to 00FF)
    ''' </summary>
    ''' <param name="hKBL">The keyboard layout identifier(HKL), it is the keboard layout which you want to change to.</param>
    ''' <param name="hDifferenceFromKBL">The difference between hKBL and other keyboard layout,uses -1 to change all of them.</param>
    ''' <param name="lCodeType">The type of the scan code We want to retrieve.</param>
    ''' <param name="lCodeFormat">The ScanCode 1(PS/2) value format(the WORD style or BYTE style).</param>
    ''' <param name="bIsUseWord">True is WORD style, false is BYTE style.</param>
    ''' <param name="lMaxCountPerRow">The number of each row</param>
    ''' <returns>The character string which is used to describes the current keyboard layout table.</returns>
    ''' <remarks></remarks>
    Public Function GetKeyTableDescription(hKBL As Integer, hDifferenceFromKBL As Integer,
                                           lCodeType As KBCodeTypeConstants, _
                                           lCodeFormat As KBCodeFormatConstants, _
                                           bIsUseWord As Boolean, lMaxCountPerRow As Integer, _
                                           bIsShowErrorMessage As Boolean, _
                                           bIsWithLocaleEnglishName As Boolean, _
                                           bIsDebugMode As Boolean) As String


        Dim bExchangeCtrlAndShift As Boolean

        Dim szExtraMessage As String = Nothing
        Dim szLineCommentHeader As String = Nothing

        Dim szKeyFlagHex As String
        Dim szKeyAsciiName As String
        Dim szResult As String = Nothing
        Dim szKeyScanCodeHex As String
        Dim szTempResult As String = Nothing
        Dim szCommentData As String = Nothing


        Dim szLineReturn As String = Nothing
        Dim lColumnCount As Integer
        Dim bIsChangedValue As Boolean

        Dim iKeyCodes1() As Short
        Dim iKeyCodes2() As Short
        Dim lResultCount1 As Integer
        Dim lResultCount2 As Integer
        Dim lResultCount As Integer
        Dim lASCII As Integer
        Dim lKBL_UsageID As Integer
        Dim lKBL_KeyFlag As Integer
        Dim lScanCode1 As Integer
        Dim szHKBCodeType As String
        Dim szHKBLName As String
        Dim szHKBLLanguageID As String

        Dim szBasic0xHeader As String
        Dim szBasicHHeader As String
        Dim szDataHeader As String = Nothing
        Dim szDataSeperate As String = Nothing


        ' KB_DEFAULT_LAYOUT as hDifferenceFromKBL means no comparison, so all 256 entries are
        ' written, including 0 and -1. Any other value names a second layout. Then only
        ' characters whose entry differs are written, each preceded by its ASCII code.
        If hDifferenceFromKBL = KB_DEFAULT_LAYOUT Then
            szHKBLName = """" & GetKeyboardLayoutName(hKBL, bIsWithLocaleEnglishName) & """"
            ' The layout handle is shown as eight hex digits, e.g. &H4090409 prints as
            ' 0x04090409.
            szHKBLLanguageID = "0x" & Right("00000000" & Hex(hKBL), 8)
        Else
            szHKBLName = """" & GetKeyboardLayoutName(hKBL, bIsWithLocaleEnglishName) & """ difference from """ & GetKeyboardLayoutName(hDifferenceFromKBL, bIsWithLocaleEnglishName) & """"
            szHKBLLanguageID = "0x" & Right("00000000" & Hex(hKBL), 8) & " difference from 0x" & Right("00000000" & Hex(hDifferenceFromKBL), 8)
        End If

        ' Step 1 get key code table

        bExchangeCtrlAndShift = False
        ' The swap bit also changes the bit order printed in the ASM and C headers and the S/C
        ' letters in debug comments.
        If lCodeType And KBCodeTypeConstants.KB_CODE_TYPE_XCHG_CS_FLAG Then
            bExchangeCtrlAndShift = True
        End If

        szLineCommentHeader = "//"
        szBasic0xHeader = "0x"
        szBasicHHeader = Nothing
        szDataHeader = Nothing
        If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
            szLineCommentHeader = ";"
            szBasic0xHeader = Nothing
            szBasicHHeader = "h"
            If bIsUseWord Then
                szDataHeader = "DW "
            Else
                szDataHeader = "DB "
            End If
        End If

        ' Steps 2 check the new key table
        iKeyCodes2 = Nothing
        iKeyCodes1 = Nothing
        ' iKeyCodes2 holds the layout being described and iKeyCodes1 holds the comparison
        ' layout. Both are built with the same lCodeType, so they compare entry by entry.
        lResultCount1 = MakeKLTable(hKBL, lCodeType, iKeyCodes2)
        lResultCount2 = lResultCount1
        If hDifferenceFromKBL <> KB_DEFAULT_LAYOUT Then
            lResultCount = MakeKLTable(hDifferenceFromKBL, lCodeType, iKeyCodes1)
            If lResultCount2 < lResultCount Then
                lResultCount2 = lResultCount
            End If
        End If
        ' Format as follow.
        ' ASCII0,ASCII1
        For lASCII = 0 To GET_SCAN_CODE1_RESULT_CNT - 1
            ' Check the value is changed or not.
            bIsChangedValue = False
            If hDifferenceFromKBL = KB_DEFAULT_LAYOUT Then
                bIsChangedValue = True
            Else
                ' A difference counts only when the described layout has a real entry. Where
                ' it has 0 or -1 the character is skipped, even if the other layout maps it.
                If iKeyCodes2(lASCII) <> iKeyCodes1(lASCII) Then
                    Select Case iKeyCodes2(lASCII)
                    Case -1, 0
                        ' Nothing
                    Case Else
                        'Sure the same is different from other.
                        bIsChangedValue = True
                    End Select
                End If
            End If

            If bIsChangedValue Then
                lKBL_UsageID = iKeyCodes2(lASCII)
                ' lKBL_KeyFlag receives the high byte, which holds the flags, and lKBL_UsageID
                ' keeps only the low byte, the key code. Example: &H401E gives flags &H40 and
                ' code &H1E. The shift is arithmetic, so -1 stays -1 and prints as FF.
                lKBL_KeyFlag = lKBL_UsageID >> 8
                ' Show the error should be fix in the futrue.
                If iKeyCodes2(lASCII) = KEY_ERROR_DEFINE Then
                    ' Entries of KEY_ERROR_DEFINE are still written, as flags FF and code FF,
                    ' and are also listed together after the table.
                    If Len(szExtraMessage) > 0 Then
                        szExtraMessage = szExtraMessage & vbCrLf
                    End If
                    szExtraMessage = szExtraMessage & _
                        szLineCommentHeader & " ASCII=" & szBasic0xHeader & _
                        ToHex(lASCII, 2) & szBasicHHeader & " is error"
                End If

                ' Convert the key code to a byte.
                lKBL_UsageID = lKBL_UsageID And &HFF
                szKeyScanCodeHex = ToHex(lKBL_UsageID, 2)
                szKeyFlagHex = ToHex(lKBL_KeyFlag, 2)
                ' Key-file output is one line per character and ignores bIsUseWord and
                ' lMaxCountPerRow.
                If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_KEY Then
                    If Len(szResult) > 0 Then
                        szResult = szResult & vbCrLf
                    End If
                    ' A key-file line reads "code-name = flags in decimal, &H code in hex".
                    ' Example for 'a' in set 1: "97-a = 64, &H1E". Codes 0 to 31 use control
                    ' names, 32 comes out as a space, and codes above &H7F show as hex.
                    Select Case lASCII
                        Case 0 To &H20
                            szResult = szResult & lASCII & "-" & _
                              ToASCIIName(CByte(lASCII))
                        Case &H21 To &H7F
                            szResult = szResult & lASCII & "-" & Chr(lASCII)
                        Case Else
                            szResult = szResult & lASCII & "-0x" & ToHex(lASCII, 2)
                    End Select


                    szResult = szResult & " = " & lKBL_KeyFlag & ", &H" & szKeyScanCodeHex
                Else
                    ' Process the result format.
                    If bIsUseWord Then
                        ' In word style the flags and code print as one four-digit word, e.g.
                        ' 0x401E. With a comparison layout the ASCII code comes first as its
                        ' own word, e.g. 0x0061.
                        If (hDifferenceFromKBL <> KB_DEFAULT_LAYOUT) Then
                            If Len(szDataSeperate) = 0 Then
                                szDataSeperate = "   " & szDataHeader
                            Else
                                szDataSeperate = szDataSeperate & ", "
                            End If

                            szDataSeperate = szDataSeperate & szBasic0xHeader & ToHex(lASCII, 4) & szBasicHHeader
                        End If

                        If Len(szDataSeperate) = 0 Then
                            szDataSeperate = "   " & szDataHeader
                        Else
                            szDataSeperate = szDataSeperate & ", "
                        End If

                        szDataSeperate = szDataSeperate & szBasic0xHeader & szKeyFlagHex & szKeyScanCodeHex & szBasicHHeader


                    Else

                        ' Byte style writes the ASCII code (comparison mode only), then the
                        ' flags byte, then the code byte, in the order the Fields header
                        ' gives.
                        If (hDifferenceFromKBL <> KB_DEFAULT_LAYOUT) Then
                            If Len(szDataSeperate) = 0 Then
                                szDataSeperate = "   " & szDataHeader
                            Else
                                szDataSeperate = szDataSeperate & ", "
                            End If

                            szDataSeperate = szDataSeperate & szBasic0xHeader & ToHex(lASCII, 2) & szBasicHHeader
                        End If


                        If Len(szDataSeperate) = 0 Then
                            szDataSeperate = "   " & szDataHeader
                        Else
                            szDataSeperate = szDataSeperate & ", "
                        End If
                        szDataSeperate = szDataSeperate & szBasic0xHeader & szKeyFlagHex & szBasicHHeader

                        ' Add the bytes values
                        szDataSeperate = szDataSeperate & ", " & szBasic0xHeader & szKeyScanCodeHex & szBasicHHeader
                    End If ' bIsUseWord

                    ' Show the comment data or the key comment
                    lColumnCount = lColumnCount + 1
                    ' A row is closed after lMaxCountPerRow entries. A value of 1 or less
                    ' closes it after every entry.
                    If lColumnCount >= lMaxCountPerRow Then
                        lColumnCount = 0
                        szCommentData = Nothing
                        ' The per-entry comment needs one entry per row and debug mode,
                        ' because it describes a single character.
                        If lMaxCountPerRow = 1 And bIsDebugMode Then
                            ' An entry of 0 (no key) is labelled Undefine rather than named.
                            If (iKeyCodes2(lASCII) <> 0) Then
                                ' Hankaku entries get no modifier letters.
                                If (lKBL_KeyFlag And KB_FLAG_HANKAKU) = 0 Then
                                    ' With the swap, bit 1 holds Shift and bit 0 holds Ctrl,
                                    ' so the letters are exchanged to name the real modifier.
                                    If (bExchangeCtrlAndShift = True) Then
                                        If (lKBL_KeyFlag And KB_FLAG_CTRL) <> 0 Then
                                            szCommentData = szCommentData & "+S"
                                        End If
                                        If (lKBL_KeyFlag And KB_FLAG_SHIFT) <> 0 Then
                                            szCommentData = szCommentData & "+C"
                                        End If
                                    Else
                                        If (lKBL_KeyFlag And KB_FLAG_CTRL) <> 0 Then
                                            szCommentData = szCommentData & "+C"
                                        End If
                                        If (lKBL_KeyFlag And KB_FLAG_SHIFT) <> 0 Then
                                            szCommentData = szCommentData & "+S"
                                        End If
                                    End If
                                    If (lKBL_KeyFlag And KB_FLAG_ALT) <> 0 Then
                                        szCommentData = szCommentData & "+A"
                                    End If
                                End If

                                ' GetKeyName needs a set 1 code, so the written code is
                                ' converted back. HIDToScanCode1 restores the &H7000 page.
                                ' Because the extended bit was moved into the flags,
                                ' GetKeyName is asked to try the &H100 variant as well.
                                Select Case (lCodeType And KBCodeTypeConstants.KB_CODE_TYPE_TYPE_MASK)
                                    Case KBCodeTypeConstants.KB_CODE_TYPE_HID
                                        lScanCode1 = HIDToScanCode1(CShort(lKBL_UsageID))
                                    Case KBCodeTypeConstants.KB_CODE_TYPE_SET2
                                        lScanCode1 = ScanCode2To1(CShort(lKBL_UsageID))
                                    Case Else
                                        lScanCode1 = lKBL_UsageID
                                End Select

                                If Len(szCommentData) > 0 Then
                                    ' Mid drops the leading "+". Example: Shift and Alt on the
                                    ' A key give "{S+A}+" followed by the key name.
                                    szCommentData = "{" & Mid(szCommentData, 2) & "}+" & GetKeyName(CShort(lScanCode1), True)
                                Else
                                    szCommentData = GetKeyName(CShort(lScanCode1), True)
                                End If


                                ' Hankaku entries only say ALT+ASCII_Code, because MakeKLTable
                                ' cleared every other flag for them.
                                If lKBL_KeyFlag And KB_FLAG_HANKAKU Then
                                    szCommentData = szCommentData & ", ALT+ASCII_Code"
                                Else
                                    If (lKBL_KeyFlag And KB_FLAG_SPACE) <> 0 Then
                                        szCommentData = szCommentData & ", Space"
                                    End If

                                    If (lKBL_KeyFlag And KB_FLAG_SET_CAPSLOCK) <> 0 Then
                                        If (lKBL_KeyFlag And KB_FLAG_CAPSLOCK) <> 0 Then
                                            szCommentData = szCommentData & ", Have to set CapsLock to on"
                                        Else
                                            szCommentData = szCommentData & ", Have to set CapsLock to off"
                                        End If
                                    ElseIf (lKBL_KeyFlag And KB_FLAG_CAPSLOCK) <> 0 Then
                                        szCommentData = szCommentData & ", CapsLock effect Shift"
                                    End If

                                    If (lKBL_KeyFlag And KB_FLAG_EXPAND_KEY) <> 0 Then
                                        szCommentData = szCommentData & ", Expand Key"
                                    End If
                                End If

                                If lASCII < &H20 Then
                                    szKeyAsciiName = "   " & szLineCommentHeader & " 0x" & ToHex(lASCII, 2) & " " & szCommentData
                                ElseIf lASCII >= &H20 And lASCII <= &H7F Then
                                    szKeyAsciiName = "   " & szLineCommentHeader & " 0x" & ToHex(lASCII, 2) & " '" & Chr(lASCII) & "' " & szCommentData
                                ElseIf lASCII = Asc(Chr(lASCII)) Then
                                    szKeyAsciiName = "   " & szLineCommentHeader & " 0x" & ToHex(lASCII, 2) & " '" & Chr(lASCII) & "' " & szCommentData
                                Else
                                    szKeyAsciiName = "   " & szLineCommentHeader & " 0x" & ToHex(lASCII, 2) & " " & szCommentData
                                End If
                            Else
                                szKeyAsciiName = "   " & szLineCommentHeader & " 0x" & ToHex(lASCII, 2) & " Undefine"
                            End If
                        Else
                            szKeyAsciiName = Nothing
                        End If

                        ' A row's comment is held in szLineReturn and written after the next
                        ' row's separator. That way the C comma lands before the comment. ASM
                        ' rows take no comma because each one starts with DB or DW.
                        If Len(szResult) = 0 Then
                            szResult = szDataSeperate
                        Else
                            If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
                                szResult = szResult & szLineReturn & vbCrLf & szDataSeperate
                            Else
                                szResult = szResult & "," & szLineReturn & vbCrLf & szDataSeperate
                            End If
                        End If

                        szLineReturn = szKeyAsciiName
                        szDataSeperate = Nothing
                    End If
                End If
            End If
        Next
        ' A last row with fewer than lMaxCountPerRow entries is still pending. Neither it nor
        ' the rows before it carry comments, since those need one entry per row.
        If Len(szDataSeperate) > 0 Then
            If Len(szResult) = 0 Then
                szResult = szDataSeperate
            ElseIf lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
                szResult = szResult & vbCrLf & szDataSeperate
            Else
                szResult = szResult & "," & vbCrLf & szDataSeperate
            End If
        End If
        ' When no entry was written the result stays Nothing: there is no header, no error
        ' list and no message box.
        If Len(szResult) > 0 Then
            ' The last row has no comma after it, and its comment is added only in debug mode.
            If Len(szLineReturn) > 0 And bIsDebugMode Then
                If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
                    szResult = szResult & szLineReturn
                Else
                    szResult = szResult & " " & szLineReturn
                End If
            End If

            szHKBCodeType = "HID Usage ID"
            ' The match uses the full value including the swap bit. KB_CODE_TYPE_XCHG_CS_FLAG
            ' alone equals KB_CODE_TYPE_HID_B. Any value not listed keeps the "HID Usage ID"
            ' label.
            Select Case lCodeType
                Case KBCodeTypeConstants.KB_CODE_TYPE_HID
                    szHKBCodeType = "HID Usage ID"
                Case KBCodeTypeConstants.KB_CODE_TYPE_SET1
                    szHKBCodeType = "Scan Code Set 1"
                Case KBCodeTypeConstants.KB_CODE_TYPE_SET2
                    szHKBCodeType = "Scan Code Set 2"
                Case KBCodeTypeConstants.KB_CODE_TYPE_XCHG_CS_FLAG
                    szHKBCodeType = "HID Usage ID(Exchange Ctrl And Shift)"
                Case KBCodeTypeConstants.KB_CODE_TYPE_SET1_B
                    szHKBCodeType = "Scan Code Set 1(Exchange Ctrl And Shift)"
                Case KBCodeTypeConstants.KB_CODE_TYPE_SET2_B
                    szHKBCodeType = "Scan Code Set 2(Exchange Ctrl And Shift)"
            End Select

            ' Process the header
            If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
                szTempResult = "; Language: " & szHKBLName
                szTempResult = szTempResult & vbCrLf & _
                    "; LanguageID: " & szHKBLLanguageID
                szTempResult = szTempResult & vbCrLf & _
                    "; Code Type: " & szHKBCodeType
                szTempResult = szTempResult & vbCrLf & _
                    "; Flag Bit Meaning:"
                If bExchangeCtrlAndShift Then
                    szTempResult = szTempResult & vbCrLf & _
                        "; 0 Either CTRL key is pressed."
                    szTempResult = szTempResult & vbCrLf & _
                        "; 1 Either SHIFT key is pressed."
                Else
                    szTempResult = szTempResult & vbCrLf & _
                        "; 0 Either SHIFT key is pressed."
                    szTempResult = szTempResult & vbCrLf & _
                        "; 1 Either CTRL key is pressed."
                End If
                szTempResult = szTempResult & vbCrLf & _
                    "; 2 Either ALT key is pressed."
                szTempResult = szTempResult & vbCrLf & _
                    "; 3 Use Alt+ASCII Code(The Hankaku key is pressed)"
                szTempResult = szTempResult & vbCrLf & _
                    "; 4 Press the space after pessing some key"
                szTempResult = szTempResult & vbCrLf & _
                    "; 5 Set CapsLock by KB_FLAG_CAPSLOCK"
                szTempResult = szTempResult & vbCrLf & _
                    "; 6 The CapsLock effect Shift features"
                szTempResult = szTempResult & vbCrLf & _
                    "; 7 Expand Key"


                If (hDifferenceFromKBL <> KB_DEFAULT_LAYOUT) Then
                    If bIsUseWord Then
                        szTempResult = szTempResult & vbCrLf & _
                          "; Fields：ASCII0, (Flags0*100h+ScanCode0), ASCII1, (Flags1*100h+ScanCode1)"
                    Else
                        szTempResult = szTempResult & vbCrLf & _
                            "; Fields：ASCII0, Flags0, ScanCode0, ASCII1, Flags1, ScanCode1"
                    End If

                Else
                    If bIsUseWord Then
                        szTempResult = szTempResult & vbCrLf & _
                          "; Fields：(Flags0*100h+ScanCode0), (Flags1*100h+ScanCode1)"
                    Else
                        szTempResult = szTempResult & vbCrLf & _
                           "; Fields：Flags0, ScanCode0, Flags1, ScanCode1"
                    End If
                End If
                ' The header goes in front of the data rows.
                szResult = szTempResult & vbCrLf & szResult
            ElseIf lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_C Then
                szTempResult = "// Language: " & szHKBLName
                szTempResult = szTempResult & vbCrLf & _
                    "// LanguageID: " & szHKBLLanguageID
                szTempResult = szTempResult & vbCrLf & _
                    "// Code Type: " & szHKBCodeType
                szTempResult = szTempResult & vbCrLf & _
                    "// Flag Bit Meaning:"
                If bExchangeCtrlAndShift Then
                    szTempResult = szTempResult & vbCrLf & _
                        "// 0 Either CTRL key is pressed."
                    szTempResult = szTempResult & vbCrLf & _
                        "// 1 Either SHIFT key is pressed."
                Else
                    szTempResult = szTempResult & vbCrLf & _
                        "// 0 Either SHIFT key is pressed."
                    szTempResult = szTempResult & vbCrLf & _
                        "// 1 Either CTRL key is pressed."
                End If
                szTempResult = szTempResult & vbCrLf & _
                    "// 2 Either ALT key is pressed."
                szTempResult = szTempResult & vbCrLf & _
                    "// 3 The Hankaku key is pressed"
                szTempResult = szTempResult & vbCrLf & _
                    "// 4 Press the space after pessing some key"
                szTempResult = szTempResult & vbCrLf & _
                    "// 5 Set CapsLock by KB_FLAG_CAPSLOCK"
                szTempResult = szTempResult & vbCrLf & _
                    "// 6 The CapsLock effect Shift features"
                szTempResult = szTempResult & vbCrLf & _
                    "// 7 Expand Key"

                szTempResult = szTempResult & vbCrLf & _
                    "unsigned char chKeyTable[]="

                If (hDifferenceFromKBL <> KB_DEFAULT_LAYOUT) Then
                    If bIsUseWord Then
                        szTempResult = szTempResult & vbCrLf & _
                         "{ // Fields：ASCII0, (Flags0*100h+ScanCode0), ASCII1, (Flags1*100h+ScanCode1)"
                    Else
                        szTempResult = szTempResult & vbCrLf & _
                          "{ // Fields：ASCII0, Flags0, ScanCode0, ASCII1, Flags1, ScanCode1"
                    End If
                Else
                    If bIsUseWord Then
                        szTempResult = szTempResult & vbCrLf & _
                         "{ // Fields：(Flags0*100h+ScanCode0), (Flags1*100h+ScanCode1)"
                    Else
                        szTempResult = szTempResult & vbCrLf & _
                          "{ // Fields：Flags0, ScanCode0, Flags1, ScanCode1"
                    End If
                End If

                ' In C the rows become the initializer of chKeyTable, so the braces close
                ' after the last row.
                szResult = szTempResult & vbCrLf & szResult & vbCrLf & "}"
            ElseIf lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_KEY Then
                szTempResult = "// Language: " & szHKBLName
                szTempResult = szTempResult & vbCrLf & _
                    "// LanguageID: " & szHKBLLanguageID
                szTempResult = szTempResult & vbCrLf & _
                    "// Code Type: " & szHKBCodeType
                szTempResult = szTempResult & vbCrLf & _
                    "// Flag Bit Meaning:"
                If bExchangeCtrlAndShift Then
                    szTempResult = szTempResult & vbCrLf & _
                        "// 0 Either CTRL key is pressed."
                    szTempResult = szTempResult & vbCrLf & _
                        "// 1 Either SHIFT key is pressed."
                Else
                    szTempResult = szTempResult & vbCrLf &
                          "// 0 Either SHIFT key is pressed."
                    szTempResult = szTempResult & vbCrLf &
                        "// 1 Either CTRL key is pressed."
                End If
                szTempResult = szTempResult & vbCrLf & _
                    "// 2 Either ALT key is pressed."
                szTempResult = szTempResult & vbCrLf & _
                    "// 3 The Hankaku key is pressed"
                szTempResult = szTempResult & vbCrLf & _
                    "// 4 Press the space after pessing some key"
                szTempResult = szTempResult & vbCrLf & _
                    "// 5 Set CapsLock by KB_FLAG_CAPSLOCK"
                szTempResult = szTempResult & vbCrLf & _
                    "// 6 The CapsLock effect Shift features"
                szTempResult = szTempResult & vbCrLf & _
                    "// 7 Expand Key"
                szResult = szTempResult & vbCrLf & szResult
            End If

            ' Error lines are added after the table as comments, so the output still assembles
            ' or compiles.
            If Len(szExtraMessage) > 0 Then
                If lCodeFormat = KBCodeFormatConstants.KB_CODE_FMT_ASM Then
                    szResult = szResult & vbCrLf & vbCrLf & _
                        "; Possibly has the mistake as below:" & vbCrLf & _
                        szExtraMessage
                Else
                    szResult = szResult & vbCrLf & vbCrLf & _
                        "// Possibly has the mistake as below:" & vbCrLf & _
                        szExtraMessage
                End If

                If bIsShowErrorMessage Then
                    ' The box is modal and appears only when the caller asks for it.
                    MsgBox(szExtraMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Possibly has the mistake")
                End If
            End If


        End If

        GetKeyTableDescription = szResult
    End Function

#End Region
End Module
