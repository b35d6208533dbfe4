' Opens the USB serial links to the polarimeter board and the RFID reader, writes scan data to CSV
' logs on the SD card, and runs the polarimeter's full-read, startup, shutdown and filter-change
' sequences, each of which can run on a background thread. These share state through module-level
' objects: the FTDI handles, digipol, digipolmeasure, result and the datapoints array. A full read
' runs in this order: lamp warm-up, filter change, stabilisation, measurement, then zero or span
' calibration. recordrawdata stores the timestamp and file name that recordmeasuredata later
' writes, so it must run first for a summary row to point at its own raw file.
Option Explicit On

Imports System.Threading
Imports System.Linq
Imports System.Text
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data
Imports System.Data.SqlServerCe
Imports System.Math
Imports System.Windows.Forms
Imports CrossThreading
Imports System.IO.FileStream
Imports System.IO
Imports CONTROLS




Partial Public Module modpolarimeter
    Public Const colSTEP As Byte = 0
    Public Const colVALUE As Byte = 1
    Public Const TPPROBE As Byte = 0
    Public Const TPCHAMBER As Byte = 1
    Public Const TPSETTO As Byte = 2
    ''' <summary>
    ''' ASCII control byte values for carriage return, line feed and escape.
    ''' </summary>
    Private Const CR As Byte = 13
    Private Const LF As Byte = 10
    Private Const ESC As Byte = 27
    Public frmMeasDisp As frmMeasurementDisplay
    Public datapointcount As Integer = 0
    ''' <summary>
    ''' Indexed as (scan, column, step), with inclusive upper bounds of 10, 2 and 1000.
    ''' recordrawdata writes columns 0 and 1 for steps 0 to digipolmeasure.steps - 1, so the step
    ''' count must stay at or below 1001.
    ''' </summary>
    Public datapoints(10, 2, 1000) As Integer
    Public datam(10, 2) As Integer
    Public datat(2) As Integer
    ''' <summary>
    ''' Passed to digipol.GetVersion during startup.
    ''' </summary>
    Public polversion As String = "37-660.01.05.0"
    Public linearisation As New classlinearisation

    'Start 37-660.01.05.0
    Public ftdi_pol_handle As Long = 0
    Public ftdi_rfid_handle As Long = 0
    Public ftdi As New D2XX_mod.classFTD2XX
    Public ftdi_pol_backup_handle As Long = 0
    Public digipol As classDigiPol = New classDigiPol
    Public digipolstartup As New classThreadPolStartup
    Public digipolshutdown As New classThreadPolShutdown
    Public digipolmeasure As New classThreadPolMeasure
    Public digipolfullread As New classThreadFullRead
    Public digipolchangewavelen As New classThreadPolChangeWaveLen
    Public digipolDiagnotic As New classThreadPolDiagnostics
    Public measuredok As Integer = 0
    Public measuredtimedout As Integer = 0
    Public measurederrors As Integer = 0
    ''' <summary>
    ''' Set only after mechanical homing and the motor phase pulse both succeed, so later startups
    ''' in the same process skip homing.
    ''' </summary>
    Public initialhomecompleted As Boolean = False
    Public dontshutdown As Boolean = False
    Public pol As New classPol
    Public newrip As New classresult
    Public result As New classresult
    Public WARNSAVEDRESULTS As Integer = 9000
    Public MAXSAVEDRESULTS As Integer = 10000

    Public trdDigiPolAlign As New classThreadPolAlign
    Public trdDigiPotAlign As New classThreadPotAlign
    Public trdDigiExercise As New classThreadExercise
    Public trdDigiPolPotAlign As New classThreadPolPotAlign
    'End 37-660.01.05.0


    Public Function initialiseports() As Boolean
        Dim RXstr(64) As Byte
        Dim status As D2XX_mod.FT_STATUS
        Dim indexlst() As Integer
        Dim serialbytes() As Byte
        Dim serialno As String


        ' Closing both links first lets the zero checks further down reflect only the devices
        ' opened by this call.
        If ftdi_pol_handle <> 0 Then
            D2XX_mod.FT_Close(ftdi_pol_handle)
            ftdi_pol_handle = 0
        End If

        If ftdi_rfid_handle <> 0 Then
            D2XX_mod.FT_Close(ftdi_rfid_handle)
            ftdi_rfid_handle = 0
        End If

        With ftdi
            'Start 37-660.01.05.0

            indexlst = .finddevices({"US232R", "FT232R", "USB-RS232 Cable", "61-A56,RFID Reader"})
            'End 37-660.01.05.0

            For n2 As Integer = 0 To indexlst.Length - 1
                ' With the by-index and by-serial-number flags, the driver fills RXstr with the
                ' device's serial number, terminated by a zero byte.
                status = D2XX_mod.FT_ListDevices(indexlst(n2), RXstr, D2XX_mod.FT_LIST.FT_LIST_BY_INDEX Or D2XX_mod.FT_OPEN_TYPE.FT_OPEN_BY_SERIAL_NUMBER)
                serialno = System.Text.Encoding.ASCII.GetString(RXstr, 0, RXstr.Count - 1)
                serialbytes = System.Text.Encoding.ASCII.GetBytes(serialno)
                ' The length passed is one less than the position of the first zero byte; for
                ' example, a zero at index 8 keeps bytes 0 to 6. If there is no zero byte, IndexOf
                ' returns -1, the length becomes -2, and GetString throws.
                serialno = System.Text.Encoding.ASCII.GetString(serialbytes, 0, Array.IndexOf(serialbytes, CByte(0)) - 1)
                ' A device is opened into whichever handle its serial number matches in the
                ' instrument configuration. A device matching neither is left closed.
                If serialno = instrument.ftdipolserialno Then
                    status = D2XX_mod.FT_Open(indexlst(n2), ftdi_pol_handle)
                End If
                If serialno = instrument.ftdirfidserialno Then
                    status = D2XX_mod.FT_Open(indexlst(n2), ftdi_rfid_handle)
                End If
            Next


            ' The polarimeter link uses 57600 baud, 8 data bits, 1 stop bit, no parity and no flow
            ' control, with both buffers purged and 3000 ms read and write timeouts.
            If ftdi_pol_handle <> 0 Then
                status = D2XX_mod.FT_SetBaudRate(ftdi_pol_handle, 57600)
                status = D2XX_mod.FT_SetDataCharacteristics(ftdi_pol_handle, D2XX_mod.FT_BITS.FT_BITS_8, D2XX_mod.FT_STOP.FT_STOP_BITS_1, D2XX_mod.FT_PARITY.FT_PARITY_NONE)
                status = D2XX_mod.FT_SetFlowControl(ftdi_pol_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)
                status = D2XX_mod.FT_Purge(ftdi_pol_handle, D2XX_mod.FT_PURGE_.FT_PURGE_RX Or D2XX_mod.FT_PURGE_.FT_PURGE_TX)
                status = D2XX_mod.FT_SetTimeouts(ftdi_pol_handle, 3000, 3000)
            End If

            ' The RFID link uses the same settings as the polarimeter link, except the speed is
            ' 9600 baud.
            If ftdi_rfid_handle <> 0 Then
                status = D2XX_mod.FT_SetBaudRate(ftdi_rfid_handle, 9600)
                status = D2XX_mod.FT_SetDataCharacteristics(ftdi_rfid_handle, D2XX_mod.FT_BITS.FT_BITS_8, D2XX_mod.FT_STOP.FT_STOP_BITS_1, D2XX_mod.FT_PARITY.FT_PARITY_NONE)
                status = D2XX_mod.FT_SetFlowControl(ftdi_rfid_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)
                status = D2XX_mod.FT_Purge(ftdi_rfid_handle, D2XX_mod.FT_PURGE_.FT_PURGE_RX Or D2XX_mod.FT_PURGE_.FT_PURGE_TX)
                status = D2XX_mod.FT_SetTimeouts(ftdi_rfid_handle, 3000, 3000)
            End If

            ' The idle state is set whether or not either device opened.
            digipol.status = classDigiPol.statuses.idle
        End With

        ' Returns True only when both devices opened. If only one opened, the function returns
        ' False but that handle stays open.
        Return ftdi_pol_handle <> 0 And ftdi_rfid_handle <> 0
    End Function

    ''' <summary>
    ''' Writes one CSV file per scan into nested year, month, day and hour folders. The file is
    ''' named to the second, so a second call in the same second overwrites the earlier file,
    ''' because StreamWriter(path) replaces an existing file.
    ''' </summary>
    Sub recordrawdata(ByVal scanindex As Integer)
        Dim fs As StreamWriter
        Dim di As DirectoryInfo
        Dim filename As String
        Dim now0 As Date

        Dim folded_sdmemory_rawdata As String = "\SDMemory\ADP600\User\Logs\Rawdata\"
        Dim folder_year As String
        Dim folder_month As String
        Dim folder_day As String
        Dim folder_hour As String


        now0 = Now
        filename = now0.ToString("yyMMddHHmmss") + ".csv"

        'See if the path exists.
        If Not Directory.Exists("\SDMemory\ADP600\User\Logs\Rawdata") Then
            Directory.CreateDirectory("\SDMemory\ADP600\User\Logs\Rawdata")
        End If

        ' The folder tree is built one level at a time. For example, a reading taken at 14:05:09
        ' goes into ...\yyyy\MM\dd\14 and its file name ends in 140509.csv.
        folder_year = folded_sdmemory_rawdata & now0.ToString("yyyy")
        di = New DirectoryInfo(folder_year)
        If Not di.Exists Then
            di.Create()
        End If

        folder_month = folder_year & "\" & now0.ToString("MM")
        di = New DirectoryInfo(folder_month)
        If Not di.Exists Then
            di.Create()
        End If

        folder_day = folder_month & "\" & now0.ToString("dd")
        di = New DirectoryInfo(folder_day)
        If Not di.Exists Then
            di.Create()
        End If

        folder_hour = folder_day & "\" & now0.ToString("HH")
        di = New DirectoryInfo(folder_hour)
        If Not di.Exists Then
            di.Create()
        End If

        Try

            fs = New StreamWriter(folder_hour & "\" & filename)

            ' Each line holds the scan index, the step number, and the column 0 and column 1
            ' values for that step.
            For n As Integer = 0 To digipolmeasure.steps - 1
                fs.WriteLine(scanindex.ToString & "," & n.ToString & "," & datapoints(scanindex, 0, n).ToString & "," & datapoints(scanindex, 1, n).ToString)
            Next


            If digipolmeasure.errors <> "" Then
                fs.WriteLine("Errors=" + digipolmeasure.errors)
            End If

            fs.Close()
        Catch ex As Exception
            ' A write failure is swallowed; the timestamp and file name below are still stored.
            If fs IsNot Nothing Then fs.Close()
        End Try


        ' recordmeasuredata reads these two values to link its summary row to this raw file.
        digipol.lasttimedate = now0.ToString("dd/MM/yy HH:mm:ss")
        digipol.lastfilename = filename
    End Sub

    ''' <summary>
    ''' Appends one row per reading to Measurements.csv, because the True argument opens the file
    ''' for appending. In order, the row holds the last raw timestamp, the read type, the scan
    ''' number and scan count, the method settings, the formatted reading, two temperatures, the raw
    ''' file name, the phase, and the zero and span constants for the method's wavelength. It then
    ''' adds five dataq values, the detection parameters and any errors.
    ''' </summary>
    Sub recordmeasuredata(ByVal scandata As classresult.classreading)
        Dim st As String = ""
        Dim sr As String
        Dim fs As StreamWriter

        sr = formatreading(scandata.reading, scandata.numformat)

        If Not Directory.Exists("\SDMemory\ADP600\User\Logs") Then
            Directory.CreateDirectory("\SDMemory\ADP600\User\Logs")
        End If

        fs = New StreamWriter("\SDMemory\ADP600\User\Logs\Measurements.csv", True)


        st = digipol.lasttimedate & ","
        st += digipolfullread.readtype.ToString & ","
        ' scani is zero-based, so the log shows the first scan as 1.
        st += (digipolmeasure.scani + 1).ToString & ","
        st += digipolmeasure.scann.ToString & ","
        st += methods.items(methods.selected).scale & ","
        st += methods.items(methods.selected).tc & ","
        st += methods.items(methods.selected).wavelength.ToString & ","
        st += methods.items(methods.selected).settemp.ToString & ","
        st += sr & ","
        st += scandata.temp(0).ToString("0.00") & ","
        st += scandata.temp(1).ToString("0.00") & ","
        st += digipol.lastfilename & ","
        st += pol.phase.ToString & ","
        ' The calibration constants come from the entry for the selected method's wavelength, the
        ' same wavelength written two fields earlier.
        st += optics.newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).current_zero_const.ToString & ","
        st += optics.newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).current_span_const.ToString & ","

        For n As Integer = 0 To 4
            st += scandata.scandata.dataq(n).ToString & ","
        Next
        ' The detection parameters are wrapped in double quotes so that any commas inside them
        ' stay within one CSV field.
        st += """" & result.detectionparamters & ""","

        ' The error text is the last field and has no trailing comma.
        st += digipolmeasure.errors
        fs.WriteLine(st)
        fs.Close()
    End Sub

    ''' <summary>
    ''' Start resets the shared fields and runs ThreadTaskFullRead on a background thread. Callers
    ''' poll stage, status and busy, and can set cancel to stop the run; cancel is checked between
    ''' phases and inside each waiting loop.
    ''' </summary>
    Public Class classThreadFullRead
        Public stage As stages
        Public readtype As readtypes
        Public cancel As Boolean
        Public status As String = ""
        Public updatesource As Boolean
        Public busy As Boolean
        Public errors As String = ""

        ''' <summary>
        ''' Passed to the optics zero, span and calibration-save calls so they run on this thread's
        ''' own database connection.
        ''' </summary>
        Private fullreadthread_SQL_Connection As New SqlCeConnection
        Private fullreadthread_SQL_Command As New SqlCeCommand

        Public Enum readtypes
            measurement = 0
            zero = 1
            span = 2
        End Enum

        Public Enum stages
            idle = 0
            started = 1
            lightsourcewarming = 2
            changefilter = 3
            stabilising = 4
            measure = 5
            homing = 6
            finished = 7
            failed = 8
        End Enum

        Public Sub Start(ByVal _readtype As readtypes, ByVal _updatesource As Boolean)
            Dim worker As New Thread(AddressOf ThreadTaskFullRead)

            readtype = _readtype
            cancel = False
            busy = True
            status = ""
            errors = ""
            ' result carries the logged-in user's name, which the syslog entries for a cancelled
            ' run use.
            result.loggedinuser = users.member(users.loggedin).name

            ' The saved-results count is cleared unless the read recurrence is set to once.
            If config.read.recurrence <> RECURRENCES.once Then
                result.saved = 0
            End If

            updatesource = _updatesource

            config.record.ignorerecordafterread = False

            stage = stages.started
            worker.IsBackground = True
            worker.Start()
        End Sub

        ''' <summary>
        ''' This must be called before a zero read finishes, because the worker then calls
        ''' frmMeasDisp.UpdateSource.
        ''' </summary>
        Public Sub SetMeasForm(ByRef f As frmMeasurementDisplay)
            frmMeasDisp = f
        End Sub

        Private Sub ThreadTaskFullRead()
            Dim filterindex As Integer
            Dim secs, lampremaining As Integer
            Dim secselapsed As Long
            Dim ts As TimeSpan
            Dim stable As Boolean
            Dim count As Integer
            Dim diff As Single
            Dim noofsecs As Integer
            Dim scans As Integer
            Dim steps As Integer
            Dim sb As New Text.StringBuilder
            Dim shutdowncomplete As Boolean
            Dim errmess As String

            status = ""
            stage = stages.started
            ' Wavelengths below 400 use the UV warm-up time instead of the visible one.
            secs = config.service.lamponwarmupvissecs
            If methods.items(methods.selected).wavelength < 400 Then
                secs = config.service.lamponwarmupuvsecs
            End If
            lampremaining = 0

            If digipol.lampstatus = classDigiPol.LAMPSTATUSES.ON Then
                ' The remaining warm-up time is the warm-up length minus the seconds since the
                ' lamp came on. For example, a 600 s warm-up with 450 s elapsed leaves 150 s; 600
                ' s or more elapsed leaves 0 and there is no wait.
                ts = Now().Subtract(digipol.lastlampon)
                secselapsed = CLng(ts.TotalSeconds)

                ' A negative elapsed time, from the clock moving backwards, restarts the full
                ' warm-up and resets the lamp-on time.
                If secselapsed < 0 Then
                    lampremaining = secs
                    digipol.lastlampon = Now()
                ElseIf secselapsed < secs Then
                    lampremaining = CInt(secs - secselapsed)
                End If
            Else
                'Note LampOffOn is a comms command.
                If Not digipol.LampOffOn(classDigiPol.LAMPSTATUSES.ON) Then
                    ' If the lamp cannot be switched on, cancel is set, so the warm-up loop and
                    ' every later phase are skipped.
                    cancel = True
                End If
                lampremaining = secs
            End If

            If lampremaining > 0 Then
                stage = stages.lightsourcewarming

                While lampremaining > 0 And Not cancel
                    ts = New TimeSpan(lampremaining * TimeSpan.TicksPerSecond)
                    ' This shows a countdown of minutes and two-digit seconds, using the second
                    ' and third characters of language entry 348 as unit letters. For example, 150
                    ' s remaining shows 2 minutes and "30".
                    status = ts.Minutes.ToString & lang.names(348).Substring(1, 1) & " " & ts.Seconds.ToString("00") & lang.names(348).Substring(2, 1)
                    Thread.Sleep(1000)
                    lampremaining -= 1
                End While
            End If

            If Not cancel Then
                digipol.filters.searchwavelength(methods.items(methods.selected).wavelength, filterindex)
                ' The filter wheel moves only when the method's wavelength maps to a different
                ' filter than the one currently selected.
                If digipol.filters.selected <> filterindex Then
                    stage = stages.changefilter

                    digipol.filters.selected = filterindex
                    digipolchangewavelen.filterindex = CByte(digipol.filters.selected)

                    ' ChangeWaveLen runs synchronously on this worker thread and returns only
                    ' after the move and the Rest call.
                    If Not digipolchangewavelen.ChangeWaveLen Then
                        stage = stages.failed
                        errors = "Internal comms error"
                        cancel = True
                    End If
                End If
            End If

            If Not cancel Then
                If methods.items(methods.selected).stability.mode = STABILITYMODES.time Then
                    stage = stages.stabilising
                    noofsecs = 0
                    ' Time mode simply counts down stability.value seconds, once per second.
                    While noofsecs < methods.items(methods.selected).stability.value And Not cancel
                        count = CInt(CSng(methods.items(methods.selected).stability.value) - noofsecs)
                        status = sb.AppendFormat(lang.dialogs(294), count.ToString).ToString
                        ' Setting Length to 0 clears the shared StringBuilder so the next
                        ' AppendFormat starts empty.
                        sb.Length = 0

                        If count = 1 Then
                            ' Only English text containing "seconds" is made singular here.
                            status = status.Replace("seconds", "second")
                        End If
                        Thread.Sleep(1000)
                        noofsecs += 1
                    End While
                ElseIf methods.items(methods.selected).stability.mode = STABILITYMODES.temp Then
                    ' Temperature mode first waits stability.noof seconds, then checks that many
                    ' stored temperature samples.
                    stage = stages.stabilising
                    count = 0
                    While count < methods.items(methods.selected).stability.noof And Not cancel
                        noofsecs = methods.items(methods.selected).stability.noof - count
                        status = sb.AppendFormat(lang.dialogs(295), noofsecs.ToString).ToString
                        sb.Length = 0

                        If noofsecs = 1 Then
                            status = status.Replace("seconds", "second")
                        End If

                        Thread.Sleep(1000)
                        count += 1
                    End While

                    If Not cancel Then
                        stable = False
                        ' This loop repeats until each of the first noof samples lies within
                        ' stability.value of the set temperature; only cancel stops it otherwise.
                        ' For example, with a set temperature of 20.00, resoltemp 1 (rounding to 2
                        ' decimals) and a tolerance of 0.05, a sample of 20.07 gives 0.07 and
                        ' stops the count.
                        While Not stable And Not cancel
                            count = 0
                            For n As Integer = 0 To methods.items(methods.selected).stability.noof - 1
                                diff = tec.teccontrol.previoustemps(0, n) - methods.items(methods.selected).settemp
                                diff = Round(diff, 1 + methods.items(methods.selected).resoltemp)

                                If Abs(diff) > methods.items(methods.selected).stability.value Then
                                    Exit For
                                End If
                                count += 1
                            Next

                            If count = methods.items(methods.selected).stability.noof Then
                                stable = True
                            End If

                            Thread.Sleep(500)
                            ' Samples are rechecked every 500 ms. The status shows the tolerance,
                            ' the number of leading samples that were in tolerance, and noof.
                            status = sb.AppendFormat(lang.dialogs(296), methods.items(methods.selected).stability.value.ToString("0." & New String("0"c, 1 + methods.items(methods.selected).resoltemp)), count.ToString, methods.items(methods.selected).stability.noof.ToString).ToString
                            sb.Length = 0
                        End While
                    End If
                End If
            End If

            ' A cancelled warm-up or stabilisation is logged only under CFR protection with
            ' on-demand user logging. It is not logged if the filter change failed.
            If cancel And stage <> stages.failed And users.protectionlevel = classusers.protectionlevels.cfr And config.glp.loguser = classconfig.glpuser.demand Then
                Select Case readtype
                    Case classThreadFullRead.readtypes.measurement
                        syslog.add(classsyslog.types.Method, result.loggedinuser, "Reading cancelled. (" & methods.selectedmethod.name & "," & result.batch & ")")
                    Case classThreadFullRead.readtypes.zero
                        syslog.add(classsyslog.types.Calibration, result.loggedinuser, "Zero cancelled. (" & result.batch & ")")
                    Case Else
                        syslog.add(classsyslog.types.Calibration, result.loggedinuser, "Span cancelled. (" & result.batch & ")")
                End Select
            End If

            If Not cancel Then
                stage = stages.measure

                If stage = stages.measure Then
                    scans = methods.items(methods.selected).scans

                    digipol.filters.searchwavelength(methods.items(methods.selected).wavelength, filterindex)
                    ' The step count comes from the selected filter; low resolution subtracts 200
                    ' steps.
                    steps = digipol.filters.items(filterindex).steps

                    If methods.items(methods.selected).resol = classDigiPol.RESOLUTIONS.low Then
                        steps -= 200
                    End If
                    ' setonly only configures the measurement. Calling ThreadTaskMeasure directly
                    ' runs the whole scan on this worker thread.
                    digipolmeasure.setonly(scans, steps, digipol.measset_stepavg, 0, 0, digipol.measset_acwblock, digipol.measset_cwblock, digipol.measset_backlash, updatesource, CType(readtype, classThreadPolMeasure.readtypes))
                    digipolmeasure.ThreadTaskMeasure()

                    If digipolmeasure.status = classThreadPolMeasure.STATUSES.finished Then
                        ' This branch tests result.readtype, not this class's readtype field.
                        If result.readtype = resultreadtypes.zero Then
                            ' After a zero read, the zero is applied, results are recalculated,
                            ' autozero is reset and the display's source is refreshed.
                            optics.zeropol(fullreadthread_SQL_Connection, fullreadthread_SQL_Command, result.loggedinuser)
                            result.recalc(CType(readtype, classresult.readtypes))

                            optics.autozero = 0

                            frmMeasDisp.UpdateSource()
                        ElseIf result.readtype = resultreadtypes.span Then
                            ' The calibration for this wavelength is backed up before the span is
                            ' executed; after recalculation, the calibration at filterindex is
                            ' saved.
                            optics.newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).backup()
                            optics.executespan(fullreadthread_SQL_Connection, fullreadthread_SQL_Command, result.loggedinuser)
                            result.recalc(CType(readtype, classresult.readtypes))

                            optics.newcalib.wavelength(filterindex).save(fullreadthread_SQL_Connection, fullreadthread_SQL_Command)
                        End If
                    ElseIf digipolmeasure.status = classThreadPolMeasure.STATUSES.cancelled And users.protectionlevel = classusers.protectionlevels.cfr And config.glp.loguser = classconfig.glpuser.demand Then
                        ' The cancellation log entry includes the batch followed by the source
                        ' summary, separated by a comma.
                        Dim startofresults As String = result.batch

                        startofresults = startofresults + ","

                        startofresults = startofresults + newrip.sourcesummary


                        Select Case readtype
                            Case classThreadFullRead.readtypes.measurement
                                syslog.add(classsyslog.types.Method, result.loggedinuser, "Reading cancelled. (" & methods.selectedmethod.name & "," & startofresults & ")")
                            Case classThreadFullRead.readtypes.zero
                                syslog.add(classsyslog.types.Calibration, result.loggedinuser, "Zero cancelled. (" & startofresults & ")")
                            Case Else
                                syslog.add(classsyslog.types.Calibration, result.loggedinuser, "Span cancelled. (" & startofresults & ")")
                        End Select
                    ElseIf digipolmeasure.status = classThreadPolMeasure.STATUSES.failed Then
                        ' On a measurement failure, its errors are copied and the mechanism is
                        ' sent to rest while stage shows homing. The stage is then set to failed.
                        errors = digipolmeasure.errors
                        errmess = ""
                        stage = stages.homing
                        shutdowncomplete = digipol.Rest(errmess)

                        stage = stages.failed
                    End If
                End If
            End If

            ' The lamp watchdog time is refreshed at the end of every run, whether the run
            ' succeeded, failed or was cancelled.
            digipol.lamponwatchdog = Now()

            If readtype = classThreadFullRead.readtypes.span Then
                ' After a span, the method that was selected before is restored.
                methods.selected = methods.previousselected
            End If
            ' Any stage below finished becomes finished, while failed keeps its higher value, so
            ' pollers can tell the two apart.
            If CInt(stage) < stages.finished Then
                stage = stages.finished
            End If

            ' busy is cleared last, so once a poller sees it False, stage and errors are final.
            busy = False
        End Sub


    End Class

    ''' <summary>
    ''' shutdown runs Rest on a background thread. Callers poll completed, then read successful and
    ''' errormessage.
    ''' </summary>
    Public Class classThreadPolShutdown
        Public running As Boolean
        Public completed As Boolean = False
        Public successful As Boolean = False
        Public errormessage As String = ""

        Public Sub shutdown()
            Dim worker As New Thread(AddressOf ThreadTaskShutdown)

            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub ThreadTaskShutdown()
            Dim fts As D2XX_mod.FT_STATUS
            Dim errmessage As String = ""
            Dim temp(1) As Byte

            completed = False
            running = True

            ' Unread bytes in the receive buffer are discarded before Rest talks to the board.
            fts = D2XX_mod.FT_Purge(ftdi_pol_handle, D2XX_mod.FT_PURGE_.FT_PURGE_RX)
            successful = digipol.Rest(errmessage)

            If Not successful Then
                errormessage = errmessage
            Else
                errormessage = ""
            End If
            completed = True
        End Sub
    End Class

    ''' <summary>
    ''' startup runs a chain of steps on a background thread: read the board version, home the
    ''' filter wheel, home the mechanism once per process, then run hardware diagnostics. Each step
    ''' runs only if the previous one succeeded, and status ends as finishedstartup or
    ''' failedstartup.
    ''' </summary>
    Public Class classThreadPolStartup

        Public Enum STATUSES As Byte
            idle
            startingup
            getversion
            homefilter
            initialhome
            testinghardware
            finishedstartup
            failedstartup
        End Enum

        Public status As STATUSES
        ''' <summary>
        ''' statusexecuting keeps the last step that was attempted, so after a failure it shows
        ''' where startup stopped while status reads failedstartup.
        ''' </summary>
        Public statusexecuting As STATUSES
        Public errormessage As String = ""

        Public Sub startup()
            Dim worker As New Thread(AddressOf ThreadTaskStartup)


            errormessage = ""

            worker.IsBackground = True

            ' status is set before the thread starts, so a poller never sees idle after calling
            ' startup.
            status = STATUSES.startingup

            worker.Start()
        End Sub

        Private Sub ThreadTaskStartup()
            Dim result As Boolean
            Dim errmessage As String = ""

            status = STATUSES.getversion
            statusexecuting = status
            result = digipol.GetVersion(polversion)

            If result Then
                instrument.softwareinfo.SetPolboard()
            End If

            Thread.Sleep(500)
            If result Then
                status = STATUSES.homefilter
                statusexecuting = status
                ' The selected filter and last wavelength are set to filter 0 whatever the move
                ' returns.
                result = digipol.StepperMove(1, 0)
                digipol.filters.selected = 0
                digipol.lastwavelen = digipol.filters.items(digipol.filters.selected).wavelength
                Thread.Sleep(500)
            End If

            If result Then
                If Not initialhomecompleted Then

                    status = STATUSES.initialhome
                    statusexecuting = status
                    result = digipol.HomeMechanical(errmessage)
                    Thread.Sleep(250)

                    If result Then
                        result = digipol.SetMotorPhasePulse()
                        Thread.Sleep(250)
                    End If


                    If result Then
                        initialhomecompleted = True
                    Else
                        ' errormessage is filled only when homing or the phase pulse fails.
                        errormessage = errmessage.Trim
                    End If
                End If
            End If

            If result Then
                status = STATUSES.testinghardware
                statusexecuting = status
                ' The loop polls every 100 ms, with no timeout, until the diagnostics status
                ' passes receivingdata in the enum order.
                digipolDiagnotic.start(False)
                Do
                    Thread.Sleep(100)
                Loop While CInt(digipolDiagnotic.status) <= classThreadPolDiagnostics.STATUSES.receivingdata
                Thread.Sleep(500)
                If digipolDiagnotic.status = classThreadPolDiagnostics.STATUSES.failed Then
                    ' A failed diagnostic is accepted only when the vital-signs check reports that
                    ' the lamp is off.
                    digipol.CheckVitalSigns()

                    If digipol.errors.Contains("The lamp is off") Then
                        result = True
                    Else
                        result = False
                    End If
                Else
                    If digipolDiagnotic.status <> classThreadPolDiagnostics.STATUSES.passed Then
                        result = False
                    End If
                End If
            End If

            If result Then
                status = STATUSES.finishedstartup
            Else
                status = STATUSES.failedstartup
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Moves the filter wheel to the filter at digipol.filters.selected, so callers must set that
    ''' value first. start runs the move on a background thread and ends with status finished, while
    ''' ChangeWaveLen runs synchronously, rests the mechanism and returns success.
    ''' </summary>
    Public Class classThreadPolChangeWaveLen

        ''' <summary>
        ''' In the code here, only waitforfilter and finished are ever assigned.
        ''' </summary>
        Public Enum STATUSES As Byte
            idle
            waitforfilter
            waitforq00
            waitford00
            waitford01
            waitforq01
            waitforh
            waitforq02
            waitford02
            waitford03
            waitforq03
            finished
        End Enum

        Public status As STATUSES
        Public filterindex As Byte

        Public Sub start()
            Dim worker As New Thread(AddressOf ThreadTaskChangeWaveLen)

            worker.IsBackground = True

            worker.Start()
        End Sub

        Public Sub ThreadTaskChangeWaveLen()
            Dim result As D2XX_mod.FT_STATUS = D2XX_mod.FT_STATUS.FT_OK
            status = STATUSES.waitforfilter

            ' The Boolean move result is converted to an FT_STATUS and not checked. The last
            ' wavelength and the finished status are set whether the move succeeded or not.
            result = CType(digipol.StepperMove(1, digipol.filters.items(digipol.filters.selected).position), D2XX_mod.FT_STATUS)
            digipol.lastwavelen = digipol.filters.items(digipol.filters.selected).wavelength

            status = STATUSES.finished
        End Sub

        Public Function ChangeWaveLen() As Boolean
            Dim result As Boolean
            Dim errmess As String

            status = STATUSES.waitforfilter

            ' The last wavelength is updated and Rest is called only if the move succeeded; the
            ' returned value reflects both the move and Rest.
            result = digipol.StepperMove(1, digipol.filters.items(digipol.filters.selected).position)

            If result Then
                digipol.lastwavelen = digipol.filters.items(digipol.filters.selected).wavelength

                errmess = ""
                result = digipol.Rest(errmess)
            End If

            Return result
        End Function
    End Class

End Module
