''' <summary>
''' The number keypad behind globals.numin: the caption, a display that starts with the current
''' value, the note (and the allowed range), and the keys 0-9, ".", "-" (changes the sign), Back
''' and OK. The first digit typed replaces the value shown. OK checks the number with numin
''' (range, zero) and either closes with it or shows why it is refused; quit, home and the idle
''' exit close without it. The keyboard works too: digits, ".", "-", Backspace, Enter, Escape.
''' </summary>
Public Class frm_UINumberEntry
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    ''' <summary>
    ''' Built once by createkeys in keytexts order, and each control's Tag holds its key text.
    ''' </summary>
    Private keypics As New List(Of PictureBox)
    ''' <summary>
    ''' Key texts in keypad order; "back" and "ok" are the two command keys.
    ''' </summary>
    Private ReadOnly keytexts() As String = {"7", "8", "9", "back", "4", "5", "6", "-", "1", "2", "3", ".", "0", "ok"}
    ''' <summary>
    ''' The text shown in the display. Each edit goes through numin.keyentry, and numin.checkentry
    ''' checks the result on OK.
    ''' </summary>
    Private entry As String = ""
    ''' <summary>
    ''' True until the first key: a digit or point then replaces the value shown.
    ''' </summary>
    Private fresh As Boolean
    ''' <summary>
    ''' The control a press began on; a release counts only on that same control.
    ''' </summary>
    Private presseddown As Object

    Private Sub frm_UINumberEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stopping both timers keeps a header redraw or an idle exit from firing after the dialog
        ' has closed.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frm_UINumberEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        labCaption.Font = ftmenubutton
        labDisplay.Font = ftmenubutton
        labNote.Font = ftmenuvalue
        ' Keys are created only when none exist, so a later Load reuses them instead of adding a
        ' second set.
        If keypics.Count = 0 Then createkeys()

        labCaption.Text = numin.caption
        ' The display starts from the current value as numin formats it, and fresh lets the first
        ' digit replace it.
        entry = numin.formatvalue(numin.value)
        fresh = True
        presseddown = Nothing
        showentry()
        ' An empty message shows numin.note and the range instead of a refusal.
        shownote("")
        ' Every key is redrawn, so a key turned off by allowpoint or allownegative starts out in
        ' state 0.
        For Each pic As PictureBox In keypics
            drawkey(pic, 1)
        Next
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home)

        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Four columns of 106 x 76 keys from y 270; "0" and OK take two columns each on the last row.
    ''' </summary>
    Private Sub createkeys()
        For i As Integer = 0 To keytexts.Length - 1
            Dim pic As New PictureBox
            Dim col As Integer = i Mod 4
            ' Worked: index 7 ("-") is row 7 \ 4 = 1 and column 7 Mod 4 = 3, which puts it at x 16
            ' + 3 * 114 = 358 and y 270 + 84 = 354.
            Dim row As Integer = i \ 4
            Dim span As Integer = 1
            If keytexts(i) = "0" Then
                col = 0
                span = 2
            ElseIf keytexts(i) = "ok" Then
                ' By its index, ok (index 13) would fall in column 1. It is moved to column 2,
                ' leaving columns 0 and 1 to the wide 0 key.
                col = 2
                span = 2
            End If
            pic.Location = New Point(16 + col * 114, 270 + row * 84)
            ' A key two columns wide is 106 * 2 + 8 = 220 pixels, which also covers the 8-pixel
            ' gap between the columns.
            pic.Size = New Size(106 * span + 8 * (span - 1), 76)
            pic.Tag = keytexts(i)
            ' The handlers are attached by hand because these controls are made at run time.
            AddHandler pic.MouseDown, AddressOf key_MouseDown
            AddHandler pic.MouseUp, AddressOf key_MouseUp
            Me.Controls.Add(pic)
            keypics.Add(pic)
        Next
    End Sub

    Private Function keyenabled(ByVal key As String) As Boolean
        ' Only "." and "-" can be turned off; the digits, Back and OK are always enabled.
        If key = "." Then Return numin.allowpoint
        If key = "-" Then Return numin.allownegative
        Return True
    End Function

    Private Function keycaption(ByVal key As String) As String
        If key = "back" Then Return "Back"
        If key = "ok" Then Return "OK"
        Return key
    End Function

    Private Sub drawkey(ByVal pic As PictureBox, ByVal buttonstate As Integer)
        Dim key As String = CStr(pic.Tag)
        Dim icon As Integer = If(key = "ok", classkeyrefs.enumicons.tick, 0)
        Dim enabled As Boolean = keyenabled(key)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        ' A disabled key is drawn in state 0, whatever state was asked for.
        drawiconbutton(bm, If(enabled, buttonstate, 0), keycaption(key), icon, enabled, buttoncolouropt)
        pic.Image = bm
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal buttonstate As Integer, ByVal caption As String, ByVal icon As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        drawiconbutton(bm, buttonstate, caption, icon, True, buttoncolouropt)
        pic.Image = bm
    End Sub

    Private Sub showentry()
        labDisplay.Text = entry
    End Sub

    ''' <summary>
    ''' The note line shows numin.note and the allowed range, or a refusal message in its place.
    ''' </summary>
    Private Sub shownote(ByVal message As String)
        If message <> "" Then
            labNote.ForeColor = COLOUR_HEADER_DANGER
            labNote.Text = message
        Else
            labNote.ForeColor = Color.Black
            labNote.Text = numin.note
            ' The range needs both limitrange and showrange, and it goes on its own line under any
            ' note.
            If numin.limitrange And numin.showrange Then
                If labNote.Text <> "" Then labNote.Text &= vbCrLf
                labNote.Text &= "Range: " & numin.rangetext()
            End If
        End If
    End Sub

    ''' <summary>
    ''' One key, from a touch or the keyboard.
    ''' </summary>
    Public Sub presskey(ByVal key As String)
        menus.kickIdleExit(timerIdleExit)
        ' Checked here so that touch and keyboard both ignore a disabled key.
        If Not keyenabled(key) Then Exit Sub
        Select Case key
            Case "ok"
                acceptentry()
                ' Leaves before fresh and the note are touched, so a refusal message from
                ' acceptentry stays on screen.
                Exit Sub
            Case "back"
                ' Back on the untouched value clears all of it. After that, Back passes the
                ' backspace character to numin.keyentry.
                If fresh Then entry = "" Else entry = numin.keyentry(entry, ChrW(8))
            Case "-"
                ' The minus key never clears a fresh value, so it works on the value shown.
                entry = numin.keyentry(entry, "-"c)
            Case Else
                ' The first digit or point starts from an empty entry instead of from the value
                ' shown.
                If fresh Then entry = ""
                entry = numin.keyentry(entry, key(0))
        End Select
        fresh = False
        showentry()
        ' Any edit clears an earlier refusal and brings the note back.
        shownote("")
    End Sub

    Private Sub acceptentry()
        Dim v As Double
        ' checkentry returns an empty string and puts the number in v when it accepts, or returns
        ' the reason when it refuses.
        Dim message As String = numin.checkentry(entry, v)
        If message <> "" Then
            shownote(message)
            Exit Sub
        End If
        ' numin.value is written only on success, so quit and home leave it as it was.
        numin.value = v
        numin.action = classnumin.actionresults.entered
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub quit()
        numin.action = classnumin.actionresults.quit
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub gohome()
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        quit()
    End Sub

    Private Sub key_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        presseddown = sender
        drawkey(CType(sender, PictureBox), 2)
    End Sub

    Private Sub key_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim pic As PictureBox = CType(sender, PictureBox)
        ' Redrawn unpressed before acting, so the key is reset even when the release does not
        ' count.
        drawkey(pic, 1)
        If presseddown Is sender AndAlso pic.ClientRectangle.Contains(e.X, e.Y) Then presskey(CStr(pic.Tag))
        presseddown = Nothing
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        presseddown = sender
        drawbutton(picQuit, 2, lang.keyrefs(1), classkeyrefs.enumicons.quit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        If presseddown Is sender Then quit()
        presseddown = Nothing
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        presseddown = sender
        drawbutton(picHome, 2, lang.keyrefs(35), classkeyrefs.enumicons.home)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home)
        If presseddown Is sender Then gohome()
        presseddown = Nothing
    End Sub

    Private Sub frm_UINumberEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        Select Case e.KeyCode
            Case Windows.Forms.Keys.D0 To Windows.Forms.Keys.D9
                ' The key code becomes its digit: D5 is 5 above D0, so AscW("0") + 5 gives "5".
                ' The keypad range below maps the same way.
                presskey(ChrW(AscW("0"c) + e.KeyCode - Windows.Forms.Keys.D0).ToString)
            Case Windows.Forms.Keys.NumPad0 To Windows.Forms.Keys.NumPad9
                presskey(ChrW(AscW("0"c) + e.KeyCode - Windows.Forms.Keys.NumPad0).ToString)
            Case Windows.Forms.Keys.OemPeriod, Windows.Forms.Keys.Decimal
                presskey(".")
            Case Windows.Forms.Keys.OemMinus, Windows.Forms.Keys.Subtract
                presskey("-")
            Case Windows.Forms.Keys.Back
                presskey("back")
            Case Windows.Forms.Keys.Enter
                presskey("ok")
            Case Windows.Forms.Keys.Escape
                ' Shift+Escape leaves as home does, and plain Escape only quits.
                If e.Shift Then gohome() Else quit()
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the shared bitmap each second. Invalidate makes picHeader repaint the same Image
        ' object.
        drawHeader(headerbitmap, numin.title, False, False)
        picHeader.Image = headerbitmap
        picHeader.Invalidate()
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        gohome()
    End Sub

End Class
