Imports Microsoft.WindowsCE.Forms

''' <summary>
''' One saved result, frmMenuDataSaved.loadeditem: what its printout holds (the instrument block,
''' then the reading, method, limits and signatures), with buttons to open its signatures
''' (frmMenuDataSavedResultSignatures), print it on the log printer and delete it.
''' </summary>
Public Class frmMenuDataSavedResult

    ''' <summary>
    ''' Redraws the header once a second while the form is open; it is started at the end of Load
    ''' and stopped in Closing.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Idle timeout handed to menus in Load; key presses restart it, and each button action
    ''' disables it until afterdialog restarts it or the form closes.
    ''' </summary>
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Both timers are stopped here so that no tick runs after the form has gone; an idle tick
    ''' would otherwise set the home flag and a DialogResult on a closed form.
    ''' </summary>
    Private Sub frmMenuDataSavedResult_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frmMenuDataSavedResult_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        ' State 1 draws a button released and state 2 pressed, as the MouseDown and MouseUp
        ' handlers below use them.
        updateQuit(1)
        updateHome(1)
        updateSignatures(1)
        updatePrint(1)
        updateDelete(1)
        drawdetails()
        ' Calling the tick handler directly draws the header straight away instead of one interval
        ' later.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub frmMenuDataSavedResult_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A key only draws the pressed look; the action itself runs on KeyUp, in the same order as
        ' a touch of the button. Delete has no key.
        showcursor = True
        menus.kickIdleExit(timerIdleExit)
        ' As the touch buttons: Shift+Escape is Home, Escape Quit, Space Signatures, P Print.
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Space
                picSignatures_MouseDown(Nothing, Nothing)
            Case Keys.P
                picPrint_MouseDown(Nothing, Nothing)
        End Select
    End Sub

    Private Sub frmMenuDataSavedResult_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' The MouseUp handlers are called with Nothing for sender and event arguments, which is
        ' allowed because none of them reads those arguments.
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Space
                picSignatures_MouseUp(Nothing, Nothing)
            Case Keys.P
                picPrint_MouseUp(Nothing, Nothing)
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Line two carries the result's number from loadeditem.i, so loadeditem must be set before
        ' this form is shown.
        drawHeader(headerbitmap, lang.names(13) & vbCrLf & "No. " & frmMenuDataSaved.loadeditem.i.ToString, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' An idle timeout acts like a Home press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' menus is given the idle timer first, then the Home path sets the home flag and closes
        ' the form with OK.
        menus.actionIdleExit(timerIdleExit)
        picHome_MouseUp(picHome, Nothing)
    End Sub

    ''' <summary>
    ''' The fields of the printout, caption left and value right of it; rules as lines.
    ''' </summary>
    Private Sub drawdetails()
        ' Each entry is a caption and value pair; an entry with an empty caption and the value "-"
        ' is drawn as a rule across the box.
        Dim fields As List(Of String()) = resultfields(frmMenuDataSaved.loadeditem, True)
        Dim bm As New Bitmap(picDetails.Width, picDetails.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim ftcaption As Font = CreateFont(ftmenuvalue.Name, 11, LogFontWeight.Normal, LogFontQuality.ClearType)
        Dim ftvalue As Font = CreateFont(ftmenuvalue.Name, 11, LogFontWeight.Bold, LogFontQuality.ClearType)
        Dim linepen As New Pen(separatorcolor)
        ' Rows are at most 22 px and get smaller so that every row fits in the box. For a box 300
        ' px high with 20 entries, 300 \ 20 = 15 px; with 10 entries, 30 is capped to 22. Max(1,
        ' …) stops a division by zero when there are no entries.
        Dim lineheight As Integer = Math.Min(22, bm.Height \ Math.Max(1, fields.Count))
        Dim y As Integer = 0
        g.Clear(mainbackcolour)
        For Each field As String() In fields
            If field(0) = "" And field(1) = "-" Then
                ' The rule sits at the middle of its row and is inset by 16 px on each side.
                g.DrawLine(linepen, 16, y + lineheight \ 2, bm.Width - 16, y + lineheight \ 2)
            Else
                g.DrawString(field(0), ftcaption, stdbrushblack, 16, y)
                ' A value of Nothing is drawn as empty text. Values are clipped to a rectangle
                ' from x = 170 to 16 px short of the right edge, and captions start at x = 16.
                g.DrawString(If(field(1), ""), ftvalue, stdbrushblack, New RectangleF(170, y, bm.Width - 186, lineheight))
            End If
            y += lineheight
        Next
        g.Dispose()
        ' The new bitmap is assigned before the old one is disposed, so the box never shows a
        ' disposed image; drawdetails runs again after every signing.
        Dim old As Image = picDetails.Image
        picDetails.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' Prints the result on the log printer (config.record.logprinter), a network one at the
    ''' address of its setting. frmMenuDataSavedResultSignatures calls it after an approver signed.
    ''' </summary>
    Public Sub printsavedresult()
        Dim item As modpolarimeter.classresult = frmMenuDataSaved.loadeditem
        ' With no loaded result nothing is printed and no message is shown.
        If item Is Nothing Then Return
        Dim printer As Byte = CByte(config.record.logprinter)
        ' Print is drawn enabled only when logprinter is not 0, and the Print handlers make the
        ' same check before they call this method.
        If printer = printertypes.none Then
            msgpopup.showdialog(lang.names(13), "No printer is set up.", lang.keyrefs(16), 2, False, False, False, False, False, True, False, False)
            Return
        End If
        Dim address As Net.IPAddress = Nothing
        ' Only a network printer needs an address; for any other type, printresult gets Nothing.
        If printer = printertypes.network Then address = networkprinteraddress()
        ' printresult returns False when the printout failed, and the user is then told the
        ' printer did not answer.
        If Not item.printresult(printer, address) Then
            msgpopup.showdialog(lang.names(13), "The printer does not answer.", lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
        End If
    End Sub

    ''' <summary>
    ''' After a dialog: leave when home (or an idle exit) was pressed in it, else go on.
    ''' </summary>
    Private Sub afterdialog()
        ' When no home or idle exit was flagged in the dialog, the idle timer is restarted because
        ' it was disabled before the action. Otherwise OK closes this form so that its caller sees
        ' the flag and leaves too.
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            menus.kickIdleExit(timerIdleExit)
        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        picQuit.Image = tempbitmap
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        picHome.Image = tempbitmap
    End Sub

    Private Sub updateSignatures(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picSignatures.Width, picSignatures.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.names(380), 0, True, buttoncolouropt)
        picSignatures.Image = tempbitmap
    End Sub

    Private Sub updatePrint(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picPrint.Width, picPrint.Height)
        drawiconbutton(tempbitmap, buttonstate, "Print", 0, config.record.logprinter <> 0, buttoncolouropt)
        picPrint.Image = tempbitmap
    End Sub

    Private Sub updateDelete(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picDelete.Width, picDelete.Height)
        ' Delete is drawn with its own colour option, 3, and not with buttoncolouropt.
        drawiconbutton(tempbitmap, buttonstate, "Delete", 0, True, 3)
        picDelete.Image = tempbitmap
    End Sub

    Private Sub picSignatures_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSignatures.MouseDown
        updateSignatures(2)
    End Sub

    Private Sub picSignatures_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSignatures.MouseUp
        ' The idle timer is stopped while the signatures dialog is open, so a timeout cannot close
        ' this form behind that dialog.
        timerIdleExit.Enabled = False
        updateSignatures(1)
        frmMenuDataSavedResultSignatures.ShowDialog()
        ' Signing changes loadeditem's signatures.
        drawdetails()
        afterdialog()
    End Sub

    Private Sub picPrint_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseDown
        If config.record.logprinter <> 0 Then updatePrint(2)
    End Sub

    Private Sub picPrint_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseUp
        timerIdleExit.Enabled = False
        If config.record.logprinter <> 0 Then printsavedresult()
        updatePrint(1)
        afterdialog()
    End Sub

    Private Sub picDelete_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDelete.MouseDown
        updateDelete(2)
    End Sub

    Private Sub picDelete_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDelete.MouseUp
        timerIdleExit.Enabled = False
        updateDelete(1)
        ' deleteloadeditem returns True when the result was deleted; when it returns False this
        ' form stays open on the same result.
        If frmMenuDataSaved.deleteloadeditem() Then
            ' Back to the list, which is read again without this result.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            afterdialog()
        End If
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Quit leaves the home flag unchanged, so the caller stays in its own menu.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' The flag is ORed in so that flags already set stay set.
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
