' Provides the service-settings menu: it fills the shared globals.menus with nine entries, draws
' them onto seven picture-box slots with a scrollbar, and routes taps, long holds and keypad
' presses into MenuActions. MenuActions opens list, number or text dialogs for the selected entry,
' writes the results into configuration objects and saves them. Before the dialogs it snapshots
' globals.menus into backupmenus, and afterwards it restores, rebuilds and redraws the menu.
' Holding buttons, or typing digits after a '9' key, fills a four-character buffer; when the
' buffer matches HIDDENMENUPASSWORD, the instrument-details form opens. checkpresetsetup detects a
' preset and setpresetsetup applies one. The packing preset also resets configuration, makes a
' factory backup and can close every modal form.
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.Win32


Public Class frmMenuServiceSettings

    ''' <summary>
    ''' The rolling hidden-entry buffer is compared against this constant; when they match,
    ''' frmMenuServiceSettingsInstr is shown.
    ''' </summary>
    Private Const HIDDENMENUPASSWORD As String = "9418"
    ''' <summary>
    ''' Rolling buffer of hidden-entry digits, kept to at most four characters. It is cleared after
    ''' a menu selection, on any mismatch in keypad mode, and when a non-digit key is released.
    ''' </summary>
    Private hiddenmenuentered As String = ""
    ''' <summary>
    ''' Set by a keypad '9' key-down. While it is true, digit key-downs are added to
    ''' hiddenmenuentered instead of selecting menu items.
    ''' </summary>
    Private hiddenmenuswitch As Boolean = False

    ''' <summary>
    ''' Enabled on each mouse-down and on digit key-downs; Load sets its interval to 2000 ms. If it
    ''' ticks before the button is released, the press counts as a hold.
    ''' </summary>
    Private WithEvents timerButtonHeld As New Timer
    ''' <summary>
    ''' The picture box the hold timer acts on. It is set by MouseDown and by the digit keys.
    ''' </summary>
    Private buttonheldobject As Object
    ''' <summary>
    ''' Blocks repeated KeyDown events from the same sender until KeyUp or MenuActions clears it.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing

    ''' <summary>
    ''' Indexed by the PRESETSETUP_* values that checkpresetsetup returns, so the order of the names
    ''' must match those constants.
    ''' </summary>
    Private setupnames As String() = {"pre-calibration", "packing cond.", "unknown"}
    Private Const PRESETSETUP_PRECALIB As Byte = 0
    Private Const PRESETSETUP_PACKING As Byte = 1
    Private Const PRESETSETUP_UNKNOWN As Byte = 2

    ''' <summary>
    ''' Set when a press has already been handled by MouseDown, a hold or the hidden-code path. The
    ''' Click and digit KeyUp handlers check it so MenuActions does not run a second time for the
    ''' same press.
    ''' </summary>
    Private noclickevent As Boolean
    ''' <summary>
    ''' Redraws the header once per second. MenuActions and Closing turn it off so it does not draw
    ''' while a modal dialog is open or after the form closes.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' The seven visible slots in display order, handed to drawbuttons. Each slot's Tag holds its
    ''' slot index, which the keypad path uses to find the held slot.
    ''' </summary>
    Private picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Snapshot of globals.menus taken at the start of MenuActions and restored after the dialogs
    ''' return.
    ''' </summary>
    Private backupmenus As New classmenu

    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    ''' <summary>
    ''' Acts on globals.menus.action, which the Click, KeyUp and MouseDown handlers set first.
    ''' 'selected' runs the dialog for curpos. 'left' and 'right' are only cleared. 'quit', or the
    ''' home flag, saves and closes the form. Every path except quit ends by restoring the menu
    ''' snapshot and redrawing.
    ''' </summary>
    Private Sub MenuActions()

        ' The header timer is stopped while modal dialogs are open. The redraw path at the end
        ' turns it back on, but the quit path leaves it off.
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing

        'save backup of current menu value
        globals.menus.backupto(backupmenus)

        If globals.menus.action = classmenu.menuaction.selected Then

            ' curpos is the absolute item index from 0 to 8, not the visible slot, so a scrolled
            ' menu still reaches the right case.
            Select Case globals.menus.curpos
                Case 0

                    ' The detected preset is preselected in the list. Only when the list reports
                    ' 'selected' is the value in setup handed to setpresetsetup.
                    Dim setup As Byte = checkpresetsetup()
                    globals.alist.autolistfromarray(setup, globals.menus.item(globals.menus.curpos).name, setupnames, False, True)
                    If globals.alist.action = classalist.actionresult.selected Then
                        setpresetsetup(setup)
                    End If

                Case 1
                    ' Items 1 and 2 let autolist edit the service configuration fields directly,
                    ' with no confirmation step.
                    globals.alist.autolist(globals.config.service.autocalib, globals.menus.item(globals.menus.curpos).name, 0, 2)
                Case 2
                    globals.alist.autolist(globals.config.service.setupwizard, globals.menus.item(globals.menus.curpos).name, 0, 2)
                Case 3
                    ' The setting is edited in a local copy so the confirmation below can veto
                    ' turning the lock on before anything is stored. For example, if the user
                    ' picks 1 and then answers anything other than button 1, 0 is stored.
                    Dim variable As Byte = globals.config.service.startuplock
                    globals.alist.autolist(variable, globals.menus.item(globals.menus.curpos).name, 0, 2)
                    If variable = 1 Then
                        If globals.msgpopup.showdialog(globals.menus.item(globals.menus.curpos).name, "Are you sure you want to turn ON the STARTUP LOCK?" & vbCrLf & vbCrLf & "If enabled, a keycode will be required to unlock the instrument.", "Yes,No", 6, False, False, False, False, False, True, False, False) <> 1 Then
                            variable = 0
                        End If
                    End If
                    globals.config.service.startuplock = variable
                Case 4
                    MiscellaneosSettings()
                Case 5
                    MeasurementSettings()
                ' Item 8 is labelled as instrument details only when a factory engineer is logged
                ' in, and this check repeats that condition. For other users the "Spare 9" slot
                ' does nothing.
                Case 8 ' hidden menu
                    If globals.users.factoryengineerloggedin Then
                        frmMenuServiceSettingsInstr.ShowDialog()
                    End If
            End Select
            ' Clearing the hidden buffer here means any menu selection abandons a partly entered
            ' code.
            globals.menus.action = classmenu.menuaction.none
            hiddenmenuentered = ""

        ElseIf globals.menus.action = classmenu.menuaction.left Or globals.menus.action = classmenu.menuaction.right Then

            'can activate/deactivate the cells here dependent on changes in selected setting

            Select Case globals.menus.curpos
                ' Left and right actions have no item-specific handling yet, so they only clear
                ' the action below.
                Case 0

            End Select

            globals.menus.action = classmenu.menuaction.none
        End If

        ' Taken for an explicit quit and also when a dialog, or the home button, set
        ' quittomeasurementdisplay.
        If (globals.menus.action = classmenu.menuaction.quit Or globals.menus.quittomeasurementdisplay) Then
            ' The service configuration is saved before autozero is changed, so the saved
            ' autocalib value decides it.
            globals.config.service.save()

            'turn autozero off
            If globals.config.service.autocalib = 0 Then optics.autozero = enumautozero.off
            ' Forces the action to quit even when only the home flag was set, so the caller sees a
            ' quit when the modal form closes through DialogResult.
            globals.menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

            Exit Sub
        End If

        'check if the exit is to do with a parent menu exit
        If globals.menus.action <> classmenu.menuaction.quit Then
            ' The redraw path: reset the action, restore the snapshot, rebuild labels and values
            ' through SetupMenuItems, then draw the slots and scrollbar at the current toppos.
            globals.menus.action = classmenu.menuaction.none

            'restore to current menu value
            globals.menus.restorefrom(backupmenus)

            'update menu in case language has changed
            setupmenuitems()
            ' This runs after SetupMenuItems, which has just reset toppos and curpos to 0.
            globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
            updateScrollbar(1)

            'redraw header
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Builds a list with "Next Setting..." as row 0, followed by count rows taken from lang.values
    ''' starting at valuepos, so a value v is shown at row v+1. For example, with variable=1,
    ''' count=2 and valuepos=2, the rows are Next, values(2), values(3) and the cursor starts on row
    ''' 2. Picking row 0 or cancelling leaves variable unchanged.
    ''' </summary>
    Private Sub autolistspecial(ByRef variable As Byte, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)

        Dim items(count) As String
        Dim c As Integer

        ' Resets the shared result and items so a caller that checks alist.action sees only this
        ' dialog's outcome, not an earlier list's.
        globals.alist.action = classalist.actionresult.none
        globals.alist.items.Clear()

        globals.alist.items.Add(New classalist.classitem("Next Setting...", 2, 0))
        For c = 0 To count - 1
            globals.alist.items.Add(New classalist.classitem(globals.lang.values(valuepos + c), globals.buttoncolouropt, 17))
        Next
        globals.alist.title = intitle
        ' The +1 skips the "Next Setting..." row at position 0.
        globals.alist.curpos = variable + 1
        globals.alist.allowhold = 0
        globals.alist.showprevcurpos = True
        If frm_UIListDialog.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso globals.alist.curpos > 0 Then
            variable = globals.alist.curpos - 1
        End If
    End Sub

    ''' <summary>
    ''' Walks through the settings in a fixed order. Each step runs only if the previous list
    ''' returned 'selected'; from the lamp seconds onward, it also needs numin.action to be
    ''' 'entered'. Cancelling stops the chain, but the save at the end still stores whatever earlier
    ''' steps changed.
    ''' </summary>
    Private Sub MiscellaneosSettings()
        Dim instvariable As Byte

        'disable setup when reading
        autolistspecial(globals.config.service.disablesetupwhenreading, "Disable Setup When Reading", 0, 2)

        'active sync enabled
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(globals.config.service.activesyncenabled, "Active Sync USB", 0, 2)
            ' The registry copy of this setting is updated straight away, so it no longer depends
            ' on the save at the end.
            globals.config.service.activesyncenableupdateregistry()
        End If

        'record raw data
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(globals.config.service.recordrawdata, "Record Raw Data", 2, 2)
        End If

        'record temp data
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(globals.config.service.recordtempdata, "Record Temp Data", 2, 2)
        End If

        'pol serial logging
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(digipol.lograwserial, "Record Pol Serial Data", 2, 2)
        End If

        'network func on/off
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(globals.config.service.networkcomms, "Network Comms", 2, 2)
        End If

        'home on change wavelength
        If globals.alist.action = classalist.actionresult.selected Then
            autolistspecial(globals.config.service.homeonwavelenchange, "Home On Wave. Change", 2, 2)
        End If

        'unscaled range
        If globals.alist.action = classalist.actionresult.selected Then
            ' Keeps the old value so the instrument file is written only when the setting actually
            ' changed.
            instvariable = globals.instrument.useunscaledrange
            autolistspecial(globals.instrument.useunscaledrange, "Use Unscaled Range", 2, 2)
            If globals.instrument.useunscaledrange <> instvariable Then
                globals.instrument.save()
            End If
        End If

        'continuous reading mode
        If globals.alist.action = classalist.actionresult.selected Then

            ' Recurrence belongs to the read configuration, which has its own save, so it is saved
            ' here rather than by the service save below.
            autolistspecial(globals.config.read.recurrence, "Continuous Reading Mode", 2, 2)
            globals.config.read.save()

        End If

        'lampidleoffsecs
        If globals.alist.action = classalist.actionresult.selected Then
            ' From this step onward, each step also checks numin.action, so a cancelled number
            ' dialog skips every remaining step, including the touchscreen text.
            globals.numin.showdialog(globals.menus.item(globals.menus.curpos).name, "Lamp off secs:", globals.config.service.lampidleoffsecs, 128, "", False, False, False)
        End If
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then
            globals.config.service.lampidleoffsecs = globals.numin.value
        End If

        'lamp warm up
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then
            globals.numin.showdialog(globals.menus.item(globals.menus.curpos).name, "Lamp warm up:", globals.config.service.lamponwarmupvissecs, 128, "In seconds", False, False, False)
            ' numin is shared, so the "In seconds" note is cleared to keep it from appearing in
            ' later number dialogs.
            globals.numin.note = ""
        End If
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then
            globals.config.service.lamponwarmupvissecs = globals.numin.value
        End If

        'lamp uv warm up
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then
            globals.numin.showdialog(globals.menus.item(globals.menus.curpos).name, "Lamp UV warm up:", globals.config.service.lamponwarmupuvsecs, 128, "In seconds", False, False, False)
            globals.numin.note = ""
        End If
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then
            globals.config.service.lamponwarmupuvsecs = globals.numin.value
        End If


        'touchscreen configuration
        If globals.alist.action = classalist.actionresult.selected And globals.numin.action = classnumin.actionresults.entered Then

            ' allownull lets an empty entry through, and that empty entry means "use the default
            ' string" below.
            globals.alphain.title = "Miscellaneous Settings"
            globals.alphain.caption = "Touchscreen Cfg:"
            globals.alphain.text = globals.config.service.touchscreencfg
            globals.alphain.maxtextlen = 50
            globals.alphain.note = "Empty string to use default"
            globals.alphain.allownull = True
            globals.alphain.allowcase = False
            globals.alphain.allowfilerestricted = True
            globals.alphain.showdialog()

            globals.alphain.note = ""
            ' Puts the shared text-entry flags back so other users of alphain are not affected.
            globals.alphain.allownull = False
            If globals.alphain.action = classalphain.alphainaction.enter Then
                If globals.alphain.text = "" Then
                    ' An empty entry stores this built-in twelve-value default.
                    globals.config.service.touchscreencfg = "50,2,200,100,50,2,10,100,50,2,10,100"
                Else
                    ' Accepted only with exactly 12 comma-separated fields and more than 25
                    ' characters in all. "1,1,1,1,1,1,1,1,1,1,1,1" has 23 characters and is
                    ' rejected. "1,2,3,4,5,6,7,8,9,10,11,12" has 26 and is accepted. A rejected
                    ' entry keeps the stored value.
                    If globals.alphain.text.Split(",").Length = 12 And globals.alphain.text.Length > 25 Then
                        'valid entry there are 12 values and a minimum length
                        globals.config.service.touchscreencfg = globals.alphain.text
                    Else
                        globals.msgpopup.showdialog(globals.alphain.title, "Incorrect format!  Ensure the configuration has 12 values separated by commas.", "", 7, False, False, False, False, False, True, False, False)
                    End If
                End If
            End If

        End If

        'save settings
        globals.config.service.save()

    End Sub

    ''' <summary>
    ''' Asks for each motor and measurement parameter in turn. The first dialog that does not return
    ''' OK sets acceptstep to False, which skips every later prompt. Values accepted before that are
    ''' kept, and the saves at the end always run.
    ''' </summary>
    Private Sub MeasurementSettings()

        Dim acceptstep As Boolean
        Dim caption As String

        'measurement settings
        caption = "Measurement Settings"
        acceptstep = True
        'step average
        acceptstep = globals.numin.showdialog(caption, "Step Averaging:", digipol.measset_stepavg, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.measset_stepavg = globals.numin.value

        'anti cw block
        If acceptstep Then acceptstep = globals.numin.showdialog(caption, "Anti CW Block:", digipol.measset_acwblock, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.measset_acwblock = globals.numin.value

        'cw block
        If acceptstep Then acceptstep = globals.numin.showdialog(caption, "CW Block:", digipol.measset_cwblock, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.measset_cwblock = globals.numin.value


        'backlash
        If acceptstep Then acceptstep = globals.numin.showdialog(caption, "Backlash:", digipol.measset_backlash, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.measset_backlash = globals.numin.value

        'motor phase pol
        If acceptstep Then acceptstep = globals.numin.showdialoglimitedrange(caption, "Motor Phase Pol:", digipol.motorphasepol, 128, "Default value is 3000.", False, False, False, 3000, 6000, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.motorphasepol = globals.numin.value

        'motor phase filter
        If acceptstep Then acceptstep = globals.numin.showdialog(caption, "Motor Phase Filter:", digipol.motorpulsefilter, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.motorpulsefilter = globals.numin.value

        'read algorithm
        If acceptstep Then
            acceptstep = globals.numin.showdialog(caption, "Read Algorithm:", digipol.readingalgorithm, 128, "0=find min calc both dir, 1=polyfit", False, False, False) = Windows.Forms.DialogResult.OK
            globals.numin.note = ""
        End If
        If acceptstep Then digipol.readingalgorithm = globals.numin.value

        'tub validation level
        If acceptstep Then acceptstep = globals.numin.showdialog(caption, "Tub Validation Level:", digipol.tubdepthcheck, 128, "", False, False, False) = Windows.Forms.DialogResult.OK
        If acceptstep Then digipol.tubdepthcheck = globals.numin.value

        'Usage Maximum Quantity
        If acceptstep Then
            acceptstep = globals.numin.showdialog(caption, "Usage Maximum Quantity:", globals.config.service.usagemaxqty, 128, "Value in scans", False, False, False) = Windows.Forms.DialogResult.OK
            globals.numin.note = ""
        End If
        If acceptstep Then globals.config.service.usagemaxqty = globals.numin.value

        'Usage Service Notice
        If acceptstep Then
            acceptstep = globals.numin.showdialog(caption, "Usage Service Notice:", globals.config.service.usageservicenotification, 128, "0=off, 1=on", False, False, False) = Windows.Forms.DialogResult.OK
            globals.numin.note = ""
        End If
        If acceptstep Then globals.config.service.usageservicenotification = globals.numin.value

        'save everything here
        digipol.save()
        digipol.SetMotorPhasePulse()
        ' Saves the usage fields, which belong to the service configuration rather than digipol.
        globals.config.service.save()


    End Sub

    ''' <summary>
    ''' Rewrites all nine entries and resets the title, count, toppos and curpos, then fills in the
    ''' values. It runs on load, after every dialog and after the hidden form closes, so labels
    ''' follow the current language and login.
    ''' </summary>
    Public Sub SetupMenuItems(Optional ByVal init As Boolean = False)

        globals.menus.title = "Service Settings"
        globals.menus.item(0).setup("Preset Setup", 1, "", 0)
        globals.menus.item(1).setup("Autocalib", 1, "", 0)
        globals.menus.item(2).setup("Setup Wizard", 1, "tbc", 0)
        globals.menus.item(3).setup("Startup Lock", 1, "tbc", 0)
        globals.menus.item(4).setup("Miscellaneous", 0, "", 0)
        globals.menus.item(5).setup("Measurement Settings", 0, "", 0)
        globals.menus.item(6).setup("Spare 7", 0, "", 0)
        globals.menus.item(7).setup("Spare 8", 0, "", 0)
        If globals.users.factoryengineerloggedin Then
            globals.menus.item(8).setup("*** Instrument Details ***", 0, "", 0)
        Else
            globals.menus.item(8).setup("Spare 9", 0, "", 0)
        End If
        ' Nine entries are more than the seven slots, so arrangeMenuObjects shows the scroll
        ' controls.
        globals.menus.count = 9
        globals.menus.toppos = 0
        globals.menus.curpos = 0

        updatemenuvalues()

    End Sub

    ''' <summary>
    ''' Only items 0–3 show a value. The preset name comes from checkpresetsetup; the others use the
    ''' stored setting (0, 1, …) as an index into lang.values.
    ''' </summary>
    Public Sub UpdateMenuValues()

        globals.menus.item(0).value = setupnames(checkpresetsetup())
        globals.menus.item(1).value = globals.lang.values(globals.config.service.autocalib)
        globals.menus.item(2).value = globals.lang.values(globals.config.service.setupwizard)
        globals.menus.item(3).value = globals.lang.values(globals.config.service.startuplock)

    End Sub

#Region " Menu Items "

    Private Sub frmMenuServiceSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub

    Private bmscrollbar As Bitmap
    Private scrolldrag As Boolean = False
    Private scrolldragholdpos As Integer


    ''' <summary>
    ''' SetupMenuItems must run before SetupForm, because SetupForm's layout and drawing read
    ''' globals.menus.count and the items.
    ''' </summary>
    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        hiddenmenuentered = ""

        timerButtonHeld.Interval = 2000
        lastkeydownobject = Nothing

        setupmenuitems(True)
        setupform()

    End Sub

    ''' <summary>
    ''' Places every control for a 480-pixel-wide screen, with menu rows 84 pixels apart (94, 178 …
    ''' 598). Tags identify the controls: 0–6 for the slots, -1 quit, -2 home, -3 up, -4 down and -5
    ''' scrollbar; the mouse handlers compare against -1 and -2.
    ''' </summary>
    Sub SetupForm()

        Me.picSeparator.Location = New Point(0, 696)
        Me.picSeparator.Size = New Drawing.Size(480, 4)

        Me.picQuit.Location = New Point(16, 708)
        Me.picQuit.Size = New Drawing.Size(216, 76)
        Me.picQuit.Tag = -1

        Me.picHome.Location = New Point(248, 708)
        Me.picHome.Size = New Drawing.Size(216, 76)
        Me.picHome.Tag = -2

        Me.picHeader.Location = New Point(0, 0)
        Me.picHeader.Size = New Drawing.Size(480, 78)

        Me.picMenu0.Location = New Point(16, 94)
        Me.picMenu0.Size = New Drawing.Size(448, 76)
        Me.picMenu0.Tag = 0

        Me.picMenu1.Location = New Point(16, 178)
        Me.picMenu1.Size = New Drawing.Size(448, 76)
        Me.picMenu1.Tag = 1

        Me.picMenu2.Location = New Point(16, 262)
        Me.picMenu2.Size = New Drawing.Size(448, 76)
        Me.picMenu2.Tag = 2

        Me.picMenu3.Location = New Point(16, 346)
        Me.picMenu3.Size = New Drawing.Size(448, 76)
        Me.picMenu3.Tag = 3

        Me.picMenu4.Location = New Point(16, 430)
        Me.picMenu4.Size = New Drawing.Size(448, 76)
        Me.picMenu4.Tag = 4

        Me.picMenu5.Location = New Point(16, 514)
        Me.picMenu5.Size = New Drawing.Size(448, 76)
        Me.picMenu5.Tag = 5

        Me.picMenu6.Location = New Point(16, 598)
        Me.picMenu6.Size = New Drawing.Size(448, 76)
        Me.picMenu6.Tag = 6

        Me.picButUp.Location = New Point(389, 94)
        Me.picButUp.Size = New Drawing.Size(76, 76)
        Me.picButUp.Tag = -3

        Me.picScrollbar.Location = New Point(388, 176)
        Me.picScrollbar.Size = New Drawing.Size(75, 414)
        Me.picScrollbar.Tag = -5
        ' The scrollbar bitmap is sized to its control, and all the scrollbar hit tests take their
        ' track height from it.
        bmscrollbar = New Bitmap(Me.picScrollbar.Width, Me.picScrollbar.Height)

        Me.picButDown.Location = New Point(389, 598)
        Me.picButDown.Size = New Drawing.Size(76, 76)
        Me.picButDown.Tag = -4

        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picMenu0)
        Me.Controls.Add(Me.picMenu1)
        Me.Controls.Add(Me.picMenu2)
        Me.Controls.Add(Me.picMenu3)
        Me.Controls.Add(Me.picMenu4)
        Me.Controls.Add(Me.picMenu5)
        Me.Controls.Add(Me.picMenu6)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picButUp)
        Me.Controls.Add(Me.picButDown)
        Me.Controls.Add(Me.picScrollbar)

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

        arrangeMenuObjects()

        globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

        updateUp(1)
        updateDown(1)
        updateScrollbar(1)

        ' Draws the header once right away, then every second.
        timerUpdateHeader_Tick(New Object, New EventArgs)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Maps a slot index to its control. Any index other than 0–5, including negative ones, returns
    ''' picMenu6.
    ''' </summary>
    Private Function returnpicMenu(ByVal index As Integer) As PictureBox
        Select Case index
            Case 0
                Return Me.picMenu0
            Case 1
                Return Me.picMenu1
            Case 2
                Return Me.picMenu2
            Case 3
                Return Me.picMenu3
            Case 4
                Return Me.picMenu4
            Case 5
                Return Me.picMenu5
            Case Else
                Return Me.picMenu6
        End Select
    End Function

    ''' <summary>
    ''' With more than seven items, the arrows and scrollbar are shown and slots shrink to 366
    ''' pixels so they do not run under the controls at x=389. Slots 0 to min(count-1, 6) are shown
    ''' and slots count to 6 are hidden. With count=9, all seven are shown and the hide loop does
    ''' nothing. With count=4, slots 4–6 are hidden.
    ''' </summary>
    Sub arrangeMenuObjects()

        Dim scrollbutshow As Boolean = globals.menus.count > 7
        Dim showmax As Integer = globals.menus.count - 1
        Dim i As Integer

        If showmax > 6 Then showmax = 6

        Me.picButUp.Visible = scrollbutshow
        Me.picButDown.Visible = scrollbutshow
        Me.picScrollbar.Visible = scrollbutshow

        For i = 0 To showmax
            Me.returnpicMenu(i).Visible = True
            If scrollbutshow Then
                Me.returnpicMenu(i).Width = 366
            Else
                Me.returnpicMenu(i).Width = 448
            End If
        Next

        For i = globals.menus.count To 6
            Me.returnpicMenu(i).Visible = False
        Next

    End Sub

    ''' <summary>
    ''' Redraws the quit button into a fresh bitmap. The handlers pass state 2 on press and 1 on
    ''' release.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)

        Dim BMQuitButt As New Bitmap(picQuit.Width, picQuit.Height)
        Dim graphQuitButt As Drawing.Graphics = Drawing.Graphics.FromImage(BMQuitButt)
        drawiconbutton(BMQuitButt, buttonstate, globals.lang.keyrefs(1), classkeyrefs.enumicons.quit, True, globals.buttoncolouropt)
        picQuit.Image = BMQuitButt

    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)

        Dim BMHomeButt As New Bitmap(picHome.Width, picHome.Height)
        Dim graphQuitButt As Drawing.Graphics = Drawing.Graphics.FromImage(BMHomeButt)
        drawiconbutton(BMHomeButt, buttonstate, globals.lang.keyrefs(35), classkeyrefs.enumicons.home, True, globals.buttoncolouropt)
        picHome.Image = BMHomeButt

    End Sub

    Private Sub updateUp(ByVal buttonstate As Integer)
        drawmenuarrow(picButUp, True, buttonstate)
    End Sub

    Private Sub updateDown(ByVal buttonstate As Integer)
        drawmenuarrow(picButDown, False, buttonstate)
    End Sub

    ''' <summary>
    ''' The thumb position and size come from toppos and count, the same values the scrollbar hit
    ''' tests use.
    ''' </summary>
    Private Sub updateScrollbar(ByVal buttonstate As Integer)
        drawmenuscrollbar(picScrollbar, bmscrollbar, menus.toppos, menus.count, buttonstate)
    End Sub

    ''' <summary>
    ''' Starts the hold timer for every press. If the touch lands in an item's value area,
    ''' MenuActions runs now and noclickevent stops the Click that follows from running it again.
    ''' Quit and home only get their pressed look here.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown, picHome.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown

        Dim id As Integer
        id = globals.menus.buttonid(sender)

        buttonheldobject = sender
        timerButtonHeld.Enabled = True
        noclickevent = False

        If id >= 0 And id <> classmenu.NOITEM Then
            If globals.menus.valuetouched(e.X, e.Y, sender, id) Then
                Me.MenuActions()
                noclickevent = True
            End If
            globals.menus.picMenuUpDown(sender, 2)
        ElseIf id = -1 Then
            updateQuitButton(2, Me.picQuit)
        ElseIf id = -2 Then
            updateHomeButton(2, Me.picHome)
        End If

    End Sub

    ''' <summary>
    ''' Stopping the hold timer here is what decides between a tap and a hold: a release before 2000
    ''' ms means the tick never comes.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.MouseUp, picHome.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp

        Dim id As Integer
        id = globals.menus.buttonid(sender)

        timerButtonHeld.Enabled = False
        If id >= 0 And id <> classmenu.NOITEM Then
            globals.menus.picMenuUpDown(sender, 1)
        ElseIf id = -1 Then
            updateQuitButton(1, Me.picQuit)
        ElseIf id = -2 Then
            updateHomeButton(1, Me.picHome)
        End If

    End Sub

    ''' <summary>
    ''' Turns a tap into an action unless MouseDown or a hold already handled it. Quit sets 'quit'.
    ''' Home also sets quittomeasurementdisplay to 255. A menu slot selects the id returned by
    ''' buttonid. NOITEM resets the cursor and does not call MenuActions.
    ''' </summary>
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click, picHome.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click

        If noclickevent = False Then
            Dim id As Integer
            timerButtonHeld.Enabled = False
            id = globals.menus.buttonid(sender)
            If id = -1 Then
                globals.menus.action = classmenu.menuaction.quit
            ElseIf id = -2 Then
                globals.menus.action = classmenu.menuaction.quit
                globals.menus.quittomeasurementdisplay = CType(255, classmenu.enumquittomeasdisplay)
            ElseIf id <> classmenu.NOITEM Then
                globals.menus.curpos = id
                globals.menus.action = classmenu.menuaction.selected
            Else
                globals.menus.curpos = 0
                globals.menus.action = classmenu.menuaction.none
            End If
            If id <> classmenu.NOITEM Then Me.MenuActions()
        End If

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, globals.menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Key-down only arms actions; the matching KeyUp runs them. Escape presses the quit button, or
    ''' home with Shift, through the mouse-down handler so the button looks pressed.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Keypad move back to same item faster

        Dim tempmenu As PictureBox
        Dim id As Integer

        If lastkeydownobject Is sender Then
            Exit Sub
        Else
            lastkeydownobject = sender
        End If

        globals.showcursor = True

        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_MouseDown(Me.picHome, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(Me.picQuit, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If

            ' Key codes 49–57 are the keys '1' to '9'. Outside hidden mode, '9' starts a code
            ' entry, and '1'–'8' select item code-49 and mark that slot as held.
            Case 49 To 57 ' 1 to 9
                '(also used as a hidden menu access code to access calibration setup screen)
                If hiddenmenuswitch = False Then
                    If e.KeyCode = 57 Then
                        hiddenmenuswitch = True : hiddenmenuentered = "9"
                        noclickevent = True
                    End If
                    ' For example, '3' (code 51) gives 3, which is not more than count, so curpos
                    ' becomes 2. MenuActions then runs on KeyUp.
                    If e.KeyCode - 48 <= globals.menus.count And e.KeyCode <> 57 Then
                        timerButtonHeld.Enabled = True
                        noclickevent = False
                        For Each tempmenu In Me.picMenuItems
                            id = e.KeyCode - 49
                            If tempmenu.Tag.ToString = id.ToString Then
                                buttonheldobject = tempmenu
                            End If
                        Next
                        globals.menus.curpos = e.KeyCode - 49
                        globals.menus.action = classmenu.menuaction.selected

                        ' The slots are redrawn from toppos 0, so the keypad picks items as
                        ' numbered from the top of the list.
                        globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

                    End If
                Else
                    ' In hidden mode each digit is added as its character and the buffer is
                    ' trimmed to four characters. It is then compared with the same-length start
                    ' of the constant, so the first wrong digit ends hidden mode. While every
                    ' digit matches, noclickevent stops KeyUp from acting on the digit.
                    hiddenmenuentered = hiddenmenuentered & Chr(e.KeyCode)
                    If hiddenmenuentered.Length > 4 Then hiddenmenuentered = hiddenmenuentered.Substring(1)
                    If hiddenmenuentered <> HIDDENMENUPASSWORD.Substring(0, hiddenmenuentered.Length) Then
                        hiddenmenuswitch = False
                        hiddenmenuentered = ""
                    Else
                        noclickevent = True
                    End If
                    If hiddenmenuentered = HIDDENMENUPASSWORD Then
                        frmMenuServiceSettingsInstr.ShowDialog()

                        'calibration screen calls calib by keys and may order a quit back to measurement display
                        If globals.menus.quittomeasurementdisplay Then
                            globals.menus.action = classmenu.menuaction.quit
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Else
                            ' Otherwise the menu is rebuilt and the header redrawn, because the
                            ' hidden form may have changed the shared menu and login state.
                            SetupMenuItems()
                            timerUpdateHeader_Tick(Nothing, Nothing)

                        End If

                        hiddenmenuentered = ""
                        hiddenmenuswitch = False
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Runs the action that KeyDown armed and clears the repeat guard. Enter, Left and Right are
    ''' ignored on items flagged as disabled, and Left and Right also need FLAG_LEFTRIGHT. Up and
    ''' Down move the cursor and redraw.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim nolastclick As New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' Shortcircuit the key repeat and second key press
        lastkeydownobject = Nothing

        ' Keypad press up/down to change menu
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(Me.picHome, Nothing)
                Else
                    picMenuItems_Click(Me.picQuit, Nothing)
                End If

            Case Keys.Enter
                ' Flags is a bit mask, so each feature is tested with And against its flag
                ' constant.
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then
                    globals.menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If

            Case Keys.Left
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then
                    globals.menus.action = classmenu.menuaction.left
                    MenuActions()
                    globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                End If

            Case Keys.Right
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_LEFTRIGHT) <> 0 And (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then
                    globals.menus.action = classmenu.menuaction.right
                    MenuActions()
                    globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                End If

            Case Keys.Down
                globals.menus.Menu_Down()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                updateScrollbar(1)

            Case Keys.Up
                globals.menus.Menu_Up()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                updateScrollbar(1)

            Case 48 To 57 ' 1 to 9 (also used as a hidden menu access code to access calibration setup screen)
                ' curpos was already set by KeyDown. noclickevent is True after a '9' or a
                ' matching hidden digit, so those keys never select an item.
                If (e.KeyCode - 48) <= globals.menus.count And (globals.menus.item(globals.menus.curpos).flags And classmenu.FLAG_DISABLED) = 0 Then
                    If noclickevent = False Then
                        timerButtonHeld.Enabled = False
                        MenuActions()
                    End If
                End If
        End Select

        ' Releasing any non-digit key abandons a partly typed hidden code.
        If (e.KeyCode < 48 Or e.KeyCode > 57) Then
            hiddenmenuswitch = False
            hiddenmenuentered = ""
        End If

    End Sub

    ''' <summary>
    ''' The thumb covers 7/count of the track, which is the height minus 4, and its top sits at
    ''' toppos/count of the track. With the 414-pixel bar, count 9 and toppos 2, the track is 410
    ''' pixels, top is 91 and the thumb is 319 pixels tall, so a touch at Y from 91 to 410 hits it.
    ''' </summary>
    Private Function touchedScrollHandle(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean

        Dim top As Integer
        Dim ysize As Single
        Dim yheight As Integer

        ysize = 7 / globals.menus.count
        top = globals.menus.toppos / globals.menus.count * (bmscrollbar.Height - 4)
        Dim topscrollbar = top + 2
        yheight = ysize * (bmscrollbar.Height - 4)
        If e.Y >= top And e.Y <= (top + yheight) Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Gives the touch's offset inside the thumb, so dragging keeps the same point of the thumb
    ''' under the finger.
    ''' </summary>
    Private Function touchedScrollHoldPos(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer

        Dim top As Integer
        Dim ysize As Single
        Dim yheight As Integer

        ysize = 7 / globals.menus.count
        top = globals.menus.toppos / globals.menus.count * (bmscrollbar.Height - 4)
        Dim topscrollbar = top + 2
        yheight = ysize * (bmscrollbar.Height - 4)
        If e.Y >= top And e.Y <= (top + yheight) Then Return e.Y - top

    End Function

    ''' <summary>
    ''' Uses the same thumb geometry as touchedScrollHandle; a touch above the thumb's top counts as
    ''' "above".
    ''' </summary>
    Private Function touchedScrollHanderAbove(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer

        Dim top As Integer
        Dim ysize As Single
        Dim yheight As Integer

        ysize = 7 / globals.menus.count
        top = globals.menus.toppos / globals.menus.count * (bmscrollbar.Height - 4)
        Dim topscrollbar = top + 2
        yheight = ysize * (bmscrollbar.Height - 4)
        If e.Y < top Then Return -1 Else Return 0

    End Function

    ''' <summary>
    ''' Uses the same thumb geometry; a touch below the thumb's bottom edge counts as "below".
    ''' </summary>
    Private Function touchedScrollHanderBelow(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer

        Dim top As Integer
        Dim ysize As Single
        Dim yheight As Integer

        ysize = 7 / globals.menus.count
        top = globals.menus.toppos / globals.menus.count * (bmscrollbar.Height - 4)
        Dim topscrollbar = top + 2
        yheight = ysize * (bmscrollbar.Height - 4)
        If e.Y > (top + yheight) Then Return -1 Else Return 0

    End Function

    ''' <summary>
    ''' A touch on the thumb starts a drag. A touch above or below it pages by seven items, clamped
    ''' to 0 and count-7. For example, with count 9 and toppos 0, paging down gives 7, which is
    ''' clamped to 2.
    ''' </summary>
    Private Sub picScrollbar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseDown

        If touchedScrollHandle(e) Then
            updateScrollbar(2)
            scrolldrag = True
            scrolldragholdpos = touchedScrollHoldPos(e)
        ElseIf touchedScrollHanderAbove(e) Then
            globals.menus.toppos -= 7
            If globals.menus.toppos < 0 Then globals.menus.toppos = 0
            updateScrollbar(1)
            globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
        ElseIf touchedScrollHanderBelow(e) Then
            globals.menus.toppos += 7
            If (globals.menus.toppos + 7) > globals.menus.count Then globals.menus.toppos = globals.menus.count - 7
            updateScrollbar(1)
            globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
        End If

    End Sub

    ''' <summary>
    ''' While dragging, the new thumb top is Y minus the held offset, clamped between 2 and the
    ''' height minus the thumb minus 2. It is then converted back to an item index. For example, top
    ''' 100 on a 410-pixel track with count 9 gives 2.195, which rounds to toppos 2. Slots are
    ''' redrawn only when toppos changes.
    ''' </summary>
    Private Sub picScrollbar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseMove

        Dim top As Integer
        Dim ysize As Single
        Dim yheight As Integer
        Dim oldtop As Integer

        If scrolldrag Then

            top = e.Y - scrolldragholdpos
            If top < 2 Then top = 2
            ysize = 7 / globals.menus.count
            yheight = ysize * (bmscrollbar.Height - 4)
            If (top + yheight) > (Me.picScrollbar.Height - 4) Then top = Me.picScrollbar.Height - yheight - 2
            oldtop = globals.menus.toppos
            globals.menus.toppos = top / (Me.picScrollbar.Height - 4) * globals.menus.count
            If oldtop <> globals.menus.toppos Then
                If scrolldrag Then
                    updateScrollbar(2)
                Else
                    updateScrollbar(1)
                End If
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Any release on the scrollbar ends the drag and draws the thumb in its normal state.
    ''' </summary>
    Private Sub picScrollbar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picScrollbar.MouseUp

        updateScrollbar(1)
        scrolldrag = False

    End Sub

    ''' <summary>
    ''' Scrolls by one item, only when there are more than seven items and the last page is not
    ''' showing yet; for count 9 the largest toppos is 2.
    ''' </summary>
    Private Sub picButDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButDown.MouseDown
        updateDown(2)
        If globals.menus.count > 7 Then
            If globals.menus.toppos < (globals.menus.count - 7) Then
                globals.menus.toppos += 1
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                updateScrollbar(1)
            End If
        End If
    End Sub

    Private Sub picButDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButDown.MouseUp
        updateDown(1)
    End Sub

    ''' <summary>
    ''' Scrolls back one item, stopping at the top of the list.
    ''' </summary>
    Private Sub picButUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButUp.MouseDown
        updateUp(2)
        If globals.menus.count > 7 Then
            If globals.menus.toppos > 0 Then
                globals.menus.toppos -= 1
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                updateScrollbar(1)
            End If
        End If
    End Sub

    Private Sub picButUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButUp.MouseUp
        updateUp(1)
    End Sub

#End Region

#Region " TimerButtonHeld Timer "

    ''' <summary>
    ''' Runs when a press lasts 2000 ms. It simulates the release, which stops the timer so it fires
    ''' only once per press, and sets noclickevent so the real release does nothing. Holding item id
    ''' adds the digit id+1 to the rolling four-character buffer; quit and home have negative ids
    ''' and add nothing. Unlike the keypad path, there is no prefix check: the last four holds just
    ''' have to match.
    ''' </summary>
    Private Sub timerButtonHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerButtonHeld.Tick

        Dim id As Integer
        picMenuItems_MouseUp(buttonheldobject, e)

        noclickevent = True

        id = globals.menus.buttonid(buttonheldobject)

        If id >= 0 And id <= 9 Then
            hiddenmenuentered = hiddenmenuentered & (id + 1).ToString

            If hiddenmenuentered.Length > 4 Then hiddenmenuentered = hiddenmenuentered.Substring(1)
            If hiddenmenuentered = HIDDENMENUPASSWORD Then
                frmMenuServiceSettingsInstr.ShowDialog()
                SetupMenuItems()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, globals.menus.toppos)
                updateScrollbar(1)
                hiddenmenuentered = ""
            End If
        End If

    End Sub

#End Region


    ''' <summary>
    ''' PRECALIB needs autocalib 0, setupwizard 0 and the registry flag on. PACKING needs autocalib
    ''' 1, setupwizard 1, the registry flag off, and wavelength 589, scans 1 and settemp 20. Both
    ''' also need method 0 to be angular with tc "none" and user 2's pin "000". Anything else is
    ''' UNKNOWN. The plain And operators evaluate every condition.
    ''' </summary>
    Public Function checkpresetsetup() As Byte

        If globals.config.service.autocalib = 0 And globals.config.service.setupwizard = 0 And globals.config.service.activesyncenabledinregistry And _
            globals.methods.Items(0).scale = "angular (°a)" And globals.methods.Items(0).tc = "none" And globals.users.member(2).pin = "000" Then
            Return PRESETSETUP_PRECALIB
        End If
        If globals.config.service.autocalib = 1 And globals.config.service.setupwizard = 1 And Not globals.config.service.activesyncenabledinregistry And _
            globals.methods.Items(0).scale = "angular (°a)" And globals.methods.Items(0).tc = "none" And globals.users.member(2).pin = "000" Then
            If globals.methods.Items(0).wavelength = 589 And globals.methods.Items(0).scans = 1 And globals.methods.Items(0).settemp = 20 Then
                Return PRESETSETUP_PACKING
            End If
        End If

        Return PRESETSETUP_UNKNOWN

    End Function

    ''' <summary>
    ''' PRECALIB writes the same fields that checkpresetsetup tests. PACKING resets the service
    ''' flags, can offer factory calibrations, reinitialises methods, users and configuration, and
    ''' turns the active-sync setting off. Both then update the registry and save. PACKING then also
    ''' resets statistics, runs the inspection checklist, makes a factory backup and offers a
    ''' shutdown.
    ''' </summary>
    Public Sub setpresetsetup(ByVal setup As Byte)

        Dim filelist As System.IO.DirectoryInfo
        Dim files As System.IO.FileInfo()
        Dim file As System.IO.FileInfo

        ' When not every filter is calibrated, any answer other than button 2 (Ignore) abandons
        ' the packing preset before anything is changed.
        If setup = PRESETSETUP_PACKING AndAlso Not optics.newcalib.allcalibrated AndAlso globals.msgpopup.showdialogicons(globals.lang.dialogs(9), "Not all the filter have been calibrated!", "Cancel,Ignore", 9, True, False, False, 0, 0, 0, 0, False, False) <> 2 Then
            Exit Sub
        End If
        ' pre-calibration
        If setup = PRESETSETUP_PRECALIB Then
            globals.config.service.autocalib = 0
            globals.config.service.setupwizard = 0
            'set default angular scale
            globals.methods.items(0).scale = "angular (°a)"
            'no temp compensation
            globals.methods.items(0).tc = "none"
            'remove services manager 
            globals.users.member(2).pin = "000"
            globals.config.service.activesyncenabled = 1
        ElseIf setup = PRESETSETUP_PACKING Then
            'pack condenser
            globals.config.service.autocalib = 1
            globals.config.service.setupwizard = 1
            globals.config.service.recordrawdata = 0
            globals.config.service.recordtempdata = 0
            globals.config.service.tempminitrace = 0

            ' checklist of settings to change for more production friendly look
            If Not optics.newcalib.allfactoryset Then
                If globals.msgpopup.showdialog(globals.lang.dialogs(9), "Would you like to set the current calibrations to factory calibrations?", globals.lang.keyrefsmuli(New Integer() {18, 19}), 6, False, False, False, False, False, True, False, False) = 1 Then
                    optics.newcalib.setallfactory()
                End If
            End If

            ' The methods, users and configuration are reinitialised after the service flags above
            ' were set, so those calls run last and the later saves store their results.
            globals.methods.initialise()

            globals.users.initialise()
            globals.config.initialiseconfig()

            'disable active sync
            globals.config.service.activesyncenabled = 0

            colourandconnect.setftproot("\")
        End If

        ' The registry copy of the active-sync setting is updated for both presets, and then the
        ' service, method 0 and user 2 records are saved.
        globals.config.service.activesyncenableupdateregistry()
        globals.config.service.save()
        globals.methods.items(0).save(False)
        globals.users.member(2).save(False)

        If setup = PRESETSETUP_PACKING Then
            globals.statsreadings.resetbins()
            inspchecksheet()

            Dim dobackup As Boolean = True
            ' If a factory folder exists, answering 1 deletes its top-level files and then the
            ' folder before the new backup. Any other answer skips the backup and keeps the
            ' existing one.
            If System.IO.Directory.Exists("\SDMemory\ADP600\Databases\factory") Then
                If globals.msgpopup.showdialog(globals.lang.dialogs(9), "There is already a factory backup.  Would you like to replace it?", globals.lang.keyrefsmuli(New Integer() {18, 19}), 7, False, False, False, False, False, True, False, False) = 1 Then

                    filelist = New System.IO.DirectoryInfo("\SDMemory\ADP600\Databases\factory")
                    files = filelist.GetFiles("*.*")
                    For Each file In files
                        file.Delete()
                    Next
                    filelist.Delete()
                Else
                    dobackup = False
                End If
            End If

            ' Runs when no factory folder existed or the old one was just removed.
            If dobackup Then globals.backupsettings("factory")

            colourandconnect.telnetservicestop()

            ' Answering 1 hides the menu slots, draws a shutdown message and closes every open
            ' dialog; the standby screen then exits the application. Any other answer leaves the
            ' form open.
            If globals.msgpopup.showdialog(globals.lang.dialogs(9), "Please perform an external backup of this instrument after pressing OK?", globals.lang.keyrefsmuli(New Integer() {16, 17}), 1, False, False, False, False, False, True, False, False) = 1 Then
                Me.Refresh()
                picMenu0.Visible = False
                picMenu1.Visible = False
                picMenu2.Visible = False
                picMenu3.Visible = False
                picMenu4.Visible = False
                picMenu5.Visible = False
                picMenu6.Visible = False
                DrawPopupMessage(Me.CreateGraphics(), "Application shutdown.", ftmenubutton, "", True, False, False, True, -1)
                dontshutdown = True
                ' Not Application.Exit: under Mono it ends the innermost loop alone, and it
                ' disposes the standby screen that still draws the IP address.
                For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                    If Application.OpenForms(i).Modal Then Application.OpenForms(i).DialogResult = DialogResult.Cancel
                Next
            End If
        End If


    End Sub

    ''' <summary>
    ''' Builds one base name from the serial number, a yyMMdd_HHmmss timestamp and the model. It
    ''' writes the PDF and then the CSV under the same name in the reports folder, so both files of
    ''' one inspection pair up.
    ''' </summary>
    Private Function OutputInspectionReports(ByVal operintials As String, ByVal status As Integer, ByVal checkcaptions() As String) As Boolean

        Dim pdfreportname As String
        Dim path As String
        Dim success As Boolean

        pdfreportname = globals.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_" & globals.instrument.model & "_Inspection"
        path = "\SDMemory\ADP600\Reports\"

        colourandconnect.pdfoutput.createnewpdf(path, pdfreportname & ".pdf", 0)
        colourandconnect.pdfoutput.outputInspectionCheckReport(operintials, status)
        colourandconnect.pdfoutput.outputfinished()
        OutputInpectionReportCSV(path & pdfreportname, operintials, status, checkcaptions)

        Return success

    End Function

    ''' <summary>
    ''' Writes the CSV as a header block, an operator row, instrument rows and version rows. Then
    ''' there is a network row, one row per check caption, and a final result.
    ''' </summary>
    Private Function OutputInpectionReportCSV(ByVal filename As String, ByVal operintials As String, ByVal status As Integer, ByVal checkcaptions() As String) As Boolean

        Dim model As Integer, Modelminor As Integer, ModelBuild As Integer
        Dim yesno() As String = {"no", "yes"}
        Dim writer As IO.StreamWriter
        Dim success As Boolean
        Dim reg As RegistryKey
        Dim ver As Version
        Dim progname As String
        Dim checked As String
        Dim additionalinfoindex As Integer
        Dim building As String

        Dim c As Integer

        ver = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version
        progname = System.Reflection.Assembly.GetExecutingAssembly().GetName.Name

        Dim writedate As Date = Now()

        checked = ""
        building = ""

        Declare_RFM340_DLL.KeyBuild(model, Modelminor, ModelBuild)

        writer = New IO.StreamWriter(filename & ".csv", False)
        writer.WriteLine("Inspection Check Report")
        writer.WriteLine("Date/Time," & Now.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"))
        writer.WriteLine("Operator,""" & operintials & """")

        writer.WriteLine("Instrument,""" & globals.instrument.model & " " & globals.instrument.serialno & """")
        ' Unless modlist is "none", it is split on tabs and each part becomes its own "Add. Info"
        ' row.
        If globals.instrument.modlist <> "none" Then
            Dim moditems() As String = globals.instrument.modlist.Split(vbTab)
            writer.WriteLine("Add. Info,""" & moditems(0) & """")
            If moditems.Length > 1 Then
                For additionalinfoindex = 1 To moditems.Length - 1
                    writer.WriteLine("Add. Info,""" & moditems(additionalinfoindex) & """")
                Next
            End If


        End If
        writer.WriteLine("Software")
        ' The minor version is shown as a letter and the major as two digits. For example, version
        ' 3.1.7 prints "-03 Rev. B.7" after the program name.
        writer.WriteLine("Application," & progname & "-" & ver.Major.ToString("00") & " Rev. " & Chr(ver.Minor + Asc("A")) & "." & ver.Revision.ToString & building)
        writer.WriteLine("Hardware," & globals.instrument.softwareinfo.hardware.outputcodever & " Rev. " & globals.instrument.softwareinfo.hardware.outputrev(True))
        writer.WriteLine("Keypad,22-672-" & model.ToString("00"))
        writer.WriteLine("Detector," & globals.instrument.softwareinfo.detector.outputcodever & " Rev. " & globals.instrument.softwareinfo.detector.outputrev(True))
        writer.WriteLine("Polarimeter," & globals.instrument.softwareinfo.polboard.outputcodever & " Rev. " & globals.instrument.softwareinfo.polboard.outputrev(True))
        writer.WriteLine("TEC," & globals.instrument.softwareinfo.tecboard.outputcodever & " Rev. " & globals.instrument.softwareinfo.tecboard.outputrev(True))
        writer.WriteLine("Platform," & globals.instrument.softwareinfo.platform.outputcodever & " Rev. " & globals.instrument.softwareinfo.platform.outputrev(True))
        writer.WriteLine("Language," & globals.lang.code & "-" & globals.lang.version & " Rev. " & globals.lang.revision)
        writer.WriteLine("Network")
        reg = Registry.LocalMachine.OpenSubKey(globals.config.network.tcpipregkey, True)
        ' The EnableDHCP registry value is used as an index into yesno, so 0 prints "no" and 1
        ' prints "yes".
        writer.WriteLine("DHCP," & yesno(reg.GetValue("EnableDHCP", "")))

        For c = 0 To checkcaptions.Count - 1

            ' Bit c of status is the result of check c. For example, status 5 with three captions
            ' marks checks 0 and 2 as Yes and check 1 as No.
            If status And 2 ^ c Then
                checked = " Yes"
            Else
                checked = " No"
            End If
            writer.WriteLine("Checked," & checkcaptions(c) & "," & checked)

        Next

        ' PASS needs every one of the count bits set, which is 2^count-1. With three captions,
        ' only status 7 passes, so 5 gives FAIL.
        If status = (2 ^ checkcaptions.Count) - 1 Then checked = "PASS" Else checked = "FAIL"

        writer.WriteLine("Inspection result," & checked)

        ' Closing the writer flushes the buffered lines to the file.
        writer.Close()

        Return success

    End Function

End Class
