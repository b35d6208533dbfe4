Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports ADP600

''' <summary>
''' The system log, the usage statistics and the instrument identity, each on a database made
''' fresh by the program's own code (databases, stats). Same collection as the other database
''' tests: all use SQL's one shared connection.
''' </summary>
<Collection("database")>
Public Class LogStatsInstrumentTests

    Private Const STATSDB As String = "\SDMemory\ADP600\Databases\STATS.SDF"

    ''' <summary>
    ''' Closes the shared connection and deletes the database, so the next make starts afresh.
    ''' </summary>
    Private Shared Sub remove(ByVal file As String)
        ' The file is deleted only after the shared connection is closed. A file that is already
        ' missing is passed over, so a first run works too.
        SQL.DB_Open(False)
        If IO.File.Exists(file) Then IO.File.Delete(file)
    End Sub

    ''' <summary>
    ''' The tests work on globals.syslog, the log object the program itself uses, after the file
    ''' beneath it has been made again from nothing.
    ''' </summary>
    Private Shared Function freshsyslog() As classsyslog
        remove(databases.SYSLOGDB)
        Assert.True(databases.makesyslog())
        Return globals.syslog
    End Function

    ''' <summary>
    ''' The default type 255 sets bits 0 to 7. By the bit rule in the filter test, that selects
    ''' types 1 to 8. All other filter fields keep their defaults.
    ''' </summary>
    Private Shared Function filter(Optional ByVal type As Long = 255) As classconfig.classlogoptions.classfilteroptions
        Return New classconfig.classlogoptions.classfilteroptions With {.type = type}
    End Function

    <Fact>
    Public Sub LogEntriesAreAddedCountedAndExportedToTheStickAsCsvThenXml()
        Dim log As classsyslog = freshsyslog()
        Dim stick As String = "\USB Disk"
        ' The export draws its progress and icon onto these pictures, so each is given a real
        ' size.
        Dim progress As New PictureBox With {.Width = 400, .Height = 200}
        Dim icon As New PictureBox With {.Width = 48, .Height = 48}
        ' The export writes each type as text, and the checks below expect the English texts.
        globals.lang.loadbasicenglish()
        log.add(classsyslog.types.LOGENTRY_ERROR, "engineer", "Lamp failed")
        ' No user is given here, so the user field of this row holds whatever the log fills in.
        ' The pattern on the third CSV line leaves that field open.
        log.add(classsyslog.types.LOGENTRY_INFO, "Power on")
        Assert.Equal(2L, log.count(filter()))
        ' The error entry is kept as globals.lastloggederror. The info entry added after it does
        ' not replace it.
        Assert.Equal("Lamp failed", globals.lastloggederror.text)

        IO.Directory.CreateDirectory(stick)
        Try
            ' The export writes to the stick, so the directory just made must be accepted as the
            ' one USB disk.
            Assert.True(colourandconnect.usbdisk.singleusbdiskname(stick))
            Assert.True(log.exporttocsv(progress, icon, "log.csv", stick & "\", False))
            Dim lines() As String = IO.File.ReadAllLines(stick & "\log.csv")
            Assert.Equal("Index,Date,Time,Type,User,Text,Comment,Exported", lines(0))
            ' The Index column counts rows from 0 in file order, not by database id.
            Assert.StartsWith("0,", lines(1))
            ' Text fields are quoted. The Exported column still shows 0, as the row stood before
            ' this export marked it.
            Assert.EndsWith(",""Error"",""engineer"",""Lamp failed"","""",0", lines(1))
            Assert.Matches(",""Info."",""[^""]*"",""Power on"","""",0$", lines(2))
            ' Exported rows are kept and marked.
            Assert.Equal(2L, log.count(New classconfig.classlogoptions.classfilteroptions With {.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes}))

            ' With autoclear each exported row goes.
            Assert.True(log.exporttoxml(progress, icon, "log.xml", stick & "\", True))
            ' The rows are already marked as exported, so the XML file shows exported 1. An empty
            ' comment is written as "-", and the type is written in its long form.
            Dim xml As New Xml.XmlDocument
            xml.Load(stick & "\log.xml")
            Dim events As Xml.XmlNodeList = xml.SelectNodes("/results/event")
            Assert.Equal(2, events.Count)
            Assert.Equal("Error Message", events(0)("type").InnerText)
            Assert.Equal("Lamp failed", events(0)("text").InnerText)
            Assert.Equal("-", events(0)("comment").InnerText)
            Assert.Equal("1", events(0)("exported").InnerText)
            ' Autoclear removed both rows after writing them.
            Assert.Equal(0L, log.count(filter()))
        Finally
            ' The stick directory is removed even when an assert fails, so no other test finds it.
            IO.Directory.Delete(stick, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheLogFilterSelectsByTypeBitsDatesUserExportedAndComment()
        Dim log As classsyslog = freshsyslog()
        log.add(classsyslog.types.LOGENTRY_CALIB, "engineer", "Zero")
        log.add(classsyslog.types.LOGENTRY_ERROR, "operator", "Lamp failed")
        log.add(classsyslog.types.LOGENTRY_INFO, "operator", "Power on")

        ' Bit n selects type n+1: 5 is calibration and error.
        Assert.Equal("(type=1 OR type=3)", log.wheretext(filter(5)))
        ' 5 is bits 0 and 2, which select types 1 and 3: the calibration entry and the error
        ' entry.
        Assert.Equal(2L, log.count(filter(5)))
        ' 16 is bit 4 alone, which selects type 5. Here that matches only the info entry.
        Assert.Equal(1L, log.count(filter(16)))
        ' The end day is taken whole; a range that ends yesterday or starts tomorrow holds nothing.
        Dim f As classconfig.classlogoptions.classfilteroptions = filter()
        f.startdate = Today
        f.enddate = Today
        ' A range that starts and ends today holds all three entries.
        Assert.Equal(3L, log.count(f))
        f.enddate = Today.AddDays(-1)
        Assert.Equal(0L, log.count(f))
        ' With no end date, the range is open at the far end, so only the start date decides.
        f.enddate = Nothing
        f.startdate = Today.AddDays(1)
        Assert.Equal(0L, log.count(f))

        ' The user filter matches the name exactly: both operator entries, and not the engineer's.
        Assert.Equal(2L, log.count(New classconfig.classlogoptions.classfilteroptions With {.user = "operator"}))
        ' "no" (1) takes the rows not yet exported (stored 0).
        Assert.Equal(3L, log.count(New classconfig.classlogoptions.classfilteroptions With {.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.no}))
        ' load takes a position counted from 0 in insertion order. Position 1 is the second entry
        ' added.
        Assert.True(log.load(1))
        Assert.Equal("Lamp failed", log.text)
        ' addcomment needs a database id. Opening syslog on the shared connection lets SQL.Max
        ' give the largest id, which belongs to "Power on".
        SQL.DB_Open(True, databases.SYSLOGDB, "")
        Assert.True(log.addcomment(CLng(SQL.Max("syslog", "i")), "checked"))
        Assert.Equal(1L, log.count(New classconfig.classlogoptions.classfilteroptions With {.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.yes}))
        Assert.Equal(2L, log.count(New classconfig.classlogoptions.classfilteroptions With {.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.no}))
        ' Position 1 passes over a row deleted in the middle.
        log.clearindividual(1, False)
        Assert.True(log.load(1))
        Assert.Equal("Power on", log.text)
    End Sub

    <Fact>
    Public Sub AFullLogDropsItsOldestEntryForEachNewOneAndIsExportedAndClearedPastIndex32767()
        Dim log As classsyslog = freshsyslog()
        Dim progress As New PictureBox With {.Width = 400, .Height = 200}
        globals.lang.loadbasicenglish()
        Dim affected As Integer
        SQL.DB_Open(True, databases.SYSLOGDB, "")
        ' The recursive query counts x from 0 to 10999, which gives 11000 rows with ids 30000 to
        ' 40999. Every row is type 5 and dated long ago.
        Assert.True(SQL.Run_Statement("WITH RECURSIVE n(x) AS (SELECT 0 UNION ALL SELECT x + 1 FROM n WHERE x < 10999) " & _
                                      "INSERT INTO syslog (i, type, datetime, username, text, exported, comment) SELECT x + 30000, 5, '2024-01-01', 'u', 'old', 0, '' FROM n", affected))
        ' The new entry gets id 41000, one past the largest. The entry with the lowest id, 30000,
        ' goes, so the count stays at MAXEVENTS. Both ids are past 32767, the largest 16-bit
        ' integer.
        log.add(classsyslog.types.LOGENTRY_ERROR, "u", "newest")
        Assert.Equal(classsyslog.MAXEVENTS, log.count(filter(), True))
        Assert.Equal(1, SQL.Count("syslog", "i", "i=41000 AND text='newest'"))
        Assert.Equal(0, SQL.Count("syslog", "i", "i=30000"))
        ' The shared connection is closed again before the export and the clear.
        SQL.DB_Open(False)
        ' filter(4) is bit 2, type 3. Of all 11000 rows, that selects only the error entry
        ' "newest", so it is the first data line of the file.
        Assert.True(log.exporttocsv(progress, progress, "log.csv", IO.Path.GetTempPath(), False, filter(4)))
        Assert.EndsWith(",""newest"","""",0", IO.File.ReadAllLines(IO.Path.GetTempPath() & "log.csv")(1))
        ' clearfiltered removes only the rows the same filter selects. Afterwards none of type 3
        ' remain.
        Assert.True(log.clearfiltered(progress, progress, filter(4)))
        Assert.Equal(0L, log.count(filter(4)))
    End Sub

    <Fact>
    Public Sub UsageMinutesCountEachMinuteTickAndLoadBack()
        remove(STATSDB)
        ' STATS.SDF was just removed, so loading in the constructor must create its rows. The
        ' usage timer then starts.
        Dim timers As New stats.classUsageTimers
        ' A new file gets its rows on the first load, which starts the count.
        Assert.True(timers.loadedok And timers.timerusage.Enabled)
        ' The timer is stopped so that only the two ticks invoked below count.
        timers.timerusage.Enabled = False
        ' Timer.OnTick is the protected Windows Forms method that raises Tick. Invoking it by
        ' reflection runs the usage handler once, as if one interval had passed.
        Dim tick As MethodInfo = GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The lamp is on for the first tick and off for the second. Lamp minutes come out at 1,
        ' while the other counters count both ticks.
        digipol.lampstatus = 1
        tick.Invoke(timers.timerusage, New Object() {EventArgs.Empty})
        digipol.lampstatus = 0
        tick.Invoke(timers.timerusage, New Object() {EventArgs.Empty})

        ' A second instance reads the minutes from the file, which shows the ticks were stored and
        ' not only held in memory.
        Dim loaded As New stats.classUsageTimers
        loaded.timerusage.Enabled = False
        Assert.Equal(1L, loaded.lampmins)
        Assert.Equal(2L, loaded.tecmins)
        Assert.Equal(2L, loaded.displaymins)
        Assert.Equal(2L, loaded.psumins)
    End Sub

    <Fact>
    Public Sub ReadingAnglesFillTheirBinsAndAResetAddsThemToTheLifetimeTotals()
        remove(STATSDB)
        ' The reading statistics make STATS.SDF with its tables when they come first.
        Dim readings As New stats.classStatsReading
        ' The usage timers are made after the reading statistics have created STATS.SDF. Their
        ' timer is stopped so no tick changes the file during the test.
        globals.usagetimers = New stats.classUsageTimers
        globals.usagetimers.timerusage.Enabled = False
        Dim bins() As Integer = Nothing
        Dim max As Integer
        Dim value As String = ""
        Dim conn As New System.Data.SqlServerCe.SqlCeConnection
        Dim cmd As New System.Data.SqlServerCe.SqlCeCommand

        ' A reading counts in the bin of its lower whole degree; bin n is n - 90 degrees.
        For Each angle As Double In {12.7, 12.2, -0.3, 90.0}
            readings.recordreading(angle)
        Next
        Assert.True(readings.returnReadingBins(bins))
        Assert.Equal(2, bins(102))
        Assert.Equal(1, bins(89))
        Assert.Equal(1, bins(180))
        Assert.Equal(4, bins.Sum)
        ' maxbinquantity gives the largest single bin, here 2 in bin 102.
        Assert.True(readings.maxbinquantity(max))
        Assert.Equal(2, max)

        ' A reset empties every bin. The lifetime totals keep what was counted.
        Assert.True(readings.resetbins())
        Assert.True(readings.returnReadingBins(bins))
        Assert.Equal(0, bins.Sum)
        readings.recordreading(12.5)
        Assert.True(readings.resetbins())
        ' The first reset put 2 into range+12 and the second added 1. The expected 3 shows a reset
        ' adds to the total and does not overwrite it. This read uses its own connection, closed
        ' below.
        Assert.True(sqlcommon.Get_Text_Generic(conn, cmd, STATSDB, "", "value", "lifetimereadings", "parameter='range+12'", value))
        Assert.Equal("3", value)
        conn.Close()
        Dim loaded As New stats.classUsageTimers
        loaded.timerusage.Enabled = False
        ' Once a reset has happened, the wear reset date no longer loads back as the dashed text.
        Assert.NotEqual("--/--/-- --:--:--", loaded.wearlastreset)
    End Sub

    <Fact>
    Public Sub WearIsExcessiveAboveTheMaximumAndItsDateExtrapolatedFromAHundredReadings()
        Dim service As classconfig.classservice = globals.config.service
        ' These service settings are changed below and put back in Finally, because globals.config
        ' is shared with the other tests.
        Dim saved() As Integer = {service.usagemaxqty, service.usageservicenotification}
        Dim conn As New System.Data.SqlServerCe.SqlCeConnection
        Dim cmd As New System.Data.SqlServerCe.SqlCeCommand
        Dim due As Date
        remove(STATSDB)
        globals.statsreadings = New stats.classStatsReading
        Try
            Assert.True(sqlcommon.Set_Text_Generic(conn, cmd, STATSDB, "", "value", "readings", "parameter='range+12'", "99"))
            ' With only 99 readings in range+12, the estimate returns False.
            Assert.False(globals.statsreadings.estimatewhenexcesswear(Now.AddDays(-10), due))
            ' A new instance is made so that the 300 written next is read from the file.
            globals.statsreadings = New stats.classStatsReading
            Assert.True(sqlcommon.Set_Text_Generic(conn, cmd, STATSDB, "", "value", "readings", "parameter='range+12'", "300"))
            conn.Close()
            ' 300 in ten days is 30 a day: 1200 more to 1500 take 40 days.
            service.usagemaxqty = 1500
            Assert.True(globals.statsreadings.estimatewhenexcesswear(Now.AddDays(-10), due))
            ' CInt rounds the fraction of a day left between the computed date and Now.
            Assert.Equal(40, CInt((due - Now).TotalDays))

            service.usagemaxqty = 300
            ' 300 readings equal to a maximum of 300 is not excessive, with
            ' usageservicenotification at either value tried.
            Assert.False(globals.statsreadings.excessivewear())
            service.usageservicenotification = 1
            Assert.False(globals.statsreadings.excessivewear())
            service.usagemaxqty = 299
            ' One reading over the maximum, 300 against 299, counts as excessive.
            Assert.True(globals.statsreadings.excessivewear())
        Finally
            service.usagemaxqty = saved(0)
            service.usageservicenotification = saved(1)
        End Try
    End Sub

    <Fact>
    Public Sub TheInstrumentIdentityIsSavedAndLoadedBack()
        Dim fresh As Boolean
        remove(databases.INSTRUMENTDB)
        ' makeinstrument reports through fresh whether it had to create the file. Here it did; at
        ' the end, with the file present, it reports False.
        Assert.True(databases.makeinstrument(fresh))
        Assert.True(fresh)
        ' A new instrument gets its starting identity, as at power-up.
        globals.instrument.initialise()
        ' load and save return nonzero on success.
        Assert.NotEqual(0, globals.instrument.load(databases.INSTRUMENTDB))
        Assert.Equal("PY00000", globals.instrument.serialno)

        globals.instrument.serialno = "PY12345"
        globals.instrument.model = "ADP620"
        globals.instrument.cfrenabled = 0
        ' The apostrophe checks that the text is quoted correctly through save and load.
        globals.instrument.ftdipolserialno = "FT1'A"
        ' A tab inside the modification list must survive the round trip.
        globals.instrument.modlist = "M1" & vbTab & "M2"
        Assert.NotEqual(0, globals.instrument.save())

        Dim loaded As New classinstrument
        ' The shared instrument's list is overwritten before the separate load. Finding M1 and M2
        ' in it again shows that load writes modlist to globals.instrument.
        globals.instrument.modlist = "none"
        Assert.NotEqual(0, loaded.load(databases.INSTRUMENTDB))
        Assert.Equal("PY12345", loaded.serialno)
        Assert.Equal("ADP620", loaded.model)
        Assert.Equal(CByte(0), loaded.cfrenabled)
        Assert.Equal("FT1'A", loaded.ftdipolserialno)
        ' The modification list goes to the shared instrument.
        Assert.Equal("M1" & vbTab & "M2", globals.instrument.modlist)
        ' After the save, the registry key Ident holds Name as the model followed by the serial
        ' number in brackets.
        Assert.Equal("ADP620[PY12345]", Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident").GetValue("Name"))
        Assert.True(databases.makeinstrument(fresh))
        Assert.False(fresh)
    End Sub

    <Fact>
    Public Sub ASensorDatabaseMadeWithOnlyItsConfigTableGetsTheFilterTable()
        remove(databases.SENSORDB)
        ' The file is created with the config table only, as an older sensor database would be.
        Assert.True(SQL.EnsureDatabase(databases.SENSORDB, "", "CREATE TABLE config (lookup nvarchar(50) PRIMARY KEY, value nvarchar(255))"))
        ' The insert below can succeed only if makesensor added a filters table with these four
        ' columns to the existing file.
        Assert.True(databases.makesensor())
        SQL.DB_Open(True, databases.SENSORDB, "")
        Assert.True(SQL.Add_To_Table("filters", "wavelength,title,position,steps", "589,'Na',1,0"))
        ' The next power-up makes a whole one again.
        remove(databases.SENSORDB)
    End Sub

End Class
