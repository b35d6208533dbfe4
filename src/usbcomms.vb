' Routes USB reads and writes to one of three native WinCE USB libraries that export the same
' entry points. Each call chooses the library from the value ReturnSOMType gives: TX53, TXUL, or
' the TX25 library for any other value. Callers use the USBComms functions, which all work on the
' shared module-level deviceData, so USBCommsOpen must succeed before reads or writes reach the
' device. Incoming bytes pass through a small look-ahead buffer. USBCommsDataAvailable may pull
' one byte into it, and USBCommsReadByte and USBCommsReadData drain it before or instead of
' reading the port. Text goes out and comes back as ASCII.
Imports System.Runtime.InteropServices
Imports System.Text

Module usbcomms

    ''' <summary>
    ''' Passed by reference to every native call, which fills in the handle and the open flag. Under
    ''' default marshalling the Boolean travels as a 4-byte Win32 BOOL, so field order and types
    ''' must match the native side.
    ''' </summary>
    Public Structure STRUCTDEVICEDATA
        Dim USBHandle As Integer
        Dim HandlesOpen As Boolean
    End Structure

    ''' <summary>
    ''' Field order and sizes set the layout native code sees, so reordering or resizing fields here
    ''' changes what the library reads.
    ''' </summary>
    Public Structure STRUCTUSBDEVICEINFO
        Dim VendorID As Int16
        Dim ProductID As Int16
        Dim DeviceSpeed As Byte
        Dim PipeInId As Byte
        Dim PipeOutId As Byte
        Dim ReadPacketSize As Int16
        Dim WritePacketSize As Int16
    End Structure

    ''' <summary>
    ''' USBCommsOpen writes 1 into both values before passing them to SetTimeOuts.
    ''' </summary>
    Public Structure STRUCTURECOMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim WriteIntervalTimeout As Integer
    End Structure

    ''' <summary>
    ''' The empty body is never run. DllImport binds the call to the named export, ExactSpelling
    ''' stops any A or W suffix lookup, and SetLastError keeps the native error code for
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_OpenPort", ExactSpelling:=True, SetLastError:=True, _
      CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_OpenPort(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_Init", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_Init(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function
    ''' <summary>
    ''' Callers pass the first element of a buffer ByRef so native code gets its address. The buffer
    ''' must hold at least BufferLength bytes, and NumOfBytesRead reports how many were filled.
    ''' </summary>
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_ReadData", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_ReadData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesRead As UInt32) As Boolean

    End Function
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_WriteData", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_WriteData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesWrote As UInt32) As Boolean

    End Function
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_GetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
  CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_GetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function

    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_SetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX25_SetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function
    <DllImport("TX25WinCEUSBDLL.dll", EntryPoint:="WUSB_ClosePort", ExactSpelling:=True, SetLastError:=True, _
   CharSet:=CharSet.Ansi)> _
    Public Sub WUSB_TX25_ClosePort(ByRef DeviceData As STRUCTDEVICEDATA)


    End Sub

    ''' <summary>
    ''' Same entry points as the TX25 set, bound to the TX53 library.
    ''' </summary>
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_OpenPort", ExactSpelling:=True, SetLastError:=True, _
   CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_OpenPort(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_Init", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_Init(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_ReadData", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_ReadData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesRead As UInt32) As Boolean

    End Function
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_WriteData", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_WriteData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesWrote As UInt32) As Boolean

    End Function
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_GetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
  CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_GetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function

    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_SetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TX53_SetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function
    <DllImport("TX53WinCEUSBDLL.dll", EntryPoint:="WUSB_ClosePort", ExactSpelling:=True, SetLastError:=True, _
   CharSet:=CharSet.Ansi)> _
    Public Sub WUSB_TX53_ClosePort(ByRef DeviceData As STRUCTDEVICEDATA)

    End Sub


    ''' <summary>
    ''' Same entry points again, bound to the TXUL library.
    ''' </summary>
    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_OpenPort", ExactSpelling:=True, SetLastError:=True, _
        CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_OpenPort(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function

    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_Init", ExactSpelling:=True, SetLastError:=True, _
CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_Init(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

    End Function

    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_ReadData", ExactSpelling:=True, SetLastError:=True, _
CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_ReadData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesRead As UInt32) As Boolean

    End Function

    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_WriteData", ExactSpelling:=True, SetLastError:=True, _
CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_WriteData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesWrote As UInt32) As Boolean

    End Function
    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_GetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
  CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_GetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function

    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_SetTimeOuts", ExactSpelling:=True, SetLastError:=True, _
    CharSet:=CharSet.Ansi)> _
    Public Function WUSB_TXUL_SetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean

    End Function

    <DllImport("TXWINCEUSBDLL.dll", EntryPoint:="WUSB_ClosePort", ExactSpelling:=True, SetLastError:=True, _
   CharSet:=CharSet.Ansi)> _
    Public Sub WUSB_TXUL_ClosePort(ByRef DeviceData As STRUCTDEVICEDATA)


    End Sub

    ''' <summary>
    ''' Nothing on a structure zeroes every field, so HandlesOpen starts False. The program never
    ''' sets HandlesOpen; it changes only through native calls that receive deviceData by reference.
    ''' </summary>
    Public deviceData As STRUCTDEVICEDATA = Nothing

    Public deviceInfo As STRUCTUSBDEVICEINFO = Nothing

    ''' <summary>
    ''' Look-ahead buffer of 513 bytes (upper bound 512). Readbuffercount says how many leading
    ''' bytes are valid, and USBCommsDataAvailable adds to it one byte at a time.
    ''' </summary>
    Dim readbuffer(512) As Byte
    Dim readbuffercount As Integer

    ''' <summary>
    ''' ReturnSOMType is asked on every call, and asked again when the first test fails, so the
    ''' library used can differ between calls if its answer changes. Any value other than TX53 or
    ''' TXUL falls through to the TX25 library. The other WUSB wrappers below branch the same way.
    ''' </summary>
    Public Function WUSB_OpenPort(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean

        If (ReturnSOMType() = SOMTypes.TX53) Then
           return WUSB_TX53_OpenPort(DeviceData)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
           return WUSB_TXUL_OpenPort(DeviceData)
        Else
            return WUSB_TX25_OpenPort(DeviceData)
        End If

    End Function

    Public Function WUSB_Init(ByRef DeviceData As STRUCTDEVICEDATA) As Boolean
        If (ReturnSOMType() = SOMTypes.TX53) Then
            return WUSB_TX53_Init(DeviceData)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            return WUSB_TXUL_Init(DeviceData)
        Else
            return WUSB_TX25_Init(DeviceData)
        End If
    End Function

    ''' <summary>
    ''' The result and NumOfBytesRead come straight from the chosen library, and nothing is checked
    ''' here.
    ''' </summary>
    Public Function WUSB_ReadData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef ReadBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesRead As UInt32) As Boolean
        If (ReturnSOMType() = SOMTypes.TX53) Then
            return WUSB_TX53_ReadData(DeviceData,ReadBuffer,BufferLength,NumOfBytesRead)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            return WUSB_TXUL_ReadData(DeviceData, ReadBuffer, BufferLength, NumOfBytesRead)
        Else
            return WUSB_TX25_ReadData(DeviceData,ReadBuffer,BufferLength,NumOfBytesRead)
        End If
    End Function

    Public Function WUSB_WriteData(ByRef DeviceData As STRUCTDEVICEDATA, ByRef WriteBuffer As Byte, ByVal BufferLength As UInt32, ByRef NumOfBytesWrote As UInt32) As Boolean
        If (ReturnSOMType() = SOMTypes.TX53) Then
            return WUSB_TX53_WriteData(DeviceData,WriteBuffer,BufferLength,NumOfBytesWrote)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            return WUSB_TXUL_WriteData(DeviceData, WriteBuffer, BufferLength, NumOfBytesWrote)
        Else
            return WUSB_TX25_WriteData(DeviceData,WriteBuffer,BufferLength,NumOfBytesWrote)
        End If
    End Function

    Public Function WUSB_GetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
        If (ReturnSOMType() = SOMTypes.TX53) Then
            return WUSB_TX53_GetTimeOuts(DeviceData,commTime)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            return WUSB_TXUL_GetTimeOuts(DeviceData, commTime)
        Else
            return WUSB_TX25_GetTimeOuts(DeviceData, commTime)
        End If
    End Function

    Public Function WUSB_SetTimeOuts(ByRef deviceData As STRUCTDEVICEDATA, ByRef commTime As STRUCTURECOMMTIMEOUTS) As Boolean
        If (ReturnSOMType() = SOMTypes.TX53) Then
            return WUSB_TX53_SetTimeOuts(DeviceData,commTime)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            return WUSB_TXUL_SetTimeOuts(DeviceData, commTime)
        Else
            return WUSB_TX25_SetTimeOuts(DeviceData, commTime)
        End If
    End Function

    Public Sub WUSB_ClosePort(ByRef DeviceData As STRUCTDEVICEDATA)

        If (ReturnSOMType() = SOMTypes.TX53) Then
            WUSB_TX53_ClosePort(DeviceData)
        ElseIf (ReturnSOMType() = SOMTypes.TXUL) Then
            WUSB_TXUL_ClosePort(DeviceData)
        Else
            WUSB_TX25_ClosePort(DeviceData)
        End If


    End Sub

    ''' <summary>
    ''' Opening twice is harmless: once the native side has marked the handles open, the call
    ''' returns True at once.
    ''' </summary>
    Public Function USBCommsOpen() As Boolean

        Dim Timeout As STRUCTURECOMMTIMEOUTS

        Dim rvs As Boolean = True

        Dim CommsOK As Boolean = False

        If (deviceData.HandlesOpen = True) Then
            Return True
        End If

        rvs = WUSB_OpenPort(deviceData)

        If (Not rvs) Then
            Return False
        End If

        ' Only the open step can make this function return False. The init result and the timeout
        ' call do not change the return value.
        rvs = WUSB_Init(deviceData)

        Timeout.ReadIntervalTimeout = 1
        Timeout.WriteIntervalTimeout = 1

        WUSB_SetTimeOuts(deviceData, Timeout)

        Return True
    End Function

    ''' <summary>
    ''' Returns True whatever the native close did.
    ''' </summary>
    Public Function USBCommsClose() As Boolean

        WUSB_ClosePort(deviceData)

        Return True

    End Function

    ''' <summary>
    ''' Reports whether at least one byte is waiting, without consuming it. When the buffer is empty
    ''' it asks the port for a single byte and, if one arrives, stores it at index 0 so the next
    ''' read sees it first.
    ''' </summary>
    Public Function USBCommsDataAvailable() As Boolean

        Dim len As Byte
        Dim rvs As Boolean = False
        Dim curbyte As Byte

        If (deviceData.HandlesOpen = False) Then
            Return False
        End If

        ' A buffer already holding bytes answers True without touching the port, so each
        ' empty-buffer check fetches at most one byte.
        If (readbuffercount = 0) Then
            WUSB_ReadData(deviceData, curbyte, 1, len)

            If (len <> 0) Then
                readbuffer(readbuffercount) = curbyte
                readbuffercount = readbuffercount + 1
                rvs = True
            End If

        Else
            rvs = True
        End If

        Return rvs

    End Function

    ''' <summary>
    ''' Returns the oldest buffered byte, or waits for one. If 10 seconds pass with nothing, it
    ''' returns 0, the function's default value.
    ''' </summary>
    Public Function USBCommsReadByte() As Byte

        Dim tmpstr As String = ""

        Dim stopwatch As New Stopwatch

        If (readbuffercount > 0) Then

            USBCommsReadByte = readbuffer(0)

            ' Shifts the whole 513-byte array left by one, not just the valid part, so index 0
            ' holds the next byte. The last slot keeps its old value.
            For i = 0 To readbuffer.Count - 2

                readbuffer(i) = readbuffer(i + 1)

            Next

            readbuffercount = readbuffercount - 1

        Else

            stopwatch.Reset()
            stopwatch.Start()

            ' Busy-polls the port, and each pass may issue a one-byte native read.
            Do While Not USBCommsDataAvailable And (stopwatch.Elapsed.Seconds < 10)
            Loop

            If (stopwatch.Elapsed.Seconds < 10) Then
                ' By now the buffer holds a byte, so this recursive call takes the first branch
                ' and returns it.
                USBCommsReadByte = USBCommsReadByte()

            End If

        End If

        Return USBCommsReadByte

    End Function

    ''' <summary>
    ''' Returns everything available as ASCII text, or an empty string when USBCommsDataAvailable
    ''' finds nothing. Example: one byte in the buffer plus 5 bytes from the port gives dispcount 6
    ''' and a 6-character string.
    ''' </summary>
    Public Function USBCommsReadData() As String

        Dim tmpbuf(2048) As Byte
        Dim dispcount As Integer
        Dim i As Integer


        Dim numread As Integer

        Dim curbyte(512) As Byte

        Dim tmpstr As String

        tmpstr = ""

        If (USBCommsDataAvailable) Then

            For i = 0 To readbuffercount - 1
                tmpbuf(i) = readbuffer(i)
            Next
            dispcount = readbuffercount
            ' Clearing the count empties the look-ahead buffer, since its bytes now sit at the
            ' front of tmpbuf.
            readbuffercount = 0


            ' One native read of up to 512 bytes is appended after the buffered ones, and tmpbuf's
            ' 2049 bytes leave room for both.
            WUSB_ReadData(deviceData, curbyte(0), 512, numread)

            For i = 0 To numread - 1
                tmpbuf(dispcount + i) = curbyte(i)
            Next


            dispcount = dispcount + numread

            If (dispcount <> 0) Then
                tmpstr = Encoding.ASCII.GetString(tmpbuf, 0, dispcount)
            End If

        End If

        Return tmpstr

    End Function

    ''' <summary>
    ''' Sends the string as ASCII in one native write. Success means the byte count written equals
    ''' the string length, which for ASCII text is one byte per character. For "AB", 2 bytes are
    ''' sent and BytesWrote must come back as 2.
    ''' </summary>
    Public Function USBCommsWrite(ByVal outstring As String) As Boolean

        Dim byteToWrite() As Byte = System.Text.Encoding.ASCII.GetBytes(outstring)

        Dim BytesWrote As UInt32

        Dim stopwatch As New Stopwatch

        stopwatch.Start()

        ' An empty string has no element 0 to pass, so nothing is written.
        If byteToWrite.Length = 0 Then Return True
        ' The first array element is passed ByRef so the native write gets the array's address and
        ' reads Length bytes from it.
        WUSB_WriteData(deviceData, byteToWrite(0), byteToWrite.Length, BytesWrote)

        stopwatch.Stop()

        Return (BytesWrote = outstring.Length)

    End Function

    ''' <summary>
    ''' Adds CR LF to the string, so "OK" goes out as 4 bytes and success requires all 4 to be
    ''' written.
    ''' </summary>
    Public Function USBCommsWriteLine(ByVal outstring As String) As Boolean
        Return (USBCommsWrite(outstring & vbCrLf))
    End Function


End Module
