''' <summary>
''' Routes each hardware call at run time to one of three board-specific native modules, and holds
''' the constants, the Win32 time structure and the CoreDll imports that callers share. Initialise
''' reads the platform name from the registry into the private SOMType field. Each hardware wrapper
''' then branches on that field: tx53 and txul go to their own modules, and every other value,
''' including unknown, goes to the TX25 module. Initialise should run before any wrapper, because
''' until then SOMType stays unknown and every call reaches the TX25 module. DLLExists lets a caller
''' check that the matching library file is present before it touches hardware. Apart from
''' FPGA_IsLoaded on tx53, which returns 1 itself, each wrapper passes its arguments through
''' unchanged and returns the native result without interpreting it.
''' </summary>
Public Module Declare_RFM340_DLL
    '---------------------------------------------------------------------------
    'Support.DLL\Global.bas
    '---------------------------------------------------------------------------

    '---------------------------------------------------------------------------
    'FPGA
    '---------------------------------------------------------------------------

    'Access types
    Public Const FPGA_CONTROL_WRITE As Integer = 0
    ''' <summary>
    ''' These two values are the ReadWrite argument of FPGA_Control, paired with one of the register
    ''' addresses that follow; no other access codes are defined here.
    ''' </summary>
    Public Const FPGA_CONTROL_READ As Integer = 1

    'Addresses
    Public Const FPGA_CONTROL_REG_VER As Integer = 0 'Version (read only)
    ''' <summary>
    ''' Addresses 0 to 7 form one contiguous register map for FPGA_Control's Address argument. By
    ''' the notes beside them, only CTL, DVR, CYC, DHR and SKP accept writes, and VER, STS and DTA
    ''' are read only.
    ''' </summary>
    Public Const FPGA_CONTROL_REG_CTL As Integer = 1 'Control (read,write)
    Public Const FPGA_CONTROL_REG_STS As Integer = 2 'Status (read only)
    Public Const FPGA_CONTROL_REG_DVR As Integer = 3 'Divider (read,write)
    Public Const FPGA_CONTROL_REG_CYC As Integer = 4 'Cycles (read,write)
    Public Const FPGA_CONTROL_REG_DHR As Integer = 5 'Duty High cycles (read,write)
    Public Const FPGA_CONTROL_REG_SKP As Integer = 6 'Pulse skip (read,write)
    Public Const FPGA_CONTROL_REG_DTA As Integer = 7 'Actual data (read only)

    'Status bits (0 = Stopped)
    Public Const FPGA_CONTROL_REG_STS_START As Integer = &H1 'Started
    ''' <summary>
    ''' Status bits are single-bit masks to test with And against a value read from register STS.
    ''' For example, a read of 3 means started (1) with FIFO data available (2), while empty (4) and
    ''' full (8) are clear; a read of 0 means stopped.
    ''' </summary>
    Public Const FPGA_CONTROL_REG_STS_DATA_AVAIL As Integer = &H2 'FIFO data available
    Public Const FPGA_CONTROL_REG_STS_FF_EMPTY As Integer = &H4 'FIFO empty
    Public Const FPGA_CONTROL_REG_STS_FF_FULL As Integer = &H8 'FIFO full

    'Control bits (0 = Disabled, 1 = Enabled)
    Public Const FPGA_CONTROL_REG_CTL_START As Integer = &H1 'Start
    ''' <summary>
    ''' Control bits are masks that are combined with Or into the one value written to CTL. For
    ''' example, Start Or Clear FIFO gives 1 Or 8 = 9. A write replaces the whole register, so any
    ''' bit left out of the value, such as heartbeat, is cleared.
    ''' </summary>
    Public Const FPGA_CONTROL_REG_CTL_HB As Integer = &H2 'Heartbeat, Toggles LED (read,write)
    Public Const FPGA_CONTROL_REG_CTL_RAMP As Integer = &H4 'Ramp output
    Public Const FPGA_CONTROL_REG_CTL_CLR As Integer = &H8 'Clear FIFO

    '---------------------------------------------------------------------------

    'Serial port modes
    Public Const DTR_CONTROL_DISABLE As Integer = &H0
    ''' <summary>
    ''' DTR settings 0 to 2 (disable, enable, handshake) match the values of the Win32 DCB
    ''' fDtrControl field.
    ''' </summary>
    Public Const DTR_CONTROL_ENABLE As Integer = &H1
    Public Const DTR_CONTROL_HANDSHAKE As Integer = &H2

    ''' <summary>
    ''' RTS settings match the Win32 DCB fRtsControl field and add toggle (3), which DTR does not
    ''' have.
    ''' </summary>
    Public Const RTS_CONTROL_DISABLE As Integer = &H0
    Public Const RTS_CONTROL_ENABLE As Integer = &H1
    Public Const RTS_CONTROL_HANDSHAKE As Integer = &H2
    Public Const RTS_CONTROL_TOGGLE As Integer = &H3

    '---------------------------------------------------------------------------

    'Mouse events
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = &H2

    ''' <summary>
    ''' These flags are combined with Or for mouse_event. MouseClick sends LEFTDOWN Or MOVE Or
    ''' ABSOLUTE = &amp;H8003, then LEFTUP Or MOVE Or ABSOLUTE = &amp;H8005.
    ''' </summary>
    Public Const MOUSEEVENTF_LEFTUP As Integer = &H4
    Public Const MOUSEEVENTF_MOVE As Integer = &H1
    ''' <summary>
    ''' With ABSOLUTE set, dx and dy are read as normalised 0 to 65535 positions across the whole
    ''' screen rather than as relative moves, which is why MouseClick rescales pixel coordinates.
    ''' </summary>
    Public Const MOUSEEVENTF_ABSOLUTE As Integer = &H8000

    '-----------------------------------------------------------------------------------
    'System Time
    '-----------------------------------------------------------------------------------
    Public Structure SYSTEMTIME
        'The current year (1601 - 30827)
        Public Year As UShort
        'The current month (1-12)
        Public Month As UShort
        'The current day of the week (0-6)
        Public DayOfWeek As UShort
        'The current day of the month (1 - 31)
        Public Day As UShort
        'The current hour (0-23)
        Public Hour As UShort
        'The current minute (0-59)
        Public Minute As UShort
        'The current second (0-59)
        Public Second As UShort
        'The current milliseconds (0-999)
        Public Milliseconds As UShort
    End Structure

    'GetSystemTime is documented in the 'Win32 API' in 'Time and Date Functions'
    Public Declare Function GetSystemTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

    'SetSystemTime is documented in the 'Win32 API' in 'Time and Date Functions'
    Public Declare Function SetSystemTime Lib "CoreDll.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

    '-----------------------------------------------------------------------------------
    'RTC Alarm
    '-----------------------------------------------------------------------------------
    Public Declare Function CeRunAppAtEvent Lib "Coredll" (ByVal pwszAppName As String, ByVal lWhichEvent As Integer) As Boolean

    '-----------------------------------------------------------------------------------
    'Mouse
    '-----------------------------------------------------------------------------------
    Public Declare Sub mouse_event Lib "CoreDll.dll" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)

    '---------------------------------------------------------------------------

    'Detector modes
    Public Enum ModeType As Short
        ''' <summary>
        ''' The Short base type matters because Detector_Read passes Mode straight to native code.
        ''' The underlying values are -1 for read, 0 for normal and 1 for write.
        ''' </summary>
        [Read] = -1
        Normal = 0
        Write = 1
    End Enum

    ''' <summary>
    ''' Each value selects one native module in the wrappers. Only tx53 and txul get their own
    ''' branch; tx25 and unknown share the TX25 path.
    ''' </summary>
    Public Enum SOMTypes
        unknown = 0
        tx25 = 1
        tx53 = 2
        txul = 3
    End Enum

    ''' <summary>
    ''' This is the single piece of state shared by every wrapper. Only Initialise writes it, and it
    ''' stays unknown until Initialise runs.
    ''' </summary>
    Private SOMType As SOMTypes = SOMTypes.unknown

    ''' <summary>
    ''' Maps the registry platform name onto SOMType. It can be called again, and each call
    ''' overwrites the previous result.
    ''' </summary>
    Public Sub Initialise()
        Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing
        Dim RegOK As Boolean = True
        Try
            ' If the Platform key is absent, OpenSubKey returns Nothing and the GetValue call
            ' throws a NullReferenceException. That exception is caught below and leaves SOMType
            ' as unknown.
            oRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Platform")
            ' The name must match one of the two strings exactly. A missing Name value matches
            ' neither, so it falls to Case Else.
            Select Case CStr(oRegKey.GetValue("Name"))
                Case "MX53 Platform"
                    SOMType = SOMTypes.tx53
                Case "i.mx6 Platform"
                    SOMType = SOMTypes.txul
                Case Else
                    ' Any platform name that is not recognised is treated as tx25, not as unknown,
                    ' so only an exception yields unknown.
                    SOMType = SOMTypes.tx25
            End Select
            oRegKey.Close()
        Catch ex As System.Exception
            ' Within this module, unknown dispatches exactly like tx25. The difference shows only
            ' through ReturnSOMType.
            SOMType = SOMTypes.unknown
        End Try

    End Sub

    ''' <summary>
    ''' Return SOM board type
    ''' </summary>
    ''' <returns></returns>
    Public Function ReturnSOMType() As SOMTypes
        ' Returns the value cached by the last Initialise call without reading the registry again.
        Return SOMType
    End Function

    ''' <summary>
    ''' Check whether the appropriate DLL file exists
    ''' </summary>
    ''' <returns></returns>
    Public Function DLLExists() As Boolean

        ' The check only tests whether the file exists. It does not load the library, so a present
        ' but unusable file still returns True.
        Dim SearchString As String

        ' The file chosen follows the same branch order as the wrappers, so unknown checks the
        ' tx25 file, just as calls for unknown go to the TX25 module.
        If (SOMType = SOMTypes.tx53) Then
            SearchString = "\SDMemory\ADP600\tx53_rfm340-dll.dll"
        ElseIf (SOMType = SOMTypes.txul) Then
            SearchString = "\SDMemory\ADP600\txul_rfm340-dll.dll"
        Else
            SearchString = "\SDMemory\ADP600\tx25_rfm340-dll.dll"
        End If
        Return System.IO.File.Exists(SearchString)
    End Function

    ''' <summary>
    ''' Simulate a left mouse click on the LCD screen at a specified location
    ''' </summary>
    Public Sub MouseClick(ByVal x As Integer, ByVal y As Integer)
        ' The / operator divides in floating point, so the scale keeps its fraction before the
        ' result is narrowed to Long. For example, on an 800-pixel-wide screen, x = 400 gives 400
        ' × 81.91875 = 32767.5, which rounds to even as 32768, the middle of the 0 to 65535 range.
        Dim mx As Long = x * (65535 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width)
        Dim my As Long = y * (65535 / System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
        ' A press followed by a release at the same absolute point makes one left click. Both
        ' calls carry MOVE, so the pointer lands at (mx, my) before the press.
        mouse_event(MOUSEEVENTF_LEFTDOWN Or MOUSEEVENTF_MOVE Or MOUSEEVENTF_ABSOLUTE, mx, my, 0, 0)
        mouse_event(MOUSEEVENTF_LEFTUP Or MOUSEEVENTF_MOVE Or MOUSEEVENTF_ABSOLUTE, mx, my, 0, 0)
    End Sub

    '---------------------------------------------------------------------------
    'Hardware
    '---------------------------------------------------------------------------

    Public Function Hardware_Open() As Integer
        ' Hardware_Open has the same three-way branch that every hardware wrapper below repeats.
        ' Adding a board type means extending this branch in each wrapper and the path in
        ' DLLExists.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Hardware_Open()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Hardware_Open()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Hardware_Open()
        End If
    End Function

    Public Function Hardware_Close() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Hardware_Close()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Hardware_Close()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Hardware_Close()
        End If
    End Function

    ''' <summary>
    ''' Major, Minor and Release are ByRef, so the selected native routine can fill them in. The
    ''' Integer return is passed back unchanged as its status.
    ''' </summary>
    Public Function Version(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Version(Major, Minor, Release)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Version(Major, Minor, Release)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Version(Major, Minor, Release)
        End If
    End Function

    ''' <summary>
    ''' Has the same out-parameter shape as Version and is sent to the OSBuild entry of the chosen
    ''' module.
    ''' </summary>
    Public Function OSBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_OSBuild(Major, Minor, Release)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_OSBuild(Major, Minor, Release)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_OSBuild(Major, Minor, Release)
        End If
    End Function

    ''' <summary>
    ''' Has the same out-parameter shape as Version and Version's OSBuild counterpart, and is sent
    ''' to the KeyBuild entry.
    ''' </summary>
    Public Function KeyBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_KeyBuild(Major, Minor, Release)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_KeyBuild(Major, Minor, Release)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_KeyBuild(Major, Minor, Release)
        End If
    End Function

    '---------------------------------------------------------------------------
    'RFID
    '---------------------------------------------------------------------------

    Public Function RFID_Open() As Integer
        ' The native return code is passed back untouched; this module attaches no meaning to any
        ' value of it.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RFID_Open()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RFID_Open()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RFID_Open()
        End If
    End Function

    Public Function RFID_Close() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RFID_Close()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RFID_Close()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RFID_Close()
        End If
    End Function

    ''' <summary>
    ''' Length and Data are passed through unchanged. Nothing here checks that Length fits within
    ''' Data's bounds or that Data is not Nothing.
    ''' </summary>
    Public Function RFID_Read(ByVal Length As Integer, ByVal Data() As Byte) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RFID_Read(Length, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RFID_Read(Length, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RFID_Read(Length, Data)
        End If
    End Function

    ''' <summary>
    ''' Has no arguments; the caller gets only the native status integer.
    ''' </summary>
    Public Function RFID_Status() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RFID_Status()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RFID_Status()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RFID_Status()
        End If
    End Function

    '---------------------------------------------------------------------------
    'LED, presser and backlight
    '---------------------------------------------------------------------------

    Public Function Power_LED(ByVal State As Integer) As Integer
        ' State is passed through without any range check, so the native routine decides what each
        ' value does.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Power_LED(State)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Power_LED(State)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Power_LED(State)
        End If
    End Function

    ''' <summary>
    ''' Reads the presser input through the chosen module; the result is not cached here.
    ''' </summary>
    Public Function Presser_Status() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Presser_Status()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Presser_Status()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Presser_Status()
        End If
    End Function

    ''' <summary>
    ''' Value is not clamped here, so any limit on backlight level is set by the native routine.
    ''' </summary>
    Public Function BackLight(ByVal Value As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_BackLight(Value)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_BackLight(Value)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_BackLight(Value)
        End If
    End Function

    '---------------------------------------------------------------------------
    'UARTs
    '---------------------------------------------------------------------------

    Public Function Uart1_232() As Integer
        ' UART1 has separate 232 and 485 entries with no arguments; the selection lives in the
        ' native routine, not in this module.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart1_232()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart1_232()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart1_232()
        End If
    End Function

    Public Function Uart1_485() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart1_485()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart1_485()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart1_485()
        End If
    End Function

    ''' <summary>
    ''' Mode is passed through unchanged to the chosen module, and no value is validated here.
    ''' </summary>
    Public Function Uart1_Mode(ByVal Mode As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart1_Mode(Mode)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart1_Mode(Mode)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart1_Mode(Mode)
        End If
    End Function

    ''' <summary>
    ''' Mirrors the UART1 pair for UART2.
    ''' </summary>
    Public Function Uart2_232() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart2_232()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart2_232()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart2_232()
        End If
    End Function

    Public Function Uart2_485() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart2_485()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart2_485()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart2_485()
        End If
    End Function

    Public Function Uart2_Mode(ByVal Mode As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart2_Mode(Mode)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart2_Mode(Mode)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart2_Mode(Mode)
        End If
    End Function

    ''' <summary>
    ''' Enable and Disable for the combined UART12 take no arguments; this module keeps no record of
    ''' which state was last set.
    ''' </summary>
    Public Function Uart12_Enable() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart12_Enable()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart12_Enable()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart12_Enable()
        End If
    End Function

    Public Function Uart12_Disable() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart12_Disable()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart12_Disable()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart12_Disable()
        End If
    End Function

    ''' <summary>
    ''' Mode is passed through unchanged to the chosen module, as with Uart1_Mode and Uart2_Mode.
    ''' </summary>
    Public Function Uart12_Mode(ByVal Mode As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Uart12_Mode(Mode)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Uart12_Mode(Mode)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Uart12_Mode(Mode)
        End If
    End Function

    '---------------------------------------------------------------------------
    'FPGA
    '---------------------------------------------------------------------------

    Public Function FPGA_Load() As Integer
        ' Takes no arguments, unlike FPGA_Load_File, which supplies a length and a file.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_FPGA_Load()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_Load()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_Load()
        End If
    End Function

    ''' <summary>
    ''' Length and File are passed through as given. Nothing here checks that File exists or that
    ''' Length agrees with it.
    ''' </summary>
    Public Function FPGA_Load_File(ByVal Length As Integer, ByVal File As String) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_FPGA_Load_File(Length, File)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_Load_File(Length, File)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_Load_File(Length, File)
        End If
    End Function

    ''' <summary>
    ''' This is a separate native entry from reading register STS through FPGA_Control, so the two
    ''' results need not share the same bit layout.
    ''' </summary>
    Public Function FPGA_Status() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_FPGA_Status()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_Status()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_Status()
        End If
    End Function

    Public Function FPGA_IsLoaded() As Integer
        If (SOMType = SOMTypes.tx53) Then
            ' On tx53 this returns 1 without calling the native module, so the answer does not
            ' reflect the device's actual state.
            Return 1
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_IsLoaded()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_IsLoaded()
        End If
    End Function

    ''' <summary>
    ''' Data is ByRef so that a read can hand back the register value. For example,
    ''' FPGA_Control(FPGA_CONTROL_READ, FPGA_CONTROL_REG_STS, d) followed by (d And
    ''' FPGA_CONTROL_REG_STS_START) tests whether the device is started.
    ''' </summary>
    Public Function FPGA_Control(ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_FPGA_Control(ReadWrite, Address, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_Control(ReadWrite, Address, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_Control(ReadWrite, Address, Data)
        End If
    End Function

    ''' <summary>
    ''' HighLow is passed through as given; no constants for it are defined in this module.
    ''' </summary>
    Public Function FPGA_CS(ByVal HighLow As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_FPGA_CS(HighLow)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_FPGA_CS(HighLow)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_FPGA_CS(HighLow)
        End If
    End Function

    '---------------------------------------------------------------------------
    'Printers
    '---------------------------------------------------------------------------

    Public Function USB_Printer_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
        ' Buffer and Length are passed through unchanged, so the caller is responsible for keeping
        ' Length within the buffer.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_USB_Printer_Print(Length, Buffer)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_USB_Printer_Print(Length, Buffer)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_USB_Printer_Print(Length, Buffer)
        End If
    End Function

    ''' <summary>
    ''' Has the same buffer-and-length contract as USB_Printer_Print, but is sent to the LPT entry.
    ''' </summary>
    Public Function LPT_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_LPT_Print(Length, Buffer)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_LPT_Print(Length, Buffer)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_LPT_Print(Length, Buffer)
        End If
    End Function

    ''' <summary>
    ''' LPT_Status and LPT_Reset take no arguments and return the native result unchanged.
    ''' </summary>
    Public Function LPT_Status() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_LPT_Status()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_LPT_Status()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_LPT_Status()
        End If
    End Function

    Public Function LPT_Reset() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_LPT_Reset()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_LPT_Reset()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_LPT_Reset()
        End If
    End Function

    '---------------------------------------------------------------------------
    'I2C
    '---------------------------------------------------------------------------

    Public Function I2C_Read(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer
        ' DeviceAddress and MemoryAddress are single bytes, so each ranges from 0 to 255. Data is
        ' ByRef so that the byte read comes back to the caller.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_I2C_Read(DeviceAddress, MemoryAddress, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_I2C_Read(DeviceAddress, MemoryAddress, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_I2C_Read(DeviceAddress, MemoryAddress, Data)
        End If
    End Function

    ''' <summary>
    ''' Unlike I2C_Read, Data is ByVal here because the byte only flows out to the device.
    ''' </summary>
    Public Function I2C_Write(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_I2C_Write(DeviceAddress, MemoryAddress, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_I2C_Write(DeviceAddress, MemoryAddress, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_I2C_Write(DeviceAddress, MemoryAddress, Data)
        End If
    End Function

    '---------------------------------------------------------------------------
    'Detector
    '---------------------------------------------------------------------------

    Public Function Detector_Type(ByVal Type As Short) As Integer
        ' Type is a Short, which matches the Short base type of ModeType used by Detector_Read.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Detector_Type(Type)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Detector_Type(Type)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Detector_Type(Type)
        End If
    End Function

    Public Function Detector_Version() As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Detector_Version()
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Detector_Version()
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Detector_Version()
        End If
    End Function

    ''' <summary>
    ''' All nine arguments, including the four Short arrays and the FilePath bytes, are passed
    ''' through unchanged. The size arguments are not checked against the arrays' lengths here.
    ''' </summary>
    Public Function Detector_Read(ByVal Mode As ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Detector_Read(Mode, IdentSize, Ident, Size, Read1, Read2, Read3, Length, FilePath)
        End If
    End Function

    ''' <summary>
    ''' Address and Data are passed through as Integers with no range check.
    ''' </summary>
    Public Function Detector_DtoA_Write(ByVal Address As Integer, ByVal Data As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Detector_DtoA_Write(Address, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Detector_DtoA_Write(Address, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Detector_DtoA_Write(Address, Data)
        End If
    End Function

    ''' <summary>
    ''' Data is ByRef so that the value read at Address comes back to the caller.
    ''' </summary>
    Public Function Detector_DtoA_Read(ByVal Address As Integer, ByRef Data As Integer) As Integer
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_Detector_DtoA_Read(Address, Data)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_Detector_DtoA_Read(Address, Data)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_Detector_DtoA_Read(Address, Data)
        End If
    End Function

    '---------------------------------------------------------------------------
    'RTC
    '---------------------------------------------------------------------------

    Public Function RTC_Read(ByRef st As SYSTEMTIME) As Boolean
        ' Unlike the other wrappers, this returns Boolean. Because SYSTEMTIME is passed ByRef, the
        ' native routine can fill its eight UShort fields in their declared order.
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RTC_Read(st)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RTC_Read(st)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RTC_Read(st)
        End If
    End Function

    ''' <summary>
    ''' st is ByRef as in RTC_Read. This wrapper goes to the board's native RTC entry rather than to
    ''' the CoreDll SetSystemTime declared above.
    ''' </summary>
    Public Function RTC_Write(ByRef st As SYSTEMTIME) As Boolean
        If (SOMType = SOMTypes.tx53) Then
            Return Declare_TX53_RFM340_DLL.TX53_RTC_Write(st)
        ElseIf (SOMType = SOMTypes.txul) Then
            Return Declare_TXUL_RFM340_DLL.TXUL_RTC_Write(st)
        Else
            Return Declare_TX25_RFM340_DLL.TX25_RTC_Write(st)
        End If
    End Function

End Module
