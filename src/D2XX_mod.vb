''' <summary>
''' The FTDI D2XX driver (FTD2XX.DLL), through which the program reaches its two USB-serial
''' adaptors: the polarimeter controller board and the RFID reader. Handles are pointer-sized and
''' held in Long variables by the callers, which fits the 64-bit driver; DWORD arguments are
''' Integer.
''' </summary>
Public Module D2XX_mod

    Public Enum FT_STATUS As Integer
        FT_OK = 0
        FT_INVALID_HANDLE
        FT_DEVICE_NOT_FOUND
        FT_DEVICE_NOT_OPENED
        FT_IO_ERROR
        FT_INSUFFICIENT_RESOURCES
        FT_INVALID_PARAMETER
        FT_INVALID_BAUD_RATE
        FT_DEVICE_NOT_OPENED_FOR_ERASE
        FT_DEVICE_NOT_OPENED_FOR_WRITE
        FT_FAILED_TO_WRITE_DEVICE
        FT_EEPROM_READ_FAILED
        FT_EEPROM_WRITE_FAILED
        FT_EEPROM_ERASE_FAILED
        FT_EEPROM_NOT_PRESENT
        FT_EEPROM_NOT_PROGRAMMED
        FT_INVALID_ARGS
        FT_NOT_SUPPORTED
        FT_OTHER_ERROR
    End Enum

    ''' <summary>
    ''' FT_ListDevices flags. With FT_LIST_BY_INDEX, one of FT_OPEN_TYPE picks what is listed.
    ''' </summary>
    Public Enum FT_LIST As Integer
        FT_LIST_NUMBER_ONLY = &H80000000
        FT_LIST_BY_INDEX = &H40000000
    End Enum

    Public Enum FT_OPEN_TYPE As Integer
        FT_OPEN_BY_SERIAL_NUMBER = 1
        FT_OPEN_BY_DESCRIPTION = 2
    End Enum

    ' The driver takes these three as UCHAR and the flow control as USHORT, so the enums have
    ' those sizes.
    Public Enum FT_BITS As Byte
        FT_BITS_7 = 7
        FT_BITS_8 = 8
    End Enum

    Public Enum FT_STOP As Byte
        FT_STOP_BITS_1 = 0
        FT_STOP_BITS_2 = 2
    End Enum

    Public Enum FT_PARITY As Byte
        FT_PARITY_NONE = 0
        FT_PARITY_ODD = 1
        FT_PARITY_EVEN = 2
    End Enum

    Public Enum FT_FLOW As Short
        FT_FLOW_NONE = 0
        FT_FLOW_RTS_CTS = &H100
        FT_FLOW_DTR_DSR = &H200
        FT_FLOW_XON_XOFF = &H400
    End Enum

    Public Enum FT_PURGE_ As Integer
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum

    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2

    ''' <summary>
    ''' With FT_LIST_BY_INDEX the first argument is the device index itself, passed in the
    ''' driver's pointer-sized argument, and buffer receives the zero-terminated serial number or
    ''' description.
    ''' </summary>
    Public Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByVal index As Long, ByVal buffer() As Byte, ByVal flags As Integer) As FT_STATUS
    ''' <summary>
    ''' FT_ListDevices with FT_LIST_NUMBER_ONLY: the number of connected devices.
    ''' </summary>
    Private Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef count As Integer, ByVal unused As IntPtr, ByVal flags As Integer) As FT_STATUS
    Public Declare Function FT_Open Lib "FTD2XX.DLL" (ByVal index As Integer, ByRef handle As Long) As FT_STATUS
    Public Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal handle As Long) As FT_STATUS
    Public Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal baud As Integer) As FT_STATUS
    Public Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal bits As FT_BITS, ByVal stopbits As FT_STOP, ByVal parity As FT_PARITY) As FT_STATUS
    Public Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal flow As FT_FLOW, ByVal xon As Byte, ByVal xoff As Byte) As FT_STATUS
    Public Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal mask As Integer) As FT_STATUS
    Public Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal readtimeout As Integer, ByVal writetimeout As Integer) As FT_STATUS
    ''' <summary>
    ''' rxbytes is the number of received bytes waiting to be read.
    ''' </summary>
    Public Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal handle As Long, ByRef rxbytes As Integer, ByRef txbytes As Integer, ByRef eventstatus As Integer) As FT_STATUS
    ''' <summary>
    ''' Waits up to the read timeout for toread bytes; bytesread says how many came.
    ''' </summary>
    Public Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal buffer() As Byte, ByVal toread As Integer, ByRef bytesread As Integer) As FT_STATUS
    Public Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal handle As Long, ByVal buffer() As Byte, ByVal towrite As Integer, ByRef byteswritten As Integer) As FT_STATUS

    ''' <summary>
    ''' Writes towrite bytes of buffer, calling FT_Write again for any part a call did not take.
    ''' Positions past the end of buffer go out as zero bytes, so a caller asking for one byte more
    ''' than its text sends the text and a terminating zero. byteswritten is the total sent.
    ''' </summary>
    Public Function FT_WriteStream(ByVal handle As Long, ByRef buffer() As Byte, ByVal towrite As Integer, ByRef byteswritten As Integer) As FT_STATUS
        Dim stream(towrite - 1) As Byte
        Dim part() As Byte
        Dim written As Integer
        Dim status As FT_STATUS = FT_STATUS.FT_OK

        Array.Copy(buffer, stream, Math.Min(buffer.Length, towrite))
        byteswritten = 0
        Do While byteswritten < towrite
            part = New Byte(towrite - byteswritten - 1) {}
            Array.Copy(stream, byteswritten, part, 0, part.Length)
            written = 0
            status = FT_Write(handle, part, part.Length, written)
            byteswritten += written
            If status <> FT_STATUS.FT_OK Then Exit Do
            ' A write that takes nothing has timed out.
            If written = 0 Then
                status = FT_STATUS.FT_IO_ERROR
                Exit Do
            End If
        Loop
        Return status
    End Function

    ''' <summary>
    ''' Finds the FTDI adaptors by their USB description and serial number, and reads tag ids
    ''' from the RFID reader.
    ''' </summary>
    Public Class classFTD2XX
        ' Reader bytes received so far that do not yet end in a CR.
        Private rfidtext As String = ""

        ''' <summary>
        ''' The indexes (for FT_ListDevices and FT_Open) of the connected adaptors whose USB
        ''' description is one of descriptions, in index order.
        ''' </summary>
        Public Function finddevices(ByVal descriptions() As String) As Integer()
            Dim found As New List(Of Integer)
            For i As Integer = 0 To devicecount() - 1
                If Array.IndexOf(descriptions, deviceinfo(i, FT_OPEN_TYPE.FT_OPEN_BY_DESCRIPTION)) >= 0 Then found.Add(i)
            Next
            Return found.ToArray
        End Function

        ''' <summary>
        ''' The number of connected adaptors whose serial number starts with serialno, so "" counts
        ''' them all. The program stores serials without their last character (and at most 8 of
        ''' them), which still match their adaptor.
        ''' </summary>
        Public Function noofdevices(ByVal serialno As String) As Integer
            Dim count As Integer = 0
            If serialno Is Nothing Then serialno = ""
            For i As Integer = 0 To devicecount() - 1
                If deviceinfo(i, FT_OPEN_TYPE.FT_OPEN_BY_SERIAL_NUMBER).StartsWith(serialno, StringComparison.Ordinal) Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' The reader sends a tag id as text ending in a CR when a tag is put on it. Returns True
        ''' with the id in tagid once a whole id has arrived; partial text is kept for the next
        ''' call. False (tagid untouched) when no tag was read or the reader is not open.
        ''' </summary>
        Public Function ReadRFID(ByVal handle As Long, ByRef tagid As String) As Boolean
            Dim rxbytes, txbytes, events, got As Integer
            Dim buffer() As Byte
            Dim cr As Integer

            If handle = 0 Then Return False
            If FT_GetStatus(handle, rxbytes, txbytes, events) <> FT_STATUS.FT_OK Then Return False
            If rxbytes > 0 Then
                buffer = New Byte(rxbytes - 1) {}
                If FT_Read(handle, buffer, rxbytes, got) = FT_STATUS.FT_OK Then
                    rfidtext &= System.Text.Encoding.ASCII.GetString(buffer, 0, got)
                End If
            End If
            Do
                cr = rfidtext.IndexOf(vbCr)
                If cr < 0 Then Return False
                Dim id As String = rfidtext.Substring(0, cr).Trim
                rfidtext = rfidtext.Substring(cr + 1)
                If id <> "" Then
                    tagid = id
                    Return True
                End If
            Loop
        End Function

        Private Function devicecount() As Integer
            Dim count As Integer = 0
            If FT_GetNumberOfDevices(count, IntPtr.Zero, FT_LIST.FT_LIST_NUMBER_ONLY) <> FT_STATUS.FT_OK Then Return 0
            Return count
        End Function

        ''' <summary>
        ''' The serial number or the description of the adaptor at index; "" if it cannot be read.
        ''' </summary>
        Private Function deviceinfo(ByVal index As Integer, ByVal what As FT_OPEN_TYPE) As String
            Dim buffer(64) As Byte
            If FT_ListDevices(index, buffer, FT_LIST.FT_LIST_BY_INDEX Or what) <> FT_STATUS.FT_OK Then Return ""
            Dim length As Integer = Array.IndexOf(buffer, CByte(0))
            If length < 0 Then length = buffer.Length
            Return System.Text.Encoding.ASCII.GetString(buffer, 0, length)
        End Function
    End Class

End Module
