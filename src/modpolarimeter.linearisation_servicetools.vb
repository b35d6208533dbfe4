' Provides service-tool support for the polarimeter: statistics over a result's readings,
' per-wavelength linearisation tables stored in a database table, and background workers that
' drive the instrument for the alignment and exercise pages. Linearisation keeps eight wavelength
' slots, each holding angle/correction points that calccorrection interpolates. load fills the
' slots from table rows ordered by key. initialise and reallocate line the slots up with
' digipol.filters and then call save, which empties the table and writes one row per filter. Every
' worker first cancels a busy digipolfullread and waits for it to stop. Three of them then poll
' the instrument until the caller sets finish, while the pot-alignment worker steps through states
' that advance when the page sets actiondone.
Imports System
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports Microsoft.WindowsCE.Forms
Imports System.Drawing.Drawing2D
Imports System.Object
Imports O2S.Components.PDF4NET.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Collections.Generic


Partial Module modpolarimeter

#Region "READ OUTPUT FILE"
    Partial Class classresult

        Public Enum outputmodes
            columnsonly
            dataonly
            columndata
            columnsonlycsv
            dataonlycsv
            columnsonlycompact
        End Enum

        Partial Class classstat

            ''' <summary>
            ''' Selects which field of each source item is gathered: reading, temp(0), temp(1), or,
            ''' for angle and any other value, misc(0).
            ''' </summary>
            Public Enum stat_paramters
                reading
                tempprobe
                tempchamber
                angle
            End Enum

            ''' <summary>
            ''' Rounds each value by formatting it to a string and parsing it back, so the
            ''' statistics use the displayed resolution; for example, a chamber temperature of
            ''' 21.456 becomes "21.46" and then 21.46.
            ''' </summary>
            Public Sub New(ByVal sourceresult As classresult, parameter As stat_paramters)
                Dim datain() As Double = {}

                For i As Integer = 0 To sourceresult.source.Count - 1
                    ' Grows the array by one on each pass; its length before the ReDim equals i,
                    ' so index i is valid.
                    ReDim Preserve datain(datain.Length)
                    If parameter = stat_paramters.reading Then
                        datain(i) = CDbl(sourceresult.source.Item(i).reading.ToString(dformToStringFormat(sourceresult.average.numformat)))
                    ElseIf parameter = stat_paramters.tempprobe Then
                        datain(i) = CDbl(sourceresult.source.Item(i).temp(0).ToString(sourceresult.method.resoltempstring))
                    ElseIf parameter = stat_paramters.tempchamber Then
                        datain(i) = CDbl(sourceresult.source.Item(i).temp(1).ToString("0.00"))
                    Else
                        ' The angle is taken without the format-and-parse rounding used for the
                        ' other parameters.
                        datain(i) = sourceresult.source.Item(i).misc(0)
                    End If
                Next
                ' If the source has no items, the array stays empty and datain.Min in calcstats
                ' throws.
                calcstats(datain)
            End Sub
            ''' <summary>
            ''' Computes the sample standard deviation with the sum-of-squares formula. For {1,2,3},
            ''' the sum of squares is 14 and the sum is 6, so (3*14-36)/(3*2) = 1 and the square
            ''' root is 1; the mean is 2 and the spread is 2. With a single value, stddev is left
            ''' unchanged.
            ''' </summary>
            Public Sub calcstats(ByRef datain() As Double)
                Dim sum As Double = 0
                'Count the sum of the x's squared
                For i As Integer = 0 To datain.Count - 1
                    sum = sum + datain(i) ^ 2
                Next
                'calculate min, max, mean values
                min = datain.Min
                max = datain.Max
                mean = datain.Sum() / datain.Count
                spread = max - min
                'Calculate Standard Deviation:
                If datain.Count > 1 Then
                    stddev = Sqrt((datain.Count * sum - (datain.Sum() ^ 2)) / (datain.Count * (datain.Count - 1)))
                    ' Rounding error can push the numerator slightly below zero when all values
                    ' are equal, and Sqrt of a negative number returns NaN; that case is reported
                    ' as 0.
                    If Double.IsNaN(stddev) Then stddev = 0
                End If
            End Sub

        End Class
        Public Enum readtypes As Byte
            measurement
            zero
            span
        End Enum

    End Class


#End Region
#Region "LINEARISATION"
    ''' <summary>
    ''' Slot i corresponds to digipol.filters.items(i) once initialise or reallocate has run; the
    ''' filter loops index these eight slots directly, so the filter count must not exceed eight.
    ''' </summary>
    Class classlinearisation
        Public wavelengths(0 To 7) As classlinwavelen

        ''' <summary>
        ''' Filling every slot means no element is Nothing; each starts with wavelength 0 and no
        ''' points.
        ''' </summary>
        Public Sub New()
            For i = 0 To wavelengths.Count - 1
                wavelengths(i) = New classlinwavelen
            Next
        End Sub

        Public Class classlinwavelen
            Public wavelength As Integer
            Public points As New List(Of classlinearistionpoint)

            ''' <summary>
            ''' Piecewise-linear interpolation. Points must be sorted by ascending angle, and there
            ''' must be at least two. With points (-180,0), (0,0.2) and (180,0.4), an angle of 90
            ''' stops the search at dx=2, giving a slope of 0.2/180 and a result of 90*0.2/180+0.2 =
            ''' 0.3. Angles beyond the last point extrapolate along the last segment, and angles
            ''' below the first point extrapolate along the first segment.
            ''' </summary>
            Public Function calccorrection(ByVal angle As Single) As Single
                Dim value As Single
                Dim count As Integer = points.Count
                Dim dx As Integer = 0
                ' The increment runs before the test, so dx starts at 1 and dx-1 is always a valid
                ' index.
                Do
                    dx += 1
                Loop Until points(dx).angle > angle Or dx = count - 1
                ' Two points with the same angle give a slope of 0, so the lower point's
                ' correction is returned.
                If points(dx).angle - points(dx - 1).angle <> 0 Then
                    value = (points(dx).correction - points(dx - 1).correction) / (points(dx).angle - points(dx - 1).angle)
                Else
                    value = 0
                End If

                Return ((angle - points(dx - 1).angle) * value) + points(dx - 1).correction
            End Function
            ''' <summary>
            ''' A single calibration point; CompareTo orders points by angle, so points.Sort gives
            ''' the ascending order that calccorrection needs. Nothing compares as smaller than any
            ''' point.
            ''' </summary>
            Public Class classlinearistionpoint
                Implements IComparable
                Public angle As Single
                Public correction As Single

                Public Sub New()

                End Sub
                Public Sub New(ByVal _angle As Single, ByVal _correction As Single)
                    angle = _angle
                    correction = _correction
                End Sub
                Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
                    If (obj Is Nothing) Then
                        Return 1
                    End If
                    Dim temp As classlinearistionpoint = TryCast(obj, classlinearistionpoint)
                    If ((Not (temp) Is Nothing)) Then
                        Return angle.CompareTo(temp.angle)
                    Else
                        Throw New ArgumentException("Object is not a classlinearisationpoint")
                    End If
                End Function

                ''' <summary>
                ''' Copies both fields into this instance, so that later changes to the source do
                ''' not affect the copy.
                ''' </summary>
                Public Sub copycontents(ByVal source As classlinearistionpoint)
                    angle = source.angle
                    correction = source.correction
                End Sub

            End Class
            ''' <summary>
            ''' Should follow any insertion of points, because calccorrection assumes ascending
            ''' angles.
            ''' </summary>
            Public Sub sort()
                points.Sort()
            End Sub
            ''' <summary>
            ''' Serialises the points as "angle,correction;…". Each value formats to 9 characters,
            ''' for example -180 becomes "-180.0000" and 0 becomes "+000.0000", so each point takes
            ''' 20 characters including its separator. Twelve points make 239 characters, which fits
            ''' the nvarchar(244) column. The Boolean outcome is returned as an Integer, so True
            ''' becomes -1.
            ''' </summary>
            Public Function save(Optional ByVal createnew As Boolean = False) As Integer
                Dim allpointsstrings As String = ""
                For count As Integer = 0 To points.Count - 1
                    allpointsstrings &= points.Item(count).angle.ToString("+000.0000;-000.0000") & "," & points.Item(count).correction.ToString("+000.0000;-000.0000") & ";"
                Next
                ' Drops the trailing ';'; with no points, the length passed to Substring would be
                ' -1.
                allpointsstrings = allpointsstrings.Substring(0, allpointsstrings.Length - 1)
                Dim check As Boolean = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DATABASE_PASSWORD")    'open database (as write accessable)
                If createnew Then
                    ' The new key equals the current row count, so rows written after Delete_All
                    ' get keys 0, 1, 2… in filter order, which is the order load reads them back.
                    Dim offset As Integer = SQL.Count("multiwavelinearisation", "i", "")
                    check = SQL.Add_To_Table("multiwavelinearisation", "i,wavelength,data", offset.ToString & "," & wavelength.ToString & ",'" & allpointsstrings & "'")
                Else
                    check = SQL.Edit_Table("multiwavelinearisation", "data='" & allpointsstrings & "'", "wavelength=" & wavelength.ToString)
                End If
                check = SQL.DB_Open(False, "", "")   'close database
                Return check
            End Function
        End Class

        ''' <summary>
        ''' Returns the first slot with a matching wavelength, or Nothing, which callers must check.
        ''' </summary>
        Public Function returnlinwavelen(ByVal selectedwavelength As Integer) As classlinwavelen
            For i = 0 To wavelengths.Count - 1
                If wavelengths(i).wavelength = selectedwavelength Then
                    Return wavelengths(i)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Rearranges the slots to follow the current filter order. For example, slots [589,546]
        ''' with filters [546,589] end up as slot 0 holding the old 546 data and slot 1 holding the
        ''' old 589 data. A filter wavelength with no matching slot gets flat zero corrections, and
        ''' the table is then rewritten.
        ''' </summary>
        Public Sub reallocate()
            Dim filterexist As Boolean = False
            ' A deep snapshot is needed because wavelengths(i) is overwritten inside the loop, and
            ' later filters must still find the old data at its old position.
            Dim tempwavelens(0 To wavelengths.Count - 1) As classlinwavelen
            For i = 0 To tempwavelens.Count - 1
                tempwavelens(i) = New classlinwavelen
                tempwavelens(i).wavelength = wavelengths(i).wavelength
                For j = 0 To wavelengths(i).points.Count - 1
                    Dim templinpoint As New classlinwavelen.classlinearistionpoint
                    templinpoint.copycontents(wavelengths(i).points(j))
                    tempwavelens(i).points.Add(templinpoint)
                Next
            Next

            For i = 0 To digipol.filters.items.Count - 1
                filterexist = False
                For j = 0 To wavelengths.Count - 1
                    ' The copy loop fills every slot, so none is Nothing here.
                    If Not tempwavelens(j) Is Nothing Then
                        If tempwavelens(j).wavelength = digipol.filters.items(i).wavelength Then
                            ' When the slot is already in place, its existing object is kept.
                            If i <> j Then
                                Dim templinwavelen As New classlinwavelen
                                templinwavelen.wavelength = tempwavelens(j).wavelength
                                For k = 0 To tempwavelens(j).points.Count - 1
                                    Dim templinpoint As New classlinwavelen.classlinearistionpoint
                                    templinpoint.copycontents(tempwavelens(j).points(k))
                                    templinwavelen.points.Add(templinpoint)
                                Next
                                ' Assigns a fresh copy, so no two slots share a point list even
                                ' when two filters have the same wavelength.
                                wavelengths(i) = templinwavelen
                            End If
                            filterexist = True
                            Exit For
                        End If
                    End If
                Next
                ' Three zero points spanning -180 to 180 make calccorrection return 0 at every
                ' angle in that range.
                If filterexist = False Then
                    Dim pointlow As New classlinwavelen.classlinearistionpoint(-180, 0)
                    Dim pointzero As New classlinwavelen.classlinearistionpoint(0, 0)
                    Dim pointhigh As New classlinwavelen.classlinearistionpoint(180, 0)
                    wavelengths(i).wavelength = digipol.filters.items(i).wavelength
                    wavelengths(i).points.Clear()
                    wavelengths(i).points.Add(pointlow)
                    wavelengths(i).points.Add(pointzero)
                    wavelengths(i).points.Add(pointhigh)
                End If
            Next
            save()
        End Sub

        ''' <summary>
        ''' Discards all stored corrections: each filter's slot takes that filter's wavelength and
        ''' three zero points, and the result is saved. Slots beyond the filter count are left
        ''' alone.
        ''' </summary>
        Public Sub initialise()
            Dim dx As Integer = 0
            For dx = 0 To digipol.filters.items.Count - 1
                wavelengths(dx).wavelength = digipol.filters.items(dx).wavelength
                wavelengths(dx).points.Clear()
                Dim pointlow As New classlinwavelen.classlinearistionpoint(-180, 0)
                Dim pointzero As New classlinwavelen.classlinearistionpoint(0, 0)
                Dim pointhigh As New classlinwavelen.classlinearistionpoint(180, 0)
                wavelengths(dx).points.Add(pointlow)
                wavelengths(dx).points.Add(pointzero)
                wavelengths(dx).points.Add(pointhigh)
            Next
            save()
        End Sub
        ''' <summary>
        ''' Reads rows ordered by i; column 1 holds the wavelength and column 2 holds the
        ''' "angle,correction;…" string. The bounds of selstring allow at most 11 rows. Points are
        ''' appended without clearing the slots, so load expects slots that are still empty. If
        ''' Get_Table fails, the table is created and filled with defaults.
        ''' </summary>
        Public Function load() As Integer
            Dim selstring(0 To 3, 0 To 10) As String
            Dim columncount As Integer = 0
            Dim rowcount As Integer = 0
            Dim check As Boolean = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DATABASE_PASSWORD")    'open database (as write accessable)
            Dim result As Integer = SQL.Get_Table("multiwavelinearisation", selstring, columncount, rowcount, "i", "i,wavelength,data", "")                   'get contents of table
            If result Then

                For i = 0 To rowcount - 1
                    ' The wavelength column is a float, so it is converted to an Integer here.
                    wavelengths(i).wavelength = CInt(selstring(1, i))
                    For Each PointData As String In selstring(2, i).Split(";"c)
                        Dim newpoint As New classlinwavelen.classlinearistionpoint
                        Dim pointItem() As String = PointData.Split(","c)
                        newpoint.angle = CSng(pointItem(0))
                        newpoint.correction = CSng(pointItem(1))
                        wavelengths(i).points.Add(newpoint)
                    Next
                Next
            Else        'if no table-create it and initialise
                result = SQL.Create_Table("multiwavelinearisation", ("i int PRIMARY KEY," & _
                                                      "wavelength float," & _
                                                      "data nvarchar(244)"))          'create table
                check = SQL.DB_Open(False, "", "")
                check = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DATABASE_PASSWORD")    'open database (as write accessable)
                If result Then
                    ' initialise saves the defaults, so the next load finds one row per filter.
                    initialise()
                End If
            End If
            check = SQL.DB_Open(False, "", "")   'close database
            Return result
        End Function

        ''' <summary>
        ''' Rewrites the whole table: it deletes every row, then each filter's slot adds its own row
        ''' through save(True), which opens and closes the database itself.
        ''' </summary>
        Public Function save() As Integer
            Dim selstring(0 To 3, 0 To 10) As String
            Dim columncount As Integer = 0
            Dim rowcount As Integer = 0

            Dim check As Boolean = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DATABASE_PASSWORD")    'open database (as write accessable)
            ' Emptying the table first makes the count-derived keys start at 0 and removes rows
            ' for filters that no longer exist.
            check = SQL.Delete_All("multiwavelinearisation")
            Dim result As Integer
            For i = 0 To digipol.filters.items.Count - 1
                wavelengths(i).save(True)
            Next
            check = SQL.DB_Open(False, "", "")   'close database
            Return result

        End Function
    End Class
#End Region

#Region "ALIGN ROTARY"
    ''' <summary>
    ''' Background worker for rotary alignment: after a dummy reading and mechanical homing, it
    ''' polls digipol.Query once a second until the caller sets finish, and the page reads the
    ''' status and the public values.
    ''' </summary>
    Class classThreadPolAlign

        Public running As Boolean
        Public finish As Boolean
        Public status As statuses

        ''' <summary>
        ''' Passed to digipol.Query on each poll, and read by the page for display.
        ''' </summary>
        Public steps As Integer = 0
        Public pmtset As Integer = 0
        Public resistor As Integer = 0
        Public pot0 As Integer = 0
        Public signal As Integer = 0

        Public Enum statuses As Byte
            idle
            reading
            homing
            quering
            finished
        End Enum

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Uses a background thread, so a running poll does not keep the process alive.
        ''' </summary>
        Public Sub start()
            Dim newthread As Thread
            newthread = New Thread(AddressOf Me.ThreadTaskSetup)
            newthread.IsBackground = True
            newthread.Start()
        End Sub

        Private Sub ThreadTaskSetup()
            Dim polmessage As String = ""  'temp polmessage text
            ' Cleared before the wait, so a finish set by the caller while a reading is being
            ' cancelled still ends the thread.
            finish = False
            ' Polls every 100 ms until the full reading has stopped, so that the two never drive
            ' the instrument at the same time.
            If digipolfullread.busy Then
                digipolfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until digipolfullread.busy = False
            End If

            running = True
            status = statuses.reading
            Dim result As Boolean = digipol.DummyStartupReading
            status = statuses.homing
            result = digipol.HomeMechanical(polmessage, "")
            status = statuses.quering
            ' The loop runs at least once, and finish is only checked after each one-second sleep,
            ' so stopping can take about a second plus the query time.
            Do
                digipol.Query(steps, pmtset, resistor, pot0, signal)
                Thread.Sleep(1000)
            Loop Until finish = True
            ' status becomes finished before running is cleared.
            status = statuses.finished
            running = False
        End Sub
    End Class
#End Region

#Region "POTENTIOMETER ALIGNMENT PAGE"
    ''' <summary>
    ''' Background worker that reads the polariser potentiometer every 500 ms into potvalue. updated
    ''' is only ever set True here, so clearing it is left to the reader.
    ''' </summary>
    Class classThreadPotAlign
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses

        Public potvalue As Integer = 0
        Public updated As Boolean = False

        Public Enum statuses As Byte
            idle
            reading
            quiting
            finished
        End Enum

        Public Sub New()

        End Sub
        Public Sub start()
            Dim newthread As Thread
            newthread = New Thread(AddressOf Me.ThreadTaskSetup)
            newthread.IsBackground = True
            newthread.Start()
        End Sub

        Private Sub ThreadTaskSetup()
            Dim polmessage As String = ""  'temp polmessage text
            finish = False
            If digipolfullread.busy Then
                digipolfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until digipolfullread.busy = False
            End If

            running = True
            status = statuses.reading
            Do
                digipol.GetPolPotValue(potvalue)
                updated = True
                Thread.Sleep(500)
            Loop Until finish = True
            status = statuses.finished
            running = False
        End Sub

    End Class
#End Region

#Region "EXERCISE"
    ''' <summary>
    ''' Background worker that sweeps the stepper back and forth between the limits in 1000-step
    ''' moves until finish is set, counting the sweeps.
    ''' </summary>
    Class classThreadExercise
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses

        Public stepvalue As Integer = 0
        Public numberofcycles As Integer = 0
        ''' <summary>
        ''' The starting value 1 equals DIRECTION_NEG, so the first moves go 0, -1000, -2000 and
        ''' onward.
        ''' </summary>
        Public direction As Integer = 1
        ''' <summary>
        ''' These are not constants, because start sets them for each run.
        ''' </summary>
        Private STEPMIN As Integer = -16000
        Private STEPMAX As Integer = 16000
        Private Const STEPINTERVAL As Integer = 1000
        Private Const DIRECTION_POS As Integer = 0
        Private Const DIRECTION_NEG As Integer = 1

        Public Enum statuses As Byte
            idle
            reading
            quiting
            finished
        End Enum

        Public Sub New()

        End Sub
        Public Sub start()
            Dim newthread As Thread
            newthread = New Thread(AddressOf Me.ThreadTaskSetup)
            ' At 0.005 degrees per step, ±16000 steps is ±80 degrees; any other resolution uses
            ' ±8000 steps.
            If digipol.degreesperstep.ToString("0.000") = "0.005" Then
                STEPMIN = -16000
                STEPMAX = 16000
            Else
                STEPMIN = -8000
                STEPMAX = 8000
            End If
            newthread.IsBackground = True
            newthread.Start()
        End Sub

        Private Sub ThreadTaskSetup()
            Dim polmessage As String = ""  'temp polmessage text
            numberofcycles = 0
            direction = 1
            stepvalue = 0
            finish = False
            If digipolfullread.busy Then
                digipolfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until digipolfullread.busy = False
            End If

            running = True
            status = statuses.reading
            Do
                ' Moves to the current target before computing the next one, so the positions
                ' visited are multiples of 1000 from STEPMIN to STEPMAX inclusive.
                digipol.StepperMove(0, stepvalue)
                If direction = DIRECTION_POS Then
                    stepvalue += STEPINTERVAL
                Else
                    stepvalue -= STEPINTERVAL
                End If

                If stepvalue > STEPMAX Then
                    direction = DIRECTION_NEG
                    ' On overshoot, the direction reverses and the target is set one interval
                    ' inside the limit. For example, 17000 becomes 15000, so 16000 is not visited
                    ' twice in a row.
                    stepvalue = STEPMAX - STEPINTERVAL
                    ' Only turnarounds at STEPMAX are counted, so each increment marks one full
                    ' round trip.
                    numberofcycles += 1
                ElseIf stepvalue < STEPMIN Then
                    direction = DIRECTION_POS
                    stepvalue = STEPMIN + STEPINTERVAL
                End If
                ' STEPINTERVAL also serves as the pause, giving one move per second.
                Thread.Sleep(STEPINTERVAL)
            Loop Until finish = True
            status = statuses.finished
            running = False
        End Sub

    End Class
#End Region

#Region "POL POT ALIGN"

    ''' <summary>
    ''' Background worker for the pot-and-polariser alignment sequence. The page watches status,
    ''' sets actiondone to confirm each operator step and sets finish to cancel; progress is passed
    ''' to the digipol calls.
    ''' </summary>
    Class classThreadPolPotAlign
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses
        Public actiondone As Boolean
        Public progress As String

        ''' <summary>
        ''' actiondone and progress are reset before the thread starts, so an earlier confirmation
        ''' cannot advance the new run.
        ''' </summary>
        Public Sub start()
            Dim newthread As Thread
            actiondone = False
            progress = ""
            newthread = New Thread(AddressOf Me.ThreadTaskSetup)
            newthread.IsBackground = True
            newthread.Start()
        End Sub

        ''' <summary>
        ''' Runs in order: wait for confirmation, home, wait for the pot to be disconnected, find
        ''' the optical null, wait for the pot to be reconnected, then home again as a check. Each
        ''' wait polls every 100 ms, and each later step is skipped once finish is set or a step has
        ''' failed.
        ''' </summary>
        Private Sub ThreadTaskSetup()
            Dim result As Boolean = True
            Dim polmessage As String = ""  'temp polmessage text
            finish = False
            running = True
            If digipolfullread.busy Then
                digipolfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until digipolfullread.busy = False
            End If
            ' actiondone is cleared again after the cancel wait, so only a confirmation given in
            ' this state advances the sequence.
            status = statuses.confirmready
            actiondone = False
            Do
                Thread.Sleep(100)
            Loop Until actiondone Or finish

            If Not finish Then
                status = statuses.potaligning
                result = digipol.HomeMechanical(polmessage, progress)
            End If

            If Not finish And result Then
                status = statuses.waitingpotdiscon
                actiondone = False
                Do
                    Thread.Sleep(100)
                Loop Until actiondone Or finish
            End If

            If Not finish And result Then
                status = statuses.polaligning
                result = digipol.FindOpticalNull(progress)
            End If

            If Not finish And result Then
                status = statuses.waitingpotcon
                actiondone = False
                Do
                    Thread.Sleep(100)
                Loop Until actiondone Or finish
            End If

            ' Runs whenever the sequence was not cancelled, even after an earlier failure, which it
            ' does not clear.
            If Not finish Then
                status = statuses.potaligningcheck
                result = digipol.HomeMechanical(polmessage, progress) And result
            End If

            ' A cancel with no failed step still ends as finished, because result stays True. For
            ' example, cancelling at confirmready skips every step and reports finished.
            If result Then
                status = statuses.finished
            Else
                status = statuses.err
            End If
            running = False
        End Sub
        ''' <summary>
        ''' The values follow the order of the sequence; err means a homing or null-finding step
        ''' returned False.
        ''' </summary>
        Public Enum statuses As Byte
            idle
            confirmready
            potaligning
            waitingpotdiscon
            polaligning
            waitingpotcon
            potaligningcheck
            finished
            err
        End Enum

    End Class
#End Region


    Public Enum resultreadtypes As Byte
        measurement
        zero
        span
    End Enum
    ''' <summary>
    ''' The values are -1 and +1, so they can serve directly as a sign for a scan step.
    ''' </summary>
    Public Enum scandirections As Integer
        left = -1
        right = 1
    End Enum

End Module
