Imports Xunit
Imports ADP600.D2XX_mod

Public Class FtdiTests

    Private Const SimulatorFolder As String = "\SDMemory\ADP600\Simulator"
    Private Shared ReadOnly AllDescriptions() As String = {"US232R", "FT232R", "USB-RS232 Cable", "61-A56,RFID Reader"}

    ''' <summary>
    ''' Opens the adaptor at index the way the program's port set-up does.
    ''' </summary>
    Private Shared Function OpenPort(index As Integer, baud As Integer) As Long
        Dim handle As Long
        Assert.Equal(FT_STATUS.FT_OK, FT_Open(index, handle))
        Assert.NotEqual(0L, handle)
        FT_SetBaudRate(handle, baud)
        FT_SetDataCharacteristics(handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
        FT_SetFlowControl(handle, FT_FLOW.FT_FLOW_NONE, 0, 0)
        FT_Purge(handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
        FT_SetTimeouts(handle, 3000, 3000)
        Return handle
    End Function

    ''' <summary>
    ''' Sends a command as commwrite does (one byte more than the text).
    ''' </summary>
    Private Shared Sub Send(handle As Long, command As String)
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(command)
        Dim written As Integer
        Assert.Equal(FT_STATUS.FT_OK, FT_WriteStream(handle, bytes, bytes.Length + 1, written))
        Assert.Equal(bytes.Length + 1, written)
    End Sub

    ''' <summary>
    ''' Reads byte by byte, as the program does, until terminator or 3 s of silence.
    ''' </summary>
    Private Shared Function ReadUntil(handle As Long, terminator As String) As String
        Dim text As String = ""
        Dim rx, tx, ev, got As Integer
        Dim one(0) As Byte
        Dim silence As Stopwatch = Stopwatch.StartNew
        Do Until text.EndsWith(terminator) Or silence.ElapsedMilliseconds > 3000
            FT_GetStatus(handle, rx, tx, ev)
            If rx > 0 Then
                Assert.Equal(FT_STATUS.FT_OK, FT_Read(handle, one, 1, got))
                text &= Chr(one(0))
                silence.Restart()
            Else
                Threading.Thread.Sleep(10)
            End If
        Loop
        Return text
    End Function

    Private Shared Function SerialOf(index As Integer) As String
        Dim ser(64) As Byte
        Assert.Equal(FT_STATUS.FT_OK, FT_ListDevices(index, ser, FT_LIST.FT_LIST_BY_INDEX Or FT_OPEN_TYPE.FT_OPEN_BY_SERIAL_NUMBER))
        Return System.Text.Encoding.ASCII.GetString(ser, 0, Array.IndexOf(ser, CType(0, Byte)))
    End Function

    <Fact>
    Public Sub PortSetUpFindsTheControllerAndTheReaderByDescriptionAndSerial()
        Dim ftdi As New classFTD2XX
        Assert.Equal(2, ftdi.noofdevices(""))
        Assert.Equal(New Integer() {0, 1}, ftdi.finddevices(AllDescriptions))
        Assert.Equal(New Integer() {0}, ftdi.finddevices(New String() {"US232R", "FT232R", "USB-RS232 Cable"}))
        Assert.Equal(New Integer() {1}, ftdi.finddevices(New String() {"61-A56,RFID Reader"}))

        ' The program stores a serial without its last character; that still counts its adaptor.
        Dim polserial As String = SerialOf(0)
        Dim rfidserial As String = SerialOf(1)
        Assert.NotEqual(polserial, rfidserial)
        Assert.Equal(1, ftdi.noofdevices(polserial.Substring(0, polserial.Length - 1)))
        Assert.Equal(1, ftdi.noofdevices(rfidserial.Substring(0, rfidserial.Length - 1)))
        Assert.Equal(0, ftdi.noofdevices("-"))
    End Sub

    <Fact>
    Public Sub ControllerAnswersItsVersionAt57600Only()
        Dim handle As Long = OpenPort(0, 9600)
        Try
            ' At the driver's default 9600 baud the controller does not understand the command.
            Dim rx, tx, ev As Integer
            Send(handle, "[V]")
            Threading.Thread.Sleep(200)
            FT_GetStatus(handle, rx, tx, ev)
            Assert.Equal(0, rx)

            FT_SetBaudRate(handle, 57600)
            Send(handle, "[V]")
            Dim reply As String = ReadUntil(handle, vbCr)
            Assert.Matches("^\[37-660\.\d\d\.\d\d\.\d\]\n\r$", reply)
        Finally
            Assert.Equal(FT_STATUS.FT_OK, FT_Close(handle))
        End Try
    End Sub

    <Fact>
    Public Sub MeasurementScansHaveTheirNullAtTheSampleRotation()
        IO.Directory.CreateDirectory(SimulatorFolder)
        IO.File.WriteAllText(SimulatorFolder & "\sample.txt", "12.345" & vbLf)
        Dim handle As Long = OpenPort(0, 57600)
        Try
            Send(handle, "[M2 100 1 0 0 50 30 100]")
            Dim stream As String = ReadUntil(handle, ">" & vbLf & vbCr & "<t")
            stream &= ReadUntil(handle, vbLf & vbCr)
            Dim frames As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(stream, "<(\w)([^>]*)>\n\r")
            Assert.Equal(2 * (100 + 1) + 1, frames.Count)
            Assert.Equal("t", frames(frames.Count - 1).Groups(1).Value)

            ' First scan: 100 points, then its end-of-scan frame.
            Dim x(99), y(99) As Double
            For k As Integer = 0 To 99
                Assert.Equal("n", frames(k).Groups(1).Value)
                Dim f() As String = frames(k).Groups(2).Value.Trim.Split(" "c)
                x(k) = CInt(f(0))
                y(k) = CInt(f(1))
            Next
            Assert.Equal("m", frames(100).Groups(1).Value)

            ' The trough is symmetric about 12.345 degrees at 0.01 degrees per step: the midpoint
            ' of the two positions where the intensity crosses a level in the middle of the range.
            Dim level As Double = (y(0) + y(99)) / 4
            Dim lowest As Integer = Array.IndexOf(y, y.Min)
            Assert.InRange(lowest, 33, 66)
            Dim left As Double = Crossing(x, y, level, lowest, -1)
            Dim right As Double = Crossing(x, y, level, lowest, 1)
            Assert.InRange((left + right) / 2 * 0.01, 12.335, 12.355)
        Finally
            FT_Close(handle)
        End Try
    End Sub

    ''' <summary>
    ''' The position, interpolated, where y first rises through level going from index start in
    ''' direction step.
    ''' </summary>
    Private Shared Function Crossing(x() As Double, y() As Double, level As Double, start As Integer, stepdir As Integer) As Double
        Dim i As Integer = start
        Do While y(i + stepdir) < level
            i += stepdir
        Loop
        Return x(i) + (level - y(i)) / (y(i + stepdir) - y(i)) * (x(i + stepdir) - x(i))
    End Function

    <Fact>
    Public Sub ReaderPresentsTheTagWrittenToItsFileOnce()
        Dim ftdi As New classFTD2XX
        Dim tagid As String = ""
        IO.Directory.CreateDirectory(SimulatorFolder)
        IO.File.Delete(SimulatorFolder & "\rfid.txt")
        Dim handle As Long = OpenPort(ftdi.finddevices(New String() {"61-A56,RFID Reader"})(0), 9600)
        Try
            Assert.False(ftdi.ReadRFID(handle, tagid))
            IO.File.WriteAllText(SimulatorFolder & "\rfid.txt", "04A1B2C3D5" & vbLf)
            Assert.True(ftdi.ReadRFID(handle, tagid))
            Assert.Equal("04A1B2C3D5", tagid)
            ' The tag stays on the reader: it is not read again.
            Assert.False(ftdi.ReadRFID(handle, tagid))
            Assert.False(ftdi.ReadRFID(0, tagid))
        Finally
            FT_Close(handle)
        End Try
    End Sub

End Class
