''' <summary>
''' The TX53 board library. It exports the same entry names as the TX25 library, so each managed
''' name carries a TX53_ prefix and Alias maps it back. Only the entry points that
''' Declare_RFM340_DLL routes to are declared.
''' </summary>
Module Declare_TX53_RFM340_DLL

    ''' <summary>
    ''' Each Declare binds on its first call, not at start-up. The library at this absolute device
    ''' path is loaded then, so a missing file or entry name shows up as an exception from the first
    ''' call that uses it.
    ''' </summary>
    Declare Unicode Function TX53_Hardware_Open Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Hardware_Open" () As Int32
    Declare Unicode Function TX53_Hardware_Close Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Hardware_Close" () As Int32
    ''' <summary>
    ''' Major, Minor and Release are ByRef, so the library writes the three parts into the caller's
    ''' variables, apart from the Int32 return. The two declarations after this one have the same
    ''' shape.
    ''' </summary>
    Declare Unicode Function TX53_Version Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Version" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    Declare Unicode Function TX53_OSBuild Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "OSBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    Declare Unicode Function TX53_KeyBuild Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "KeyBuild" (ByRef Major As Int32, ByRef Minor As Int32, ByRef Release As Int32) As Int32
    Declare Unicode Function TX53_RFID_Open Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RFID_Open" () As Int32
    Declare Unicode Function TX53_RFID_Close Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RFID_Close" () As Int32
    ''' <summary>
    ''' A Byte array passed ByVal goes to the library as a pointer to its elements. That pointer
    ''' carries no size, so Length is passed beside it.
    ''' </summary>
    Declare Unicode Function TX53_RFID_Read Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RFID_Read" (ByVal Length As Int32, ByVal Data() As Byte) As Int32
    Declare Unicode Function TX53_RFID_Status Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RFID_Status" () As Int32
    Declare Unicode Function TX53_Power_LED Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Power_LED" (ByVal State As Int32) As Int32
    Declare Unicode Function TX53_Presser_Status Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Presser_Status" () As Int32
    Declare Unicode Function TX53_BackLight Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "BackLight" (ByVal Value As Int32) As Int32
    Declare Unicode Function TX53_Uart1_232 Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart1_232" () As Int32
    Declare Unicode Function TX53_Uart1_485 Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart1_485" () As Int32
    Declare Unicode Function TX53_Uart1_Mode Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart1_Mode" (ByVal Mode As Int32) As Int32
    Declare Unicode Function TX53_Uart2_232 Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart2_232" () As Int32
    Declare Unicode Function TX53_Uart2_485 Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart2_485" () As Int32
    Declare Unicode Function TX53_Uart2_Mode Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart2_Mode" (ByVal Mode As Int32) As Int32
    Declare Unicode Function TX53_Uart12_Enable Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart12_Enable" () As Int32
    Declare Unicode Function TX53_Uart12_Disable Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart12_Disable" () As Int32
    Declare Unicode Function TX53_Uart12_Mode Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Uart12_Mode" (ByVal Mode As Int32) As Int32
    Declare Unicode Function TX53_FPGA_Load Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "FPGA_Load" () As Int32
    ''' <summary>
    ''' Because the module is Declare Unicode, File is marshalled as a zero-terminated UTF-16
    ''' string. Length is passed as a separate value and is not derived from File here.
    ''' </summary>
    Declare Unicode Function TX53_FPGA_Load_File Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "FPGA_Load_File" (ByVal Length As Int32, ByVal File As String) As Int32
    Declare Unicode Function TX53_FPGA_Status Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "FPGA_Status" () As Int32
    ''' <summary>
    ''' Data is ByRef, so one Int32 variable can carry a value to the library and receive one back
    ''' in the same call. ReadWrite and Address pass by value.
    ''' </summary>
    Declare Unicode Function TX53_FPGA_Control Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "FPGA_Control" (ByVal ReadWrite As Int32, ByVal Address As Int32, ByRef Data As Int32) As Int32
    Declare Unicode Function TX53_FPGA_CS Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "FPGA_CS" (ByVal HighLow As Int32) As Int32
    ''' <summary>
    ''' This has the same pointer-and-length shape as RFID_Read, and LPT_Print below repeats it.
    ''' </summary>
    Declare Unicode Function TX53_USB_Printer_Print Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "USB_Printer_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32
    Declare Unicode Function TX53_LPT_Print Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "LPT_Print" (ByVal Length As Int32, ByVal Buffer() As Byte) As Int32
    Declare Unicode Function TX53_LPT_Status Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "LPT_Status" () As Int32
    Declare Unicode Function TX53_LPT_Reset Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "LPT_Reset" () As Int32
    ''' <summary>
    ''' DeviceAddress and MemoryAddress are single bytes. Here Data comes back through a ByRef Byte,
    ''' while I2C_Write below takes it by value.
    ''' </summary>
    Declare Unicode Function TX53_I2C_Read Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "I2C_Read" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByRef Data As Byte) As Int32
    Declare Unicode Function TX53_I2C_Write Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "I2C_Write" (ByVal DeviceAddress As Byte, ByVal MemoryAddress As Byte, ByVal Data As Byte) As Int32
    ''' <summary>
    ''' Type is an Int16, unlike the Int32 arguments elsewhere in this module.
    ''' </summary>
    Declare Unicode Function TX53_Detector_Type Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Detector_Type" (ByVal Type As Int16) As Int32
    Declare Unicode Function TX53_Detector_Version Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Detector_Version" () As Int32
    ''' <summary>
    ''' Ident and Read1 to Read3 are Int16 arrays passed as pointers to their elements, with
    ''' IdentSize and Size passed beside them. FilePath is a Byte array rather than a String, so the
    ''' Unicode setting does not convert it, and the caller supplies its bytes and any terminator.
    ''' Mode uses the enumeration declared in Declare_RFM340_DLL.
    ''' </summary>
    Declare Unicode Function TX53_Detector_Read Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Detector_Read" (ByVal Mode As Declare_RFM340_DLL.ModeType, ByVal IdentSize As Int16, ByVal Ident() As Int16, ByVal Size As Int16, ByVal Read1() As Int16, ByVal Read2() As Int16, ByVal Read3() As Int16, ByVal Length As Int16, ByVal FilePath() As Byte) As Int32
    Declare Unicode Function TX53_Detector_DtoA_Write Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Detector_DtoA_Write" (ByVal Address As Int32, ByVal Data As Int32) As Int32
    ''' <summary>
    ''' Data is ByRef, so the value arrives in the caller's variable, apart from the Int32 return.
    ''' </summary>
    Declare Unicode Function TX53_Detector_DtoA_Read Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Detector_DtoA_Read" (ByVal Address As Int32, ByRef Data As Int32) As Int32
    ''' <summary>
    ''' st is ByRef, so the library works on the caller's own SYSTEMTIME through its address. The
    ''' Boolean return is marshalled by default as a 4-byte Win32 BOOL, and RTC_Write below does the
    ''' same.
    ''' </summary>
    Declare Unicode Function TX53_RTC_Read Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RTC_Read" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean
    Declare Unicode Function TX53_RTC_Write Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "RTC_Write" (ByRef st As Declare_RFM340_DLL.SYSTEMTIME) As Boolean

End Module
