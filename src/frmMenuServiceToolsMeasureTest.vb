' Runs a five-run drift test on the polarimeter and writes the outcome to a PDF report. On load it
' sets the selected method to 10 scans and resol 2 and starts a full measurement read. A
' one-second data timer then redraws the summary and, once the reader's stage reaches finished,
' copies result into the next measurements slot and starts another read. After the fifth run it
' draws the Pass/Fail verdict and writes the report. Quit and Home cancel both readers, wait for
' the full read to finish, then close the form with Abort.
Imports ADP600.colourandconnect
Imports ADP600.globals
Imports ADP600.modpolarimeter

Public Class frmMenuServiceToolsMeasureTest

    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerUpdateData As New Timer
    ''' <summary>
    ''' Declared with 11 slots (0 to 10), but only indices 0 to 4 are ever filled, because the test
    ''' stops when mindex reaches 5.
    ''' </summary>
    Private measurements(10) As classresult
    ''' <summary>
    ''' Number of completed runs; it is also the column index of the run in progress in
    ''' updatevalues, and a value of 5 ends the test.
    ''' </summary>
    Private mindex As Integer = 0
    ''' <summary>
    ''' When True, no hardware read is started and each timer tick completes a run filled with Rnd()
    ''' values.
    ''' </summary>
    Private testdata As Boolean = False
    ''' <summary>
    ''' Used for three checks, each against the same limit: each scan's deviation from run 1's
    ''' average, the jump between consecutive scans, and each run's average deviation. The PDF
    ''' output is given the same value.
    ''' </summary>
    Private Const DRIFTTESTTOL As Double = 0.0007

    Private Sub frmMenuServiceToolsMeasureTest_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Only the header timer is stopped here; the data timer is stopped by the Quit and Home
        ' handlers or after the fifth run.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenuServiceToolsMeasureTest_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Escape reuses the Quit mouse handlers with a synthetic left click, so key down shows the
        ' pressed button and key up performs the quit.
        Dim eventargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        globals.showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape   'Quit Back to Ident Task Choose Menu
                picQuit_MouseDown(sender, eventargs)
        End Select

    End Sub

    Private Sub frmMenuServiceToolsMeasureTest_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim eventargs As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.Escape   'Quit Back to Ident Task Choose Menu
                picQuit_MouseUp(sender, eventargs)
        End Select
    End Sub

    Private Sub frmMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '------ Put all Items in here that need to be initialised when the form is shown(ie assignment of startup values)
        Dim gr As Graphics = Me.CreateGraphics

        Me.BackColor = globals.mainbackcolour
        picSeparator.BackColor = globals.separatorcolor

        '---- initialise imagel button states
        updateQuit(1, picQuit)
        updateHome(1, picHome)

        ' Called directly so the header is drawn at once rather than one interval later.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

        mindex = 0
        ' Ten scans match the summary's ten rows: they are spaced 38 px from y 68, so the last is
        ' at 68 + 9*38 = 410, above the bottom line at 443.
        methods.selectedmethod().scans = 10
        methods.selectedmethod().resol = 2

        If testdata = False Then
            modpolarimeter.digipolfullread.Start(classThreadFullRead.readtypes.measurement, False)
        End If

        timerUpdateData.Interval = 1000
        timerUpdateData.Enabled = True
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Measurement Tester", False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub timerUpdateData_Tick() Handles timerUpdateData.Tick
        Dim gr As Graphics = Me.CreateGraphics

        Using fullbmp As Bitmap = updatevalues(DRIFTTESTTOL)
            gr.DrawImage(fullbmp, 0, 94)
        End Using

        ' The stage is compared by its order, so any stage at or past finished counts as done; in
        ' test mode each tick completes a run.
        If (modpolarimeter.digipolfullread.stage >= classThreadFullRead.stages.finished) Or testdata Then

            ' Off while the finished run is stored. It is switched back on only when another run
            ' starts, so after the fifth run polling ends here.
            timerUpdateData.Enabled = False

            ' A new classresult per slot means the slot is never the result object itself, which
            ' the next read reuses.
            measurements(mindex) = New classresult

            If testdata Then
                Dim sampleresult(6) As Double
                Dim nextscan As classresult.classreading
                Dim inscan As Integer
                ' Test data: a result with ten random readings in [0, 1) and a random average.
                result = New classresult(methods.selectedmethod(), sampleresult, "-", "-")
                For inscan = 0 To 9
                    nextscan = New classresult.classreading
                    nextscan.reading = Rnd()
                    result.source.Add(nextscan)
                Next
                result.average.reading = Rnd()
            End If
            measurements(mindex).copycontents(result)

            mindex += 1

            ' Runs 1 to 4 restart the reader; the fifth completed run falls through to the drift
            ' verdict and report.
            If mindex < 5 Then
                If testdata = False Then
                    modpolarimeter.digipolfullread.Start(classThreadFullRead.readtypes.measurement, False)
                End If
                timerUpdateData.Enabled = True
            Else
                '----- check for drift
                Using fullbmp As Bitmap = updatevalues(DRIFTTESTTOL)
                    gr.DrawImage(fullbmp, 0, 94)
                End Using
                ' The report is named serial_yyMMdd_HHmmss_model_Drift.pdf; it is created, then
                ' filled, then finished, in that order.
                pdfoutput.createnewpdf("\SDMemory\ADP600\Reports\", globals.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_" & globals.instrument.model & "_Drift.pdf", 0)
                pdfoutput.outputdrifttest(measurements, DRIFTTESTTOL)
                pdfoutput.outputfinished()

            End If
        End If

        gr.Dispose()
    End Sub


    ''' <summary>
    ''' Draws the Quit button into a bitmap the size of the picture box; state 1 is used at load and
    ''' state 2 on mouse down.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As System.Windows.Forms.PictureBox)
        Dim pbuff As New Bitmap(picQuit.Width, picQuit.Height) 'create a bitmap object the same size as the picture box
        Dim gbuff As Graphics
        gbuff = Graphics.FromImage(pbuff) 'create and associate a graphics object to the bitmap

        drawiconbutton(pbuff, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, globals.buttoncolouropt)
        picQuit.Image = pbuff
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As System.Windows.Forms.PictureBox)
        Dim pbuff As New Bitmap(picHome.Width, picHome.Height) 'create a bitmap object the same size as the picture box
        Dim gbuff As Graphics
        gbuff = Graphics.FromImage(pbuff) 'create and associate a graphics object to the bitmap

        drawiconbutton(pbuff, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, globals.buttoncolouropt)
        picHome.Image = pbuff
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Both readers are told to cancel, then this spins until the full read reports finished,
        ' so the form closes only after the reader has stopped.
        digipolmeasure.cancel = True
        digipolfullread.cancel = True
        Do
        Loop While modpolarimeter.digipolfullread.stage < classThreadFullRead.stages.finished
        timerUpdateData.Enabled = False
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        digipolmeasure.cancel = True
        digipolfullread.cancel = True
        Do
        Loop While modpolarimeter.digipolfullread.stage < classThreadFullRead.stages.finished
        timerUpdateData.Enabled = False
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Abort
        ' Same as Quit, except the menus are also told not to show the measurement display
        ' afterwards.
        globals.menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.forcenomeasdisplay
    End Sub

#Region "Summary Display"

    Private Sub frmMenuServiceToolsMeasureTest_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Drawn at y 94, the same offset the data timer uses, so a repaint matches the timer's
        ' drawing.
        Using fullbmp As Bitmap = updatevalues(DRIFTTESTTOL)
            e.Graphics.DrawImage(fullbmp, 0, 94)
        End Using
    End Sub

    ''' <summary>
    ''' Builds a 480x500 summary bitmap with five run columns 89 px apart (x = 36 + run*89) and one
    ''' row per scan. It also sets the three error flags that make up the verdict, so it must be
    ''' called after the fifth run is stored to get a correct result.
    ''' </summary>
    Private Function updatevalues(ByVal drifttesttol As Double) As Bitmap
        Dim fullbmp As Bitmap
        Dim fullgr As Graphics
        Dim xoffset As Integer = 0
        Dim yoffset As Integer = 0
        Dim ymovement As Integer = 38
        Dim top As Integer = 16
        Dim left As Integer = 200
        Dim font As System.Drawing.Font
        Dim linepen As Pen
        Dim warningpen As Pen
        Dim strseq As String
        Dim rstring As String() = {"Idle", "Exercising", "Quitting", "Finished"}
        Dim fstring As String() = {"Forward", "Backwards"}

        Dim veryfirst As Boolean = True
        Dim firstypos As Integer = 68
        Dim rindex As Integer
        Dim findex As Integer
        Dim dpos As Integer
        Dim avestart As Integer = 50
        Dim aveypos As Integer
        Dim drifttest As String = ""
        Dim fv As Single
        Dim sdstring As String
        Dim sdval As Double
        Dim spikeerror As Boolean
        Dim driftaveerror As Boolean
        Dim scanvalueerror As Boolean


        '------set up the colours pens etc
        font = New Font(stdwestfontface, stdfontsize - 3, FontStyle.Underline)
        linepen = New Pen(Color.Black)
        warningpen = New Pen(Color.Red)

        scanvalueerror = False   'one or more value scans is greater than the scan tolerance, for that scan
        spikeerror = False         '>1 scan increments between scan n and scan n-1 in one scan 
        driftaveerror = False     'the Av-1 value is > drift tolerance or the Av-0 value is > drift tolerance


        '-----clean the bitmap
        fullbmp = New Bitmap(480, 500)
        fullgr = Graphics.FromImage(fullbmp)
        fullgr.Clear(mainbackcolour)


        '------ draw mDay and divide lines

        For findex = 0 To 4
            ' Column headings 1 to 5, with dividing lines between them.
            fullgr.DrawString((findex + 1.ToString), ftmenuvalue, stdbrushblack, 60 + findex * 89, 30)  'draw no
            If findex < 4 Then
                fullgr.DrawLine(linepen, 24 + (findex + 1) * 89, 30, 24 + (findex + 1) * 89, 480)
            End If
        Next

        'draw top and bottom lines
        fullgr.DrawLine(linepen, 16, 55, 464, 55)
        fullgr.DrawLine(linepen, 16, 443, 464, 443)

        ' Only completed runs are drawn from measurements; the run in progress is drawn below from
        ' newrip.
        For rindex = 0 To mindex - 1
            If Not measurements(rindex) Is Nothing Then

                If Not measurements(rindex).source Is Nothing Then
                    xoffset = 36 + (rindex * 89)

                    sdval = 0.0

                    '===== draw respols
                    For dpos = 0 To measurements(rindex).source.Count - 1
                        yoffset = firstypos + (dpos * ymovement)
                        ' Each value is shown relative to run 1's average. For example, with an
                        ' average of 12.3456, a reading of 12.3465 gives +0.0009; that is at least
                        ' 0.0007, so it flags a scan value error and gets a black underline.
                        fv = measurements(rindex).source(dpos).reading - (measurements(0).average.reading)
                        sdval += fv
                        sdstring = fv.ToString("+0.0000;-0.0000")

                        'check for scan deviation from average drift tolerable values
                        If Math.Abs(fv) >= drifttesttol Then
                            scanvalueerror = True
                            fullgr.DrawLine(linepen, xoffset, yoffset + 20, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20)
                        End If

                        ' The jump between two consecutive deviations equals the jump between the
                        ' raw readings. If it reaches the tolerance, both rows are underlined in
                        ' red, the earlier one ymovement pixels higher.
                        If dpos > 0 AndAlso Math.Abs(fv - (measurements(rindex).source((dpos - 1)).reading - (measurements(0).average.reading))) >= drifttesttol Then
                            spikeerror = True
                            fullgr.DrawLine(warningpen, xoffset, yoffset + 20 - ymovement, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20 - ymovement)
                            fullgr.DrawLine(warningpen, xoffset, yoffset + 20, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20)
                        End If

                        fullgr.DrawString(sdstring, ftmenuvalue, stdbrushblack, xoffset, yoffset)
                    Next

                    ' The mean deviation of the run is printed at y 450. It fails only when
                    ' strictly over the tolerance, whereas the scan checks above fail at equality.
                    sdstring = (sdval / measurements(rindex).source.Count).ToString("+0.0000;-0.0000")
                    fullgr.DrawString(sdstring, ftmenuvalue, stdbrushblack, xoffset, 450)

                    If Math.Abs(sdval / measurements(rindex).source.Count) > drifttesttol Then
                        driftaveerror = True
                    End If
                End If
            End If
        Next

        ' The run in progress shows newrip's live scans. Run 1 has no reference average yet, so
        ' its raw readings are shown in their own number format, unchecked.
        If mindex < 5 Then
            '=========Stage the current sources and results========

            '---------print the source results    
            If Not newrip.source Is Nothing Then
                For dpos = 0 To newrip.source.Count - 1
                    xoffset = 36 + mindex * 89

                    yoffset = firstypos + (dpos * ymovement)
                    If mindex > 0 Then
                        fv = newrip.source(dpos).reading - (measurements(0).average.reading)
                        sdstring = fv.ToString("+0.0000;-0.0000")

                        ' The live view only underlines; it never sets the error flags, so only
                        ' stored runs affect the verdict.
                        If Math.Abs(fv) > drifttesttol Then fullgr.DrawLine(linepen, xoffset, yoffset + 20, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20)

                        If dpos > 0 AndAlso Math.Abs(fv - (newrip.source(dpos - 1).reading - (measurements(0).average.reading))) >= drifttesttol Then
                            fullgr.DrawLine(warningpen, xoffset, yoffset + 20 - ymovement, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20 - ymovement)
                            fullgr.DrawLine(warningpen, xoffset, yoffset + 20, xoffset + fullgr.MeasureString(sdstring, ftmenuvalue).Width, yoffset + 20)
                        End If

                    Else
                        sdstring = newrip.source(dpos).reading.ToString(dformToStringFormat(newrip.source(dpos).numformat))
                    End If

                    fullgr.DrawString(sdstring, ftmenuvalue, stdbrushblack, xoffset, yoffset)
                Next
            End If
        End If

        ' The verdict appears only after five runs; until then the header shows the reader's
        ' current stage name.
        If mindex = 5 Then
            drifttest = "Pass"
            If driftaveerror Or scanvalueerror Or spikeerror Then
                drifttest = "Fail"
                If driftaveerror Then drifttest += ", Average drift"
                If scanvalueerror Then drifttest += ", Scan value"
                If spikeerror Then drifttest += ", Scan spikes"
            End If
            fullgr.DrawString("Result: " & drifttest, ftmenuvalue, stdbrushblack, 16, 0)
        Else
            fullgr.DrawString("Result: " & digipolfullread.stage.ToString, ftmenuvalue, stdbrushblack, 16, 0)
        End If

        ' The drawing objects are disposed here, but the bitmap is returned; callers dispose it
        ' through Using.
        fullgr.Dispose()
        font.Dispose()
        linepen.Dispose()
        warningpen.Dispose()
        Return fullbmp
    End Function

#End Region
End Class
