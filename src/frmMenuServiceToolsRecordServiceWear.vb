' A modal service screen that loads a histogram of reading-usage counts, one bin per degree from
' -90 to +90, and draws it with summary values. It also lets the user reset the counts or export
' them to a USB stick as a CSV file. Load fills the bins once and starts a one-second header
' timer. Paint redraws everything from the shared bin array, so a reset clears the array and calls
' Refresh. Each picture-box button is drawn pressed (state 2) on MouseDown and acts on MouseUp,
' and Escape is routed through the Quit handlers.
Imports System.IO

Public Class frmMenuServiceToolsRecordserviceWear


    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerUpdateData As New Timer
    ''' <summary>
    ''' The upper bound 180 gives 181 elements; index ix stands for angle ix - 90 degrees, so index
    ''' 0 is -90°, index 90 is 0° and index 180 is +90°.
    ''' </summary>
    Private readingusagebins(180) As Integer

    Private Sub frmMenuServiceToolsWear_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops the header redraw once the form is closing.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenuServiceToolsWear_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event lets a key reuse the mouse handlers: Escape down draws
        ' Quit pressed, Escape up closes the form.
        Dim Args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        showcursor = True
        Select Case e.KeyCode
            'TASTI PER TORNARE ALLA VISUALIZZAZIONE MISURE

            Case Keys.Escape
                Me.picQuit_MouseDown(sender, Args)

        End Select
    End Sub

    Private Sub frmMenuServiceToolsWear_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim Args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.Escape
                Me.picQuit_MouseUp(sender, Args)
        End Select
    End Sub
    Private Sub frmMenuServiceToolsWear_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics

        g = Me.CreateGraphics
        Me.BackColor = mainbackcolour
        Me.picSeparator.BackColor = separatorcolor
        Me.updateQuit(1, picQuit)
        Me.updateHome(1, picHome)
        Me.updateResetUsage(1)
        Me.updateExportToUSB(1)
        ' Calling the tick handler directly draws the header at once instead of after the first
        ' 1000 ms interval.
        Me.timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Interval = 1000
        Me.timerUpdateHeader.Enabled = True
        Me.timerUpdateData.Interval = 1000
        Me.timerUpdateData.Enabled = True
        ' returnReadingBins fills the array passed in; on failure only a message is shown, the
        ' form stays open and the bins keep whatever values they hold.
        If Not statsreadings.returnReadingBins(readingusagebins) Then
            msgpopup.showdialog("System Message", "An error occured reading the usage data.", "", 9, False, False, False, False, False, True, False, False)
        End If
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Instrument Usage", False, False)
        picHeader.Image = headerbitmap
    End Sub
    ''' <summary>
    ''' buttonstate is 1 for released and 2 for pressed, as the MouseDown and MouseUp handlers use
    ''' it; a fresh bitmap sized to the box is drawn and then assigned.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim b As Bitmap
        Dim g As Graphics
        b = New Bitmap(picQuit.Width, picQuit.Height)
        g = Graphics.FromImage(b)
        drawiconbutton(b, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        picQuit.Image = b

    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim b As Bitmap
        Dim g As Graphics
        b = New Bitmap(picHome.Width, picHome.Height)
        g = Graphics.FromImage(b)
        drawiconbutton(b, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        picHome.Image = b
    End Sub

    Private Sub updateResetUsage(ByVal buttonstate As Integer)
        Dim b As New Bitmap(picResetUsage.Width, picResetUsage.Height)
        drawiconbutton(b, buttonstate, "Reset Usage", 6, True, buttoncolouropt)
        picResetUsage.Image = b
    End Sub

    Private Sub updateExportToUSB(ByVal buttonstate As Integer)
        Dim b As New Bitmap(picExportToUSB.Width, picExportToUSB.Height)
        drawiconbutton(b, buttonstate, "Export to USB", 0, True, buttoncolouropt)
        picExportToUSB.Image = b
    End Sub
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2, picQuit)
    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult closes the modal form and returns OK to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2, picHome)
    End Sub
    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' Or adds the homepress flag while keeping any flags already set in
        ' quittomeasurementdisplay.
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picResetUsage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picResetUsage.MouseDown
        updateResetUsage(2)
    End Sub
    Private Sub picResetUsage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picResetUsage.MouseUp
        Dim ret As Integer
        ' The dialog offers OK and No; a return of 1 is taken as OK.
        ret = msgpopup.showdialog("Instrument Usage", "Are you sure you want to reset the reading usage data?", "OK,No", 8, False, False, False, False, False, True, False, False)
        If ret = 1 Then
            ' The array is cleared only when the stored bins were reset, so the histogram stays in
            ' step with the stored data; Refresh then repaints with all zeros.
            If statsreadings.resetbins Then
                Array.Clear(readingusagebins, 0, readingusagebins.Length)
                Me.Refresh()
            End If
        End If
        ' The button is redrawn released whatever the outcome of the dialog.
        updateResetUsage(1)
    End Sub

    Private Sub ppicExportToUSB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picExportToUSB.MouseDown
        updateExportToUSB(2)
    End Sub
    Private Sub picExportToUSB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picExportToUSB.MouseUp

        Dim gotvalidusbdisk As Boolean = True
        Dim usbdiskname As String = ""
        Dim filename As String = ""
        Dim sw As StreamWriter = Nothing
        Dim ts As String = ""
        ' With zero or several disks the user is prompted; pressing OK still lets
        ' singleusbdiskname decide whether exactly one usable disk now exists.
        If usbdisk.noofusbdisks(True) <> 1 Then
            If (msgpopup.showdialog("Instrument Usage", "Connect a USB memory stick to the instrument.", "OK", 8, False, False, False, False, False, True, False, False)) <> 1 Then
                gotvalidusbdisk = False
            End If
        End If

        If gotvalidusbdisk Then
            gotvalidusbdisk = usbdisk.singleusbdiskname(usbdiskname)
        End If

        If gotvalidusbdisk Then
            ' The name is a timestamp to the second (yyMMddHHmmss), then the instrument serial
            ' number, then "_usage.csv".
            filename = Now.ToString("yyMMddHHmmss") & "_" & instrument.serialno & "_usage.csv"
            Try
                ' The True argument opens in append mode, so an existing file of the same name is
                ' extended.
                sw = New StreamWriter(usbdiskname & "\" & filename, True)
                Try
                    ' A parseable last-reset value is written as dd/MM/yy HH:mm:ss; otherwise the
                    ' stored text is written as it is.
                    ts = Date.Parse(usagetimers.wearlastreset).ToString("dd/MM/yy HH:mm:ss")
                Catch ex As Exception
                    ts = usagetimers.wearlastreset
                End Try
                sw.WriteLine("Last reset:" & ts)
                sw.WriteLine("bin,quantity")
                For ix As Integer = 0 To 180
                    ' One row per bin, angle first: ix 0 writes "-90,count", ix 90 writes
                    ' "0,count", ix 180 writes "90,count".
                    sw.WriteLine((ix - 90).ToString & "," & readingusagebins(ix).ToString)

                Next
            Catch ex As Exception
                ' A file that could not be opened or written is still closed and reported below.
                gotvalidusbdisk = False
            End Try
        End If

        ' When no disk was chosen filename is empty (and sw Nothing), so the Catch shows no
        ' message; a file that failed to open, write or close is reported as failed.
        Try
            sw.Close()
            ' Throwing here sends every failed export to the same error dialog as a failing Close.
            If Not gotvalidusbdisk Then Throw New IOException()
            msgpopup.showdialog("Instrument Usage", "File " & filename & " written to memory stick.", "OK", 2, False, False, False, False, False, True, False, False)

        Catch ex As Exception
            ' lang.dialogs(282) is the export failure message, shown only when a file name was
            ' built.
            If filename <> "" Then msgpopup.showdialog("Instrument Usage", lang.dialogs(282), "OK", 9, False, False, False, False, False, True, False, False)
        End Try

        updateExportToUSB(1)

    End Sub

    Private Sub frmMenuServiceToolsWear_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim graph As Graphics
        Dim bp As Pen
        Dim gp As Pen
        Dim rp As Pen
        Dim wp As Pen
        Dim pt As Point
        Dim siz As Size
        Dim ix As Integer
        Dim bh As Integer
        Dim barpoints(3) As Point
        Dim startpoint As Point
        Dim endpoint As Point
        Dim barpoly() As Point
        Dim sszf As SizeF
        Dim topos As Integer
        Dim deltay As Integer
        Dim s As String
        Dim maxpos As Integer
        Dim d As Date
        Dim duedate As Date

        graph = e.Graphics
        bp = New Pen(Color.Black)
        gp = New Pen(Color.LightGray)
        rp = New Pen(Color.Red)
        wp = New Pen(Color.White)

        ' The plot area starts at (59,155) and is 362 by 224 pixels; 181 bars 2 pixels wide span
        ' exactly the 362-pixel width.
        pt = New Point(59, 155)
        siz = New Size(362, 224)

        topos = 100
        deltay = 30
        s = "Instrument Usage Histogram"
        graph.DrawString(s, ftmenubutton, sbtextonform, 24, topos)
        sszf = graph.MeasureString(s, ftmenubutton)
        ' The rule runs from 8 pixels past the title to x = 448, at the title's vertical middle.
        graph.DrawLine(bp, CInt(24 + sszf.Width + 8), CInt(topos + sszf.Height / 2), 448, CInt(topos + sszf.Height / 2))

        ' The white panel overhangs the plot by 24 pixels left and right, 16 above and 29 below,
        ' which leaves room for the axis labels.
        graph.FillRectangle(brushwhite, pt.X - 24, pt.Y - 16, siz.Width + 48, siz.Height + 45)
        graph.DrawLine(bp, pt.X, pt.Y + siz.Height - 1, pt.X + siz.Width, pt.Y + siz.Height - 1)

        rp.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
        ' The dashed red top line marks usagemaxqty, the count that scales to full plot height.
        graph.DrawLine(rp, pt.X, pt.Y, pt.X + siz.Width, pt.Y)
        rp.DashStyle = Drawing2D.DashStyle.Solid

        graph.DrawString(config.service.usagemaxqty.ToString, ftsmallfontnotbold, Brushes.Red, pt.X, pt.Y)
        For ix = 0 To 180
            ' Height is count / usagemaxqty * 224, rounded into an Integer; with usagemaxqty 1000
            ' a count of 500 gives 112 pixels, and any count above the limit gives more than 224.
            bh = readingusagebins(ix) / config.service.usagemaxqty * siz.Height
            Dim bp2 As Pen
            bp2 = gp
            ' Bins over the limit get a red fill line instead of light grey.
            If readingusagebins(ix) > config.service.usagemaxqty Then
                bp2 = rp
            End If
            ' Over-limit bars are clamped to the plot height and their fill line runs the full
            ' height.
            If bh > siz.Height Then
                bh = siz.Height
                graph.DrawLine(bp2, pt.X + ix * 2 + 1, pt.Y + siz.Height - 2, pt.X + ix * 2 + 1, pt.Y + 1)
            ElseIf bh > 1 Then
                ' Bars of height 0 or 1 get no fill line, only the outline below when the height
                ' is 1.
                graph.DrawLine(bp2, pt.X + ix * 2 + 1, pt.Y + siz.Height - 2, pt.X + ix * 2 + 1, pt.Y + siz.Height - bh + 1)
            End If

            If bh > 0 Then
                ' The outline goes up the left side, across the top and down the right side,
                ' leaving the bottom open on the baseline.
                startpoint = New Point(pt.X + ix * 2, pt.Y + siz.Height - 1)
                barpoints(0) = New Point(pt.X + ix * 2, pt.Y + siz.Height - bh)
                barpoints(1) = New Point(pt.X + ix * 2 + 2, pt.Y + siz.Height - bh)
                endpoint = New Point(pt.X + ix * 2 + 2, pt.Y + siz.Height)
                barpoly = New Point() {startpoint, barpoints(0), barpoints(1), endpoint}
                graph.DrawLines(bp, barpoly)
            End If

        Next

        ' Labels are centred under 0, 1/4, 1/2, 3/4 and the full width, which at 2 pixels per
        ' degree fall close to bins -90, -45, 0, +45 and +90.
        graph.DrawString("-90", ftsmallfontnotbold, stdbrushblack, pt.X - graph.MeasureString("-90", ftsmallfontnotbold).Width / 2, pt.Y + siz.Height + 3)
        graph.DrawString("-45", ftsmallfontnotbold, stdbrushblack, pt.X + siz.Width / 4 - graph.MeasureString("-90", ftsmallfontnotbold).Width / 2, pt.Y + siz.Height + 3)
        graph.DrawString("0", ftsmallfontnotbold, stdbrushblack, pt.X + siz.Width / 2 - graph.MeasureString("0", ftsmallfontnotbold).Width / 2, pt.Y + siz.Height + 3)
        graph.DrawString("+45", ftsmallfontnotbold, stdbrushblack, pt.X + siz.Width / 4 * 3 - graph.MeasureString("-90", ftsmallfontnotbold).Width / 2, pt.Y + siz.Height + 3)
        graph.DrawString("+90", ftsmallfontnotbold, stdbrushblack, pt.X + siz.Width - graph.MeasureString("-90", ftsmallfontnotbold).Width / 2, pt.Y + siz.Height + 3)

        topos = 430
        graph.DrawString("Max. Quantity:", ftmenuvalue, sbtextonform, pt.X, topos)
        ' A maximum of 0, as after a reset, shows a dash instead of a number.
        If readingusagebins.Max = 0 Then
            graph.DrawString("-", ftmenuvalue, sbtextonform, 248, topos)
        Else
            graph.DrawString(readingusagebins.Max.ToString, ftmenuvalue, sbtextonform, 248, topos)
        End If

        topos = topos + deltay
        ' The loop stops at the first bin equal to the maximum; if bins 100 and 120 tie, index 100
        ' is kept and 100 - 90 shows +10°.
        For maxpos = 0 To readingusagebins.Length - 1
            If readingusagebins(maxpos) = readingusagebins.Max Then
                Exit For
            End If
        Next
        maxpos = maxpos - 90

        graph.DrawString("First Max. Position:", ftmenuvalue, sbtextonform, pt.X, topos)
        If readingusagebins.Max = 0 Then
            graph.DrawString("-", ftmenuvalue, sbtextonform, 248, topos)
        Else
            graph.DrawString(maxpos.ToString & "°", ftmenuvalue, sbtextonform, 248, topos)
        End If

        topos = topos + deltay
        graph.DrawString("Date last reset:", ftmenuvalue, sbtextonform, pt.X, topos)
        Try
            s = Date.Parse(usagetimers.wearlastreset).ToString("dd/MM/yy HH:mm:ss")
        Catch ex As Exception
            s = usagetimers.wearlastreset
        End Try
        graph.DrawString(s, ftmenuvalue, sbtextonform, 248, topos)

        topos = topos + deltay
        graph.DrawString("Estimated due date:", ftmenuvalue, sbtextonform, pt.X, topos)
        ' The placeholder text remains when the last-reset value does not parse or the estimate
        ' returns False.
        duedate = Nothing
        s = "--/--/-- --:--:--"
        Try
            d = Date.Parse(usagetimers.wearlastreset)
            ' When estimatewhenexcesswear returns True, duedate is formatted as the estimated due
            ' date.
            If statsreadings.estimatewhenexcesswear(d, duedate) Then
                s = duedate.ToString("dd/MM/yy HH:mm:ss")
            End If
        Catch ex As Exception

        End Try
        graph.DrawString(s, ftmenuvalue, sbtextonform, 248, topos)
        ' The pens created for this paint are disposed at its end, since one set is made on every
        ' repaint.
        bp.Dispose()
        gp.Dispose()
        rp.Dispose()
        wp.Dispose()

    End Sub
End Class
