Imports Microsoft.WindowsCE.Forms
Imports System.Globalization

''' <summary>
''' The saved results: a list of the results database's rows, newest first, eight to a page. A tap
''' on a row loads that result into loadeditem and opens frmMenuDataSavedResult on it (where it
''' can be printed, signed or deleted). Options: export the listed results to the USB memory stick
''' as CSV or XML (they are then marked exported), list only one date or one user, and delete the
''' listed results or all of them. At cfr protection only results that have been exported and
''' signed by an approver are deleted (classresult.clearfiltered keeps to that rule), and every
''' deletion is written to the audit trail.
''' </summary>
Public Class frmMenuDataSaved

    ''' <summary>
    ''' The result opened from the list, loaded with all its data. frmMenuDataSavedResult and
    ''' frmMenuDataSavedResultSignatures show it.
    ''' </summary>
    Public loadeditem As modpolarimeter.classresult

    Private Const RESULTSDB As String = "\SDMemory\ADP600\Databases\results.sdf"
    Private Const RESULTSPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
    Private Const ROWHEIGHT As Integer = 64
    Private Const ROWSPERPAGE As Integer = 8

    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

    ''' <summary>
    ''' What the list shows, and what the exports and the filtered deletion take.
    ''' </summary>
    Private filter As New classconfig.classlogoptions.classfilteroptions
    Private filterdate As String = ""
    ''' <summary>
    ''' The ids (column i) of the listed results, newest first.
    ''' </summary>
    Private ids As New List(Of Long)
    ''' <summary>
    ''' The rows of the page shown, as classresult.tostringarray gives them.
    ''' </summary>
    Private rows As New List(Of String())
    Private toprow As Integer
    Private pressedrow As Integer = -1

    Private Sub frmMenuDataSaved_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frmMenuDataSaved_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        filter = New classconfig.classlogoptions.classfilteroptions
        filterdate = ""
        toprow = 0
        pressedrow = -1
        loadeditem = Nothing
        loadlist()
        updateQuit(1)
        updateHome(1)
        updateOptions(1)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' A nearly full or full results memory is told once the list is on the screen.
    ''' </summary>
    Private Sub frmMenuDataSaved_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        timerIdleExit.Enabled = False
        modpolarimeter.result.capacitywarnings()
        afterdialog()
    End Sub

    Private Sub frmMenuDataSaved_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        menus.kickIdleExit(timerIdleExit)
        ' As the touch buttons: Shift+Escape is Home, Escape Quit, Up and Down turn the page,
        ' Space opens the options.
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Up
                picPrevious_MouseDown(Nothing, Nothing)
            Case Keys.Down
                picNext_MouseDown(Nothing, Nothing)
            Case Keys.Space
                picOptions_MouseDown(Nothing, Nothing)
        End Select
    End Sub

    Private Sub frmMenuDataSaved_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Up
                picPrevious_MouseUp(Nothing, Nothing)
            Case Keys.Down
                picNext_MouseUp(Nothing, Nothing)
            Case Keys.Space
                picOptions_MouseUp(Nothing, Nothing)
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        Dim title As String = lang.names(13) & " (" & ids.Count.ToString & ")"
        If filterdate <> "" Or filter.user <> "" Then
            title &= vbCrLf & String.Join(", ", New String() {filterdate, filter.user}).Trim(","c, " "c)
        End If
        drawHeader(headerbitmap, title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' An idle timeout acts like a Home press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit(timerIdleExit)
        picHome_MouseUp(picHome, Nothing)
    End Sub

#Region "list"

    ''' <summary>
    ''' Reads the ids of the results the filter takes, newest first, and shows the page that
    ''' holds toprow (the first page when the list got shorter).
    ''' </summary>
    Private Sub loadlist()
        ids.Clear()
        Dim wheretext As String = modpolarimeter.result.wheretext(filter)
        If SQL.DB_Open(True, RESULTSDB, RESULTSPASSWORD) Then
            Dim sqltext As String = "SELECT i FROM results"
            If wheretext <> "" Then sqltext &= " WHERE " & wheretext
            Dim found As List(Of String()) = SQL.Get_Rows(sqltext & " ORDER BY i DESC")
            If found IsNot Nothing Then
                For Each row As String() In found
                    ids.Add(CLng(row(0)))
                Next
            End If
        End If
        SQL.DB_Open(False, "", "")
        If toprow >= ids.Count Then toprow = 0
        loadpage()
        timerUpdateHeader_Tick(Nothing, Nothing)
    End Sub

    Private Sub loadpage()
        rows.Clear()
        Dim item As New modpolarimeter.classresult
        Dim n As Integer = toprow
        Do While n < ids.Count And rows.Count < ROWSPERPAGE
            Dim row() As String = {"", "", "", "", "", "", "", ""}
            If item.loadfromdatabase(ids(n), False, True) Then
                item.tostringarray(row, False)
            Else
                row(0) = "?"
            End If
            rows.Add(row)
            n += 1
        Loop
        item.closedatabase()
        pressedrow = -1
        drawlist()
        updatePrevious(1)
        updateNext(1)
    End Sub

    ''' <summary>
    ''' Each row: date and time with the reading at the right, then batch and user with the
    ''' method (or scale) and temperature at the right.
    ''' </summary>
    Private Sub drawlist()
        Dim bm As New Bitmap(picList.Width, picList.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim ftbold As Font = CreateFont(ftmenuvalue.Name, 12, LogFontWeight.Bold, LogFontQuality.ClearType)
        Dim ftnormal As Font = CreateFont(ftmenuvalue.Name, 11, LogFontWeight.Normal, LogFontQuality.ClearType)
        Dim right As New StringFormat
        right.Alignment = StringAlignment.Far
        Dim linepen As New Pen(separatorcolor)
        g.Clear(mainbackcolour)
        If rows.Count = 0 Then
            Dim centre As New StringFormat
            centre.Alignment = StringAlignment.Center
            g.DrawString("No saved results", ftbold, sbtextonform, New RectangleF(0, 40, bm.Width, 40), centre)
        End If
        For r As Integer = 0 To rows.Count - 1
            Dim y As Integer = r * ROWHEIGHT
            Dim row() As String = rows(r)
            If r = pressedrow Then
                g.FillRectangle(New SolidBrush(Color.FromArgb(196, 214, 238)), 0, y, bm.Width, ROWHEIGHT - 1)
            End If
            g.DrawString(row(0) & "  " & row(1), ftbold, stdbrushblack, 16, y + 8)
            g.DrawString(row(4), ftbold, stdbrushblack, New RectangleF(200, y + 8, bm.Width - 216, 26), right)
            g.DrawString(row(2) & "  " & row(3), ftnormal, stdbrushblack, New RectangleF(16, y + 36, 200, 24))
            g.DrawString(row(6) & "  " & row(5) & " °C", ftnormal, stdbrushblack, New RectangleF(216, y + 36, bm.Width - 232, 24), right)
            g.DrawLine(linepen, 0, y + ROWHEIGHT - 1, bm.Width, y + ROWHEIGHT - 1)
        Next
        g.Dispose()
        Dim old As Image = picList.Image
        picList.Image = bm
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Function rowat(ByVal e As System.Windows.Forms.MouseEventArgs) As Integer
        If e Is Nothing Then Return -1
        Dim r As Integer = e.Y \ ROWHEIGHT
        If e.Y < 0 Or r >= rows.Count Then Return -1
        Return r
    End Function

    Private Sub picList_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picList.MouseDown
        menus.kickIdleExit(timerIdleExit)
        pressedrow = rowat(e)
        drawlist()
    End Sub

    Private Sub picList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picList.MouseUp
        Dim r As Integer = pressedrow
        pressedrow = -1
        drawlist()
        If r >= 0 And r = rowat(e) Then openresult(toprow + r)
    End Sub

    ''' <summary>
    ''' Loads the result of list entry index with all its data and shows it.
    ''' </summary>
    Private Sub openresult(ByVal index As Integer)
        Dim item As New modpolarimeter.classresult
        If Not item.loadfromdatabase(ids(index), True) Then
            msgpopup.showdialog(lang.names(13), "The result could not be read.", lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
            Return
        End If
        loadeditem = item
        timerIdleExit.Enabled = False
        frmMenuDataSavedResult.ShowDialog()
        ' The result may have been deleted or signed there.
        loadlist()
        afterdialog()
    End Sub

    ''' <summary>
    ''' After a dialog: leave when home (or an idle exit) was pressed in it, else go on.
    ''' </summary>
    Private Sub afterdialog()
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            menus.kickIdleExit(timerIdleExit)
        Else
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

#End Region

#Region "buttons"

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

    Private Sub updatePrevious(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picPrevious.Width, picPrevious.Height)
        drawiconbutton(tempbitmap, buttonstate, "Previous", 0, toprow > 0, buttoncolouropt)
        picPrevious.Image = tempbitmap
    End Sub

    Private Sub updateNext(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picNext.Width, picNext.Height)
        drawiconbutton(tempbitmap, buttonstate, "Next", 0, toprow + ROWSPERPAGE < ids.Count, buttoncolouropt)
        picNext.Image = tempbitmap
    End Sub

    Private Sub updateOptions(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picOptions.Width, picOptions.Height)
        drawiconbutton(tempbitmap, buttonstate, "Options", 0, True, buttoncolouropt)
        picOptions.Image = tempbitmap
    End Sub

    Private Sub picPrevious_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrevious.MouseDown
        updatePrevious(2)
    End Sub

    Private Sub picPrevious_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrevious.MouseUp
        menus.kickIdleExit(timerIdleExit)
        If toprow > 0 Then
            toprow = Math.Max(0, toprow - ROWSPERPAGE)
            loadpage()
        Else
            updatePrevious(1)
        End If
    End Sub

    Private Sub picNext_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNext.MouseDown
        updateNext(2)
    End Sub

    Private Sub picNext_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNext.MouseUp
        menus.kickIdleExit(timerIdleExit)
        If toprow + ROWSPERPAGE < ids.Count Then
            toprow += ROWSPERPAGE
            loadpage()
        Else
            updateNext(1)
        End If
    End Sub

    Private Sub picOptions_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOptions.MouseDown
        updateOptions(2)
    End Sub

    Private Sub picOptions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOptions.MouseUp
        timerIdleExit.Enabled = False
        updateOptions(1)
        Dim choices() As String = {"Export to USB stick (CSV)", "Export to USB stick (XML)", "Show one date", "Show one user", _
                                   "Show all results", "Delete listed results", "Delete all results"}
        Dim choice As Integer = 0
        alist.autolistfromarray(choice, "Options", choices)
        If alist.action = classalist.actionresult.selected And menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            Select Case choice
                Case 0
                    export(False)
                Case 1
                    export(True)
                Case 2
                    choosedate()
                Case 3
                    chooseuser()
                Case 4
                    filter = New classconfig.classlogoptions.classfilteroptions
                    filterdate = ""
                    toprow = 0
                    loadlist()
                Case 5
                    deleteresults(False)
                Case 6
                    deleteresults(True)
            End Select
        End If
        afterdialog()
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

#End Region

#Region "filter"

    ''' <summary>
    ''' Lists only the results of one date, chosen from the dates that have results.
    ''' </summary>
    Private Sub choosedate()
        Dim dates() As String = modpolarimeter.result.recorddates(True)
        If dates.Length = 0 Then Return
        Dim choice As Integer = 0
        alist.autolistfromarray(choice, "Show one date", dates)
        If alist.action <> classalist.actionresult.selected Then Return
        Dim chosen As Date
        If Date.TryParseExact(dates(choice), config.datetime.currentdateformat(), CultureInfo.InvariantCulture, DateTimeStyles.None, chosen) Then
            filter.startdate = chosen
            filter.enddate = chosen
            filterdate = dates(choice)
            toprow = 0
            loadlist()
        End If
    End Sub

    ''' <summary>
    ''' Lists only the results of one user, chosen from the users that have results.
    ''' </summary>
    Private Sub chooseuser()
        Dim names As New List(Of String)
        If SQL.DB_Open(True, RESULTSDB, RESULTSPASSWORD) Then
            Dim found As List(Of String()) = SQL.Get_Rows("SELECT DISTINCT [user] FROM results ORDER BY [user]")
            If found IsNot Nothing Then
                For Each row As String() In found
                    names.Add(row(0))
                Next
            End If
        End If
        SQL.DB_Open(False, "", "")
        If names.Count = 0 Then Return
        Dim choice As Integer = 0
        alist.autolistfromarray(choice, "Show one user", names.ToArray)
        If alist.action <> classalist.actionresult.selected Then Return
        filter.user = names(choice)
        toprow = 0
        loadlist()
    End Sub

#End Region

#Region "export and delete"

    Private Sub showprogress(ByVal visible As Boolean)
        picProgressIcon.Visible = visible
        If Not visible Then picProgress.Visible = False
    End Sub

    ''' <summary>
    ''' Writes the listed results to the one USB memory stick plugged in, as CSV or XML, in a file
    ''' named after the time and the instrument's serial number, then marks them exported.
    ''' </summary>
    Private Sub export(ByVal asxml As Boolean)
        Dim usbdiskname As String = ""
        If colourandconnect.usbdisk.noofusbdisks(True) <> 1 Then
            msgpopup.showdialog(lang.names(13), "Connect one USB memory stick to the instrument.", lang.keyrefs(16), 8, False, False, False, False, False, True, True, False)
        End If
        If Not colourandconnect.usbdisk.singleusbdiskname(usbdiskname) Then Return
        If modpolarimeter.result.count(filter, False) = 0 Then
            msgpopup.showdialog(lang.names(13), "There are no results to export.", lang.keyrefs(16), 2, False, False, False, False, False, True, False, False)
            Return
        End If

        Dim filename As String = Now.ToString("yyMMddHHmmss") & "_" & instrument.serialno & "_results." & If(asxml, "xml", "csv")
        Dim done As Boolean
        showprogress(True)
        If asxml Then
            done = modpolarimeter.result.exporttoxml(picProgress, picProgressIcon, filename, usbdiskname & "\", filter)
        Else
            done = modpolarimeter.result.exporttocsv(picProgress, picProgressIcon, filename, usbdiskname & "\", filter)
        End If
        If done Then done = modpolarimeter.result.markasexported(picProgress, picProgressIcon, filter)
        showprogress(False)

        If done Then
            syslog.add(classsyslog.types.audittrail, "Results exported to " & filename & ".")
            msgpopup.showdialog(lang.names(13), "File " & filename & " written to the memory stick.", lang.keyrefs(16), 2, False, False, False, False, False, True, False, False)
        Else
            msgpopup.showdialog(lang.names(13), lang.dialogs(282), lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
        End If
        loadlist()
    End Sub

    ''' <summary>
    ''' Deletes the listed results, or all of them, after asking. At cfr protection only results
    ''' that have been exported and signed by an approver go (classresult.clearfiltered), so
    ''' "all" is then those.
    ''' </summary>
    Private Sub deleteresults(ByVal all As Boolean)
        Dim options As classconfig.classlogoptions.classfilteroptions = filter
        If all Then options = New classconfig.classlogoptions.classfilteroptions
        Dim cfr As Boolean = (users.protectionlevel = classusers.protectionlevels.cfr)

        ' The count that will go: at cfr with the rule applied, as clearfiltered applies it.
        Dim saveexported As classconfig.classlogoptions.classfilteroptions.binaryoption = options.exported
        Dim savesigned As classconfig.classlogoptions.classfilteroptions.binaryoption = options.signedapprover
        If cfr Then
            options.exported = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
            options.signedapprover = classconfig.classlogoptions.classfilteroptions.binaryoption.yes
        End If
        Dim todelete As Long = modpolarimeter.result.count(options, False)
        options.exported = saveexported
        options.signedapprover = savesigned

        Dim message As String
        If todelete = 0 Then
            If cfr Then
                message = "There are no results to delete. Only results that have been exported and signed by an approver can be deleted."
            Else
                message = "There are no results to delete."
            End If
            msgpopup.showdialog(lang.names(13), message, lang.keyrefs(16), 2, False, False, False, False, False, True, False, False)
            Return
        End If
        message = "Delete " & todelete.ToString & " saved result(s)?"
        If cfr Then message &= " Only results that have been exported and signed by an approver are deleted."
        If msgpopup.showdialogicons(lang.names(13), message, lang.keyrefsmuli(New Integer() {18, 19}), 8, False, False, False, 25, 26, 0, 0, False, False) <> 1 Then Return

        Dim done As Boolean
        If all And Not cfr Then
            modpolarimeter.result.clearall()
            done = (modpolarimeter.result.noofsavedresults() = 0)
            syslog.add(classsyslog.types.audittrail, "All results cleared from result log.")
            If Not done Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
            End If
        Else
            ' clearfiltered writes the audit entry and reports a failure itself.
            showprogress(True)
            modpolarimeter.result.clearfiltered(picProgress, picProgressIcon, options)
            showprogress(False)
        End If
        toprow = 0
        loadlist()
    End Sub

    ''' <summary>
    ''' Deletes loadeditem, after asking (frmMenuDataSavedResult's delete button). At cfr
    ''' protection only a result that has been exported and signed by an approver may go. True when
    ''' it was deleted.
    ''' </summary>
    Public Function deleteloadeditem() As Boolean
        If loadeditem Is Nothing Then Return False
        If users.protectionlevel = classusers.protectionlevels.cfr Then
            If loadeditem.exported = 0 Or loadeditem.signatureapprover.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                msgpopup.showdialog(lang.names(13), "Only results that have been exported and signed by an approver can be deleted.", lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
                Return False
            End If
        End If
        If msgpopup.showdialogicons(lang.names(13), "Delete this saved result?", lang.keyrefsmuli(New Integer() {18, 19}), 8, False, False, False, 25, 26, 0, 0, False, False) <> 1 Then
            Return False
        End If
        If Not modpolarimeter.result.clearindividual(CInt(loadeditem.i), False) Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefs(16), 9, False, False, False, False, False, True, False, False)
            Return False
        End If
        syslog.add(classsyslog.types.audittrail, "Result " & loadeditem.i.ToString & " cleared from result log.")
        Return True
    End Function

#End Region

End Class
