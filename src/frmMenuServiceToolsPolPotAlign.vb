''' <summary>
''' Runs the pot and polariser alignment screen by starting the trdDigiPolPotAlign worker when the
''' form loads and then polling it once a second. Each data tick renders a status bitmap with
''' updatevalues and draws it below the header. The same bitmap is drawn on Paint. At the three
''' waiting states the bitmap shows an instruction and the Next button appears, and clicking Next
''' sets actiondone so the worker can continue. Quit, Home and Escape set the worker's finish flag
''' instead. Once the status is finished or err, the form shows a popup where one applies and closes
''' through DialogResult.
''' </summary>
Public Class frmMenuServiceToolsPolPotalign
    Dim WithEvents timerUpdateHeader As New Timer
    Dim WithEvents timerUpdateData As New Timer

    Private Sub frmMenuServiceToolsPolPotalign_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Both timers are stopped here so that no tick draws on the form or opens a popup while it
        ' is closing.
        timerUpdateHeader.Enabled = False
        timerUpdateData.Enabled = False
    End Sub

    Private Sub frmMenuServiceToolsPolPotalign_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Escape imitates a left click on Quit. The synthetic mouse arguments exist only to
        ' satisfy the handler signature, because the Quit handlers ignore them.
        Dim theMouseEventArgs As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                ' KeyDown only shows the pressed icon. The finish request is sent on KeyUp, which
                ' mirrors the mouse down and up pair.
                picQuit_MouseDown(sender, theMouseEventArgs)
        End Select
    End Sub

    Private Sub frmMenuServiceToolsPolPotalign_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim theMouseEventArgs As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape
                picQuit_MouseUp(sender, theMouseEventArgs)
        End Select
    End Sub

    Private Sub frmMenuServiceToolsPolPotalign_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim gx As Graphics = Me.CreateGraphics
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        ' Value 1 draws the normal button face. The MouseDown handlers pass 2 for the pressed
        ' face.
        updateQuit(1, picQuit)
        updateHome(1, picHome)
        updateNext(1, picNext)

        ' The first header tick is called directly so the header appears at once instead of after
        ' the first one-second interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        timerUpdateData.Interval = 1000
        timerUpdateData.Enabled = True

        ' Next stays hidden until updatevalues sees a waiting status.
        picNext.Visible = False

        ' The worker starts only after the timers are running, so the first data tick after one
        ' second already reflects its status.
        trdDigiPolPotAlign.start()
        gx.Dispose()

    End Sub

    Private Sub frmMenuServiceToolsPolPotalign_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The status area is rebuilt on every Paint so that it survives invalidation between
        ' ticks. Using disposes the bitmap that updatevalues returns.
        Using statebmp As Bitmap = updatevalues()
            e.Graphics.DrawImage(statebmp, 0, 94)
        End Using
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Pol + Pot Alignment", False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub timerUpdateData_Tick() Handles timerUpdateData.Tick
        Dim gx As Graphics = Me.CreateGraphics
        Using statebmp As Bitmap = updatevalues()
            gx.DrawImage(statebmp, 0, 94)
        End Using
        gx.Dispose()

        ' Any status at or beyond finished stops both timers, which keeps later ticks from
        ' repeating the popup and the DialogResult assignment.
        If trdDigiPolPotAlign.status >= classThreadPolPotAlign.statuses.finished Then
            timerUpdateData.Enabled = False
            timerUpdateHeader.Enabled = False
        End If
        If trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.finished Then
            ' If the run ended because finish was set by Quit, Home or Escape, the completion
            ' popup is skipped and the form still closes.
            If Not trdDigiPolPotAlign.finish Then
                msgpopup.showdialog(lang.dialogs(9), "Pot and polariser alignment complete.", "", 2, False, False, False, False, False, True, False, False)
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
        ElseIf trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.err Then
            msgpopup.showdialog(lang.dialogs(9), "An error occured, please try again.", "", 9, False, False, False, False, False, True, False, False)
            ' Setting DialogResult on a form shown modally closes it. That also fires Closing,
            ' which disables the timers for the err case.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        ' Each call builds a new bitmap sized to the picture box. The old image is disposed before
        ' it is replaced, so repeated presses do not pile up GDI bitmaps.
        Dim iconbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim icongraphics As Graphics = Graphics.FromImage(iconbitmap)

        drawiconbutton(iconbitmap, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        icongraphics.Dispose()
        If picQuit.Image IsNot Nothing Then picQuit.Image.Dispose()
        picQuit.Image = iconbitmap
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim iconbitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim icongraphics As Graphics = Graphics.FromImage(iconbitmap)

        drawiconbutton(iconbitmap, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        icongraphics.Dispose()
        If picHome.Image IsNot Nothing Then picHome.Image.Dispose()
        picHome.Image = iconbitmap
    End Sub

    Private Sub updateNext(ByVal buttonstate As Integer, ByVal pic As PictureBox)
        Dim iconbitmap As New Bitmap(pic.Width, pic.Height)
        Dim icongraphics As Graphics = Graphics.FromImage(iconbitmap)

        drawiconbutton(iconbitmap, buttonstate, "Next", 25, True, buttoncolouropt)
        icongraphics.Dispose()
        If picNext.Image IsNot Nothing Then picNext.Image.Dispose()
        picNext.Image = iconbitmap
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Quit does not close the form directly. It sets finish, and the form closes when a later
        ' data tick sees the finished status.
        trdDigiPolPotAlign.finish = True
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        trdDigiPolPotAlign.finish = True
        ' Unlike Quit, Home also resets menus.quittomeasurementdisplay to noquit.
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.noquit
    End Sub

    Private Sub picNext_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNext.MouseDown
        updateNext(2, picHome)
    End Sub

    Private Sub picNext_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNext.MouseUp
        ' actiondone is set on the worker, and Next is hidden again. Next becomes visible only
        ' when updatevalues next sees one of the three waiting statuses.
        trdDigiPolPotAlign.actiondone = True
        picNext.Visible = False
    End Sub

    Private Function updatevalues() As Bitmap
        Dim ycordbutton As Integer = 0
        Dim ycordstatus As Integer = 38
        Dim xcordtitle As Integer = 16
        Dim xcordstatus As Integer = 200

        ' The caller owns the returned 480 by 400 bitmap and must dispose it, as both callers do
        ' with Using.
        Dim statebmp As New Bitmap(480, 400)
        Dim stategx As Graphics = Graphics.FromImage(statebmp)

        ' In the else branch the numeric status value indexes this nine-entry list. Every status
        ' that reaches that branch must therefore map to a position here.
        Dim statusrefs() As String = {"Idle", "Confirm Ready", "Pot Aligning", "Disconnect the pot.", "Aligning Polariser", "Waiting reconnect", "Final Pot Alignment", "Finished", "Error"}

        stategx.Clear(mainbackcolour)


        If trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.confirmready Then
            stategx.DrawString("Ensure the pot is connected to the polariser gear and click 'Next'.", ftmenuvalue, stdbrushblack, New RectangleF(xcordtitle, ycordbutton, screenwidth - (xcordtitle * 2), 200), New StringFormat(StringFormatFlags.DirectionVertical))
            ' The visibility check makes the Next icon rebuild only on the tick where the button
            ' first appears, not on every one-second redraw.
            If Not picNext.Visible Then
                picNext.Visible = True
                updateNext(1, picNext)
            End If
        ElseIf trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.waitingpotdiscon Then
            stategx.DrawString("Disconnect the pot from the polariser gear and click 'Next'.", ftmenuvalue, stdbrushblack, New RectangleF(xcordtitle, ycordbutton, screenwidth - (xcordtitle * 2), 200), New StringFormat(StringFormatFlags.DirectionVertical))
            If Not picNext.Visible Then
                picNext.Visible = True
                updateNext(1, picNext)
            End If
        ElseIf trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.waitingpotcon Then
            stategx.DrawString("Reconnect the pot to the polariser gear and click 'Next'.", ftmenuvalue, stdbrushblack, New RectangleF(xcordtitle, ycordbutton, screenwidth - (xcordtitle * 2), 200), New StringFormat(StringFormatFlags.DirectionVertical))
            If Not picNext.Visible Then
                picNext.Visible = True
                updateNext(1, picNext)
            End If
        Else
            stategx.DrawString("Status:", ftmenuvalue, stdbrushblack, xcordtitle, ycordbutton)
            stategx.DrawString(statusrefs(trdDigiPolPotAlign.status), ftmenuvalue, stdbrushblack, xcordstatus, ycordbutton)
            ' Moving down by one 38-pixel row places the progress text below the status line. For
            ' example, y goes from 0 to 38, the progress box starts at 38 + 32 = 70, and its
            ' height is screenheight minus 102.
            ycordbutton += ycordstatus

            If trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.potaligning Or _
            trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.polaligning Or _
            trdDigiPolPotAlign.status = classThreadPolPotAlign.statuses.potaligningcheck Then
                stategx.DrawString(trdDigiPolPotAlign.progress, ftsmallfontnotbold, stdbrushblack, New RectangleF(xcordtitle, ycordbutton + 32, screenwidth - (xcordtitle * 2), screenheight - (ycordbutton + 64)), New StringFormat(StringFormatFlags.DirectionVertical))
            End If
            ' Any state that is not a waiting state hides Next, so it cannot set actiondone during
            ' active alignment.
            picNext.Visible = False
        End If

        stategx.Dispose()
        Return statebmp

    End Function

End Class
