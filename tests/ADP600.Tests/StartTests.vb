Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The program's start form, frmBlankScreen, run under Xvfb as Main runs it: the power-up checks,
''' the port set-up, standby, and the wake to the measurement display and back.
''' </summary>
Public Class StartTests

    Private Const INSTRUMENTDB As String = "\SDMemory\ADP600\Databases\instrument.sdf"
    Private Const USB As String = "\SDMemory\ADP600\Simulator\usb.txt"

    ''' <summary>
    ''' Runs a new start form as Main does (its Load runs the whole power-up), on a card holding
    ''' what the instrument always holds (the board library, the board's platform name). Every
    ''' 100 ms a timer on its message loop closes any popup and calls drive, and onstandby while
    ''' the standby timer runs, until the form is closed; after 60 s it closes every form still
    ''' open, so a start that blocks fails the test instead of hanging it. Returns the number of
    ''' forms it had to close. Given answers, the popups are answered by them instead.
    ''' </summary>
    Private Shared Function Run(ByVal onstandby As Action(Of ADP600.frmBlankScreen), Optional ByVal drive As Action = Nothing, Optional ByVal answers As Screens = Nothing) As Integer
        Board()
        Dim f As New ADP600.frmBlankScreen
        Dim closed, ticks As Integer
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 ticks += 1
                                 For Each p As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible And (TypeOf x Is ADP600.frm_UIPopupMessage And answers Is Nothing Or ticks > 600)).ToList
                                     closed += 1
                                     If p.Modal Then p.DialogResult = DialogResult.Abort Else p.Close()
                                 Next
                                 If drive IsNot Nothing Then drive()
                                 If f.timerSnoozing.Enabled And f.Visible Then onstandby(f)
                             End Sub
        tmr.Start()
        Try
            If answers Is Nothing Then Application.Run(f) Else answers.Run(Sub() Application.Run(f))
        Finally
            tmr.Dispose()
            f.Dispose()
            ADP600.modpolarimeter.ftdi_closeserialports(True, True)
        End Try
        Return closed
    End Function

    Private Shared Sub Board()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Platform")
        key.SetValue("Name", "MX53 Platform")
        key.Close()
        If Not IO.File.Exists("\SDMemory\ADP600\tx53_rfm340-dll.dll") Then IO.File.WriteAllText("\SDMemory\ADP600\tx53_rfm340-dll.dll", "")
    End Sub

    ''' <summary>
    ''' The start passes the board library's version gate (2.1 or later) and the keypad driver's
    ''' (22-672-09 or later) on what the library reports. On an instrument whose adaptors are not
    ''' known yet, the port set-up finds them itself: the adaptor that answers [V] at 57600 is the
    ''' controller, the other the RFID reader; their serials, read less the last character, are
    ''' saved. The controller link test passes and standby follows.
    ''' </summary>
    <Fact>
    Public Sub StartFindsTheAdaptorsAndReachesStandby()
        Dim instrument As ADP600.classinstrument = ADP600.globals.instrument
        Dim controller As Boolean
        ADP600.modpolarimeter.ftdi_closeserialports(True, True)
        instrument.load(INSTRUMENTDB)
        instrument.ftdipolserialno = ""
        instrument.ftdirfidserialno = ""
        instrument.save()

        Assert.Equal(0, Run(Sub(f)
                                controller = ADP600.modpolarimeter.ftdi_rfid_handle <> 0 And ADP600.modpolarimeter.digipol.GetVersion("")
                                f.Close()
                            End Sub))
        Assert.True(controller, "no controller on the polarimeter port, or no RFID port")
        Assert.Equal("22-622-02", instrument.softwareinfo.hardware.outputcodever)
        Assert.Equal(2, instrument.softwareinfo.hardware.revision)
        Assert.Equal("22-672-09", instrument.softwareinfo.keypad.outputcodever)
        instrument.ftdipolserialno = ""
        instrument.ftdirfidserialno = ""
        instrument.load(INSTRUMENTDB)
        Assert.Equal("A1B2C3D4", instrument.ftdipolserialno)
        Assert.Equal("R5F6G7H8", instrument.ftdirfidserialno)
    End Sub

    ''' <summary>
    ''' With the RFID reader unplugged, the start names it missing; Ignore goes on to standby with
    ''' the controller and without the reader.
    ''' </summary>
    <Fact>
    Public Sub IgnoreGoesOnToStandbyWithoutAnUnpluggedReader()
        Dim message As String = ""
        Dim pol, rfid As Long
        Plugged("controller", "A1B2C3D4", "R5F6G7H8")
        Try
            Run(Sub(f)
                    pol = ADP600.modpolarimeter.ftdi_pol_handle
                    rfid = ADP600.modpolarimeter.ftdi_rfid_handle
                    f.Close()
                End Sub, , New Screens().Answer(Of ADP600.frm_UIPopupMessage)(Sub(p)
                                                                               message = ADP600.globals.msgpopup.message
                                                                               Screens.Tap(p, "picOption0")
                                                                           End Sub).Popup(0))
        Finally
            IO.File.Delete(USB)
        End Try
        Assert.Equal("The following device(s) could not be found..." & vbCrLf & "    RFID module", message)
        Assert.True(pol <> 0 And rfid = 0, "not the controller alone")
    End Sub

    ''' <summary>
    ''' Reset, with every adaptor unplugged, then the controller's alone, then both plugged in,
    ''' stores the controller's serial, and the port set-up run again finds and stores the reader's.
    ''' </summary>
    <Fact>
    Public Sub ResetStoresTheAdaptorsPluggedInOneByOne()
        Dim instrument As ADP600.classinstrument = ADP600.globals.instrument
        Plugged("controller")
        Try
            Run(Sub(f) f.Close(), , New Screens().Popup(2).Then(Plug("")).Then(Plug("controller")).Then(Plug("controller rfid")).Popup(0))
        Finally
            IO.File.Delete(USB)
        End Try
        instrument.load(INSTRUMENTDB)
        Assert.Equal("A1B2C3D4", instrument.ftdipolserialno)
        Assert.Equal("R5F6G7H8", instrument.ftdirfidserialno)
    End Sub

    ''' <summary>
    ''' A Reset that finds no controller plugged in does not report itself completed: the missing
    ''' devices are named again.
    ''' </summary>
    <Fact>
    Public Sub AResetThatFindsNoControllerIsNotReportedCompleted()
        Dim message As String = ""
        Plugged("controller")
        Try
            Run(Sub(f) f.Close(), , New Screens().Popup(2).Then(Plug("")).Then(Plug("")).Answer(Of ADP600.frm_UIPopupMessage)(Sub(p)
                                                                                                                                message = ADP600.globals.msgpopup.message
                                                                                                                                Screens.Tap(p, "picOption0")
                                                                                                                            End Sub))
        Finally
            IO.File.Delete(USB)
        End Try
        Assert.StartsWith("The following device(s) could not be found", message)
    End Sub

    ''' <summary>
    ''' The adaptors named plugged in, with the serials pol and rfid stored for them.
    ''' </summary>
    Private Shared Sub Plugged(ByVal names As String, Optional ByVal pol As String = "", Optional ByVal rfid As String = "")
        ADP600.globals.instrument.load(INSTRUMENTDB)
        ADP600.globals.instrument.ftdipolserialno = pol
        ADP600.globals.instrument.ftdirfidserialno = rfid
        ADP600.globals.instrument.save()
        IO.Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        IO.File.WriteAllText(USB, names)
    End Sub

    ''' <summary>
    ''' A popup answered OK once the adaptors named are plugged in.
    ''' </summary>
    Private Shared Function Plug(ByVal names As String) As Screens
        Return New Screens().Answer(Of ADP600.frm_UIPopupMessage)(Sub(p)
                                                                     IO.File.WriteAllText(USB, names)
                                                                     Screens.Tap(p, "picOption0")
                                                                 End Sub)
    End Function

    ''' <summary>
    ''' A standby prompt with no space to break its line at (as some languages write) is laid out
    ''' instead of hanging the screen.
    ''' </summary>
    <Fact>
    Public Sub AStandbyPromptWithoutSpacesIsLaidOut()
        Dim prompt As String = ADP600.globals.lang.dialogs(383)
        ADP600.globals.lang.dialogs(383) = New String("W"c, 25)
        Try
            Using f As New ADP600.frmBlankScreen
                Dim g As Drawing.Graphics = Drawing.Graphics.FromImage(New Drawing.Bitmap(480, 800))
                Dim draw As New Threading.Thread(Sub() f.drawSnoozeText(g)) With {.IsBackground = True}
                draw.Start()
                Dim ended As Boolean = draw.Join(10000)
                If Not ended Then draw.Abort()
                Assert.True(ended, "the layout never ends")
            End Using
        Finally
            ADP600.globals.lang.dialogs(383) = prompt
        End Try
    End Sub

    ''' <summary>
    ''' Escape on standby wakes the instrument: the controller start-up runs on the splash screen,
    ''' the measurement display comes up, and its Quit rests the controller (shutdown) and goes
    ''' back to standby.
    ''' </summary>
    <Fact>
    Public Sub WakeGoesToTheMeasurementDisplayAndQuitShutsTheControllerDown()
        Dim woken, shown As Boolean
        ADP600.modpolarimeter.digipolshutdown.completed = False
        Assert.Equal(0, Run(
            Sub(f)
                If shown Then
                    f.Close()
                ElseIf Not woken Then
                    woken = True
                    GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New KeyEventArgs(Keys.Escape)})
                End If
            End Sub,
            Sub()
                Dim m As Form = Application.OpenForms.OfType(Of ADP600.frmMeasurementDisplay)().FirstOrDefault(Function(x) x.Visible)
                If m Is Nothing Or shown Then Exit Sub
                shown = True
                GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(m.Controls.Find("picQuit", True)(0), New Object() {New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)})
            End Sub))
        Assert.True(shown, "the measurement display was not shown")
        Assert.Equal(ADP600.modpolarimeter.classThreadPolStartup.STATUSES.finishedstartup, ADP600.modpolarimeter.digipolstartup.status)
        Assert.True(ADP600.modpolarimeter.digipolshutdown.completed And ADP600.modpolarimeter.digipolshutdown.successful)
    End Sub

    ''' <summary>
    ''' A clock reading 1 January 2006, the date the board's clock keeps without its battery, stops
    ''' the start with a popup asking for the clock to be set (a start on the true date shows none,
    ''' see above). The program runs on its own here, under faketime, so only its clock is changed.
    ''' </summary>
    <Fact>
    Public Sub AClockOn1January2006AsksForTheClockToBeSet()
        Board()
        Dim start As New ProcessStartInfo("faketime", "-f ""@2006-01-01 09:00:00"" mono """ & GetType(ADP600.frmBlankScreen).Assembly.Location & """") With {.UseShellExecute = False}
        start.EnvironmentVariables("DONT_FAKE_MONOTONIC") = "1"
        Dim clock As Stopwatch = Stopwatch.StartNew
        Using program As Process = Process.Start(start)
            Try
                Do Until Windows().Contains("frmUIPopupMessage")
                    Assert.True(clock.Elapsed.TotalSeconds < 90 And Not program.HasExited, "no popup at the start; shown:" & Windows())
                    Threading.Thread.Sleep(500)
                Loop
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The names of the windows shown on the display.
    ''' </summary>
    Private Shared Function Windows() As String
        Dim search As New ProcessStartInfo("sh", "-c ""xdotool search --onlyvisible --name . | xargs -rn1 xdotool getwindowname""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using names As Process = Process.Start(search)
            Windows = names.StandardOutput.ReadToEnd().Replace(vbLf, " ")
            names.WaitForExit()
        End Using
    End Function

    ''' <summary>
    ''' Holding the bottom-left corner of standby for 3 s asks whether to exit: No stays on
    ''' standby; Yes closes the link to a host PC (USBCommsClose) and ends the program. Run on its
    ''' own message loop, as the exit needs.
    ''' </summary>
    <Fact>
    Public Sub HoldingTheCornerOffersToExit()
        Dim stayed As Boolean
        Board()
        Dim f As New ADP600.frmBlankScreen
        Dim hold As Action = Sub() GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New MouseEventArgs(MouseButtons.Left, 1, 10, 790, 0)})
        Dim standby As New Timer With {.Interval = 100}
        AddHandler standby.Tick, Sub()
                                     If Not f.timerSnoozing.Enabled Then Exit Sub
                                     standby.Stop()
                                     ADP600.usbcomms.USBCommsOpen()
                                     hold()
                                 End Sub
        standby.Start()
        Call New Screens().Answer(Of ADP600.frm_UIPopupMessage)(Sub(p)
                                                                 Screens.Tap(p, "picOption1")
                                                                 hold()
                                                             End Sub) _
            .Answer(Of ADP600.frm_UIPopupMessage)(Sub(p)
                                                     stayed = f.timerSnoozing.Enabled
                                                     Screens.Tap(p, "picOption0")
                                                 End Sub).Run(Sub() Application.Run(f))
        f.Dispose()
        ADP600.modpolarimeter.ftdi_closeserialports(True, True)
        ADP600.modpolarimeter.dontshutdown = False
        Assert.True(stayed)
        Assert.False(ADP600.usbcomms.deviceData.HandlesOpen)
    End Sub

    ''' <summary>
    ''' OK on the last prompt of the packing preset, opened from the measurement display, ends
    ''' the program: every dialog closes, the start form switches the controller's fans and lamp
    ''' off and stops the usage timer as it leaves, and then its message loop ends. An exit asked
    ''' for while a dialog is still open is refused here, as its loop would be left waiting.
    ''' </summary>
    <Fact>
    Public Sub OKAfterThePackingPresetEndsTheProgram()
        Dim woken, exitinadialog As Boolean
        If IO.Directory.Exists("\SDMemory\ADP600\Databases\factory") Then IO.Directory.Delete("\SDMemory\ADP600\Databases\factory", True)
        ' No users: the start makes the starting ones.
        ADP600.SQL.DB_Open()
        ADP600.SQL.Delete_All("users")
        ADP600.SQL.DB_Open(False)
        ' Past the uncalibrated filters, every check passed, then the initials and the result.
        Dim answers As Screens = New Screens().Answer(Of ADP600.frmMeasurementDisplay)(Sub(m) Screens.Tap(m, "picService")) _
            .Answer(Of ADP600.frmMenuMaintenanceService)(Sub(m) Screens.Tap(m, "picSettings")).Pin("000") _
            .Answer(Of ADP600.frmMenuServiceSettings)(Sub(s) s.setpresetsetup(1)).Popup(1)
        For n As Integer = 1 To ADP600.globals.inspectioncheckitems.Length
            answers.Popup(0)
        Next
        answers.Text("JD").Answer(Of ADP600.frm_UIPopupMessage)(Sub(p) Screens.Tap(p, "picQuit")).Popup(0)
        Try
            Assert.Equal(0, Run(Sub(f)
                                    If woken Then Exit Sub
                                    woken = True
                                    AddHandler f.FormClosing, Sub(sender, e)
                                                                  If e.CloseReason <> CloseReason.ApplicationExitCall Then Exit Sub
                                                                  e.Cancel = Application.OpenForms.Cast(Of Form).Any(Function(x) x.Modal)
                                                                  exitinadialog = exitinadialog Or e.Cancel
                                                              End Sub
                                    GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {New KeyEventArgs(Keys.Escape)})
                                End Sub, , answers))
            Assert.False(exitinadialog, "the exit was asked for with a dialog open")
            Assert.False(ADP600.globals.usagetimers.timerusage.Enabled)
        Finally
            ADP600.modpolarimeter.dontshutdown = False
        End Try
    End Sub

    ''' <summary>
    ''' The support-tool check at the start: a backdoor.key on the stick that does not decrypt
    ''' lets the start go on; a tool without its .sig, or with a .sig that is not its signature,
    ''' is refused.
    ''' </summary>
    <Fact>
    Public Sub TheSupportToolCheckGoesOnPastABadKeyAndRefusesUnsignedTools()
        IO.Directory.CreateDirectory("\Hard Disk")
        Try
            IO.File.WriteAllText("\Hard Disk\backdoor.key", "not a key")
            IO.File.WriteAllText("\Hard Disk\tool.exe", "MZ")
            Using f As New ADP600.frmBlankScreen
                Assert.True(f.usb_backdoor_closed())
                Assert.False(f.ValidateBackDoorApplication("\Hard Disk\tool.exe"))
                IO.File.WriteAllBytes("\Hard Disk\_tool.exe.sig", New Byte(127) {})
                Assert.False(f.ValidateBackDoorApplication("\Hard Disk\tool.exe"))
            End Using
        Finally
            IO.Directory.Delete("\Hard Disk", True)
        End Try
    End Sub

End Class
