''' <summary>
''' The on-screen keyboard behind globals.alphain (classalphain.showdialog). It shows alphain.caption
''' and alphain.text (as typed, hidden as stars, or stars but the last character, by
''' alphain.entrytype) and a keyboard: digits, letters, punctuation, Shift (with allowcase), Space,
''' Back, OK and, with showchange, Change. OK sets alphain.action enter (Change: change) with the
''' text, if the text is long enough (mintextlen) or may be empty (allownull); trailing spaces are
''' cut when trimtrailingspaces. maxtextlen stops the typing (allowfilerestricted is left True by
''' every caller, so no key is off for file names). With allowrfid, a user's tag on the reader
''' enters that user's name and sets loggedinrfid. Quit, home and the idle exit set action quit.
''' shownetworkicon shows the network state beside the caption. The keyboard works too.
''' </summary>
Public Class frm_UIAlphaEntry
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    Private keypics As New List(Of PictureBox)
    Private Shared ReadOnly charrows() As String = {"1234567890", "qwertyuiop", "asdfghjkl'", "zxcvbnm,.-", "_@/\:*?""()"}
    Private entry As String = ""
    Private upper As Boolean
    Private presseddown As Object

    Private Sub frm_UIAlphaEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        timerRFID.Enabled = False
    End Sub

    Private Sub frm_UIAlphaEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        labCaption.Font = ftmenubutton
        labText.Font = ftmenubutton
        labNote.Font = ftmenuvalue
        labNetwork.Font = ftmenuvalue

        labCaption.Text = alphain.caption
        entry = If(alphain.text, "")
        upper = Not alphain.lcase
        alphain.loggedinrfid = False
        presseddown = Nothing
        createkeys()
        showentry()
        shownote("")
        shownetwork()
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
        drawbutton(picHome, 1, lang.keyrefs(35), classkeyrefs.enumicons.home, True)

        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        timerRFID.Interval = 250
        timerRFID.Enabled = alphain.allowrfid
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Ten columns of 42 x 60 keys from y 240 for the character rows, then a row of Shift, Space,
    ''' (Change,) Back and OK. Made anew each time, as the last row depends on showchange.
    ''' </summary>
    Private Sub createkeys()
        For Each pic As PictureBox In keypics
            Me.Controls.Remove(pic)
            pic.Dispose()
        Next
        keypics.Clear()
        For row As Integer = 0 To charrows.Length - 1
            For col As Integer = 0 To charrows(row).Length - 1
                addkey(charrows(row).Substring(col, 1), row, col, 1)
            Next
        Next
        Dim last As Integer = charrows.Length
        addkey("shift", last, 0, 2)
        If alphain.showchange Then
            addkey("space", last, 2, 2)
            addkey("change", last, 4, 2)
        Else
            addkey("space", last, 2, 4)
        End If
        addkey("back", last, 6, 2)
        addkey("ok", last, 8, 2)
        For Each pic As PictureBox In keypics
            drawkey(pic, 1)
        Next
    End Sub

    Private Sub addkey(ByVal key As String, ByVal row As Integer, ByVal col As Integer, ByVal span As Integer)
        Dim pic As New PictureBox
        pic.Location = New Point(16 + col * 45, 240 + row * 66)
        pic.Size = New Size(42 * span + 3 * (span - 1), 60)
        pic.Tag = key
        AddHandler pic.MouseDown, AddressOf key_MouseDown
        AddHandler pic.MouseUp, AddressOf key_MouseUp
        Me.Controls.Add(pic)
        keypics.Add(pic)
    End Sub

    Private Function keyenabled(ByVal key As String) As Boolean
        If key = "shift" Then Return alphain.allowcase
        Return True
    End Function

    Private Function keycaption(ByVal key As String) As String
        Select Case key
            Case "shift" : Return "Shift"
            Case "space" : Return "Space"
            Case "change" : Return "Change"
            Case "back" : Return "Back"
            Case "ok" : Return "OK"
        End Select
        Return casedchar(key)
    End Function

    Private Function casedchar(ByVal key As String) As String
        If upper Then Return key.ToUpperInvariant Else Return key.ToLowerInvariant
    End Function

    Private Sub drawkey(ByVal pic As PictureBox, ByVal buttonstate As Integer)
        Dim key As String = CStr(pic.Tag)
        Dim enabled As Boolean = keyenabled(key)
        If key = "shift" And upper And enabled And buttonstate = 1 Then buttonstate = 2
        drawbutton(pic, buttonstate, keycaption(key), 0, enabled)
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal buttonstate As Integer, ByVal caption As String, ByVal icon As Integer, ByVal enabled As Boolean)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        If Not enabled Then buttonstate = 0
        drawiconbutton(bm, buttonstate, caption, icon, enabled, buttoncolouropt)
        pic.Image = bm
    End Sub

    ''' <summary>
    ''' The text as alphain.entrytype asks: as it is, all stars, or stars but the last character.
    ''' </summary>
    Private Sub showentry()
        Select Case alphain.entrytype
            Case classalphain.enumentrytypes.hide
                labText.Text = New String("*"c, entry.Length)
            Case classalphain.enumentrytypes.reveallastchr
                If entry.Length > 0 Then
                    labText.Text = New String("*"c, entry.Length - 1) & entry.Substring(entry.Length - 1)
                Else
                    labText.Text = ""
                End If
            Case Else
                labText.Text = entry
        End Select
    End Sub

    Private Sub shownote(ByVal message As String)
        If message <> "" Then
            labNote.ForeColor = COLOUR_HEADER_DANGER
            labNote.Text = message
        Else
            labNote.ForeColor = Color.Black
            labNote.Text = If(alphain.note, "")
        End If
    End Sub

    ''' <summary>
    ''' "LAN" beside the caption: white when the network is reachable, grey when not, struck
    ''' through when the authentication server cannot be reached.
    ''' </summary>
    Private Sub shownetwork()
        Dim icon As classalphain.enumnetworkicon = alphain.shownetworkicon
        labNetwork.Visible = icon <> classalphain.enumnetworkicon.none
        If Not labNetwork.Visible Then Exit Sub
        If icon = classalphain.enumnetworkicon.grey Or icon = classalphain.enumnetworkicon.greyslashed Then
            labNetwork.ForeColor = Color.Gray
        Else
            labNetwork.ForeColor = Color.Black
        End If
        If icon = classalphain.enumnetworkicon.whiteslashed Or icon = classalphain.enumnetworkicon.greyslashed Then
            labNetwork.Font = New Font(labNetwork.Font, labNetwork.Font.Style Or FontStyle.Strikeout)
        End If
    End Sub

    ''' <summary>
    ''' One key, from a touch or the keyboard: a character key gives its character.
    ''' </summary>
    Public Sub presskey(ByVal key As String)
        menus.kickIdleExit(timerIdleExit)
        If Not keyenabled(key) Then Exit Sub
        Select Case key
            Case "ok"
                finish(classalphain.alphainaction.enter)
                Exit Sub
            Case "change"
                finish(classalphain.alphainaction.change)
                Exit Sub
            Case "shift"
                upper = Not upper
                For Each pic As PictureBox In keypics
                    drawkey(pic, 1)
                Next
                Exit Sub
            Case "back"
                If entry.Length > 0 Then entry = entry.Substring(0, entry.Length - 1)
            Case "space"
                typechar(" ")
            Case Else
                typechar(casedchar(key))
        End Select
        shownote("")
        showentry()
    End Sub

    Private Sub typechar(ByVal c As String)
        If alphain.maxtextlen > 0 AndAlso entry.Length >= alphain.maxtextlen Then Exit Sub
        entry &= c
    End Sub

    ''' <summary>
    ''' Hands the text back with action enter or change, unless it is too short or empty.
    ''' </summary>
    Private Sub finish(ByVal how As classalphain.alphainaction)
        Dim text As String = entry
        If alphain.trimtrailingspaces Then text = text.TrimEnd(" "c)
        If text = "" And Not alphain.allownull Then
            shownote("Enter a text.")
            Exit Sub
        End If
        If alphain.mintextlen > 0 AndAlso text.Length < alphain.mintextlen Then
            shownote("Enter at least " & alphain.mintextlen.ToString & " characters.")
            Exit Sub
        End If
        alphain.text = text
        alphain.action = how
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub quit()
        alphain.action = classalphain.alphainaction.quit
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

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        presseddown = sender
        drawbutton(picQuit, 2, lang.keyrefs(1), classkeyrefs.enumicons.quit, True)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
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

    ''' <summary>
    ''' Typed characters come through KeyPress (so the keyboard's own case and symbols count);
    ''' Backspace, Enter and Escape through KeyDown.
    ''' </summary>
    Private Sub frm_UIAlphaEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Back
                presskey("back")
                e.SuppressKeyPress = True
            Case Keys.Enter
                presskey("ok")
                e.SuppressKeyPress = True
            Case Keys.Escape
                If e.Shift Then gohome() Else quit()
                e.SuppressKeyPress = True
        End Select
    End Sub

    Private Sub frm_UIAlphaEntry_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If Char.IsControl(e.KeyChar) Then Exit Sub
        Dim c As String = e.KeyChar.ToString
        menus.kickIdleExit(timerIdleExit)
        If Char.IsLetter(e.KeyChar) And Not alphain.allowcase Then c = casedchar(c)
        typechar(c)
        shownote("")
        showentry()
    End Sub

    ''' <summary>
    ''' A tag of a known user on the reader enters that user's name.
    ''' </summary>
    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        Dim tagid As String = ""
        Dim foundat As Integer
        If Not modpolarimeter.ftdi.ReadRFID(ftdi_rfid_handle, tagid) Then Exit Sub
        If users.findtagid(tagid, foundat) AndAlso foundat >= 1 AndAlso foundat <= users.member.Count Then
            alphain.text = users.member(foundat - 1).name
            alphain.loggedinrfid = True
            alphain.action = classalphain.alphainaction.enter
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            shownote("Unknown tag.")
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, alphain.title, False, False)
        picHeader.Image = headerbitmap
        picHeader.Invalidate()
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        gohome()
    End Sub

End Class
