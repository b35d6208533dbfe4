' Drives a serial-attached polarimeter through the D2XX library and keeps its settings and filter
' table in a local database. Commands go out through commwrite as ASCII. Replies come back byte by
' byte through the commread overloads, which poll commdatatoread, pull single bytes with
' commreadbyte and stop on a terminator or an inactivity timeout. commcommand and FindOpticalNull
' build on that pair, and both return early when the shared ftdi_pol_handle is 0. Settings and
' filters are read and written between DB_Open(True, ...) and a closing DB_Open(False, ...), while
' the remaining classes hold readings, scan data and result summaries.
Imports D2XX_mod
Imports System.IO

Partial Public Module modpolarimeter
    Partial Public Class classDigiPol
        ''' <summary>
        ''' FindOpticalNull sets this to notready when the instrument answers with Error.
        ''' </summary>
        Public status As statuses
        ''' <summary>
        ''' Sends [O] and collects the instrument's progress chunks into progress until a chunk
        ''' reports OK or Error; after OK it reads one more CR-terminated reply. With no handle open
        ''' it returns True without touching the device.
        ''' </summary>
        Public Function FindOpticalNull(ByRef progress As String) As Boolean
            Dim result As FT_STATUS
            Dim datain As String
            Dim timedout As Boolean
            Dim loops As Integer
            Dim done As Boolean
            Dim terminators As Byte()

            FindOpticalNull = True
            datain = ""
            timedout = False
            loops = 0
            done = False
            ' Two terminators, so a chunk ends at either "]" or ">".
            ReDim terminators(1)
            terminators(0) = Asc("]")
            terminators(1) = Asc(">")
            progress = ""

            If ftdi_pol_handle = 0 Then Exit Function

            result = commwrite("[O]")

            If result = FT_STATUS.FT_OK Then
                ' Each read collects one chunk ending in "]" or ">", and every chunk is appended
                ' to progress. The loop ends only on a chunk containing OK or Error, or on a
                ' non-OK read status or a timeout.
                Do
                    'keep reading async until find >)
                    If commread(datain, terminators, timedout, 240000) = FT_STATUS.FT_OK Then
                        ' commread restarts its stopwatch on each byte, so the 240000 ms limit is
                        ' the longest silence allowed between bytes, not the total scan time.
                        If datain.Contains("OK") Then
                            done = True
                        ElseIf datain.Contains("Error") Then
                            done = True
                            ' An Error reply sets status and makes the return value False.
                            status = statuses.notready
                        End If
                        progress += datain

                    Else
                        done = True
                    End If

                Loop Until done Or timedout

            End If

            ' datain still holds the last chunk here, so this runs only when the loop ended on OK;
            ' the CR-terminated read replaces datain and sets result, which then decides the
            ' return value.
            If datain.Contains("OK") Then
                'receive end of scan response
                result = commread(datain, CR, timedout, 240000)
            End If

            ' This is True only if the last read succeeded, did not time out and was not an Error.
            FindOpticalNull = result = FT_STATUS.FT_OK And timedout = False And Not datain.Contains("Error")

        End Function
        ''' <summary>
        ''' Discards whatever is queued in both the receive and transmit buffers of the device; the
        ''' start/terminator commread overload calls it after every read.
        ''' </summary>
        Public Function commflush() As FT_STATUS
            commflush = FT_Purge(ftdi_pol_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
        End Function
        ''' <summary>
        ''' Writes a command and reads its reply up to terminator, retrying once after a timeout.
        ''' With no handle open it returns FT_OK and leaves datain unchanged.
        ''' </summary>
        Public Function commcommand(ByVal dataout As String, ByVal terminator As Byte, ByRef datain As String, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Int64 = 1000) As FT_STATUS
            Dim result As FT_STATUS
            Dim tries As Integer


            commcommand = FT_STATUS.FT_OK

            'must read/write serialports in Async reading mode so we can catch flags from proc. when readbuffer is full
            If ftdi_pol_handle = 0 Then
                Exit Function
            End If

            ' At most two attempts: tries becomes 1 after the first timeout and 2 after the
            ' second, and the loop stops once tries > 1. Example: a timeout followed by a good
            ' reply gives one retry and returns the read status.
            tries = 0
            Do
                result = commwrite(dataout)
                If result = FT_STATUS.FT_OK Then result = commread(datain, terminator, timedout, timeoutperiod)
                ' After a timeout the device buffers are purged, following a one-second pause, so
                ' stale bytes from the failed exchange cannot be taken for the reply to the resent
                ' command; result then holds the purge status, which is returned if the second
                ' attempt also times out.
                If timedout = True Then
                    System.Threading.Thread.Sleep(1000)
                    result = FT_Purge(ftdi_pol_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
                    tries += 1
                End If
            Loop Until timedout = False Or tries > 1
            Return result

        End Function
        ''' <summary>
        ''' Sends the string as ASCII bytes, so characters outside ASCII are replaced by the
        ''' encoder, then pauses 100 ms before returning the write status.
        ''' </summary>
        Public Function commwrite(ByVal dataout As String) As FT_STATUS
            Dim dataoutbytes() As Byte
            Dim ftResult As FT_STATUS
            Dim dummy As Integer = 0
            dataoutbytes = System.Text.Encoding.ASCII.GetBytes(dataout)
            If ftResult = FT_STATUS.FT_OK Then ftResult = FT_WriteStream(ftdi_pol_handle, dataoutbytes, dataoutbytes.Length, dummy)
            commwrite = ftResult
            System.Threading.Thread.Sleep(100)
            'fix for burst of NAKS at start up 9/10/09

        End Function
        ''' <summary>
        ''' Puts the number of bytes waiting in the receive queue into rxbytes; the commread loops
        ''' call FT_Read only when this is above zero and otherwise sleep 10 ms.
        ''' </summary>
        Public Function commdatatoread(ByRef rxbytes As Integer) As FT_STATUS
            commdatatoread = FT_GetStatus(ftdi_pol_handle, rxbytes, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Reads up to buffersize bytes and, when lograwserial is nonzero, also keeps a text copy
        ''' of them for a log file.
        ''' </summary>
        Public Function commreadbyte(ByRef inbyte() As Byte, ByVal buffersize As Integer, ByRef bytesreturned As Integer) As FT_STATUS
            ' Static, so the text survives between calls and builds up until at least 64
            ' characters are waiting to be written.
            Static logentry As String = ""
            Dim i As Integer
            commreadbyte = FT_Read(ftdi_pol_handle, inbyte, buffersize, bytesreturned)
            'reconstruct the char string from the bytes
            If lograwserial <> 0 Then

                If commreadbyte = FT_STATUS.FT_OK Then
                    For i = 0 To buffersize - 1
                        logentry = logentry & Chr(inbyte(i))
                    Next
                    ' Example: after 64 single-byte reads the buffer reaches 64 characters, is
                    ' appended to the current hour's file and then emptied.
                    If logentry.Length >= 64 Then
                        Dim filename, dirname As String
                        Dim result As Boolean = True
                        Dim err As Exception
                        Dim file As StreamWriter

                        ' One folder per day and one file per hour inside it, both named from the
                        ' current clock.
                        dirname = "\SDMemory\ADP600\User\Logs\Serial Data\" & Now.ToString("yyMMdd")
                        filename = Now.ToString("yyMMddHH") & ".txt"

                        ' If the folder can't be created nothing is written and logentry is kept,
                        ' so a later read tries again with a longer buffer.
                        If Not Directory.Exists(dirname) Then Try : Directory.CreateDirectory(dirname) : Catch err : result = False : End Try
                        If result = True Then
                            file = New StreamWriter(dirname & "\" & filename, True)
                            file.Write(logentry)
                            file.Close()
                            file.Dispose()
                            logentry = ""
                        End If
                    End If
                End If

            End If

        End Function
        'some ambiguity at first as to whether to split these readin routines into those which read
        'buffer (fn update) or those whih read entire stream into buffer. At some point they did both but by 14/10/03 
        'they are all into buffer except commreadbuff() which I use to test for escape in expose routine

        Public Function commread(ByRef datain As String, ByVal terminator As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Int64 = 240000) As FT_STATUS
            ' Reads one byte per pass until the byte just read equals terminator or no byte has
            ' arrived for timeoutperiod ms. datain keeps every nonzero byte including the
            ' terminator, and only index 0 of this two-element array is used.
            Dim datainbytes(1) As Byte
            Dim datatoread As Integer
            Dim bytestoread As Integer
            Dim timeout As New Stopwatch

            timeout.Start()
            datain = ""
            timedout = False
            bytestoread = 1
            Do
                ' The function value is whatever the last library call returned, so in a pass that
                ' reads, the read status replaces the queue-check status.
                commread = commdatatoread(datatoread)
                'added timeoutperiod to routine to avoid lockup when serial port fails 05/08/08
                If datatoread > 0 Then
                    commread = commreadbyte(datainbytes, 1, bytestoread)
                    If datainbytes(0) > 0 Then datain = datain & Chr(datainbytes(0))
                    ' Restarting the stopwatch on each byte makes timeoutperiod a silence limit: a
                    ' slow but steady stream never times out.
                    timeout.Reset()
                    timeout.Start()
                Else
                    System.Threading.Thread.Sleep(10)
                End If
            Loop Until datainbytes(0) = terminator Or timeout.ElapsedMilliseconds > timeoutperiod

            ' timedout is decided from the last byte rather than the stopwatch, so a reply that
            ' ends in the terminator is never marked as timed out.
            If datainbytes(0) <> terminator Then timedout = True

        End Function

        ''' <summary>
        ''' Same as the single-terminator form, but stops on any byte in terminators; with an empty
        ''' array it can end only by timeout.
        ''' </summary>
        Public Function commread(ByRef datain As String, ByVal terminators() As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Int64 = 240000) As FT_STATUS
            Dim datainbytes(1) As Byte
            Dim datatoread As Integer
            Dim bytestoread As Integer
            Dim timeout As New Stopwatch
            Dim terminatorfound As Boolean = False

            timeout.Start()
            datain = ""
            timedout = False
            bytestoread = 0
            Do
                commread = commdatatoread(datatoread)
                'added timeoutperiod to routine to avoid lockup when serial port fails 05/08/08
                If datatoread > 0 Then
                    commread = commreadbyte(datainbytes, 1, bytestoread)
                    If datainbytes(0) > 0 Then datain = datain & Chr(datainbytes(0))
                    timeout.Reset()
                    timeout.Start()
                Else
                    System.Threading.Thread.Sleep(10)
                End If
                ' Checked on every pass, including passes where nothing was read, against the byte
                ' last read.
                For i = 0 To terminators.Length - 1
                    If datainbytes(0) = terminators(i) Then terminatorfound = True
                Next
            Loop Until terminatorfound = True Or timeout.ElapsedMilliseconds > timeoutperiod

            If terminatorfound = False Then timedout = True

        End Function

        ''' <summary>
        ''' Frames a reply between startchar and termchar: each startchar seen clears datain, so
        ''' only the text from the last startchar through termchar is returned. Example: incoming
        ''' "x[ab[cd]" with [ and ] as the two characters gives "[cd]".
        ''' </summary>
        Public Function commread(ByRef datain As String, ByVal startchar As Byte, ByVal termchar As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Int64 = 240000) As FT_STATUS
            Dim datainbytes(1) As Byte
            Dim datatoread As Integer
            Dim bytestoread As Integer
            Dim timeout As New Stopwatch

            timeout.Start()
            datain = ""
            timedout = False
            bytestoread = 0
            Do
                commread = commdatatoread(datatoread)
                'added timeoutperiod to routine to avoid lockup when serial port fails 05/08/08
                If datatoread > 0 Then
                    commread = commreadbyte(datainbytes, 1, bytestoread)
                    If datainbytes(0) > 0 Then
                        If datainbytes(0) = startchar Then datain = ""
                        datain = datain & Chr(datainbytes(0))
                    End If
                    timeout.Reset()
                    timeout.Start()
                Else
                    System.Threading.Thread.Sleep(10)
                End If
            Loop Until datainbytes(0) = termchar Or timeout.ElapsedMilliseconds > timeoutperiod

            If datainbytes(0) <> termchar Then timedout = True
            ' The buffers are purged after every read here, so the purge status is returned in
            ' place of the read status.
            commread = commflush()

        End Function
        ''' <summary>
        ''' Opens the sensor database and loads eight settings in a chain; each step runs only if
        ''' the previous one returned nonzero, so after the first failure the remaining fields keep
        ''' their current values. Each call also passes the field's current value as text. The
        ''' database is closed whether or not loading succeeded.
        ''' </summary>
        Public Function load() As Integer
            Dim tablename, clause, rtnstring As String

            tablename = ""
            load = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "DB_PASSWORD_PLACEHOLDER")

            If load Then load = globals.config.Load_Config_Item("motorphasepol", motorphasepol, motorphasepol.ToString)
            If load Then load = globals.config.Load_Config_Item("motorpulsefilter", motorpulsefilter, motorpulsefilter.ToString)
            If load Then load = globals.config.Load_Config_Item("readingalgorithm", readingalgorithm, readingalgorithm.ToString)
            If load Then load = globals.config.Load_Config_Item("measset_stepavg", measset_stepavg, measset_stepavg.ToString)
            If load Then load = globals.config.Load_Config_Item("measset_acwblock", measset_acwblock, measset_acwblock.ToString)
            If load Then load = globals.config.Load_Config_Item("measset_cwblock", measset_cwblock, measset_cwblock.ToString)
            If load Then load = globals.config.Load_Config_Item("measset_backlash", measset_backlash, measset_backlash.ToString)
            If load Then load = globals.config.Load_Config_Item("tubdepthcheck", tubdepthcheck, tubdepthcheck.ToString)

            SQL.DB_Open(False, "", "")
        End Function

        ''' <summary>
        ''' Writes the same eight settings back to the config table rows matched by lookup, stopping
        ''' at the first write that returns zero, then closes the database.
        ''' </summary>
        Public Function save() As Integer
            Dim tablename, clause, rtnstring As String

            tablename = ""

            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "DB_PASSWORD_PLACEHOLDER")

            save = SQL.Set_Text_Generic("value", "config", "lookup='motorphasepol'", motorphasepol.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='motorpulsefilter'", motorpulsefilter.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='readingalgorithm'", readingalgorithm.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='measset_stepavg'", measset_stepavg.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='measset_acwblock'", measset_acwblock.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='measset_cwblock'", measset_cwblock.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='measset_backlash'", measset_backlash.ToString)
            If save Then save = SQL.Set_Text_Generic("value", "config", "lookup='tubdepthcheck'", tubdepthcheck.ToString)

            SQL.DB_Open(False, "", "")
        End Function
        ''' <summary>
        ''' Angle of one motor step in degrees; for example gearteeth = 400 gives 0.0025.
        ''' </summary>
        Public Function degreesperstep() As Double
            degreesperstep = 1 / gearteeth
        End Function
        ''' <summary>
        ''' Values from 100 up are error states; those below are normal operating states.
        ''' </summary>
        Public Enum statuses As Byte
            notready = 0
            startingup = 1
            idle = 2
            measuring = 3
            error_unrecognised = 100
            error_lampfail = 101
            error_readingstopped = 102
            error_polariserendofrange = 103
            error_polariserpositionendofrange = 104
            error_sampletoodark = 105
            error_internalcomms = 106
        End Enum
        Public Enum LAMPSTATUSES As Byte
            OFF = 0
            [ON] = 1
        End Enum
        ''' <summary>
        ''' A method's resol: 0.1, 0.01 and 0.001 degrees.
        ''' </summary>
        Public Enum RESOLUTIONS As Byte
            low = 0
            medium = 1
            high = 2
        End Enum
    End Class
    ''' <summary>
    ''' Holds the instrument's filter list in items and mirrors it to the filters table of the
    ''' sensor database; selected is set to 0 whenever initialise rebuilds the list.
    ''' </summary>
    Public Class classDigiFilters
        Public selected As Integer
        Public items As List(Of classDigiFilter)
        Sub New()
            selected = 0
            items = New List(Of classDigiFilter)
        End Sub

        ''' <summary>
        ''' Loads the filter list from the database, first adding and filling a steps column if the
        ''' table lacks one.
        ''' </summary>
        Public Sub load()
            Dim rowsreturned As Integer = 0
            Dim columnsreturned As Integer = 0
            Dim data(10, 10) As String
            Dim available(20) As String
            Dim clause As String
            Dim availableclause As String
            Dim steps As Integer

            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "DB_PASSWORD_PLACEHOLDER")

            'Version 3.x calibration files precede addition of steps column to filters table
            'Check calibration file version and add steps column if required etc.

            availableclause = "table_name='filters'"
            ' available is filled with the column names of the filters table; the column is added
            ' only when that lookup succeeds and steps is not among the names.
            If SQL.Get_Column("column_name", "information_schema.columns", available, "", availableclause) Then
                If available.Contains("steps") = False Then
                    If SQL.Insert_Column("filters", "steps", "smallint") Then
                        ' Every row first gets 200, then each row's value is recomputed from its
                        ' scanfactor.
                        SQL.Set_Text_Generic("steps", "filters", "", "200")
                        SQL.Get_Table("filters", data, rowsreturned, columnsreturned, "", "wavelength,scanfactor", "")
                        For i = 0 To columnsreturned - 1
                            ' steps = scanfactor × 200 + 200, so scanfactor 1.5 gives 500 and 0
                            ' gives 200; the value is written back to the row with the same
                            ' wavelength.
                            steps = CInt(CSng(data(1, i)) * 200 + 200)
                            SQL.Set_Text_Generic("steps", "filters", "wavelength=" & data(0, i).ToString, steps.ToString)
                        Next
                    End If
                End If

            End If

            clause = ""
            ' Columns are requested in the order the constructor takes them, so data(0..3, i) are
            ' wavelength, title, position and steps.
            SQL.Get_Table("filters", data, rowsreturned, columnsreturned, "", "wavelength,title,position,steps", clause)
            ' items is cleared before filling, so the database rows replace the list rather than
            ' adding to it.
            items.Clear()
            For i = 0 To columnsreturned - 1
                items.Add(New classDigiFilter(CSng(data(0, i)), data(1, i), CInt(data(2, i)), CInt(data(3, i))))
            Next
            SQL.DB_Open(False, "", "")
        End Sub
        ''' <summary>
        ''' Replaces the whole filters table with items: all rows are deleted, then one row per item
        ''' is inserted using output's column list and value list.
        ''' </summary>
        Sub saveall()
            Dim data(10, 10) As String
            Dim rowsreturned As Integer = 0
            Dim columnsreturned As Integer = 0
            Dim result As Boolean

            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "DB_PASSWORD_PLACEHOLDER")
            SQL.Delete_All("filters")
            For i = 0 To items.Count - 1
                result = SQL.Add_To_Table("filters", items(i).output(classDigiFilter.outputmodes.columnsonly), items(i).output(classDigiFilter.outputmodes.dataonly))
            Next
            SQL.DB_Open(False, "", "")

        End Sub
        ''' <summary>
        ''' Rebuilds items from globals.instrument.model, optionally widened by a comma-separated
        ''' list of wavelengths in customconfig, then writes the list to the database and selects
        ''' the first filter.
        ''' </summary>
        Sub initialise(Optional ByVal customconfig As String = "")
            Dim filters_ADS622() As String = New String() {"ADS622"}
            Dim filters_ADS620() As String = New String() {"ADS620"}
            Dim filters_ADP670() As String = New String() {"ADP670"}
            ' Each array lists the models that receive one filter; a model gets that filter when
            ' its name appears in the array.
            Dim filters_589() As String = New String() {"ADP610", "ADP620", "ADP622", "ADP640", _
                "ADP650", "ADP660", "ADP670",
                 "ADS610", "ADS620", "ADS622"}
            Dim filters_546() As String = New String() {"ADP620", "ADP640", "ADP650", "ADP660", "ADP670"}
            Dim filters_436() As String = New String() {"ADP640", "ADP650", "ADP660", "ADP670"}
            Dim filters_405() As String = New String() {"ADP640", "ADP650", "ADP660", "ADP670"}
            Dim filters_365() As String = New String() {"ADP622", "ADP650", "ADP660", "ADP670"}
            Dim filters_325() As String = New String() {"ADP660", "ADP670"}

            Dim custom_filters() As String 'list of filter wavelengths present in custom config

            items.Clear()

            If customconfig <> "" Then

                'if a custom config defined add filter wavelengths to filterlist
                custom_filters = customconfig.Split(",")
                ' Each wavelength named in customconfig adds ADP690 and ADS690 to that filter's
                ' model array, so on those models the checks below add exactly the requested
                ' filters. Entries must match exactly: "589,436" works, but "589, 436" misses 436
                ' because of the space.
                If custom_filters.Contains("882") Then add690filter(filters_ADS622)
                If custom_filters.Contains("880") Then add690filter(filters_ADS620)
                If custom_filters.Contains("633") Then add690filter(filters_ADP670)
                If custom_filters.Contains("589") Then add690filter(filters_589)
                If custom_filters.Contains("546") Then add690filter(filters_546)
                If custom_filters.Contains("436") Then add690filter(filters_436)
                If custom_filters.Contains("405") Then add690filter(filters_405)
                If custom_filters.Contains("365") Then add690filter(filters_365)
                If custom_filters.Contains("325") Then add690filter(filters_325)
            End If

            'add filters on basis of model and setup
            'check all filters in filter_xxx list

            If filters_589.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(589))
            If filters_ADS622.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(882))
            If filters_ADS620.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(880))
            If filters_ADP670.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(633))
            If filters_546.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(546))
            If filters_436.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(436))
            If filters_405.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(405))
            If filters_365.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(365))
            If filters_325.Contains(globals.instrument.model) Then items.Add(New classDigiFilter(325))

            ' saveall overwrites the filters table, so stored positions and steps are replaced by
            ' the constructor defaults.
            saveall()
            ' Index 0 is the first filter added, and 589 is checked first, so it is selected
            ' whenever the model has it.
            selected = 0
        End Sub

        ''' <summary>
        ''' Grows the caller's array by two and fills the new slots; ByRef lets the enlarged array
        ''' replace the caller's variable. Example: {"ADS622"} becomes {"ADS622","ADP690","ADS690"}.
        ''' </summary>
        Private Sub add690filter(ByRef filters() As String)
            ReDim Preserve filters(filters.Count + 1)
            filters(filters.Count - 2) = "ADP690"
            filters(filters.Count - 1) = "ADS690"
        End Sub

        ''' <summary>
        ''' Maps a whole-number wavelength to the more precise value listed here, e.g. 589 gives
        ''' 589.44 and 633 gives 632.991; any unlisted value, such as 700, is returned unchanged.
        ''' </summary>
        Function wavelensingle(ByVal wavelenin As Integer) As Single
            Select Case wavelenin
                'temporary functions only any wavelen values <> integers (exc 589.44) will be incl. in items()
                Case 589
                    wavelensingle = 589.44
                Case 546 'nominal
                    wavelensingle = 546.2271 'actually this is the neutral line, not mercury e
                Case 882
                    wavelensingle = 882
                Case 880
                    wavelensingle = 880
                Case 633
                    wavelensingle = 632.991 'nominal is 632.8 maybe better to use ne laser line 632.8 as nominal?
                Case 883
                    wavelensingle = 882.6
                Case 325
                    wavelensingle = 325.773
                Case 365
                    wavelensingle = 365.398
                Case 405
                    wavelensingle = 405.009
                Case 436
                    wavelensingle = 435.82
                Case 578
                    wavelensingle = 578.385
                Case 587
                    wavelensingle = 587
                Case Else
                    wavelensingle = wavelenin
            End Select
            Return wavelensingle
        End Function
        ''' <summary>
        ''' Linear search by wavelength; index stops at the first match, or at items.Count when
        ''' there is none, and the result says which. Example: with items 589 and 546, searching for
        ''' 546 gives index 1 and True.
        ''' </summary>
        Function searchwavelength(ByVal wavelength As Integer, ByRef index As Integer) As Boolean
            index = 0
            Do Until index >= items.Count OrElse items(index).wavelength = wavelength
                index += 1
            Loop
            searchwavelength = index < items.Count
        End Function

        ''' <summary>
        ''' Same search without the flag: a missing wavelength returns items.Count, which is not a
        ''' valid index, so callers must compare against it.
        ''' </summary>
        Function returnwavelengthindex(ByVal wavelength As Integer) As Integer
            Dim index As Integer = 0
            Do Until index >= items.Count OrElse items(index).wavelength = wavelength
                index += 1
            Loop
            Return index
        End Function

        ''' <summary>
        ''' Lists the wavelengths of items as strings, in list order.
        ''' </summary>
        Function available() As String()
            Dim output As String = ""
            For Each ditem As classDigiFilter In items
                output &= ditem.wavelength.ToString & ","
            Next
            ' For 589 and 546 this builds "589,546,", trims the trailing comma and splits to
            ' {"589","546"}. An empty items list gives an empty array.
            If output = "" Then Return New String() {}
            output = output.Substring(0, output.Length - 1)
            Return output.Split(",")
        End Function

        ''' <summary>
        ''' One filter: its wavelength as a whole number, plus title, position and steps.
        ''' </summary>
        Public Class classDigiFilter
            Public wavelength As Integer
            Public title As String
            Public position As Integer
            Public steps As Integer
            ''' <summary>
            ''' Assigning the Single to an Integer field rounds it, to even on .5, so 589.44 is
            ''' stored as 589.
            ''' </summary>
            Sub New(ByVal _wavelength As Single, ByVal _title As String, ByVal _position As Integer, ByVal _steps As Integer)
                wavelength = _wavelength
                title = _title
                position = _position
                steps = _steps
            End Sub
            ''' <summary>
            ''' Fills title, position and steps from built-in defaults for the nine wavelengths
            ''' listed here.
            ''' </summary>
            Sub New(ByVal _wavelength As Single)
                wavelength = _wavelength
                Select Case wavelength
                    Case 589
                        title = "sodium"
                        position = 0
                        steps = 400
                    Case 882
                        title = ""
                        position = -75
                        steps = 500
                    Case 880
                        title = ""
                        position = -75
                        steps = 500
                    Case 633
                        title = ""
                        position = -75
                        steps = 500
                    Case 546
                        title = "mercury e (green)"
                        position = -25
                        steps = 500
                    Case 436
                        title = ""
                        position = -50
                        steps = 400
                    Case 405
                        title = ""
                        position = -100
                        steps = 500
                    Case 365
                        title = ""
                        position = -125
                        steps = 600
                    Case 325
                        title = ""
                        position = -150
                        steps = 800
                    Case Else
                        Stop
                End Select

            End Sub
            Enum outputmodes
                columnsonly
                dataonly
                columndata
            End Enum
            ''' <summary>
            ''' Formats the filter as SQL text: columnsonly gives the column list; dataonly gives
            ''' the matching values with title quoted, e.g. 589,'sodium',0,400; any other mode gives
            ''' pairs such as wavelength=589,title='sodium',position=0,steps=400.
            ''' </summary>
            Function output(ByVal outputmode As outputmodes) As String
                Select Case outputmode
                    Case outputmodes.columnsonly
                        output = "wavelength,title,position,steps"
                    Case outputmodes.dataonly
                        output = wavelength.ToString & ","
                        output &= "'" & title.ToString & "',"
                        output &= position.ToString & ","
                        output &= steps.ToString
                    Case Else
                        output = "wavelength=" & wavelength.ToString & ","
                        output &= "title='" & title.ToString & "',"
                        output &= "position=" & position.ToString & ","
                        output &= "steps=" & steps.ToString
                End Select

            End Function
        End Class
    End Class
    ''' <summary>
    ''' Plain container of public fields for the polariser's live values and its identity and
    ''' calibration settings, with no behaviour of its own.
    ''' </summary>
    Public Class classPol
        Public polbuf As Integer
        Public level As Single
        Public cvled As Single
        Public phase As Single
        Public phaseavg As Single
        Public degree As Single
        Public reading As Single
        Public temps(2) As Single
        Public leveldb As Single
        Public absod As Single
        Public od As Single = -9999
        Public odz As Single
        Public motorv As Single
        Public motorfluc As Single
        Public phasefreq As Single

        Public serial As String
        Public version As String
        Public pcb As Integer
        Public mainpcbvers As Integer
        Public detector As Integer
        Public probeconst As Integer
        Public probetype As Integer
        Public probevariant As Integer
        Public vledsp As Single
        Public vledspfc As Single
        Public spancu As Double
        Public spanfc As Double
        Public ledcurrent As Integer
        Public wavconst As Single
        Public running As Boolean
        Public defaultrequested As Boolean
        Public polsetled As Boolean
    End Class

    ''' <summary>
    ''' Scan data held as three rows of points plus two small arrays; copycontents copies value by
    ''' value, so afterwards the two objects share no arrays.
    ''' </summary>
    Public Class classscandata
        ''' <summary>
        ''' Bounds are upper indices, so this is 3 × 1001, and the copy loops run 0..2 and 0..1000
        ''' to match.
        ''' </summary>
        Public datapoints(2, 1000) As Integer
        Public datam(2) As Integer
        Public dataq(5) As Integer

        Sub New()

        End Sub
        Sub copycontents(ByRef source As classscandata)
            For i = 0 To 2
                For j = 0 To 1000
                    datapoints(i, j) = source.datapoints(i, j)
                Next
            Next
            For i = 0 To 2
                datam(i) = source.datam(i)
            Next
            For i = 0 To 5
                dataq(i) = source.dataq(i)
            Next

        End Sub
    End Class

    Partial Public Class classresult
        Public readtype As modpolarimeter.resultreadtypes
        ''' <summary>
        ''' Holds a resultsavedstates value stored as a Byte.
        ''' </summary>
        Public saved As Byte
        ''' <summary>
        ''' The values of saved: 3 marks a reading that failed its analysis.
        ''' </summary>
        Public Enum resultsavedstates As Byte
            notsaved = 0
            saved = 1
            needshistorysave = 2
            analysiserror = 3
        End Enum
        Public Const STATS_READING = 0
        Public Const STATS_TEMPPROBE = 1
        Public Const STATS_TEMPCHAMBER = 2
        Public Const STATS_ANGLE = 3
        Public peltierstatus As Byte
        Public scaleid As String
        Public tcid As String
        Public model As String
        Public location As String
        Public usertype As String

        ''' <summary>
        ''' Clears the submitter, reviewer and approver signatures together.
        ''' </summary>
        Sub signatureclearall()
            signaturesubmitter.clear()
            signaturereviewer.clear()
            signatureapprover.clear()
        End Sub
        ''' <summary>
        ''' Joins each source reading, formatted with its own numformat, into one comma-separated
        ''' string with the trailing comma trimmed; with no sources it returns "no measurement
        ''' calculated" instead.
        ''' </summary>
        Function sourcesummary() As String
            Dim i As Integer

            sourcesummary = ""
            For i = 0 To source.Count - 1
                sourcesummary &= globals.formatreading(source(i).reading, source(i).numformat) & ","
            Next i
            If sourcesummary.Length > 0 Then
                sourcesummary = sourcesummary.Substring(0, sourcesummary.Length - 1)
            Else
                sourcesummary = "no measurement calculated"
            End If
        End Function
    End Class

End Module
