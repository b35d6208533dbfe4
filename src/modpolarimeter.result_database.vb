' Stores each polarimeter result as one row of a local SQL Server Compact "results" table, and
' reads, counts, deletes and exports those rows. Rows are keyed by the numeric id i. A save takes
' the next id from max(i) and inserts the column and value strings built by output. A load asks
' for the same column list and hands the tab-separated reply to fromstring, which consumes the
' fields strictly by position, so both column lists and fromstring must change together. Each
' method opens the database itself; those with keepopen leave the connection open, and
' closedatabase or a later call closes it.
Option Strict Off
Option Explicit On
Imports System.Data.SqlServerCe


Partial Public Module modpolarimeter

    Partial Public Class classresult



        ''' <summary>
        ''' Inserts the current result as a new row with an id one past the largest stored id, or 0
        ''' when the lookup returns nothing. For example, a max(i) of "41" gives i = 42. exported is
        ''' reset to 0 and model and location are stamped from the current instrument and
        ''' configuration before the row strings are built. The database is closed on every path,
        ''' and the value returned is the outcome of the last step that ran.
        ''' </summary>
        Public Function savetodatabase() As Boolean

            Dim result As String
            Dim success As Boolean

            result = ""
            success = DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")

            If success Then
                ' An empty where clause applies max(i) to the whole table. An empty reply is
                ' treated below as an empty table.
                success = Get_Text_Generic("max(i)", "results", "", result)
            End If

            If success Then
                If Not result = "" Then
                    i = CLng(result) + 1
                Else
                    i = 0
                End If
                exported = 0
                model = instrument.model
                location = config.glp.instrlocation
                ' Both strings come from output with the same flags, so the column names and the
                ' values line up one to one.
                success = SQL.Add_To_Table("results", output(outputmodes.columnsonly, True, True), output(outputmodes.dataonly, True, True))
                ' The saved state is set on the module-level result object, not on Me.
                modpolarimeter.result.saved = resultsavedstates.needshistorysave
            End If

            ' Closes the database whether or not the open, the lookup or the insert succeeded.
            DB_Open(False, "", "")

            Return success

        End Function


        ''' <summary>
        ''' Deletes the row whose id equals the argument. The parameter i hides the class field i,
        ''' so the current record's id is not used. keepopen defaults to True, which leaves the
        ''' connection open so loops such as clearfiltered can delete many rows without reopening;
        ''' the caller must close it afterwards.
        ''' </summary>
        Public Function clearindividual(ByVal i As Integer, _
                        Optional ByVal keepopen As Boolean = True) As Boolean

            DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")
            clearindividual = SQL.Delete("results", "i=" & i.ToString)

            If Not keepopen Then
                DB_Open(False, "", "") 'close db
            End If

        End Function


        ''' <summary>
        ''' Deletes every row in the results table and always closes the database afterwards.
        ''' </summary>
        Public Function clearall() As Boolean

            DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")
            clearall = SQL.Delete_All("results")
            DB_Open(False, "", "")

        End Function


        ''' <summary>
        ''' Deletes the rows matching the filter one at a time and shows progress in the given
        ''' picture boxes. At the cfr protection level the filter is narrowed to rows that are both
        ''' exported and signed by an approver. filteroptions is a reference, so the caller's object
        ''' is changed while this runs, and its two fields are restored at the end. Returns False if
        ''' any delete fails or the audit-trail entry throws.
        ''' </summary>
        Public Function clearfiltered(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, _
                        Optional ByVal filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean

            Dim whereclause As String
            Dim itemstring As String
            Dim stillok As Boolean
            Dim failed As Boolean
            Dim startid As Long, itemcount As Long
            Dim itemi As Integer
            Dim saveexported As classconfig.classlogoptions.classfilteroptions.binaryoption
            Dim savesigned As classconfig.classlogoptions.classfilteroptions.binaryoption

            'switches to only return exported items - for protected level 2, 
            'no attempt to clear data in other situations should so this 
            'however bodge added for some devices, should have been delt with 
            'before now
            stillok = True
            failed = False : itemi = 0
            whereclause = "" : itemstring = "" : startid = 0

            If filteroptions Is Nothing Then
                ' With no filter supplied, a default filter object is used, so the original values
                ' restored at the end come from that object.
                filteroptions = New classconfig.classlogoptions.classfilteroptions
            End If
            ' These are saved because the cfr branch below overwrites the caller's settings.
            saveexported = filteroptions.exported
            savesigned = filteroptions.signedapprover
            If users.protectionlevel = classusers.protectionlevels.cfr Then
                filteroptions.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
                filteroptions.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
            End If

            ' The count is taken once, so the loop below makes exactly this many passes even if
            ' rows stop being deleted.
            itemcount = result.count(filteroptions, False)

            If itemcount > 0 Then

                'display progress
                picprogress.Visible = True
                drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(130), "")

                DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")

                'loop through filterred items from start id or end id, deleteing each
                'taking account of failure to delete perm items, until delete fails as
                'number of items is fixed so may get in an infinate loop if 
                'we just try to delete before current start or after current stop.
                'Also user can abor whilst dleeting, meaning from one system log entry
                'would mis a summary of what had been deleted
                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    ' -1 lies below every id, since saved ids start at 0, so the first min(i)
                    ' search finds the lowest matching row.
                    startid = -1
                Else
                    ' Long.MaxValue lies above every id, so the first max(i) search finds the
                    ' highest matching row.
                    startid = Long.MaxValue
                End If

                Dim i As Integer = 0
                ' Each pass deletes at most one row, the lowest or highest one that still matches.
                Do While i < itemcount And Not failed
                    drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(418), (i + 1).ToString & lang.names(88) & itemcount.ToString)
                    'find the oldest/newest record based on the starting id number
                    'note count may reduce as we go if we have to stop deleting because
                    'a perm item is encountered
                    whereclause = result.wheretext(filteroptions)

                    ' The filter is wrapped in brackets so the id bound applies to all of it. For
                    ' example, "a or b" becomes "(a or b) and (i >= 5)" rather than "a or b and (i
                    ' >= 5)".
                    If whereclause <> "" Then whereclause = "(" & whereclause & ") and "

                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        ' Deleted rows disappear, so stepping startid by one is enough to reach
                        ' the next row. For example, with matching ids 7 and 9 and startid -1, the
                        ' search returns 7, which is deleted. With startid now 0, the search
                        ' returns 9.
                        whereclause = whereclause & "(i >= " & startid.ToString & ")"
                        Get_Text_Generic("min(i)", "results", whereclause, itemstring)
                    Else
                        whereclause = whereclause & "(i <= " & startid.ToString & ")"
                        Get_Text_Generic("max(i)", "results", whereclause, itemstring)
                    End If

                    itemi = Convert.ToInt32(itemstring)

                    ' Once a delete fails, stillok stays False. The remaining passes still run and
                    ' update the progress display, but they delete nothing more.
                    If stillok Then
                        ' This uses the connection opened before the loop, and keepopen True stops
                        ' each delete from closing it.
                        stillok = result.clearindividual(itemi, True)
                    End If

                    i = i + 1

                    'next starting id for .oldestfirst is incremented else decremented
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        startid = startid + 1
                    Else
                        startid = startid - 1
                    End If
                Loop

                DB_Open(False, "", "")

                ' The audit entry is written once, after all deletes. An exception here is
                ' reported to the user as a failure.
                Try
                    syslog.add(classsyslog.types.audittrail, "Exported items cleared from result log.")
                Catch ex As Exception
                    failed = True
                End Try

                DB_Open(False, "", "")
                ' A failed delete or a failed log entry shows a single error dialog and makes the
                ' function return False.
                If failed Or Not stillok Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", 9, False, False, False, False, False, True, False, False)
                    stillok = False
                End If


                'restore display
                picprogress.Visible = False

            End If

            'restore user preferences
            filteroptions.exported = saveexported
            filteroptions.signedapprover = savesigned

            Return stillok

        End Function    'clearfiltered


        ''' <summary>
        ''' Returns the distinct dates found in the results table as display strings, sorted oldest
        ''' first, or newest first when newestfirst is set. At most 366 dates are kept. The cap is
        ''' applied before sorting, so which dates survive depends on the order Get_Table returns
        ''' them. An empty table gives an empty array, because ReDim to -1 creates zero elements.
        ''' </summary>
        Public Function recorddates(ByVal newestfirst As Boolean) As String()

            Const MAXARRAYSIZE As Integer = 2000
            ' Buffer for Get_Table: the first index is the column and the second is the record,
            ' with room for 2001 records.
            Dim datearray(1, MAXARRAYSIZE) As String
            Dim columns As Integer
            Dim i As Integer
            Dim success As Boolean
            Dim records As Integer
            Dim onlydate() As String

            'only one year displayed on res screen
            columns = 0 : records = 0
            DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")
            ' Only the distinct values of the date column are read, so datearray(0, n) holds the
            ' nth date.
            success = SQL.Get_Table("results", datearray, columns, records, "", "DISTINCT date", "")
            DB_Open(False, "", "")            'done with database close it

            If records > 366 Then
                records = 366
            End If
            ReDim onlydate(records - 1)
            Dim daterequired(records - 1) As Date
            For i = 0 To records - 1
                ' Stored dates are parsed with the first configured date format in the invariant
                ' culture. A stored date in any other layout makes ParseExact throw.
                daterequired(i) = Date.ParseExact(datearray(0, i), config.datetime.dateformatstring(0), Globalization.CultureInfo.InvariantCulture)
            Next
            ' Sorting as Date values, not strings, orders day-first or month-first text by
            ' calendar date.
            Array.Sort(daterequired)
            If newestfirst Then
                Array.Reverse(daterequired)
            End If
            For i = 0 To records - 1
                ' The output is reformatted in the user's current date format, which may differ
                ' from the stored one.
                onlydate(i) = daterequired(i).ToString(config.datetime.currentdateformat)
            Next
            Return onlydate

        End Function


        ''' <summary>
        ''' Loads the row with id i into this object. fulldata goes both to output, to pick the
        ''' column list, and to fromstring, to pick the parse layout, so the two always agree. After
        ''' a full load, the average limits are recalculated against the loaded method. keepopen
        ''' defaults to False and closes the database afterwards.
        ''' </summary>
        Public Function loadfromdatabase(ByVal i As Long, ByVal fulldata As Boolean, _
                            Optional ByVal keepopen As Boolean = False) As Boolean

            Dim success As Boolean
            Dim callresult As String
            Dim dbstr() As String

            'read heading and string, split to array and convert basics
            callresult = ""
            ' average and method must exist before fromstring fills them and before calclimits
            ' uses them.
            If average Is Nothing Then
                average = New classreading
            End If
            If method Is Nothing Then
                method = New classmethods.classmethod
            End If

            success = DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")
            If success Then success = Get_Text_Generic(output(outputmodes.columnsonly, fulldata, True), "results", "i=" & i.ToString, callresult)

            If success Then
                ' The reply holds one row with its fields joined by tabs, in the order of the
                ' requested column list.
                dbstr = callresult.Split(vbTab)
                fromstring(dbstr, fulldata)
                If fulldata Then
                    average.calclimits(method)
                End If
            End If

            If Not keepopen Then
                DB_Open(False, "", "")
            End If

            Return success

        End Function

        ''' <summary>
        ''' Closes a connection that an earlier call with keepopen True left open.
        ''' </summary>
        Public Sub closedatabase()

            'close database connection
            DB_Open(False, "", "")

        End Sub

        ''' <summary>
        ''' Counts saved rows, filtered by user name, by date string or by both. With neither filter
        ''' every row is counted. Single quotes are doubled so a value becomes a valid SQL literal,
        ''' for example O'Neil gives 'O''Neil'. keepopen False closes the database afterwards.
        ''' </summary>
        Public Function noofsavedresults(Optional ByVal keepopen As Boolean = False, _
                                        Optional ByVal filterdate As String = "", _
                                        Optional ByVal filterusername As String = "") As Long

            Dim wherestring As String
            Dim noofrecords As Long

            DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")
            wherestring = ""

            If (Not filterusername = "") And (Not filterdate = "") Then
                ' user is in square brackets because USER is a reserved word in SQL Server.
                wherestring = "[user]='" & filterusername.Replace("'", "''") & "' and date='" & filterdate.Replace("'", "''") & "'"
            ElseIf Not filterusername = "" Then
                wherestring = "[user]='" & filterusername.Replace("'", "''") & "'"
            ElseIf Not filterdate = "" Then
                ' wherestring is still empty at this point, so the leading space is harmless.
                wherestring = wherestring & " date='" & filterdate.Replace("'", "''") & "'"
            End If

            noofrecords = SQL.Count("results", "i", wherestring)
            If Not keepopen Then
                DB_Open(False, "", "")
            End If
            Return noofrecords

        End Function


        ''' <summary>
        ''' Fills one display row from this result. Cells 0 to 5 are date, time, batch, user,
        ''' reading and temperature. When includeod is set, cell 6 is the od value. The method cell
        ''' comes next, at index 6 or 7, so the caller's array needs at least 7 or 8 elements.
        ''' </summary>
        Public Sub tostringarray(ByRef stringarray() As String, _
                        ByVal includeod As Boolean)

            'converts record to string array for use by seperate array display routines

            Dim index As Integer

            index = 6

            'common part of output table
            stringarray(0) = config.datetime.datestrformat(average.vdate)
            stringarray(1) = average.time
            stringarray(2) = batch
            stringarray(3) = user
            stringarray(4) = formatreading(average.reading, average.numformat)
            stringarray(5) = average.temp(0).ToString(method.resoltempstring)

            'id type dependant part of output table
            If includeod Then
                stringarray(6) = average.od.ToString("0.0")
                index = 7
            End If

            If methods.usemethods Then
                stringarray(index) = method.name
            Else
                ' With methods switched off, the method cell describes the settings by scale, tc
                ' and wavelength separated by spaces.
                stringarray(index) = method.scale & " " & method.tc & " " & CStr(method.wavelength)
            End If

        End Sub

        ''' <summary>
        ''' Reads the fields in a fixed order. indexPlusOne advances the index before each read, so
        ''' element 0 is the id and the first indexPlusOne read gets element 1. Any group that is
        ''' not used still moves the index by its full width, so every later field keeps its
        ''' position.
        ''' </summary>
        Public Sub fromstring(ByRef stringarray() As String, ByVal fulldata As Boolean)

            'General Column Layout
            '1) IF FULLDATA
            'method, scale, tc, resoltemp, range, speed, wavelen
            'order must corresond to string as it is procssed
            '2) ELSE
            'averagedate, time

            Dim i As Integer
            Dim index As Integer


            index = 0

            'init sub objects if not already done so
            If average Is Nothing Then
                average = New classreading
            End If
            If method Is Nothing Then
                method = New classmethods.classmethod
            End If
            ' Four stats slots are created because the full layout below reads stats(0) to
            ' stats(3).
            For i = 0 To 3
                If stats(i) Is Nothing Then
                    stats(i) = New classstat
                End If
            Next

            'common part of output table
            Me.i = Convert.ToInt64(stringarray(index))
            ' An unreadable reading is stored as 999999 rather than aborting the load. Other
            ' fields that are not wrapped in Try still throw on bad text.
            Try
                average.reading = Convert.ToSingle(stringarray(indexPlusOne(index)))
            Catch ex As Exception
                average.reading = 999999
            End Try
            average.numformat = Convert.ToInt16(stringarray(indexPlusOne(index)))
            ' Five consecutive fields fill temp(0) to temp(4).
            For i = 0 To 4
                average.temp(i) = Convert.ToSingle(stringarray(indexPlusOne(index)))
            Next
            average.od = Convert.ToSingle(stringarray(indexPlusOne(index)))

            average.datenum = Convert.ToDateTime(stringarray(indexPlusOne(index)))
            average.time = stringarray(indexPlusOne(index))
            average.vdate = stringarray(indexPlusOne(index))

            batch = stringarray(indexPlusOne(index))
            user = stringarray(indexPlusOne(index))

            ' exported receives the raw string and relies on the late conversion that Option
            ' Strict Off allows.
            exported = stringarray(indexPlusOne(index))

            If fulldata Then
                peltierstatus = Convert.ToByte(stringarray(indexPlusOne(index)))
                serialno = stringarray(indexPlusOne(index))
                software = stringarray(indexPlusOne(index))
                lastzero = stringarray(indexPlusOne(index))
                lastspan = stringarray(indexPlusOne(index))
                servicestatus = stringarray(indexPlusOne(index))
                average.secreading = Convert.ToDouble(stringarray(indexPlusOne(index)))
                average.secnumformat = Convert.ToByte(stringarray(indexPlusOne(index)))
                average.equation = Convert.ToSByte(stringarray(indexPlusOne(index)))
                model = stringarray(indexPlusOne(index))
                location = stringarray(indexPlusOne(index))
                usertype = stringarray(indexPlusOne(index))

                stats(0).stddev = Convert.ToSingle(stringarray(indexPlusOne(index)))
                stats(1).stddev = Convert.ToSingle(stringarray(indexPlusOne(index)))
                stats(2).stddev = Convert.ToSingle(stringarray(indexPlusOne(index)))
                stats(3).stddev = Convert.ToSingle(stringarray(indexPlusOne(index)))

                ' A misc value that cannot be converted is skipped, and that slot keeps whatever
                ' value it held before.
                For i = 0 To 4
                    Try
                        average.misc(i) = Convert.ToDouble(stringarray(indexPlusOne(index)))
                    Catch ex As Exception
                    End Try
                Next

                'Method 
                method.name = stringarray(indexPlusOne(index))
                method.active = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.scale = stringarray(indexPlusOne(index))
                method.tc = stringarray(indexPlusOne(index))
                method.settemp = Convert.ToSingle(stringarray(indexPlusOne(index)))
                method.resol = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.stability.mode = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.stability.parameter = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.stability.value = Convert.ToSingle(stringarray(indexPlusOne(index)))
                method.stability.noof = Convert.ToInt16(stringarray(indexPlusOne(index)))

                ' Cleared first so that reloading into the same object does not add limits to the
                ' old list.
                method.limits.items.Clear()
                ' Three limit slots of three fields each: parameter, lower and upper. An unset
                ' slot still moves past its two bound fields, so for example a notset parameter
                ' read at index 40 leaves the next read at 43.
                For i = 0 To 2
                    Dim limititem As New classmethods.classmethod.classlimits.classlimititem
                    limititem.parameter = Convert.ToByte(stringarray(indexPlusOne(index)))
                    If limititem.parameter <> classmethods.classmethod.classlimits.parameters.notset Then
                        limititem.lower = Convert.ToSingle(stringarray(indexPlusOne(index)))
                        limititem.upper = Convert.ToSingle(stringarray(indexPlusOne(index)))
                        method.limits.items.Add(limititem)
                    Else
                        index = index + 2 ' jump over readings
                    End If
                Next
                ' Six method equation constants. A bad value keeps the previous constant, as with
                ' misc above.
                For i = 0 To 5
                    Try
                        method.eqconsts(i) = Convert.ToDouble(stringarray(indexPlusOne(index)))
                    Catch ex As Exception
                    End Try
                Next

                method.secmode = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.secscale = stringarray(indexPlusOne(index))
                method.sectc = stringarray(indexPlusOne(index))
                method.secresol = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.resoltemp = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.multi = Convert.ToSingle(stringarray(indexPlusOne(index)))
                method.tubelength = Convert.ToSingle(stringarray(indexPlusOne(index)))

                method.range = Convert.ToInt16(stringarray(indexPlusOne(index)))
                method.wavelength = Convert.ToInt16(stringarray(indexPlusOne(index)))
                method.scans = Convert.ToInt16(stringarray(indexPlusOne(index)))
                ' These six constants go to this result's own eqconsts, not the method's.
                For i = 0 To 5
                    Try
                        eqconsts(i) = Convert.ToDouble(stringarray(indexPlusOne(index)))
                    Catch ex As Exception
                    End Try
                Next

                'get time for average and delete as that result output
                index = index + 1

                ' Ten scan slots of five fields each follow. Slots at or beyond method.scans are
                ' stepped over by five, so the signature block always starts at the same position.
                ' For example, scans = 3 reads three readings and skips 35 fields.
                If source Is Nothing Then
                    source = New List(Of classreading)
                Else
                    source.Clear()
                End If
                For i = 0 To 9
                    If i < method.scans Then
                        Dim sourcer As New classreading

                        sourcer.time = stringarray(indexPlusOne(index))
                        ' String fields are assigned to numeric members here and converted at run
                        ' time under Option Strict Off.
                        sourcer.reading = stringarray(indexPlusOne(index))
                        sourcer.temp(0) = stringarray(indexPlusOne(index))
                        sourcer.numformat = stringarray(indexPlusOne(index))
                        sourcer.misc(0) = stringarray(indexPlusOne(index))
                        source.Add(sourcer)
                    Else
                        index = index + 5
                    End If
                Next

                ' Three signature blocks of five fields each follow, in the order submitter,
                ' reviewer, approver.
                With signaturesubmitter
                    .name = stringarray(indexPlusOne(index))
                    .type = stringarray(indexPlusOne(index))
                    .result = Convert.ToByte(stringarray(indexPlusOne(index)))
                    .comment = stringarray(indexPlusOne(index))
                    .datetime = Convert.ToDateTime(stringarray(indexPlusOne(index)))
                End With

                With signaturereviewer
                    .name = stringarray(indexPlusOne(index))
                    .type = stringarray(indexPlusOne(index))
                    .result = Convert.ToByte(stringarray(indexPlusOne(index)))
                    .comment = stringarray(indexPlusOne(index))
                    .datetime = Convert.ToDateTime(stringarray(indexPlusOne(index)))
                End With

                With signatureapprover
                    .name = stringarray(indexPlusOne(index))
                    .type = stringarray(indexPlusOne(index))
                    .result = Convert.ToByte(stringarray(indexPlusOne(index)))
                    .comment = stringarray(indexPlusOne(index))
                    .datetime = Convert.ToDateTime(stringarray(indexPlusOne(index)))
                End With

                readtype = Convert.ToByte(stringarray(indexPlusOne(index)))

                method.loadpicture(False)

            Else 'basic data only

                ' The basic layout holds only seven method fields after the common part.
                method.name = stringarray(indexPlusOne(index))
                method.scale = stringarray(indexPlusOne(index))
                method.tc = stringarray(indexPlusOne(index))
                method.resoltemp = Convert.ToByte(stringarray(indexPlusOne(index)))
                method.wavelength = Convert.ToInt16(stringarray(indexPlusOne(index)))
                method.tubelength = stringarray(indexPlusOne(index))
                method.scans = Convert.ToInt16(stringarray(indexPlusOne(index)))

            End If

        End Sub

        ''' <summary>
        ''' Increments the caller's index through ByRef and returns the new value, so each
        ''' stringarray(indexPlusOne(index)) reads the next field.
        ''' </summary>
        Private Function indexPlusOne(ByRef index As Integer) As Integer
            index = index + 1
            Return index
        End Function


        ''' <summary>
        ''' Returns True when any limit item of the currently selected method has the given
        ''' parameter and has failed. Bit n of result.average.limlo or limhi marks item n as below
        ''' or above its bound. For example, with items [a, b], parameter b and limhi = 2, bit 1 is
        ''' set, so the result is True. The module result and the selected method are used, not Me.
        ''' </summary>
        Public Function limitfailed(parameter As classmethods.classmethod.classlimits.parameters) As Boolean

            Dim failed As Boolean
            Dim i As Byte

            failed = False
            For i = 1 To methods.items(methods.selected).limits.items.Count
                If (methods.items(methods.selected).limits.items(i - 1).parameter = parameter) _
                    AndAlso ((((result.average.limlo And (1 << (i - 1))) <> 0) _
                        Or ((result.average.limhi And (1 << (i - 1))) <> 0))) Then
                    failed = True
                End If
            Next

            Return failed

        End Function


        ''' <summary>
        ''' Builds one CSV line of column names when header is True, or of values when it is False.
        ''' Each group is added only when its bit is set in outputfields. The two scan/extra groups
        ''' check config.record.limsoutputfields instead. Columns follow the order of the code, not
        ''' the bit values, so calls with the same mask give matching header and data lines.
        ''' </summary>
        Public Function outputcsv(ByVal header As Boolean, ByVal outputfields As Integer) As String

            'this should output relevent data for communication to spreadsheet programs and printout
            'for a data logger or small computer.
            'header true gives column headings, false values

            Dim i As Integer
            Dim csv As String
            Dim temp As String, temp2 As String

            temp = "" : temp2 = ""
            csv = ""

            ' Under Option Strict Off, the masked integer is used as the condition, so any nonzero
            ' value counts as True.
            If (outputfields And 4) Then
                If header Then
                    csv = csv & "serialno,"
                Else
                    csv = csv & serialno & ","
                End If
            End If
            If (outputfields And 2) Then
                If header Then
                    csv = csv & "model,"
                Else
                    csv = csv & model & ","
                End If
            End If
            If (outputfields And 8) Then
                If header Then
                    csv = csv & "location,"
                Else
                    csv = csv & location & ","
                End If
            End If
            If (outputfields And 16) Then
                If header Then
                    csv = csv & "software,"
                Else
                    csv = csv & software & ","
                End If
            End If
            If (outputfields And 32) Then
                If header Then
                    csv = csv & "lastzero,"
                Else
                    csv = csv & lastzero & ","
                End If
            End If
            If (outputfields And 64) Then
                If header Then
                    csv = csv & "lastspan,"
                Else
                    csv = csv & lastspan & ","
                End If
            End If

            If (outputfields And 128) Then
                If header Then
                    csv = csv & "date,"
                Else
                    csv = csv & average.vdate & ","
                End If
            End If
            If (outputfields And 256) Then
                If header Then
                    csv = csv & "time,"
                Else
                    csv = csv & average.time & ","
                End If
            End If

            If (outputfields And 1024) Then
                If header Then
                    csv = csv & "batch,"
                Else
                    csv = csv & batch & ","
                End If
            End If
            If (outputfields And 2048) Then
                If header Then
                    csv = csv & "user,"
                Else
                    csv = csv & user & ","
                End If
            End If
            If (outputfields And 4096) Then
                If header Then
                    csv = csv & "usertype,"
                Else
                    csv = csv & usertype & ","
                End If
            End If
            If (outputfields And 8192) Then
                If header Then
                    csv = csv & "reading,"
                Else
                    csv = csv & formatreading(average.reading, average.numformat) & ","
                End If
            End If
            If (outputfields And 16384) Then
                If header Then
                    csv = csv & "temp,"
                Else
                    csv = csv & average.temp(0).ToString(method.resoltempstring) & ","
                End If
            End If
            If (outputfields And 32768) Then
                If header Then
                    If methods.usemethods Then
                        csv = csv & "method,"
                    End If
                    csv = csv & "scale,tc,wavelength,settemp,tubelen,multifactor,range,stability,"
                Else
                    If methods.usemethods Then
                        csv = csv & method.name & ","
                    End If
                    ' Degree signs in the scale are replaced with apostrophes in the output.
                    csv = csv & method.scale.Replace("°", "'") & "," & method.tc & "," & CStr(method.wavelength) & _
                            "," & method.settemp.ToString("0.0") & "," & method.tubelength.ToString & _
                            "," & method.multi.ToString("0.0") & "," & method.rangebasicstring & "," & _
                                method.stabilitysummary(True) & ","
                End If
            End If

            If (outputfields And 65536) Then
                If header Then
                    csv = csv & "limits,"
                Else
                    If method.limits.items.Count > 0 Then
                        ' The result passes when no low or high flag is set. The word pass or fail
                        ' comes first, then the limits joined by semicolons, all in one cell.
                        If (average.limlo + average.limhi) = 0 Then
                            csv = csv & "pass;" & method.limitssummary(";") & ","
                        Else
                            csv = csv & "fail;" & method.limitssummary(";") & ","
                        End If
                    Else
                        csv = csv & "none,"
                    End If
                End If
            End If


            ' Always writes 30 scan columns plus two stddev columns. Empty slots beyond
            ' method.scans write ",,," so later columns stay aligned with the header.
            If (config.record.limsoutputfields And 131072) Then
                If header Then
                    For i = 0 To 9
                        csv = csv & "scan" & (i + 1).ToString & "_time,"
                        csv = csv & "scan" & (i + 1).ToString & "_reading,"
                        csv = csv & "scan" & (i + 1).ToString & "_temp,"
                    Next
                    csv = csv & "stddev_reading,stddev_temp,"
                Else
                    For i = 0 To 9
                        If i < method.scans Then
                            temp = formatreading(source(i).reading, source(i).numformat)
                            csv = csv & source(i).time & ","
                            csv = csv & temp & ","
                            csv = csv & source(i).temp(0).ToString(method.resoltempstring) & ","
                        Else
                            csv = csv & ",,,"
                        End If

                    Next
                    ' variabledisplay fills temp2 with the reading stddev formatted to the
                    ' average's extra decimal places.
                    variabledisplay(stats(0).stddev, average.numformatextradp, temp2)
                    csv = csv & temp2 & "," & _
                                stats(1).stddev.ToString(method.resoltempstring & "0") & ","
                End If
            End If

            If (outputfields And 262144) Then
                If header Then
                    csv = csv & signaturesubmitter.output(outputmodes.columnsonlycsv, "submit") & ","
                Else
                    csv = csv & signaturesubmitter.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If
            If (outputfields And 524288) Then
                If header Then
                    csv = csv & signaturereviewer.output(outputmodes.columnsonlycsv, "review") & ","
                Else
                    csv = csv & signaturereviewer.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If
            If (outputfields And 1048576) Then
                If header Then
                    csv = csv & signatureapprover.output(outputmodes.columnsonlycsv, "approve") & ","
                Else
                    csv = csv & signatureapprover.output(outputmodes.dataonlycsv, "") & ","
                End If
            End If

            ' The header names seven columns. Each equation case below writes exactly seven cells,
            ' leaving the unused ones empty. For example, case 102 puts the angle in column 1 and
            ' eqconsts(3) in column 4. Below 102 no cells are added.
            If (config.record.limsoutputfields And 131072) Then
                If header Then
                    csv = csv & "angle,degz,pol,conc,brix,sucrose,moisture,"
                Else
                    If method.scaleequation >= 102 Then
                        Select Case method.scaleequation
                            Case 102
                                temp = formatreading(average.misc(0), calcdeganumformat(average.misc(0), False))
                                csv = csv & temp & ",,,"
                                csv = csv & eqconsts(3).ToString("0.0000") & ",,,,"
                            Case 107
                                temp = formatreading(average.misc(0), calcdeganumformat(average.misc(0), False))
                                csv = csv & temp & ",,,"
                                csv = csv & eqconsts(3).ToString("0.0000") & ",,,"
                                csv = csv & eqconsts(4).ToString("0.0000") & ","
                            Case 103, 108
                                temp = formatreading(average.misc(0), calcdeganumformat(average.misc(0), False))
                                csv = csv & temp & ",,,"
                                csv = csv & eqconsts(2).ToString("0.0000") & ",,,,"
                            Case 104
                                csv = csv & ","
                                temp = formatreading(average.misc(0), calcdegznumformat(average.misc(0), False))
                                csv = csv & temp & ","
                                ' Case 104 leaves the angle empty and fills degz and pol, then
                                ' eqconsts(3) in the brix column.
                                variabledisplay(average.misc(1), average.numformat, temp)
                                csv = csv & temp & ",,"
                                csv = csv & eqconsts(3).ToString("0.00") & ","
                                ' With purity equation 2, average.eqconsts(5) fills the sucrose
                                ' column. Otherwise that column stays empty.
                                If method.scaleequation = 104 And config.service.purityequ = 2 Then
                                    csv = csv & average.eqconsts(5).ToString("0.000") & ",,"
                                Else
                                    csv = csv & ",,"
                                End If
                            Case 105, 106
                                temp = formatreading(average.misc(0), calcdeganumformat(average.misc(0), False))
                                csv = csv & temp & ",,,"
                                csv = csv & eqconsts(3).ToString("0.0000") & ",,,,"
                        End Select
                    End If
                End If
            End If

            ' Every field is written with a trailing comma, so removing the last character leaves
            ' a clean list. When no bit is set the line stays empty.
            If Not csv = "" Then 'remove unwanted trailing comma
                csv = csv.Substring(0, csv.Length - 1)
            End If

            Return csv

        End Function


        ''' <summary>
        ''' Counts all saved results, closes the database and returns the count through nosaved. At
        ''' or above MAXSAVEDRESULTS it shows the full message and returns True. At or above
        ''' WARNSAVEDRESULTS it shows a warning and returns True unless the dialog returns 1. Both
        ''' cases write an audit-trail entry. Below the warning level it returns False.
        ''' </summary>
        Public Function capacitywarnings(Optional ByRef nosaved As Long = 0) As Boolean

            Dim failed As Boolean

            failed = False

            nosaved = result.noofsavedresults(False, "", "")

            'if reached max advise user
            If nosaved >= MAXSAVEDRESULTS Then
                msgpopup.showdialog(lang.names(13), lang.dialogsnext(649, 4) & vbNewLine & vbNewLine & _
                            lang.dialogsnext(642, 2), lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
                syslog.add(classsyslog.types.audittrail, "Saved Results full message displayed.")
                failed = True
                'start warning size set up to result max length
            ElseIf nosaved >= WARNSAVEDRESULTS Then
                If msgpopup.showdialog(lang.names(13), lang.dialogsnext(654, 3) & vbNewLine & vbNewLine & _
                            lang.dialogsnext(642, 2), lang.keyrefs(16), 7, False, False, False, False, False, True, False, False) <> 1 Then
                    failed = True
                End If
                syslog.add(classsyslog.types.audittrail, "Saved Results approaching full message displayed.")
            End If

            Return failed

        End Function

    End Class

End Module
