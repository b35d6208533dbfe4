' Declares the managed signatures through which the program calls a native hardware library at a
' fixed device path, along with four window and timer functions from coredll.dll, and keeps shared
' constants and handle fields beside them. Every function body is empty, because DllImport sends
' each call straight to the named native entry point. The argument types and the return value are
' therefore all the behaviour defined here. Most entry points return an Integer and pass further
' results back through ByRef parameters or through arrays the caller allocates, whose sizes travel
' in separate Length or Size arguments. The public fields are module-wide globals, so every caller
' shares one copy.
Imports System.Runtime.InteropServices

''' <summary>
''' Members of a Module are shared and callable unqualified from anywhere in the project. A ByRef
''' Integer or Short reaches native code as a pointer that the callee writes into. A ByVal Byte() or
''' Short() is passed as a pointer to its first element, so the library's writes land in the
''' caller's array. Native code knows no array size except the number passed beside it.
''' TXUL_Com_Read with Length 64 needs New Byte(63), since Visual Basic gives the last index. Size
''' and Length declared As Short cannot exceed 32767.
''' </summary>
Module Declare_TXUL_RFM340_DLL

#Region "Declare TXUL_RFM340_DLL"
    ''' <summary>
    ''' Command value for the visible argument of TXUL_ShowWindow; 0 is the standard hide command.
    ''' </summary>
    Public Const SW_HIDE As Integer = 0
    ''' <summary>
    ''' Passing 1 through TXUL_ShowWindow makes a window hidden with SW_HIDE visible again.
    ''' </summary>
    Public Const SW_SHOW As Integer = 1
    ''' <summary>
    ''' Standard Win32 GetWindow relation code that selects a window's first child in Z order.
    ''' </summary>
    Public Const GW_CHILD As Integer = 5
    ''' <summary>
    ''' Program-wide file name, Nothing until some code assigns it. TXUL_FPGA_Load_File is the only
    ''' library import that takes a String. Under CharSet.Unicode such a string is marshaled as
    ''' null-terminated UTF-16, so a 12-character name reaches native code as 26 bytes. Its Length
    ''' argument is separate and is not taken from the string. The declaration does not settle
    ''' whether Length counts characters or bytes.
    ''' </summary>
    Public FPGAFilename As String

    ''' <summary>
    ''' Absolute device path of the native library, written as is because Visual Basic strings treat
    ''' the backslash as an ordinary character. Each DllImport attribute repeats this literal
    ''' instead of using HAL, so changing the constant alone leaves every import on the old path.
    ''' The library is loaded at the first call to any of its imports, so a missing file raises an
    ''' exception at that call, not at startup. With SetLastError set, Marshal.GetLastWin32Error
    ''' read right after a call, before any other platform call, returns that call's native error
    ''' code.
    ''' </summary>
    Public Const HAL As String = "\SDMemory\ADP600\TXUL_RFM340-DLL.DLL"

    ''' <summary>
    ''' Consecutive event codes from 0 to 15, with 0 meaning no event. They are declared As Long, a
    ''' 64-bit type, so under Option Strict one passed to an Integer parameter needs an explicit
    ''' CInt.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_NONE As Long = 0
    Public Const NOTIFICATION_EVENT_TIME_CHANGE As Long = 1
    Public Const NOTIFICATION_EVENT_SYNC_END As Long = 2
    Public Const NOTIFICATION_EVENT_ON_AC_POWER As Long = 3
    Public Const NOTIFICATION_EVENT_OFF_AC_POWER As Long = 4
    Public Const NOTIFICATION_EVENT_NET_CONNECT As Long = 5
    Public Const NOTIFICATION_EVENT_NET_DISCONNECT As Long = 6
    Public Const NOTIFICATION_EVENT_DEVICE_CHANGE As Long = 7
    Public Const NOTIFICATION_EVENT_IR_DISCOVERED As Long = 8
    Public Const NOTIFICATION_EVENT_RS232_DETECTED As Long = 9
    Public Const NOTIFICATION_EVENT_RESTORE_END As Long = 10
    Public Const NOTIFICATION_EVENT_WAKEUP As Long = 11
    Public Const NOTIFICATION_EVENT_TZ_CHANGE As Long = 12
    Public Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Long = 13
    Public Const NOTIFICATION_EVENT_RNDIS_FN_DETECTED As Long = 14
    Public Const NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE As Long = 15

    ''' <summary>
    ''' Window handles are kept as Integer to match the Integer hWnd1 and hWnd2 parameters of
    ''' TXUL_FindWindowEx. TXUL_FindWindow and TXUL_FindWindowEx return IntPtr, so storing a result
    ''' here needs ToInt32(). Passing one to TXUL_ShowWindow needs New IntPtr(value). A zero handle
    ''' means the search found no window. Holding handles in Integer only works where they fit in 32
    ''' bits.
    ''' </summary>
    Public hWndTmp As Integer
    ''' <summary>
    ''' Second module-wide handle slot. A value stored here by one caller stays visible to every
    ''' other caller until it is overwritten.
    ''' </summary>
    Public hWndChild As Integer

    '✔ Version
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Version", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Version(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer

    End Function

    '✔ OSBuild
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="OSBuild", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_OSBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer

    End Function

    '✔ RFMBuild
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RFMBuild", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RFMBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer

    End Function
    '✔ KeyBuild
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="KeyBuild", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_KeyBuild(ByRef Major As Integer, ByRef Minor As Integer, ByRef Release As Integer) As Integer

    End Function
    '✔ Last Error
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Last_Error", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Last_Error() As Integer

    End Function

    '✔ Hardware_Open
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Hardware_Open", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Hardware_Open() As Integer

    End Function

    '✔ Hardware_Close
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Hardware_Close", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Hardware_Close() As Integer

    End Function

    '✔ Hardware_Debug
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Hardware_Debug", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Hardware_Debug() As Integer

    End Function

    '✔ Com_Open
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Com_Open", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Com_Open(ByVal ComPort As Integer, ByVal BaudRate As Integer, ByVal DTR As Integer, ByVal RTS As Integer) As Integer

    End Function

    '✔ Com_Close
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Com_Close", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Com_Close(ByVal ComPort As Integer) As Integer

    End Function

    '✔ Com_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Com_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Com_Status(ByVal ComPort As Integer, ByRef ThreadCount As Integer, ByRef MessageLength As Integer) As Integer

    End Function

    '✔ Com_Write
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Com_Write", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Com_Write(ByVal ComPort As Integer, ByVal Length As Integer, ByVal buff() As Byte) As Integer

    End Function

    '✔ Com_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Com_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Com_Read(ByVal ComPort As Integer, ByRef Length As Integer, ByVal buff() As Byte) As Integer

    End Function

    '✔ Detector_Type
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Type", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Type(ByVal Type As Short) As Integer

    End Function

    '✔ Detector_Version
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Version", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Version() As Integer

    End Function

    '✔ Detector_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Read(ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer


    End Function

    '✔ Detector_Scan_Setup
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Scan_Setup", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Scan_Setup(ByVal AveragingCount As Integer) As Integer

    End Function

    '✔ Detector_Scan_Count
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Scan_Count", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Scan_Count() As Integer

    End Function

    '✔ Detector_Scan_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Scan_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Scan_Read(ByVal Dark() As Short, ByVal Meas() As Short) As Integer

    End Function

    '✔ Detector_Scan_Config
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Scan_Config", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Scan_Read_Config(ByVal Dark() As Short, ByVal Meas() As Short) As Integer

    End Function

    '✔ Detector_FileName
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_FileName", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_FileName(ByVal Length As Short, ByVal FilePath() As Byte) As Integer

    End Function

    '✔ Detector_ReadV
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_ReadV", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_ReadV(ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Short, ByVal Ident() As Short, ByVal Size As Short, ByVal Read1() As Short, ByVal Read2() As Short, ByVal Read3() As Short, ByVal Length As Short, ByVal FilePath() As Byte) As Integer


    End Function

    '✔ Detector_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Status(ByRef Status As Integer, ByRef Busy As Integer, ByRef Finish As Integer) As Integer

    End Function

    '✔ Detector_Eprom_Read_Byte
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Eprom_Read_Byte", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Eprom_Read_Byte(ByVal Address As Integer, ByRef Data As Integer) As Integer

    End Function

    '✔ Detector_Eprom_Write_Byte
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_Eprom_Write_Byte", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_Eprom_Write_Byte(ByVal Address As Integer, ByVal Data As Integer) As Integer

    End Function

    '✔ Detector_DtoA_Write
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_DtoA_Write", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_DtoA_Write(ByVal Address As Integer, ByVal Data As Integer) As Integer

    End Function

    '✔ Detector_DtoA_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Detector_DtoA_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Detector_DtoA_Read(ByVal Address As Integer, ByRef Data As Integer) As Integer

    End Function

    '✔ RFID_Open
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RFID_Open", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RFID_Open() As Integer

    End Function

    '✔ RFID_Close
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RFID_Close", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RFID_Close() As Integer

    End Function

    '✔ RFID_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RFID_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RFID_Read(ByVal Length As Integer, ByVal Data() As Byte) As Integer

    End Function

    '✔ RFID_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RFID_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RFID_Status() As Integer

    End Function

    '✔ FPGA_Load
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_Load", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_Load() As Integer

    End Function

    '✔ FPGA_Load_File
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_Load_File", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_Load_File(ByVal Length As Integer, ByVal File As String) As Integer

    End Function

    '✔ FPGA_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_Status() As Integer

    End Function

    '✔ FPGA_IsLoaded
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_IsLoaded", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_IsLoaded() As Integer

    End Function

    '✔ Power_LED
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Power_LED", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Power_LED(ByVal State As Integer) As Integer

    End Function

    '✔ Presser_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Presser_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Presser_Status() As Integer

    End Function

    '✔ Power_Fail
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Power_Fail", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Power_Fail() As Integer

    End Function

    '✔ Aux_Output
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Aux_Output", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Aux_Output(ByVal Aux1 As Integer, ByVal Aux2 As Integer, ByVal Aux3 As Integer) As Integer

    End Function

    '✔ Peltier_Output
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Peltier_Output", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Peltier_Output(ByVal Status As Integer) As Integer

    End Function

    '✔ Uart1_232
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart1_232", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart1_232() As Integer

    End Function

    '✔ Uart1_485
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart1_485", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart1_485() As Integer

    End Function

    '✔ Uart1_Mode
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart1_Mode", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart1_Mode(ByVal Mode As Integer) As Integer

    End Function

    '✔ Uart2_232
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart2_232", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart2_232() As Integer

    End Function

    '✔ Uart2_485
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart2_485", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart2_485() As Integer

    End Function

    '✔ Uart2_Mode
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart2_Mode", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart2_Mode(ByVal Mode As Integer) As Integer

    End Function

    '✔ Uart12_Enable
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart12_Enable", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart12_Enable() As Integer

    End Function

    '✔ Uart12_Disable
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart12_Disable", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart12_Disable() As Integer

    End Function

    '✔ Uart12_Mode
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Uart12_Mode", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Uart12_Mode(ByVal Mode As Integer) As Integer

    End Function

    '✔ Power_LCD
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Power_LCD", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Power_LCD(ByVal Mode As Integer) As Integer

    End Function

    '✔ BackLight
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="BackLight", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_BackLight(ByVal Value As Integer) As Integer

    End Function

    '✔ USB_Printer_Print
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="USB_Printer_Print", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_USB_Printer_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer

    End Function

    '✔ LPT_Print
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="LPT_Print", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_LPT_Print(ByVal Length As Integer, ByVal Buffer() As Byte) As Integer

    End Function

    '✔ LPT_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="LPT_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_LPT_Status() As Integer

    End Function

    '✔ LPT_Reset
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="LPT_Reset", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_LPT_Reset() As Integer

    End Function

    '✔ RTC_Write
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RTC_Write", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RTC_Write(ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    End Function

    '✔ RTC_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="RTC_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_RTC_Read(ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    End Function

    '✔ I2C_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="I2C_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_I2C_Read(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Integer

    End Function

    '✔ I2C_Write
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="I2C_Write", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_I2C_Write(ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Integer

    End Function

    '✔ TEC_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="TEC_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_TEC_Status(ByRef OpenStatus As Short, ByRef TecCommand As Short, ByRef TECAck As Short, ByRef TECHandles As Short) As Integer

    End Function

    '✔ TEC_Send_Command
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="TEC_Send_Command", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_TEC_Send_Command(ByVal LengthOfCommand As Short, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Short, ByVal RXBuffer As Byte(), ByVal Reply As Byte()) As Integer

    End Function

    '✔ TEC_Reset
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="TEC_Reset", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_TEC_Reset() As Integer

    End Function

    '✔ POL_Send_Command
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="POL_Send_Command", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_POL_Send_Command(ByVal LengthOfCommand As Short, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Short, ByVal RXBuffer As Byte()) As Integer

    End Function

    '✔ POL_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="POL_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_POL_Status(ByRef OpenStatus As Short, ByRef POLCommand As Short, ByRef POLAck As Short, ByRef POLHandles As Short) As Integer

    End Function

    '✔ POL_Config_Read
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="POL_Config_Read", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_POL_Config_Read(ByRef Config As Short) As Integer

    End Function

    '✔ POL_Config_Write
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="POL_Config_Write", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_POL_Config_Write(ByVal Config As Short) As Integer

    End Function

    '✔ Modem_X_Setup
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Modem_X_Setup", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Modem_X_Setup() As Integer

    End Function

    '✔ Modem_X_Start
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Modem_X_Start", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Modem_X_Start(ByVal ComPOrt As Integer, ByVal Baudrate As Integer) As Integer

    End Function

    '✔ Modem_X_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Modem_X_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Modem_X_Status(ByRef Status As Integer, ByRef Block As Integer, ByRef Count As Integer) As Integer

    End Function

    '✔ Modem_X_Stop
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Modem_X_Stop", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Modem_X_Stop() As Integer

    End Function

    '✔ Mouse_Hide
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Mouse_Hide", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Sub TXUL_Mouse_Hide()

    End Sub

    '✔ Mouse_Show
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Mouse_Show", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Sub TXUL_Mouse_Show()

    End Sub

    '✔ FPGA_Control
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_Control", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_Control(ByVal ReadWrite As Integer, ByVal Address As Integer, ByRef Data As Integer) As Integer

    End Function

    '✔ FPGA_CS
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="FPGA_CS", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_FPGA_CS(ByVal HighLow As Integer) As Integer

    End Function

    '✔ QueryPerformanceCounter
    <DllImport("CoreDll.dll", EntryPoint:="QueryPerformanceCounter")> _
    Public Function TXUL_QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Integer

    End Function

    '✔ FindWindow
    <DllImport("coredll.dll", EntryPoint:="FindWindow")> _
    Public Function TXUL_FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

    End Function

    ''' <summary>
    ''' Searches the children of hWnd1 for a window matching class name lpsz1 and title lpsz2,
    ''' starting after child hWnd2. An hWnd2 of 0 starts at the first child, and a Nothing title
    ''' matches any name. Unlike the library imports, these coredll imports do not set SetLastError,
    ''' so Marshal.GetLastWin32Error after them is unreliable. A zero return is the failure signal
    ''' to test.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindowEx")> _
    Public Function TXUL_FindWindowEx(ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr

    End Function

    ''' <summary>
    ''' Takes the handle as IntPtr, while the handle fields are Integer, so wrap them with New
    ''' IntPtr(hWndTmp). The Win32 result is nonzero when the window was visible before the call and
    ''' zero when it was hidden. It reports the prior state rather than success, so compare it with
    ''' IntPtr.Zero knowing that.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ShowWindow")> _
    Public Function TXUL_ShowWindow(ByVal hWnd As IntPtr, ByVal visible As Integer) As IntPtr

    End Function

    '✔ MessageQueue_Start
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="MessageQueue_Start", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_MessageQueue_Start(ByRef Status As Integer) As Integer

    End Function

    '✔ MessageQueue_Stop
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="MessageQueue_Stop", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_MessageQueue_Stop() As Integer

    End Function

    '✔ MessageQueue_Status
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="MessageQueue_Status", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_MessageQueue_Status() As Integer

    End Function
#End Region

    '✔ Get_Device_LPT1
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_LPT1", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_LPT1() As Integer

    End Function

    '✔ Get_Device_DSK1
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_DSK1", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_DSK1() As Integer

    End Function

    '✔ Get_Device_SD_CARD
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_SD_CARD", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_SD_CARD() As Integer

    End Function

    '✔ Get_Device_USB_DISK
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_USB_DISK", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_USB_DISK() As Integer

    End Function

    '✔ Get_Device_FTDI
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_FTDI", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_FTDI() As Integer

    End Function

    '✔ Get_Device_Keyboard
    <DllImport("\SDMemory\ADP600\TXUL_RFM340-DLL.DLL", EntryPoint:="Get_Device_Keyboard", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function TXUL_Get_Device_Keyboard() As Integer

    End Function

End Module
