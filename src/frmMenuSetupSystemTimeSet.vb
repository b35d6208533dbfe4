''' <summary>
''' Sets the date and time: day, month, year, hour and minute are each entered on the number
''' keypad (numin); Set puts them into the system clock (SetSystemTime) and the board's real-time
''' clock (RTC_Write), from which frmBlankScreen_Load sets the system clock at every start. Both
''' clocks keep UTC, so the local time entered is converted first. Quit leaves the clock alone.
''' </summary>
Public Class frmMenuSetupSystemTimeSet

    Private Const TITLE As String = "Set Date and Time"
    Private WithEvents timerUpdateHeader As New Timer
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)
    Private setday, setmonth, setyear, sethour, setminute As Integer

    Private Sub frmMenuSetupSystemTimeSet_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim current As Date = Now
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        setday = current.Day
        setmonth = current.Month
        setyear = current.Year
        sethour = current.Hour
        setminute = current.Minute

        drawvalues()
        drawbutton(picQuit, 1, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        drawbutton(picSet, 1, "Set", 0)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub frmMenuSetupSystemTimeSet_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, TITLE, False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub drawvalues()
        drawbutton(picDay, 1, "Day:  " & setday.ToString("00"), 0)
        drawbutton(picMonth, 1, "Month:  " & setmonth.ToString("00"), 0)
        drawbutton(picYear, 1, "Year:  " & setyear.ToString, 0)
        drawbutton(picHour, 1, "Hour:  " & sethour.ToString("00"), 0)
        drawbutton(picMinute, 1, "Minute:  " & setminute.ToString("00"), 0)
    End Sub

    Private Sub drawbutton(ByVal pic As PictureBox, ByVal buttonstate As Integer, ByVal caption As String, ByVal icon As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        drawiconbutton(bm, buttonstate, caption, icon, True, buttoncolouropt)
        Dim old As Image = pic.Image
        pic.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    ''' <summary>
    ''' Keypad entry of one value within min..max; value changes only when the entry is accepted.
    ''' </summary>
    Private Sub entervalue(ByVal caption As String, ByRef value As Integer, ByVal min As Integer, ByVal max As Integer)
        If numin.showdialoglimitedrange(TITLE, caption, value, 128, "", False, False, False, min, max, False) = Windows.Forms.DialogResult.OK Then
            value = CInt(numin.value)
        End If
    End Sub

    ''' <summary>
    ''' A day past the end of the month (31 February) becomes the month's last day. The entered
    ''' time is local; both clocks take UTC, seconds 0.
    ''' </summary>
    Private Sub setclock()
        Dim lastday As Integer = Date.DaysInMonth(setyear, setmonth)
        If setday > lastday Then setday = lastday
        Dim utc As Date = New Date(setyear, setmonth, setday, sethour, setminute, 0, DateTimeKind.Local).ToUniversalTime
        Dim st As SYSTEMTIME
        st.Year = CUShort(utc.Year)
        st.Month = CUShort(utc.Month)
        st.DayOfWeek = CUShort(utc.DayOfWeek)
        st.Day = CUShort(utc.Day)
        st.Hour = CUShort(utc.Hour)
        st.Minute = CUShort(utc.Minute)
        st.Second = 0
        st.Milliseconds = 0

        SetSystemTime(st)
        If Not RTC_Write(st) Then
            msgpopup.showdialog(TITLE, "Unable to set the real-time clock.", "", 9, False, False, False, False, False, True, False, False)
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub buttons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDay.MouseDown, picMonth.MouseDown, picYear.MouseDown, picHour.MouseDown, picMinute.MouseDown, picQuit.MouseDown, picSet.MouseDown
        If sender Is picQuit Then
            drawbutton(picQuit, 2, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        ElseIf sender Is picSet Then
            drawbutton(picSet, 2, "Set", 0)
        End If
    End Sub

    Private Sub buttons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDay.MouseUp, picMonth.MouseUp, picYear.MouseUp, picHour.MouseUp, picMinute.MouseUp, picQuit.MouseUp, picSet.MouseUp
        If sender Is picQuit Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf sender Is picSet Then
            setclock()
        Else
            If sender Is picDay Then
                entervalue("Day:", setday, 1, 31)
            ElseIf sender Is picMonth Then
                entervalue("Month:", setmonth, 1, 12)
            ElseIf sender Is picYear Then
                entervalue("Year:", setyear, 2000, 2099)
            ElseIf sender Is picHour Then
                entervalue("Hour:", sethour, 0, 23)
            ElseIf sender Is picMinute Then
                entervalue("Minute:", setminute, 0, 59)
            End If
            drawvalues()
        End If
    End Sub

    Private Sub frmMenuSetupSystemTimeSet_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
