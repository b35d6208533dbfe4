' Shows a modal popup with a message, an optional icon, up to three option buttons plus Quit and
' Home, and reports how it closed through msgpopup.result while setting DialogResult. Load counts
' the captions, sizes and places the option buttons under the measured message text, and starts
' three timers: one polls for outside events (tick, RFID tag, FTDI device count, USB stick), one
' redraws the header every second, and one handles idle exit. Keys and mouse share a
' press-then-release rule: keydownvalue records the press, and a release acts only when it
' matches. Option results are 1, 2 or 4, Quit and Home give 32, and the polled events give 64 up
' to 2048.
Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging
Imports ADP600.colourandconnect.usbdisk
Imports ADP600.modpolarimeter.ftdi

Public Class frm_UIPopupMessage
    Dim bmquit, bmhome, bmoption0, bmoption1, bmoption2 As Bitmap
    ''' <summary>
    ''' noofoptions is the number of non-empty captions. curpos is the index of the option
    ''' highlighted from the keyboard, moved by Left and Right with wraparound.
    ''' </summary>
    Dim noofoptions, curpos As Integer
    ''' <summary>
    ''' Holds the press that arms a release. It starts at -1 and is reset to 0 in Load. The Quit and
    ''' Home mouse-down handlers set it to Keys.Escape.
    ''' </summary>
    Dim keydownvalue As Integer = -1
    ''' <summary>
    ''' Stops all three timers so that no poll or idle tick can set a result or DialogResult once
    ''' the form is closing.
    ''' </summary>
    Private Sub frm_UIPopupMessage_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerTickReady.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frm_UIPopupMessage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthesized left-button event lets keys reuse the mouse handlers, which ignore its
        ' coordinates.
        Dim mouseup As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        keydownvalue = e.KeyValue()
        showcursor = True
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.Escape
                ' Shift+Escape acts as Home and plain Escape as Quit. Both mouse-down handlers set
                ' keydownvalue to Keys.Escape, which equals Escape's KeyValue, so the matching
                ' key-up passes their release guard.
                If e.Shift Then
                    picHome_MouseDown(sender, mouseup)
                Else
                    picQuit_MouseDown(sender, mouseup)
                End If
            Case Keys.Enter

        End Select
    End Sub

    Private Sub frm_UIPopupMessage_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mouseup As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        menus.kickIdleExit(timerIdleExit)
        ' The release acts only when it matches the last press. Because Load sets keydownvalue to
        ' 0, a key released just after the popup opens does nothing.
        If keydownvalue = e.KeyValue() Then
            Select Case e.KeyCode
                Case Keys.Escape
                    If e.Shift Then
                        picHome_MouseUp(sender, mouseup)
                    Else
                        picQuit_MouseUp(sender, mouseup)
                    End If
                Case Keys.Enter
                    ' Enter returns the same code as tapping the highlighted option: 2 ^ curpos
                    ' gives 1, 2 or 4. With no options there is nothing to answer.
                    If noofoptions > 0 Then
                        msgpopup.result = 2 ^ curpos
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                    End If
                ' With three options, Left from 0 wraps to 2 and Right from 2 wraps to 0.
                ' drawOptions then moves the highlight.
                Case Keys.Left
                    curpos -= 1
                    If curpos < 0 Then
                        curpos = noofoptions - 1
                    End If
                    drawOptions()
                Case Keys.Right
                    curpos += 1
                    If curpos >= noofoptions Then
                        curpos = 0
                    End If
                    drawOptions()
            End Select
        End If
    End Sub

    Private Sub frm_UIPopupMessage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim buttonheight As Integer

        Me.BackColor = mainbackcolour
        Me.Size = New Size(480, 800)
        picSeparator0.BackColor = separatorcolor
        curpos = 0
        keydownvalue = 0

        countnumberofotions()
        If noofoptions > 0 Then
            ' The 448-pixel row is shared among the buttons with 6-pixel gaps. Because "/" yields
            ' a Double that is rounded when stored in an Integer, three buttons give (448-12)/3 =
            ' 145.33, stored as 145, with lefts 16, 167 and 318. Two buttons give 221 each, and
            ' one gives 448.
            Dim buttonwidth As Integer = (448 - ((noofoptions - 1) * 6)) / noofoptions
            ' The message height is measured in the same 356x468 box that Paint draws into, then
            ' 132 is added and the result is clamped to 136..534. The buttons sit at that height
            ' plus 64. For example, text 60 pixels high gives 192 and a button top of 256.
            buttonheight = measuretextheight(msgpopup.message, New RectangleF(0, 0, 356, 468), ftmenubutton) + 124 + 8
            If buttonheight > 534 Then
                buttonheight = 534
            ElseIf buttonheight < 136 Then
                buttonheight = 136
            End If
            picOption0.Width = buttonwidth
            picOption0.Top = buttonheight + 64
            picOption0.Left = 16
            If noofoptions > 1 Then
                picOption1.Width = buttonwidth
                picOption1.Top = buttonheight + 64
                picOption1.Left = 16 + buttonwidth + 6
                If noofoptions > 2 Then
                    picOption2.Width = buttonwidth
                    picOption2.Top = buttonheight + 64
                    picOption2.Left = 16 + buttonwidth + 6 + buttonwidth + 6
                End If
            End If
        End If

        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        ' Draws Quit and Home in state 1; the mouse-down handlers redraw them in state 2.
        updateQuit(1, picQuit)
        updateHome(1, picHome)
        If noofoptions > 0 Then
            bmoption0 = New Bitmap(picOption0.Width, picOption0.Height, defaultBitmapFormat)
        End If
        If noofoptions > 1 Then
            bmoption1 = New Bitmap(picOption1.Width, picOption1.Height, defaultBitmapFormat)
        End If
        If noofoptions > 2 Then
            bmoption2 = New Bitmap(picOption1.Width, picOption1.Height, defaultBitmapFormat)
        End If
        ' showcursor is shared state and may already be True, in which case option 0 starts
        ' highlighted because curpos is 0.
        drawOptions()

        picOption0.Visible = (noofoptions > 0)
        picOption1.Visible = (noofoptions > 1)
        picOption2.Visible = (noofoptions > 2)

        ' Polls once per second while watching the FTDI device count, and every 250 ms otherwise.
        If msgpopup.exitonftdiempty Or msgpopup.exitonftdisingle Then
            timerTickReady.Interval = 1000
        Else
            timerTickReady.Interval = 250
        End If
        timerTickReady.Enabled = True

        ' Called directly so the header appears at once instead of after the first one-second
        ' tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Checks each enabled exit condition on every tick. If several fire in the same tick, the
    ''' later check overwrites the result; for example, a tick and an RFID read together leave 64.
    ''' </summary>
    Private Sub timerTickReady_Tick() Handles timerTickReady.Tick
        If msgpopup.exitontick Then
            If tec.intick() Then
                msgpopup.result = 128
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonrfid Then
            ' The tag text is not used; only whether the read succeeded matters.
            Dim rfid_tagid As String = ""
            If modpolarimeter.ftdi.ReadRFID(ftdi_rfid_handle, rfid_tagid) Then
                msgpopup.result = 64
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonftdiempty Then
            ' Returns 256 once no device with the instrument's RFID serial number is counted.
            If modpolarimeter.ftdi.noofdevices(instrument.ftdirfidserialno) = 0 Then
                msgpopup.result = 256
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonftdisingle Then
            ' Returns 512 when exactly one such device is counted.
            If modpolarimeter.ftdi.noofdevices(instrument.ftdirfidserialno) = 1 Then
                msgpopup.result = 512
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonUSBMemorystickConnected Then
            ' Returns 1024 when at least one USB disk is counted and 2048 when none is, so the two
            ' conditions watch opposite transitions.
            If noofusbdisks(True) > 0 Then
                msgpopup.result = 1024
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonUSBMemorystickDisconnected Then
            If noofusbdisks(True) = 0 Then
                msgpopup.result = 2048
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
    End Sub

    Private Sub drawOptions()
        ' An option is drawn in state 2 only when showcursor is set and curpos equals its index,
        ' so purely mouse-driven use shows no highlight.
        If showcursor And curpos = 0 Then
            drawOption0(2)
        Else
            drawOption0(1)
        End If
        If showcursor And curpos = 1 Then
            drawOption1(2)
        Else
            drawOption1(1)
        End If
        If showcursor And curpos = 2 Then
            drawOption2(2)
        Else
            drawOption2(1)
        End If
    End Sub

    Private Sub frm_UIPopupMessage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim dispmessagerect As Rectangle
        e.Graphics.Clear(mainbackcolour)
        'draw icon if present
        If msgpopup.icon > 0 Then
            ' The icon resource is a column of 73x73 tiles, and icon numbers start at 1. Icon 3
            ' reads source y = 146 and is drawn at (17,124). A value of 0 or less draws nothing.
            e.Graphics.DrawImage(My.Resources.bm_msgboxicons, New Rectangle(17, 124, 73, 73), New Rectangle(0, 73 * (msgpopup.icon - 1), 73, 73), GraphicsUnit.Pixel)
        End If

        ' Uses the same size as the measuring box in Load, so the button row lands below the
        ' wrapped text.
        dispmessagerect = New Rectangle(112, 132, 356, 468)
        DrawStringLeftAlign(e.Graphics, msgpopup.message, ftmenubutton, sbtextonform, dispmessagerect)
    End Sub

    ''' <summary>
    ''' Counts non-empty captions regardless of their positions. Captions "Yes", "" and "No" give 2,
    ''' and buttons 0 and 1 are shown.
    ''' </summary>
    Private Sub countnumberofotions()
        noofoptions = 0
        If msgpopup.softCaptions(0) <> "" Then
            noofoptions += 1
        End If
        If msgpopup.softCaptions(1) <> "" Then
            noofoptions += 1
        End If
        If msgpopup.softCaptions(2) <> "" Then
            noofoptions += 1
        End If
        If msgpopup.softCaptions(3) <> "" Then
            noofoptions += 1
        End If
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        ' A fresh bitmap is drawn on each call, and the previous image is disposed before the swap
        ' so repeated presses do not pile up bitmaps.
        Dim bm As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(bm, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        If picQuit.Image IsNot Nothing Then picQuit.Image.Dispose()
        picQuit.Image = bm
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bm As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(bm, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        If picHome.Image IsNot Nothing Then picHome.Image.Dispose()
        picHome.Image = bm
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        keydownvalue = Keys.Escape
        updateQuit(2, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Only a press that started on Quit, or the Escape key, closes the form; it returns 32
        ' with Cancel.
        If keydownvalue = Keys.Escape Then
            msgpopup.result = 32
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub
    'Blank screen will play timer if available
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the shared header bitmap with the popup title and reassigns it to picHeader on
        ' each tick.
        drawHeader(headerbitmap, msgpopup.title, False, Not frmBlankScreen.timerDrawInfoHeader.Enabled)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub picOption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption0.MouseDown, picOption1.MouseDown, picOption2.MouseDown
        Dim tag As Integer
        With CType(sender, PictureBox)
            ' The Tag value is converted to the option index, which picks both the option to
            ' redraw and the result.
            tag = .Tag()
            menus.kickIdleExit(timerIdleExit)
            Select Case tag
                Case 0
                    drawOption0(2)
                Case 1
                    drawOption1(2)
                Case 2
                    drawOption2(2)
            End Select
        End With
    End Sub

    Private Sub picOption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption0.MouseUp, picOption1.MouseUp, picOption2.MouseUp
        Dim tag As Integer
        With CType(sender, PictureBox)
            tag = .Tag()
            Select Case tag
                Case 0
                    drawOption0(1)
                Case 1
                    drawOption1(1)
                Case 2
                    drawOption2(1)
            End Select
            ' A tag at or beyond the option count does not answer and only keeps the idle timer
            ' alive. Otherwise the result is 2 ^ tag, so tag 2 returns 4.
            If tag < noofoptions Then
                msgpopup.result = 2 ^ tag
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Else
                menus.kickIdleExit(timerIdleExit)
            End If
        End With
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        menus.kickIdleExit(timerIdleExit)
        keydownvalue = Keys.Escape
        updateHome(2, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        If keydownvalue = Keys.Escape Then
            ' Home also ORs the homepress flag into menus.quittomeasurementdisplay, keeping any
            ' flags already set, then closes like Quit with 32.
            menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
            msgpopup.result = 32
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' Idle exit happens only when the popup allows it. Forcing keydownvalue lets
        ' picHome_MouseUp pass its guard and close as a Home press; passing Nothing is harmless
        ' because that handler reads neither argument.
        If msgpopup.exitonidle Then
            menus.actionIdleExit(timerIdleExit)
            keydownvalue = Keys.Escape
            picHome_MouseUp(Nothing, Nothing)
        End If
    End Sub
End Class
