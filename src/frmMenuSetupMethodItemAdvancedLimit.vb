''' <summary>
''' Edits one limit of the method being edited (frmMenuSetupMethodItemAdvanced.setlimits): what
''' is limited (reading, temperature or quality), the lower and the upper limit, or deletes it.
''' The caller sets limittoedit, which is changed in place, and reads limittoeditdelete after the
''' form closes.
''' </summary>
Public Class frmMenuSetupMethodItemAdvancedLimit

    ''' <summary>
    ''' Set by the caller before the form is shown: Load and every menu step read and write this
    ''' object directly. No copy of the earlier values is kept, so a value entered and then left
    ''' with Quit stays changed.
    ''' </summary>
    Public limittoedit As classmethods.classmethod.classlimits.classlimititem
    ''' <summary>
    ''' Cleared on Load; set when the limit is to be removed from the method.
    ''' </summary>
    Public limittoeditdelete As Boolean = False

    ''' <summary>
    ''' Redraws the header once a second; Load sets the interval, and MenuActions stops it while a
    ''' dialog is open and starts it again when the form stays.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' Runs the idle timeout. MenuActions and KeyDown stop it, and kickIdleExit restarts it after
    ''' every touch or key.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Filled in Load in the order picMenu0 to picMenu3, which is the order of items 0 to 3 in
    ''' SetupMenuItems, so a list index is the item index that curpos and buttonid use.
    ''' </summary>
    Private picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Filled from menus at the start of MenuActions and restored into menus just before this
    ''' form's items are set up again, when the form stays open.
    ''' </summary>
    Private backupmenus As New classmenu
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    ''' <summary>
    ''' Set when a MouseDown has already carried out the touched value's action, so the Click that
    ''' follows is ignored. It is cleared by the next MouseDown, by KeyUp and by the idle tick.
    ''' </summary>
    Private noclickevent As Boolean
    ''' <summary>
    ''' Holds the sender of the last KeyDown until KeyUp clears it, so a held key that repeats
    ''' KeyDown acts only once.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing

    ''' <summary>
    ''' Carries out whatever menus.action was set to by Click, KeyUp or valuetouched. It ends by
    ''' closing the form with OK, or by resetting the action and redrawing.
    ''' </summary>
    Private Sub MenuActions()

        ' Both timers stop first, so no idle exit or header redraw fires while numin, autolist or
        ' msgpopup is open over this form.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        lastkeydownobject = Nothing
        menus.backupto(backupmenus)

        ' The parameter is worked on as an Integer for autolist and togglesetting.
        ' limittoedit.parameter is written back only when a choice is made or a toggle happens.
        Dim parameter As Integer = CInt(limittoedit.parameter)

        If menus.action = classmenu.menuaction.selected Then
            Dim title As String = menus.item(menus.curpos).name
            Select Case menus.curpos
                Case 0
                    ' The text index 87 is the same base UpdateMenuValues adds the parameter to,
                    ' so the list and the shown value come from the same texts.
                    alist.autolist(parameter, title, 87, 3)
                    If alist.action = classalist.actionresult.selected Then
                        limittoedit.parameter = CType(parameter, classmethods.classmethod.classlimits.parameters)
                    End If
                Case 1
                    ' The current lower limit is the starting value. It changes only when a value
                    ' is entered, and it may end at or above the upper limit; that is caught only
                    ' on leaving.
                    numin.showdialog(title, lang.names(101), limittoedit.lower, 128, "", True, True, False)
                    If numin.action = classnumin.actionresults.entered Then limittoedit.lower = numin.value
                Case 2
                    numin.showdialog(title, lang.names(101), limittoedit.upper, 128, "", True, True, False)
                    If numin.action = classnumin.actionresults.entered Then limittoedit.upper = numin.value
                Case 3
                    ' Only answer 1 deletes. Setting quit here also skips the lower/upper check
                    ' below, because limittoeditdelete is then True.
                    If msgpopup.showdialog(menus.title, "Delete this limit?", lang.keyrefsmuli(New Integer() {18, 19}), 6, False, False, False, False, False, True, False, False) = 1 Then
                        limittoeditdelete = True
                        menus.action = classmenu.menuaction.quit
                    End If
            End Select
            ' After item 0, 1 or 2, or a refused delete, the action is cleared so the form stays
            ' open; only an accepted delete leaves it set to quit.
            If menus.action <> classmenu.menuaction.quit Then menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            ' Left and Right change only the parameter, which togglesetting keeps within 0 to 2.
            ' On any other item the action is simply dropped.
            If menus.curpos = 0 Then
                menus.togglesetting(parameter, 0, 2, menus.action)
                limittoedit.parameter = CType(parameter, classmethods.classmethod.classlimits.parameters)
            End If
            menus.action = classmenu.menuaction.none
        End If

        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            ' A limit whose lower is not below its upper would fail every reading: leaving is
            ' held back until it is corrected or deleted. An idle exit leaves at once; the caller
            ' drops such a new limit itself.
            If Not limittoeditdelete AndAlso limittoedit.lower >= limittoedit.upper AndAlso _
               (menus.quittomeasurementdisplay And classmenu.enumquittomeasdisplay.idleexit) = 0 Then
                ' Only answer 1 deletes and lets the form close. Any other answer keeps the form
                ' open, with the limit unchanged, so it can be corrected.
                If msgpopup.showdialog(menus.title, "The lower limit must be below the upper limit. Delete this limit?", lang.keyrefsmuli(New Integer() {18, 19}), 7, False, False, False, False, False, True, False, False) = 1 Then
                    limittoeditdelete = True
                Else
                    ' Stay: the Home request is withdrawn with the quit.
                    menus.quittomeasurementdisplay = menus.quittomeasurementdisplay And Not classmenu.enumquittomeasdisplay.homepress
                    menus.action = classmenu.menuaction.none
                End If
            End If
        End If

        ' A Home request or an idle exit with no quit action still closes the form. The action is
        ' forced to quit so the caller sees the same state either way, and it then reads
        ' limittoeditdelete.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            DialogResult = DialogResult.OK
            Exit Sub
        End If

        ' The form stays: the menus are restored and rebuilt so the entered values are shown, then
        ' drawn, and both timers restart.
        menus.action = classmenu.menuaction.none
        menus.restorefrom(backupmenus)
        SetupMenuItems()
        menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Enabled = True
        menus.kickIdleExit(timerIdleExit)

    End Sub

    ''' <summary>
    ''' The item order here (0 Parameter, 1 Lower, 2 Upper, 3 Delete) is the order MenuActions
    ''' switches on. toppos goes back to 0 on every rebuild.
    ''' </summary>
    Public Sub SetupMenuItems()
        menus.title = lang.names(54)
        menus.item(0).setup("Parameter", 3, "", 0)
        menus.item(1).setup("Lower Limit", 1, "", 0)
        menus.item(2).setup("Upper Limit", 1, "", 0)
        menus.item(3).setup("Delete Limit", 0, "", 0)
        menus.count = 4
        menus.toppos = 0
        UpdateMenuValues()
    End Sub

    ''' <summary>
    ''' Readings show to 4 decimals, temperatures and quality to 2.
    ''' </summary>
    Public Sub UpdateMenuValues()
        ' For example, a lower limit of 1.5 shows as "1.5000" for a reading and as "1.50" for a
        ' temperature or quality limit.
        Dim numformat As String = "0.00"
        If limittoedit.parameter = classmethods.classmethod.classlimits.parameters.reading Then numformat = "0.0000"
        ' The parameter's name comes from lang.values at 87 plus its enum value, so the text order
        ' there must follow the enum order.
        menus.item(0).value = lang.values(87 + CInt(limittoedit.parameter))
        menus.item(1).value = limittoedit.lower.ToString(numformat)
        menus.item(2).value = limittoedit.upper.ToString(numformat)
    End Sub

#Region " Form "

    Private Sub frmMenuSetupMethodItemAdvancedLimit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lastkeydownobject = Nothing
        noclickevent = False
        limittoeditdelete = False
        ' A limit not yet set up starts as a reading limit.
        If limittoedit.parameter = classmethods.classmethod.classlimits.parameters.notset Then
            limittoedit.parameter = classmethods.classmethod.classlimits.parameters.reading
        End If
        ' Each opening starts on the Parameter item.
        menus.curpos = 0
        SetupMenuItems()

        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        picMenuItems.Clear()
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub frmMenuSetupMethodItemAdvancedLimit_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' The idle timeout acts as a Home tap.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        noclickevent = False
        ' noclickevent is cleared first, so the Click handler does not drop this call.
        picMenuItems_Click(picHome, Nothing)
    End Sub

    Private Sub updateQuitButton(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(bm, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        picQuit.Image = bm
    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(bm, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        picHome.Image = bm
    End Sub

#End Region

#Region " Menu Items "

    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown, picHome.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown
        ' buttonid gives -1 for Quit, -2 for Home, NOITEM for no item, and otherwise the item
        ' index.
        Dim id As Integer = menus.buttonid(sender)
        menus.kickIdleExit(timerIdleExit)
        noclickevent = False
        If id >= 0 And id <> classmenu.NOITEM Then
            ' A touch on the value area (or its arrows) acts at once; valuetouched sets the
            ' position and the action, and the Click that follows is then ignored.
            If menus.valuetouched(e.X, e.Y, sender, id) Then
                MenuActions()
                noclickevent = True
            End If
            ' State 2 draws the item pressed; MouseUp draws it back with state 1.
            menus.picMenuUpDown(sender, 2)
        ElseIf id = -1 Then
            updateQuitButton(2)
        ElseIf id = -2 Then
            updateHomeButton(2)
        End If
    End Sub

    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.MouseUp, picHome.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp
        Dim id As Integer = menus.buttonid(sender)
        If id >= 0 And id <> classmenu.NOITEM Then
            menus.picMenuUpDown(sender, 1)
        ElseIf id = -1 Then
            updateQuitButton(1)
        ElseIf id = -2 Then
            updateHomeButton(1)
        End If
        menus.kickIdleExit(timerIdleExit)
    End Sub

    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click, picHome.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click
        ' This Click follows a MouseDown that has already acted on a value.
        If noclickevent Then Exit Sub
        Dim id As Integer = menus.buttonid(sender)
        If id = -1 Then
            menus.action = classmenu.menuaction.quit
        ElseIf id = -2 Then
            menus.action = classmenu.menuaction.quit
            ' Home quits like Quit and also adds homepress to quittomeasurementdisplay, which
            ' MenuActions treats as leaving; the flag stays set for whoever checks it later.
            menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        ElseIf id <> classmenu.NOITEM Then
            menus.curpos = id
            menus.action = classmenu.menuaction.selected
        Else
            Exit Sub
        End If
        MenuActions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender
        ' The idle timer is off while the key is processed and kicked again at the end of this
        ' handler.
        timerIdleExit.Enabled = False
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    ' On KeyDown, Escape only draws Quit or Home pressed, because MouseDown acts
                    ' only on items. The quit itself comes from KeyUp.
                    picMenuItems_MouseDown(picHome, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                End If
            ' Keys 1 to 4 only move the selection. For example, 3 sets curpos to 2 when count is
            ' 4. Enter or the digit's KeyUp then selects the item.
            Case Keys.D1 To Keys.D4
                If e.KeyCode - Keys.D1 < menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                End If
        End Select
        menus.kickIdleExit(timerIdleExit)
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        lastkeydownobject = Nothing
        noclickevent = False
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If
            Case Keys.Enter, Keys.D1 To Keys.D4
                ' Enter acts on the current curpos. A digit has already moved curpos on KeyDown,
                ' so its KeyUp opens that item.
                If e.KeyCode = Keys.Enter Or e.KeyCode - Keys.D1 < menus.count Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Keys.Left, Keys.Right
                ' Only items with FLAG_LEFTRIGHT take Left and Right; on others these keys do
                ' nothing.
                If (menus.item(menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 Then
                    If e.KeyCode = Keys.Left Then
                        menus.action = classmenu.menuaction.left
                    Else
                        menus.action = classmenu.menuaction.right
                    End If
                    MenuActions()
                End If
            Case Keys.Down
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        End Select
    End Sub

#End Region

End Class
