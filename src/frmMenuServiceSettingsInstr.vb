''' <summary>
''' The hidden "Instrument Details" menu of the service settings (factory engineer, or code 9418):
''' the instrument's identity and build options held in globals.instrument (instrument.sdf). The
''' changes are saved with instrument.save() when the menu is left.
''' </summary>
Public Class frmMenuServiceSettingsInstr

    ''' <summary>
    ''' Redraws the menu title once a second; MenuActions stops it while an action's dialog is open
    ''' and starts it again afterwards.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' The seven item boxes, picMenu0 to picMenu6, added in Load in the order of the item indexes 0
    ''' to 6 that menus.drawbuttons draws.
    ''' </summary>
    Private picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Holds a copy of the shared globals.menus taken at the start of MenuActions. It is restored
    ''' afterwards, so this menu's state comes back whatever the action's dialogs did to
    ''' globals.menus.
    ''' </summary>
    Private backupmenus As New classmenu
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    ''' <summary>
    ''' Set when MouseDown has already run an action from a touch on the value area, so the Click
    ''' that follows does nothing. It is cleared by the next MouseDown and by KeyUp.
    ''' </summary>
    Private noclickevent As Boolean
    ''' <summary>
    ''' The sender of the last KeyDown, used to ignore the repeats of a held key. It is cleared on
    ''' KeyUp and when an action starts.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by every accepted change, so leaving the menu saves the instrument only when needed.
    ''' </summary>
    Private changed As Boolean = False

    ''' <summary>
    ''' Indexed by instrument.maxresol: the finest reading step the instrument may show.
    ''' </summary>
    Private resolnames As String() = {"0.1", "0.01", "0.001"}

    ''' <summary>
    ''' Every click, value touch and Enter or digit KeyUp ends here. A selection is handled by
    ''' curpos, a quit or home press then saves and closes, and anything else rebuilds and redraws
    ''' the menu.
    ''' </summary>
    Private Sub MenuActions()

        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing
        globals.menus.backupto(backupmenus)

        If globals.menus.action = classmenu.menuaction.selected Then
            ' The selected item's name becomes the title of the entry dialog.
            Dim title As String = globals.menus.item(globals.menus.curpos).name
            Dim choice As Integer

            Select Case globals.menus.curpos
                Case 0
                    ' The serial number is written back only when the entry was confirmed with a
                    ' different text; 20 characters at most, and empty is not allowed.
                    textentry(title, "Serial No.:", globals.instrument.serialno, 20, False, "")
                Case 1
                    ' A new model brings its filters, their linearisation and calibrations.
                    Dim model As String = globals.instrument.model
                    textentry(title, "Model:", globals.instrument.model, 20, False, "")
                    ' The old model is compared after textentry, so the filters, linearisation and
                    ' calibration are set up again only after a confirmed, different model. A
                    ' cancel or an unchanged entry skips them.
                    If globals.instrument.model <> model Then
                        digipol.filters.initialise()
                        linearisation.reallocate()
                        optics.newcalib.load()
                    End If
                Case 2
                    ' The list opens on the current value. Only a selection that differs from it
                    ' is stored and marks the instrument as changed, so a cancel leaves the
                    ' setting as it was.
                    choice = globals.instrument.maxresol
                    ' The index in resolnames is what gets stored, so 0, 1 and 2 stand for 0.1,
                    ' 0.01 and 0.001.
                    globals.alist.autolistfromarray(choice, title, resolnames, False, True)
                    If globals.alist.action = classalist.actionresult.selected AndAlso choice <> globals.instrument.maxresol Then
                        globals.instrument.maxresol = choice
                        changed = True
                    End If
                Case 3
                    choice = globals.instrument.cfrenabled
                    globals.alist.autolist(choice, title, 0, 2)
                    If globals.alist.action = classalist.actionresult.selected AndAlso choice <> globals.instrument.cfrenabled Then
                        globals.instrument.cfrenabled = choice
                        changed = True
                    End If
                Case 4
                    choice = globals.instrument.disabledkeypad
                    globals.alist.autolist(choice, title, 2, 2)
                    If globals.alist.action = classalist.actionresult.selected AndAlso choice <> globals.instrument.disabledkeypad Then
                        globals.instrument.disabledkeypad = choice
                        changed = True
                    End If
                Case 5
                    ' The USB serial numbers of the three FTDI devices, in turn; a cancel skips
                    ' the ones after it.
                    If textentry(title, "Polarimeter:", globals.instrument.ftdipolserialno, 16, True, "FTDI serial number") Then
                        If textentry(title, "TEC:", globals.instrument.ftditecserialno, 16, True, "FTDI serial number") Then
                            textentry(title, "RFID:", globals.instrument.ftdirfidserialno, 16, True, "FTDI serial number")
                        End If
                    End If
                Case 6
                    ' The modification codes are kept tab separated; they are edited separated by
                    ' ";", and an empty entry means none.
                    Dim mods As String = ""
                    ' "none" is the stored marker for an empty list. A stored "A1<tab>B2" is shown
                    ' for editing as "A1;B2".
                    If globals.instrument.modlist <> "none" Then mods = globals.instrument.modlist.Replace(vbTab, ";")
                    If textentry(title, "Modifications:", mods, 100, True, "Separate codes with ;") Then
                        Dim items As New List(Of String)
                        ' Blank and padded codes are dropped. " A1; ;B2 " is stored as
                        ' "A1<tab>B2", and an entry with only separators or spaces is stored as
                        ' "none".
                        For Each code As String In mods.Split(";"c)
                            If code.Trim <> "" Then items.Add(code.Trim)
                        Next
                        If items.Count = 0 Then
                            globals.instrument.modlist = "none"
                        Else
                            globals.instrument.modlist = String.Join(vbTab, items.ToArray)
                        End If
                    End If
            End Select
            ' Clearing the action here means the test below sees a quit only when the Quit or Home
            ' button asked for one.
            globals.menus.action = classmenu.menuaction.none
        End If

        ' Any home flag counts, not only a quit. The instrument is saved once, when the menu is
        ' left, and only if something changed.
        If globals.menus.action = classmenu.menuaction.quit Or globals.menus.quittomeasurementdisplay Then
            If changed Then
                globals.instrument.save()
                changed = False
            End If
            ' action is left at quit and the form closes with Cancel; both are left for the caller
            ' to read.
            globals.menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Exit Sub
        End If

        globals.menus.action = classmenu.menuaction.none
        ' Restoring the backup and then rebuilding the items also refreshes their values from the
        ' instrument through UpdateMenuValues. SetupMenuItems sets toppos to 0, so the redraw
        ' starts at the first item.
        globals.menus.restorefrom(backupmenus)
        SetupMenuItems()
        globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Text entry of one value. True when the entry was confirmed; text is then the new value, and
    ''' a different one marks the instrument as changed.
    ''' </summary>
    Private Function textentry(ByVal title As String, ByVal caption As String, ByRef text As String, ByVal maxlen As Integer, ByVal allownull As Boolean, ByVal note As String) As Boolean
        globals.alphain.title = title
        globals.alphain.caption = caption
        ' Appending "" turns a Nothing value into an empty string before it is given to the
        ' dialog.
        globals.alphain.text = text & ""
        globals.alphain.mintextlen = 0
        globals.alphain.maxtextlen = maxlen
        globals.alphain.note = note
        globals.alphain.allownull = allownull
        globals.alphain.allowcase = True
        globals.alphain.showdialog()
        ' alphain is shared, so the note and allownull are set back to their defaults; otherwise
        ' the next caller of alphain would inherit them.
        globals.alphain.note = ""
        globals.alphain.allownull = False
        If globals.alphain.action <> classalphain.alphainaction.enter Then Return False
        ' The result is compared with the text passed in, so a confirmed but unchanged entry
        ' returns True without marking the instrument as changed.
        If globals.alphain.text <> text Then
            text = globals.alphain.text
            changed = True
        End If
        Return True
    End Function

    Public Sub SetupMenuItems()
        globals.menus.title = "Instrument Details"
        ' Items 0 to 6 match the Case numbers in MenuActions and the boxes picMenu0 to picMenu6.
        ' The count of 7 also limits the digit keys 1 to 7.
        globals.menus.item(0).setup("Serial Number", 1, "", 0)
        globals.menus.item(1).setup("Model", 1, "", 0)
        globals.menus.item(2).setup("Max Resolution", 1, "", 0)
        globals.menus.item(3).setup("CFR Option", 1, "", 0)
        globals.menus.item(4).setup("Keypad Disabled", 1, "", 0)
        globals.menus.item(5).setup("FTDI Serial Numbers", 1, "", 0)
        globals.menus.item(6).setup("Modifications", 1, "", 0)
        globals.menus.count = 7
        globals.menus.toppos = 0
        UpdateMenuValues()
    End Sub

    Public Sub UpdateMenuValues()
        globals.menus.item(0).value = globals.instrument.serialno & ""
        globals.menus.item(1).value = globals.instrument.model & ""
        ' A maxresol value with no name in resolnames is shown as its number. For example, 1 shows
        ' "0.01" and 5 shows "5".
        If globals.instrument.maxresol <= 2 Then
            globals.menus.item(2).value = resolnames(globals.instrument.maxresol)
        Else
            globals.menus.item(2).value = globals.instrument.maxresol.ToString
        End If
        ' Any value other than 0 shows lang.values(1), and 0 shows lang.values(0); the keypad item
        ' works the same way with entries 3 and 2.
        globals.menus.item(3).value = globals.lang.values(If(globals.instrument.cfrenabled <> 0, 1, 0))
        globals.menus.item(4).value = globals.lang.values(If(globals.instrument.disabledkeypad <> 0, 3, 2))
        ' Of the three FTDI serial numbers, only the polarimeter's is shown as the item's value.
        globals.menus.item(5).value = globals.instrument.ftdipolserialno & ""
        If globals.instrument.modlist = "none" Then
            globals.menus.item(6).value = globals.lang.values(7)
        Else
            globals.menus.item(6).value = globals.instrument.modlist.Replace(vbTab, ";")
        End If
    End Sub

#Region " Form "

    Private Sub frmMenuServiceSettingsInstr_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' State left over from an earlier opening is cleared, and curpos 0 puts the highlight on
        ' Serial Number.
        lastkeydownobject = Nothing
        noclickevent = False
        changed = False
        globals.menus.curpos = 0
        SetupMenuItems()

        Me.BackColor = globals.mainbackcolour
        Me.picSeparator.BackColor = globals.separatorcolor
        Me.picMenuItems.Clear()
        Me.picMenuItems.Add(picMenu0)
        Me.picMenuItems.Add(picMenu1)
        Me.picMenuItems.Add(picMenu2)
        Me.picMenuItems.Add(picMenu3)
        Me.picMenuItems.Add(picMenu4)
        Me.picMenuItems.Add(picMenu5)
        Me.picMenuItems.Add(picMenu6)

        ' The buttons can be drawn only after the seven boxes are in picMenuItems, which is why
        ' the boxes are added first.
        globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub frmMenuServiceSettingsInstr_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, globals.menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub updateQuitButton(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(bm, buttonstate, globals.lang.keyrefs(1), classkeyrefs.enumicons.quit, True, globals.buttoncolouropt)
        picQuit.Image = bm
    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(bm, buttonstate, globals.lang.keyrefs(35), classkeyrefs.enumicons.home, True, globals.buttoncolouropt)
        picHome.Image = bm
    End Sub

#End Region

#Region " Menu Items "

    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown, picHome.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown
        ' buttonid gives an item index of 0 or more, -1 for Quit, -2 for Home, or NOITEM for
        ' anything else.
        Dim id As Integer = globals.menus.buttonid(sender)
        noclickevent = False
        If id >= 0 And id <> classmenu.NOITEM Then
            ' A touch on the value area acts at once (valuetouched sets the position and the
            ' action); the Click that follows is then ignored.
            If globals.menus.valuetouched(e.X, e.Y, sender, id) Then
                ' MenuActions runs before the pressed look is drawn, so an entry dialog opens
                ' while the finger is still down.
                MenuActions()
                noclickevent = True
            End If
            globals.menus.picMenuUpDown(sender, 2)
        ElseIf id = -1 Then
            updateQuitButton(2)
        ElseIf id = -2 Then
            updateHomeButton(2)
        End If
    End Sub

    ''' <summary>
    ''' MouseUp only draws the released look; the action for a button belongs to its Click.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.MouseUp, picHome.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp
        Dim id As Integer = globals.menus.buttonid(sender)
        If id >= 0 And id <> classmenu.NOITEM Then
            globals.menus.picMenuUpDown(sender, 1)
        ElseIf id = -1 Then
            updateQuitButton(1)
        ElseIf id = -2 Then
            updateHomeButton(1)
        End If
    End Sub

    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click, picHome.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click
        If noclickevent Then Exit Sub
        Dim id As Integer = globals.menus.buttonid(sender)
        ' Home sets the same quit action as Quit and also adds the home flag, which MenuActions
        ' treats as a quit and which the callers see as well.
        If id = -1 Then
            globals.menus.action = classmenu.menuaction.quit
        ElseIf id = -2 Then
            globals.menus.action = classmenu.menuaction.quit
            globals.menus.quittomeasurementdisplay = globals.menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        ElseIf id <> classmenu.NOITEM Then
            globals.menus.curpos = id
            globals.menus.action = classmenu.menuaction.selected
        Else
            Exit Sub
        End If
        MenuActions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Held keys repeat KeyDown; only the first counts until KeyUp.
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender
        globals.showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    ' A key press is drawn as a press of Home or Quit at position 0, 0; for those
                    ' buttons MouseDown does not call valuetouched.
                    picMenuItems_MouseDown(Me.picHome, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(Me.picQuit, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                End If
            Case Keys.D1 To Keys.D7
                ' A digit only moves the highlight, with 1 moving to item 0; the item is opened on
                ' KeyUp. For example, 3 moves to Max Resolution.
                If e.KeyCode - Keys.D1 < globals.menus.count Then
                    globals.menus.curpos = e.KeyCode - Keys.D1
                    globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                End If
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        lastkeydownobject = Nothing
        ' Clearing noclickevent makes sure that the Click calls below are not skipped.
        noclickevent = False
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(Me.picHome, Nothing)
                Else
                    picMenuItems_Click(Me.picQuit, Nothing)
                End If
            Case Keys.Enter, Keys.D1 To Keys.D7
                ' Enter opens the item at curpos, and a digit opens the item its KeyDown moved to.
                If e.KeyCode = Keys.Enter Or e.KeyCode - Keys.D1 < globals.menus.count Then
                    globals.menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Keys.Down
                ' Down and Up move the position inside menus, and the redraw then starts from the
                ' toppos that menus keeps.
                globals.menus.Menu_Down()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
            Case Keys.Up
                globals.menus.Menu_Up()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
        End Select
    End Sub

#End Region

End Class
