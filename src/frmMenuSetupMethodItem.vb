''' <summary>
''' Lets the user edit the shared methodtoedit record through a menu of up to seven rows. The rows
''' live in the shared menus object, are drawn onto picture boxes, and respond to mouse, touch, keys
''' and an idle timer. Load builds the items, lays out the controls and copies the method into
''' backupmethod. Every input handler leads into MenuActions: a select opens a list or number
''' dialog, left/right steps a value, and a quit compares the method against backupmethod, clears
''' results, copies changed settings into methods.items(1) and closes the form with OK.
''' UpdateMenuValues must follow any change so the row texts match methodtoedit, and a timer redraws
''' the header once a second. Zero and span methods get only the first two rows.
''' </summary>
Public Class frmMenuSetupMethodItem
    ''' <summary>
    ''' Passed on to the advanced form. Together with the SETUP right and the cfr protection level,
    ''' it also decides whether UpdateMenuValues marks rows by the method's active state.
    ''' </summary>
    Public allowdelete As Boolean
    ''' <summary>
    ''' Set when the advanced form reports a deletion. The form then closes with OK, and mouse-up no
    ''' longer redraws menu rows.
    ''' </summary>
    Public deletemethod As Boolean = False
    Private presetmenuindex As Integer = 64
    Public allowadvanced As Boolean = True
    ''' <summary>
    ''' Any value above TITLETYPE_MODE makes the title the method name prefixed by lang.names(138),
    ''' instead of lang.titles(35).
    ''' </summary>
    Public titletype As Byte
    Public Const TITLETYPE_MODE As Byte = 0
    Public Const TITLETYPE_METHODNAME As Byte = 1
    Public Const TITLETYPE_METHODNAMEMEASUREDISPLAY As Byte = 2
    Public buttonheld As Boolean
    ''' <summary>
    ''' Snapshot of methodtoedit taken at load. The quit path compares against it to decide whether
    ''' results are cleared and settings copied.
    ''' </summary>
    Dim backupmethod As New classmethods.classmethod
    ''' <summary>
    ''' Key code of the last KeyDown. KeyUp ignores any other key, so a release with no matching
    ''' press does nothing.
    ''' </summary>
    Dim keypresseddown As Keys
    ''' <summary>
    ''' Sender of the last KeyDown, cleared on KeyUp and in MenuActions. While it matches, further
    ''' KeyDown events are ignored, which blocks key auto-repeat.
    ''' </summary>
    Dim lastkeydownobject As Object = Nothing

    ''' <summary>
    ''' Set when MouseDown has already run MenuActions for a value touch, so the Click from the same
    ''' press does not run it again.
    ''' </summary>
    Private noclickevent As Boolean

    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Row picture boxes in item order, so a position in this list equals the menu item index and
    ''' the box's Tag.
    ''' </summary>
    Private picMenuItems As New List(Of PictureBox)
    Private backupmenus As New classmenu ' used to store the menu settings when entering a menu so it can restore the settings when exiting back to that menu
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT) ' holds the image for the header

    ''' <summary>
    ''' Reads menus.action and the current row, applies the change to methodtoedit, then refreshes
    ''' the row texts and the header. The quit check comes last, so it also sees a quit flag set
    ''' earlier by a home press.
    ''' </summary>
    Private Sub MenuActions()
        ' Timers stop while dialogs may be open, so no header redraw or idle exit fires underneath
        ' them; both action branches restart the header timer.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        lastkeydownobject = Nothing

        ' Snapshot taken before any list, number or advanced dialog opens, since those can use the
        ' same shared menus object; the select branch restores it afterwards.
        menus.backupto(backupmenus)

        '-----------------------------------------------
        '---------- MENU ITEM SELECTED - THEN ACTION SELECTED
        If menus.action = classmenu.menuaction.selected Then
            ' Rows are matched by their label text, so these cases must stay in step with the
            ' labels set in SetupMenuItems.
            Select Case menus.item(menus.curpos).name

                Case lang.names(50) : selectscale()
                Case lang.names(51) : selecttc()

                Case lang.names(329) ' tube length
                    Dim index As Integer
                    Dim tubelist As String = "100mm,200mm"
                    ' The list is built from the current length, compared after rounding to whole
                    ' millimetres. 100 and 200 preselect their own entries, any other positive
                    ' length is added as a third entry and preselected, and zero preselects the
                    ' last entry. For example, 150 gives 100mm, 200mm, 150mm, lang.values(76),
                    ' lang.values(157) with index 2.
                    If methodtoedit.tubelength.ToString("0") = "100" Then
                        index = 0
                    ElseIf methodtoedit.tubelength.ToString("0") = "200" Then
                        index = 1
                    ElseIf CInt(methodtoedit.tubelength.ToString("0")) > 0 Then
                        tubelist &= "," & methodtoedit.tubelength.ToString("0") & "mm"
                        index = 2
                    Else ' = 0
                        index = 3
                    End If
                    tubelist &= "," & lang.values(76)
                    tubelist &= "," & lang.values(157)
                    Dim tubearray() As String = tubelist.Split(",")
                    alist.autolistfromarray(index, lang.names(329), tubearray, False, True, False)
                    If alist.action = classalist.actionresult.selected Then
                        If index = 0 Then
                            methodtoedit.tubelength = 100
                        ElseIf index = 1 Then
                            methodtoedit.tubelength = 200
                        Else
                            ' The picked text is read through alist.curpos. The lang.values(157)
                            ' entry sets the length to zero, while lang.values(76) opens a number
                            ' entry limited to 1..250 mm and keeps the old length unless a value
                            ' is entered.
                            If tubearray(alist.curpos) = lang.values(157) Then
                                methodtoedit.tubelength = 0
                            ElseIf tubearray(alist.curpos) = lang.values(76) Then
                                numin.showdialoglimitedrange(lang.names(329) & " (mm)", lang.names(101), methodtoedit.tubelength, 3, "", False, False, False, 1, 250, False)
                                If numin.action = classnumin.actionresults.entered Then methodtoedit.tubelength = numin.value
                            End If
                        End If
                    End If
                Case lang.names(52) : selectsettemp()

                Case lang.names(234) : selectfilter()
                Case lang.names(235) : selectscans()

                Case lang.names(176)
                    alist.autolist(methodtoedit.range, lang.names(176), 90, 7)

                Case lang.names(170) ' advanced 
                    ' The advanced form gets the same delete permission. If it reports a deletion,
                    ' setting DialogResult closes this form with OK once the handler returns.
                    frmMenuSetupMethodItemAdvanced.allowdelete = allowdelete
                    frmMenuSetupMethodItemAdvanced.ShowDialog()
                    If frmMenuSetupMethodItemAdvanced.deletemethod Then
                        deletemethod = True
                        DialogResult = Windows.Forms.DialogResult.OK
                    End If
            End Select

            ' Clears the action so the quit check below does not fire from this selection. It then
            ' restores the menu state the dialogs may have overwritten, before the rows and header
            ' are redrawn.
            menus.action = classmenu.menuaction.none
            menus.restorefrom(backupmenus)
            UpdateMenuValues()
            menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            ' Called directly so the header is redrawn at once, rather than up to a second later
            ' by the timer.
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True

            '-----------------------------------------------
            '---------- MENU ITEM LEFT/RIGHT
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            Dim index As Integer
            Select Case menus.item(menus.curpos).name

                Case lang.names(50) 'scale
                    ' Scales are stepped by their position in scales.items, and the name at the
                    ' new position is stored, so the order of scales.items is the stepping order.
                    index = scales.findindex(methodtoedit.scale, True)
                    If methodtoedit.name <> "span" Then
                        menus.togglesetting(index, 0, scales.items.Count - 1, menus.action)
                    Else
                        menus.togglesetting(index, 0, 1, menus.action)
                    End If
                    methodtoedit.scale = scales.items(index).name

                Case lang.names(51) 'sample tc
                    ' Stepped the same way as the scale row, over the positions in tcs.items.
                    index = tcs.findindex(methodtoedit.tc)
                    If methodtoedit.name <> "span" Then
                        menus.togglesetting(index, 0, tcs.items.Count - 1, menus.action)
                    Else
                        menus.togglesetting(index, 0, 2, menus.action)
                    End If
                    methodtoedit.tc = tcs.items(index).name

                Case lang.names(329) ' tube length 
                    ' Left/right only toggle between 100 and 200 mm. Any other length, including
                    ' zero, jumps to 100 on left and 200 on right.
                    If methodtoedit.tubelength.ToString("0") = "100" Then
                        methodtoedit.tubelength = 200
                    ElseIf methodtoedit.tubelength.ToString("0") = "200" Then
                        methodtoedit.tubelength = 100
                    Else
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.tubelength = 100
                        Else
                            methodtoedit.tubelength = 200
                        End If
                    End If

                Case lang.names(52) ' cell temp
                    ' An off-grid temperature snaps to the multiple of 5 below (left) or above
                    ' (right); an on-grid one moves by 5. For example, 23 gives 20 or 25, and 25
                    ' gives 20 or 30.
                    If (methodtoedit.settemp Mod 5) > 0 Then
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.settemp = Int(methodtoedit.settemp / 5) * 5
                        Else
                            methodtoedit.settemp = (Int(methodtoedit.settemp / 5) * 5) + 5
                        End If
                    Else
                        If menus.action And classmenu.menuaction.left Then
                            methodtoedit.settemp = methodtoedit.settemp - 5
                        Else
                            methodtoedit.settemp = methodtoedit.settemp + 5
                        End If
                    End If
                    ' Clamped after the step to the service control range, the same limits that
                    ' bound the typed entry in selectsettemp.
                    If methodtoedit.settemp < config.service.mincontroltemp Then
                        methodtoedit.settemp = config.service.mincontroltemp
                    ElseIf methodtoedit.settemp > config.service.maxcontroltemp Then
                        methodtoedit.settemp = config.service.maxcontroltemp
                    End If

                Case lang.names(234) ' filter
                    Dim filters() As String = digipol.filters.available
                    ' An unknown wavelength starts from the first filter. Left moves to the next
                    ' entry in the available list and right to the previous, clamped at both ends;
                    ' with three filters at index 2, a further left keeps index 2.
                    If Not digipol.filters.searchwavelength(methodtoedit.wavelength, index) Then index = 0
                    If menus.action And classmenu.menuaction.left Then
                        index += 1
                    Else
                        index -= 1
                    End If
                    If index < 0 Then
                        index = 0
                    ElseIf index > filters.Length - 1 Then
                        index = filters.Length - 1
                    End If
                    methodtoedit.wavelength = filters(index)

                Case lang.names(235) ' scans
                    ' The scan count steps by one and is held between 1 and 10, the same range
                    ' selectscans offers.
                    If menus.action And classmenu.menuaction.left Then
                        methodtoedit.scans -= 1
                    Else
                        methodtoedit.scans += 1
                    End If
                    If methodtoedit.scans < 1 Then
                        methodtoedit.scans = 1
                    ElseIf methodtoedit.scans > 10 Then
                        methodtoedit.scans = 10
                    End If
            End Select
            ' Left/right open no dialog, so the menu state is not restored here; only the row
            ' texts and the header are refreshed.
            UpdateMenuValues()
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True

        End If

        '-----------------------------------------------
        '---------- MENU ITEM QUIT - CHECK IF METHOD CHANGED
        If True = (menus.action = classmenu.menuaction.quit) _
        Or menus.quittomeasurementdisplay Then

            ' Reached on quit, or when a return to the measurement display is pending from a home
            ' press or idle exit. Any difference from the load snapshot discards the current
            ' result and resets the statistics count.
            If methodtoedit.different(backupmethod, False, True) Then
                modpolarimeter.result.clear()
                optics.statresults.count = 0
                ' When usemethods is 0 and the edited method is the selected one, its scale, tc
                ' and both resolution values are copied into methods.items(1) and saved. A method
                ' named normal also pushes its resolution values there.
                If methods.usemethods = 0 And methods.selected = methods.findindex(methodtoedit.name) Then
                    methods.items(1).scale = methodtoedit.scale
                    methods.items(1).tc = methodtoedit.tc
                    methods.items(1).resol = methodtoedit.resol
                    methods.items(1).resoltemp = methodtoedit.resoltemp
                    methods.items(1).save(False)
                End If
                If methodtoedit.name = "normal" Then
                    methods.items(1).resol = methodtoedit.resol
                    methods.items(1).resoltemp = methodtoedit.resoltemp
                    methods.items(1).save(False)
                End If
            End If
            ' Runs on every quit, changed or not, before the action is forced to quit and the form
            ' closes with OK.
            setupzerospanmethods()
            menus.action = classmenu.menuaction.quit
            DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub

    ''' <summary>
    ''' Fills the rows from the language table. With init set, the shared menu is cleared first,
    ''' which frmMenu_Load does on each open. Zero and span methods cut the count to two, so only
    ''' the scale and tc rows are shown.
    ''' </summary>
    Public Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        If init Then menus.clear()
        menus.title = lang.titles(35)
        If titletype > 0 Then menus.title = lang.names(138) & methodtoedit.name
        menus.item(0).setup(lang.names(50), 3, "", 0)
        menus.item(1).setup(lang.names(51), 3, "", 0)
        menus.item(2).setup(lang.names(329), 3, "", 0)
        menus.item(3).setup(lang.names(52), 3, "", 0)
        menus.item(4).setup(lang.names(234), 3, "", 0)
        menus.item(5).setup(lang.names(235), 3, "", 0)
        menus.item(6).setup(lang.names(170), 0, "", 0)

        menus.count = 7

        If methodtoedit.name = "zero" Or methodtoedit.name = "span" Then
            menus.count = 2
        End If
        UpdateMenuValues()
    End Sub

    ''' <summary>
    ''' Rewrites each row's value text from methodtoedit. It must run after any change so the rows
    ''' drawn by drawbuttons match the method.
    ''' </summary>
    Public Sub UpdateMenuValues()
        menus.item(0).value = methodtoedit.scale
        menus.item(1).value = methodtoedit.tc
        ' A zero length shows the same lang.values(157) text the tube list uses to choose zero.
        ' Otherwise the length is rounded to whole millimetres, so 200 shows 200mm.
        If methodtoedit.tubelength.ToString = "0" Then
            menus.item(2).value = lang.values(157)
        Else
            menus.item(2).value = methodtoedit.tubelength.ToString("0") & "mm"
        End If
        ' A set temperature of 0 shows lang.names(131) instead of a number. Other values show one
        ' decimal, so 25 shows 25.0 °C.
        If methodtoedit.settemp = 0 Then
            menus.item(3).value = lang.names(131)
        Else
            menus.item(3).value = methodtoedit.settemp.ToString("0.0") & " °C"
        End If
        menus.item(4).value = methodtoedit.wavelength.ToString & " nm"
        menus.item(5).value = methodtoedit.scans.ToString

        ' Only when deletion is allowed, the user has the SETUP right and protection is cfr: bit 4
        ' of each row's flags is set when the method's active value is 0 and cleared otherwise.
        ' The loop stops at count - 2, so the last row is left alone. With seven rows that spares
        ' the advanced row; with two rows only row 0 is touched.
        If allowdelete _
        AndAlso (users.loggedinuser.rights And classusers.enumrights.SETUP) <> 0 _
        AndAlso users.protectionlevel = classusers.protectionlevels.cfr Then
            For i As Integer = 0 To menus.count - 2
                If methodtoedit.active = 0 Then
                    menus.item(i).flags = menus.item(i).flags Or 4
                Else
                    menus.item(i).flags = menus.item(i).flags And Not 4
                End If
            Next
        End If
    End Sub

    Friend WithEvents picHeader As New PictureBox
    Friend WithEvents picQuit As New PictureBox
    Friend WithEvents picHome As New PictureBox
    Friend WithEvents picSeparator As New PictureBox
    Friend WithEvents picMenu0 As New PictureBox
    Friend WithEvents picMenu1 As New PictureBox
    Friend WithEvents picMenu2 As New PictureBox
    Friend WithEvents picMenu3 As New PictureBox
    Friend WithEvents picMenu4 As New PictureBox
    Friend WithEvents picMenu5 As New PictureBox
    Friend WithEvents picMenu6 As New PictureBox

    ' handles closing the form - unload doesn't happen when when form is not in a 'form frame'
    Private Sub frmMenuSetupMethodItem_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Both timers stop so no tick reaches the form after it has closed.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    ' load menu form
    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Order matters: the items must exist before SetupForm hides extra rows and draws them,
        ' and the method snapshot is taken before any edit can happen.
        lastkeydownobject = Nothing
        SetupMenuItems(True)
        SetupForm()
        methodtoedit.copycontents(backupmethod)
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ' setup form
    Public Sub SetupForm()
        ' Rows are 76 high and placed 84 apart from y 94, so row 6 sits at 94 + 6 × 84 = 598. Each
        ' row's Tag is its item index, and quit and home take -1 and -2, the ids the mouse
        ' handlers test.
        Dim i As Integer
        ' position the 'separator' line
        picSeparator.Location = New System.Drawing.Point(0, 696)
        picSeparator.Size = New System.Drawing.Size(480, 4)

        ' setup the 'quit' and 'home' buttons
        picQuit.Location = New System.Drawing.Point(16, 708)
        picQuit.Size = New System.Drawing.Size(216, 76)
        picQuit.Tag = -1
        picHome.Location = New System.Drawing.Point(248, 708)
        picHome.Size = New System.Drawing.Size(216, 76)
        picHome.Tag = -2

        picHeader.Location = New System.Drawing.Point(0, 0)
        picHeader.Size = New System.Drawing.Size(480, 78)

        picMenu0.Location = New System.Drawing.Point(16, 94)
        picMenu0.Size = New System.Drawing.Size(448, 76)
        picMenu0.Tag = 0
        picMenu1.Location = New System.Drawing.Point(16, 178)
        picMenu1.Size = New System.Drawing.Size(448, 76)
        picMenu1.Tag = 1
        picMenu2.Location = New System.Drawing.Point(16, 262)
        picMenu2.Size = New System.Drawing.Size(448, 76)
        picMenu2.Tag = 2
        picMenu3.Location = New System.Drawing.Point(16, 346)
        picMenu3.Size = New System.Drawing.Size(448, 76)
        picMenu3.Tag = 3
        picMenu4.Location = New System.Drawing.Point(16, 430)
        picMenu4.Size = New System.Drawing.Size(448, 76)
        picMenu4.Tag = 4
        picMenu5.Location = New System.Drawing.Point(16, 514)
        picMenu5.Size = New System.Drawing.Size(448, 76)
        picMenu5.Tag = 5
        picMenu6.Location = New System.Drawing.Point(16, 598)
        picMenu6.Size = New System.Drawing.Size(448, 76)
        picMenu6.Tag = 6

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

        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        picMenuItems.Clear()
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)
        picMenuItems.Add(picMenu4)
        picMenuItems.Add(picMenu5)
        picMenuItems.Add(picMenu6)
        ' Rows at or beyond menus.count are hidden, so zero and span methods show two rows.
        For i = 0 To picMenuItems.Count - 1
            picMenuItems(i).Visible = i < menus.count
        Next
        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        ' The header is drawn once now, then refreshed every second by the timer.
        timerUpdateHeader_Tick(New Object, New EventArgs)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    ' used to draw quit button
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        ' Draws into a fresh bitmap and disposes the previous image before replacing it, so
        ' repeated presses do not pile up bitmaps.
        Dim buttonleft As Bitmap = New Bitmap(picQuit.Width, picQuit.Height)
        Dim g = drawing.Graphics.FromImage(buttonleft)
        drawiconbutton(buttonleft, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        g.Dispose()
        If picQuit.Image IsNot Nothing Then picQuit.Image.Dispose()
        picQuit.Image = buttonleft
    End Sub

    ' used to draw home button
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        ' Same drawing and disposal as the quit button, with the home icon.
        Dim buttonright As Bitmap = New Bitmap(picHome.Width, picHome.Height)
        Dim g = drawing.Graphics.FromImage(buttonright)
        drawiconbutton(buttonright, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        g.Dispose()
        If picHome.Image IsNot Nothing Then picHome.Image.Dispose()
        picHome.Image = buttonright
    End Sub

    ' The list choices of the items that left/right also step; the span method keeps to the
    ' first two scales and three compensations there too.
    Private Sub selectscale()
        Dim index As Integer = scales.findindex(methodtoedit.scale, True)
        Dim names As New List(Of String)
        For Each item As scales.classscaleitem In scales.items
            names.Add(item.name)
        Next
        If methodtoedit.name = "span" Then names.RemoveRange(2, names.Count - 2)
        alist.autolistfromarray(index, lang.names(50), names.ToArray, False, True, False)
        ' The chosen index maps back to a name in the same, possibly trimmed, list.
        If alist.action = classalist.actionresult.selected Then methodtoedit.scale = names(index)
    End Sub

    Private Sub selecttc()
        Dim index As Integer = tcs.findindex(methodtoedit.tc)
        Dim names As New List(Of String)
        For Each item As tcs.classtcitem In tcs.items
            names.Add(item.name)
        Next
        If methodtoedit.name = "span" Then names.RemoveRange(3, names.Count - 3)
        alist.autolistfromarray(index, lang.names(51), names.ToArray, False, True, False)
        If alist.action = classalist.actionresult.selected Then methodtoedit.tc = names(index)
    End Sub

    Private Sub selectsettemp()
        ' Number entry bounded by the service minimum and maximum control temperatures, the same
        ' limits the left/right step clamps to. The value is kept only if entered.
        numin.showdialoglimitedrange(lang.names(52) & " (°C)", lang.names(52), methodtoedit.settemp, 34, "", True, True, False, config.service.mincontroltemp, config.service.maxcontroltemp, True)
        If numin.action = classnumin.actionresults.entered Then methodtoedit.settemp = CSng(numin.value)
    End Sub

    Private Sub selectfilter()
        Dim filters() As String = digipol.filters.available
        Dim index As Integer
        ' An unknown wavelength preselects the first filter, as the left/right step does.
        If Not digipol.filters.searchwavelength(methodtoedit.wavelength, index) Then index = 0
        alist.autolistfromarray(index, lang.names(234), filters, False, True, False)
        If alist.action = classalist.actionresult.selected Then methodtoedit.wavelength = filters(index)
    End Sub

    Private Sub selectscans()
        ' Scan counts 1..10 map to list positions 0..9, so 4 scans preselects index 3.
        Dim index As Integer = methodtoedit.scans - 1
        alist.autolistfromarray(index, lang.names(235), New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"}, False, True, False)
        If alist.action = classalist.actionresult.selected Then methodtoedit.scans = index + 1
    End Sub

    ' picture box down, mouse, touch or stylus movement
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picQuit.MouseDown, picHome.MouseDown
        ' Every press restarts the idle timer. A touch on a row's value area acts at once through
        ' MenuActions and sets noclickevent. Otherwise the row, quit or home button is only drawn
        ' pressed (state 2), and the action waits for Click.
        Dim id As Integer = menus.buttonid(sender)
        menus.kickIdleExit(timerIdleExit)
        noclickevent = False
        If id >= 0 And id <> classmenu.NOITEM Then
            If menus.valuetouched(e.X, e.Y, sender, id) Then
                MenuActions()
                noclickevent = True
            End If
            menus.picMenuUpDown(sender, 2)
        ElseIf id = -1 Then
            updateQuitButton(2, picQuit)
        ElseIf id = -2 Then
            updateHomeButton(2, picHome)
        End If
    End Sub

    ' picture box released, mouse, touch or stylus movement
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picQuit.MouseUp, picHome.MouseUp
        Dim id As Integer = menus.buttonid(sender)
        ' For rows, the idle timer restarts after the row is drawn released (state 1). While a
        ' deletion is pending, neither happens because the form is closing.
        timerIdleExit.Enabled = False

        If id >= 0 And id <> classmenu.NOITEM And Not deletemethod Then
            menus.picMenuUpDown(sender, 1)
            menus.kickIdleExit(timerIdleExit)
        ElseIf id = -1 Then
            updateQuitButton(1, picQuit)
        ElseIf id = -2 Then
            updateHomeButton(1, picHome)
        End If
    End Sub

    ' picture box 'clicked' - touched and released
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picQuit.Click, picHome.Click
        ' Skipped when MouseDown has already handled this press.
        If noclickevent Then Exit Sub
        Dim id As Integer = menus.buttonid(sender)

        ' Home is a quit plus the homepress bit added to quittomeasurementdisplay, which the quit
        ' check in MenuActions also honours. A row click selects that row. A touch that resolves
        ' to NOITEM resets the position and runs nothing.
        If id = -1 Then
            menus.action = classmenu.menuaction.quit
        ElseIf id = -2 Then
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        ElseIf id <> classmenu.NOITEM Then
            menus.curpos = id
            menus.action = classmenu.menuaction.selected
        Else
            menus.curpos = 0
            menus.action = classmenu.menuaction.none
        End If
        If id <> classmenu.NOITEM Then MenuActions()
    End Sub

    ' draws the title / header of the form
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the shared header bitmap with the current title and reassigns it, so the picture
        ' box shows the new drawing.
        colourandconnect.drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ' keyboard down
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender

        timerIdleExit.Enabled = False
        ' Any key press switches showcursor on.
        showcursor = True
        keypresseddown = e.KeyCode

        Select Case e.KeyCode
            Case Keys.Escape
                ' Escape only draws quit (home with Shift) as pressed here; the quit itself runs
                ' on KeyUp.
                If e.Shift Then
                    picMenuItems_MouseDown(picHome, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If

            Case Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' Digits 1..9 preselect rows 0..8 if that row exists; with seven rows, key 3
                ' passes 3 <= 7 and sets curpos 2. The action runs on KeyUp.
                If e.KeyCode - Keys.D0 <= menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

        End Select
        ' The idle timer restarts unless a quit is under way.
        If menus.action <> classmenu.menuaction.quit Then menus.kickIdleExit(timerIdleExit)
    End Sub

    ' keyboard up
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim fakeE As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        lastkeydownobject = Nothing
        menus.kickIdleExit(timerIdleExit)
        ' Only the release of the key pressed last is handled.
        If e.KeyCode <> keypresseddown Then Exit Sub

        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If

            Case Keys.Enter ' OK or tick
                ' Enter, left and right are ignored on a row flagged disabled, and left and right
                ' also need FLAG_LEFTRIGHT on the row.
                If (menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then ' not disabled
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If

            Case Keys.Left
                If (menus.item(menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

            Case Keys.Right
                If (menus.item(menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

            ' Up and down only move the highlighted row; the method itself does not change.
            Case Keys.Down
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9 ' Numbers "0" to "9"
                ' Runs MenuActions with the selection and position that KeyDown set for this
                ' digit.
                If e.KeyCode - Keys.D0 <= menus.count And Not ((menus.item(menus.curpos).flags And classmenu.FLAG_DISABLED) <> 0) Then
                    MenuActions()
                End If

        End Select
    End Sub

    ' idle exit timer expired
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' noclickevent is cleared so the simulated home click is not swallowed. An idle timeout
        ' therefore acts like a home press: a quit with a return to the measurement display.
        menus.actionIdleExit(timerIdleExit)
        noclickevent = False
        picMenuItems_Click(picHome, Nothing)
    End Sub

End Class
