Imports System.Data.SqlServerCe
Imports System.Globalization
Imports System.Threading
Imports Xunit
Imports ADP600
Imports ADP600.modpolarimeter

''' <summary>
''' The instrument as the measurement display finds it: English texts, loaded at power-up as a new
''' one (starting users, low protection, nobody logged in, no calibration, CFR enabled), the controller and the
''' reader on their ports, the lamp on and warm.
''' </summary>
Public Class InstrumentFixture
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds this fixture once and shares it across every ResultsTests test. It brings the
    ''' instrument up as a power-up would.
    ''' </summary>
    Public Sub New()
        ' With the invariant culture, numbers format with a decimal point in the stored results,
        ' the files and the printouts.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        lang.loadbasicenglish()
        instrument.softwareinfo.CollectData()
        ' Showing the power-up loading form runs the program's own start-up loading. The Using
        ' block disposes the form afterwards.
        Using loading As New frmPowerUpLoading
            loading.ShowDialog()
        End Using
        ' What a new instrument has: the starting users at low protection, and no calibration.
        users.pinlength = 3
        users.initialisemembers()
        users.initialise()
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "")
        ' The calibration rows are cleared before newcalib.load, so the calibration held in memory
        ' matches the empty table.
        SQL.Delete_All("calibration")
        SQL.DB_Open(False)
        optics.newcalib.load()
        instrument.cfrenabled = 1
        ' The controller and reader serial numbers come from ControllerFixture, so initialiseports
        ' finds both devices.
        instrument.ftdipolserialno = ControllerFixture.Serial(0)
        instrument.ftdirfidserialno = ControllerFixture.Serial(1)
        ' With a warm-up time of zero, the lamp counts as warm as soon as it is switched on.
        config.service.lamponwarmupvissecs = 0
        initialiseports()
        digipol.LampOffOn(1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Both serial ports are closed once every test in the class has run.
        ftdi_closeserialports(True, True)
    End Sub
End Class

''' <summary>
''' The saved results: a reading kept and listed, opened, printed, exported, deleted and signed,
''' with the filter, deletion, capacity and signature rules, and what the system log records.
''' </summary>
<Collection("database")>
Public Class ResultsTests
    Implements IClassFixture(Of InstrumentFixture)

    Friend Const RESULTSDB As String = "\SDMemory\ADP600\Databases\results.sdf"
    Private Const SYSLOGDB As String = "\SDMemory\ADP600\Databases\syslog.sdf"
    Private Const STICK As String = "\USB Disk"

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts with no saved results,
    ''' reloaded users at low protection, nobody logged in, no log printer, and no pending quit to
    ''' the display.
    ''' </summary>
    Public Sub New(ByVal fixture As InstrumentFixture)
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        modpolarimeter.result.clearall()
        users.loadfromdatabase()
        UsersTests.Protect(classusers.protectionlevels.low)
        users.logoutuser()
        config.record.logprinter = printertypes.none
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
    End Sub

    ''' <summary>
    ''' A measurement of one scan reading value, kept as the display keeps a finished one.
    ''' </summary>
    Private Shared Function Saved(ByVal value As Double, Optional ByVal user As String = "-", Optional ByVal daysago As Integer = 0) As classresult
        ' The result takes the selected method, seven equation constants all zero, and the given
        ' user.
        Dim r As New classresult(methods.selectedmethod, New Double(6) {}, "-", user)
        Dim s As New classresult.classreading
        s.reading = value
        s.numformat = &H33
        s.temp(0) = 20
        r.source.Add(s)
        r.readtype = resultreadtypes.measurement
        ' calcaverage turns the single reading into the average that is stored and listed.
        r.calcaverage(False, True, True)
        ' The date is moved back by daysago, and the display date text is rewritten from it so the
        ' two agree.
        r.average.datenum = r.average.datenum.AddDays(-daysago)
        r.average.vdate = r.average.datenum.ToString(config.datetime.dateformatstring(0))
        Assert.True(r.savetodatabase())
        Return r
    End Function

    ''' <summary>
    ''' Rows opens its own connection, apart from SQL's shared one. Each value becomes invariant
    ''' text; Convert.ToString turns a database null into an empty string.
    ''' </summary>
    Friend Shared Function Rows(ByVal sqltext As String, Optional ByVal db As String = RESULTSDB) As List(Of String())
        Dim found As New List(Of String())
        Using conn As New SqlCeConnection("Data Source=" & db & ";")
            conn.Open()
            Using cmd As New SqlCeCommand(sqltext, conn)
                Using reader As SqlCeDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        Dim row(reader.FieldCount - 1) As String
                        For n As Integer = 0 To reader.FieldCount - 1
                            row(n) = Convert.ToString(reader.GetValue(n), CultureInfo.InvariantCulture)
                        Next
                        found.Add(row)
                    Loop
                End Using
            End Using
        End Using
        Return found
    End Function

    Friend Shared Sub Execute(ByVal sqltext As String, Optional ByVal db As String = RESULTSDB)
        Using conn As New SqlCeConnection("Data Source=" & db & ";")
            conn.Open()
            Using cmd As New SqlCeCommand(sqltext, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Shared Function LogHas(ByVal text As String) As Boolean
        ' Single quotes are doubled for the SQL literal, and % on both sides makes this a
        ' substring match. A % or _ inside text still acts as a wildcard.
        Return Rows("SELECT i FROM syslog WHERE text LIKE '%" & text.Replace("'", "''") & "%'", SYSLOGDB).Count > 0
    End Function

    <Fact>
    Public Sub AFinishedReadingIsSavedListedOpenedAndPrinted()
        IO.Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        ' The simulator reads from this file. The reading is later checked to lie between 12.3 and
        ' 12.4.
        IO.File.WriteAllText("\SDMemory\ADP600\Simulator\sample.txt", "12.345" & vbLf)
        ' Old printer output is removed, so the text checked below holds only this print.
        ' File.Delete raises no error when the file is missing.
        IO.File.Delete("\SDMemory\ADP600\Printer\usbprinter.txt")
        config.record.logprinter = printertypes.usb
        Dim opened As classresult = Nothing
        Using display As New frmMeasurementDisplay
            ' Each Answer acts on its form when that form is shown, in the order given. The pin
            ' answers the login asked for on opening the results.
            Call New Screens().Answer(Of frmMeasurementDisplay)(
                Sub(f)
                    Screens.Tap(f, "picRead")
                    ' Opening the results before the save has finished would find nothing, so the
                    ' test waits for the saved count to reach 1.
                    Screens.WaitFor(Function() modpolarimeter.result.noofsavedresults() = 1)
                    Screens.Tap(f, "picResults")
                    Screens.Tap(f, "picQuit")
                End Sub) _
            .Pin("123") _
            .Answer(Of frmMenuDataSaved)(Sub(f)
                                             ' A tap at 20, 20 on the list picks its first row.
                                             Screens.Tap(f, "picList", 20, 20)
                                             Screens.Tap(f, "picQuit")
                                         End Sub) _
            .Answer(Of frmMenuDataSavedResult)(Sub(f)
                                                   ' The list screen's loadeditem is the result that
                                                   ' was opened, kept for the checks after the screens
                                                   ' close.
                                                   opened = Screens.Shown(Of frmMenuDataSaved).loadeditem
                                                   Screens.Tap(f, "picPrint")
                                                   Screens.Tap(f, "picQuit")
                                               End Sub) _
            .Run(Sub() display.ShowDialog())
        End Using

        ' Kept once, as the reading the display showed; needshistorysave marks it done.
        Assert.Equal(classresult.resultsavedstates.needshistorysave, CType(modpolarimeter.result.saved, classresult.resultsavedstates))
        Assert.Equal(1L, modpolarimeter.result.noofsavedresults())
        ' Pin 123 logged in the operator.
        Assert.Equal("operator", users.loggedinuser.name)
        Dim reading As String = formatreading(modpolarimeter.result.average.reading, modpolarimeter.result.average.numformat)
        ' The readings are compared as formatted text, which is how the display and the list show
        ' them.
        Assert.Equal(reading, formatreading(opened.average.reading, opened.average.numformat))
        Assert.InRange(opened.average.reading, 12.3, 12.4)
        Assert.Equal(instrument.serialno, opened.serialno)
        ' The printout: the instrument block, then the reading, and a form feed.
        Dim printed As String = IO.File.ReadAllText("\SDMemory\ADP600\Printer\usbprinter.txt", Text.Encoding.GetEncoding(28591))
        Assert.Contains("Serial no.:", printed)
        Assert.Matches("Reading:\s+" & Text.RegularExpressions.Regex.Escape(reading) & vbCrLf, printed)
        ' ChrW(12) is the form feed that ends the printout.
        Assert.EndsWith(ChrW(12), printed)
    End Sub

    ''' <summary>
    ''' The logged-in user signs the result shown (loaded as the list loads it): logs in again with
    ''' pin, then the answers given.
    ''' </summary>
    Private Shared Sub Sign(ByVal r As classresult, ByVal pin As String, ByVal answers As Screens)
        ' The result is reloaded from the database, as the list loads it, so each signature starts
        ' from what is stored.
        Dim shown As New classresult
        Assert.True(shown.loadfromdatabase(r.i, True))
        Screens.Shown(Of frmMenuDataSaved).loadeditem = shown
        Call New Screens().Answer(Of frmMenuDataSavedResultSignatures)(Sub(f)
                                                                           Screens.Tap(f, "picSign")
                                                                           Screens.Tap(f, "picQuit")
                                                                       End Sub) _
            .Pin(pin).Then(answers) _
            .Run(Sub() Screens.Shown(Of frmMenuDataSavedResultSignatures).ShowDialog())
    End Sub

    Private Shared Function Signature(ByVal r As classresult, ByVal role As String) As String
        ' The four signature columns of a role are joined by "|": result, name, type, comment. In
        ' these tests, popup option 0 gives result 2, option 1 gives result 1, and unsigned is 0.
        Return String.Join("|", Rows("SELECT " & role & "result, " & role & ", " & role & "type, " & role & "comment FROM results WHERE i=" & r.i)(0))
    End Function

    <Fact>
    Public Sub SubmitterReviewerAndApproverSignInTurn()
        Dim r As classresult = Saved(7.5)
        config.record.logprinter = printertypes.usb
        ' With a USB log printer and printing after signing on, only the approver's signature
        ' produces a printout. The file is still absent after the reviewer has signed.
        config.record.logrecordaftersign = 1
        IO.File.Delete("\SDMemory\ADP600\Printer\usbprinter.txt")
        users.loginuser(users.findname("operator"))
        Sign(r, "123", New Screens().Popup(0).Text("Checked"))
        Assert.Equal("2|Operator|operator|Checked", Signature(r, "submitter"))
        Assert.Equal("0", Signature(r, "reviewer").Split("|"c)(0))
        users.loginuser(users.findname("calibrator", True))
        Sign(r, "355", New Screens().Popup(1).Text("Too high"))
        Assert.Equal("1|Calibrator|calibrator|Too high", Signature(r, "reviewer"))
        Assert.False(IO.File.Exists("\SDMemory\ADP600\Printer\usbprinter.txt"))
        ' The approver's signature prints the modpolarimeter.result.
        users.loginuser(users.findname("administrator"))
        Sign(r, "000", New Screens().Popup(0).Text("Released"))
        Assert.Equal("2|Administrator|administrator|Released", Signature(r, "approver"))
        Assert.Equal("2|Operator|operator|Checked", Signature(r, "submitter"))
        Assert.Matches("Approver:\s+pass", IO.File.ReadAllText("\SDMemory\ADP600\Printer\usbprinter.txt"))
    End Sub

    <Fact>
    Public Sub AnApproverSignsForEmptyLowerSlotsAndOnlyTheSameUserMaySign()
        Dim r As classresult = Saved(7.5)
        users.loginuser(users.findname("operator"))
        ' Someone else at the re-login: nothing is signed and the operator stays logged in.
        Sign(r, "000", New Screens().Answer(Of frm_UIPopupMessage)(Sub(f) Screens.Tap(f, "picQuit")))
        Assert.Equal(users.findname("operator"), users.loggedin)
        Assert.Equal("0", Signature(r, "submitter").Split("|"c)(0))
        ' The approver is warned that the empty slots take the same signature; No signs nothing.
        users.loginuser(users.findname("administrator"))
        ' Answering the warning with option 1 leaves every slot unsigned.
        Sign(r, "000", New Screens().Popup(1))
        Assert.Equal("0", Signature(r, "approver").Split("|"c)(0))
        ' The first popup accepts the warning and the second picks result 2. The same signature
        ' then fills all three empty slots.
        Sign(r, "000", New Screens().Popup(0).Popup(0).Text("All in one"))
        For Each role As String In New String() {"submitter", "reviewer", "approver"}
            Assert.Equal("2|Administrator|administrator|All in one", Signature(r, role))
        Next
    End Sub

    <Fact>
    Public Sub ListedResultsGoToTheStickAsCsvAndXmlAndAreMarkedExported()
        Saved(10.5)
        Saved(-3.25)
        IO.Directory.CreateDirectory(STICK)
        Try
            ' The two option menus are answered with items 0 and 1, each confirmed. Afterwards the
            ' stick holds exactly one CSV file and one XML file.
            Call New Screens().Answer(Of frmMenuDataSaved)(
                Sub(f)
                    Screens.Tap(f, "picOptions")
                    Screens.Tap(f, "picOptions")
                    Screens.Tap(f, "picQuit")
                End Sub) _
            .Item(0).Popup(0).Item(1).Popup(0) _
            .Run(Sub() Screens.Shown(Of frmMenuDataSaved).ShowDialog())
            ' Single fails unless exactly one file matches.
            Dim csv() As String = IO.File.ReadAllLines(IO.Directory.GetFiles(STICK, "*_results.csv").Single)
            Assert.Equal(3, csv.Length)
            Assert.StartsWith("index,serialno,model,", csv(0))
            ' A row holding a negative reading has as many fields as the header.
            Assert.Equal(csv(0).Split(","c).Length, csv(2).Split(","c).Length)
            ' Readings are written with three decimals.
            Assert.Contains(",10.500,", csv(1))
            Assert.Contains(",-3.250,", csv(2))
            Dim xml As New Xml.XmlDocument
            xml.Load(IO.Directory.GetFiles(STICK, "*_results.xml").Single)
            Assert.Equal(2, xml.SelectNodes("/results/result").Count)
            ' After the export, no row is left unmarked.
            Assert.Equal(0, Rows("SELECT i FROM results WHERE exported<>1").Count)
            Assert.True(LogHas("Exported results marked as exported."))
            Assert.True(LogHas("_results.xml."))
        Finally
            IO.Directory.Delete(STICK, True)
        End Try
    End Sub

    <Fact>
    Public Sub OneTheListedAndAllResultsAreDeletedFromTheScreens()
        Saved(1, "anna")
        Saved(2, "anna")
        Dim keep As classresult = Saved(3, "bert")
        Saved(4, "bert")
        ' The five results get consecutive ids, so bert's are keep.i and keep.i + 1.
        Dim doomed As classresult = Saved(5, "carl")
        ' The newest is listed first: it is opened and deleted. Then the user anna's are
        ' listed and deleted.
        Call New Screens().Answer(Of frmMenuDataSaved)(
            Sub(f)
                Screens.Tap(f, "picList", 20, 20)
                Screens.Tap(f, "picOptions")
                Screens.Tap(f, "picOptions")
                Screens.Tap(f, "picQuit")
            End Sub) _
        .Answer(Of frmMenuDataSavedResult)(Sub(f) Screens.Tap(f, "picDelete")).Popup(0) _
        .Item(3).Item(0) _
        .Item(5).Popup(0) _
        .Run(Sub() Screens.Shown(Of frmMenuDataSaved).ShowDialog())
        ' Only bert's two remain: carl's was deleted from its own screen, and anna's through the
        ' list.
        Assert.Equal(New String() {keep.i.ToString, (keep.i + 1).ToString}, Rows("SELECT i FROM results ORDER BY i").Select(Function(r) r(0)))
        Assert.True(LogHas("Result " & doomed.i.ToString & " cleared from result log."))

        Call New Screens().Answer(Of frmMenuDataSaved)(
            Sub(f)
                Screens.Tap(f, "picOptions")
                Screens.Tap(f, "picQuit")
            End Sub) _
        .Item(6).Popup(0) _
        .Run(Sub() Screens.Shown(Of frmMenuDataSaved).ShowDialog())
        Assert.Equal(0L, modpolarimeter.result.noofsavedresults())
        Assert.True(LogHas("All results cleared from result log."))
    End Sub

    <Fact>
    Public Sub AtCfrOnlyExportedResultsSignedByAnApproverAreDeleted()
        ' Ids go on rising over the instrument's life: these are past 32767.
        Execute("INSERT INTO results (i, exported, approverresult) VALUES (40000, 0, 0)")
        Dim both As classresult = Saved(1)
        Dim exportedonly As classresult = Saved(2)
        Dim signedonly As classresult = Saved(3)
        ' "both" is exported and approved, "exportedonly" is only exported, and "signedonly" is
        ' only approved. The row with id 40000 is neither.
        Execute("UPDATE results SET exported=1 WHERE i IN (" & both.i & "," & exportedonly.i & ")")
        Execute("UPDATE results SET approverresult=2 WHERE i IN (" & both.i & "," & signedonly.i & ")")
        ' At cfr protection, a delete may remove only results that are both exported and signed by
        ' an approver.
        users.protectionlevel = classusers.protectionlevels.cfr
        Dim everything As New classconfig.classlogoptions.classfilteroptions
        Using pic As New Windows.Forms.PictureBox, icon As New Windows.Forms.PictureBox
            ' The filter passed in selects everything, yet only the "both" row is deleted.
            Assert.True(modpolarimeter.result.clearfiltered(pic, icon, everything))
        End Using
        Assert.Equal(New String() {"40000", exportedonly.i.ToString, signedonly.i.ToString}, Rows("SELECT i FROM results ORDER BY i").Select(Function(r) r(0)))
        ' The caller's filter is given back as it was.
        Assert.Equal(classconfig.classlogoptions.classfilteroptions.binaryoption.all, everything.exported)
        Assert.True(LogHas("Exported items cleared from result log."))

        ' One result: refused at cfr until it is exported and signed.
        Screens.Shown(Of frmMenuDataSaved).loadeditem = signedonly
        ' The popup is answered with option 0, deleteloadeditem returns False, and all three
        ' remaining results stay.
        Call New Screens().Popup(0).Run(Sub() Assert.False(Screens.Shown(Of frmMenuDataSaved).deleteloadeditem()))
        Assert.Equal(3L, modpolarimeter.result.noofsavedresults())
    End Sub

    <Fact>
    Public Sub FiltersSelectByDateUserExportAndSignatures()
        ' The apostrophe in the user name checks quoting in the filter's SQL.
        Dim old As classresult = Saved(1, "o'neil", 10)
        Saved(2, "anna", 3)
        Dim recent As classresult = Saved(3, "anna")
        Execute("UPDATE results SET exported=1, reviewerresult=1 WHERE i=" & recent.i)
        Dim f As New classconfig.classlogoptions.classfilteroptions
        Assert.Equal(3L, modpolarimeter.result.count(f))
        f.user = "o'neil"
        Assert.Equal(1L, modpolarimeter.result.count(f))
        f.user = ""
        ' Both ends of a date range count whole days.
        f.startdate = Today.AddDays(-3)
        f.enddate = Today.AddDays(-3)
        ' Three days ago alone holds only the result from three days ago.
        Assert.Equal(1L, modpolarimeter.result.count(f))
        f.enddate = Today
        ' From three days ago through today holds two results: the one from three days ago and
        ' today's.
        Assert.Equal(2L, modpolarimeter.result.count(f))
        f.startdate = Nothing
        f.enddate = Today.AddDays(-1)
        ' Up to yesterday with no start holds the results from 10 and 3 days ago.
        Assert.Equal(2L, modpolarimeter.result.count(f))
        f = New classconfig.classlogoptions.classfilteroptions
        f.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
        Assert.Equal(1L, modpolarimeter.result.count(f))
        f.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.no
        f.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.no
        f.method = methods.selectedmethod.name
        ' Unexported, not signed by a reviewer, and made with the selected method: the two results
        ' other than "recent".
        Assert.Equal(2L, modpolarimeter.result.count(f))
        f.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
        Assert.Equal(0L, modpolarimeter.result.count(f))
        ' The first date recorddates gives here is today's, written in the current date format.
        Assert.Equal(Today.ToString(config.datetime.currentdateformat), modpolarimeter.result.recorddates(True)(0))
    End Sub

    ''' <summary>
    ''' count rows with ids from first up, added in one statement.
    ''' </summary>
    Private Shared Sub Fill(ByVal table As String, ByVal db As String, ByVal count As Integer, ByVal first As Integer)
        ' Only the id column is given, so every other column takes its default. For example,
        ' Fill(.., 8999, 100000) adds ids 100000 to 108998.
        Execute("INSERT INTO " & table & " (i) WITH RECURSIVE n(k) AS (SELECT 0 UNION ALL SELECT k + 1 FROM n WHERE k < " & count - 1 & ") SELECT k + " & first & " FROM n", db)
    End Sub

    <Fact>
    Public Sub TheResultsMemoryWarnsAt9000AndIsFullAt10000()
        ' 8999 rows are still below the warning.
        Fill("results", RESULTSDB, 8999, 100000)
        Assert.False(modpolarimeter.result.capacitywarnings())
        Saved(1)
        ' Nearly full: going on (OK) saves, anything else does not.
        Dim count As Long
        ' The saved result makes 9000, which brings the nearly-full warning. Going on with option
        ' 0 returns False, meaning the save may proceed, and reports 9000 through count.
        Call New Screens().Popup(0).Run(Sub() Assert.False(modpolarimeter.result.capacitywarnings(count)))
        Assert.Equal(9000L, count)
        ' Closing the same warning with quit returns True, and nothing is saved.
        Call New Screens().Answer(Of frm_UIPopupMessage)(Sub(f) Screens.Tap(f, "picQuit")).Run(Sub() Assert.True(modpolarimeter.result.capacitywarnings()))
        Assert.True(LogHas("Saved Results approaching full message displayed."))
        Fill("results", RESULTSDB, 1000, 200000)
        ' 9000 plus 1000 makes 10000, which is full. The answer is True even with option 0.
        Call New Screens().Popup(0).Run(Sub() Assert.True(modpolarimeter.result.capacitywarnings()))
        Assert.True(LogHas("Saved Results full message displayed."))
    End Sub

    <Fact>
    Public Sub TheSystemLogWarnsAt9000IsFullAt10000AndRollsAt11000()
        syslog.clear()
        ' 8999 rows plus the filler make 9000, which brings the first warning.
        Fill("syslog", SYSLOGDB, 8999, 0)
        Assert.False(syslog.capacitywarnings())
        ' Each warning shown is an event too.
        syslog.add(classsyslog.types.information, "filler")
        Call New Screens().Popup(0).Run(Sub() Assert.False(syslog.capacitywarnings()))
        ' The warning is logged as an event too, which gives 9001.
        Assert.Equal(9001L, syslog.count(""))
        ' 9001 plus 999 makes 10000, which is full.
        Fill("syslog", SYSLOGDB, 999, 20000)
        Call New Screens().Popup(0).Run(Sub() Assert.True(syslog.capacitywarnings()))
        Assert.True(LogHas("System Log full message displayed."))
        ' At 11000 events each new one takes the place of the oldest.
        Fill("syslog", SYSLOGDB, 999, 30000)
        Assert.Equal(11000L, syslog.count(""))
        syslog.add(classsyslog.types.information, "newest")
        Assert.Equal(11000L, syslog.count(""))
        ' Id 0 was the oldest and goes. The new entry takes 30999, one past the largest id 30998.
        Assert.Equal("1", Rows("SELECT min(i) FROM syslog", SYSLOGDB)(0)(0))
        Assert.Equal("30999", Rows("SELECT i FROM syslog WHERE text='newest'", SYSLOGDB)(0)(0))
        syslog.clear()
    End Sub

    <Fact>
    Public Sub AReadTellsOfANearlyFullAndAFullSystemLog()
        syslog.clear()
        ' 9000 rows puts the log at the warning level before the first read.
        Fill("syslog", SYSLOGDB, 9000, 0)
        Dim told As New List(Of String)
        ' Each popup's first sentence is recorded, and the popup is answered with its first
        ' option.
        Dim tell As Action(Of frm_UIPopupMessage) = Sub(f)
                                                      told.Add(msgpopup.message.Split("."c)(0))
                                                      Screens.Tap(f, "picOption0")
                                                  End Sub
        Using display As New frmMeasurementDisplay
            Call New Screens().Answer(Of frmMeasurementDisplay)(Sub(f)
                                                                    Screens.Tap(f, "picRead")
                                                                    Screens.WaitFor(Function() modpolarimeter.result.noofsavedresults() = 1)
                                                                    ' Adding 1000 rows between the reads takes the log
                                                                    ' to full, so the second read brings the full
                                                                    ' message.
                                                                    Fill("syslog", SYSLOGDB, 1000, 20000)
                                                                    Screens.Tap(f, "picRead")
                                                                    Screens.WaitFor(Function() modpolarimeter.result.noofsavedresults() = 2)
                                                                    Screens.Tap(f, "picQuit")
                                                                End Sub).Answer(tell).Answer(tell).Run(Sub() display.ShowDialog())
        End Using
        Assert.Equal({"The system log is nearly full", "The system log is full"}, told)
        syslog.clear()
    End Sub

    <Fact>
    Public Sub AResultWhoseReadingDoesNotParseLoadsItsOtherFieldsInPlace()
        Saved(5, "operator")
        Execute("UPDATE results SET reading=NULL")
        Dim back As New classresult
        Assert.True(back.loadfromdatabase(CLng(Rows("SELECT i FROM results")(0)(0)), True))
        ' A reading that will not parse loads as 999999.0, while the user and the other fields
        ' still load.
        Assert.Equal(999999.0, back.average.reading)
        Assert.Equal("operator", back.user)
    End Sub

    <Fact>
    Public Sub ACopyOfAResultHasAllItsEquationConstants()
        Dim copy As New classresult(methods.selectedmethod, New Double(6) {})
        ' copycontents must bring over all seven constants.
        copy.copycontents(New classresult(methods.selectedmethod, New Double() {1, 2, 3, 4, 5, 6, 7}))
        Assert.Equal(New Double() {1, 2, 3, 4, 5, 6, 7}, copy.eqconsts)
    End Sub

    <Fact>
    Public Sub AResultIsSavedUnderACultureWithDecimalCommas()
        ' Under de-DE the decimal separator is a comma. The stored reading must still be "12.5"
        ' with a point.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Saved(12.5)
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Assert.Equal("12.5", Rows("SELECT reading FROM results")(0)(0))
    End Sub

End Class
