' Runs a polarimeter measurement on a background thread. It sends a bracketed measure command
' built from the scan settings to the sensor over the FTDI link, then reads the reply one byte at
' a time and splits it into framed messages. Data frames fill the shared datapoints array for the
' current scan. A scan-end frame turns that scan into a reading through calcdega, and a final
' frame copies the readings into the shared result and ends the run. calcdega finds the angle of
' the intensity minimum either by a quadratic fit (polycalc) or by pairing equal values on both
' sides of the dip. Callers set the parameters with setonly or start, then watch status and
' errors, which the thread updates until it reaches finished, cancelled or failed.
Partial Public Module modpolarimeter
    Public Class classThreadPolMeasure
        ''' <summary>
        ''' Written by the worker thread and polled by callers; a run ends in finished, cancelled or
        ''' failed.
        ''' </summary>
        Public status As STATUSES
        Public filterindex As Byte
        ''' <summary>
        ''' Number of scans asked for in the command; each scan ends with an m frame, and the point
        ''' buffer is reset between scans only while scani is below this.
        ''' </summary>
        Public scann As Integer = 1
        ''' <summary>
        ''' Index of the scan being filled; set to 0 when the command is sent and advanced by each m
        ''' frame.
        ''' </summary>
        Public scani As Integer = 0
        ''' <summary>
        ''' Points per scan sent in the command. The worker bounds and analyses the data with
        ''' digipolmeasure.steps, not this field, so the two match only when this instance is
        ''' digipolmeasure.
        ''' </summary>
        Public steps As Integer = 300
        Public stepavg As Integer = 1
        Public spare4 As Integer = 0
        Public spare5 As Integer = 0
        ''' <summary>
        ''' acwblock, cwblock and backlash are sent as-is, after the spare values in the command,
        ''' with no range check here.
        ''' </summary>
        Public acwblock As Integer = 50
        Public cwblock As Integer = 30
        Public backlash As Integer = 100
        ''' <summary>
        ''' Copied to each new result and passed to calcreading for every scan.
        ''' </summary>
        Public readtype As readtypes
        ''' <summary>
        ''' When True, the display is refreshed after each scan unless the run has already failed.
        ''' </summary>
        Public updatesource As Boolean
        ''' <summary>
        ''' Cleared at the start of each attempt; device error frames append to it, and other
        ''' failures replace it.
        ''' </summary>
        Public errors As String = ""
        Public phase As Double
        ''' <summary>
        ''' Set by a caller to stop the run; the worker clears it at the start of each attempt, and
        ''' once it is seen, one ESC byte is sent to the sensor.
        ''' </summary>
        Public cancel As Boolean

        Public Enum readtypes As Byte
            measurement
            zero
            span
        End Enum

        Public Enum STATUSES As Byte
            idle
            changefilter
            sendm
            waitingdata
            collecting
            calculating
            finished
            cancelled
            failed
        End Enum

        ''' <summary>
        ''' Runs the worker with the current field values; status is set to idle before the thread
        ''' starts, so a caller polling straight away does not see the end state of a previous run.
        ''' </summary>
        Sub start()
            Dim newthread As New System.Threading.Thread(AddressOf ThreadTaskMeasure)
            newthread.IsBackground = True
            status = STATUSES.idle
            newthread.Start()
        End Sub

        ''' <summary>
        ''' Stores every setting before the thread starts, so the worker reads the new values;
        ''' nothing checks that a previous run has ended.
        ''' </summary>
        Sub start(ByVal _scann As Integer, ByVal _steps As Integer, ByVal _stepavg As Integer, ByVal _spare4 As Integer, ByVal _spare5 As Integer, ByVal _acwblock As Integer, ByVal _cwblock As Integer, ByVal _backlash As Integer, ByVal _updatesource As Boolean, ByVal _readtype As readtypes)
            Dim newthread As New System.Threading.Thread(AddressOf ThreadTaskMeasure)
            newthread.IsBackground = True
            status = STATUSES.idle
            scann = _scann
            steps = _steps
            stepavg = _stepavg
            spare4 = _spare4
            spare5 = _spare5
            acwblock = _acwblock
            cwblock = _cwblock
            backlash = _backlash
            updatesource = _updatesource
            readtype = _readtype
            steps = _steps
            newthread.Start()
        End Sub

        ''' <summary>
        ''' Same assignments as the longer start overload but without starting a thread, so a later
        ''' parameterless start uses them.
        ''' </summary>
        Sub setonly(ByVal _scann As Integer, ByVal _steps As Integer, ByVal _stepavg As Integer, ByVal _spare4 As Integer, ByVal _spare5 As Integer, ByVal _acwblock As Integer, ByVal _cwblock As Integer, ByVal _backlash As Integer, ByVal _updatesource As Boolean, ByVal _readtype As readtypes)
            scann = _scann
            steps = _steps
            stepavg = _stepavg
            spare4 = _spare4
            spare5 = _spare5
            acwblock = _acwblock
            cwblock = _cwblock
            backlash = _backlash
            updatesource = _updatesource
            readtype = _readtype
            steps = _steps
        End Sub

        ''' <summary>
        ''' The outer loop runs once, or a second time when the sensor reports a polariser error.
        ''' cancelled and hasretried are declared outside it, so ESC is sent at most once and the
        ''' retry is taken at most once per run.
        ''' </summary>
        Sub ThreadTaskMeasure()
            Dim i, count As Integer
            Dim txbytes As Integer
            Dim reply As Int32
            Dim replychar As Char
            Dim readback As Int32
            Dim ftstatus As D2XX_mod.FT_STATUS
            Dim byteswritten As Long
            Dim measureparams() As Byte
            ' Two bytes: one byte is read per frame character, and two are read after a t frame.
            Dim buffer(1) As Byte
            ' Text of the frame being received; capped at 100 characters so a frame that never
            ' ends cannot grow it without limit.
            Dim gotstring As String = ""
            Dim waittimer As New Stopwatch
            Dim lasterror As String = ""
            Dim fields() As String = {}
            Dim eseperator() As String = {}
            Dim newreading As New classresult.classreading
            Dim cancelled As Boolean = False
            ' Set when a scan cannot be turned into an angle; the run then ends as failed even if
            ' the sensor answers with a stop.
            Dim readErrorOccured As Boolean = False
            Dim retry As Boolean
            Dim hasretried As Boolean

            ' Bytes that start a frame; receiving one discards whatever was collected before it.
            Dim errorstringseperator() As Byte = {60, 91}
            ' Bytes that end a frame and trigger parsing.
            Dim errorstringseperatorend() As Byte = {62, 93}

            ' Cleared so detection data from an earlier run is not kept; it is set again only at
            ' the end of a good run with raw recording on.
            result.detectionparamters = ""

            Do
                retry = False
                cancel = False
                ' A fresh result for each attempt, so readings from a first attempt that was
                ' retried are not carried into the retry.
                newrip = New classresult(methods.items(methods.selected), result.eqconsts, result.batch, result.user)
                newrip.readtype = readtype

                ' Example with the defaults: [M1 300 1 0 0 50 30 100]. The values are joined by
                ' single spaces in this fixed order.
                measureparams = System.Text.Encoding.ASCII.GetBytes("[M" + scann.ToString + " " + steps.ToString + " " + stepavg.ToString + " " + spare4.ToString + " " + spare5.ToString + " " + acwblock.ToString + " " + cwblock.ToString + " " + backlash.ToString + "]")

                status = STATUSES.idle
                errors = ""
                measurederrors = 0
                'check power / switch it on
                System.Threading.Thread.Sleep(250)
                ' Drops any bytes left in both directions, so the reply parsed below belongs to
                ' this command.
                ftstatus = FT_Purge(ftdi_pol_handle, FT_PURGE_RX Or FT_PURGE_TX)
                ' Exit Sub leaves before the failure block at the end, so this case is not written
                ' to the system log or the result.
                If digipol.GetVersion(lasterror) = False Then
                    msgpopup.showdialogicons("System Message", "Instrument was unable to establish communication with the sensor.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                    status = STATUSES.failed
                    errors = "Error - Sensor failed to respond."
                    Exit Sub
                End If


                'Query and make sure it has been in a reasonable state...not already on end-stop
                Dim detectionstatus As Integer
                Dim detectiontimer As Integer
                Dim laststep As Integer
                Dim detectiondepth As Integer
                Dim queryok As Boolean
                ' The query's return flag is not used. laststep is compared with ±85 degrees
                ' converted to steps; for example, at 0.05 degrees per step the limit is ±1700
                ' steps.
                queryok = digipol.Query(laststep, detectiontimer, detectionstatus, detectiondepth, count)
                If laststep < (-85 / digipol.degreesperstep) Or laststep > (85 / digipol.degreesperstep) Then
                    'Get a reset on the reply of polariser error
                    digipol.Rest("")
                End If
                System.Threading.Thread.Sleep(250)

                'send M SCANS STEPS/SCAN NOISE//SCAN SPARE SPARE CW/CCWBLOCK2 CW/CCW
                ftstatus = FT_WriteStream(ftdi_pol_handle, measureparams, measureparams.Length, byteswritten)
                ' Write position for the next data point in the current scan.
                datapointcount = 0
                scani = 0


                status = STATUSES.waitingdata

                ' Each pass handles at most one received byte; the loop ends on a final state or
                ' when a retry is requested.
                Do

                    'If the page is changed or the cancel button pressed then cancel the current measurement
                    If (digipolfullread.cancel Or cancel) And cancelled = False Then
                        ' Sends the single ESC byte. measureparams is reused as the one-byte
                        ' buffer because the command is rebuilt on each attempt.
                        measureparams = New Byte() {ESC}
                        FT_Write(ftdi_pol_handle, measureparams, 1, byteswritten)
                        ' Latched so the stop byte goes out only once; the loop keeps reading
                        ' until the sensor reports the stop.
                        cancelled = True
                    End If

                    'Read data back from the serial port and debugging
                    ftstatus = FT_GetStatus(ftdi_pol_handle, readback, txbytes, i)

                    ' Polls every 10 ms for up to 240 seconds. The wait restarts for every byte,
                    ' so the limit applies per byte, not per run.
                    If readback = 0 Then
                        waittimer.Reset()
                        waittimer.Start()
                        Do
                            System.Threading.Thread.Sleep(10)
                            ftstatus = FT_GetStatus(ftdi_pol_handle, readback, txbytes, i)
                        Loop Until readback > 0 Or waittimer.Elapsed.TotalSeconds > 240
                    End If

                    'Set the reply to failed if 4 minutes is up
                    If readback = 0 Then
                        ' A failed status ends the inner loop at its exit test.
                        status = STATUSES.failed
                        errors = "Error - Sensor failed to respond."
                        measuredtimedout += 1
                    Else

                        ftstatus = digipol.commreadbyte(buffer, 1, reply)

                        ' Keeps at most 100 characters by dropping the oldest one before
                        ' appending.
                        If gotstring.Length = 100 Then gotstring = gotstring.Substring(1)
                        gotstring = gotstring + Chr(buffer(0))

                        ' A start byte resets the text to just that byte, so noise received before
                        ' a frame is dropped.
                        If errorstringseperator.Contains(buffer(0)) Then gotstring = Chr(buffer(0))
                        If errorstringseperatorend.Contains(buffer(0)) Then
                            ' Removes one space after the start byte, so such a frame parses the
                            ' same as one without the space.
                            If gotstring.Substring(1, 1) = " " Then gotstring = gotstring.Substring(0, 1) + gotstring.Substring(2)


                            ' Strips the start and end bytes; a data frame then reads like n 12
                            ' 345.
                            gotstring = gotstring.Substring(1, gotstring.Length - 2)
                            ' Frames starting with e carry an error code whose digit is the third
                            ' character; for example, e 5 gives 5. Codes 3 and 4 are ignored, and
                            ' the others are appended to errors and counted without ending the
                            ' run.
                            If gotstring.Substring(0, 1) = "e" Then
                                Dim errornum As Integer = gotstring.Substring(2, 1)
                                If errornum <> 3 And errornum <> 4 Then
                                    errors = errors + gotstring
                                    measurederrors = measurederrors + 1
                                End If
                            Else

                                'cover awkward case " 1 6 34 35"
                                If gotstring.Length > 2 AndAlso gotstring.Substring(0, 1) = " " Then gotstring = gotstring.Substring(1)

                                ' The first character is the frame type, and the rest, less one
                                ' leading space, becomes the space-separated fields; for example,
                                ' n 12 345 gives type n with fields 12 and 345.
                                If gotstring.Length > 0 Then
                                    replychar = gotstring.Substring(0, 1)
                                    gotstring = gotstring.Substring(1)
                                    If gotstring.Length > 2 AndAlso gotstring.Substring(0, 1) = " " Then gotstring = gotstring.Substring(1)
                                    ' fields is only replaced when the remaining text contains
                                    ' a space; otherwise it keeps the fields of the previous
                                    ' frame.
                                    If gotstring.Contains(" ") Then
                                        fields = gotstring.Split(" "c)
                                    End If
                                Else
                                    ' An empty frame gets no type and matches none of the cases
                                    ' below.
                                    replychar = Nothing
                                End If

                                Select Case replychar

                                    ' n frame: one data point of the current scan, with fields(0)
                                    ' as the position and fields(1) as the reading.
                                    Case "n"

                                        ' Only moves status forward; a later state is never set
                                        ' back to collecting.
                                        If status < STATUSES.collecting Then status = STATUSES.collecting

                                        ' Points beyond digipolmeasure.steps are still counted but
                                        ' are not stored.
                                        If datapointcount < digipolmeasure.steps Then
                                            Try
                                                ' If a field is not a number, the frame is dropped.
                                                ' Continue Do goes to the next pass of the inner
                                                ' loop without advancing datapointcount, so the next
                                                ' good point takes this slot.
                                                datapoints(scani, 0, datapointcount) = CInt(fields(0))
                                            Catch ex As Exception
                                                Continue Do
                                            End Try

                                            Try
                                                datapoints(scani, 1, datapointcount) = CInt(fields(1))
                                            Catch ex As Exception
                                                Continue Do

                                            End Try
                                        End If

                                        datapointcount += 1

                                    ' m frame: end of a scan. Its two fields go to datam, then the
                                    ' scan's points are turned into an angle.
                                    Case "m"

                                        datam(scani, 0) = CInt(fields(0))
                                        datam(scani, 1) = CInt(fields(1))

                                        newreading = New classresult.classreading(newrip.eqconsts)
                                        newreading.workings.newdata()


                                        ' With recording on, raw data is written before the
                                        ' analysis.
                                        If config.service.recordrawdata Then recordrawdata(scani)


                                        ' calcdega writes the angle into
                                        ' newreading.workings.phase; digipolmeasure.steps is
                                        ' passed ByRef but is not changed by it.
                                        If calcdega(datapoints, scani, digipolmeasure.steps, newreading.workings.phase) Then

                                            ' Converts the phase into degrees and then into a
                                            ' reading for the selected method, records it in the
                                            ' statistics and adds it to the new result.
                                            newreading.workings.calcdegree(newrip.method)
                                            newreading.calcreading(newrip.method, readtype)
                                            statsreadings.recordreading(newreading.workings.phase)
                                            newrip.source.Add(newreading)

                                        Else

                                            ' A failed scan does not stop the loop directly.
                                            ' Setting digipolfullread.cancel makes the next pass
                                            ' send ESC, the sensor's stop reply ends the run, and
                                            ' that end is turned into failed afterwards.
                                            readErrorOccured = True
                                            errors = "Error - Failed to calculate reading."
                                            digipolfullread.cancel = True

                                            ' Writes raw data only when it was not already written
                                            ' above, so a failed scan is recorded exactly once
                                            ' either way.
                                            If config.service.recordrawdata = 0 Then
                                                recordrawdata(scani)
                                            End If

                                        End If

                                        If updatesource And status <> STATUSES.failed Then
                                            frmMeasDisp.UpdateSource()
                                        End If

                                        ' datapointcount is cleared only when another scan
                                        ' follows, so after the last scan it keeps the final
                                        ' count.
                                        scani += 1
                                        If scani < scann Then datapointcount = 0

                                    ' t frame: end of the run. After the fields are stored, two
                                    ' more bytes are read and not parsed.
                                    Case "t"

                                        datat(0) = CInt(fields(0))
                                        datat(1) = CInt(fields(1))

                                        ftstatus = digipol.commreadbyte(buffer, 2, reply)

                                        If readErrorOccured Then
                                            status = STATUSES.failed


                                        Else

                                            ' Copies the collected readings into the shared result
                                            ' and averages them; this is the only path that
                                            ' reaches finished.
                                            result.copycontents(newrip)

                                            result.calcaverage(True, True, True)
                                            If (config.service.recordrawdata) Then
                                                ' Fetches the detection parameters into
                                                ' result.detectionparamters before the measurement
                                                ' data is recorded.
                                                digipol.Query(result.detectionparamters)
                                                recordmeasuredata(newreading)
                                            End If


                                            ' calculating is replaced at once, so callers will
                                            ' rarely see it.
                                            status = STATUSES.calculating
                                            status = STATUSES.finished
                                            measuredok = measuredok + 1

                                        End If

                                    ' E frame: a text error from the sensor. Since E is taken as
                                    ' the type, gotstring starts with rror - .
                                    Case "E"
                                        ' The stop message is the sensor's answer to ESC, whether
                                        ' that ESC came from a caller or from a failed scan.
                                        If gotstring.Contains("rror - The reading has been stopped") Then
                                            status = STATUSES.cancelled

                                        ElseIf gotstring.Contains("rror - Polariser") And hasretried = False Then
                                            digipol.Rest("")
                                            hasretried = True
                                            retry = True
                                        ElseIf gotstring.Contains("rror - ") Then
                                            status = STATUSES.failed
                                            ' E is put back so errors holds the full message, for
                                            ' example Error - Sample too dark, which is matched
                                            ' later.
                                            errors = "E" + gotstring
                                        End If

                                End Select


                            End If
                        End If




                    End If

                Loop Until status = STATUSES.finished Or status = STATUSES.cancelled Or status = STATUSES.failed Or retry

                ' A calculation failure makes the code cancel the run itself, so a cancelled end
                ' with readErrorOccured set is reported as failed.
                If readErrorOccured = True And status = STATUSES.cancelled Then status = STATUSES.failed

                ' For a failed attempt: stamps the time, records raw data with an empty reading
                ' when recording is on, and copies errors to the sensor object, the result and the
                ' system log.
                If status = STATUSES.failed Then
                    digipol.lasttimedate = Now.ToString("dd/MM/yy HH:mm:ss")
                    If (config.service.recordrawdata) Then
                        recordmeasuredata(New classresult.classreading)
                    End If
                    digipol.errors = errors

                    ' Only an exact match sets the too-dark state; the same text with more
                    ' appended would not.
                    If errors = "Error - Sample too dark" Then
                        digipol.status = classDigiPol.statuses.error_sampletoodark
                    End If

                    result.errors = errors
                    result.saved = classresult.resultsavedstates.analysiserror
                    syslog.add(classsyslog.types.analysiserror, users.loggedinuser.name, errors)
                End If

            Loop While retry

        End Sub

        ''' <summary>
        ''' Returns True and writes dega when the scan's intensity dip yields an angle. Returns
        ''' False when the minimum is at the first point, the data lack a middle dip, the fit fails,
        ''' no matching pairs are found, or an angle falls outside ±90 degrees.
        ''' </summary>
        Function calcdega(ByRef testdata(,,) As Integer, ByVal scan As Integer, ByRef datapointn As Integer, ByRef dega As Single) As Boolean
            Dim datapointi As Integer
            Dim actualstart As Integer
            Dim actualstop As Integer
            Dim searchi As Integer
            Dim highestvalue As Integer
            Dim highvalue As Integer
            Dim distancefromhigh As Integer
            Dim beforehigh, afterhigh As Integer
            Dim lowhigh As Integer
            Dim lowindex, highindex As Integer
            Dim yvalues As Double
            Dim y0, y1 As Integer
            Dim rawphase, phase, angle As Double
            Dim resultsphase() As Double = {}
            Dim phasestddev As Double
            Dim highcount As Integer = 0
            Dim step1s As scandirections
            Dim step2s, direction As scandirections
            Dim addstep1, addstep2, step1, step2 As Integer
            Dim step1i, step2i As Integer
            Dim stddevpos, stddevneg, stddevsum, stddevn As Integer
            Dim firststep, laststep As Boolean


            'calculates the degrees from Measurements

            Dim z As Integer
            Dim loj As Integer

            Dim xi As Single
            ' Divisor that narrows each window: on each side of the minimum the window covers
            ' 1/1.25, that is 80 %, of that side, centred on it.
            xi = 1.25

            Dim lowestvaluef As Integer
            Dim lowestvaluei As Integer

            ' Index, not value, of the lowest reading.
            lowestvaluef = findlowestvalue(testdata, scan, datapointn)


            ' A minimum at index 0 is rejected; this also covers an empty scan, for which
            ' findlowestvalue returns 0.
            If lowestvaluef = 0 Then Return False

            If validatedata(testdata, scan, datapointn) = False Then Return False

            Dim estimater As New Stopwatch
            estimater.Start()

            ' The quadratic-fit branch returns here and skips the pairing method below.
            If digipol.readingalgorithm = classDigiPol.READINGALGORITHM_POLYFIT Then  ' 2nd order polynomial, additional test

                Const terms As Integer = 3
                Dim x As Integer
                ' Six slots, because polycalc always writes constants(0) to constants(5).
                Dim result(terms * 2 - 1) As Double
                ' xy uses indexes 1 to datapointn to match polycalc, which reads from 1 to the
                ' upper bound; column 0 stays unused.
                Dim xy(2, datapointn) As Double
                Dim ok As Boolean

                'Populate the xy array with real world values
                For x = 0 To datapointn - 1
                    xy(0, x + 1) = testdata(scan, 0, x)
                    xy(1, x + 1) = testdata(scan, 1, x)
                Next

                'Plot a polyfit line through the data
                ok = polycalc(xy, terms, result)

                ' result(0), result(1) and result(2) are the constant, linear and square terms;
                ' for example, 100, -20 and 2 give a turning point at 20/4 = 5 steps, where y =
                ' 100 - 100 + 50 = 50.
                If ok Then
                    'Differentiate to find turning point. The turning point of y=ax^2+bx+C = -b/2a
                    Dim turningpoint As Double = (-result(1) / (result(2) * 2))
                    'Calculate the y value of the turning point
                    Dim y As Single = result(0) + result(1) * turningpoint + result(2) * (turningpoint ^ 2)

                    'If the value at the turning point is not below the tube depth check, not valid, sample too dark.
                    If y < digipol.tubdepthcheck Then
                        dega = turningpoint * digipol.degreesperstep
                    Else
                        ok = False
                    End If
                End If

                Return ok

            End If


            ' Pairing method: for z = 0, points right of the minimum are matched with the opposite
            ' side; for z = 1, points left of it are. The two angles are then averaged.
            For z = 0 To 1

                Dim halfwidth As Integer
                Dim centre As Integer
                Dim highbound As Integer
                Dim lowbound As Integer

                ' Example with 300 points and the minimum at 140: z = 0 gives halfwidth 64 and
                ' centre 220, a window of 156 to 284; z = 1 gives halfwidth 56 and centre 70, a
                ' window of 14 to 126.
                If z = 1 Then
                    direction = scandirections.left
                    halfwidth = CInt(lowestvaluef / xi / 2)
                    centre = CInt(lowestvaluef / 2)
                Else        'z=0
                    direction = scandirections.right
                    halfwidth = CInt((datapointn - lowestvaluef) / xi / 2)
                    centre = lowestvaluef + ((datapointn - lowestvaluef) / 2)
                End If

                resultsphase = New Double() {}
                highcount = 0
                yvalues = 0
                step1s = direction * -1

                ' The walk starts at the window end opposite to direction and moves by direction
                ' until it leaves the window.
                datapointi = centre - (direction * halfwidth)
                highbound = centre + halfwidth
                lowbound = centre - halfwidth

                Do While datapointi >= lowbound And datapointi <= highbound

                    beforehigh = testdata(scan, 1, datapointi)
                    searchi = lowestvaluef + step1s
                    step1 = 0
                    ' lowhigh starts at 4095 and stays there when no segment brackets the value,
                    ' which marks the point as unmatched.
                    lowhigh = 4095
                    firststep = False

                    ' Searches the whole opposite side, from next to the minimum to the end of the
                    ' data; searchi > 0 keeps searchi - 1 valid. firststep is never set, so the
                    ' bracketing segment with the smallest change in value wins, not the nearest
                    ' one.
                    While searchi > 0 And searchi <= datapointn - 1 And firststep = False

                        If (beforehigh >= testdata(scan, 1, searchi) And beforehigh <= testdata(scan, 1, searchi - 1)) Or (beforehigh >= testdata(scan, 1, searchi - 1) And beforehigh <= testdata(scan, 1, searchi)) Then
                            distancefromhigh = Math.Abs(testdata(scan, 1, searchi) - testdata(scan, 1, searchi - 1))
                            If distancefromhigh < lowhigh Then
                                step2 = searchi
                                lowhigh = distancefromhigh
                            End If
                        End If

                        searchi = searchi + step1s


                    End While

                    If lowhigh <> 4095 Then

                        lowindex = testdata(scan, 0, step2 - 1)
                        highindex = testdata(scan, 0, step2)
                        y0 = testdata(scan, 1, step2 - 1)
                        y1 = testdata(scan, 1, step2)

                        ' Position where the opposite side reaches the same value, found by linear
                        ' interpolation inside the chosen segment.
                        Dim gotinterpolate As Single = interpolate(lowindex, highindex, y0, y1, beforehigh)

                        ' Midpoint of the point and its mirror; for example, position 200 and
                        ' mirror 80 give 200 - 60 = 140, the estimated centre of the dip.
                        rawphase = testdata(scan, 0, datapointi) - (testdata(scan, 0, datapointi) - gotinterpolate) / 2


                        yvalues += rawphase


                        highcount = highcount + 1
                        ' resultsphase is 1-based and slot 0 stays unused, which matches StdDev
                        ' starting at the lower bound plus one.
                        ReDim Preserve resultsphase(highcount)

                        resultsphase(highcount) = rawphase

                    End If

                    datapointi = datapointi + direction

                Loop

                estimater.Stop()

                If highcount > 0 Then

                    'filter the phases
                    Dim average As Double = yvalues / highcount

                    phasestddev = StdDev(resultsphase, average)

                    Dim stddevhbound As Double
                    Dim stddevlbound As Double
                    Dim stddevvalues As Double
                    Dim stddevvaluescount As Integer

                    ' Values beyond 2.5 standard deviations from the mean are dropped and the rest
                    ' are averaged; for example, mean 140 and deviation 2 keep values from 135 to
                    ' 145.
                    stddevhbound = average + (phasestddev * 2.5)
                    stddevlbound = average - (phasestddev * 2.5)
                    stddevvalues = 0
                    stddevvaluescount = 0

                    For datapointi = 1 To highcount
                        If resultsphase(datapointi) <= stddevhbound And resultsphase(datapointi) >= stddevlbound Then
                            stddevvalues = stddevvalues + resultsphase(datapointi)
                            stddevvaluescount = stddevvaluescount + 1
                        End If
                    Next


                    phase = stddevvalues / stddevvaluescount

                    ' The first side sets the angle and the second is averaged with it, so both
                    ' sides weigh equally.
                    If z = 0 Then
                        angle = phase * digipol.degreesperstep
                    Else
                        angle = (angle + (phase * digipol.degreesperstep)) / 2

                    End If

                    ' The ±90 check applies to the first side's angle and then to the final
                    ' average.
                    If angle < -90 Then Return False
                    If angle > 90 Then Return False


                Else
                    Return False

                End If


                ' dega holds the first side's angle after z = 0 and the average after z = 1.
                dega = angle


            Next

            Return True



        End Function

        ''' <summary>
        ''' Returns the index of the first smallest channel-1 value among the first count points;
        ''' ties keep the earlier index, and count 0 gives 0.
        ''' </summary>
        Function findlowestvalue(ByVal array As Integer(,,), ByVal scan As Integer, ByVal count As Integer) As Integer
            Dim i, lowindex, lowestvalue As Integer
            For i = 0 To count - 1
                If i = 0 Or array(scan, 1, i) < lowestvalue Then
                    lowindex = i
                    lowestvalue = array(scan, 1, i)
                End If
            Next
            Return lowindex
        End Function

        ''' <summary>
        ''' Linear interpolation for the x at which the line through (x0, y0) and (x1, y1) reaches
        ''' knowny; for example, 10, 12, 100, 200 and 150 give 11. A flat segment returns the
        ''' midpoint of x0 and x1.
        ''' </summary>
        Function interpolate(ByVal x0 As Integer, ByVal x1 As Integer, ByVal y0 As Integer, ByVal y1 As Integer, ByVal knowny As Integer) As Single

            Dim knownx As Double
            Dim ydiff, xdiff As Double

            xdiff = x1 - x0
            ydiff = y1 - y0

            If ydiff = 0 Then
                knownx = x0 + (xdiff / 2)
            Else
                knownx = ((knowny - y0) / ydiff) * xdiff
                knownx = knownx + x0
            End If

            Return knownx
        End Function

        ''' <summary>
        ''' Accepts a scan only when the middle section sums lower than both outer ones, meaning the
        ''' data dip in the middle. With 300 points, sectionlimit is 99, so the sums cover 0–99,
        ''' 99–198 and 198–297, each 100 points.
        ''' </summary>
        Function validatedata(ByRef testdata(,,) As Integer, ByVal scan As Integer, ByRef datapointn As Integer) As Boolean
            Dim i, sectionlimit As Integer
            Dim sectionstotaled(2) As Long

            sectionlimit = Math.Floor(datapointn / 3) - 1

            sectionstotaled(0) = 0
            sectionstotaled(1) = 0
            sectionstotaled(2) = 0

            For i = 0 To sectionlimit
                sectionstotaled(0) = sectionstotaled(0) + testdata(scan, 1, i)
                sectionstotaled(1) = sectionstotaled(1) + testdata(scan, 1, i + sectionlimit)
                sectionstotaled(2) = sectionstotaled(2) + testdata(scan, 1, i + (sectionlimit * 2))
            Next


            If sectionstotaled(0) > sectionstotaled(1) And sectionstotaled(1) < sectionstotaled(2) Then
                Return True
            Else
                Return False
            End If


        End Function

        ''' <summary>
        ''' Sample standard deviation about the given average, taken over indexes from the lower
        ''' bound plus one so slot 0 is skipped; the sums are kept as Single.
        ''' </summary>
        Private Function StdDev(ByVal Arr As Double(), ByVal average As Double) As Double
            Dim i As Integer
            Dim iCt As Long
            Dim LB As Long
            Dim UB As Long
            Dim vAvg As Single
            Dim vSum As Single
            Dim vData As Single

            LB = LBound(Arr) + 1
            UB = UBound(Arr)
            vAvg = average
            For i = LB To UB
                iCt = iCt + 1
                vData = vData + ((Arr(i) - vAvg) ^ 2)
            Next
            StdDev = Math.Sqrt((vData) / (iCt - 1))
        End Function

        ''' <summary>
        ''' Least-squares polynomial fit by normal equations. Sums of powers of x, and of y times
        ''' powers of x, are laid out in packed triangular rows, eliminated to a triangle and solved
        ''' by back substitution. x is read from row 0 and y from row 1, for indexes 1 to the upper
        ''' bound of the second dimension.
        ''' </summary>
        Private Function polycalc(ByRef data(,) As Double, ByVal terms As Integer, ByRef constants() As Double, Optional ByVal resultanalysisdata() As Double = Nothing) As Boolean

            'INPUT:   pntr data(,)       array of X and Y values
            '         int terms          number of terms in the equation
            'OUTPUT:  dbl constants()    constants equation based on data
            'RETURNED: true if valid, false if invalid cases

            'terms =  2         y = ax + b
            '         3         y = ax^2 + bx + c
            '         4         y = ax^3 + bx^2 + cx + d
            '         5,6,etc.  y = ax^4 + bx^3 + cx^2 + dx + e, etc.

            Dim i, OrderOfPoly, OrderOfEqn, MatrixI, MatrixJ As Integer
            Dim XTimesY(21) As Double
            Dim SumX(21), SumXY(21) As Double
            Dim A(21) As Double, B(21) As Double, C(21) As Double, D(21) As Double, E(21) As Double, F(21) As Double
            Dim auto_a, temp_a, temp_b, temp_c, temp_d, temp_e, temp_autoa As Double

            ' Number of points under the 1-based layout; there must be at least as many as terms
            ' and more than one.
            OrderOfPoly = UBound(data, 2)

            Try
                If OrderOfPoly >= terms And OrderOfPoly > 1 Then 'valid input
                    'set initial value to zero
                    For OrderOfEqn = 0 To 21
                        A(OrderOfEqn) = 0
                        B(OrderOfEqn) = 0
                        C(OrderOfEqn) = 0
                        D(OrderOfEqn) = 0
                        E(OrderOfEqn) = 0
                        F(OrderOfEqn) = 0
                        SumX(OrderOfEqn) = 0
                        SumXY(OrderOfEqn) = 0
                        XTimesY(OrderOfEqn) = 0
                    Next

                    'generate matricies
                    For i = 1 To OrderOfPoly
                        ' SumX(k+1) gets the sum of x^k for k up to 2(terms-1); SumXY(k+1) gets
                        ' the sum of y·x^k for k below terms.
                        For OrderOfEqn = 0 To ((terms - 1) * 2)
                            SumX(OrderOfEqn + 1) = SumX(OrderOfEqn + 1) + data(0, i) ^ OrderOfEqn
                        Next

                        For OrderOfEqn = 0 To terms - 1
                            SumXY(OrderOfEqn + 1) = SumXY(OrderOfEqn + 1) + data(1, i) * (data(0, i) ^ OrderOfEqn)
                        Next
                    Next

                    ' Triangular index of the first row: terms 3 gives 1 - 1.5 + 4.5 = 4, so the
                    ' three rows are stored at 6, 5 and 4.
                    auto_a = (1 - (terms / 2)) + ((terms ^ 2) / 2)

                    ' The row for equation i holds SumX(i) to SumX(i+5) in columns A to F, with A
                    ' as the coefficient of the constant term; sums past the highest power used
                    ' are zero.
                    For i = 1 To terms
                        XTimesY(terms + auto_a - i) = SumXY(i)
                        A(terms + auto_a - i) = SumX(i)
                        B(terms + auto_a - i) = SumX(i + 1)
                        C(terms + auto_a - i) = SumX(i + 2)
                        D(terms + auto_a - i) = SumX(i + 3)
                        E(terms + auto_a - i) = SumX(i + 4)
                        F(terms + auto_a - i) = SumX(i + 5)
                    Next

                    'Gauss Stuff

                    Do While auto_a > 1

                        ' Traced for terms 3: auto_a 3 builds row 3 from rows 5 and 6 to clear
                        ' column C, auto_a 2 builds row 2 from rows 4 and 6, and auto_a 1 builds
                        ' row 1 from rows 2 and 3 to clear column B. MatrixI and MatrixJ keep
                        ' their values between the listed triangular numbers.
                        auto_a = auto_a - 1
                        If auto_a = 15 Then MatrixI = 5 : MatrixJ = 21
                        If auto_a = 10 Then MatrixI = 4 : MatrixJ = 15
                        If auto_a = 6 Then MatrixI = 3 : MatrixJ = 10
                        If auto_a = 3 Then MatrixI = 2 : MatrixJ = 6
                        If auto_a = 1 Then MatrixI = 1 : MatrixJ = 3
                        If MatrixI = 5 Then temp_e = F(MatrixJ) / F(auto_a + MatrixI)
                        If MatrixI = 4 Then temp_e = E(MatrixJ) / E(auto_a + MatrixI)
                        If MatrixI = 3 Then temp_e = D(MatrixJ) / D(auto_a + MatrixI)
                        If MatrixI = 2 Then temp_e = C(MatrixJ) / C(auto_a + MatrixI)
                        If MatrixI = 1 Then temp_e = B(MatrixJ) / B(auto_a + MatrixI)
                        XTimesY(auto_a) = (XTimesY(auto_a + MatrixI) * temp_e) - XTimesY(MatrixJ)
                        A(auto_a) = (A(auto_a + MatrixI) * temp_e) - A(MatrixJ)
                        B(auto_a) = (B(auto_a + MatrixI) * temp_e) - B(MatrixJ)
                        C(auto_a) = (C(auto_a + MatrixI) * temp_e) - C(MatrixJ)
                        D(auto_a) = (D(auto_a + MatrixI) * temp_e) - D(MatrixJ)
                        E(auto_a) = (E(auto_a + MatrixI) * temp_e) - E(MatrixJ)

                    Loop


                    'calculation output

                    temp_a = 0
                    temp_b = 0
                    temp_c = 0
                    temp_autoa = 0


                    ' Back substitution: row 1 gives the constant term, row 3 the linear term, row
                    ' 6 the square term, and rows 10, 15 and 21 the higher terms when terms
                    ' allows.
                    temp_e = XTimesY(1) / A(1)
                    temp_d = (XTimesY(3) - temp_e * A(3)) / B(3)
                    If terms > 2 Then temp_c = (XTimesY(6) - temp_d * B(6) - temp_e * A(6)) / C(6)
                    If terms > 3 Then temp_b = (XTimesY(10) - temp_c * C(10) - temp_d * B(10) - temp_e * A(10)) / D(10)
                    If terms > 4 Then temp_a = (XTimesY(15) - temp_b * D(15) - temp_c * C(15) - temp_d * B(15) - temp_e * A(15)) / E(15)
                    If terms > 5 Then temp_autoa = (XTimesY(21) - temp_a * E(21) - temp_b * D(21) - temp_c * C(21) - temp_d * B(21) - temp_e * A(21)) / F(21)


                    ' Stored lowest power first; slots for unused terms get 0.
                    constants(0) = temp_e
                    constants(1) = temp_d
                    constants(2) = temp_c
                    constants(3) = temp_b
                    constants(4) = temp_a
                    constants(5) = temp_autoa

                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                ' Any exception, for example a constants array shorter than six, gives False.
                Return False

            End Try
        End Function

    End Class


#Region "Diagnostics"
    Partial Public Class classThreadPolDiagnostics
        Public result As Long = 0
        Public reply As String = ""
        Public fulltest As Boolean = False

        ''' <summary>
        ''' A new instance starts idle, so the first start call is accepted.
        ''' </summary>
        Sub New()
            status = STATUSES.idle
        End Sub

        ''' <summary>
        ''' fulltest is stored before the status test, so a refused call still changes it; the
        ''' thread object is built either way but started only when the call is accepted.
        ''' </summary>
        Function start(ByVal _fulltest As Boolean) As Boolean
            Dim newthread As New System.Threading.Thread(AddressOf ThreadTaskDiagnotics)
            fulltest = _fulltest

            ' Only idle or an ended run (finished to failed) allow a new run. Status is set to started
            ' before the thread runs, so a second call made straight away returns False.
            If status = STATUSES.idle Or status >= STATUSES.finished Then
                status = STATUSES.started
                newthread.IsBackground = True
                newthread.Start()
                Return True
            Else
                Return False
            End If

        End Function

    End Class
#End Region

End Module
