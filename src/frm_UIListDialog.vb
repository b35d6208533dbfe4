''' <summary>
''' The list dialog behind globals.alist: the items as touch rows under the header, seven at a time
''' (six when the option buttons are shown), with up/down arrows when there are more. Touching a
''' row chooses it (alist.curpos, action selected, DialogResult OK); the option buttons give optA /
''' optB (OK); quit, home and the idle exit give quit (Cancel). Keys: Up/Down move the cursor,
''' Enter chooses it, 1-9 choose a shown row, Escape quits (with Shift, home), and the option keys
''' press the option buttons.
''' </summary>
Public Class frm_UIListDialog
    ''' <summary>
    ''' The seven row controls in screen order, so a row number from 0 to 6 picks its control here;
    ''' that row number plus toppos gives the item shown in it.
    ''' </summary>
    Private picItems As New List(Of PictureBox)
    ''' <summary>
    ''' Redrawn in place by each header tick and then handed to picHeader.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    ''' <summary>
    ''' Index of the item in the first row. Load, the arrow keys and scrollrows keep it between 0
    ''' and items.Count - rows when there are more items than rows, and at 0 otherwise.
    ''' </summary>
    Private toppos As Integer
    ''' <summary>
    ''' Rows in use: 7, or 6 when the option buttons take the last one.
    ''' </summary>
    Private rows As Integer = 7
    ''' <summary>
    ''' The marked row: the current choice when showprevcurpos, then the key cursor; -1 none.
    ''' </summary>
    Private markedrow As Integer = -1
    ''' <summary>
    ''' The control a press began on; a release counts only on that same control.
    ''' </summary>
    Private presseddown As Object

    ''' <summary>
    ''' Stopping both timers here keeps a header redraw or an idle exit from firing after the dialog
    ''' has closed.
    ''' </summary>
    Private Sub frm_UIListDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frm_UIListDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        picItems.Clear()
        ' A control's place in this list must equal its Tag, because the mouse handlers read the
        ' row from Tag while drawitem looks the control up by position.
        picItems.AddRange(New PictureBox() {picItem0, picItem1, picItem2, picItem3, picItem4, picItem5, picItem6})
        ' Cleared so that a press left over from an earlier showing cannot make a release here
        ' count.
        presseddown = Nothing

        If alist.showoptions Then rows = 6 Else rows = 7
        Dim scrolling As Boolean = alist.items.Count > rows
        picUp.Visible = scrolling
        picDown.Visible = scrolling
        ' The down arrow sits on the last row in use: 94 + 84 * 6 = 598 for seven rows, or 94 + 84
        ' * 5 = 514 for six.
        picDown.Top = 94 + 84 * (rows - 1)
        For r As Integer = 0 To picItems.Count - 1
            ' With the arrows shown, each row gives up 82 pixels (448 to 366) to make room for
            ' them beside the list.
            picItems(r).Width = If(scrolling, 448 - 82, 448)
            ' Rows past the last item or past rows stay hidden, so a list of three items shows
            ' only picItem0 to picItem2.
            picItems(r).Visible = r < rows And r < alist.items.Count
        Next
        ' An option button needs both showoptions and a caption, so an empty caption hides it even
        ' when options are on.
        picOptA.Visible = alist.showoptions And alist.optAcaption <> ""
        picOptB.Visible = alist.showoptions And alist.optBcaption <> ""

        ' The current choice is marked and scrolled into view only when asked for.
        markedrow = -1
        toppos = 0
        If alist.showprevcurpos AndAlso alist.curpos >= 0 AndAlso alist.curpos < alist.items.Count Then
            markedrow = alist.curpos
            ' Worked: 10 items, 7 rows and curpos 8 give toppos = Min(8, 10 - 7) = 3, so items 3
            ' to 9 show and the choice sits in row 5. A choice already on the first page leaves
            ' toppos at 0.
            If markedrow >= rows Then toppos = Math.Min(markedrow, alist.items.Count - rows)
        End If

        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home, True)
        drawbutton(picUp, 1, "▲", 0, True)
        drawbutton(picDown, 1, "▼", 0, True)
        ' State 1 draws both options unpressed, and drawoptions skips any that are hidden.
        drawoptions(1, 1)
        drawitems()

        ' Called directly so the header is drawn at once instead of on the first tick a second
        ' later.
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal buttonstate As Integer, ByVal caption As String, ByVal icon As Integer, ByVal enabled As Boolean)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        ' A disabled button is drawn in state 0, whatever state the caller asked for.
        If Not enabled Then buttonstate = 0
        drawiconbutton(bm, buttonstate, caption, icon, enabled, buttoncolouropt)
        pic.Image = bm
    End Sub

    Private Sub drawoptions(ByVal stateA As Integer, ByVal stateB As Integer)
        If picOptA.Visible Then drawbutton(picOptA, stateA, alist.optAcaption, alist.optAicon, alist.optAenabled)
        If picOptB.Visible Then drawbutton(picOptB, stateB, alist.optBcaption, alist.optBicon, alist.optBenabled)
    End Sub

    Private Sub drawitems()
        For r As Integer = 0 To rows - 1
            ' State 2 marks the row holding markedrow, and every other row is drawn in state 1.
            drawitem(r, If(toppos + r = markedrow, 2, 1))
        Next
    End Sub

    Private Sub drawitem(ByVal row As Integer, ByVal buttonstate As Integer)
        Dim index As Integer = toppos + row
        ' A row with no item behind it gets no image rather than keeping a stale one.
        If index >= alist.items.Count Then
            picItems(row).Image = Nothing
            Exit Sub
        End If
        Dim it As classalist.classitem = alist.items(index)
        Dim bm As New Bitmap(picItems(row).Width, picItems(row).Height)
        drawiconbutton(bm, buttonstate, it.caption, it.icon, True, it.colouropt)
        picItems(row).Image = bm
    End Sub

    ''' <summary>
    ''' Moves the shown rows by steps, keeping a full page in view.
    ''' </summary>
    Private Sub scrollrows(ByVal steps As Integer)
        Dim newtop As Integer = toppos + steps
        ' The value is clamped to the last full page first and then to 0, so a list shorter than
        ' rows (Count - rows negative) ends at toppos 0. Worked: 10 items, 7 rows, toppos 3 and
        ' steps 1 give 4, which is clamped back to 3, so nothing is redrawn.
        If newtop > alist.items.Count - rows Then newtop = alist.items.Count - rows
        If newtop < 0 Then newtop = 0
        ' Only a real move redraws, so an arrow pressed at either end of the list draws nothing.
        If newtop <> toppos Then
            toppos = newtop
            drawitems()
        End If
    End Sub

    ''' <summary>
    ''' Shared by touch, Enter and the digit keys. It stores the item index, not the row, and
    ''' setting DialogResult closes the modal dialog.
    ''' </summary>
    Private Sub choose(ByVal index As Integer)
        alist.curpos = index
        alist.action = classalist.actionresult.selected
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub quit()
        alist.action = classalist.actionresult.quit
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub gohome()
        ' The Or keeps any flags already set in quittomeasurementdisplay and adds homepress. The
        ' dialog then closes exactly as quit does.
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        quit()
    End Sub

    Private Sub pressoption(ByVal opt As classalist.actionresult)
        ' A hidden or disabled option is ignored, so an option key does nothing while its button
        ' is off screen or disabled.
        If opt = classalist.actionresult.optA And Not (picOptA.Visible And alist.optAenabled) Then Exit Sub
        If opt = classalist.actionresult.optB And Not (picOptB.Visible And alist.optBenabled) Then Exit Sub
        alist.action = opt
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picItem_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picItem0.MouseDown, picItem1.MouseDown, picItem2.MouseDown, picItem3.MouseDown, picItem4.MouseDown, picItem5.MouseDown, picItem6.MouseDown
        menus.kickIdleExit(timerIdleExit)
        presseddown = sender
        ' The row comes from the control's Tag, and state 2 draws it pressed until the release.
        Dim row As Integer = CInt(CType(sender, PictureBox).Tag)
        drawitem(row, 2)
    End Sub

    ''' <summary>
    ''' A release on the row the press began on chooses it; one dragged off it only undoes the
    ''' pressed look.
    ''' </summary>
    Private Sub picItem_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picItem0.MouseUp, picItem1.MouseUp, picItem2.MouseUp, picItem3.MouseUp, picItem4.MouseUp, picItem5.MouseUp, picItem6.MouseUp
        Dim pic As PictureBox = CType(sender, PictureBox)
        Dim row As Integer = CInt(pic.Tag)
        Dim index As Integer = toppos + row
        ' All three must hold: the press began on this control, the release lies inside it, and
        ' the row has an item behind it.
        If presseddown Is sender AndAlso pic.ClientRectangle.Contains(e.X, e.Y) AndAlso index < alist.items.Count Then
            choose(index)
        Else
            ' Restores the marked look if this row holds markedrow, and the plain look otherwise.
            drawitem(row, If(index = markedrow, 2, 1))
        End If
        presseddown = Nothing
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        presseddown = sender
        drawbutton(picQuit, 2, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Redrawn first so that the button shows unpressed whether or not the release counts.
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
        If presseddown Is sender Then quit()
        presseddown = Nothing
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        presseddown = sender
        drawbutton(picHome, 2, lang.keyrefs(35), classkeyrefs.enumicons.home, True)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home, True)
        If presseddown Is sender Then gohome()
        presseddown = Nothing
    End Sub

    Private Sub picOpt_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOptA.MouseDown, picOptB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        presseddown = sender
        ' Only the pressed option is drawn in state 2.
        If sender Is picOptA Then drawoptions(2, 1) Else drawoptions(1, 2)
    End Sub

    Private Sub picOpt_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOptA.MouseUp, picOptB.MouseUp
        drawoptions(1, 1)
        If presseddown Is sender Then
            If sender Is picOptA Then
                pressoption(classalist.actionresult.optA)
            Else
                pressoption(classalist.actionresult.optB)
            End If
        End If
        presseddown = Nothing
    End Sub

    ''' <summary>
    ''' An arrow scrolls one row. (alist.allowhold would keep a held arrow scrolling; every caller
    ''' asks for none.)
    ''' </summary>
    Private Sub picUpDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseDown, picDown.MouseDown
        menus.kickIdleExit(timerIdleExit)
        If sender Is picUp Then
            drawbutton(picUp, 2, "▲", 0, True)
            ' Scrolling happens on the press, not on the release, and moves the rows without
            ' changing markedrow.
            scrollrows(-1)
        Else
            drawbutton(picDown, 2, "▼", 0, True)
            scrollrows(1)
        End If
    End Sub

    Private Sub picUpDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseUp, picDown.MouseUp
        ' Both arrows are reset, so the release does not need to know which one was pressed.
        drawbutton(picUp, 1, "▲", 0, True)
        drawbutton(picDown, 1, "▼", 0, True)
    End Sub

    Private Sub frm_UIListDialog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then gohome() Else quit()
            Case Keys.Enter
                ' With markedrow at -1 (nothing marked), Enter does nothing.
                If markedrow >= 0 And markedrow < alist.items.Count Then choose(markedrow)
            Case Keys.Up, Keys.Down
                If alist.items.Count = 0 Then Exit Sub
                ' Starting from -1, the first Down marks item 0, and the first Up is clamped to 0
                ' as well.
                If e.KeyCode = Keys.Up Then markedrow -= 1 Else markedrow += 1
                If markedrow < 0 Then markedrow = 0
                If markedrow > alist.items.Count - 1 Then markedrow = alist.items.Count - 1
                ' The rows scroll just enough to keep the cursor on screen. With 7 rows and toppos
                ' 0, moving to item 7 sets toppos to 7 - 7 + 1 = 1.
                If markedrow < toppos Then toppos = markedrow
                If markedrow >= toppos + rows Then toppos = markedrow - rows + 1
                drawitems()
            Case Keys.D1 To Keys.D9
                ' Digits count from the first shown row, so with toppos 3 the key 2 chooses item
                ' 4. Keys past rows (8 and 9 always, 7 as well when there are six rows) and rows
                ' with no item do nothing.
                Dim index As Integer = toppos + (e.KeyCode - Keys.D1)
                If e.KeyCode - Keys.D1 < rows And index < alist.items.Count Then choose(index)
            Case Else
                ' KeyValue is taken as a character, and the comparison ignores case, so an option
                ' key of "a" or "A" matches. If both option keys are the same, optA wins because
                ' it is tried first.
                Dim key As String = ChrW(e.KeyValue).ToString
                If alist.optAkey <> "" AndAlso String.Compare(key, alist.optAkey, True) = 0 Then
                    pressoption(classalist.actionresult.optA)
                ElseIf alist.optBkey <> "" AndAlso String.Compare(key, alist.optBkey, True) = 0 Then
                    pressoption(classalist.actionresult.optB)
                End If
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws into the one shared bitmap each second. Invalidate makes picHeader repaint,
        ' because its Image is still the same object.
        drawHeader(headerbitmap, alist.title, False, False)
        picHeader.Image = headerbitmap
        picHeader.Invalidate()
    End Sub

    ''' <summary>
    ''' The idle time ran out: leave as home does.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        gohome()
    End Sub

End Class
