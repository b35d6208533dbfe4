''' <summary>
''' The main screen after a wake (frmBlankScreen.startupinstrument shows it modally; quitting it
''' returns to standby, which then shuts the controller down). It shows the selected method and
''' the last result, runs readings, zeros and spans through digipolfullread while showing their
''' stage, draws each scan as it arrives (UpdateSource, called by the measuring threads), keeps
''' each finished result in the saved results, and opens the method editor, the saved results and
''' the service menu.
''' </summary>
Public Class frmMeasurementDisplay

    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerUpdateRead As New Timer
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    ''' <summary>
    ''' True from starting a read until the display has taken in how it ended.
    ''' </summary>
    Private reading As Boolean = False
    ''' <summary>
    ''' Why the last read gave no result ("" when it gave one); shown instead of the result.
    ''' </summary>
    Private lasterror As String = ""

    ''' <summary>
    ''' The latest scan, copied by UpdateSource on the measuring thread and drawn on this form's
    ''' thread.
    ''' </summary>
    Private scanlock As New Object
    Private scanx() As Integer = {}
    Private scany() As Integer = {}
    Private scannumber As Integer = 0
    Private scancount As Integer = 0

    ''' <summary>
    ''' Indexed by classThreadFullRead.stages, so the order must match that enum.
    ''' </summary>
    Private ReadOnly stagenames() As String = {"Idle", "Starting", "Lamp warming up", "Changing filter", "Stabilising", _
        "Measuring", "Returning to rest", "Finished", "Failed"}

    Private Sub frmMeasurementDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        ' A zero read calls frmMeasDisp.UpdateSource, so the form is registered before any read.
        digipolfullread.SetMeasForm(Me)
        reading = False
        lasterror = ""
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none

        drawbuttons()
        drawresult()
        drawscan()
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        timerUpdateRead.Interval = 250
        timerUpdateRead.Enabled = True
    End Sub

    ''' <summary>
    ''' The display stays up while a read runs: Quit cancels the read first.
    ''' </summary>
    Private Sub frmMeasurementDisplay_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If digipolfullread.busy Then
            e.Cancel = True
            Exit Sub
        End If
        timerUpdateHeader.Enabled = False
        timerUpdateRead.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Measurement", False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Follows a running read: its stage and status while busy, then how it ended. busy is
    ''' cleared last by the read thread, so once it is False stage, errors and result are final.
    ''' </summary>
    Private Sub timerUpdateRead_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateRead.Tick
        If Not reading Then Exit Sub
        If Not digipolfullread.busy Then
            reading = False
            If digipolfullread.stage = classThreadFullRead.stages.failed Then
                lasterror = "The reading failed."
                If digipolfullread.errors <> "" Then lasterror &= vbCrLf & digipolfullread.errors
            ElseIf digipolfullread.cancel Then
                lasterror = "The reading was cancelled."
            ElseIf digipolmeasure.status <> classThreadPolMeasure.STATUSES.finished Then
                lasterror = "The reading did not complete."
            Else
                lasterror = ""
                saveresult()
            End If
            drawbuttons()
        End If
        drawresult()
    End Sub

    ''' <summary>
    ''' Called by the measuring threads after each scan, and after a zero has been applied. The
    ''' scan is copied here, on the calling thread, while the measurement waits; the drawing is
    ''' handed to this form's thread.
    ''' </summary>
    Public Sub UpdateSource()
        ' scani is the scan just measured; after the last scan it has moved one past it.
        Dim scan As Integer = digipolmeasure.scani
        If scan > digipolmeasure.scann - 1 Then scan = digipolmeasure.scann - 1
        If scan > datapoints.GetUpperBound(0) Then scan = datapoints.GetUpperBound(0)
        If scan < 0 Then scan = 0
        Dim n As Integer = Math.Min(digipolmeasure.steps, datapoints.GetLength(2))
        If n < 0 Then n = 0
        Dim xs(n - 1), ys(n - 1) As Integer
        For k As Integer = 0 To n - 1
            xs(k) = datapoints(scan, 0, k)
            ys(k) = datapoints(scan, 1, k)
        Next
        SyncLock scanlock
            scanx = xs
            scany = ys
            scannumber = scan + 1
            scancount = digipolmeasure.scann
        End SyncLock

        If Me.IsHandleCreated And Not Me.IsDisposed Then
            Try
                Me.BeginInvoke(New MethodInvoker(AddressOf showsource))
            Catch ex As InvalidOperationException
                ' The display closed between the check and the call; there is nothing to draw on.
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A finished read goes into the saved results once: calcaverage marks the new result saved
    ''' (1) and savetodatabase marks it needshistorysave. Nothing is saved when the results memory
    ''' is full, or nearly full and the user does not go on (capacitywarnings).
    ''' </summary>
    Private Sub saveresult()
        Dim r As classresult = modpolarimeter.result
        If r.saved <> classresult.resultsavedstates.saved Or config.record.ignorerecordafterread Then Exit Sub
        If r.capacitywarnings() Then Exit Sub
        If Not r.savetodatabase() Then lasterror = "The result could not be saved."
    End Sub

    Private Sub showsource()
        drawscan()
        drawresult()
    End Sub

    ''' <summary>
    ''' Starts a reading, zero or span of the selected method. A span runs under the span method,
    ''' brought in step with the selected one first; the read thread selects the method in
    ''' previousselected again when the span ends.
    ''' </summary>
    Private Sub startread(ByVal readtype As classThreadFullRead.readtypes)
        If digipolfullread.busy Then Exit Sub
        ' A nearly full or full system log is told; the read goes on, as the log makes room itself.
        syslog.capacitywarnings()
        methods.previousselected = methods.selected
        If readtype = classThreadFullRead.readtypes.span AndAlso methods.findindex("span") >= 0 Then
            optics.setupzerospanmethods()
            methods.selected = methods.findindex("span")
        End If
        ' The measurement takes its equation constants, batch and user from the module result.
        modpolarimeter.result = New classresult(methods.selectedmethod, methods.selectedmethod.eqconsts)
        lasterror = ""
        digipolmeasure.cancel = False
        reading = True
        digipolfullread.Start(readtype, True)
        drawbuttons()
        drawresult()
    End Sub

    Private Sub cancelread()
        digipolmeasure.cancel = True
        digipolfullread.cancel = True
        drawresult()
    End Sub

    ''' <summary>
    ''' Edits a copy of the selected method (methodtoedit) in the method editor. A changed method
    ''' is copied back and saved, the zero and span methods follow it and the Peltier takes its
    ''' set temperature.
    ''' </summary>
    Private Sub editmethod()
        Dim selectedmethod As classmethods.classmethod = methods.selectedmethod
        methodtoedit = New classmethods.classmethod
        selectedmethod.copycontents(methodtoedit)

        menus.action = classmenu.menuaction.none
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        frmMenuSetupMethodItem.titletype = frmMenuSetupMethodItem.TITLETYPE_METHODNAMEMEASUREDISPLAY
        frmMenuSetupMethodItem.allowdelete = False
        frmMenuSetupMethodItem.ShowDialog()
        ' Home in the editor means back here, which is where it has come.
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none

        If methodtoedit.different(selectedmethod, False, False) Then
            methodtoedit.copycontents(selectedmethod)
            selectedmethod.save(False)
            optics.setupzerospanmethods()
            tec.startstoppeltier()
        End If
        drawresult()
    End Sub

    Private Sub openservice()
        menus.action = classmenu.menuaction.none
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        frmMenuMaintenanceService.standbymode = False
        frmMenuMaintenanceService.ShowDialog()
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        ' The service tools run reads of their own, so the display is registered again.
        digipolfullread.SetMeasForm(Me)
        drawbuttons()
        drawresult()
    End Sub

    ''' <summary>
    ''' The saved results. Signing one needs the signer logged in, so a login is asked for when
    ''' nobody is.
    ''' </summary>
    Private Sub openresults()
        If users.loggedin = 0 AndAlso Not users.login(lang.names(13)) Then Exit Sub
        menus.action = classmenu.menuaction.none
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        frmMenuDataSaved.ShowDialog()
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        drawbuttons()
    End Sub

    ''' <summary>
    ''' The method, then the read in progress, the reason the last read gave no result, or the last
    ''' result: what was read and when, the reading in its scale's format, the scale and the
    ''' sample temperature.
    ''' </summary>
    Private Sub drawresult()
        Dim bm As New Bitmap(picResult.Width, picResult.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim w As Integer = bm.Width
        Dim method As classmethods.classmethod = methods.selectedmethod

        g.Clear(mainbackcolour)
        g.DrawString(method.name, ftmenubutton, stdbrushblack, 0, 0)
        g.DrawString(methodsummary(method), ftmenuvalue, stdbrushblack, New RectangleF(0, 26, w, 44))

        If reading Then
            Dim stagetext As String = stagenames(CInt(digipolfullread.stage))
            If digipolfullread.cancel Then stagetext = "Cancelling"
            g.DrawString(stagetext, ftmenubutton, stdbrushblack, 0, 80)
            g.DrawString(digipolfullread.status, ftmenuvalue, stdbrushblack, New RectangleF(0, 108, w, 60))
        ElseIf lasterror <> "" Then
            g.DrawString(lasterror, ftmenuvalue, stdbrushblack, New RectangleF(0, 80, w, bm.Height - 80))
        ElseIf hasresult() Then
            Dim r As classresult = modpolarimeter.result
            g.DrawString(readtypename(r.readtype) & "  " & r.average.time, ftmenuvalue, stdbrushblack, 0, 80)
            g.DrawString(formatreading(r.average.reading, r.average.numformat) & verdict(r, classmethods.classmethod.classlimits.parameters.reading), ftboldarial, stdbrushblack, 0, 106)
            g.DrawString(r.method.scale, ftmenuvalue, stdbrushblack, 0, 160)
            g.DrawString(r.average.temp(0).ToString(r.method.resoltempstring) & " °C" & verdict(r, classmethods.classmethod.classlimits.parameters.temp), ftmenuvalue, stdbrushblack, 0, 186)
        End If
        g.Dispose()

        Dim old As Image = picResult.Image
        picResult.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' The module result holds a reading once a read has copied one in; until then its parts are
    ''' Nothing.
    ''' </summary>
    Private Function hasresult() As Boolean
        Dim r As classresult = modpolarimeter.result
        Return r.method IsNot Nothing AndAlso r.average IsNot Nothing AndAlso r.source IsNot Nothing AndAlso r.source.Count > 0
    End Function

    ''' <summary>
    ''' "  fail" or "  pass" (limitfailed) after a value the result's method limits, else "".
    ''' </summary>
    Private Function verdict(ByVal r As classresult, ByVal p As classmethods.classmethod.classlimits.parameters) As String
        If Not r.method.limits.items.Exists(Function(l) l.parameter = p) Then Return ""
        Return If(r.limitfailed(p), "  fail", "  pass")
    End Function

    Private Function readtypename(ByVal readtype As resultreadtypes) As String
        Select Case readtype
            Case resultreadtypes.zero
                Return "Zero"
            Case resultreadtypes.span
                Return "Span"
            Case Else
                Return "Reading"
        End Select
    End Function

    ''' <summary>
    ''' Scale, compensation, wavelength, tube length and set temperature (0 means no temperature
    ''' control).
    ''' </summary>
    Private Function methodsummary(ByVal method As classmethods.classmethod) As String
        Dim summary As String = method.scale & ", " & method.tc & ", " & method.wavelength.ToString & " nm, " & method.tubelength.ToString("0") & " mm, "
        If method.settemp = 0 Then
            summary &= "no temperature control"
        Else
            summary &= method.settemp.ToString("0.0") & " °C"
        End If
        Return summary
    End Function

    ''' <summary>
    ''' The latest scan as a line graph of detector intensity against polariser position, each axis
    ''' scaled to the scan's own range.
    ''' </summary>
    Private Sub drawscan()
        Dim bm As New Bitmap(picScan.Width, picScan.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim xs(), ys() As Integer
        Dim n, total As Integer

        SyncLock scanlock
            xs = scanx
            ys = scany
            n = scannumber
            total = scancount
        End SyncLock

        g.Clear(Color.White)
        g.DrawRectangle(New Pen(separatorcolor), 0, 0, bm.Width - 1, bm.Height - 1)
        If xs.Length > 1 Then
            g.DrawString("Scan " & n.ToString & " of " & total.ToString, ftsmallfontnotbold, stdbrushblack, 4, 2)

            Dim xmin As Integer = xs(0), xmax As Integer = xs(0), ymin As Integer = ys(0), ymax As Integer = ys(0)
            For k As Integer = 1 To xs.Length - 1
                xmin = Math.Min(xmin, xs(k)) : xmax = Math.Max(xmax, xs(k))
                ymin = Math.Min(ymin, ys(k)) : ymax = Math.Max(ymax, ys(k))
            Next
            If xmax = xmin Then xmax = xmin + 1
            If ymax = ymin Then ymax = ymin + 1

            ' The graph sits below the caption, 4 px in from the frame.
            Dim gx As Single = 4, gy As Single = 24
            Dim gw As Single = bm.Width - 8, gh As Single = bm.Height - 28
            Dim points(xs.Length - 1) As PointF
            For k As Integer = 0 To xs.Length - 1
                points(k) = New PointF(gx + (xs(k) - xmin) / (xmax - xmin) * gw, gy + gh - (ys(k) - ymin) / (ymax - ymin) * gh)
            Next
            g.DrawLines(New Pen(separatorcolor, 2), points)
        End If
        g.Dispose()

        Dim old As Image = picScan.Image
        picScan.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' Draws every button released, except pressed, which is drawn pressed. While a read runs
    ''' only Quit works, and it cancels the read.
    ''' </summary>
    Private Sub drawbuttons(Optional ByVal pressed As PictureBox = Nothing)
        drawbutton(picRead, pressed, "Read", 0, Not reading)
        drawbutton(picZero, pressed, "Zero", 0, Not reading)
        drawbutton(picSpan, pressed, "Span", 0, Not reading)
        drawbutton(picMethod, pressed, "Method", 0, Not reading)
        drawbutton(picService, pressed, "Service", 0, Not reading)
        drawbutton(picResults, pressed, lang.names(13), 0, Not reading)
        If reading Then
            drawbutton(picQuit, pressed, "Cancel", classkeyrefs.enumicons.quit, True)
        Else
            drawbutton(picQuit, pressed, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
        End If
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal pressed As PictureBox, ByVal caption As String, ByVal icon As Integer, ByVal enabled As Boolean)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        Dim buttonstate As Integer = 1
        If pic Is pressed Then buttonstate = 2
        drawiconbutton(bm, buttonstate, caption, icon, enabled, buttoncolouropt)
        Dim old As Image = pic.Image
        pic.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub buttons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picRead.MouseDown, picZero.MouseDown, picSpan.MouseDown, picMethod.MouseDown, picService.MouseDown, picQuit.MouseDown, picResults.MouseDown
        drawbuttons(CType(sender, PictureBox))
    End Sub

    Private Sub buttons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picRead.MouseUp, picZero.MouseUp, picSpan.MouseUp, picMethod.MouseUp, picService.MouseUp, picQuit.MouseUp, picResults.MouseUp
        drawbuttons()
        If sender Is picQuit Then
            If reading Then
                cancelread()
            Else
                ' Setting DialogResult closes the modal form, back to standby.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        ElseIf reading Then
            Exit Sub
        ElseIf sender Is picRead Then
            startread(classThreadFullRead.readtypes.measurement)
        ElseIf sender Is picZero Then
            startread(classThreadFullRead.readtypes.zero)
        ElseIf sender Is picSpan Then
            startread(classThreadFullRead.readtypes.span)
        ElseIf sender Is picMethod Then
            editmethod()
        ElseIf sender Is picService Then
            openservice()
        ElseIf sender Is picResults Then
            openresults()
        End If
    End Sub

    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Escape works as Quit.
        If e.KeyCode = Keys.Escape Then
            buttons_MouseUp(picQuit, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
        End If
    End Sub

End Class
