Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports ADP600
Imports ADP600.modpolarimeter

''' <summary>
''' The screens the Method and Service buttons lead to, worked as a user works them (Screens
''' answers the dialogs each touch opens), on the instrument as the measurement display finds it.
''' </summary>
<Collection("database")>
Public Class ServiceScreenTests
    Implements IClassFixture(Of InstrumentFixture)

    ''' <summary>
    ''' Folder the inspection and drift reports are written to. Tests that expect exactly one report
    ''' delete it first, so `Single` finds only the report of that run.
    ''' </summary>
    Private Const REPORTS As String = "\SDMemory\ADP600\Reports"
    ''' <summary>
    ''' Folder the usage export writes its CSV to. The usage tests create it before the screens run
    ''' and delete it in `Finally`, so no file is left for the next test.
    ''' </summary>
    Private Const STICK As String = "\USB Disk"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor resets the shared program
    ''' state before every test, including each case of the theory.
    ''' </summary>
    Public Sub New(ByVal fixture As InstrumentFixture)
        ' Numbers are typed digit by digit from strings such as "0.5" and from `ToString("0.00")`,
        ' so the decimal separator must be a dot whatever the machine culture is.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        ' Every simulated reading comes from this file. The asserted results follow from it: with
        ' multiplier 2 the average is 2 × 12.345 = 24.69, and the drift test expects 12.345
        ' itself.
        File.WriteAllText("\SDMemory\ADP600\Simulator\sample.txt", "12.345")
        ' Clears any request a previous test left for the menus to fall back to the measurement
        ' display, so each chain of answers meets the screens in the order it expects.
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        ' No user is left logged in, so a guarded menu asks for the PIN. The usage test depends on
        ' this with its `Pin` answer.
        users.logoutuser()
        ' The packing preset starts the settings afresh; the lamp stays warm here.
        config.service.lamponwarmupvissecs = 0
    End Sub

    ''' <summary>
    ''' Read on the display, waited for until the display has taken in how it ended.
    ''' </summary>
    Private Shared Sub Read(ByVal f As frmMeasurementDisplay)
        ' The touch returns once the read has started. The private `reading` flag then stays true
        ' until the display has taken in the outcome.
        Touch(f, "picRead")
        ' `WaitFor` pumps the message loop so the display keeps working. Its waiting flag stops
        ' `Screens` closing the display as unanswered during a read of up to 120 s.
        Screens.WaitFor(Function() Not CBool(Field(f, "reading")), 120)
    End Sub

    ''' <summary>
    ''' A touch (down, up and click) on a control of the form, at x; found by its field, as not
    ''' every screen names its controls.
    ''' </summary>
    Private Shared Sub Touch(ByVal form As Form, ByVal name As String, Optional ByVal x As Integer = 10)
        ' Unlike `Screens.Tap`, which searches by the control's `Name`, this finds the control
        ' through the form's member, so unnamed designer controls are reachable.
        Dim c As Control = Find(form, name)
        ' Only x varies and y stays at 10, so a test can hit the right-hand side of a wide item.
        ' For example, x = 440 steps the multiplier from 2.7 to 3 and adds one scan.
        Dim args As New MouseEventArgs(MouseButtons.Left, 1, x, 10, 0)
        For Each handler As String In New String() {"OnMouseDown", "OnMouseUp", "OnClick"}
            ' An earlier handler may close the screen or hide the control. Then the remaining
            ' events are not sent, for instance no `Click` after a `MouseUp` that closed the form.
            If c.IsDisposed Or Not c.Visible Then Exit For
            GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {args})
        Next
    End Sub

    ''' <summary>
    ''' VB exposes `WithEvents` control fields as properties, which is why `GetProperty` finds them.
    ''' A wrong name gives `Nothing` and the `GetValue` call throws.
    ''' </summary>
    Private Shared Function Find(ByVal form As Form, ByVal name As String) As Control
        Return CType(form.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Control)
    End Function

    ''' <summary>
    ''' Reads a private instance field only. A public field or a misspelled name makes `GetField`
    ''' return `Nothing`, and the call throws.
    ''' </summary>
    Private Shared Function Field(ByVal form As Form, ByVal name As String) As Object
        Return form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Private Shared Function Query(ByVal database As String, ByVal sql As String) As String
        ' Takes the first cell of the first row for the query on that database file. The asserts
        ' therefore compare text such as "0" or "4500", not numbers.
        Return ResultsTests.Rows(sql, "\SDMemory\ADP600\Databases\" & database)(0)(0)
    End Function

    <Fact>
    Public Sub TheMethodEditorsChangesReachTheNextReading()
        ' The selected method starts from angular scale, multiplier 1 and one scan, so each edit
        ' made on the screens shows up as a change in the asserts below.
        methods.selected = methods.findindex("normal")
        methods.selectedmethod.scale = "angular (°a)"
        methods.selectedmethod.multi = 1
        methods.selectedmethod.scans = 1
        Dim failed As String = Nothing
        Using display As New frmMeasurementDisplay
            ' Each `Touch` that opens a screen blocks until that screen closes. So `Read` runs
            ' only after every method editor below has been answered and closed, and it uses the
            ' edited method.
            Call New Screens().Answer(Of frmMeasurementDisplay)(Sub(f)
                                                                    Touch(f, "picMethod")
                                                                    Read(f)
                                                                    ' The display's last error text is kept and later
                                                                    ' asserted empty, so a failed read shows up even
                                                                    ' when the numbers happen to match.
                                                                    failed = CStr(Field(f, "lasterror"))
                                                                    Touch(f, "picQuit")
                                                                End Sub) _
                .Answer(Of frmMenuSetupMethodItem)(Sub(f)
                                                       ' Tube length "Other..." typed in, one scan more, then the advanced items.
                                                       Touch(f, "picMenu2")
                                                       ' Touched at x = 440, the right-hand side, which
                                                       ' raises scans from 1 to 2 as asserted below.
                                                       Touch(f, "picMenu5", 440)
                                                       ' Opens the advanced editor, answered after
                                                       ' `Item(2)` and `Number("50")`, which serve the tube
                                                       ' length list that `picMenu2` opened.
                                                       Touch(f, "picMenu6")
                                                       Touch(f, "picQuit")
                                                   End Sub).Item(2).Number("50") _
                .Answer(Of frmMenuSetupMethodItemAdvanced)(Sub(f)
                                                               ' A limit added; temperature stability of 5 degC over 3 readings; multiplier 2.
                                                               Touch(f, "picMenu0")
                                                               ' Opens the stability list. `Item(2)` picks the
                                                               ' temperature mode, and the next two number entries
                                                               ' take 5 and 3.
                                                               Touch(f, "picMenu1")
                                                               ' Opens the multiplier entry, answered by the last
                                                               ' `Number("2")`.
                                                               Touch(f, "picMenu2")
                                                               Touch(f, "picQuit")
                                                           End Sub) _
                .Answer(Of frm_UIListDialog)(Sub(f) Touch(f, "picOptA")) _
                .Answer(Of frmMenuSetupMethodItemAdvancedLimit)(Sub(f)
                                                                    Touch(f, "picMenu1")
                                                                    Touch(f, "picMenu2")
                                                                    Touch(f, "picQuit")
                                                                End Sub).Number("50-").Number("50") _
                .Answer(Of frm_UIListDialog)(Sub(f) Touch(f, "picQuit")) _
                .Item(2).Number("5").Number("3").Number("2") _
                .Run(Sub() display.ShowDialog())
        End Using

        Assert.Equal("", failed)
        ' The same shared method object the screens edited, so the asserts below see the changes
        ' made on screen.
        Dim method As classmethods.classmethod = methods.selectedmethod
        Assert.Equal(50.0F, method.tubelength)
        Assert.Equal(2S, method.scans)
        Assert.Equal(2.0F, method.multi)
        Assert.Equal(-50.0, method.limits.items(0).lower)
        Assert.Equal(50.0, method.limits.items(0).upper)
        Assert.Equal(CInt(STABILITYMODES.temp), method.stability.mode)
        Assert.Equal(5.0, method.stability.value)
        Assert.Equal(3, method.stability.noof)
        ' Saved, and read with the new multiplier and scans.
        Dim saved As New classmethods
        ' A fresh collection loaded from storage. `different` returning false shows the edits were
        ' saved, not only held in memory.
        saved.load()
        Assert.False(saved.items(methods.selected).different(method))
        ' Two scans give two source readings. Multiplier 2 doubles the simulated 12.345 to 24.69.
        Assert.Equal(2, result.source.Count)
        Assert.Equal(24.69, result.average.reading, 2)
    End Sub

    ''' <summary>
    ''' Right on a multiplier between the half steps takes it up to the next half: 2.7 to 3.
    ''' </summary>
    <Fact>
    Public Sub TheMultiplierStepsToTheNextHalf()
        ' The advanced editor works on the shared `methodtoedit`, so a method assigned here is the
        ' one it shows and changes.
        methodtoedit = New classmethods.classmethod With {.scale = "angular (°a)", .multi = 2.7F}
        ' The editor is shown alone, as the program's own instance from `Shown`, without the
        ' method item screen in front of it.
        Call New Screens().Answer(Of frmMenuSetupMethodItemAdvanced)(Sub(f)
                                                                         Touch(f, "picMenu2", 440)
                                                                         Touch(f, "picQuit")
                                                                     End Sub).Run(Sub() Screens.Shown(Of frmMenuSetupMethodItemAdvanced).ShowDialog())
        Assert.Equal(3.0F, methodtoedit.multi)
    End Sub

    <Fact>
    Public Sub TheConcentrationEnteredReachesTheSpecificRotationRead()
        ' Specific rotation scale with multiplier 1 and one scan, so the result depends only on
        ' the sample and the concentration typed.
        methods.selected = methods.findindex("normal")
        methods.selectedmethod.scale = "specific rotation"
        methods.selectedmethod.tubelength = 100
        methods.selectedmethod.multi = 1
        methods.selectedmethod.scans = 1
        Using display As New frmMeasurementDisplay
            Call New Screens().Answer(Of frmMeasurementDisplay)(Sub(f)
                                                                    Touch(f, "picMethod")
                                                                    Read(f)
                                                                    Touch(f, "picQuit")
                                                                End Sub) _
                .Answer(Of frmMenuSetupMethodItem)(Sub(f)
                                                       Touch(f, "picMenu6")
                                                       Touch(f, "picQuit")
                                                   End Sub) _
                .Answer(Of frmMenuSetupMethodItemAdvanced)(Sub(f)
                                                               ' Under this scale the same advanced slot takes the
                                                               ' entry answered with "5". The asserted result
                                                               ' divides by that 5 %.
                                                               Touch(f, "picMenu2")
                                                               Touch(f, "picQuit")
                                                           End Sub).Number("5") _
                .Run(Sub() display.ShowDialog())
        End Using
        ' 12.345 / (5 % x 1 dm)
        Assert.Equal(246.9, result.average.reading, 1)
    End Sub

    <Fact>
    Public Sub TheDisplayMarksAReadingOutsideItsMethodsLimit()
        ' Resolution 0 and a single limit on parameter 0 from -50 upward. The upper bound is set
        ' inside the read loop.
        methods.selected = methods.findindex("normal")
        methods.selectedmethod.scale = "angular (°a)"
        methods.selectedmethod.multi = 1
        methods.selectedmethod.scans = 1
        methods.selectedmethod.resol = 0
        ' The same limit object is kept in the method's list, so changing `upper` below changes
        ' the limit the display checks.
        Dim limit As New classmethods.classmethod.classlimits.classlimititem With {.parameter = 0, .lower = -50}
        methods.selectedmethod.limits.items.Clear()
        methods.selectedmethod.limits.items.Add(limit)
        Dim lines As New List(Of String)
        Using display As New frmMeasurementDisplay
            Call New Screens().Answer(Of frmMeasurementDisplay)(Sub(f)
                                                                    ' The reading's line, read inside the limit and then outside it.
                                                                    For Each upper As Double In {50, 10}
                                                                        ' 12.345 is inside -50 to 50, but above an upper
                                                                        ' bound of 10, so the second read falls outside.
                                                                        limit.upper = upper
                                                                        Read(f)
                                                                        ' `Find` returns the control, whose image holds the
                                                                        ' drawn reading. Rows 106 to 159 across its full
                                                                        ' width are compared as ARGB values between the two
                                                                        ' reads.
                                                                        Dim bm As Drawing.Bitmap = CType(Find(f, "picResult"), PictureBox).Image
                                                                        lines.Add(String.Join(",", From y In Enumerable.Range(106, 54), x In Enumerable.Range(0, bm.Width) Select bm.GetPixel(x, y).ToArgb()))
                                                                    Next
                                                                    Touch(f, "picQuit")
                                                                End Sub).Run(Sub() display.ShowDialog())
        End Using
        ' The shared method keeps no limit for later tests. This runs before the assert, so it
        ' also runs when the lines differ.
        methods.selectedmethod.limits.items.Clear()
        ' The line must be drawn differently once the reading leaves the limit.
        Assert.NotEqual(lines(0), lines(1))
    End Sub

    <Fact>
    Public Sub ServiceSettingsAreStoredAndTheInstrumentDetailsOpenBehindTheirCode()
        ' The `Number` and `Item` answers that follow fill, in the order the menus below open
        ' them, each entry and list. An empty `Number` keeps the value shown, so only the values
        ' typed change stored settings.
        Call New Screens().Answer(Of frmMenuServiceSettings)(
            Sub(f)
                ' Opens the first run of entries; together with the next touch this accounts for
                ' the typed values 2, 4500 and 500 among the kept ones.
                Touch(f, "picMenu5")
                Touch(f, "picMenu4")
                ' The hidden code on the keypad opens the instrument details.
                For Each k As Keys In New Keys() {Keys.D9, Keys.D4, Keys.D1, Keys.D8}
                    ' The key events go to the form itself, down then up for each key, as the
                    ' keypad would send them.
                    GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New KeyEventArgs(k)})
                    GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New KeyEventArgs(k)})
                Next
                ' Autocalibration off; the startup lock chosen but not confirmed.
                Touch(f, "picMenu1")
                ' The list this opens is answered by `Item(1)`, and its confirmation popup by
                ' option 1, so the startup lock stays "0".
                Touch(f, "picMenu3")
                Touch(f, "picQuit")
            End Sub) _
            .Number("2").Number("").Number("").Number("").Number("4500").Number("").Number("").Number("").Number("500").Number("") _
            .Item(0).Item(0).Item(2).Item(0).Item(0).Item(0).Item(0).Item(0).Item(0).Number("600").Number("0").Number("").Text("") _
            .Answer(Of frmMenuServiceSettingsInstr)(Sub(f)
                                                        ' Opens the text entry for the instrument's serial
                                                        ' number. `Text` clears what it shows before typing
                                                        ' the new one.
                                                        Touch(f, "picMenu0")
                                                        Touch(f, "picQuit")
                                                    End Sub).Text("PY4242") _
            .Item(0).Item(1).Popup(1) _
            .Run(Sub() Screens.Shown(Of frmMenuServiceSettings).ShowDialog())

        ' Values are read back from the database files, which shows the screens stored them rather
        ' than only changing memory.
        Assert.Equal("0", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_autocalib'"))
        ' The in-memory optics setting must follow the stored autocalibration off.
        Assert.Equal(enumautozero.off, optics.autozero)
        Assert.Equal("0", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_startuplock'"))
        Assert.Equal("4500", Query("sensor.sdf", "SELECT value FROM config WHERE lookup='motorphasepol'"))
        Assert.Equal("2", Query("sensor.sdf", "SELECT value FROM config WHERE lookup='measset_stepavg'"))
        Assert.Equal("500", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_usagemaxqty'"))
        Assert.Equal("1", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_recordrawdata'"))
        Assert.Equal("600", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_lampidleoffsecs'"))
        Assert.Equal("PY4242", Query("instrument.sdf", "SELECT value FROM information WHERE lookup='serialno'"))
        ' The controller's in-memory value must match the one stored in sensor.sdf.
        Assert.Equal(4500, digipol.motorphasepol)
    End Sub

    <Fact>
    Public Sub AnotherModelsFiltersRead()
        Dim failed As String = Nothing
        ' The same answer is used twice: `picMenu1` opens the model text entry, and the `Text`
        ' answer after each use types the model.
        Dim model As Action(Of frmMenuServiceSettingsInstr) = Sub(f)
                                                                  Touch(f, "picMenu1")
                                                                  Touch(f, "picQuit")
                                                              End Sub
        ' The normal method is the one the display reads with; its wavelength is changed only
        ' around the read.
        methods.selected = methods.findindex("normal")
        ' An ADP640's 405 nm filter read, then the model set back.
        Using display As New frmMeasurementDisplay
            Call New Screens().Answer(model).Text("ADP640") _
                .Answer(Of frmMeasurementDisplay)(Sub(f)
                                                      ' Set right before the read so this read uses 405,
                                                      ' then put back to 589 so later tests find the
                                                      ' method as before.
                                                      methods.selectedmethod.wavelength = 405
                                                      Read(f)
                                                      failed = CStr(Field(f, "lasterror"))
                                                      methods.selectedmethod.wavelength = 589
                                                      Touch(f, "picQuit")
                                                  End Sub).Answer(model).Text("ADP610") _
                .Run(Sub()
                         ' One `Run` serves three modal screens shown in turn, because its timer
                         ' keeps answering until `show` returns. The answers are ordered screen by
                         ' screen.
                         Screens.Shown(Of frmMenuServiceSettingsInstr).ShowDialog()
                         display.ShowDialog()
                         Screens.Shown(Of frmMenuServiceSettingsInstr).ShowDialog()
                     End Sub)
        End Using
        Assert.Equal("", failed)
        Assert.Equal(405, result.method.wavelength)
    End Sub

    <Fact>
    Public Sub BothPresetsAreRecognisedOnceSetAndPackingWritesTheInspectionReport()
        If Directory.Exists(REPORTS) Then Directory.Delete(REPORTS, True)
        ' Starting at -1, the asserts fail if the answer never reaches the preset checks.
        Dim packed As Integer = -1
        Dim recognised As Integer = -1
        ' Packing, past the uncalibrated filters (none set, so none to make factory); the check
        ' sheet all passed but the fifth, then the initials and no exit. Then pre-calibration.
        Dim answers As Screens = New Screens().Answer(Of frmMenuServiceSettings)(
            Sub(f)
                Touch(f, "picMenu0")
                ' Read right after the packing preset has run. The assert expects 1 here and 0
                ' after pre-calibration.
                packed = f.checkpresetsetup()
                Touch(f, "picMenu0")
                recognised = f.checkpresetsetup()
                Touch(f, "picQuit")
            End Sub).Item(1).Popup(1)
        ' `Popup` adds to `answers` itself, so the loop queues one popup answer per inspection
        ' item. Only the fifth item (n = 4) gets option 1.
        For n As Integer = 0 To inspectioncheckitems.Length - 1
            answers.Popup(If(n = 4, 1, 0))
        Next
        answers.Text("JD").Answer(Of frm_UIPopupMessage)(Sub(f) Touch(f, "picQuit")).Popup(1).Item(0) _
            .Run(Sub() Screens.Shown(Of frmMenuServiceSettings).ShowDialog())

        Assert.Equal(1, packed)
        Assert.Equal(0, recognised)
        ' `Single` requires exactly one inspection CSV, which deleting the folder at the start
        ' ensures.
        Dim csv As String = Directory.GetFiles(REPORTS, "*_Inspection.csv").Single
        Dim lines() As String = File.ReadAllLines(csv)
        Assert.Contains("Operator,""JD""", lines)
        Assert.Contains("Checked," & inspectioncheckitems(4) & ", No", lines)
        Assert.Contains("Inspection result,FAIL", lines)
        ' The PDF report shares the CSV's base name.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.ChangeExtension(csv, ".pdf")))
        Assert.True(Directory.Exists("\SDMemory\ADP600\Databases\factory"))
    End Sub

    <Fact>
    Public Sub TheProbeScreenShowsTheControllerAndStoresItsSettingsAndConstants()
        ' Starts the Peltier controller, so the probe values shown on the screen change and can be
        ' waited for.
        tec.startstoppeltier()
        Dim typedconst As String = ""
        ' Peltier settings; the Ext Amb constant typed in, then calibrated to the temperature the
        ' probe reads without it: the neutral 20000.
        Call New Screens().Answer(Of frmMenuServiceCalibrationProbe)(
            Sub(f)
                ' Waits until the label shows channel 0's temperature in the same format, which
                ' shows the screen is displaying the controller's values.
                Screens.WaitFor(Function() Find(f, "labProbe").Text = teccontrol.tempdegc(0).ToString("0.00"))
                ' Answered by the four number entries 90, 0.5, 10 and 45. The first and last are
                ' checked as fan speed and maximum control temperature.
                Touch(f, "butPeltierSettings")
                ' The first touch picks `Item(0)` and types 21000. That value is read back before
                ' the second touch calibrates it away.
                Touch(f, "butExtAmbConst")
                typedconst = Query("sensor.sdf", "SELECT value FROM config WHERE lookup='tecprobeconst_1'")
                ' The second touch picks `Item(1)`, the calibration, whose number entry is
                ' answered with the live probe value.
                Touch(f, "butExtAmbConst")
                Touch(f, "picQuit")
            End Sub) _
            .Number("90").Number("0.5").Number("10").Number("45").Item(0).Number("21000").Item(1) _
            .Answer(Of frm_UINumberEntry)(Sub(f)
                                              ' The temperature is read when the entry opens and
                                              ' typed with two decimals, using the dot of the
                                              ' invariant culture.
                                              For Each c As Char In teccontrol.tempdegcunscaled(1).ToString("0.00")
                                                  f.presskey(c.ToString)
                                              Next
                                              f.presskey("ok")
                                          End Sub) _
            .Run(Sub() Screens.Shown(Of frmMenuServiceCalibrationProbe).ShowDialog())

        Assert.Equal("21000", typedconst)
        Assert.Equal("90", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_fanmaxspeed'"))
        Assert.Equal("45", Query("config.sdf", "SELECT value FROM config WHERE lookup='service_maxcontroltemp'"))
        ' Calibration replaces the typed 21000 with a value near 20000; the range allows for the
        ' probe's drift meanwhile.
        Assert.InRange(CInt(Query("sensor.sdf", "SELECT value FROM config WHERE lookup='tecprobeconst_1'")), 19900, 20100)
    End Sub

    <Fact>
    Public Sub TheDriftTestMeasuresFiveRunsAndWritesItsReport()
        If Directory.Exists(REPORTS) Then Directory.Delete(REPORTS, True)
        Call New Screens().Answer(Of frmMenuServiceToolsMeasureTest)(
            Sub(f)
                ' The run can take minutes. `WaitFor` holds the screen open for up to 300 s until
                ' exactly one drift PDF exists, then quits.
                Screens.WaitFor(Function() Directory.Exists(REPORTS) AndAlso Directory.GetFiles(REPORTS, "*_Drift.pdf").Length = 1, 300)
                Touch(f, "picQuit")
            End Sub).Run(Sub() Screens.Shown(Of frmMenuServiceToolsMeasureTest).ShowDialog())

        Assert.StartsWith("%PDF", File.ReadAllText(Directory.GetFiles(REPORTS, "*_Drift.pdf").Single))
        ' Ten source readings, each the simulated 12.345, so the average equals it.
        Assert.Equal(10, result.source.Count)
        Assert.Equal(12.345, result.average.reading, 3)
    End Sub

    <Theory>
    <InlineData("12.345", classThreadPolPotAlign.statuses.finished, "Pot and polariser alignment complete.")>
    <InlineData("12.345 0.5", classThreadPolPotAlign.statuses.err, "An error occured, please try again.")>
    Public Sub ThePolAndPotAlignmentRunsItsThreeStepsThroughTheController(ByVal sample As String, ByVal ending As classThreadPolPotAlign.statuses, ByVal expected As String)
        Dim message As String = ""
        ' Overrides the sample the constructor wrote. The constructor writes "12.345" again before
        ' the next case.
        File.WriteAllText("\SDMemory\ADP600\Simulator\sample.txt", sample)
        Call New Screens().Answer(Of frmMenuServiceToolsPolPotalign)(
            Sub(f)
                ' Each of the three steps is waited for until its status is reached and `picNext`
                ' is visible, then `picNext` is touched to go on.
                For Each waitingfor As classThreadPolPotAlign.statuses In New classThreadPolPotAlign.statuses() {classThreadPolPotAlign.statuses.confirmready, classThreadPolPotAlign.statuses.waitingpotdiscon, classThreadPolPotAlign.statuses.waitingpotcon}
                    ' A sample too dark for the optical null ends the run before the last step.
                    Screens.WaitFor(Function() (trdDigiPolPotAlign.status = waitingfor AndAlso Find(f, "picNext").Visible) OrElse trdDigiPolPotAlign.status = ending, 120)
                    ' When the run ends early, the remaining steps are skipped and the final popup
                    ' is answered next.
                    If trdDigiPolPotAlign.status = ending Then Exit For
                    Touch(f, "picNext")
                Next
            End Sub) _
            .Answer(Of frm_UIPopupMessage)(Sub(f)
                                              ' The popup's text is held in the shared `msgpopup`,
                                              ' so it is read before the popup closes.
                                              message = msgpopup.message
                                              Touch(f, "picQuit")
                                          End Sub) _
            .Run(Sub() Screens.Shown(Of frmMenuServiceToolsPolPotalign).ShowDialog())

        Assert.Equal(ending, trdDigiPolPotAlign.status)
        Assert.Equal(expected, message)
    End Sub

    <Fact>
    Public Sub InstrumentUsageShowsExportsAndResetsTheStoredHistogram()
        ' Seeds the histogram: the +12 bin holds 150, the -30 bin 40, and every other bin 0.
        ResultsTests.Execute("UPDATE readings SET value=CASE parameter WHEN 'range+12' THEN 150 WHEN 'range-30' THEN 40 ELSE 0 END", "\SDMemory\ADP600\Databases\STATS.SDF")
        ' The lifetime count before the reset, to show the reset adds the cleared bin to it.
        Dim lifetime As Long = CLng(Query("STATS.SDF", "SELECT value FROM lifetimereadings WHERE parameter='range+12'"))
        Directory.CreateDirectory(STICK)
        Try
            ' From the standby screen's maintenance menu, after the administrator's PIN.
            Using menu As New frmMenuMaintenanceService With {.standbymode = True}
                ' `picUsage` asks for the PIN, answered by "000", before the wear screen opens.
                Call New Screens().Answer(Of frmMenuMaintenanceService)(Sub(f)
                                                                            Touch(f, "picUsage")
                                                                            Touch(f, "picQuit")
                                                                        End Sub).Pin("000") _
                    .Answer(Of frmMenuServiceToolsRecordserviceWear)(Sub(f)
                                                                         ' Export and reset each ask through a popup, both
                                                                         ' answered with the first option.
                                                                         Touch(f, "picExportToUSB")
                                                                         Touch(f, "picResetUsage")
                                                                         Touch(f, "picQuit")
                                                                     End Sub).Popup(0).Popup(0) _
                    .Run(Sub() menu.ShowDialog())
            End Using
            ' One usage CSV on the export folder, with one line per bin holding the bin and its
            ' count.
            Dim lines() As String = File.ReadAllLines(Directory.GetFiles(STICK, "*_usage.csv").Single)
            Assert.Contains("12,150", lines)
            Assert.Contains("-30,40", lines)
            Assert.Contains("0,0", lines)
        Finally
            Directory.Delete(STICK, True)
        End Try
        ' After the reset every bin is 0. The +12 bin's 150 has moved to its lifetime count.
        Assert.Equal("0", Query("STATS.SDF", "SELECT MAX(value) FROM readings"))
        Assert.Equal(lifetime + 150, CLng(Query("STATS.SDF", "SELECT value FROM lifetimereadings WHERE parameter='range+12'")))
    End Sub

    <Fact>
    Public Sub InstrumentUsageUnreadStillDrawsAndExportsEveryBin()
        Dim stats As String = "\SDMemory\ADP600\Databases\STATS.SDF"
        ' With the file moved away the usage data cannot be read, so the screen first shows its
        ' message popup.
        File.Move(stats, stats & ".away")
        Directory.CreateDirectory(STICK)
        Try
            ' The usage data that cannot be read: the message, then the chart and the export.
            Using usage As New frmMenuServiceToolsRecordserviceWear
                Call New Screens().Answer(Of frm_UIPopupMessage)(Sub(f) Touch(f, "picQuit")).Answer(Of frmMenuServiceToolsRecordserviceWear)(
                    Sub(f)
                        Using bm As New Drawing.Bitmap(f.Width, f.Height), g As Drawing.Graphics = Drawing.Graphics.FromImage(bm)
                            ' Paints the form into a bitmap, so the chart is drawn with no data
                            ' read. An exception there fails the test through the answer's
                            ' failure.
                            GetType(Control).GetMethod("OnPaint", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New PaintEventArgs(g, f.ClientRectangle)})
                        End Using
                        Touch(f, "picExportToUSB")
                        Touch(f, "picQuit")
                    End Sub).Popup(0).Run(Sub() usage.ShowDialog())
            End Using
            ' Even unread, a line is exported for the 90 bin, with count 0.
            Assert.Contains("90,0", File.ReadAllLines(Directory.GetFiles(STICK, "*_usage.csv").Single))
        Finally
            ' Moved back in `Finally`, so later tests find the statistics file in place.
            File.Move(stats & ".away", stats)
            Directory.Delete(STICK, True)
        End Try
    End Sub

End Class
