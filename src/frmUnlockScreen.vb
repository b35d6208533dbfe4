''' <summary>
''' The startup lock (config.service.startuplock, turned on in Service Settings with the warning
''' that a keycode will be required). frmBlankScreen_Load shows it modally before the standby
''' screen. The keycode is the PIN of a user with maintenance rights, entered through the
''' instrument's login (users.login). The screen has no way out other than a valid keycode.
''' </summary>
Public Class frmUnlockScreen

    Private Const TITLE As String = "Startup Lock"
    Private WithEvents timerUpdateHeader As New Timer
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    Private unlocked As Boolean = False

    Private Sub frmUnlockScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        unlocked = False

        drawmessage()
        updateUnlock(1)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Only an unlock, or the application ending, closes the screen.
    ''' </summary>
    Private Sub frmUnlockScreen_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not unlocked And e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Exit Sub
        End If
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, TITLE, False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub drawmessage()
        Dim bm As New Bitmap(picMessage.Width, picMessage.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Center
        g.Clear(mainbackcolour)
        g.DrawString("This instrument is locked.", ftmenubutton, stdbrushblack, New RectangleF(0, 20, bm.Width, 30), sf)
        g.DrawString("Press Unlock and enter the keycode to use it.", ftmenuvalue, stdbrushblack, New RectangleF(0, 70, bm.Width, 60), sf)
        g.Dispose()
        picMessage.Image = bm
    End Sub

    Private Sub updateUnlock(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picUnlock.Width, picUnlock.Height)
        drawiconbutton(bm, buttonstate, "Unlock", 0, True, buttoncolouropt)
        picUnlock.Image = bm
    End Sub

    ''' <summary>
    ''' Asks for the keycode through the login. A user without maintenance rights is told so; a
    ''' wrong PIN is reported by the login itself. Whoever entered it is logged out again, so the
    ''' standby screen starts with nobody logged in.
    ''' </summary>
    Private Sub unlock()
        If users.login(TITLE) Then
            If (users.loggedinuser.rights And classusers.enumrights.MAINTENANCE) <> 0 Then
                unlocked = True
            Else
                msgpopup.showdialog(TITLE, "This keycode cannot unlock the instrument.", "", 9, False, False, False, False, False, True, False, False)
            End If
        End If
        users.logoutuser()
        If unlocked Then Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picUnlock_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUnlock.MouseDown
        updateUnlock(2)
    End Sub

    Private Sub picUnlock_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUnlock.MouseUp
        updateUnlock(1)
        unlock()
    End Sub

    Private Sub frmUnlockScreen_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Enter Then unlock()
    End Sub

End Class
