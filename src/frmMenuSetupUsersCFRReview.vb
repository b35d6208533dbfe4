Imports Microsoft.WindowsCE.Forms

''' <summary>
''' The last step of making a user at high or cfr protection (classusers.createnewuser): the user
''' name and full name are shown for checking before the user is made, since every result,
''' signature and audit trail entry of the user carries them. Confirm returns DialogResult.Yes
''' (the user is made); Cancel, Quit, Home and an idle exit return DialogResult.No.
''' </summary>
Public Class frmMenuSetupUsersCFRReview

    ''' <summary>
    ''' Set by the caller before the form is shown. drawreview draws them only once, on Load, so a
    ''' later change is not shown.
    ''' </summary>
    Public username As String = ""
    Public actname As String = ""

    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Both timers stop on closing, so neither ticks for a form that is no longer shown.
    ''' </summary>
    Private Sub frmMenuSetupUsersCFRReview_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frmMenuSetupUsersCFRReview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        ' Buttons start in state 1. MouseDown redraws them in state 2, and MouseUp closes the form
        ' without redrawing.
        updateQuit(1)
        updateHome(1)
        updateConfirm(1)
        updateCancel(1)
        drawreview()
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        ' The idle timer starts here. Every key press kicks it, and when it runs out it acts as
        ' Home.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' KeyDown only draws the matching button pressed; the result is set on KeyUp, as with a touch.
    ''' </summary>
    Private Sub frmMenuSetupUsersCFRReview_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        menus.kickIdleExit(timerIdleExit)
        ' As the touch buttons: Shift+Escape is Home, Escape Quit, Enter Confirm.
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    ' The handlers use neither argument, so Nothing is passed for both.
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Enter
                picConfirm_MouseDown(Nothing, Nothing)
        End Select
    End Sub

    Private Sub frmMenuSetupUsersCFRReview_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Enter
                picConfirm_MouseUp(Nothing, Nothing)
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, lang.names(165), False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' An idle timeout acts like a Home press: the user is not made.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        ' Going through picHome_MouseUp sets homepress as well as the No result, so an idle exit
        ' leaves exactly as a Home press does.
        picHome_MouseUp(picHome, Nothing)
    End Sub

    ''' <summary>
    ''' The explanation, the two names, and how the user's password is set.
    ''' </summary>
    Private Sub drawreview()
        ' A new bitmap is drawn each time. The old image is disposed only after picReview shows
        ' the new one.
        Dim bm As New Bitmap(picReview.Width, picReview.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim ftcaption As Font = CreateFont(ftmenuvalue.Name, 12, LogFontWeight.Normal, LogFontQuality.ClearType)
        Dim ftvalue As Font = CreateFont(ftmenuvalue.Name, 14, LogFontWeight.Bold, LogFontQuality.ClearType)
        Dim width As Integer = bm.Width - 32
        Dim y As Integer = 16
        g.Clear(mainbackcolour)

        Dim text As String = "Please check the new user before it is made. At this protection level the user name and " & _
                             "full name are recorded with every result, signature and audit trail entry of the user."
        DrawStringLeftAlign(g, text, ftcaption, sbtextonform, New Rectangle(16, y, width, 200))
        ' Each block moves y down by its measured, wrapped height plus a gap. For example, if the
        ' explanation measures 40, the user name caption is drawn at 16 + 40 + 24 = 80.
        y += measuretextheight(text, New RectangleF(0, 0, width, 200), ftcaption) + 24

        g.DrawString(lang.names(160) & ":", ftcaption, sbtextonform, 16, y)
        y += 24
        ' Names are indented 32 and wrap within a box 60 high, one font size larger than the
        ' captions.
        DrawStringLeftAlign(g, username, ftvalue, sbtextonform, New Rectangle(32, y, width - 16, 60))
        y += measuretextheight(username, New RectangleF(0, 0, width - 16, 60), ftvalue) + 16

        g.DrawString(lang.names(396) & ":", ftcaption, sbtextonform, 16, y)
        y += 24
        DrawStringLeftAlign(g, actname, ftvalue, sbtextonform, New Rectangle(32, y, width - 16, 60))
        y += measuretextheight(actname, New RectangleF(0, 0, width - 16, 60), ftvalue) + 24

        ' createnewuser asks for no PIN at cfr protection or with network sign-in.
        If users.selectiontype = classusers.selectiontypes.networkauthorisation Then
            ' Network sign-in is checked before cfr, so its note wins when both apply. At any
            ' other setting no note is drawn.
            text = "The password is checked by the network sign-in server."
        ElseIf users.protectionlevel = classusers.protectionlevels.cfr Then
            text = "The user chooses a password at the first login."
        Else
            text = ""
        End If
        ' The last note gets whatever height is left below y.
        If text <> "" Then DrawStringLeftAlign(g, text, ftcaption, sbtextonform, New Rectangle(16, y, width, bm.Height - y))

        g.Dispose()
        Dim old As Image = picReview.Image
        picReview.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        picQuit.Image = tempbitmap
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        picHome.Image = tempbitmap
    End Sub

    Private Sub updateConfirm(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picConfirm.Width, picConfirm.Height)
        drawiconbutton(tempbitmap, buttonstate, "Confirm", 25, True, 2)
        picConfirm.Image = tempbitmap
    End Sub

    Private Sub updateCancel(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picCancel.Width, picCancel.Height)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(17), 26, True, buttoncolouropt)
        picCancel.Image = tempbitmap
    End Sub

    Private Sub picConfirm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picConfirm.MouseDown
        updateConfirm(2)
    End Sub

    Private Sub picConfirm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picConfirm.MouseUp
        ' Yes comes only from Confirm, by touch or Enter. Every other way out gives No.
        Me.DialogResult = Windows.Forms.DialogResult.Yes
    End Sub

    Private Sub picCancel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCancel.MouseDown
        updateCancel(2)
    End Sub

    Private Sub picCancel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCancel.MouseUp
        Me.DialogResult = Windows.Forms.DialogResult.No
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        Me.DialogResult = Windows.Forms.DialogResult.No
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' Home differs from Quit and Cancel only by adding homepress to the shared
        ' quittomeasurementdisplay; the result is No in each case.
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        Me.DialogResult = Windows.Forms.DialogResult.No
    End Sub

End Class
