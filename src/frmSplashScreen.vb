''' <summary>
''' Shown modally when the instrument wakes (frmBlankScreen.startupinstrument), before the
''' measurement display. It runs the controller start-up (digipolstartup: version, filter wheel
''' home, mechanical home, self-test) and shows each step until it finishes. A failed start-up
''' shows its error, then the form closes as well.
''' </summary>
Public Class frmSplashScreen

    Private WithEvents timerStartup As New Timer
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    ''' <summary>
    ''' Indexed by classThreadPolStartup.STATUSES, so the order must match that enum.
    ''' </summary>
    Private ReadOnly stepnames() As String = {"Idle", "Starting up", "Reading the controller version", "Moving the filter wheel home", _
        "Homing the polariser", "Testing the hardware", "Start-up finished", "Start-up failed"}

    Private Sub frmSplashScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        drawHeader(headerbitmap, "Starting up", False, False)
        picHeader.Image = headerbitmap

        ' startup sets the status to startingup before its thread runs, so the first tick never
        ' sees the previous start-up's end state.
        digipolstartup.startup()
        showprogress()
        timerStartup.Interval = 250
        timerStartup.Enabled = True
    End Sub

    Private Sub frmSplashScreen_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerStartup.Enabled = False
    End Sub

    ''' <summary>
    ''' statusexecuting still holds the previous start-up's last step until the thread begins its
    ''' first one, so until then the status (startingup) is shown.
    ''' </summary>
    Private Sub showprogress()
        Dim current As classThreadPolStartup.STATUSES = digipolstartup.statusexecuting
        If digipolstartup.status = classThreadPolStartup.STATUSES.startingup Then current = digipolstartup.status
        drawprogress(picProgress, picIcon, "Polarimeter start-up", stepnames(CInt(current)), "")
    End Sub

    Private Sub timerStartup_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerStartup.Tick
        drawHeader(headerbitmap, "Starting up", False, False)
        picHeader.Image = headerbitmap

        If digipolstartup.status = classThreadPolStartup.STATUSES.finishedstartup Then
            timerStartup.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        ElseIf digipolstartup.status = classThreadPolStartup.STATUSES.failedstartup Then
            ' Stopped first, so no tick runs while the message is up.
            timerStartup.Enabled = False
            msgpopup.showdialog("System Message", failuremessage(), "", 9, False, False, False, False, False, True, False, False)
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        Else
            showprogress()
        End If
    End Sub

    ''' <summary>
    ''' The start-up's own error text when it has one (homing), otherwise the step that failed.
    ''' </summary>
    Private Function failuremessage() As String
        If digipolstartup.errormessage <> "" Then
            Return "Polarimeter controller start-up failed:" & vbCrLf & digipolstartup.errormessage
        End If
        Return "Polarimeter controller start-up failed (" & stepnames(CInt(digipolstartup.statusexecuting)).ToLower & ")."
    End Function

End Class
