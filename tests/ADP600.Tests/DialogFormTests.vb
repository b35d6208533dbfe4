Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The dialogs (number entry, popup, list, PIN pad, keyboard), shown under Xvfb and driven
''' through their touch and key handlers.
''' </summary>
Public Class DialogFormTests

    ''' <summary>
    ''' Shows a dialog through show and, once a form of type T is open, hands it to drive (which
    ''' presses its keys) on the dialog's own message loop. A form still open a few seconds later
    ''' is cancelled, so a dialog that fails to close fails the test instead of hanging it.
    ''' </summary>
    Private Shared Sub WhileOpen(Of T As Form)(ByVal show As Action, ByVal drive As Action(Of T))
        Dim driven As Boolean = False
        Dim ticks As Integer = 0
        ' A Windows Forms timer raises Tick on the thread that created it, so it keeps firing
        ' inside the modal loop that show starts. That is how drive can reach the form while
        ' ShowDialog is still blocking.
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 ' Only a visible form of type T counts. A form that is created
                                 ' but not yet shown is passed over until a later tick.
                                 Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                 If f Is Nothing Then Exit Sub
                                 ' drive runs once, on the first tick that finds the form. Later
                                 ' ticks only count towards the timeout below.
                                 If Not driven Then
                                     driven = True
                                     drive(f)
                                 Else
                                     ticks += 1
                                     ' 60 ticks of 50 ms is about three seconds after drive
                                     ' returns. Setting DialogResult to Abort ends ShowDialog, so
                                     ' show returns and the test's own asserts fail instead of the
                                     ' run hanging.
                                     If ticks > 60 Then f.DialogResult = DialogResult.Abort
                                 End If
                             End Sub
        tmr.Start()
        Try
            ' show blocks until the dialog closes. The Finally stops and disposes the timer even
            ' when an assert inside show or drive throws.
            show()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        ' Fails when show returned without a form of type T ever becoming visible, because drive
        ' then never ran.
        Assert.True(driven, "the dialog was not shown")
    End Sub

    ''' <summary>
    ''' Makes the dialog's idle time (the menus' five minutes) run out at once.
    ''' </summary>
    Private Shared Sub IdleNow(ByVal f As Form)
        ' Reads the form's non-public timerIdleExit property by reflection and sets its interval
        ' to 20 ms, so the idle exit fires almost at once. GetProperty returns Nothing for a form
        ' without that property, and the call then throws.
        CType(f.GetType().GetProperty("timerIdleExit", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Timer).Interval = 20
    End Sub

    <Fact>
    Public Sub NumberEntryKeepsToTheFormatAndRefusesZeroWhenAsked()
        Dim n As New ADP600.classnumin
        n.flags = 34
        n.allowpoint = True
        ' Two digits before the point and two after; a sign only when allowed.
        Dim s As String = ""
        For Each c As Char In "123.456-"
            ' Each key is applied to the text built so far. Per the comment above, the third digit
            ' before the point and the third after the point are dropped, and '-' is refused while
            ' allownegative is False, which leaves "12.45".
            s = n.keyentry(s, c)
        Next
        Assert.Equal("12.45", s)
        n.allownegative = True
        ' Once negatives are allowed, '-' puts a leading sign on the existing text instead of
        ' appending it.
        Assert.Equal("-12.45", n.keyentry(s, "-"c))
        Dim v As Double
        ' checkentry gives an empty string for an accepted entry and a non-empty message for a
        ' refused one. "0" is accepted until refusezero is set.
        Assert.Equal("", n.checkentry("0", v))
        n.refusezero = True
        Assert.NotEqual("", n.checkentry("0", v))
    End Sub

    <Fact>
    Public Sub NumberDialogRefusesAnOutOfRangeValueAndTakesAGoodOne()
        Dim refusedopen As Boolean
        WhileOpen(Of ADP600.frm_UINumberEntry)(
            Sub() ADP600.globals.numin.showdialoglimitedrange("Tube Length (mm)", "Enter value:", 200, 3, "", False, False, False, 1, 250, False),
            Sub(f)
                ' 300 is above the upper limit of 250 given to showdialoglimitedrange, so ok must
                ' leave the dialog open.
                For Each k As String In New String() {"3", "0", "0", "ok"}
                    f.presskey(k)
                Next
                refusedopen = f.DialogResult = DialogResult.None
                ' Two backs turn "300" into "3", and 5 makes it 35, which lies inside 1 to 250 and
                ' closes the dialog as entered.
                For Each k As String In New String() {"back", "back", "5", "ok"}
                    f.presskey(k)
                Next
            End Sub)
        Assert.True(refusedopen)
        Assert.Equal(ADP600.classnumin.actionresults.entered, ADP600.globals.numin.action)
        Assert.Equal(35.0, ADP600.globals.numin.value)

        ' Quitting gives Cancel and the quit action, and the value stays at the 7 it was opened
        ' with.
        WhileOpen(Of ADP600.frm_UINumberEntry)(
            Sub() Assert.Equal(DialogResult.Cancel, ADP600.globals.numin.showdialog("t", "c", 7, 128, "", False, False, False)),
            Sub(f) Screens.Tap(f, "picQuit"))
        Assert.Equal(ADP600.classnumin.actionresults.quit, ADP600.globals.numin.action)
        Assert.Equal(7.0, ADP600.globals.numin.value)
    End Sub

    <Fact>
    Public Sub PopupReturnsTheCodeOfWhatClosedIt()
        Dim result As Integer
        WhileOpen(Of ADP600.frm_UIPopupMessage)(
            Sub() result = ADP600.globals.msgpopup.showdialog("Attention", "Delete?", "Yes,No", 6, False, False, False, False, False, True, False, False),
            Sub(f) Screens.Tap(f, "picOption1"))
        ' Tapping the first option picture returns 2, the code this test expects for that option.
        Assert.Equal(2, result)

        ' A press on home sets a flag in the shared menus object. It is cleared here and again
        ' after the check so that no other test starts with it set.
        ADP600.globals.menus.quittomeasurementdisplay = ADP600.classmenu.enumquittomeasdisplay.none
        WhileOpen(Of ADP600.frm_UIPopupMessage)(
            Sub() result = ADP600.globals.msgpopup.showdialog("Attention", "Saved.", "", 2),
            Sub(f) Screens.Tap(f, "picHome"))
        Assert.Equal(32, result)
        Assert.Equal(ADP600.classmenu.enumquittomeasdisplay.homepress, ADP600.globals.menus.quittomeasurementdisplay)
        ADP600.globals.menus.quittomeasurementdisplay = ADP600.classmenu.enumquittomeasdisplay.none
    End Sub

    ''' <summary>
    ''' Enter answers the option under the cursor; a popup without options it leaves open.
    ''' </summary>
    <Fact>
    Public Sub EnterLeavesAPopupWithoutOptionsOpen()
        Dim stayed As Boolean
        Dim result As Integer
        WhileOpen(Of ADP600.frm_UIPopupMessage)(
            Sub() result = ADP600.globals.msgpopup.showdialog("Attention", "Saved.", "", 2),
            Sub(f)
                For Each handler As String In New String() {"OnKeyDown", "OnKeyUp"}
                    ' The protected OnKeyDown and OnKeyUp are invoked through reflection, so any
                    ' overrides on the form run just as they would for a real Enter key.
                    GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New KeyEventArgs(Keys.Enter)})
                Next
                ' The text has no options, so Enter must leave DialogResult at None. picQuit then
                ' closes the dialog.
                stayed = f.DialogResult = DialogResult.None
                Screens.Tap(f, "picQuit")
            End Sub)
        ' globals.showcursor is put back to False so that later tests start with the cursor
        ' hidden.
        ADP600.globals.showcursor = False
        Assert.True(stayed)
        Assert.Equal(32, result)
    End Sub

    <Fact>
    Public Sub IdleClosesAPopupAsHomeButNotOneWithIconButtons()
        Dim menus As ADP600.classmenu = ADP600.globals.menus
        Dim result As Integer
        menus.quittomeasurementdisplay = ADP600.classmenu.enumquittomeasdisplay.none
        WhileOpen(Of ADP600.frm_UIPopupMessage)(
            Sub() result = ADP600.globals.msgpopup.showdialog("Attention", "Saved.", "OK", 2),
            Sub(f) IdleNow(f))
        Assert.Equal(32, result)
        ' An idle exit on a plain popup reports both homepress and idleexit, and the dialog
        ' returns the same 32 as a tap on home.
        Assert.Equal(ADP600.classmenu.enumquittomeasdisplay.homepress Or ADP600.classmenu.enumquittomeasdisplay.idleexit, menus.quittomeasurementdisplay)
        menus.quittomeasurementdisplay = ADP600.classmenu.enumquittomeasdisplay.none

        Dim stayed As Boolean
        WhileOpen(Of ADP600.frm_UIPopupMessage)(
            Sub() result = ADP600.globals.msgpopup.showdialogicons("Error", "Devices missing", "Ignore,Retry,Reset,", 9, False, False, False, 25, 27, 6, 0, False, False),
            Sub(f)
                IdleNow(f)
                ' Messages are pumped for about 200 ms, ten times the shortened interval, so the
                ' idle timer has had room to fire before the check.
                For i As Integer = 1 To 10
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Next
                stayed = f.DialogResult = DialogResult.None
                Screens.Tap(f, "picOption2")
            End Sub)
        Assert.True(stayed)
        Assert.Equal(4, result)
        ' Neither the idle timer nor the option tap sets any quit flag on this icon-button popup.
        Assert.Equal(ADP600.classmenu.enumquittomeasdisplay.none, menus.quittomeasurementdisplay)
    End Sub

    <Fact>
    Public Sub ListDialogOpensAtTheChoiceAndGivesTheRowTouched()
        ' The scans list of the method editor, at 9 of 1 to 10: the last seven rows show.
        Dim index As Integer = 8
        Dim items() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"}
        ' index goes in as 8 and comes back as the choice. To keep item 8 in view among seven
        ' rows, rows show items 3 to 9, so picItem0 is index 3.
        WhileOpen(Of ADP600.frm_UIListDialog)(
            Sub() ADP600.globals.alist.autolistfromarray(index, "Scans", items, False, True, False),
            Sub(f) Screens.Tap(f, "picItem0"))
        Assert.Equal(ADP600.classalist.actionresult.selected, ADP600.globals.alist.action)
        Assert.Equal(3, index)

        ' Without showprevcurpos the list starts at the top, and an arrow scrolls it by a row.
        WhileOpen(Of ADP600.frm_UIListDialog)(
            Sub() ADP600.globals.alist.autolistfromarray(index, "Scans", items),
            Sub(f)
                ' Without showprevcurpos the list starts at item 0, and one tap on picDown moves
                ' the top row to item 1. picItem0 then gives 1.
                Screens.Tap(f, "picDown")
                Screens.Tap(f, "picItem0")
            End Sub)
        Assert.Equal(1, index)

        ' Quit leaves the value as it was.
        WhileOpen(Of ADP600.frm_UIListDialog)(
            Sub() ADP600.globals.alist.autolistfromarray(index, "Scans", items),
            Sub(f) Screens.Tap(f, "picQuit"))
        Assert.Equal(ADP600.classalist.actionresult.quit, ADP600.globals.alist.action)
        Assert.Equal(1, index)
    End Sub

    <Fact>
    Public Sub PinPadNeedsThePinLength()
        Dim pad As New ADP600.frm_UIPasswordEntry
        ' pinlen is set before ShowDialog. WhileOpen finds the form by its type, not by this
        ' reference.
        pad.pinlen = 4
        Dim shortrefused As Boolean
        WhileOpen(Of ADP600.frm_UIPasswordEntry)(
            Sub() pad.ShowDialog(),
            Sub(f)
                ' "12" is shorter than pinlen 4, so ok must not close the pad.
                For Each k As String In New String() {"1", "2", "ok"}
                    f.presskey(k)
                Next
                shortrefused = f.DialogResult = DialogResult.None
                ' After 3 and 4 the entry is four digits long, so 5 is not taken, and "1234" is
                ' entered.
                For Each k As String In New String() {"3", "4", "5", "ok"}
                    f.presskey(k)
                Next
            End Sub)
        Assert.True(shortrefused)
        Assert.Equal(ADP600.classusers.enumpasswordentryresult.ENTER, pad.result)
        Assert.Equal("1234", pad.enteredpin)
    End Sub

    <Fact>
    Public Sub KeyboardKeepsToTheTextLengths()
        Dim a As ADP600.classalphain = ADP600.globals.alphain
        ' alphain is shared through globals. mintextlen is set back to -1 after the run so that
        ' later users are not held to this test's minimum.
        a.text = ""
        a.mintextlen = 3
        a.maxtextlen = 5
        a.allowcase = False
        a.lcase = False
        Dim shortrefused As Boolean
        WhileOpen(Of ADP600.frm_UIAlphaEntry)(
            Sub() a.showdialog(),
            Sub(f)
                ' "ab" is one character under mintextlen 3, so ok must leave the keyboard open.
                For Each k As String In New String() {"a", "b", "ok"}
                    f.presskey(k)
                Next
                shortrefused = f.DialogResult = DialogResult.None
                ' c, space and d bring the text to maxtextlen 5, so e and f are dropped. With
                ' lcase and allowcase both False the letters come out in upper case, giving "ABC
                ' D".
                For Each k As String In New String() {"c", "space", "d", "e", "f", "ok"}
                    f.presskey(k)
                Next
            End Sub)
        a.mintextlen = -1
        Assert.True(shortrefused)
        Assert.Equal(ADP600.classalphain.alphainaction.enter, a.action)
        Assert.Equal("ABC D", a.text)
    End Sub

    ''' <summary>
    ''' Set Clock: the date and time entered on its keypads reach the clocks, as UTC (the board's
    ''' clock read back).
    ''' </summary>
    <Fact>
    Public Sub SetClockPutsTheDateAndTimeEnteredIntoTheClocks()
        Call New Screens().Answer(Of ADP600.frmMenuSetupSystemTimeSet)(Sub(f)
                                                                         ' The five keypads are opened in this order, and the
                                                                         ' Number answers are given in the same order: day
                                                                         ' 15, month 6, year 2031, hour 10, minute 20. picSet
                                                                         ' then applies them.
                                                                         For Each p As String In New String() {"picDay", "picMonth", "picYear", "picHour", "picMinute", "picSet"}
                                                                             Screens.Tap(f, p)
                                                                         Next
                                                                     End Sub).Number("15").Number("6").Number("2031").Number("10").Number("20") _
            .Run(Sub() Screens.Shown(Of ADP600.frmMenuSetupSystemTimeSet)().ShowDialog())
        Dim st As ADP600.SYSTEMTIME
        ' st is read before the clock is put back, so it holds what Set Clock wrote.
        Assert.True(ADP600.RTC_Read(st))
        ' The clock back to now, for the tests after.
        Dim n As Date = Date.UtcNow
        ' The clock is restored from Date.UtcNow before the final assert, so a failing comparison
        ' still leaves the clock right.
        ADP600.SetSystemTime(New ADP600.SYSTEMTIME With {.Year = n.Year, .Month = n.Month, .Day = n.Day, .Hour = n.Hour, .Minute = n.Minute, .Second = n.Second})
        ' The entered date is local time, so it is converted to UTC before the comparison. Both
        ' sides are built with 0 seconds, so the seconds of the board clock do not matter.
        Assert.Equal(New Date(2031, 6, 15, 10, 20, 0).ToUniversalTime, New Date(st.Year, st.Month, st.Day, st.Hour, st.Minute, 0))
    End Sub

    ''' <summary>
    ''' The support tool's confirmation, shown on its own: it gives OK or Cancel as pressed.
    ''' </summary>
    <Fact>
    Public Sub CustomDialogGivesTheButtonPressed()
        For Each pressed As DialogResult In New DialogResult() {DialogResult.OK, DialogResult.Cancel}
            Dim cd As New ADP600.CustomDialog("Security Warning", "Run the tool?")
            ' ShowDialog is expected to return Cancel for either button, so the button pressed is
            ' checked through cd.Result.
            WhileOpen(Of ADP600.CustomDialog)(Sub() Assert.Equal(DialogResult.Cancel, cd.ShowDialog()),
                                              Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text = pressed.ToString).PerformClick())
            Assert.Equal(pressed, cd.Result)
        Next
    End Sub

End Class
