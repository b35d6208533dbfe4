' Holds one measurement result and the routines that export or flag stored results in the results
' database. The constructors set up the result's copied method, readings, statistics and signature
' slots. The export and marking routines share one walk over the results table. They count the
' matching rows, open the database, then repeatedly ask for the smallest id (oldest first) or
' largest id (newest first) past a moving cursor that also satisfies the filter from wheretext.
' They act on that row and step the cursor by one. count and the loops both use wheretext, so the
' number of iterations matches the rows the queries can reach.
Imports System.IO
Imports ADP600.SQL
Imports O2S.Components.PDF4NET.PDFFile
Imports O2S.Components.PDF4NET
Imports System.Drawing.Imaging
Imports O2S.Components.PDF4NET.Fonts
Imports System.Collections.Generic


Partial Public Module modpolarimeter

    Partial Public Class classresult
        Public i As Int64
        ''' <summary>
        ''' Export flag for the result; markasexported writes 1 into the matching database column,
        ''' and wheretext filters that column as 0 or 1.
        ''' </summary>
        Public exported As Byte
        Public batch As String = "-"
        Public user As String = "-"
        Public loggedinuser As String = ""
        ''' <summary>
        ''' Upper bound 6 gives seven slots; the main constructor copies the caller's constants into
        ''' them element by element.
        ''' </summary>
        Public eqconsts(6) As Double
        Public errors As String = ""
        Public detectionparamters As String = ""
        Public lastzero As String
        Public lastspan As String
        ''' <summary>
        ''' Both instrument fields are read once, when the object is constructed, so a result keeps
        ''' the software and serial values current at that moment.
        ''' </summary>
        Public software As String = instrument.software(True, False, False)
        Public serialno As String = instrument.serialno
        ''' <summary>
        ''' Defaults to two dash placeholders separated by a comma.
        ''' </summary>
        Public servicestatus As String = "-,-"
        Public signaturesubmitter As classsignature
        Public signaturereviewer As classsignature
        Public signatureapprover As classsignature

        Public method As classmethods.classmethod
        Public average As classreading
        Public source As List(Of classreading)
        ''' <summary>
        ''' Upper bound 4 gives five slots; the main constructor creates entries 0 through 3 only.
        ''' </summary>
        Public stats(4) As classstat

        ''' <summary>
        ''' Builds a result for a new measurement: it takes calibration dates, a private copy of the
        ''' method, empty reading containers and the equation constants. The zero and span dates are
        ''' looked up by the wavelength of the globally selected method in methods, not by
        ''' sourcemethod's wavelength.
        ''' </summary>
        Public Sub New(ByVal sourcemethod As classmethods.classmethod, _
                       ByVal _eqconsts() As Double,
                       Optional ByVal _batch As String = "-",
                       Optional ByVal _user As String = "-")
            lastzero = newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).current_zero_date_regional
            lastspan = newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).current_span_date_regional
            average = New classreading
            method = New classmethods.classmethod
            ' Copies sourcemethod's contents into a newly created classmethod instead of storing
            ' the caller's reference.
            methods.copycontents(sourcemethod, method)
            source = New List(Of classreading)
            stats(0) = New classstat
            stats(1) = New classstat
            stats(2) = New classstat
            stats(3) = New classstat
            batch = _batch
            user = _user
            ' The loop runs to the source's upper bound, so _eqconsts may have at most seven
            ' elements or the assignment throws IndexOutOfRangeException. A shorter array leaves
            ' the remaining slots at 0.
            For i As Integer = 0 To UBound(_eqconsts)
                eqconsts(i) = _eqconsts(i)
            Next
            signaturesubmitter = New classsignature
            signaturereviewer = New classsignature
            signatureapprover = New classsignature
        End Sub
        ''' <summary>
        ''' Creates only the three signature objects; method, average, source and stats stay
        ''' Nothing. The export routines use an instance built this way and fill it per row through
        ''' loadfromdatabase.
        ''' </summary>
        Public Sub New()
            signaturesubmitter = New classsignature
            signaturereviewer = New classsignature
            signatureapprover = New classsignature
        End Sub

        ''' <summary>
        ''' Writes every result matching filteroptions to a CSV file: a header row, then one line
        ''' per record. It returns True unless a record fails to load or a file, folder or write
        ''' step fails. When no rows match, nothing is drawn or written and it returns True.
        ''' </summary>
        Public Function exporttocsv(ByRef picprogress As PictureBox,
                              ByRef picboxIcon As PictureBox,
                              ByVal outputfile As String,
                              ByVal path As String,
                              Optional filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean

            Dim ret As String = ""
            exporttocsv = True
            Dim exporterror As Boolean = False
            Dim newfile As StreamWriter = Nothing
            Dim lastrecordid As Int64 = 0
            Dim temp As String = ""
            Dim recordstring As String = ""

            ' A single scratch instance is reused for every row and also produces the column
            ' header, so each loadfromdatabase call overwrites the previous record.
            Dim thisresult As New classresult
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            ' count opens the results database if needed and closes it again because leaveopen is
            ' False, so the open that follows is a fresh one.
            Dim totalresults As Int64 = result.count(filteroptions, False)
            If totalresults > 0 Then
                picprogress.Visible = True
                drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(130), "") 'exportando archivos

                Dim directory As New DirectoryInfo(path)
                If Not directory.Exists Then
                    Try
                        directory.Create()
                    Catch ex As Exception
                        exporttocsv = False
                    End Try
                End If

                If Not exporterror Then
                    SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "<results-db-password>")

                    ' The cursor starts just outside the id range: -1 makes the first "i >= -1"
                    ' query find the lowest matching id, and Int64.MaxValue makes the first "i <=
                    ' max" query find the highest.
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        lastrecordid = -1 'default value
                    Else
                        lastrecordid = Int64.MaxValue
                    End If

                    Try
                        ' The file name is appended directly to path, so path must already end
                        ' with a directory separator.
                        newfile = New StreamWriter(path & outputfile)
                    Catch ex As Exception
                        exporterror = True
                    End Try
                End If

                If Not exporterror Then 'builds column names
                    Try
                        ' The header passes True to outputcsv to get column names, prefixed by an
                        ' index column that the data rows fill with the loop counter.
                        newfile.WriteLine("index," & thisresult.outputcsv(True, Integer.MaxValue))
                    Catch ex As Exception
                        exporterror = True
                    End Try
                End If

                Dim thiscounter As Int32 = 0
                ' The loop runs once per counted row and stops early only when a write or open
                ' step sets exporterror.
                Do Until thiscounter >= totalresults Or exporterror
                    drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(303) & lang.names(13), (thiscounter + 1).ToString & lang.names(88) & totalresults.ToString)

                    ' Example: a filter for batch B7, oldest first, with the cursor at 42 gives
                    ' "((batch='B7')) and (i >= 42)". min(i) then returns the next matching id,
                    ' say 45, which is loaded, and the cursor moves to 46 for the next pass.
                    recordstring = thisresult.wheretext(filteroptions)
                    If recordstring <> "" Then recordstring = "(" & recordstring & ") and "
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        recordstring = recordstring & "(i >= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("min(i)", "results", recordstring, temp)
                    Else
                        recordstring = recordstring & "(i <= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("max(i)", "results", recordstring, temp)
                    End If
                    lastrecordid = Convert.ToInt64(temp)

                    ' A row that cannot be loaded still produces a line, the literal text "error".
                    ' Export then continues with the next id but the function returns False.
                    If thisresult.loadfromdatabase(lastrecordid, True, True) Then
                        ' The first CSV field is the zero-based position in the export, not the
                        ' database id.
                        ret = thiscounter.ToString & "," & thisresult.outputcsv(False, Integer.MaxValue)
                    Else
                        ret = "error"
                        exporttocsv = False
                    End If

                    Try
                        newfile.WriteLine(ret)
                    Catch ex As Exception
                        exporterror = True
                        exporttocsv = False
                    End Try

                    ' Stepping one past the id just handled makes the next min or max query skip
                    ' it, so each row is visited once.
                    thiscounter += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        lastrecordid += 1
                    Else
                        lastrecordid -= 1
                    End If
                Loop

                DB_Open(False, "", "")

                Try
                    newfile.Close()
                Catch ex As Exception
                    exporterror = True
                End Try
                ' A failed write or close shows one shared error dialog and forces the return
                ' value to False.
                DB_Open(False, "", "")
                If exporterror Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", 9, False, False, False, False, False, True, False, False)
                    exporttocsv = False
                End If

                picprogress.Visible = False
            End If

        End Function

        ''' <summary>
        ''' Same walk as exporttocsv, but writes an XML document. An ASCII declaration and a results
        ''' root element come first, then one outputxml fragment per record, then the closing root
        ''' tag. The return value follows the same rules as the CSV export.
        ''' </summary>
        Public Function exporttoxml(ByRef picprogress As PictureBox,
                                    ByRef picboxIcon As PictureBox,
                                    ByVal outputfile As String,
                                    ByVal path As String,
                                    Optional filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As Boolean

            Dim ret As String = ""
            exporttoxml = True
            Dim exporterror As Boolean = False
            Dim newfile As StreamWriter = Nothing
            Dim lastrecordid As Int64 = 0
            Dim temp As String = ""
            Dim recordstring As String = ""

            Dim thisresult As New classresult
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            Dim totalresults As Int64 = result.count(filteroptions, False)
            If totalresults > 0 Then
                picprogress.Visible = True
                drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(130), "") 'exportando archivos

                Dim directory As New DirectoryInfo(path)
                If Not directory.Exists Then
                    Try
                        directory.Create()
                    Catch ex As Exception
                        exporttoxml = False
                    End Try
                End If

                If Not exporterror Then
                    SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "<results-db-password>")

                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        lastrecordid = -1 'default value
                    Else
                        lastrecordid = Int64.MaxValue
                    End If

                    Try
                        newfile = New StreamWriter(path & outputfile)
                    Catch ex As Exception
                        exporterror = True
                    End Try
                End If

                If Not exporterror Then
                    Try
                        ' The declaration and opening root tag go in one write, so a failure here
                        ' stops the export before any record is read.
                        newfile.WriteLine("<?xml version=""1.0"" encoding=""US-ASCII"" standalone=""yes""?>" & vbCrLf & "<results>")
                    Catch ex As Exception
                        exporterror = True
                    End Try
                End If

                Dim thiscounter As Int32 = 0
                Do Until thiscounter >= totalresults Or exporterror
                    drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(303) & lang.names(13), (thiscounter + 1).ToString & lang.names(88) & totalresults.ToString)

                    recordstring = thisresult.wheretext(filteroptions)
                    If recordstring <> "" Then recordstring = "(" & recordstring & ") and "
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        recordstring = recordstring & "(i >= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("min(i)", "results", recordstring, temp)
                    Else
                        recordstring = recordstring & "(i <= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("max(i)", "results", recordstring, temp)
                    End If
                    lastrecordid = Convert.ToInt64(temp)

                    ' As in the CSV export, a row that fails to load is written as the bare text
                    ' "error" inside the results element.
                    If thisresult.loadfromdatabase(lastrecordid, True, True) Then
                        ret = thisresult.outputxml(False, Integer.MaxValue)
                    Else
                        ret = "error"
                        exporttoxml = False
                    End If

                    Try
                        newfile.WriteLine(ret)
                    Catch ex As Exception
                        exporterror = True
                        exporttoxml = False
                    End Try

                    thiscounter += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        lastrecordid += 1
                    Else
                        lastrecordid -= 1
                    End If
                Loop

                DB_Open(False, "", "")

                Try
                    ' The closing tag is written just before Close, so a document cut short by a
                    ' write error has no closing root element.
                    newfile.WriteLine("</results>")
                    newfile.Close()
                Catch ex As Exception
                    exporterror = True
                End Try
                DB_Open(False, "", "")
                If exporterror Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", 9, False, False, False, False, False, True, False, False)
                    exporttoxml = False
                End If

                picprogress.Visible = False
            End If

        End Function

        ''' <summary>
        ''' Sets the exported column to 1 on every row matching filteroptions, in the order the
        ''' filter asks for. It uses the same cursor walk as the exports but loads no records. It
        ''' returns the result of opening the database; when that fails the loop does not run, and
        ''' no log entry is added.
        ''' </summary>
        Public Function markasexported(ByRef picprogress As PictureBox,
                                       ByRef picboxIcon As PictureBox,
                                       ByVal filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
            markasexported = True
            Dim whereclause As String = ""
            Dim temp As String = ""
            Dim recordstring As String = ""
            Dim thiscount As Int64 = 0
            Dim lastrecordid As Int64 = 0
            ' Uses this instance's count, whereas the exports call count on the global result
            ' object; both build their WHERE text from the same filter.
            Dim totalresults As Int64 = count(filteroptions, False)
            If totalresults > 0 Then
                markasexported = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "<results-db-password>")

                If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                    lastrecordid = -1 'default value
                Else
                    lastrecordid = Int64.MaxValue
                End If

                picprogress.Visible = True
                Do Until thiscount >= totalresults Or markasexported = False
                    drawprogress(picprogress, picboxIcon, lang.names(120), lang.dialogs(681), (thiscount + 1).ToString & lang.names(88) & totalresults.ToString)

                    ' The filter is rebuilt on each pass; the only part that changes is the cursor
                    ' bound added after it.
                    recordstring = result.wheretext(filteroptions)
                    If recordstring <> "" Then recordstring = "(" & recordstring & ") and "
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        recordstring = recordstring & "(i >= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("min(i)", "results", recordstring, temp)
                    Else
                        recordstring = recordstring & "(i <= " & lastrecordid.ToString & ")"
                        Get_Text_Generic("max(i)", "results", recordstring, temp)
                    End If
                    lastrecordid = Convert.ToInt64(temp)
                    ' Each pass updates exactly one row, chosen by its id.
                    Set_Text_Generic("exported", "results", "i=" & lastrecordid.ToString, 1)
                    thiscount += 1
                    If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                        lastrecordid += 1
                    Else
                        lastrecordid -= 1
                    End If
                Loop
                DB_Open(False, "", "")
                ' The log entry is written only when the database opened, since markasexported is
                ' otherwise False.
                If markasexported Then syslog.add(classsyslog.types.information, "Exported results marked as exported.")
                picprogress.Visible = False
            End If

        End Function

        ''' <summary>
        ''' Builds the SQL condition, without the WHERE keyword, for the given filter by joining the
        ''' active criteria with AND. It returns an empty string when no criterion applies, which
        ''' callers treat as "all rows".
        ''' </summary>
        Public Function wheretext(Optional filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing) As String
            wheretext = ""
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            Dim first As Boolean = True
            Dim hasstartdate, hasenddate As Boolean
            hasstartdate = False
            ' A date counts as set only when it is not the default value and falls on or after the
            ' start of year 1900.
            If filteroptions.startdate <> Nothing Then
                If filteroptions.startdate >= New Date(1900, 1, 1) Then hasstartdate = True
            End If
            hasenddate = False
            If filteroptions.enddate <> Nothing Then
                If filteroptions.enddate >= New Date(1900, 1, 1) Then hasenddate = True
            End If
            If hasstartdate And hasenddate Then
                ' The end bound is strict less-than on the day after enddate, so the whole end day
                ' is included. The start bound is strict greater-than on the start day's date with
                ' no time, so that day is included from just after midnight.
                wheretext &= "(datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "' AND datetime<'" & _
                                           filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
            ElseIf hasstartdate Then
                wheretext &= "(datetime>'" & filteroptions.startdate.ToString("yyyy-MM-dd") & "')"
            ElseIf hasenddate Then
                wheretext &= "(datetime<'" & filteroptions.enddate.AddDays(1).ToString("yyyy-MM-dd") & "')"
            End If

            If filteroptions.user <> Nothing AndAlso filteroptions.user <> "" Then
                If wheretext <> "" Then
                    wheretext &= " AND "
                End If
                ' The user column name is bracketed, and any apostrophe in the value is doubled so
                ' it stays inside the quoted literal.
                wheretext &= "([user]='" & filteroptions.user.Replace("'", "''") & "')"
            End If


            If filteroptions.batch <> Nothing AndAlso filteroptions.batch <> "" Then
                If wheretext <> "" Then
                    wheretext &= " AND "
                End If
                wheretext &= "(batch='" & filteroptions.batch.Replace("'", "''") & "')"
            End If


            ' The option's numeric value minus one is the flag compared, so values 1 and 2 select
            ' exported=0 and exported=1. A value of 0 or the all option adds no condition.
            If filteroptions.exported <> classconfig.classlogoptions.classfilteroptions.binaryoption.all AndAlso _
                    filteroptions.exported > 0 Then
                If wheretext <> "" Then
                    wheretext &= " AND "
                End If
                wheretext &= "(exported=" & (filteroptions.exported - 1).ToString & ")"
            End If

            ' The yes and no options test for a non-empty or an empty comment; under SQL
            ' comparison rules a NULL comment matches neither test.
            If filteroptions.comment <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(comment<>'')"
                ElseIf filteroptions.comment = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(comment='')"
                End If
            End If

            If filteroptions.method <> Nothing AndAlso filteroptions.method <> "" Then
                If wheretext <> "" Then
                    wheretext &= " AND "
                End If
                ' The method filter is an exact match on the stored method name, with apostrophes
                ' doubled as for user and batch.
                wheretext &= "(method_name='" & filteroptions.method.Replace("'", "''") & "')"
            End If


            ' Each signature filter tests the matching result column against zero: greater than
            ' zero for yes, equal to zero for no, and nothing for all.
            If filteroptions.signedapprover <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(approverresult>0)"
                ElseIf filteroptions.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(approverresult=0)"
                End If
            End If
            If filteroptions.signedreviewer <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(reviewerresult>0)"
                ElseIf filteroptions.signedreviewer = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(reviewerresult=0)"
                End If
            End If
            If filteroptions.signedsubmitter <> classconfig.classlogoptions.classfilteroptions.binaryoption.all Then
                If filteroptions.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.yes Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(submitterresult>0)"
                ElseIf filteroptions.signedsubmitter = classconfig.classlogoptions.classfilteroptions.binaryoption.no Then
                    If wheretext <> "" Then
                        wheretext &= " AND "
                    End If
                    wheretext &= "(submitterresult=0)"
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns how many result rows match filteroptions, using the same condition text as the
        ''' export loops. Unless leaveopen is True, the connection is closed again before returning.
        ''' </summary>
        Public Function count(Optional filteroptions As classconfig.classlogoptions.classfilteroptions = Nothing,
                              Optional leaveopen As Boolean = False) As Int64
            ' The database is reopened only when the connection is not already open on the results
            ' file; any other open database is closed first.
            If Not (SQL_Database_Filename = "\SDMemory\ADP600\Databases\results.sdf" And SQL_Connection.State = ConnectionState.Open) Then
                DB_Open(False, "", "")
                DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "<results-db-password>")
            End If
            If filteroptions Is Nothing Then filteroptions = New classconfig.classlogoptions.classfilteroptions
            ' An empty condition from wheretext means the count covers the whole results table.
            count = SQL.Count("results", "i", wheretext(filteroptions))
            If Not leaveopen Then DB_Open(False, "", "")
        End Function

    End Class

End Module
