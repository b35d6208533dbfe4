' Edits the advanced settings of the method held in the shared methodtoedit object, through a
' touch and keyboard menu drawn by the shared menus object, which also handles scrolling and idle
' exit. SetupMenuItems picks the rows from the equation id of the method's scale, and
' UpdateMenuValues fills in their value text. Mouse, keyboard and timer events set menus.action
' and menus.curpos and then call MenuActions. MenuActions opens the matching numeric, list or
' sub-dialog editor, writes the result into methodtoedit, and rebuilds and redraws the rows. Quit,
' Home, delete and idle timeout close the form by setting DialogResult; deletemethod and
' menus.quittomeasurementdisplay tell the caller which one it was.
Imports System.Windows.Forms

Public Class frmMenuSetupMethodItemAdvanced
    Private presetmenuindex As Integer  'used for the enetering of values so that you can jump to the correct menu primed for entry when coming from the jump menu functionality.
    ''' <summary>
    ''' Holds the sender of the last KeyDown so that auto-repeated KeyDown events are ignored until
    ''' KeyUp clears it; MenuActions also clears it.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by the caller before the form is shown. When it is True and the logged-in user has setup
    ''' rights, one extra row is added at the end of the menu: an active toggle under CFR
    ''' protection, or a delete entry otherwise.
    ''' </summary>
    Public allowdelete As Boolean = False
    ''' <summary>
    ''' Output read by the caller after the dialog closes. Only a confirmed delete sets it to True,
    ''' and Load resets it to False each time the form is shown.
    ''' </summary>
    Public deletemethod As Boolean = False
    ''' <summary>
    ''' Set by MouseDown when a press on a row's value area has already run MenuActions, so the
    ''' Click raised by the same press does nothing.
    ''' </summary>
    Private noclickevent As Boolean
    ''' <summary>
    ''' Redraws the header once a second (SetupForm sets the interval). MenuActions pauses it while
    ''' an editor is open and restarts it afterwards.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' Armed and restarted through menus.setupIdleExit and menus.kickIdleExit. When it fires, the
    ''' form acts as if Home had been clicked.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' The seven row PictureBoxes in screen order, filled by SetupForm and passed to
    ''' menus.drawbuttons.
    ''' </summary>
    Dim picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Snapshot of the menus state taken at the start of MenuActions. Unless the action quits, it
    ''' is restored before the rows are rebuilt, so this form's menu state comes back after whatever
    ''' dialog the action opened.
    ''' </summary>
    Dim backupmenus As New classmenu
    ''' <summary>
    ''' One bitmap reused by every header redraw. Its width of 480 matches the screen width used
    ''' throughout SetupForm.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    ''' <summary>
    ''' Finds the row by the localized name of the item at menus.curpos. The Case labels must
    ''' therefore use the same lang.names indexes that SetupMenuItems assigns, or a row silently
    ''' does nothing.
    ''' </summary>
    Private Sub MenuActions()  'Ability to pass a specific action to the menu action handler.
        'disable timers during menu action.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        lastkeydownobject = Nothing
        menus.backupto(backupmenus)

        ' Selected means open the editor for the row. Each numeric editor writes back only when
        ' numin reports entered, so a cancelled dialog leaves the stored value unchanged.
        If menus.action = classmenu.menuaction.selected Then
            Select Case menus.item(menus.curpos).name
                Case lang.names(54)
                    setlimits()
                Case lang.names(27)
                    ' autolist edits resol as a list of 1 + instrument.maxresol entries starting
                    ' at lang.values(23). This is the same offset UpdateMenuValues uses to label
                    ' resol, and the same span as the left/right toggle below.
                    alist.autolist(methodtoedit.resol, lang.names(27), 23, 1 + instrument.maxresol)
                Case lang.names(53)
                    setstability()
                Case lang.names(176)
                    ' range is a seven-entry list starting at lang.values(90). This matches its
                    ' display offset and the 0..6 bounds of its left/right toggle.
                    alist.autolist(methodtoedit.range, lang.names(176), 90, 7)
                Case lang.names(175)
                    ' multi is limited to -1000..1000, the same bounds the left/right stepping
                    ' clamps to, and is stored rounded to one decimal.
                    numin.showdialoglimitedrange(lang.names(175), lang.names(101), methodtoedit.multi, 128, "", True, True, True, -1000, 1000, True)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.multi = numin.value.ToString("0.0")
                    End If
                Case lang.names(177)
                    ' eqconsts(3) is edited by different rows depending on the equation id
                    ' (lang.names 177, 180 and 184), and each row has its own limits and rounding.
                    ' Here it is 0.0001..1500 at four decimals.
                    numin.showdialoglimitedrange(lang.names(177), lang.names(101), methodtoedit.eqconsts(3), 128, "", True, False, False, 0.0001, 1500, True)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(3) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(179)
                    ' eqconsts(2) under this row may be negative, within -36000..36000, and is
                    ' kept to four decimals to match its display.
                    numin.showdialoglimitedrange(lang.names(179), lang.names(101), methodtoedit.eqconsts(2), 128, "", True, True, True, -36000, 36000, True)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(2) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(180)
                    ' The only row that stores eqconsts(3) at two decimals, within 0.01..100. This
                    ' matches the "0.00" display used for equation 104.
                    numin.showdialoglimitedrange(lang.names(180), lang.names(101), methodtoedit.eqconsts(3), 128, "", True, False, False, 0.01, 100, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(3) = numin.value.ToString("0.00")
                    End If
                Case lang.names(183)
                    ' eqconsts(2) for equation 106, limited to 0.001..1500.
                    numin.showdialoglimitedrange(lang.names(183), lang.names(101), methodtoedit.eqconsts(2), 128, "", True, True, False, 0.001, 1500, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(2) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(181)
                    ' The two rows for equation 106 that store eqconsts(4) and eqconsts(5) both
                    ' accept -360..360.
                    numin.showdialoglimitedrange(lang.names(181), lang.names(101), methodtoedit.eqconsts(4), 128, "", True, True, False, -360, 360, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(4) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(182)
                    numin.showdialoglimitedrange(lang.names(182), lang.names(101), methodtoedit.eqconsts(5), 128, "", True, True, False, -360, 360, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(5) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(184)
                    ' eqconsts(3) for equations 105 and 106, limited to 0.001..1500.
                    numin.showdialoglimitedrange(lang.names(184), lang.names(101), methodtoedit.eqconsts(3), 128, "", True, True, False, 0.001, 1500, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(3) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(310)
                    ' eqconsts(4) for equation 107, limited to 0..99.9999.
                    numin.showdialoglimitedrange(lang.names(310), lang.names(101), methodtoedit.eqconsts(4), 128, "", True, True, False, 0, 99.9999, False)
                    If numin.action = classnumin.actionresults.entered Then
                        methodtoedit.eqconsts(4) = numin.value.ToString("0.0000")
                    End If
                Case lang.names(61)
                    ' Confirmation popup. Only a return of 1 marks the method for deletion and
                    ' closes the form with OK; the caller acts on deletemethod.
                    If msgpopup.showdialogicons(menus.title, lang.dialogsnext(2, 1), lang.keyrefsmuli(New Integer() {18, 19}), 6, False, False, False, 25, 26, 0, 0, False, False) = 1 Then
                        deletemethod = True
                        DialogResult = DialogResult.OK
                    End If
                Case lang.names(391)
                    ' active is a two-entry list, and its title is the row's own name rather than
                    ' a fixed title.
                    alist.autolist(methodtoedit.active, menus.item(menus.curpos).name, 2, 2)
            End Select

            ' The selection has been used up here. A quit can still follow below if a sub-dialog
            ' set menus.quittomeasurementdisplay.
            menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            Select Case menus.item(menus.curpos).name
                Case lang.names(175)
                    ' For a positive multi that is off the 0.5 grid, the first step snaps it onto
                    ' the grid in the chosen direction; otherwise it moves by 0.5. The +0.25
                    ' absorbs floating error. Example: 2.3 gives Int(23.25)=23, and 23 Mod 5=3, so
                    ' Left gives Int(4.6)/2=2.0 and Right gives 2.5. For 2.5, Int(25.25)=25 and
                    ' Mod 5=0, so it steps to 2.0 or 3.0.
                    If Int(methodtoedit.multi * 10 + 0.25) Mod 5 > 0 Then
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.multi = Int(methodtoedit.multi * 2) / 2
                        Else
                            methodtoedit.multi = Int(methodtoedit.multi * 2) / 2 + 0.5
                        End If
                    Else
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.multi -= 0.5
                        Else
                            methodtoedit.multi += 0.5
                        End If
                    End If
                    ' Clamps to the same ±1000 as the numeric editor and skips zero by stepping
                    ' once more in the same direction. Example: Left from 0.5 gives 0, then -0.5.
                    If methodtoedit.multi > 1000 Then
                        methodtoedit.multi = 1000
                    ElseIf methodtoedit.multi < -1000 Then
                        methodtoedit.multi = -1000
                    ElseIf methodtoedit.multi = 0 Then
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.multi -= 0.5
                        Else
                            methodtoedit.multi += 0.5
                        End If
                    End If
                Case lang.names(176)
                    ' Cycles range within 0..6 in the direction held in menus.action.
                    menus.togglesetting(methodtoedit.range, 0, 6, menus.action)
                Case lang.names(27)
                    ' Cycles resol within 0..instrument.maxresol, the same span as the list
                    ' editor.
                    menus.togglesetting(methodtoedit.resol, 0, instrument.maxresol, menus.action)
            End Select
            menus.action = classmenu.menuaction.none    'Set it back to none as we are implementing it here on left or right input  'that reside here.
        End If
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then   'If we are getting a measurement display quit, pass it through to the main form by quitting this menu.
            menus.action = classmenu.menuaction.quit
            DialogResult = DialogResult.OK
        End If
        ' On any outcome other than quit, the snapshot is restored and the rows are rebuilt from
        ' methodtoedit. This shows new values and any change to the disabled flags from the active
        ' toggle. The rows are then redrawn at the current scroll position, and the header is
        ' repainted at once instead of on the next tick.
        If menus.action <> classmenu.menuaction.quit Then
            menus.action = classmenu.menuaction.none
            menus.restorefrom(backupmenus)
            SetupMenuItems()
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        ' Rows 0 and 1 are always present. The rows from index 2 depend on the equation id of the
        ' method's scale, found through scales.findindex on methodtoedit.scale, and every branch
        ' ends with the resol row. Equation 106 builds 7 rows; with the extra delete or active row
        ' that makes 8, the only case that goes past seven and brings up the scrollbar in
        ' arrangeMenuObjects.
        Dim methodcurveid As Integer = scales.items(scales.findindex(methodtoedit.scale, True)).equation
        With menus
            .item(0).setup(lang.names(54), 1, "", 0)
            .item(1).setup(lang.names(53), 1, "", 0)
            If methodcurveid = 102 Then
                .item(2).setup(lang.names(177), 1, "", 0)
                .item(3).setup(lang.names(27), 3, "", 0)
                .count = 4
            ElseIf methodcurveid = 107 Then
                .item(2).setup(lang.names(177), 1, "", 0)
                .item(3).setup(lang.names(310), 1, "", 0)
                .item(4).setup(lang.names(27), 3, "", 0)
                .count = 5
            ElseIf methodcurveid = 104 Then
                .item(2).setup(lang.names(180), 1, "", 0)
                .item(3).setup(lang.names(27), 0, "", 0)
                .count = 4
            ElseIf methodcurveid = 103 Or methodcurveid = 108 Then
                .item(2).setup(lang.names(179), 1, "", 0)
                .item(3).setup(lang.names(27), 3, "", 0)
                .count = 4
            ElseIf methodcurveid = 105 Then
                .item(2).setup(lang.names(184), 1, "", 0)
                .item(3).setup(lang.names(27), 3, "", 0)
                .count = 4
            ElseIf methodcurveid = 106 Then
                .item(2).setup(lang.names(184), 1, "", 0)
                .item(3).setup(lang.names(183), 1, "", 0)
                .item(4).setup(lang.names(181), 1, "", 0)
                .item(5).setup(lang.names(182), 1, "", 0)
                .item(6).setup(lang.names(27), 3, "", 0)
                .count = 7
            ElseIf methodcurveid = 100 Then
                .item(2).setup(lang.names(175), 3, "", 0)
                .item(3).setup(lang.names(176), 3, "", 0)
                .item(4).setup(lang.names(27), 3, "", 0)
                .count = 5
                ' For equation 100, a method whose name is exactly "span" gets its range row
                ' disabled.
                If methodtoedit.name = "span" Then
                    .item(3).flags = classmenu.FLAG_DISABLED
                End If
            Else
                .item(2).setup(lang.names(175), 3, "", 0)
                .item(3).setup(lang.names(27), 3, "", 0)
                .count = 4
            End If
            ' The extra row goes at index count and count then grows by one, so it is always last.
            ' UpdateMenuValues depends on this when it writes the active state to count - 1.
            If allowdelete AndAlso (users.loggedinuser.rights And classusers.enumrights.setup) Then
                If users.protectionlevel = classusers.protectionlevels.cfr Then
                    .item(.count).setup(lang.names(391), 1, "", 0)
                Else
                    .item(.count).setup(lang.names(61), 0, "", 0)
                End If
                .count += 1
            End If
        End With
        If methodcurveid = 100 And methodtoedit.name = "span" Then
            menus.item(3).flags = classmenu.FLAG_DISABLED
        End If
        UpdateMenuValues()
    End Sub

    ''' <summary>
    ''' Fills each row's value text from methodtoedit, using the same equation-id branches as
    ''' SetupMenuItems so each value lands on the row built for it. SetupMenuItems calls it, so it
    ''' runs after every action that does not quit.
    ''' </summary>
    Public Sub UpdateMenuValues()
        ' The limits row shows one of two fixed texts depending on whether any limit exists; it
        ' does not show how many.
        If methodtoedit.limits.items.Count > 0 Then
            menus.item(0).value = lang.values(3)
        Else
            menus.item(0).value = lang.values(7)
        End If
        menus.item(1).value = methodtoedit.stability.modeString
        Dim methodcurveid As Integer = scales.items(scales.findindex(methodtoedit.scale, True)).equation
        If methodcurveid = 102 Then
            menus.item(2).value = methodtoedit.eqconsts(3).ToString("0.0000")
        ElseIf methodcurveid = 107 Then
            menus.item(2).value = methodtoedit.eqconsts(3).ToString("0.0000")
            menus.item(3).value = methodtoedit.eqconsts(4).ToString("0.0000")
        ElseIf methodcurveid = 104 Then
            menus.item(2).value = methodtoedit.eqconsts(3).ToString("0.00")
        ElseIf methodcurveid = 103 Or methodcurveid = 108 Then
            menus.item(2).value = methodtoedit.eqconsts(2).ToString("0.0000")
        ElseIf methodcurveid = 105 Then
            menus.item(2).value = methodtoedit.eqconsts(3).ToString("0.0000")
        ElseIf methodcurveid = 106 Then
            menus.item(2).value = methodtoedit.eqconsts(3).ToString("0.0000")
            menus.item(3).value = methodtoedit.eqconsts(2).ToString("0.0000")
            menus.item(4).value = methodtoedit.eqconsts(4).ToString("0.0000")
            menus.item(5).value = methodtoedit.eqconsts(5).ToString("0.0000")
        ElseIf methodcurveid = 100 Then
            menus.item(2).value = methodtoedit.multi.ToString("0.0") 'This system uses multiplier to enact a gain
            ' range is shown from the same lang.values(90 + range) table its list editor uses.
            menus.item(3).value = lang.values(90 + methodtoedit.range)
        Else
            menus.item(2).value = methodtoedit.multi.ToString("0.0")
        End If

        ' The resol row sits at a different index for each equation id, so it is found by name.
        For f = 0 To menus.count - 1
            If menus.item(f).name = lang.names(27) Then
                menus.item(f).value = lang.values(23 + methodtoedit.resol)
            End If
        Next
        ' Under CFR the last row shows the active state as lang.values(2 + active). While active
        ' is 0, every other row gets flag bit 4 set, which disables it; otherwise the mask
        ' &H7FFFFFFB clears that bit. Example: flags 5 stay 5 while inactive, and after
        ' reactivation 5 And &H7FFFFFFB gives 1.
        If allowdelete AndAlso (users.loggedinuser.rights And classusers.enumrights.setup) Then
            If users.protectionlevel = classusers.protectionlevels.cfr Then
                menus.item(menus.count - 1).value = lang.values(2 + methodtoedit.active)
                For f = 0 To menus.count - 2
                    If methodtoedit.active = 0 Then
                        menus.item(f).flags = menus.item(f).flags Or 4 'Disabled flag.
                    Else
                        menus.item(f).flags = menus.item(f).flags And &H7FFFFFFB 'Disabled flag.
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' These controls are created here, then positioned and added in SetupForm. WithEvents lets the
    ''' Handles clauses below bind their events.
    ''' </summary>
    Friend WithEvents picHeader As New System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As New System.Windows.Forms.PictureBox
    Friend WithEvents picHome As New System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As New PictureBox
    Friend WithEvents picMenu0 As New PictureBox
    Friend WithEvents picMenu1 As New PictureBox
    Friend WithEvents picMenu2 As New PictureBox
    Friend WithEvents picMenu3 As New PictureBox
    Friend WithEvents picMenu4 As New PictureBox
    Friend WithEvents picMenu5 As New PictureBox
    Friend WithEvents picMenu6 As New PictureBox
    Friend WithEvents picButUp As New PictureBox
    Friend WithEvents picButDown As New PictureBox
    Friend WithEvents picScrollbar As New PictureBox
    ''' <summary>
    ''' Backing bitmap for the scrollbar, created in SetupForm at the scrollbar's size. Its height
    ''' also sets the handle geometry used by the hit tests.
    ''' </summary>
    Private bmscrollbar As Bitmap
    ''' <summary>
    ''' True from a MouseDown on the handle until MouseUp; MouseMove scrolls only while it is set.
    ''' </summary>
    Private scrolldrag As Boolean = False
    ''' <summary>
    ''' Distance from the handle's top to the point where it was grabbed, so the handle keeps the
    ''' same offset under the pointer during a drag.
    ''' </summary>
    Private scrolldragholdpos As Integer
    ''' <summary>
    ''' Stops both timers so that neither ticks against a closed form.
    ''' </summary>
    Private Sub frmMenuSetupMethodItemAdvanced_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs each time the form is shown. It resets the outputs for this showing, then builds the
    ''' rows before SetupForm, because arrangeMenuObjects reads menus.count. Finally it arms the
    ''' idle timer.
    ''' </summary>
    Private Sub frmMenuSetupMethodItemAdvanced_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lastkeydownobject = Nothing
        deletemethod = False
        SetupMenuItems(True)
        SetupForm()
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub
    ''' <summary>
    ''' Lays out a 480-wide screen in code. The header is at the top; seven 76-pixel rows follow on
    ''' an 84-pixel pitch from y 94; the separator is at 696; Quit and Home sit side by side at y
    ''' 708 (800 - 76 - 16). Tags give each control an id: rows 0..6, Quit -1, Home -2, up -3, down
    ''' -4 and scrollbar -5. The event handlers test the -1 and -2 values.
    ''' </summary>
    Public Sub SetupForm()
        picSeparator.Location = New Point(0, 696)
        picSeparator.Size = New Size(480, 4)
        picQuit.Location = New Point(16, 800 - 76 - 16)
        picQuit.Size = New Size(216, 76)
        picQuit.Tag = -1
        picHome.Location = New Point(248, 800 - 76 - 16)
        picHome.Size = New Size(216, 76)
        picHome.Tag = -2
        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Size(480, 78)
        picMenu0.Location = New Point(16, 94 + (84 * 0))
        picMenu0.Size = New Size(448, 76)
        picMenu0.Tag = 0
        picMenu1.Location = New Point(16, 94 + (84 * 1))
        picMenu1.Size = New Size(448, 76)
        picMenu1.Tag = 1
        picMenu2.Location = New Point(16, 94 + (84 * 2))
        picMenu2.Size = New Size(448, 76)
        picMenu2.Tag = 2
        picMenu3.Location = New Point(16, 94 + (84 * 3))
        picMenu3.Size = New Size(448, 76)
        picMenu3.Tag = 3
        picMenu4.Location = New Point(16, 94 + (84 * 4))
        picMenu4.Size = New Size(448, 76)
        picMenu4.Tag = 4
        picMenu5.Location = New Point(16, 94 + (84 * 5))
        picMenu5.Size = New Size(448, 76)
        picMenu5.Tag = 5
        picMenu6.Location = New Point(16, 94 + (84 * 6))
        picMenu6.Size = New Size(448, 76)
        picMenu6.Tag = 6
        picButUp.Location = New Point(389, 94)
        picButUp.Size = New Size(76, 76)
        picButUp.Tag = -3
        picScrollbar.Location = New Point(388, 94 + 80 + 2)
        picScrollbar.Size = New Size(75, 414)
        picScrollbar.Tag = -5
        ' Created after the scrollbar is sized so the bitmap matches it.
        bmscrollbar = New Bitmap(picScrollbar.Width, picScrollbar.Height)
        ' The down arrow lines up with the last row at y 598; the scrollbar fills the gap between
        ' the two arrows.
        picButDown.Location = New Point(389, 94 + (84 * 6))
        picButDown.Size = New Size(76, 76)
        picButDown.Tag = -4
        Me.Controls.Add(picHeader)

        Me.Controls.Add(picMenu0)
        Me.Controls.Add(picMenu1)
        Me.Controls.Add(picMenu2)
        Me.Controls.Add(picMenu3)
        Me.Controls.Add(picMenu4)
        Me.Controls.Add(picMenu5)
        Me.Controls.Add(picMenu6)

        Me.Controls.Add(picSeparator)
        Me.Controls.Add(picQuit)
        Me.Controls.Add(picHome)

        Me.Controls.Add(picButUp)
        Me.Controls.Add(picButDown)
        Me.Controls.Add(picScrollbar)

        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        ' Cleared first so that calling SetupForm again does not add the rows a second time.
        picMenuItems.Clear()
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)
        picMenuItems.Add(picMenu4)
        picMenuItems.Add(picMenu5)
        picMenuItems.Add(picMenu6)
        ' Runs before drawing so that unused rows are hidden and the rows are narrowed when the
        ' scrollbar is shown.
        arrangeMenuObjects()

        ' Drawn from scroll position 0. The arrows and scrollbar are drawn in state 1, the
        ' released look; state 2 is used while they are pressed.
        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
        updateUp(1)
        updateDown(1)
        updateScrollbar(1)
        ' Draws the header at once, then every second.
        timerUpdateHeader_Tick(New Object, New EventArgs)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>
    ''' Maps a row index to its PictureBox. Any index outside 0..5 returns picMenu6, so callers must
    ''' keep indexes within 0..6.
    ''' </summary>
    Private Function returnpicMenu(ByVal index As Integer) As PictureBox
        Select Case index
            Case 0
                Return picMenu0
            Case 1
                Return picMenu1
            Case 2
                Return picMenu2
            Case 3
                Return picMenu3
            Case 4
                Return picMenu4
            Case 5
                Return picMenu5
            Case Else
                Return picMenu6
        End Select
    End Function
    ''' <summary>
    ''' Shows the up, down and scrollbar controls only when there are more than seven rows. In that
    ''' case the visible rows narrow by 82 pixels (448 to 366) to leave room for the 75-wide
    ''' scrollbar and a gap. Rows past count are hidden. Example: count 5 shows rows 0..4 at full
    ''' width and hides rows 5 and 6; count 8 shows all seven at 366.
    ''' </summary>
    Public Sub arrangeMenuObjects()
        Dim scrollhandlevisibleflag As Boolean = menus.count > 7
        Dim rowloop As Integer
        Dim rowhi As Integer = menus.count - 1
        If rowhi > 6 Then rowhi = 6
        picButUp.Visible = scrollhandlevisibleflag
        picButDown.Visible = scrollhandlevisibleflag
        picScrollbar.Visible = scrollhandlevisibleflag
        For rowloop = 0 To rowhi
            returnpicMenu(rowloop).Visible = True
            If scrollhandlevisibleflag Then
                returnpicMenu(rowloop).Width = 448 - (75 + 7)
            Else
                returnpicMenu(rowloop).Width = 448
            End If
        Next
        ' This loop does nothing when count is 7 or more.
        For rowloop = menus.count To 6
            returnpicMenu(rowloop).Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Renders Quit into a new bitmap the size of the control with drawiconbutton and assigns it.
    ''' The press handler uses state 2 and the release handler uses state 1.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim bmQuit As Bitmap = New Bitmap(picQuit.Width, picQuit.Height)
        Dim gr As Graphics = Graphics.FromImage(bmQuit)
        drawiconbutton(bmQuit, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        gr.Dispose()
        picQuit.Image = bmQuit
    End Sub
    ''' <summary>
    ''' Same as updateQuitButton, but for Home with its own key text and icon.
    ''' </summary>
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bmHome As Bitmap = New Bitmap(picHome.Width, picHome.Height)
        Dim gr As Graphics = Graphics.FromImage(bmHome)
        drawiconbutton(bmHome, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        gr.Dispose()
        picHome.Image = bmHome
    End Sub

    Private Sub updateUp(ByVal buttonstate As Integer)
        drawmenuarrow(picButUp, True, buttonstate)
    End Sub

    Private Sub updateDown(ByVal buttonstate As Integer)
        drawmenuarrow(picButDown, False, buttonstate)
    End Sub

    ''' <summary>
    ''' Passes toppos and count so the drawn handle matches the scroll position.
    ''' </summary>
    Private Sub updateScrollbar(ByVal buttonstate As Integer)
        drawmenuscrollbar(picScrollbar, bmscrollbar, menus.toppos, menus.count, buttonstate)
    End Sub
    ''' <summary>
    ''' Shared by the rows, Quit and Home. A press on a row's value area, as judged by
    ''' menus.valuetouched, runs MenuActions at once and sets noclickevent so the Click that follows
    ''' does nothing; the row then takes its pressed look. For Quit and Home this handler only
    ''' changes the look, and their action happens on Click.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picHome.MouseDown
        Dim buttonid As Integer = menus.buttonid(sender)
        menus.kickIdleExit(timerIdleExit)
        noclickevent = False
        ' buttonid >= 0 leaves out Quit and Home, and NOITEM is left out as well.
        If buttonid >= 0 And buttonid <> classmenu.NOITEM Then
            If menus.valuetouched(e.X, e.Y, sender, buttonid) Then
                MenuActions()
                noclickevent = True
            End If
            menus.picMenuUpDown(sender, 2)
        ElseIf buttonid = -1 Then
            updateQuitButton(2, picQuit)
        ElseIf buttonid = -2 Then
            updateHomeButton(2, picHome)
        End If
    End Sub
    ''' <summary>
    ''' Restores the released look. The idle timer is stopped and restarted only for rows; Quit and
    ''' Home leave it stopped, because their Click then closes the form.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picHome.MouseUp
        Dim buttonid As Integer = menus.buttonid(sender)
        timerIdleExit.Enabled = False
        If buttonid >= 0 And buttonid <> classmenu.NOITEM Then
            menus.picMenuUpDown(sender, 1)
            menus.kickIdleExit(timerIdleExit)
        ElseIf buttonid = -1 Then
            updateQuitButton(1, picQuit)
        ElseIf buttonid = -2 Then
            updateHomeButton(1, picHome)
        End If
    End Sub
    ''' <summary>
    ''' Turns a click into an action. Quit (-1) quits. Home (-2) quits and adds the homepress flag,
    ''' which MenuActions passes on to the caller. A row selects itself. NOITEM resets curpos to 0
    ''' and skips MenuActions.
    ''' </summary>
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picHome.Click
        If noclickevent Then Exit Sub   'Get out because we already processes a valuetouch so we don;t want to process it again because the click event occured.
        Dim buttonid As Integer = menus.buttonid(sender)
        If buttonid = -1 Then
            menus.action = classmenu.menuaction.quit
        ElseIf buttonid = -2 Then
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        ElseIf buttonid <> classmenu.NOITEM Then
            menus.curpos = buttonid
            menus.action = classmenu.menuaction.selected
        Else
            menus.curpos = 0
            menus.action = classmenu.menuaction.none
        End If
        If buttonid <> classmenu.NOITEM Then MenuActions()
    End Sub
    ''' <summary>
    ''' Also called directly with Nothing or empty arguments to repaint the header at once. It draws
    ''' menus.title into the shared bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Keyboard presses mirror touch. Escape presses Quit and Shift+Escape presses Home, both
    ''' through the MouseDown handler so the button looks pressed. Digits 1..9 move the cursor to
    ''' that row and redraw. The action itself waits for KeyUp. Example: D3 has key code 51, and 51
    ''' - 48 = 3; if that is no more than count, curpos becomes 2.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Auto-repeat sends KeyDown again with the same sender; only the first one is handled
        ' until KeyUp.
        If lastkeydownobject Is sender Then Exit Sub  'It has done the first key press!
        lastkeydownobject = sender
        timerIdleExit.Enabled = False
        showcursor = True
        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Escape
                If e.Shift Then
                    picMenuItems_MouseDown(picHome, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If
            Case System.Windows.Forms.Keys.D1 To System.Windows.Forms.Keys.D9
                If e.KeyCode - 48 <= menus.count Then
                    menus.curpos = e.KeyCode - 1 - 48
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
        End Select
        If menus.action <> classmenu.menuaction.quit Then
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub
    ''' <summary>
    ''' Carries out the key's action. Escape clicks Quit, or Home with Shift. Enter selects the
    ''' current row. Left and Right step the row's value when the row allows it. Up and Down move
    ''' the cursor and scroll. Digits run the selection set in KeyDown. A disabled row ignores
    ''' Enter, Left, Right and digits.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim event_sender As MouseEventArgs = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        lastkeydownobject = Nothing
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If
            Case System.Windows.Forms.Keys.Enter
                If (menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case System.Windows.Forms.Keys.Left
                If (menus.item(menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                End If
            Case System.Windows.Forms.Keys.Right
                If (menus.item(menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                End If
            Case System.Windows.Forms.Keys.Down
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(1)
            Case System.Windows.Forms.Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(1)
            ' Runs the selection that KeyDown made for the same digit, using the same count test.
            Case System.Windows.Forms.Keys.D0 To System.Windows.Forms.Keys.D9
                If e.KeyCode - 48 <= menus.count And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    MenuActions()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Hit test for the scrollbar handle. The track is the bitmap height minus 4; the handle is
    ''' 7/count of the track tall and starts toppos/count of the way down. Example: count 8 and
    ''' toppos 1 give a track of 410, a handle of 358.75, rounded to 359 on assignment, and a top of
    ''' 51.25, rounded to 51, so Y values from 51 to 410 hit the handle.
    ''' </summary>
    Private Function touchedScrollHandle(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        'fraction checks out.
        'top position is fine.
        'use this to find the height of the handle and the position of the top of the scrollarea
        Dim handleheight As Integer
        Dim handletop As Integer
        Dim scrollhandleheight As Single
        Dim scrollareatop As Integer

        scrollhandleheight = 7 / menus.count
        handletop = menus.toppos / menus.count * (bmscrollbar.Height - 4)
        scrollareatop = handletop + 2


        handleheight = scrollhandleheight * (bmscrollbar.Height - 4)
        If e.Y >= handletop And e.Y <= handletop + handleheight Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Gives the grab offset inside the handle, using the same geometry as touchedScrollHandle. It
    ''' is called only after that test has passed for the same event.
    ''' </summary>
    Private Function touchedScrollHoldPos(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer
        'fraction checks out.
        'top position is fine.
        'use this to find the height of the handle and the position of the top of the scrollarea
        Dim handleheight As Integer
        Dim handletop As Integer
        Dim scrollhandleheight As Single
        Dim scrollareatop As Integer

        scrollhandleheight = 7 / menus.count
        handletop = menus.toppos / menus.count * (bmscrollbar.Height - 4)
        scrollareatop = handletop + 2


        handleheight = scrollhandleheight * (bmscrollbar.Height - 4)
        If e.Y >= handletop And e.Y <= handletop + handleheight Then
            Return e.Y - handletop
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when the press is above the handle and 0 otherwise. The caller uses the result as
    ''' a Boolean, where -1 converts to True.
    ''' </summary>
    Private Function touchedScrollHanderAbove(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer
        'fraction checks out.
        'top position is fine.
        'use this to find the height of the handle and the position of the top of the scrollarea
        Dim handleheight As Integer
        Dim handletop As Integer
        Dim scrollhandleheight As Single
        Dim scrollareatop As Integer

        scrollhandleheight = 7 / menus.count
        handletop = menus.toppos / menus.count * (bmscrollbar.Height - 4)
        scrollareatop = handletop + 2
        handleheight = scrollhandleheight * (bmscrollbar.Height - 4)
        If e.Y < handletop Then
            Return -1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns -1 when the press is below the handle's bottom and 0 otherwise; it is read as a
    ''' Boolean like the test above.
    ''' </summary>
    Private Function touchedScrollHanderBelow(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer
        'fraction checks out.
        'top position is fine.
        'use this to find the height of the handle and the position of the top of the scrollarea
        Dim handleheight As Integer
        Dim handletop As Integer
        Dim scrollhandleheight As Single
        Dim scrollareatop As Integer

        scrollhandleheight = 7 / menus.count
        handletop = menus.toppos / menus.count * (bmscrollbar.Height - 4)
        scrollareatop = handletop + 2
        handleheight = scrollhandleheight * (bmscrollbar.Height - 4)
        If e.Y > handletop + handleheight Then
            Return -1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' A press on the handle starts a drag. A press above or below it pages by seven rows, clamped
    ''' to 0 and to count - 7. Example: with count 8 and toppos 0, a press below gives 7, which is
    ''' clamped to 1.
    ''' </summary>
    Private Sub picScrollbar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseDown
        If touchedScrollHandle(e) Then
            updateScrollbar(2)
            scrolldrag = True
            scrolldragholdpos = touchedScrollHoldPos(e)
        ElseIf touchedScrollHanderAbove(e) Then
            menus.toppos -= 7
            If menus.toppos < 0 Then menus.toppos = 0
            updateScrollbar(1)
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        ElseIf touchedScrollHanderBelow(e) Then
            menus.toppos += 7
            If menus.toppos + 7 > menus.count Then menus.toppos = menus.count - 7
            updateScrollbar(1)
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        End If
    End Sub
    ''' <summary>
    ''' While dragging, the handle top follows the pointer minus the grab offset, clamped to the
    ''' track, and is turned back into a row position by newtop / (height - 4) * count, rounded on
    ''' assignment. Example: height 414 and count 8 let newtop reach at most 414 - 359 - 2 = 53, and
    ''' 53 / 410 * 8 ≈ 1.03 gives toppos 1, which is count - 7. The rows redraw only when toppos
    ''' changes.
    ''' </summary>
    Private Sub picScrollbar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseMove
        Dim lastmenutoppos As Integer
        Dim newtop As Integer
        Dim handleheight As Integer
        Dim scrollhandleheight As Single
        If scrolldrag = True Then
            newtop = e.Y - scrolldragholdpos
            If newtop < 2 Then newtop = 2
            scrollhandleheight = 7 / menus.count
            handleheight = scrollhandleheight * (bmscrollbar.Height - 4)
            If newtop + handleheight > picScrollbar.Height - 4 Then newtop = picScrollbar.Height - handleheight - 2
            lastmenutoppos = menus.toppos
            menus.toppos = newtop / (picScrollbar.Height - 4) * menus.count
            If lastmenutoppos <> menus.toppos Then
                If scrolldrag Then
                    updateScrollbar(2)
                Else
                    updateScrollbar(1)
                End If
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any release on the scrollbar ends a drag and restores the released look.
    ''' </summary>
    Private Sub picScrollbar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseUp
        updateScrollbar(1)
        scrolldrag = False
    End Sub
    ''' <summary>
    ''' When the idle time runs out, menus records the idle exit and the form acts as if Home were
    ''' clicked. noclickevent is cleared first so the Click handler is not skipped.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        noclickevent = False
        picMenuItems_Click(picHome, Nothing)
    End Sub
    ''' <summary>
    ''' Scrolls down one row, only when there are more than seven rows, and never past count - 7.
    ''' </summary>
    Private Sub picButDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButDown.MouseDown
        updateDown(2)
        If menus.count > 7 Then
            If menus.toppos < menus.count - 7 Then
                menus.toppos += 1
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(1)
            End If
        End If
    End Sub
    Private Sub picButDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButDown.MouseUp
        updateDown(1)
    End Sub
    ''' <summary>
    ''' Scrolls up one row, only when there are more than seven rows, and never above 0.
    ''' </summary>
    Private Sub picButUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButUp.MouseDown
        updateUp(2)
        If menus.count > 7 Then
            If menus.toppos > 0 Then
                menus.toppos -= 1
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(1)
            End If
        End If
    End Sub
    Private Sub picButUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButUp.MouseUp
        updateUp(1)
    End Sub
    '
    '
    'embedded/hidden menus; this sub handles the presets.
    '
    '
    Sub setlimits()
        ' Shows the method's limits in a list, each labelled by lang.values(87 + parameter), and
        ' repeats until the list returns quit. Option A adds a new limit with the reading
        ' parameter and lower and upper both 0, then opens it in
        ' frmMenuSetupMethodItemAdvancedLimit. Choosing an entry opens that existing limit
        ' instead. Adding is disabled once two limits exist.
        Dim menunumber As Integer
        Dim newlimit As Boolean
        Dim limit As classmethods.classmethod.classlimits.classlimititem

        Do
            alist.action = classalist.actionresult.none
            alist.items.Clear()
            For f = 0 To methodtoedit.limits.items.Count - 1
                alist.items.Add(New classalist.classitem(lang.values(87 + CInt(methodtoedit.limits.items(f).parameter)), buttoncolouropt, 0))
            Next
            alist.title = lang.names(54)  'This is the Limits title per the menu item setting up the submenu.
            alist.curpos = 0
            alist.allowhold = 0
            alist.optAsetup(lang.values(35), 21, "N", True)
            alist.optBsetup("", 0, "", True)
            If methodtoedit.limits.items.Count >= 2 Then alist.optAenabled = False
            alist.showoptdialog("", "", False, False)

            ' The limit editor opens only for a real entry (curpos >= 0) or for option A.
            If (alist.action = classalist.actionresult.selected And alist.curpos >= 0) Or alist.action = classalist.actionresult.optA Then
                newlimit = False
                If alist.action = classalist.actionresult.optA Then
                    limit = New classmethods.classmethod.classlimits.classlimititem
                    limit.parameter = classmethods.classmethod.classlimits.parameters.reading
                    limit.lower = 0
                    limit.upper = 0
                    methodtoedit.limits.items.Add(limit)
                    menunumber = methodtoedit.limits.items.Count - 1
                    newlimit = True
                Else
                    menunumber = alist.curpos
                End If
                ' The limit editor receives the chosen item through limittoedit, and this code
                ' reads limittoeditdelete back once it closes.
                frmMenuSetupMethodItemAdvancedLimit.limittoedit = methodtoedit.limits.items(menunumber)
                frmMenuSetupMethodItemAdvancedLimit.ShowDialog()
                ' On an idle exit, a limit added in this pass whose lower is not below its upper
                ' is marked for deletion. A new limit left at lower 0 and upper 0 is therefore
                ' dropped.
                If (menus.quittomeasurementdisplay And classmenu.enumquittomeasdisplay.idleexit) And newlimit Then
                    If methodtoedit.limits.items(menunumber).lower >= methodtoedit.limits.items(menunumber).upper Then
                        frmMenuSetupMethodItemAdvancedLimit.limittoeditdelete = True
                    End If
                End If
                If frmMenuSetupMethodItemAdvancedLimit.limittoeditdelete Then
                    methodtoedit.limits.items.Remove(methodtoedit.limits.items(menunumber))
                End If
                ' Any quit-to-display flag ends the loop. Otherwise the action is set to selected
                ' so the loop shows the updated list again.
                If menus.quittomeasurementdisplay Then
                    alist.action = classalist.actionresult.quit
                Else
                    alist.action = classalist.actionresult.selected
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit
        ' Clears the list's action so a stale quit does not reach the next list dialog.
        alist.action = classalist.actionresult.none
    End Sub
    ''' <summary>
    ''' Lets the user choose one of three stability modes, clears the values when the mode changes,
    ''' then asks for the values the new mode needs. Leaving any of these dialogs puts back all four
    ''' fields saved at the start, so a cancelled edit leaves stability exactly as it was.
    ''' </summary>
    Sub setstability()
        'Define some local variables. Define stabilityRestore so we can store the current value of the stabilty settings and revert to them if in the menu we decide they don't actually want to change any values.
        'Define process_OK, so that we can terminate the sequence of dialogs wihin the routine.
        Dim process_OK As Boolean = True
        Dim stabilitymoderestore As New classmethods.classmethod.classstability
        Dim stabilitymodemenus() As String
        stabilitymodemenus = (lang.values(127) & "," & lang.values(128) & "," & lang.values(44)).Split(CChar(","))  'Define an arry to pass through to the auto menu list handling subroutine.
        stabilitymoderestore.mode = methodtoedit.stability.mode
        stabilitymoderestore.value = methodtoedit.stability.value
        stabilitymoderestore.parameter = methodtoedit.stability.parameter
        stabilitymoderestore.noof = methodtoedit.stability.noof

        'Display the selection of 3 modes: Secs, Celcius or None. 1=secs, 2=cels, 0=none.
        alist.autolistfromarray(methodtoedit.stability.mode, lang.names(53), stabilitymodemenus, False, True)
        If alist.action = classalist.actionresult.quit Then process_OK = False 'The dialog saying you can't switch mode as it will reset the values was displayed. Invalid transition to a mode but displayed within the menus on the display.
        If process_OK Then
            If Not (methodtoedit.stability.mode = stabilitymoderestore.mode) Then 'Reset the stability values when changing mode.
                methodtoedit.stability.value = 0
                methodtoedit.stability.parameter = 0
                methodtoedit.stability.noof = 2 '2 readings default.
            End If
            If methodtoedit.stability.mode = 1 Then  'Edit the stability values when mode is secs. No of of value set a default to one.
                ' Mode 1 asks for one whole value from 1 to 9999. The prompt is lang.values(42)
                ' with its first letter made upper case and a colon added.
                numin.showdialoglimitedrange(lang.names(53), lang.values(42).Substring(0, 1).ToUpper & lang.values(42).Substring(1) & ":", methodtoedit.stability.value, 12, "", False, False, False, 1, 9999, False)
                If numin.action = classnumin.actionresults.entered Then
                    methodtoedit.stability.value = numin.value
                Else
                    process_OK = False
                End If
            ElseIf methodtoedit.stability.mode = 2 Then 'Edit the stability values whem mode selected is Celcious. I need to query 2 values which are used during operation. Value and number of values.
                ' Mode 2 asks for value in 0.01..5 and then noof in 1..120. Quitting either dialog
                ' reverts the whole change.
                numin.showdialoglimitedrange(lang.names(22), lang.names(68) & ":", methodtoedit.stability.value, 128, "", True, False, False, 0.01, 5, False)
                If numin.action = classnumin.actionresults.entered Then
                    numin.showdialoglimitedrange(lang.names(22), lang.names(237), methodtoedit.stability.noof, 128, "", False, False, False, 1, 120, False)
                    If numin.action = classnumin.actionresults.quit Then process_OK = False
                Else
                    process_OK = False
                End If
            End If
            ' parameter is restored as well even though no dialog here edits it, because a mode
            ' change set it to 0.
            If Not process_OK Then
                methodtoedit.stability.mode = stabilitymoderestore.mode
                methodtoedit.stability.value = stabilitymoderestore.value
                methodtoedit.stability.parameter = stabilitymoderestore.parameter
                methodtoedit.stability.noof = stabilitymoderestore.noof
            End If
        End If
    End Sub
End Class
