' Service screen for a temperature controller. It shows live probe temperatures, sensor
' resistances and drive readings. It also draws a scrollable, zoomable chart of recent temperature
' history around the setpoint and lets the user edit or calibrate the Prism and Ext Amb probe
' scale constants. Peltier service settings are changed through a chain of numeric-entry dialogs.
' The data timer drives both the labels and the chart redraw. It is switched off while any modal
' dialog is open, and ymin/ymax hold the chart's visible vertical range, which every zoom, pan and
' centre button shares.
Imports System.Drawing.Drawing2D
Imports Microsoft.WindowsCE.Forms
Public Class frmMenuServiceCalibrationProbe
    ''' <summary>
    ''' Visible temperature range of the chart. Load sets it to setpoint ±1, and the zoom, pan and
    ''' centre buttons then change it.
    ''' </summary>
    Dim ymin, ymax As Single
    ''' <summary>
    ''' The chart range is split into this many equal steps, so there are this many plus one
    ''' labelled grid positions (0..8).
    ''' </summary>
    Dim noofmajorgridlines As Integer = 8
    ''' <summary>
    ''' Load reads this once to enable or disable the Peltier settings button, so it must be set
    ''' before the form is shown.
    ''' </summary>
    Public disablesettings As Boolean
    ''' <summary>
    ''' Indexed by the probe number passed to constbuttonpressed. Only indexes 0 and 1 are reached
    ''' by the buttons here.
    ''' </summary>
    Dim probenames() As String = {"Prism", "Ext Amb", "Spare1", "Spare2"}
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' Both timers are stopped so that no tick updates labels or bitmaps while the form is closing.
    ''' </summary>
    Private Sub frmMenuServiceCalibrationProbe_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateData.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub
    ''' <summary>
    ''' Escape imitates a press of the on-screen buttons: Shift+Escape is Home, plain Escape is
    ''' Quit. The synthesized mouse arguments are only placeholders, since the handlers ignore them.
    ''' Pressing a key also sets showcursor to True.
    ''' </summary>
    Private Sub frmMenuServiceCalibrationProbe_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim mouseargs As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picHome_MouseDown(sender, mouseargs)
                Else
                    picQuit_MouseDown(sender, mouseargs)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Key release completes the action begun in KeyDown. The button is drawn pressed on key down,
    ''' and the dialog result is set on key up.
    ''' </summary>
    Private Sub frmMenuServiceCalibrationProbe_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mouseargs As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picHome_MouseUp(sender, mouseargs)
                Else
                    picQuit_MouseUp(sender, mouseargs)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The initial chart range spans 2 degrees centred on the current setpoint.
    ''' </summary>
    Private Sub frmMenuServiceCalibrationProbe_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ccg As Graphics = Me.CreateGraphics
        Me.BackColor = mainbackcolour
        Me.picSeparator.BackColor = separatorcolor
        updateQuit(1, picQuit)
        updateHome(1, picHome)
        ymin = teccontrol.setpoint - 1
        ymax = teccontrol.setpoint + 1
        updateConstants()
        updatePeltierSettings()
        timerUpdateData.Enabled = True
        butPeltierSettings.Enabled = Not disablesettings
        ' The header is drawn once directly so it appears at once, rather than only after the
        ' first 1-second tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, "Probe", False, False)
        Me.picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Renders the Quit button image in the given state: 1 is drawn on load and 2 on mouse down,
    ''' the pressed look. The previous image is disposed before it is replaced so that bitmaps do
    ''' not pile up.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As System.Windows.Forms.PictureBox)
        Dim bmp As New Bitmap(picQuit.Width, picQuit.Height)
        Dim ccg As Graphics = Graphics.FromImage(bmp)
        drawiconbutton(bmp, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        ccg.Dispose()
        If picQuit.Image IsNot Nothing Then picQuit.Image.Dispose()
        picQuit.Image = bmp
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As System.Windows.Forms.PictureBox)
        Dim bmp As New Bitmap(picHome.Width, picHome.Height)
        Dim ccg As Graphics = Graphics.FromImage(bmp)
        drawiconbutton(bmp, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        ccg.Dispose()
        If picHome.Image IsNot Nothing Then picHome.Image.Dispose()
        picHome.Image = bmp
    End Sub
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2, picQuit)
    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult ends the modal dialog and returns OK to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2, picHome)
    End Sub
    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' Records that the user asked to go back to the measurement display from every menu. Other
        ' handlers here test this flag after child dialogs return and close this form too when it
        ' is set.
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.allmenus
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' On each tick, indexes 0, 1, 5 and 6 of tempdegc fill the Prism, Ext Amb, TCont and THot
    ''' labels, and the chart is redrawn from the latest history.
    ''' </summary>
    Private Sub timerUpdateData_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateData.Tick
        labProbe.Text = teccontrol.tempdegc(0).ToString("0.00")
        labExtAmb.Text = teccontrol.tempdegc(1).ToString("0.00")
        labTAim.Text = teccontrol.taim.ToString("0.00")
        labTCont.Text = teccontrol.tempdegc(5).ToString("0.00")
        labTHot.Text = teccontrol.tempdegc(6).ToString("0.00")

        labPrismOhms.Text = teccontrol.temprt(0).ToString("0.0000")
        labExtAmbOhms.Text = teccontrol.temprt(1).ToString("0.0000")
        labVOut.Text = teccontrol.vout.ToString("0.0") & " / " & teccontrol.voutmon.ToString("0.0")
        labFanSpeed.Text = teccontrol.fanspeed.ToString() & " / " & tecdatablocktx.fanpower.ToString()
        labPCBTemp.Text = tecdatablockrx.pcbtemp.ToString()
        labTHotLimit.Text = teccontrol.thotlimit.ToString("0.00")
        If presserposition() Then
            labPresserPos.Text = "Down"
        Else
            labPresserPos.Text = "Up"
        End If

        updateChartProbe()
    End Sub
    ''' <summary>
    ''' Toggles the soft input panel on and off.
    ''' </summary>
    Private Sub butKeypad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If InputPanel1.Enabled = True Then
            InputPanel1.Enabled = False
        Else
            InputPanel1.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Redraws the whole chart into a new bitmap. It draws a green tolerance band, then dashed grid
    ''' lines with value labels, then five history traces. A value v maps to pixel y = Height - (v -
    ''' ymin)/(ymax - ymin) * Height. For example, with a height of 200, ymin 24 and ymax 26, the
    ''' value 25 lands at y = 100.
    ''' </summary>
    Private Sub updateChartProbe()
        Dim x As Integer = 0
        Dim fo As String
        Dim fontsize As Integer = 7
        Dim gridrange As Single
        Dim gridvalue As Single
        Dim column As Integer
        Dim gridypixel As Integer
        Dim gridpen As Pen
        Dim precision As String = "0.0"
        ' Narrow ranges need two decimals so that neighbouring grid labels stay distinct. For
        ' example, a 0.5 range has steps of 0.0625.
        If ymax - ymin < 1 Then
            precision = "0.00"
        End If
        gridrange = (ymax - ymin) / noofmajorgridlines
        Dim bm As New Bitmap(Me.picChartProbe.Width, Me.picChartProbe.Height)
        Dim bitmapg As Graphics = Graphics.FromImage(bm)
        Dim blackPen As New Pen(Color.Black)
        Dim brownPen As New Pen(Color.Brown)
        Dim bluePen As New Pen(Color.Blue)
        Dim redPen As New Pen(Color.Red)
        Dim greenPen As New Pen(Color.Green)
        Dim ty(0 To 5) As Single
        Dim yline(0 To 5) As Single
        Dim iline(0 To 5) As Integer
        Dim sizeoftext As SizeF
        Dim font As System.Drawing.Font
        font = CreateFont("Tahoma", fontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
        bitmapg.Clear(Color.White)
        ' The band runs from setpoint + limit (its top edge, yp) down through twice the limit, so
        ' it is centred on the setpoint.
        Dim psi As Single = teccontrol.setpoint + instrument.peltieraccuracylimit
        Dim yp As Single = picChartProbe.Height - ((psi - ymin) / (ymax - ymin)) * picChartProbe.Height
        Dim hp As Single = ((instrument.peltieraccuracylimit * 2) / (ymax - ymin)) * picChartProbe.Height
        bitmapg.FillRectangle(Brushes.LightGreen, 0, CInt(yp), bm.Width, CInt(hp))
        For x = 0 To noofmajorgridlines
            fo = (ymin + gridrange * x).ToString(precision)
            sizeoftext = bitmapg.MeasureString(fo, font)
            ' The bottom label (x = 0) sits above the lower edge and the top label (x = 8) sits at
            ' y = 0. Neither gets a grid line, while middle labels are centred vertically on their
            ' line.
            If x = 0 Then
                bitmapg.DrawString((fo), font, globals.sbtextonform, 0, picChartProbe.Height - sizeoftext.Height)
            ElseIf x = noofmajorgridlines Then
                bitmapg.DrawString((fo), font, globals.sbtextonform, 0, 0)
            Else
                gridypixel = picChartProbe.Height - (picChartProbe.Height / noofmajorgridlines * x)
                ' Values are compared at hundredths after rounding to Long, so a grid line that
                ' falls on the setpoint is drawn black and all others grey.
                If CLng((ymin + gridrange * x) * 100) = CLng(teccontrol.setpoint * 100) Then
                    gridpen = New Pen(Color.Black)
                Else
                    gridpen = New Pen(Color.Gray)
                End If
                ' Dashes are 4 px long every 10 px, starting just right of this line's label width
                ' so they do not overwrite the text.
                For gridvalue = sizeoftext.Width + 6 To picChartProbe.Width Step 10
                    bitmapg.DrawLine(gridpen, CInt(gridvalue), gridypixel, CInt(gridvalue + 4), gridypixel)
                Next
                gridpen.Dispose()
                bitmapg.DrawString((fo), font, globals.sbtextonform, 0, gridypixel - sizeoftext.Height / 2)
            End If
        Next

        ' Each history sample takes 2 horizontal pixels, and sample 0 is at the left edge. The
        ' traces are columns 0, 1, 7, 5 and 6 of previoustemps, drawn black, brown, green, blue
        ' and red.
        For x = 0 To teccontrol.noofprevioustemps
            For z = 0 To 4
                Select Case z
                    Case 0 : column = 0
                    Case 1 : column = 1
                    Case 2 : column = 7
                    Case 3 : column = 5
                    Case 4 : column = 6
                End Select
                ty(z) = picChartProbe.Height - ((teccontrol.previoustemps(column, x) - ymin) / (ymax - ymin)) * picChartProbe.Height
                ' A value too far outside the visible range to fit in an Integer makes CInt throw.
                ' The point is then pinned to the top edge (0) rather than aborting the redraw.
                Try
                    iline(z) = CInt(ty(z))
                Catch Exception As System.Exception
                    iline(z) = 0
                End Try
            Next
            ' The first sample only seeds the previous-point positions. From the second sample on,
            ' each trace joins the previous point to the current one.
            If x <> 0 Then
                bitmapg.DrawLine(blackPen, (x - 1) * 2, CInt(yline(0)), (x) * 2, iline(0))
                bitmapg.DrawLine(brownPen, (x - 1) * 2, CInt(yline(1)), (x) * 2, iline(1))
                bitmapg.DrawLine(greenPen, (x - 1) * 2, CInt(yline(2)), (x) * 2, iline(2))
                bitmapg.DrawLine(bluePen, (x - 1) * 2, CInt(yline(3)), (x) * 2, iline(3))
                bitmapg.DrawLine(redPen, (x - 1) * 2, CInt(yline(4)), (x) * 2, iline(4))
            End If
            For z = 0 To 4
                yline(z) = iline(z)
            Next
        Next
        bitmapg.Dispose()
        font.Dispose()
        blackPen.Dispose()
        brownPen.Dispose()
        bluePen.Dispose()
        redPen.Dispose()
        greenPen.Dispose()
        ' The old chart bitmap is disposed before the new one is assigned, which keeps memory
        ' steady on the once-per-tick redraw.
        If picChartProbe.Image IsNot Nothing Then picChartProbe.Image.Dispose()
        picChartProbe.Image = bm
    End Sub

    ''' <summary>
    ''' Halves the range around its centre. For example, a range of 2 becomes 1, then 0.5, 0.25,
    ''' 0.125 and 0.0625. It stops there because the next click requires a range above 0.08.
    ''' </summary>
    Private Sub butZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butZoomIn.Click
        Dim yrange As Single = ymax - ymin
        If yrange > 0.08 Then
            ymin = ymin + yrange / 4
            ymax = ymax - yrange / 4
            updateChartProbe()
        End If
    End Sub

    ''' <summary>
    ''' Widens the range by half around its centre, for example 2 to 3. There is no upper limit.
    ''' </summary>
    Private Sub butZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butZoomOut.Click
        Dim yrange As Single = ymax - ymin
        ymin = ymin - (yrange / 4)
        ymax = ymax + (yrange / 4)
        updateChartProbe()
    End Sub

    ''' <summary>
    ''' Pans by one eighth of the range, which is exactly one grid step, so grid lines keep their
    ''' spacing.
    ''' </summary>
    Private Sub butMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butMoveUp.Click
        Dim yrange As Single = ymax - ymin
        ymin = ymin + (yrange / 8)
        ymax = ymax + (yrange / 8)
        updateChartProbe()
    End Sub

    Private Sub butMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butMoveDown.Click
        Dim yrange As Single = ymax - ymin
        ymin = ymin - (yrange / 8)
        ymax = ymax - (yrange / 8)
        updateChartProbe()
    End Sub

    ''' <summary>
    ''' Centres the chart on the latest Prism sample, keeping the current range. The centre is
    ''' rounded to the nearest grid step, so grid lines fall on round values. For example, with a
    ''' range of 2, the step is 0.25 and a value of 25.37 gives 101.48, rounded to 101, which gives
    ''' 25.25. The new range is then 24.25..26.25.
    ''' </summary>
    Private Sub butProbe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butProbe.Click
        Dim curvalue, gridrange, gridvalue As Single
        Dim yrange As Single = ymax - ymin
        gridrange = yrange / noofmajorgridlines
        curvalue = CLng(teccontrol.previoustemps(0, 0) * (1 / gridrange)) / (1 / gridrange)
        ymin = curvalue - (yrange / 2)
        ymax = curvalue + (yrange / 2)
        updateChartProbe()
    End Sub
    Private Sub butExtAmb_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butExtAmb.Click
        Dim curvalue, gridrange, gridvalue As Single
        Dim yrange As Single = ymax - ymin
        gridrange = yrange / noofmajorgridlines
        curvalue = CLng(teccontrol.previoustemps(1, 0) * (1 / gridrange)) / (1 / gridrange)
        ymin = curvalue - (yrange / 2)
        ymax = curvalue + (yrange / 2)
        updateChartProbe()
    End Sub
    ''' <summary>
    ''' Unlike the other centre buttons, this one centres on the live taim value rather than on a
    ''' history column.
    ''' </summary>
    Private Sub butTAim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTAim.Click
        Dim curvalue, gridrange, gridvalue As Single
        Dim yrange As Single = ymax - ymin
        gridrange = yrange / noofmajorgridlines
        curvalue = CLng(teccontrol.taim * (1 / gridrange)) / (1 / gridrange)
        ymin = curvalue - (yrange / 2)
        ymax = curvalue + (yrange / 2)
        updateChartProbe()
    End Sub

    Private Sub butTCont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTCont.Click
        Dim curvalue, gridrange, gridvalue As Single
        Dim yrange As Single = ymax - ymin
        gridrange = yrange / noofmajorgridlines
        curvalue = CLng(teccontrol.previoustemps(5, 0) * (1 / gridrange)) / (1 / gridrange)
        ymin = curvalue - (yrange / 2)
        ymax = curvalue + (yrange / 2)
        updateChartProbe()
    End Sub
    Private Sub butTHot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTHot.Click
        Dim curvalue, gridrange, gridvalue As Single
        Dim yrange As Single = ymax - ymin
        gridrange = yrange / noofmajorgridlines
        curvalue = CLng(teccontrol.previoustemps(6, 0) * (1 / gridrange)) / (1 / gridrange)
        ymin = curvalue - (yrange / 2)
        ymax = curvalue + (yrange / 2)
        updateChartProbe()
    End Sub

    ''' <summary>
    ''' Prompts for the four Peltier settings one after another, stopping at the first dialog that
    ''' is not confirmed. Values already confirmed stay written, and the settings are saved in every
    ''' case. The data timer is paused while the dialogs are open.
    ''' </summary>
    Private Sub butPeltierSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butPeltierSettings.Click
        Dim ok As Boolean = True
        timerUpdateData.Enabled = False

        If numin.showdialog("MaxFanSpeed", "Value", config.service.fanmaxspeed, 128, "", False, False, False) = Windows.Forms.DialogResult.OK Then
            config.service.fanmaxspeed = numin.value
        Else
            ok = False
        End If
        If ok Then
            If numin.showdialog("TECAdjust", "Value", config.service.tecadjust, 128, "", True, True, False) = Windows.Forms.DialogResult.OK Then
                config.service.tecadjust = CSng(numin.value)
            Else
                ok = False
            End If
        End If
        If ok Then
            If numin.showdialog("MinControlTemp", "Value", config.service.mincontroltemp, 128, "", False, False, False) = Windows.Forms.DialogResult.OK Then
                config.service.mincontroltemp = CSng(numin.value)
            Else
                ok = False
            End If
        End If
        If ok Then
            If numin.showdialog("MaxControlTemp", "Value", config.service.maxcontroltemp, 128, "", False, False, False) = Windows.Forms.DialogResult.OK Then
                config.service.maxcontroltemp = CSng(numin.value)
            Else
                ok = False
            End If
        End If
        config.service.save()
        updatePeltierSettings()
        timerUpdateData.Enabled = True
        ' If a child dialog requested a return to the measurement display, this form closes too.
        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.none Then
            picHome_MouseUp(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Puts the current scale constants for probes 0 and 1 on their buttons.
    ''' </summary>
    Private Sub updateConstants()
        butProbeConst.Text = tempconsts.scalefactor(0)
        butExtAmbConst.Text = tempconsts.scalefactor(1)
    End Sub
    ''' <summary>
    ''' Shows all four service settings in one label, in the same order they are prompted.
    ''' </summary>
    Private Sub updatePeltierSettings()
        Dim s As String = ""
        s = "MaxFan=" & config.service.fanmaxspeed.ToString() & ", "
        s = s & "TECAdj=" & config.service.tecadjust.ToString & ", "
        s = s & "MinCtrl=" & config.service.mincontroltemp.ToString & ", "
        s = s & "MaxCtrl=" & config.service.maxcontroltemp.ToString & vbCrLf
        labPeltierSettings.Text = s
    End Sub
    Private Sub butProbeConst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butProbeConst.Click
        constbuttonpressed(0)
    End Sub
    ''' <summary>
    ''' Offers two choices: edit the constant (the list item also shows its current value) or
    ''' calibrate. Choice 0 edits and any other selection calibrates. Nothing is done unless the
    ''' list reports a selection. The data timer is paused for the duration.
    ''' </summary>
    Public Sub constbuttonpressed(selected As Byte)
        Dim buttonlist() As String = ("Edit Constant - " & tempconsts.scalefactor(selected).ToString() & ",Calibrate").Split(","c)
        Dim choice As Byte
        Dim buttonfirsttime As Boolean = True
        choice = 0
        timerUpdateData.Enabled = False
        alist.autolistfromarray(choice, probenames(selected) & " Probe", buttonlist, False, False)
        If alist.action = classalist.actionresult.selected Then
            If choice = 0 Then
                editprobe(selected)
            Else
                calibrateprobe(selected)
            End If
        End If
        timerUpdateData.Enabled = True
        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.none Then
            picHome_MouseUp(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Accepts a new constant only within 0..32767. The constant is stored, shown on the buttons
    ''' and saved only when the value is actually entered.
    ''' </summary>
    Public Function editprobe(selected As Byte) As Boolean
        numin.showdialoglimitedrange(probenames(selected) & " Probe Constant", "Value", tempconsts.scalefactor(selected), 128, "", True, True, False, 0, 32767, False)
        If numin.action = classnumin.actionresults.entered Then
            tempconsts.scalefactor(selected) = numin.value
            updateConstants()
            tempconsts.save()
        End If
    End Function

    ''' <summary>
    ''' Computes a new scale constant from a reference temperature. The user enters the true
    ''' temperature, with the current scaled reading rounded to 2 decimals as the default. The ratio
    ''' of sensor resistance at that temperature to resistance at the current unscaled reading is
    ''' then mapped onto 0..40000.
    ''' </summary>
    Public Function calibrateprobe(selected As Byte) As Boolean
        Dim aimtemp As Double = tec.teccontrol.tempdegc(selected).ToString("0.00")
        Dim aimprobeohms, curprobeohms, newconstant As Double
        If numin.showdialog(probenames(selected) & " Probe Calibration", "Aim Temp:", aimtemp, 34, "", True, False, False) = Windows.Forms.DialogResult.OK Then
            aimtemp = numin.value
            aimprobeohms = convertdegctoohm(aimtemp, tec.tecsensorcalib(selected).A, tec.tecsensorcalib(selected).B, tec.tecsensorcalib(selected).C, tec.tecsensorcalib(selected).Ro)
            curprobeohms = convertdegctoohm(tec.teccontrol.tempdegcunscaled(selected), tec.tecsensorcalib(selected).A, tec.tecsensorcalib(selected).B, tec.tecsensorcalib(selected).C, tec.tecsensorcalib(selected).Ro)
            ' The mapping is linear: a ratio of 0.95 gives 0, 1.00 gives 20000 and 1.05 gives
            ' 40000. It equals (ratio - 0.95) * 400000, so for example a ratio of 1.01 gives
            ' 24000.
            newconstant = (((aimprobeohms / curprobeohms) - 0.95) / ((1.05 - 0.95) / 40000))
            ' A ratio outside 0.95..1.05 falls outside 0..40000. The constant then reverts to
            ' 20000, the value this mapping gives for a ratio of 1, and the user is told it was
            ' out of range.
            If newconstant >= 0 And newconstant <= 40000 Then
                tec.tempconsts.scalefactor(selected) = newconstant
            Else
                msgpopup.showdialog("System Message", "Constant out of range.", "", 7, False, False, False, False, False, True, False, False)
                tec.tempconsts.scalefactor(selected) = 20000
            End If
            updateConstants()
            tec.tempconsts.save()
        End If
    End Function

    Private Sub butExtAmbConst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butExtAmbConst.Click
        constbuttonpressed(1)
    End Sub

End Class
