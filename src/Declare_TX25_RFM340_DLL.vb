''' <summary>
''' Declares the program's bindings to the native TX25_RFM340 DLL on the device's SD memory, plus a
''' few Windows CE core library calls, so the rest of the program can reach detector, serial, FPGA,
''' printer, RFID and clock hardware through shared module functions. Each declaration is a
''' P/Invoke: scalars go by value or by reference, and arrays go as pointers to their first element,
''' which the native code can read or fill in place. Nearly all calls return an Int32 result, and
''' TX25_Last_Error reports the DLL's last error code. Binding is resolved only when a function is
''' first called, so a missing DLL file or export shows up as an exception at that call rather than
''' at startup. The window-handle fields and the SW_/GW_ constants serve the FindWindow,
''' FindWindowEx and ShowWindow declarations near the end.
''' </summary>
Module Declare_TX25_RFM340_DLL

    ''' <summary>
    ''' Module-level field, so it is shared by the whole program; nothing in this module assigns or
    ''' reads it, so its value depends entirely on callers.
    ''' </summary>
    Public FPGAFilename As String
    ''' <summary>
    ''' Holds the same path as every Lib clause below, but Declare requires a literal there, so
    ''' changing this constant does not redirect any declaration; each Lib string must be edited as
    ''' well.
    ''' </summary>
    Public Const HAL As String = "\SDMemory\ADP600\TX25_RFM340-DLL.DLL"

#Region "TX25_RFM340-DLL.DLL"

    ' TX25_RFM340-DLL.DLL
    ' DLL version, build for OS and KEY DLL
    Declare Unicode Function TX25_Version Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Version" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    ''' <summary>
    ''' Same three by-reference outputs as TX25_Version; the caller's variables are overwritten by
    ''' the DLL, so their initial values do not matter.
    ''' </summary>
    Declare Unicode Function TX25_OSBuild Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "OSBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    ''' <summary>
    ''' Like TX25_OSBuild, it fills Major, Minor and Release through pointers and returns its own
    ''' Int32 result separately.
    ''' </summary>
    Declare Unicode Function TX25_KeyBuild Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "KeyBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    ' Get last DLL error 
    Declare Unicode Function TX25_Last_Error Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Last_Error" () As Int32

#End Region

#Region "LOW LEVEL HARDWARE"
    ' hardware_open - opens fd 
    Declare Unicode Function TX25_Hardware_Open Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Hardware_Open" () As Int32

    ' uart_close - close fd 
    Declare Unicode Function TX25_Hardware_Close Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Hardware_Close" () As Int32
    ' enable debug
    Declare Unicode Function TX25_Hardware_Debug Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Hardware_Debug" () As Int32

    ' Cloud 256xx at adress 0x30  
    Declare Unicode Function TX25_Com_Open Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Com_Open" (ByVal ComPort As Int32, ByVal BaudRate As Int32, ByVal DTR As Int32, ByVal RTS As Int32) As Int32
    ''' <summary>
    ''' Takes only the ComPort number, the same argument TX25_Com_Open receives; the baud rate and
    ''' line settings are not repeated on close.
    ''' </summary>
    Declare Unicode Function TX25_Com_Close Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Com_Close" (ByVal ComPort As Int32) As Int32
    ''' <summary>
    ''' ThreadCount and MessageLength are outputs written by the DLL for the given port, which lets
    ''' a caller check for pending data before TX25_Com_Read.
    ''' </summary>
    Declare Unicode Function TX25_Com_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Com_Status" (ByVal ComPort As Int32, ByRef ThreadCount As Int32, ByRef MessageLength As Int32) As Int32
    ''' <summary>
    ''' Only a pointer to buff crosses the call, so Length is the only size the DLL sees; buff must
    ''' hold at least Length bytes or the native side reads past the array.
    ''' </summary>
    Declare Unicode Function TX25_Com_Write Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Com_Write" (ByVal ComPort As Int32, ByVal Length As Int32, ByVal buff() As Byte) As Int32
    ''' <summary>
    ''' Length goes by reference, so the native side can write a count back into the caller's
    ''' variable. buff is written in place, so it must be allocated before the call and be large
    ''' enough for what the DLL stores.
    ''' </summary>
    Declare Unicode Function TX25_Com_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Com_Read" (ByVal ComPort As Int32, ByRef Length As Int32, ByVal buff() As Byte) As Int32
    ' Detection RF100_RF200_HEPTAGON_HSL  
    ' Detector's type: 0 = RF100, 1 = RF200, 10 Heptagon, 13 HSL
    Declare Unicode Function TX25_Detector_Type Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Type" (ByVal Type As Int16) As Int32

    ' Firmware version
    Declare Unicode Function TX25_Detector_Version Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Version" () As Int32

    ''' <summary>
    ''' Mode uses the ModeType declared in Declare_RFM340_DLL, so both modules must stay in step.
    ''' Ident, Read1–Read3 and FilePath arrive as bare pointers, so IdentSize, Size and Length are
    ''' the only bounds the DLL gets; each array must be at least that long.
    ''' </summary>
    Declare Unicode Function TX25_Detector_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Read" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Int16, ByVal Ident() As Int16, ByVal Size As Int16, ByVal Read1() As Int16, ByVal Read2() As Int16, ByVal Read3() As Int16, ByVal Length As Int16, ByVal FilePath() As Byte) As Int32
    ' DELTA Detection spectrometer
    ' Scan setup: set averaging count and run PMT HV test 
    Declare Unicode Function TX25_Detector_Scan_Setup Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Setup" (ByVal AveragingCount As Int32) As Int32

    ' Return configured averaging count
    Declare Unicode Function TX25_Detector_Scan_Count Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Count" () As Int32
    ' read one standard scan
    ' Dark, Meas: buffers 1048xInt16 array, distorted
    ' and unused data values removed
    Declare Unicode Function TX25_Detector_Scan_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Read" (ByVal Dark() As Int16, ByVal Meas() As Int16) As Int32
    ' read full scan without distortion and unused data valuesremoved
    ' Dark, Meas: buffers 1280xInt16 array
    Declare Unicode Function TX25_Detector_Scan_Read_Config Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Scan_Config" (ByVal Dark() As Int16, ByVal Meas() As Int16) As Int32
    ' File with enable save selected detector
    Declare Unicode Function TX25_Detector_FileName Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_FileName" (ByVal Length As Int16, ByVal FilePath() As Byte) As Int32
    ' Detection spectrometer's PMT sensor Voltage
    ' reading 3 scans (dark, command LreadV,read)
    Declare Unicode Function TX25_Detector_ReadV Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_ReadV" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Int16, ByVal Ident() As Int16, ByVal Size As Int16, ByVal Read1() As Int16, ByVal Read2() As Int16, ByVal Read3() As Int16, ByVal Length As Int16, ByVal FilePath() As Byte) As Int32

    ' Use Status and set SizeInt16 for reading
    Declare Unicode Function TX25_Detector_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Status" (ByRef Status As Int32, ByRef Busy As Int32, ByRef Finish As Int32) As Int32
    '  Detection spectrometer's peltier control
    ' Read/Write EPROM RF200 Detector
    Declare Unicode Function TX25_Detector_Eprom_Read_Byte Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Eprom_Read_Byte" (ByVal Address As Int32, ByRef Data As Int32) As Int32
    ''' <summary>
    ''' Write counterpart of TX25_Detector_Eprom_Read_Byte. Data goes by value here, while the read
    ''' passes it by reference to receive the byte.
    ''' </summary>
    Declare Unicode Function TX25_Detector_Eprom_Write_Byte Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_Eprom_Write_Byte" (ByVal Address As Int32, ByVal Data As Int32) As Int32
    ' DTOA
    Declare Unicode Function TX25_Detector_DtoA_Write Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_DtoA_Write" (ByVal Address As Int32, ByVal Data As Int32) As Int32
    ''' <summary>
    ''' Data is by reference so the DLL can store the value read at Address; the matching write
    ''' above passes Data by value.
    ''' </summary>
    Declare Unicode Function TX25_Detector_DtoA_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Detector_DtoA_Read" (ByVal Address As Int32, ByRef Data As Int32) As Int32
    ' HF RFID mifare
    Declare Unicode Function TX25_RFID_Open Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RFID_Open" () As Int32
    ''' <summary>
    ''' Parameterless close that pairs with TX25_RFID_Open; no handle is exchanged, so the DLL keeps
    ''' the open reader state itself.
    ''' </summary>
    Declare Unicode Function TX25_RFID_Close Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RFID_Close" () As Int32
    ''' <summary>
    ''' Data is filled in place through its pointer, with Length as the only size the DLL is told;
    ''' the array must be at least Length bytes.
    ''' </summary>
    Declare Unicode Function TX25_RFID_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RFID_Read" (ByVal Length As Int32, ByVal Data() As Byte) As Int32
    ''' <summary>
    ''' Takes no arguments, so everything it reports comes back through the Int32 return value.
    ''' </summary>
    Declare Unicode Function TX25_RFID_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RFID_Status" () As Int32

    ' FPGA firmware load
    Declare Unicode Function TX25_FPGA_Load Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_Load" () As Int32
    ''' <summary>
    ''' With Declare Unicode the String is marshaled as a UTF-16 pointer. Length is passed
    ''' separately because no length travels with that pointer.
    ''' </summary>
    Declare Unicode Function TX25_FPGA_Load_File Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_Load_File" (ByVal Length As Int32, ByVal File As String) As Int32
    ''' <summary>
    ''' Reports the FPGA state only through its Int32 return value.
    ''' </summary>
    Declare Unicode Function TX25_FPGA_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_Status" () As Int32
    ''' <summary>
    ''' Parameterless query whose whole answer is the Int32 return value.
    ''' </summary>
    Declare Unicode Function TX25_FPGA_IsLoaded Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_IsLoaded" () As Int32

    ' POWER LED
    Declare Unicode Function TX25_Power_LED Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Power_LED" (ByVal State As Int32) As Int32
    ' PRESER STATUS
    Declare Unicode Function TX25_Presser_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Presser_Status" () As Int32
    ' Power_Fail
    Declare Unicode Function TX25_Power_Fail Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Power_Fail" () As Int32
    ' Aux_Output
    Declare Unicode Function TX25_Aux_Output Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Aux_Output" (ByVal Aux1 As Int32, ByVal Aux2 As Int32, ByVal Aux3 As Int32) As Int32
    ' Peltier_Output
    Declare Unicode Function TX25_Peltier_Output Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Peltier_Output" (ByVal Status As Int32) As Int32

    ' Uart1_RFM340 adress 0x38
    Declare Unicode Function TX25_Uart1_232 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart1_232" () As Int32
    ''' <summary>
    ''' Parameterless selector for UART1, the 485 counterpart of TX25_Uart1_232.
    ''' </summary>
    Declare Unicode Function TX25_Uart1_485 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart1_485" () As Int32
    ''' <summary>
    ''' Takes the mode as a plain Int32, unlike the fixed-purpose TX25_Uart1_232 and TX25_Uart1_485
    ''' calls.
    ''' </summary>
    Declare Unicode Function TX25_Uart1_Mode Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart1_Mode" (ByVal Mode As Int32) As Int32
    ' Uart2_RFM340 adress 0x38
    Declare Unicode Function TX25_Uart2_232 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart2_232" () As Int32
    ''' <summary>
    ''' Same parameterless selector form as the UART1 call, applied to UART2.
    ''' </summary>
    Declare Unicode Function TX25_Uart2_485 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart2_485" () As Int32
    ''' <summary>
    ''' Mirrors TX25_Uart1_Mode for UART2, taking the mode as a plain Int32.
    ''' </summary>
    Declare Unicode Function TX25_Uart2_Mode Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart2_Mode" (ByVal Mode As Int32) As Int32

    ' Uart1_2_RFM340 adress 0x38
    Declare Unicode Function TX25_Uart12_Enable Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart12_Enable" () As Int32
    ''' <summary>
    ''' Parameterless counterpart of TX25_Uart12_Enable.
    ''' </summary>
    Declare Unicode Function TX25_Uart12_Disable Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart12_Disable" () As Int32
    ''' <summary>
    ''' Takes the mode as a plain Int32, matching the form of the per-UART Mode calls.
    ''' </summary>
    Declare Unicode Function TX25_Uart12_Mode Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Uart12_Mode" (ByVal Mode As Int32) As Int32
    ' LCD power and backlight control
    Declare Unicode Function TX25_Power_LCD Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Power_LCD" (ByVal Mode As Int32) As Int32
    ''' <summary>
    ''' Value is passed as a plain Int32; this declaration sets no range on it.
    ''' </summary>
    Declare Unicode Function TX25_BackLight Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "BackLight" (ByVal Value As Int32) As Int32
    ' USB printer
    Declare Unicode Function TX25_USB_Printer_Print Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "USB_Printer_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32
    ' LPT printer       
    Declare Unicode Function TX25_LPT_Print Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "LPT_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32
    ''' <summary>
    ''' Reads the LPT state as the Int32 return value, with no buffer argument.
    ''' </summary>
    Declare Unicode Function TX25_LPT_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "LPT_Status" () As Int32
    ''' <summary>
    ''' Parameterless, so it acts on the single LPT device the DLL manages.
    ''' </summary>
    Declare Unicode Function TX25_LPT_Reset Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "LPT_Reset" () As Int32

    ' RTC
    Declare Unicode Function TX25_RTC_Write Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RTC_Write" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean
    ''' <summary>
    ''' SYSTEMTIME comes from Declare_RFM340_DLL and goes by reference, so the DLL fills the
    ''' caller's structure. The Boolean return is marshaled as a 4-byte Win32 BOOL by default.
    ''' </summary>
    Declare Unicode Function TX25_RTC_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "RTC_Read" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

    ' read/write sharing memory used for communication with CPLD 
    ' CPLD runs as same SMBus device type as MCP23017 on RFM340     
    ' I2C bus from XScale interface to ADP600 Z HW.
    ' Definition struct st device address, 8bit adress, value
    Declare Unicode Function TX25_I2C_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "I2C_Read" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Int32
    ''' <summary>
    ''' Data goes by value as one byte. TX25_I2C_Read takes it by reference to return the byte
    ''' stored at MemoryAddress on DeviceAddress.
    ''' </summary>
    Declare Unicode Function TX25_I2C_Write Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "I2C_Write" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Int32

    ' Dialog TEC handle sharing memory with (read and write). 
    ' Status is INT16 variable and shows sharing memory status.
    ' Command is loop INT16 array for writre Dialog command (read from Queue and prepare for I2C: ADR|DATA|ACK).
    ' LengthofRXBuffer, RXBuffer is for erad data from RX FIFO
    ' LengthOfCommand, TECCommand  contains TEC command (CMD+DATA)
    Declare Unicode Function TX25_TEC_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "TEC_Status" (ByRef OpenStatus As Int16, ByRef TecCommand As Int16, ByRef TECAck As Int16, ByRef TECHandles As Int16) As Int32
    ''' <summary>
    ''' TECCommand, RXBuffer and Reply are passed as pointers and written or read in place. Reply
    ''' has no length argument of its own, so its size cannot be checked across the call.
    ''' </summary>
    Declare Unicode Function TX25_TEC_Send_Command Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "TEC_Send_Command" (ByVal LengthOfCommand As Int16, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Int16, ByVal RXBuffer As Byte(), ByVal Reply As Byte()) As Int32

    ''' <summary>
    ''' Takes no arguments and returns only an Int32 result.
    ''' </summary>
    Declare Unicode Function TX25_TEC_Reset Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "TEC_Reset" () As Int32
    ' TX25 need write guide light for DELTO_H30
    ' Command structure (LengthOfCommand), data (TECCommand), response (LengthofRXBuffer,RXBuffer)
    Declare Unicode Function TX25_POL_Send_Command Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "POL_Send_Command" (ByVal LengthOfCommand As Int16, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Int16, ByVal RXBuffer As Byte()) As Int32
    ' Status of read MCP23008 register
    Declare Unicode Function TX25_POL_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "POL_Status" (ByRef OpenStatus As Int16, ByRef POLCommand As Int16, ByRef POLAck As Int16, ByRef POLHandles As Int16) As Int32
    ' shared Int16 to Status
    Declare Unicode Function TX25_POL_Config_Read Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "POL_Config_Read" (ByRef Config As Int16) As Int32
    ''' <summary>
    ''' Config goes by value here; TX25_POL_Config_Read takes it by reference to receive the value.
    ''' </summary>
    Declare Unicode Function TX25_POL_Config_Write Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "POL_Config_Write" (ByVal Config As Int16) As Int32

    ''' <summary>
    ''' Takes no arguments; the port and baud rate are given later to TX25_Modem_X_Start.
    ''' </summary>
    Declare Unicode Function TX25_Modem_X_Setup Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Modem_X_Setup" () As Int32
    ''' <summary>
    ''' ComPOrt and Baudrate are plain Int32 values passed by value.
    ''' </summary>
    Declare Unicode Function TX25_Modem_X_Start Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Modem_X_Start" (ByVal ComPOrt As Int32, ByVal Baudrate As Int32) As Int32
    ''' <summary>
    ''' Status, Block and Count are all outputs written through references, so the caller reads them
    ''' after the call.
    ''' </summary>
    Declare Unicode Function TX25_Modem_X_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Modem_X_Status" (ByRef Status As Int32, ByRef Block As Int32, ByRef Count As Int32) As Int32
    ''' <summary>
    ''' Parameterless counterpart of TX25_Modem_X_Start.
    ''' </summary>
    Declare Unicode Function TX25_Modem_X_Stop Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Modem_X_Stop" () As Int32

    ' Window control
    Declare Unicode Sub TX25_Mouse_Hide Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Mouse_Hide" ()
    ''' <summary>
    ''' Declared as a Sub, so no result comes back and the call gives the caller no way to detect
    ''' failure.
    ''' </summary>
    Declare Unicode Sub TX25_Mouse_Show Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Mouse_Show" ()

    ' Advanced control===========================================================
    Declare Unicode Function TX25_FPGA_Control Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_Control" (ByVal ReadWrite As Int32, ByVal Address As Int32, ByRef Data As Int32) As Int32
    ''' <summary>
    ''' HighLow is a plain Int32; this declaration sets no fixed range on it.
    ''' </summary>
    Declare Unicode Function TX25_FPGA_CS Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "FPGA_CS" (ByVal HighLow As Int32) As Int32
    ''' <summary>
    ''' Writes the current high-resolution counter into the caller's Int64; a nonzero return means
    ''' success, per the Win32 contract.
    ''' </summary>
    Declare Function TX25_QueryPerformanceCounter Lib "CoreDll.dll" Alias "QueryPerformanceCounter" (ByRef lpPerformanceCount As Int64) As Int32
    ''' <summary>
    ''' Returns the top-level window handle as an IntPtr, or zero when no window matches; passing
    ''' Nothing for either string leaves that criterion unused.
    ''' </summary>
    Declare Function TX25_FindWindow Lib "coredll.dll" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' Values for ShowWindow's second argument: SW_HIDE hides the window and SW_SHOW shows it,
    ''' matching the Win32 constants.
    ''' </summary>
    Public Const SW_HIDE As Int32 = 0
    Public Const SW_SHOW As Int32 = 1
    ''' <summary>
    ''' Matches the Win32 GetWindow code for a window's first child.
    ''' </summary>
    Public Const GW_CHILD As Int32 = 5
    ''' <summary>
    ''' Handles go in as Int32 but come out as IntPtr, so a result from TX25_FindWindow must be
    ''' converted, for example with ToInt32, before it is passed back here as hWnd1.
    ''' </summary>
    Declare Function TX25_FindWindowEx Lib "coredll.dll" Alias "FindWindowEx" (ByVal hWnd1 As Int32, ByVal hWnd2 As Int32, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    ''' <summary>
    ''' Takes the IntPtr handle from TX25_FindWindow or TX25_FindWindowEx, with visible set to
    ''' SW_HIDE or SW_SHOW.
    ''' </summary>
    Declare Function TX25_ShowWindow Lib "coredll.dll" Alias "ShowWindow" (ByVal hWnd As IntPtr, ByVal visible As Int32) As IntPtr
    ' tasks control
    Declare Unicode Function TX25_MessageQueue_Start Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Start" (ByRef Status As Int32) As Int32
    ''' <summary>
    ''' Parameterless counterpart of TX25_MessageQueue_Start, which reports its own Status through a
    ''' reference.
    ''' </summary>
    Declare Unicode Function TX25_MessageQueue_Stop Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Stop" () As Int32
    ''' <summary>
    ''' Unlike Start, reports only through the Int32 return value.
    ''' </summary>
    Declare Unicode Function TX25_MessageQueue_Status Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "MessageQueue_Status" () As Int32

    ' resource control
    Declare Unicode Function TX25_Get_Device_LPT1 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_LPT1" () As Int32
    ''' <summary>
    ''' Like the other Get_Device_* calls, takes no arguments and returns its answer as an Int32.
    ''' </summary>
    Declare Unicode Function TX25_Get_Device_DSK1 Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_DSK1" () As Int32
    ''' <summary>
    ''' Same parameterless Int32 form as the other Get_Device_* calls.
    ''' </summary>
    Declare Unicode Function TX25_Get_Device_SD_CARD Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_SD_CARD" () As Int32
    ''' <summary>
    ''' Same parameterless Int32 form as the other Get_Device_* calls.
    ''' </summary>
    Declare Unicode Function TX25_Get_Device_USB_DISK Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_USB_DISK" () As Int32
    ''' <summary>
    ''' Same parameterless Int32 form as the other Get_Device_* calls.
    ''' </summary>
    Declare Unicode Function TX25_Get_Device_FTDI Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_FTDI" () As Int32
    ''' <summary>
    ''' Same parameterless Int32 form as the other Get_Device_* calls.
    ''' </summary>
    Declare Unicode Function TX25_Get_Device_Keyboard Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "Get_Device_Keyboard" () As Int32
    '================================================================================
    '==========Disable ActiveSync Code==================================================================
    Public Const NOTIFICATION_EVENT_NONE As Int64 = &H0
    ''' <summary>
    ''' The event codes rise by one from NONE = &amp;H0 to INTERNET_PROXY_CHANGE = &amp;HF, so each
    ''' name maps to a distinct value; all are typed Int64.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_TIME_CHANGE As Int64 = &H1
    Public Const NOTIFICATION_EVENT_SYNC_END As Int64 = &H2
    Public Const NOTIFICATION_EVENT_ON_AC_POWER As Int64 = &H3
    Public Const NOTIFICATION_EVENT_OFF_AC_POWER As Int64 = &H4
    Public Const NOTIFICATION_EVENT_NET_CONNECT As Int64 = &H5
    Public Const NOTIFICATION_EVENT_NET_DISCONNECT As Int64 = &H6
    Public Const NOTIFICATION_EVENT_DEVICE_CHANGE As Int64 = &H7
    Public Const NOTIFICATION_EVENT_IR_DISCOVERED As Int64 = &H8
    ''' <summary>
    ''' &amp;H9 sits in the same sequence: one above IR_DISCOVERED (&amp;H8) and one below
    ''' RESTORE_END (&amp;HA).
    ''' </summary>
    Public Const NOTIFICATION_EVENT_RS232_DETECTED As Int64 = &H9
    Public Const NOTIFICATION_EVENT_RESTORE_END As Int64 = &HA
    Public Const NOTIFICATION_EVENT_WAKEUP As Int64 = &HB
    Public Const NOTIFICATION_EVENT_TZ_CHANGE As Int64 = &HC
    Public Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Int64 = &HD
    Public Const NOTIFICATION_EVENT_RNDIS_FN_DETECTED As Int64 = &HE
    ''' <summary>
    ''' Last and largest code in the list, at &amp;HF.
    ''' </summary>
    Public Const NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE As Int64 = &HF

    ''' <summary>
    ''' Returns a Boolean marshaled as a 4-byte BOOL, with no arguments.
    ''' </summary>
    Declare Unicode Function TX25_BST_EnableActiveSync Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "BST_EnableActiveSync" () As Boolean
    ''' <summary>
    ''' Counterpart of TX25_BST_EnableActiveSync with the same parameterless Boolean form.
    ''' </summary>
    Declare Unicode Function TX25_BST_DisableActiveSync Lib "\SDMemory\ADP600\TX25_RFM340-DLL.DLL" Alias "BST_DisableActiveSync" () As Boolean

    ''' <summary>
    ''' Int32 rather than IntPtr, so it can be passed straight to TX25_FindWindowEx; a value from
    ''' TX25_FindWindow has to be converted before it is stored here.
    ''' </summary>
    Public hWndTmp As Int32
    ''' <summary>
    ''' Shared Int32 handle slot of the same type as hWndTmp, matching TX25_FindWindowEx's handle
    ''' arguments.
    ''' </summary>
    Public hWndChild As Int32

#End Region


End Module
