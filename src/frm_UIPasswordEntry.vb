''' <summary>
''' The PIN keypad. The caller sets title, caption, pinlen, allowoverride, allowrfid and showchange,
''' shows the form and reads result (classusers.enumpasswordentryresult) and enteredpin.
''' The PIN is shown as stars with a mark for each digit still to come. OK needs exactly pinlen
''' digits, or with allowoverride any length from 1 to 8. With showchange a Change PIN button
''' gives result CHANGE (the PIN typed is checked the same way). With allowrfid a tag put on the
''' reader that belongs to a user enters that user's PIN. Quit, home and the idle exit give QUIT.
''' Keys: digits, Backspace, Enter, Escape.
''' </summary>
Public Class frm_UIPasswordEntry
    Public title As String = ""
    Public caption As String = ""
    ''' <summary>
    ''' The number of digits OK needs. A value outside 1 to MAXPINLEN makes maxlength allow
    ''' MAXPINLEN digits.
    ''' </summary>
    Public pinlen As Integer = 4
    ''' <summary>
    ''' When set, OK takes any length from 1 to MAXPINLEN instead of exactly pinlen.
    ''' </summary>
    Public allowoverride As Boolean
    Public allowrfid As Boolean
    Public showchange As Boolean
    ''' <summary>
    ''' Set only by finish or by a matching tag, and empty after quit.
    ''' </summary>
    Public enteredpin As String = ""
    ''' <summary>
    ''' Stays QUIT unless the dialog ends through OK, Change PIN or a known tag.
    ''' </summary>
    Public result As classusers.enumpasswordentryresult = classusers.enumpasswordentryresult.QUIT

    Public Const MAXPINLEN As Integer = 8

    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    Private keypics As New List(Of PictureBox)
    ''' <summary>
    ''' In grid order, left to right and top to bottom, three to a row.
    ''' </summary>
    Private ReadOnly keytexts() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "back", "0", "ok"}
    ''' <summary>
    ''' The digits typed so far, never longer than maxlength.
    ''' </summary>
    Private pin As String = ""
    Private presseddown As Object

    Private Sub frm_UIPasswordEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        ' The RFID poll is stopped as well, so a tag cannot set a result after the dialog has
        ' closed.
        timerRFID.Enabled = False
    End Sub

    Private Sub frm_UIPasswordEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        labCaption.Font = ftmenubutton
        labPin.Font = ftmenubutton
        labNote.Font = ftmenuvalue
        If keypics.Count = 0 Then createkeys()

        labCaption.Text = caption
        ' Everything the caller reads is reset, so a dialog closed any other way reports QUIT with
        ' no PIN.
        pin = ""
        enteredpin = ""
        result = classusers.enumpasswordentryresult.QUIT
        presseddown = Nothing
        showpin()
        labNote.Text = ""
        For Each pic As PictureBox In keypics
            drawkey(pic, 1)
        Next
        picChange.Visible = showchange
        ' Change PIN is drawn only when it is shown, with its caption taken from lang.names.
        If showchange Then drawbutton(picChange, 1, lang.names(59), 0)
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home)

        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        timerRFID.Interval = 250
        ' The reader is polled every 250 ms, and only when allowrfid is set.
        timerRFID.Enabled = allowrfid
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Three columns of 140 x 76 keys from y 270: 1-9, then Back, 0, OK.
    ''' </summary>
    Private Sub createkeys()
        For i As Integer = 0 To keytexts.Length - 1
            Dim pic As New PictureBox
            ' Worked: index 10 ("0") is column 1 and row 3, which puts it at x 16 + 154 = 170 and
            ' y 270 + 3 * 84 = 522.
            pic.Location = New Point(16 + (i Mod 3) * 154, 270 + (i \ 3) * 84)
            pic.Size = New Size(140, 76)
            pic.Tag = keytexts(i)
            AddHandler pic.MouseDown, AddressOf key_MouseDown
            AddHandler pic.MouseUp, AddressOf key_MouseUp
            Me.Controls.Add(pic)
            keypics.Add(pic)
        Next
    End Sub

    Private Sub drawkey(ByVal pic As PictureBox, ByVal buttonstate As Integer)
        Dim key As String = CStr(pic.Tag)
        Dim captiontext As String = key
        Dim icon As Integer = 0
        If key = "back" Then captiontext = "Back"
        If key = "ok" Then
            captiontext = "OK"
            icon = classkeyrefs.enumicons.tick
        End If
        drawbutton(pic, buttonstate, captiontext, icon)
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal buttonstate As Integer, ByVal captiontext As String, ByVal icon As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        drawiconbutton(bm, buttonstate, captiontext, icon, True, buttoncolouropt)
        pic.Image = bm
    End Sub

    Private Function maxlength() As Integer
        ' Worked: pinlen 4 allows 4 digits. Pinlen 0, pinlen 12 or allowoverride each allow
        ' MAXPINLEN (8).
        If allowoverride Or pinlen <= 0 Or pinlen > MAXPINLEN Then Return MAXPINLEN
        Return pinlen
    End Function

    ''' <summary>
    ''' A star per digit typed and a mark per digit still needed, e.g. "* * _ _" for 2 of 4.
    ''' </summary>
    Private Sub showpin()
        Dim marks As New List(Of String)
        ' Max keeps every digit visible when an override PIN runs past pinlen, so 6 digits with
        ' pinlen 4 show six stars and no marks.
        For i As Integer = 0 To Math.Max(pinlen, pin.Length) - 1
            marks.Add(If(i < pin.Length, "*", "_"))
        Next
        labPin.Text = String.Join(" ", marks.ToArray())
    End Sub

    ''' <summary>
    ''' One key, from a touch or the keyboard.
    ''' </summary>
    Public Sub presskey(ByVal key As String)
        menus.kickIdleExit(timerIdleExit)
        Select Case key
            Case "ok"
                finish(classusers.enumpasswordentryresult.ENTER)
                ' Leaves before the note is cleared, so a refusal message from finish stays on
                ' screen.
                Exit Sub
            Case "back"
                ' Back on an empty PIN does nothing.
                If pin.Length > 0 Then pin = pin.Substring(0, pin.Length - 1)
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                ' Digits beyond maxlength are dropped without any message.
                If pin.Length < maxlength() Then pin &= key
        End Select
        ' Any key except OK clears a note left by a refused OK or an unknown tag.
        labNote.Text = ""
        showpin()
    End Sub

    ''' <summary>
    ''' ENTER or CHANGE with the PIN typed, if it has the right length.
    ''' </summary>
    Private Sub finish(ByVal how As classusers.enumpasswordentryresult)
        ' An empty PIN is always refused, and without allowoverride the length must equal pinlen.
        ' Worked: with pinlen 4 and allowoverride off, 3 digits show the message; with
        ' allowoverride on, the same 3 digits are accepted.
        If pin.Length = 0 Or (Not allowoverride And pin.Length <> pinlen) Then
            labNote.Text = "Enter " & pinlen.ToString & " digits."
            Exit Sub
        End If
        enteredpin = pin
        result = how
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub quit()
        ' Clearing enteredpin keeps a half-typed PIN from reaching the caller.
        enteredpin = ""
        result = classusers.enumpasswordentryresult.QUIT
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
        drawkey(pic, 1)
        If presseddown Is sender AndAlso pic.ClientRectangle.Contains(e.X, e.Y) Then presskey(CStr(pic.Tag))
        presseddown = Nothing
    End Sub

    Private Sub picChange_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChange.MouseDown
        presseddown = sender
        drawbutton(picChange, 2, lang.names(59), 0)
    End Sub

    Private Sub picChange_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChange.MouseUp
        drawbutton(picChange, 1, lang.names(59), 0)
        ' Change PIN goes through the same length check as OK.
        If presseddown Is sender Then finish(classusers.enumpasswordentryresult.CHANGE)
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

    Private Sub frm_UIPasswordEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        Select Case e.KeyCode
            Case Keys.D0 To Keys.D9
                ' The key code becomes its digit: D7 is 7 above D0, so AscW("0") + 7 gives "7".
                ' The keypad range maps the same way.
                presskey(ChrW(AscW("0"c) + e.KeyCode - Keys.D0).ToString)
            Case Keys.NumPad0 To Keys.NumPad9
                presskey(ChrW(AscW("0"c) + e.KeyCode - Keys.NumPad0).ToString)
            Case Keys.Back
                presskey("back")
            Case Keys.Enter
                presskey("ok")
            Case Keys.Escape
                If e.Shift Then gohome() Else quit()
        End Select
    End Sub

    ''' <summary>
    ''' A tag of a known user on the reader enters that user's PIN.
    ''' </summary>
    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        Dim tagid As String = ""
        Dim foundat As Integer
        ' When ReadRFID returns False, nothing is read this tick and the keypad carries on as
        ' before.
        If Not modpolarimeter.ftdi.ReadRFID(ftdi_rfid_handle, tagid) Then Exit Sub
        ' foundat is used as 1-based, so it must lie from 1 to member.Count before member(foundat
        ' - 1) is read.
        If users.findtagid(tagid, foundat) AndAlso foundat >= 1 AndAlso foundat <= users.member.Count Then
            ' The user's stored PIN is entered directly, without going through the length check in
            ' finish.
            enteredpin = users.member(foundat - 1).pin
            result = classusers.enumpasswordentryresult.ENTER
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' The timer keeps running, so the same tag or another one is tried again on the next
            ' tick.
            labNote.Text = "Unknown tag."
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the shared bitmap each second. Invalidate makes picHeader repaint the same Image
        ' object.
        drawHeader(headerbitmap, title, False, False)
        picHeader.Image = headerbitmap
        picHeader.Invalidate()
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        gohome()
    End Sub

End Class
