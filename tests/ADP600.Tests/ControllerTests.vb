Imports System.Threading
Imports Xunit
Imports ADP600
Imports ADP600.modpolarimeter

''' <summary>
''' What the program has done when the measurement display opens: the hardware details and the
''' power-up loading, here of a two-filter ADP620 with the starting methods, the adaptors' serials
''' as the port set-up stores them (less their last character), the ports, fans and lamp on, and
''' the display registered for the reads. The lamp needs no warm-up. The ports are closed at the
''' end, for the driver tests.
''' </summary>
Public Class ControllerFixture
    Implements IDisposable

    ''' <summary>
    ''' The order matters. The power-up dialog loads first, then the model is forced to ADP620
    ''' before filters, linearisation and methods are initialised. The serials are stored before the
    ''' ports are opened. The warm-up times are set to zero before the lamp is switched on.
    ''' </summary>
    Public Sub New()
        instrument.softwareinfo.CollectData()
        Using loading As New frmPowerUpLoading
            loading.ShowDialog()
        End Using
        instrument.model = "ADP620"
        digipol.filters.initialise()
        linearisation.initialise()
        methods.initialise()
        instrument.ftdipolserialno = Serial(0)
        instrument.ftdirfidserialno = Serial(1)
        config.service.lamponwarmupvissecs = 0
        config.service.lamponwarmupuvsecs = 0
        initialiseports()
        digipol.FansOffOn(1)
        digipol.LampOffOn(1)
        digipolfullread.SetMeasForm(New frmMeasurementDisplay)
    End Sub

    ''' <summary>
    ''' FT_ListDevices fills the 65-byte buffer with the serial of the adaptor at index, ending in a
    ''' zero byte. The count is the terminator's position less one, which drops the last character.
    ''' For example, "AB12CD3A" followed by a zero gives index 8 and returns "AB12CD3". If no zero
    ''' byte is present, IndexOf gives -1 and GetString throws.
    ''' </summary>
    Public Shared Function Serial(ByVal index As Integer) As String
        Dim buffer(64) As Byte
        D2XX_mod.FT_ListDevices(index, buffer, D2XX_mod.FT_LIST.FT_LIST_BY_INDEX Or D2XX_mod.FT_OPEN_TYPE.FT_OPEN_BY_SERIAL_NUMBER)
        Return System.Text.Encoding.ASCII.GetString(buffer, 0, Array.IndexOf(buffer, CByte(0)) - 1)
    End Function

    ''' <summary>
    ''' Both ports are closed through the same call that tests use, with True for each.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ftdi_closeserialports(True, True)
    End Sub
End Class

''' <summary>
''' The polarimeter engine's jobs through the controller stand-in: start-up, readings, zero, span,
''' diagnostics, wavelength change and shutdown, and the failures the engine checks for. Each test
''' starts with an empty tube, the normal method selected and no calibration.
''' </summary>
<Collection("database")>
Public Class ControllerTests
    Implements IClassFixture(Of ControllerFixture)

    ''' <summary>
    ''' Runs before each test. The sensor database is opened only to empty the calibration table,
    ''' and newcalib is reloaded afterwards so the in-memory calibration matches the empty table.
    ''' The sample is reset to "0" and the normal method is selected with a single scan.
    ''' </summary>
    Public Sub New(ByVal fixture As ControllerFixture)
        Sample("0")
        SQL.DB_Open(True, databases.SENSORDB, "")
        SQL.Delete_All("calibration")
        SQL.DB_Open(False)
        optics.newcalib.load()
        methods.selected = methods.findindex("normal")
        methods.selectedmethod.scans = 1
    End Sub

    ''' <summary>
    ''' The simulator reads the sample from this file. The directory is created if it is missing,
    ''' and the text is written with a trailing line feed.
    ''' </summary>
    Private Shared Sub Sample(ByVal text As String)
        IO.Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        IO.File.WriteAllText("\SDMemory\ADP600\Simulator\sample.txt", text & vbLf)
    End Sub

    ''' <summary>
    ''' Polls the condition every 20 ms and fails the test with "timed out" once more than seconds
    ''' (default 60) have passed. A condition that is already true returns at once.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim clock As Stopwatch = Stopwatch.StartNew
        Do Until done()
            Assert.True(clock.Elapsed.TotalSeconds < seconds, "timed out")
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Starts a full read as frmMeasurementDisplay.startread does: a span under the span method,
    ''' brought in step with the selected one.
    ''' </summary>
    Private Shared Sub StartRead(ByVal readtype As classThreadFullRead.readtypes)
        ' previousselected is recorded so the read can restore the selected method after a span.
        ' The span test checks that the normal method is selected again afterwards.
        methods.previousselected = methods.selected
        If readtype = classThreadFullRead.readtypes.span Then
            optics.setupzerospanmethods()
            methods.selected = methods.findindex("span")
        End If
        ' Clears any cancel left by an earlier read or service tool, so the new read is not
        ' stopped at once.
        digipolmeasure.cancel = False
        digipolfullread.Start(readtype, True)
    End Sub

    ''' <summary>
    ''' Waits for the full read to leave busy, then requires both the full read and the measurement
    ''' thread to have finished. It returns the average formatted with the method's number format.
    ''' </summary>
    Private Shared Function Read(ByVal readtype As classThreadFullRead.readtypes) As String
        StartRead(readtype)
        WaitFor(Function() Not digipolfullread.busy)
        Assert.Equal(classThreadFullRead.stages.finished, digipolfullread.stage)
        Assert.Equal(classThreadPolMeasure.STATUSES.finished, digipolmeasure.status)
        Return formatreading(result.average.reading, result.average.numformat)
    End Function

    <Fact>
    Public Sub TheControllerStartsUpOnTheAdaptorWithTheStoredSerial()
        Assert.True(initialiseports())
        Assert.NotEqual(0L, ftdi_pol_handle)
        Assert.NotEqual(0L, ftdi_rfid_handle)
        Assert.Equal(classDigiPol.statuses.idle, digipol.status)

        ' Cleared first so the asserts below prove that this start-up set the version and homing
        ' flag, not an earlier one.
        polversion = ""
        initialhomecompleted = False
        digipolstartup.startup()
        ' The wait uses >= because the failed start-up status also satisfies it, as the unplugged
        ' test relies on. Either outcome ends the wait.
        WaitFor(Function() digipolstartup.status >= classThreadPolStartup.STATUSES.finishedstartup)
        Assert.Equal(classThreadPolStartup.STATUSES.finishedstartup, digipolstartup.status)
        Assert.Equal("37-660.01.05.0", polversion)
        Assert.True(initialhomecompleted)
        Assert.Equal(589, digipol.lastwavelen)
        Assert.Equal(classThreadPolDiagnostics.STATUSES.passed, digipolDiagnotic.status)

        ' An adaptor whose serial is not the stored one stays closed.
        instrument.ftdirfidserialno = "-"
        ' The Finally restores the real serial and reopens the ports, so later tests have the RFID
        ' adaptor even if an assert fails.
        Try
            initialiseports()
            Assert.NotEqual(0L, ftdi_pol_handle)
            Assert.Equal(0L, ftdi_rfid_handle)
        Finally
            instrument.ftdirfidserialno = ControllerFixture.Serial(1)
            initialiseports()
        End Try
    End Sub

    <Fact>
    Public Sub AReadingGivesTheSampleRotationBackToTheMethodsResolution()
        Sample("12.345")
        ' With three scans, the result holds three source readings, and each reading adds one
        ' entry to statresults.
        methods.selectedmethod.scans = 3
        Dim results As Integer = optics.statresults.count
        Assert.Equal("12.345", Read(classThreadFullRead.readtypes.measurement))
        Assert.Equal(resultreadtypes.measurement, result.readtype)
        Assert.Equal(3, result.source.Count)
        Assert.Equal(results + 1, optics.statresults.count)
    End Sub

    <Fact>
    Public Sub AZeroMakesTheTubeReadZeroFromThenOn()
        ' Zeroing on 0.8 stores a zero constant of -0.8, both in memory and in the database. A
        ' later 10.8 then reads 10.8 + (-0.8) = 10.000.
        Sample("0.8")
        Assert.Equal("0.000", Read(classThreadFullRead.readtypes.zero))
        Assert.Equal(resultreadtypes.zero, result.readtype)
        Assert.Equal(-0.8, optics.newcalib.returncalibwavelen(589).current_zero_const, 3)
        Dim stored As New optics.classnewcalib
        stored.load()
        Assert.Equal(-0.8, stored.returncalibwavelen(589).current_zero_const, 3)

        Sample("10.8")
        Assert.Equal("10.000", Read(classThreadFullRead.readtypes.measurement))
    End Sub

    <Fact>
    Public Sub ASpanScalesTheOpticsSoTheStandardReadsWhatItFirstRead()
        Dim normal As Integer = methods.selected
        ' The first span of the standard takes its reading as the standard's value.
        Sample("17.4")
        ' On the first span, span_target takes the reading itself and the span constant stays 1.0,
        ' so the span is not overdue.
        Dim standard As String = Read(classThreadFullRead.readtypes.span)
        Assert.Equal(resultreadtypes.span, result.readtype)
        Assert.Equal(normal, methods.selected)
        Dim calib As optics.classcalibwavelen = optics.newcalib.returncalibwavelen(589)
        Assert.Equal(CDbl(standard), calib.span_target, 3)
        Assert.Equal(1.0, calib.current_span_const)
        Assert.False(calib.spanoverdue())

        ' The optics now read the standard 1 % high: the span brings it back.
        Sample("17.574")
        ' Reading 17.574 against a target of 17.4 gives a constant of 17.4 / 17.574, about
        ' 0.99010, which scales the reading back to the standard. The stored record keeps the
        ' earlier 1.0 as previous_span_const.
        Assert.Equal(standard, Read(classThreadFullRead.readtypes.span))
        Assert.Equal(17.4 / 17.574, calib.current_span_const, 4)
        Dim stored As New optics.classnewcalib
        stored.load()
        Assert.Equal(calib.current_span_const, stored.returncalibwavelen(589).current_span_const, 9)
        Assert.Equal(1.0, stored.returncalibwavelen(589).previous_span_const)
    End Sub

    <Fact>
    Public Sub DiagnosticsCheckEachLineAgainstItsLimits()
        Assert.True(digipolDiagnotic.start(True))
        WaitFor(Function() digipolDiagnotic.status >= classThreadPolDiagnostics.STATUSES.passed)
        Assert.Equal(classThreadPolDiagnostics.STATUSES.passed, digipolDiagnotic.status)
        Assert.Equal(0L, digipolDiagnotic.result)
        Assert.Contains("Filter limit switch...... Detected", digipolDiagnotic.reply)
        Assert.Contains("Instr. (Serial / Model).. " & instrument.serialno & " / ADP620", digipolDiagnotic.reply)

        ' A polariser turned past 90 degrees fails its angle line (line 22) alone.
        Assert.True(digipol.StepperMove(0, 12000))
        Try
            digipolDiagnotic.start(False)
            WaitFor(Function() digipolDiagnotic.status >= classThreadPolDiagnostics.STATUSES.passed)
            Assert.Equal(classThreadPolDiagnostics.STATUSES.failed, digipolDiagnotic.status)
            Assert.Equal(1L << 22, digipolDiagnotic.result)
            Assert.Matches("Polariser angle \('A\)\.{5} 60\.000\s+\*\*\* FAILED \*\*\*", digipolDiagnotic.reply)
        Finally
            ' Rest returns the polariser even when an assert fails, so later tests start from
            ' rest.
            digipol.Rest("")
        End Try
    End Sub

    <Fact>
    Public Sub AWavelengthChangeMovesTheFilterWheelToTheSelectedFilter()
        ' Status is set to idle before start so the wait below cannot match a finished state left
        ' by an earlier change.
        digipol.filters.selected = digipol.filters.items.FindIndex(Function(f) f.wavelength = 546)
        digipolchangewavelen.status = classThreadPolChangeWaveLen.STATUSES.idle
        digipolchangewavelen.start()
        WaitFor(Function() digipolchangewavelen.status = classThreadPolChangeWaveLen.STATUSES.finished)
        Assert.Equal(546, digipol.lastwavelen)
    End Sub

    <Fact>
    Public Sub AShutdownRestsThePolariser()
        ' The polariser is moved 5000 steps first, so a step count of 0 after shutdown shows that
        ' the shutdown moved it back.
        Assert.True(digipol.StepperMove(0, 5000))
        digipolshutdown.shutdown()
        WaitFor(Function() digipolshutdown.completed)
        Assert.True(digipolshutdown.successful)
        Dim steps, pmtset, resistor, pot0, signal As Integer
        Assert.True(digipol.Query(steps, pmtset, resistor, pot0, signal))
        Assert.Equal(0, steps)
    End Sub

    <Fact>
    Public Sub AReadingFailsOnATooDarkSampleAndOnATroughOffTheMiddleOfTheScan()
        Sample("5 1")
        StartRead(classThreadFullRead.readtypes.measurement)
        WaitFor(Function() Not digipolfullread.busy)
        Assert.Equal(classThreadFullRead.stages.failed, digipolfullread.stage)
        Assert.Equal("Error - Sample too dark", digipolfullread.errors)
        Assert.Equal(classDigiPol.statuses.error_sampletoodark, digipol.status)
        Assert.Equal(CByte(classresult.resultsavedstates.analysiserror), result.saved)

        ' The sample changes during the reading: its trough lies off the middle of the second scan.
        Sample("10")
        methods.selectedmethod.scans = 2
        ' Two scans, and the sample changes only once collecting has begun, so the change lands
        ' inside the reading rather than before it.
        StartRead(classThreadFullRead.readtypes.measurement)
        WaitFor(Function() digipolmeasure.status = classThreadPolMeasure.STATUSES.collecting)
        Sample("11.5")
        WaitFor(Function() Not digipolfullread.busy)
        Assert.Equal(classThreadFullRead.stages.failed, digipolfullread.stage)
        Assert.Equal("Error - Failed to calculate reading.", digipolfullread.errors)
    End Sub

    <Fact>
    Public Sub AControllerThatDoesNotReplyFailsTheLinkTestAndTheStartUp()
        ' Unplugged: the port is gone, its handle is still held.
        D2XX_mod.FT_Close(ftdi_pol_handle)
        Try
            ' After FT_Close, writes through the held handle fail, the fan command returns False,
            ' and start-up fails at the get-version step, as statusexecuting records.
            Assert.NotEqual(D2XX_mod.FT_STATUS.FT_OK, digipol.commwrite("[V]"))
            Assert.False(digipol.FansOffOn(0))
            digipolstartup.startup()
            WaitFor(Function() digipolstartup.status >= classThreadPolStartup.STATUSES.finishedstartup)
            Assert.Equal(classThreadPolStartup.STATUSES.failedstartup, digipolstartup.status)
            Assert.Equal(classThreadPolStartup.STATUSES.getversion, digipolstartup.statusexecuting)
        Finally
            ' Reopens the ports for the following tests whatever the outcome.
            initialiseports()
        End Try
    End Sub

    <Fact>
    Public Sub AMeasurementFailsWhenTheControllerGivesNoVersion()
        D2XX_mod.FT_Close(ftdi_pol_handle)
        Try
            ' ThreadTaskMeasure is run directly rather than through start, so its status can be
            ' checked as soon as it returns.
            Call New Screens().Popup(0).Run(Sub() digipolmeasure.ThreadTaskMeasure())
            Assert.Equal(classThreadPolMeasure.STATUSES.failed, digipolmeasure.status)
        Finally
            initialiseports()
        End Try
    End Sub

    <Fact>
    Public Sub AMeasurementStartedAgainIsNotSeenFinishedBeforeItRuns()
        Read(classThreadFullRead.readtypes.measurement)
        ' Right after a finished read, start must already have moved the status off finished.
        ' Otherwise a waiter would take the old finished state as the new one.
        digipolmeasure.start()
        Assert.NotEqual(classThreadPolMeasure.STATUSES.finished, digipolmeasure.status)
        WaitFor(Function() digipolmeasure.status = classThreadPolMeasure.STATUSES.finished)
    End Sub

    <Fact>
    Public Sub TheServiceToolsStopWhenToldWhileTheyWaitForAReadToCancel()
        ' Each tool is late-bound through Object. A read is started, the tool requests its cancel,
        ' and setting finish while the tool waits for that cancel must bring it to finished.
        For Each tool As Object In New Object() {trdDigiPolAlign, trdDigiPotAlign, trdDigiExercise}
            StartRead(classThreadFullRead.readtypes.measurement)
            tool.start()
            WaitFor(Function() digipolfullread.cancel)
            tool.finish = True
            WaitFor(Function() tool.status.ToString() = "finished")
        Next
    End Sub

End Class
