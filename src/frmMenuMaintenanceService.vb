''' <summary>
''' The maintenance and service menu: the service inspection's state (overdue, due soon or up to
''' date, with its due date) and the service tools. Opened from the maintenance banner of the
''' standby screen (standbymode True) and from the measurement display's Service button. The
''' tools need a user with maintenance rights, asked for through the login when nobody such is
''' logged in. In standby the controller is asleep, so the tools that run it (measurement tester,
''' pol + pot alignment) are not offered.
''' </summary>
Public Class frmMenuMaintenanceService

    ''' <summary>
    ''' Set by the caller before ShowDialog; True when opened from the standby screen.
    ''' </summary>
    Public standbymode As Boolean = False

    Private Const TITLE As String = "Maintenance"
    Private WithEvents timerUpdateHeader As New Timer
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    Private Sub frmMenuMaintenanceService_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none

        picMeasureTest.Visible = Not standbymode
        picPolPotAlign.Visible = Not standbymode

        drawinspection()
        drawbuttons()
        ' In standby frmBlankScreen's header timer only draws the time banded, so the time is
        ' drawn here.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Back on the standby screen nobody stays logged in and no home request is left pending;
    ''' the next caller sets standbymode again.
    ''' </summary>
    Private Sub frmMenuMaintenanceService_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        If standbymode Then
            users.logoutuser()
            menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
        End If
        standbymode = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, TITLE, False, standbymode)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' The inspection state on a band of the colour the standby banner uses for it, and the due
    ''' date with the days to go (or overdue).
    ''' </summary>
    Private Sub drawinspection()
        Dim bm As New Bitmap(picInspection.Width, picInspection.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim state As String
        Dim bgcolour As Color
        Dim days As Integer = maintenance.serviceinspection.daysuntilnextdue(True)
        Dim due As String = maintenance.serviceinspection.nextdue.ToString(config.datetime.currentdateformat)

        If maintenance.serviceinspection.overdue Then
            state = lang.names(297) & " " & lang.names(299)
            bgcolour = COLOUR_HEADER_DANGER
            due = "Due " & due & " (" & (-days).ToString & " days overdue)"
        ElseIf maintenance.serviceinspection.soon(New TimeSpan(14, 0, 0, 0)) Then
            state = lang.names(297) & " " & lang.names(300)
            bgcolour = COLOUR_HEADER_WARNING
            due = "Due " & due & " (in " & days.ToString & " days)"
        Else
            state = lang.names(297) & " up to date"
            bgcolour = COLOUR_HEADER_SUCCESS
            due = "Next due " & due & " (in " & days.ToString & " days)"
        End If

        g.Clear(bgcolour)
        g.DrawString(state, ftmenubutton, brushwhite, 12, 14)
        g.DrawString(due, ftmenuvalue, brushwhite, 12, 50)
        g.Dispose()

        Dim old As Image = picInspection.Image
        picInspection.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub drawbuttons(Optional ByVal pressed As PictureBox = Nothing)
        drawbutton(picSettings, pressed, "Service Settings", 0)
        drawbutton(picProbe, pressed, "Probe", 0)
        drawbutton(picMeasureTest, pressed, "Measurement Tester", 0)
        drawbutton(picPolPotAlign, pressed, "Pol + Pot Alignment", 0)
        drawbutton(picUsage, pressed, "Instrument Usage", 0)
        drawbutton(picQuit, pressed, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        drawbutton(picHome, pressed, lang.keyrefs(35), classkeyrefs.enumicons.home)
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal pressed As PictureBox, ByVal caption As String, ByVal icon As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        Dim buttonstate As Integer = 1
        If pic Is pressed Then buttonstate = 2
        drawiconbutton(bm, buttonstate, caption, icon, True, buttoncolouropt)
        Dim old As Image = pic.Image
        pic.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' True when the logged-in user may use the service tools, after a login when needed.
    ''' </summary>
    Private Function serviceuser() As Boolean
        If (users.loggedinuser.rights And classusers.enumrights.MAINTENANCE) = 0 Then
            If Not users.login(TITLE) Then Return False
            If (users.loggedinuser.rights And classusers.enumrights.MAINTENANCE) = 0 Then
                msgpopup.showdialog(TITLE, "This user has no access to the service tools.", "", 9, False, False, False, False, False, True, False, False)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Opens a service tool. Home pressed inside it (menus.quittomeasurementdisplay) closes this
    ''' menu as well.
    ''' </summary>
    Private Sub opentool(ByVal pic As PictureBox)
        If Not serviceuser() Then Exit Sub
        timerUpdateHeader.Enabled = False
        menus.action = classmenu.menuaction.none

        If pic Is picSettings Then
            frmMenuServiceSettings.ShowDialog()
        ElseIf pic Is picProbe Then
            frmMenuServiceCalibrationProbe.ShowDialog()
        ElseIf pic Is picMeasureTest Then
            frmMenuServiceToolsMeasureTest.ShowDialog()
        ElseIf pic Is picPolPotAlign Then
            frmMenuServiceToolsPolPotalign.ShowDialog()
        ElseIf pic Is picUsage Then
            frmMenuServiceToolsRecordserviceWear.ShowDialog()
        End If

        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.none Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Exit Sub
        End If
        drawinspection()
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub buttons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSettings.MouseDown, picProbe.MouseDown, picMeasureTest.MouseDown, picPolPotAlign.MouseDown, picUsage.MouseDown, picQuit.MouseDown, picHome.MouseDown
        drawbuttons(CType(sender, PictureBox))
    End Sub

    Private Sub buttons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSettings.MouseUp, picProbe.MouseUp, picMeasureTest.MouseUp, picPolPotAlign.MouseUp, picUsage.MouseUp, picQuit.MouseUp, picHome.MouseUp
        drawbuttons()
        If sender Is picQuit Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        ElseIf sender Is picHome Then
            ' Adds the home flag like the other menus, so whatever opened this one also returns
            ' to the measurement display.
            If Not standbymode Then menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            opentool(CType(sender, PictureBox))
        End If
    End Sub

    Private Sub frmMenuMaintenanceService_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
