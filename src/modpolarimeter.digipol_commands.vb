' Drives a polarimeter over an FTDI serial handle by sending short bracketed text commands and
' parsing the replies. classThreadPolDiagnostics runs a self-test: it stops any running full read,
' purges the buffers, sends the test command, gathers the reply byte by byte into a text buffer,
' then checks each labelled line against a fixed range and builds a failure bit mask. classDigiPol
' wraps single commands such as version, vital signs, stepper moves, queries, homing, rest, fans,
' lamp, motor phase and a startup reading. These wrappers mostly return True only when the FTDI
' status is OK and no read timed out. All of this code shares module-level state such as digipol,
' digipolfullread and ftdi_pol_handle.
Imports System.Threading
Imports System.Math
Imports ADP600.D2XX_mod

Partial Public Module modpolarimeter

#Region "Polarimeter Structures"

    ' Threaded Polariser Diagnostics Task - User
    Partial Public Class classThreadPolDiagnostics

        ''' <summary>
        ''' The receive loop ends on finished, cancelled or timedout. After that, the verdict
        ''' replaces finished with passed or failed.
        ''' </summary>
        Enum STATUSES As Byte
            idle = 0
            started
            waitingdata
            receivingdata
            finished
            cancelled
            timedout
            passed
            failed
        End Enum
        Public status As STATUSES

        ''' <summary>
        ''' Blocks the calling thread until the device replies or stays silent for 30 seconds
        ''' between bytes. It leaves status, the failure mask in result and the text in reply for
        ''' the caller to read.
        ''' </summary>
        Public Sub ThreadTaskDiagnotics()

            Dim tmp As String
            Dim bytesheld As Long
            Dim byteswaiting As Integer
            Dim txwaiting As Integer
            Dim bytereceived As Integer
            Dim bytesread As Integer
            Dim ftStatus As FT_STATUS
            Dim comminbyte() As Byte = New Byte(1) {}
            Dim comminbufold As String = ""
            Dim validpackages() As Byte = {Asc("["), Asc("]")}
            Dim myStopWatch As New Stopwatch
            Dim linestart As Boolean = False

            ' Cancel any existing polreadfull
            If digipolfullread.busy Then
                ' Both readers use the same device handle, so the diagnostics wait in 100 ms steps
                ' until the full read clears busy. If busy never clears, this wait does not end.
                digipolfullread.cancel = True
                Do While digipolfullread.busy
                    Thread.Sleep(100)
                Loop
            End If

            tmp = "[C]"
            If fulltest Then
                ' fulltest selects the longer test command. Replies to both commands are parsed
                ' the same way.
                tmp = "[C1]"
            End If

            ' convert string to byte bytes for transmission
            Dim data2send() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(tmp)

            ' result is used as a bit mask, with one bit per diagnostic line index. It and reply
            ' are reset so nothing carries over from an earlier run.
            status = STATUSES.idle

            result = 0
            reply = ""

            bytesread = 0

            ' Add a small wait time before reading data
            Thread.Sleep(250)

            ' Purge everything in current in and out buffers
            ftStatus = FT_Purge(ftdi_pol_handle, FT_PURGE_.FT_PURGE_RX + FT_PURGE_.FT_PURGE_TX)

            ' Add a small wait time before sending data
            Thread.Sleep(250)

            ' Send bytes of data to the target
            ftStatus = FT_WriteStream(ftdi_pol_handle, data2send, data2send.Length, bytesheld)

            status = STATUSES.waitingdata

            ' Continue to wait or handle incoming bytes until finished, cancelled or timed out
            Do

                ftStatus = FT_GetStatus(ftdi_pol_handle, byteswaiting, txwaiting, bytereceived)
                ' When nothing is waiting, the code polls every 10 ms for up to 30 s. The
                ' stopwatch restarts before each byte, so 30 s limits the gap between bytes, not
                ' the whole reply.
                If byteswaiting = 0 Then

                    ' Restart the stopwatch and take first time reading
                    myStopWatch.Reset()
                    myStopWatch.Start()

                    ' poll for a byte while timing the time to receive
                    Do
                        Thread.Sleep(10)
                        ftStatus = FT_GetStatus(ftdi_pol_handle, byteswaiting, txwaiting, bytereceived)

                    Loop Until byteswaiting > 0 Or myStopWatch.Elapsed.TotalSeconds > 30

                End If


                ' Still nothing after the wait, so the run counts as timed out. The shared counter
                ' records it and the outer loop exits.
                If byteswaiting = 0 Then

                    ' Waited more than 30 seconds, report timed out
                    status = STATUSES.timedout
                    measuredtimedout += 1

                Else

                    ' Read a single byte
                    ftStatus = digipol.commreadbyte(comminbyte, 1, bytesread)

                    ' Drops the oldest character so the buffer holds about 1 KB of the most recent
                    ' text.
                    If comminbufold.Length = 1024 Then
                        comminbufold = comminbufold.Substring(1)
                    End If
                    ' LF only arms linestart, and a CR right after an LF writes one vbNewLine. A
                    ' lone CR is dropped. For example, bytes A, LF, CR, B produce "A" & vbNewLine
                    ' & "B".
                    If comminbyte(0) <> LF And comminbyte(0) <> CR Then
                        comminbufold = comminbufold & Chr(comminbyte(0))
                        linestart = False
                    ElseIf comminbyte(0) = LF Then
                        linestart = True
                    ElseIf comminbyte(0) = CR And linestart Then
                        comminbufold = comminbufold & vbNewLine
                        linestart = False
                    End If


                    ' Start trying to parse records (specific parsing for this reading)
                    If comminbyte(0) = validpackages(0) Then

                        'Record start of message
                        status = STATUSES.receivingdata
                        ' The opening bracket was just appended above, so clearing here makes the
                        ' buffer start with the first character after it.
                        comminbufold = ""

                    ElseIf comminbyte(0) = validpackages(1) Then

                        'Record end of message
                        tmp = ""
                        ' The closing bracket is still in the buffer. The instrument and software
                        ' lines go only to reply, which already mirrors the buffer text.
                        tmp &= vbNewLine & "Instr. (Serial / Model).. " & globals.instrument.serialno & " / " & globals.instrument.model
                        tmp &= vbNewLine & "Software (Ctrl / Appl)... " & globals.instrument.softwareinfo.polboard.outputcodeverrev & " / " & globals.instrument.softwareinfo.application.outputcodeverrev
                        reply &= tmp

                        status = STATUSES.finished
                    ElseIf status = STATUSES.receivingdata Then
                        ' reply follows the buffer while data arrives, so a caller polling reply
                        ' sees the partial text.
                        reply = comminbufold
                    End If

                End If ' byteswaiting
            Loop Until status = STATUSES.finished Or status = STATUSES.cancelled Or status = STATUSES.timedout

            If status = STATUSES.finished Then

                ' The split is on line feed, the last character of the vbNewLine written above.
                ' Each line is then trimmed before the fixed-width label comparison.
                Dim diagsplit() As String = comminbufold.Split(New Char() {Chr(10)})
                For v As Int32 = 0 To diagsplit.Length - 1
                    diagsplit(v) = Trim(diagsplit(v))
                Next

                ' Each label is 25 characters, and its array index is the bit number used in
                ' result. A line's value starts one character after the label.
                Dim diagnames() As String = New String() {"CPU 1.2V reference.......", _
                                                          "CPU 0V analog ground.....", _
                                                          "CPU 3.3V analog supply...", _
                                                          "CPU 1.65V battery........", _
                                                            "PCB 3.3V reference.......", _
                                                            "PCB 3.3V logic supply....", _
                                                            "PCB ref ground (Volts)...", _
                                                            "PCB 5V analogue supply...", _
                                                            "PCB 12.0V supply.........", _
                                                            "Lamp supply (Volts)......", _
                                                            "Lamp positive sense line.", _
                                                           "Lamp negative sense line.", _
                                                           "Lamp voltage.............", _
                                                           "Lamp on current (Amps)...", _
                                                           "Lamp off current (Amps)..", _
                                                           "PMT HT voltage...........", _
                                                               "PMT TIA range............", _
                                                                "PMT gain setting.........", _
                                                               "PMT current (uA).........", _
                                                            "HOME sensor position.....", _
                                                            "..position change of 50..", _
                                                            "Polariser step counter...", _
                                                            "Polariser angle ('A).....", _
                                                            "Filter limit switch......", _
                                                                "Temp probe 1 (Raw).......", _
                                                                "Temp probe 1 ('C)........", _
                                                                "Temp probe 2 (Raw).......", _
                                                                "Temp probe 2 ('C)........", _
                                                            "Fans - power cycle......."}

                ' A reply with fewer than 15 lines fails outright, with no per-line checks and
                ' reply left as received.
                If diagsplit.Length >= 15 Then

                    For q As Int32 = 0 To diagsplit.Length - 1
                        ' Lines past the last label are not checked.
                        If q >= diagnames.Length Then
                            Exit For
                        End If
                        ' A line is checked only if it has the expected label at the same index. A
                        ' shifted or short line sets no bit, so it can never fail.
                        If diagsplit(q).Length > 25 AndAlso diagsplit(q).Substring(0, 25) = diagnames(q) Then
                            Dim diagval As String = diagsplit(q).Substring(26)
                            ' The last line still carries the closing bracket from the buffer.
                            ' Stripping it lets CSng parse the value.
                            If diagval.Substring(diagval.Length - 1, 1) = "]" Then
                                diagval = trimendofstring(diagval, 1)
                            End If
                            ' Check constraints here
                            If q = 0 AndAlso (CSng(diagval) < 1.1 Or CSng(diagval) > 1.3) Then
                                result += 2 ^ q
                            ElseIf q = 1 AndAlso (CSng(diagval) < -0.1 Or CSng(diagval) > 0.1) Then
                                result += 2 ^ q
                            ElseIf q = 2 AndAlso (CSng(diagval) < 3.2 Or CSng(diagval) > 3.4) Then
                                result += 2 ^ q
                            ElseIf q = 3 AndAlso (CSng(diagval) < 1.5 Or CSng(diagval) > 1.8) Then
                                result += 2 ^ q
                            ElseIf q = 4 AndAlso (CSng(diagval) < 3.2 Or CSng(diagval) > 3.4) Then
                                result += 2 ^ q
                            ElseIf q = 5 AndAlso (CSng(diagval) < 3.2 Or CSng(diagval) > 3.4) Then
                                result += 2 ^ q
                            ElseIf q = 6 AndAlso (CSng(diagval) < 0.03 Or CSng(diagval) > 0.09) Then
                                result += 2 ^ q
                            ElseIf q = 7 AndAlso (CSng(diagval) < 4.75 Or CSng(diagval) > 5.25) Then
                                result += 2 ^ q
                            ElseIf q = 8 AndAlso (CSng(diagval) < 10.0 Or CSng(diagval) > 13.0) Then
                                result += 2 ^ q
                            ElseIf q = 9 AndAlso (CSng(diagval) < 5.8 Or CSng(diagval) > 6.4) Then
                                result += 2 ^ q
                            ElseIf q = 13 AndAlso (CSng(diagval) < 1.5 Or CSng(diagval) > 1.9) Then
                                result += 2 ^ q
                            ElseIf q = 14 AndAlso (CSng(diagval) < 0.0 Or CSng(diagval) > 0.1) Then
                                result += 2 ^ q
                            ElseIf q = 15 AndAlso (CSng(diagval) < 100 Or CSng(diagval) > 1300) Then
                                result += 2 ^ q
                            ElseIf q = 16 AndAlso (CSng(diagval) < 0 Or CSng(diagval) > 7) Then
                                result += 2 ^ q
                            ElseIf q = 17 AndAlso (CSng(diagval) < 0 Or CSng(diagval) > 255) Then
                                result += 2 ^ q
                            ElseIf q = 19 AndAlso (CSng(diagval) < 0 Or CSng(diagval) > 4095) Then
                                result += 2 ^ q
                            ElseIf q = 20 AndAlso (CSng(diagval) < 30 Or CSng(diagval) > 100) Then
                                result += 2 ^ q
                            ElseIf q = 21 AndAlso (CSng(diagval) < -18000 Or CSng(diagval) > 18000) Then
                                result += 2 ^ q
                            ElseIf q = 22 AndAlso ((CSng(diagval) * (digipol.ctrlteeth / digipol.gearteeth)) < -90 Or (CSng(diagval) * (digipol.ctrlteeth / digipol.gearteeth)) > 90) Then
                                result += 2 ^ q
                            ElseIf q = 23 AndAlso diagval.Contains("Detected") = False Then
                                result += 2 ^ q
                            End If
                        End If
                        ' Tests only this line's bit, so every failing line gets its own marker.
                        If (result And CLng(Pow(2, q))) <> 0 Then
                            diagsplit(q) &= "  *** FAILED ***"
                        End If
                    Next
                    ' On pass, reply keeps the received text plus the instrument details. On
                    ' failure, reply becomes the annotated lines and those details are dropped.
                    If result = 0 Then
                        status = STATUSES.passed
                    Else
                        status = STATUSES.failed
                        reply = String.Join(vbNewLine, diagsplit)
                    End If
                Else
                    status = STATUSES.failed
                End If

            Else
                ' Timed-out and cancelled runs are reported as failed.
                status = STATUSES.failed
            End If

        End Sub

    End Class

#End Region

#Region "Digi Polarimeter (middle level: class used to talk to digipol)"

    Partial Public Class classDigiPol

#Region "Class declarations"


        ' Class variables
        Public filters As New classDigiFilters
        Public lastfilename As String = ""
        Public lasttimedate As String = ""
        ''' <summary>
        ''' Defaults to 589.
        ''' </summary>
        Public lastwavelen As Int32 = 589
        Public readtype As String = ""
        Public errors As String = ""
        ''' <summary>
        ''' The phase and pulse values are sent by SetMotorPhasePulse.
        ''' </summary>
        Public motorphasepol As Int32 = 3000
        Public motorpulsefilter As Int32 = 3000
        Public Const READINGALGORITHM_STANDARD As Int32 = 0
        Public Const READINGALGORITHM_POLYFIT As Int32 = 1
        Public readingalgorithm As Integer = READINGALGORITHM_STANDARD
        ''' <summary>
        ''' These values are sent, in field order, as the parameters of DummyStartupReading.
        ''' </summary>
        Public measset_stepavg As Int32 = 1
        Public measset_spare4 As Int32 = 0
        Public measset_spare5 As Int32 = 0
        Public measset_acwblock As Int32 = 50
        Public measset_cwblock As Int32 = 30
        Public measset_backlash As Int32 = 100
        ''' <summary>
        ''' The ratio ctrlteeth/gearteeth scales the polariser angle check in the diagnostics.
        ''' </summary>
        Public gearteeth As Int32 = 100
        Public ctrlteeth As Int32 = 200
        ''' <summary>
        ''' Set by LampOffOn to the unmasked value it was called with.
        ''' </summary>
        Public lampstatus As Byte = 0
        ''' <summary>
        ''' Both timestamps are reset to Now when LampOffOn confirms the lamp came on.
        ''' </summary>
        Public lastlampon As DateTime = Now
        Public lamponwatchdog As DateTime = Now
        Public lograwserial As Byte = 0
        Public tubdepthcheck As Integer = 3300

#End Region

        Public Sub New()
            status = statuses.notready
        End Sub

        ' Proper polariser commands


        ' Get
        Function GetVersion(ByRef version As String) As Boolean

            Dim ftStatus As FT_STATUS
            Dim timedout As Boolean = False

            ' The reply keeps its first character and the last three characters cut off. For
            ' example, a 10-character reply leaves its middle 6. A reply shorter than 4 characters
            ' is returned as received and still counts as success.
            version = ""
            ' issue the command polariser setting
            ftStatus = commcommand("[V]", CR, version, timedout, 1000)

            ' process the reply
            If ftStatus = FT_STATUS.FT_OK And Not (timedout) Then

                If version.Length < 4 Then
                    ftStatus = FT_STATUS.FT_OK
                Else
                    version = version.Substring(1)
                    version = version.Substring(0, version.Length - 3)
                End If

            End If
            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))

        End Function

        ' Check vital signs
        Function CheckVitalSigns() As Boolean

            Dim ftStatus As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ' failing is Static, so it keeps the previous reply across calls. A repeated error is
            ' written to the system log only once, until a different reply arrives.
            Static failing As String = ""

            ' issue the command polariser setting
            ftStatus = commwrite("[v0]")
            ' Reads the bracketed reply between '[' and ']' within 2 s.
            ftStatus = commread(reply, Asc("["), Asc("]"), timedout, 2000)

            ' process the reply
            If ftStatus = FT_STATUS.FT_OK And Not (timedout) Then

                'we expect a small string response indicating error
                If reply.Contains("Error") Then
                    ' The error text is matched phrase by phrase against the known messages. Any
                    ' other text containing "Error" maps to error_unrecognised.
                    If reply.Contains("Error - The lamp is off") Then
                        status = statuses.error_lampfail

                    ElseIf reply.Contains("Error - The reading has been stopped") Then
                        status = statuses.error_readingstopped

                    ElseIf reply.Contains("Error - Polariser wheel at end of range") Then
                        status = statuses.error_polariserendofrange

                    ElseIf reply.Contains("Error - Polariser position sensor at end-of-range") Then
                        status = statuses.error_polariserpositionendofrange

                    Else
                        status = statuses.error_unrecognised
                    End If
                    errors = reply
                    If failing <> reply Then
                        syslog.add(classsyslog.types.diagnostics, users.loggedinuser.name, reply.Trim("[]".ToCharArray))
                    End If
                Else
                    ' A reply without "Error" clears the error state. The function returns True
                    ' even when the device reports an error, so callers must check status.
                    status = statuses.idle
                    errors = ""

                End If
                failing = reply

            End If

            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))

        End Function

        Function StepperMove(ByVal motor As Byte, ByVal movement As Int32) As Boolean


            Dim ftStatus As FT_STATUS
            Dim reply As String = ""
            Dim timedout As Boolean = False
            ' issue the command polariser setting
            ftStatus = commcommand("[R" & motor.ToString & " " & movement.ToString & "]", 62, reply, timedout, 40000)
            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))


        End Function

        Function Query(ByRef output As String) As Boolean


            Dim ftStatus As FT_STATUS
            Dim reply As String = ""
            Dim timedout As Boolean = False

            ' issue the command polariser setting
            ftStatus = commcommand("[Q]", CR, reply, timedout, 1000)

            ' process the reply
            If ftStatus = FT_STATUS.FT_OK And Not (timedout) Then

                ' An empty reply is treated as an IO error even though the read itself succeeded.
                If reply = "" Then
                    ftStatus = FT_STATUS.FT_IO_ERROR
                End If

                If ftStatus = FT_STATUS.FT_OK Then
                    ' Drops the first two and last three characters, so the reply must be longer
                    ' than 5. output is assigned only on success.
                    If reply.Length > 5 Then
                        reply = reply.Substring(2)
                        reply = reply.Substring(0, reply.Length - 3)
                    Else
                        ftStatus = FT_STATUS.FT_IO_ERROR
                    End If
                End If

                If ftStatus = FT_STATUS.FT_OK Then
                    If reply.Substring(0, 1) = " " Then
                        reply = reply.Substring(1)
                    End If
                    output = reply
                End If

            End If
            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))

        End Function

        ''' <summary>
        ''' Expects at least five integers separated by single spaces, such as "120 3 2 45 800". Too
        ''' few items, or a double space that yields an empty item, throws inside the Try and gives
        ''' False. Values assigned before the throw stay changed.
        ''' </summary>
        Function Query(ByRef steps As Integer, ByRef pmtset As Integer, ByRef resistor As Integer, ByRef pot0 As Integer, ByRef signal As Integer) As Boolean

            Dim s As String = ""
            Dim result As Boolean = Query(s)
            If result Then
                Dim items() As String = s.Split(New Char() {" "c})
                Try
                    steps = CInt(items(0))
                    pmtset = CInt(items(1))
                    resistor = CInt(items(2))
                    pot0 = CInt(items(3))
                    signal = CInt(items(4))
                Catch ex As Exception
                    result = False
                End Try
            End If
            Return result

        End Function

        Function HomeMechanical(ByRef reply As String, Optional ByRef progress As String = "") As Boolean
            Dim str As String = ""
            Dim finished As Boolean = False
            Dim ftStatus As FT_STATUS
            Dim byteswaiting As Integer = 0
            Dim validpackages() As Byte = {Asc("]"), Asc(">")}
            Dim timedout As Boolean = False

            ' With no open handle, homing is skipped and reported as success.
            If ftdi_pol_handle = 0 Then
                Return True
            End If

            progress = ""
            reply = ""

            ftStatus = commwrite("[H]")
            If ftStatus = FT_STATUS.FT_OK Then

                ' Continue to handle incoming replies until an error or the end of homing is reported, or a read times out
                Do

                    ' Each read collects text up to ']' or '>' and may wait 4 minutes. "Error"
                    ' ends homing and fails the call through reply, and "<h1" ends it normally.
                    ' All text read is added to progress.
                    If commread(str, validpackages, timedout, 240000) = FT_STATUS.FT_OK Then

                        If str.Contains("Error") Then
                            finished = True
                            reply = str
                        ElseIf str.Contains("<h1") Then
                            finished = True
                        End If

                        progress &= str

                    Else
                        finished = True

                    End If

                Loop Until finished Or timedout
            End If
            If str.Contains("<h1") Then
                ' Asc takes the first character of vbNewLine, so this reads on up to a CR after
                ' the homing-complete marker.
                ftStatus = commread(str, Asc(vbNewLine), timedout, 240000)
            End If
            ' Success needs a clean write, no timeout and no error text captured in reply.
            Return ftStatus = FT_STATUS.FT_OK And Not (timedout) And reply = ""

        End Function

        Function Rest(ByRef reply As String) As Boolean
            Dim str As String = ""
            Dim finished As Boolean = False
            Dim ftStatus As FT_STATUS
            Dim byteswaiting As Integer = 0
            Dim validpackages() As Byte = {Asc("]"), Asc(">")}
            Dim timedout As Boolean = False

            ' With no open handle, the rest command is skipped and reported as success.
            If ftdi_pol_handle = 0 Then
                Return True
            End If


            reply = ""

            ftStatus = commwrite("[r]")
            If ftStatus = FT_STATUS.FT_OK Then

                Do


                    ' The loop always ends after the first read. A reply containing "Change" is
                    ' stored in reply, which makes the function return False.
                    If commread(str, validpackages, timedout, 240000) = FT_STATUS.FT_OK Then

                        If str.Contains("Change") Then
                            finished = True
                            reply = str

                        Else
                            ' Do not try to decipher progress
                            finished = True

                        End If


                    Else
                        finished = True

                    End If

                Loop Until finished

            End If
            Return ftStatus = FT_STATUS.FT_OK And Not (timedout) And reply = ""

        End Function



        Function FansOffOn(ByVal _on As Byte) As Boolean
            Dim ftStatus As FT_STATUS
            Dim reply As String = ""
            Dim timedout As Boolean = False
            ' The byte goes into the command text unchanged, so 0 sends "[F0]" and 1 sends "[F1]".
            ftStatus = commcommand("[F" & _on.ToString & "]", CR, reply, timedout, 1000)
            Return ftStatus = FT_STATUS.FT_OK And Not (timedout)
        End Function


        Function LampOffOn(ByVal _on As Byte) As Boolean
            Dim ftStatus As FT_STATUS
            ' Only the low bit is sent. For example, 3 sends "[L1]", while lampstatus and oldvalue
            ' keep 3.
            Dim onn As Byte = _on And 1
            Dim reply As String = ""
            Dim timedout As Boolean = False
            ' The Static value remembers the last request, so the lamp check runs only when the
            ' request changes to ON.
            Static oldvalue As Byte = 0

            ftStatus = commcommand("[L" & onn.ToString & "]", CR, reply, timedout, 1000)
            lampstatus = _on
            If oldvalue <> _on Then
                If _on = LAMPSTATUSES.ON Then
                    ' CheckVitalSigns updates digipol.status from the device. A lamp-off error
                    ' turns this call into a failure, and the lamp timers are left unchanged.
                    CheckVitalSigns()
                    If digipol.status = statuses.error_lampfail Then
                        ftStatus = FT_STATUS.FT_OTHER_ERROR
                    Else
                        ' Lamp has turned on correctly reset all timers
                        digipol.lastlampon = Now
                        digipol.lamponwatchdog = Now

                    End If
                End If
            End If
            oldvalue = _on
            Return ftStatus = FT_STATUS.FT_OK And Not (timedout)
        End Function


        Function SetMotorPhasePulse() As Boolean


            Dim ftStatus As FT_STATUS
            Dim reply As String = ""
            Dim versionsplit() As String = polversion.Split(".")
            Dim timedout As Boolean = False

            ' polversion is split on '.'. A version whose first part is "37-660" and third part is
            ' "00" skips the command and reports success.
            If versionsplit.Length >= 3 AndAlso (versionsplit(0) = "37-660" And versionsplit(2) = "00") Then
                Return True
            End If


            ' With the defaults this sends "[u 3000 3000]". Any reply without "[OK]" counts as an
            ' IO error.
            ftStatus = commcommand("[u " & motorphasepol.ToString & " " & motorpulsefilter.ToString & "]", CR, reply, timedout, 5000)
            If ftStatus = FT_STATUS.FT_OK AndAlso Not reply.Contains("[OK]") Then
                ftStatus = FT_STATUS.FT_IO_ERROR
            End If

            Return ftStatus = FT_STATUS.FT_OK And Not (timedout)
        End Function


        Function DummyStartupReading() As Boolean

            Dim reply As String = ""
            Dim finished As Boolean = False
            Dim ftStatus As FT_STATUS
            Dim bytesheld As Integer = 0
            Dim comminbuf As String = ""
            Dim timedout As Boolean = False
            ' set latest parameters in command
            comminbuf &= digipol.measset_stepavg.ToString & " "
            comminbuf &= digipol.measset_spare4.ToString & " "
            comminbuf &= digipol.measset_spare5.ToString & " "
            comminbuf &= digipol.measset_acwblock.ToString & " "
            comminbuf &= digipol.measset_cwblock.ToString & " "
            comminbuf &= digipol.measset_backlash.ToString

            ftStatus = commwrite("<M1 300 " & comminbuf & vbLf & ">")
            Do
                ' Reads line by line up to CR, allowing 4 minutes per line. Lines of 2 characters
                ' or fewer are ignored.
                ftStatus = commread(reply, CR, timedout, 240000)
                bytesheld += 1
                If reply.Length > 2 Then
                    If reply.Contains("<m") Then
                        ' Each "<m" line advances the startup progress counter. A "<t" line ends
                        ' the reading.
                        digipolstartup.status += 1
                    End If
                    If reply.Contains("<t") Then
                        finished = True
                    End If
                End If
            Loop Until finished Or timedout Or ftStatus <> FT_STATUS.FT_OK

            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))

        End Function

        Function GetPolPotValue(ByRef value As Integer) As Boolean

            Dim ftStatus As FT_STATUS
            Dim reply As String = ""
            Dim timedout As Boolean = False

            ' issue the command polariser setting
            ftStatus = commcommand("[p]", CR, reply, timedout, 1000)

            ' process the reply
            If ftStatus = FT_STATUS.FT_OK And Not (timedout) Then

                If reply = "" Then
                    ftStatus = FT_STATUS.FT_IO_ERROR
                End If

                If ftStatus = FT_STATUS.FT_OK Then
                    If reply.Length > 4 Then
                        ' The reply must be longer than 4 characters. Its first character and last
                        ' three are removed, then a leading space if one is present.
                        reply = reply.Substring(1)
                        reply = reply.Substring(0, reply.Length - 3)
                    Else
                        ftStatus = FT_STATUS.FT_IO_ERROR
                    End If
                End If

                If ftStatus = FT_STATUS.FT_OK Then
                    If reply.Substring(0, 1) = " " Then
                        reply = reply.Substring(1)
                    End If
                    Try
                        ' A value that is not an integer becomes an IO error, and value keeps its
                        ' previous contents.
                        value = CInt(reply)
                    Catch ex As System.Exception
                        ftStatus = FT_STATUS.FT_IO_ERROR
                    End Try
                End If

            End If
            Return (ftStatus = FT_STATUS.FT_OK And Not (timedout))

        End Function


    End Class

#End Region


End Module
