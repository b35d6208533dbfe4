' Runs the instrument's standby screen, and at start-up brings the hardware up before the
' animation begins. Load first looks for a signed support application on removable storage and, if
' one is launched, skips start-up entirely. Otherwise it opens the hardware, creates fonts and UI
' bitmaps, and finds the polarimeter and RFID serial adaptors. It then starts a 33 ms timer whose
' ticks pulse a brightness value, age and redraw touch bubbles, and draw the swipe text, clock and
' any maintenance banner. Escape or a swipe longer than 288 pixels starts the shared `exiting`
' count, which slides a curtain and after 30 ticks calls startupinstrument; holding the lower-left
' corner instead offers to quit the application.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports ADP600.RFM340

Imports ADP600.export
Imports ADP600.security

Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.WindowsCE.Forms

Public Class frmBlankScreen

    ''' <summary>
    ''' Pulse level stepped by LEDSTEP each tick in the sign of direction, and used for the
    ''' bullseye's red. Direction starts at 0, so the first tick takes the down branch, finds 0 and
    ''' switches to up; the level then climbs 8, 16 … 248, where 248 &gt;= 247 reverses it.
    ''' </summary>
    Public ledcycle As Byte
    Public Const LEDSTEP As Byte = 8
    Public ledlevel As Byte
    Public direction As Integer
    Public Const DIRUP As Integer = 1
    Public Const DIRDOWN As Integer = -1

    ''' <summary>
    ''' Touch-down point of the current swipe; distance stays -1 until the first press, so MouseMove
    ''' measures nothing before any touch-down.
    ''' </summary>
    Public startx As Integer
    Public starty As Integer
    Public endx As Integer
    Public endy As Integer
    Public distance As Single = -1

    ''' <summary>
    ''' Index of the letter drawn white; it runs from 0 to twice the text length minus one, so for
    ''' the second half of each cycle no letter is highlighted.
    ''' </summary>
    Public swipetexthighcharacter As Integer = 0

    Public WithEvents timerSnoozing As New System.Windows.Forms.Timer
    ''' <summary>
    ''' 0 while idle, 1 to 29 while the curtain slides across, and 30 or more triggers the
    ''' instrument start-up on the next tick.
    ''' </summary>
    Private exiting As Integer

    ''' <summary>
    ''' Count of maintenance banner rows this tick; the previous count starts at &amp;HFF so the
    ''' first nonzero count always renders the buffer.
    ''' </summary>
    Private maintinfodisplayed As Byte = 0
    Private lastmaintinfodisplayed As Byte = &HFF
    ''' <summary>
    ''' Full-screen back buffer used on tx53 boards, and a banner buffer 73 pixels high per row.
    ''' </summary>
    Private bmbuff As Bitmap = New Bitmap(480, 800)
    Private bmmaint As Bitmap = New Bitmap(448, 73)

    Private gfrm As Graphics = Me.CreateGraphics

    Private Sub frmBlankScreen_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' A Graphics from CreateGraphics covers the form at the size it had then.
        gfrm = Me.CreateGraphics
    End Sub

    ''' <summary>
    ''' A touch ring centred on x,y whose diameter grows each tick until it is removed.
    ''' </summary>
    Private Class classBubble
        Public x As Integer
        Public y As Integer
        Public size As Integer
        Public Sub New(ByVal x_ As Integer, ByVal y_ As Integer)
            x = x_
            y = y_
            size = 0
        End Sub
    End Class

    Private Const BUBBLEMAXSIZE As Integer = 50
    Private bubbles As New List(Of classBubble)
    Private initialising As Boolean

    Private bmcustom As Bitmap
    Private custombitmap As Boolean

    ''' <summary>
    ''' Entry point that runs this form as the application's main window.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.frmBlankScreen)
    End Sub

    ''' <summary>
    ''' Moves every bubble up 3 pixels and grows it by 1 per tick, then drops those that reached
    ''' BUBBLEMAXSIZE, so a bubble lives about 50 ticks, roughly 1.65 s at 33 ms.
    ''' </summary>
    Public Sub refreshbubbles()
        Dim i As Integer
        For i = 0 To bubbles.Count - 1
            bubbles(i).y -= 3
            If bubbles(i).size < BUBBLEMAXSIZE Then bubbles(i).size += 1
        Next i

        i = 0
        Do While i < bubbles.Count
            If bubbles(i).size >= BUBBLEMAXSIZE Then
                bubbles.RemoveAt(i)
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' On txul boards nothing clears the screen, so this redraws each bubble in black with a wider
    ''' pen to erase it. It must run before refreshbubbles moves them, while the positions still
    ''' match what was drawn last tick.
    ''' </summary>
    Public Sub clearbubbles(ByRef g As Graphics)
        Dim p As New Pen(Color.Black, 3)
        Dim i As Integer
        For i = 0 To bubbles.Count - 1
            g.DrawEllipse(p, bubbles(i).x - bubbles(i).size \ 2, bubbles(i).y - bubbles(i).size \ 2, bubbles(i).size, bubbles(i).size)
        Next i
    End Sub

    Public Sub drawbubbles(ByRef g As Graphics)
        Dim c As Color
        Dim i As Integer
        For i = 0 To bubbles.Count - 1
            ' Green fades from 255 at size 0 to 0 at BUBBLEMAXSIZE.
            c = Color.FromArgb(0, 255 - ((bubbles(i).size / BUBBLEMAXSIZE) * 255), 0)
            ' The ellipse is centred on the touch point: size 20 at (100, 200) gives the rectangle
            ' 90, 190, 20, 20.
            g.DrawEllipse(New Pen(c), bubbles(i).x - bubbles(i).size \ 2, bubbles(i).y - bubbles(i).size \ 2, bubbles(i).size, bubbles(i).size)
        Next i
    End Sub

    ''' <summary>
    ''' Draws the bullseye, the swipe prompt letter by letter with a moving highlight, and the logo
    ''' with model and serial number. Red runs from 64 at ledcycle 0 to about 250 at 248.
    ''' </summary>
    Public Sub drawSnoozeText(ByRef g As Graphics)
        Dim i, j As Integer
        Dim textcolour As Color = Color.FromArgb(64 + (ledcycle / 255 * 191), 0, 0)
        Dim linespacing As Single
        Dim textoffsetx As Single
        Dim textoffsety As Single
        Dim wrapline As Boolean
        Dim displaytext As String = lang.dialogs(383)
        Static lasttextused As String = ""
        ' Static layout arrays hold the x offset and line y for each character and are kept
        ' between calls, so the costly measuring runs only when the prompt text changes.
        Static linewidth(displaytext.Length) As Integer
        Static lineheight(displaytext.Length) As Integer

        textoffsetx = 0
        textoffsety = 0
        wrapline = False
        linespacing = 20
        i = 0
        j = 0
        If displaytext <> lasttextused Then
            ReDim linewidth(displaytext.Length)
            ReDim lineheight(displaytext.Length)
            ' For each prefix, linewidth is its measured width less the x where the current line
            ' began, and j remembers the index just after the latest space.
            Do
                'this loads the string into lines that will fit nicely on screen
                linewidth(i) = g.MeasureString(displaytext.Substring(0, i), ftmenubutton, PointF.Empty, New StringFormat(StringFormatFlags.MeasureTrailingSpaces)).Width - textoffsetx
                lineheight(i) = textoffsety

                If displaytext.Substring(i, 1) = " " Then
                    j = i + 1
                End If

                If wrapline Then
                    ' With no space since the line began, the line breaks at the character past
                    ' the width instead.
                    If j < i And linewidth(j) = 0 Then j = i - 1
                    ' Rewinding to the break point makes the loop re-measure the following
                    ' characters relative to the new line's start, which is stored as textoffsetx.
                    i = j
                    textoffsetx = linewidth(i)
                    textoffsety = linespacing
                    linewidth(i) = 0
                    lineheight(i) = textoffsety
                    wrapline = False
                End If

                ' Setting the flag here makes the break happen on the next pass, once the
                ' character that overflowed 298 pixels has been recorded.
                If linewidth(i) > 298 Then
                    wrapline = True
                End If

                i += 1
            Loop Until i = displaytext.Length

            lasttextused = displaytext
        End If

        'draw the bullseye
        g.FillEllipse(New SolidBrush(textcolour), New Rectangle(15, 15, 20, 20))

        'draw the swipe text
        'attempting to highlight the letter under the cursor as you swipe through the swipe to continue message

        For i = 0 To displaytext.Length - 1
            ' Each character is drawn on its own at its cached x so that any single one can be
            ' recoloured afterwards.
            g.DrawString(displaytext.Substring(i, 1), ftmenubutton, New SolidBrush(Color.Gray), BUBBLEMAXSIZE + linewidth(i), lineheight(i) + 15)
        Next i

        ' The current letter is drawn white and the one before it light grey, giving a trailing
        ' glow. With a 10-letter prompt the counter runs 0 to 19: at 10 only letter 9 is greyed,
        ' and 11 to 19 show no highlight before the counter wraps to 0.
        If swipetexthighcharacter < displaytext.Length Then
            If swipetexthighcharacter > 1 Then
                g.DrawString(displaytext.Substring(swipetexthighcharacter - 1, 1), ftmenubutton, New SolidBrush(Color.FromArgb(192, 192, 192)), BUBBLEMAXSIZE + linewidth(swipetexthighcharacter - 1), lineheight(swipetexthighcharacter - 1) + 15)
            End If
            g.DrawString(displaytext.Substring(swipetexthighcharacter, 1), ftmenubutton, New SolidBrush(Color.White), BUBBLEMAXSIZE + linewidth(swipetexthighcharacter), lineheight(swipetexthighcharacter) + 15)
        ElseIf swipetexthighcharacter = displaytext.Length Then
            g.DrawString(displaytext.Substring(swipetexthighcharacter - 1, 1), ftmenubutton, New SolidBrush(Color.FromArgb(192, 192, 192)), BUBBLEMAXSIZE + linewidth(swipetexthighcharacter - 1), lineheight(swipetexthighcharacter - 1) + 15)
        End If
        swipetexthighcharacter += 1
        If swipetexthighcharacter >= displaytext.Length * 2 Then
            swipetexthighcharacter = 0
        End If

        ' The logo sits 16 pixels above the bottom edge. A custom logo is used only when Load
        ' found one of exactly the built-in size, so this offset fits both.
        Dim offsetfromtop As Integer = (screenheight - My.Resources.bm_standbylogo.Height) - 16
        If custombitmap = True Then
            g.DrawImage(bmcustom, 16, offsetfromtop)
        Else
            g.DrawImage(My.Resources.bm_standbylogo, 16, offsetfromtop)
        End If
        g.DrawString(instrument.model, ftmenuvalue, New SolidBrush(Color.Gray), 380, offsetfromtop + 8)
        g.DrawString(instrument.serialno, ftmenuvalue, New SolidBrush(Color.Gray), 380, offsetfromtop + 28)
    End Sub

    ''' <summary>
    ''' Draws the date and time at the top right, comparing against the last string drawn.
    ''' </summary>
    Private Sub drawClock(ByRef g As Graphics)
        Dim currentdate As DateTime = Now
        Static lastusedclockstring As String = ""

        Dim timefordiplay As String = currentdate.ToString(config.datetime.currentdateformat) + currentdate.ToString("HH:mm:ss")

        ' A tx53 tick clears its buffer first, so the clock is redrawn every call there. On txul
        ' it draws straight to the screen, only when the text changes, and blacks out the old text
        ' first.
        If (ReturnSOMType() = SOMTypes.tx53) Or (timefordiplay <> lastusedclockstring) Then
            If ReturnSOMType() = SOMTypes.txul Then
                g.FillRectangle(New SolidBrush(Color.Black), 380, 15, 100, 40)
            End If
            g.DrawString(currentdate.ToString(config.datetime.currentdateformat), ftmenuvalue, New SolidBrush(Color.Gray), 380, 15)
            g.DrawString(currentdate.ToString("HH:mm:ss"), ftmenuvalue, New SolidBrush(Color.Gray), 380, 36)
        End If
        lastusedclockstring = timefordiplay
    End Sub

    ''' <summary>
    ''' Shows a banner when the service inspection is overdue (red, first icon row) or due within 14
    ''' days (amber, second icon row). The icons come from one sprite sheet cut in 73-pixel squares.
    ''' </summary>
    Private Sub drawMaintenance(ByRef g As Graphics)
        Dim bgcolour As Color
        Dim warning As Boolean = maintenance.serviceinspection.overdue
        Dim duesoon As Boolean = maintenance.serviceinspection.soon(New TimeSpan(14, 0, 0, 0))
        Dim maintinfo As String
        Dim maintinfoicon As Rectangle
        Dim ft As Font
        ' Uses the narrow font when the button font is still the western one set in Load, and the
        ' regular value font otherwise.
        If ftmenubutton.Name = ftmenuwesternbutton.Name Then
            ft = ftsmallnarrowfont
        Else
            ft = ftmenuvalue
        End If

        Dim offset As Integer = 0
        maintinfodisplayed = 0

        ' The banner buffer is re-rendered only when the row count changes to a nonzero value;
        ' otherwise the cached bitmap is simply drawn again.
        If (warning = True) Or (duesoon = True) Then
            maintinfodisplayed += 1
        End If

        'draw to a buffer, and only if info has changed
        If (maintinfodisplayed <> lastmaintinfodisplayed) And (maintinfodisplayed > 0) Then
            'resize buffer if more info has to be drawn
            If bmmaint.Height <> 73 * maintinfodisplayed Then
                ' The buffer is 73 pixels per row, so it is resized to match the number of rows.
                bmmaint = New Bitmap(448, 73 * maintinfodisplayed)
            End If
            'draw info onto the buffer
            Dim gmaint As Graphics = Graphics.FromImage(bmmaint)
            If (warning = True) Or (duesoon = True) Then
                'render out the information
                If warning = True Then
                    maintinfo = lang.names(297) & " " & lang.names(299)
                    bgcolour = COLOUR_HEADER_DANGER
                    maintinfoicon = New Rectangle(0, 0, 73, 73)
                Else
                    maintinfo = lang.names(297) & " " & lang.names(300)
                    bgcolour = COLOUR_HEADER_WARNING
                    maintinfoicon = New Rectangle(0, 73, 73, 73)
                End If
                gmaint.FillRectangle(New SolidBrush(bgcolour), 0, 0, bmmaint.Width, 73)
                Dim maintdest As Rectangle = New Rectangle(0, 0, 73, 73)
                gmaint.DrawImage(My.Resources.bm_warningsymbols, maintdest, maintinfoicon, GraphicsUnit.Pixel)
                ' With a single row, the title is drawn higher so the second text line fits
                ' beneath it.
                If maintinfodisplayed = 1 Then
                    gmaint.DrawString(maintinfo, ftmenubutton, New SolidBrush(Color.White), 74, 12)
                    gmaint.DrawString(lang.dialogsnext(432, 1), ft, New SolidBrush(Color.White), 74, 39)
                Else
                    gmaint.DrawString(maintinfo, ftmenubutton, New SolidBrush(Color.White), 74, 25)
                End If
                offset += 73
            End If
            If maintinfodisplayed = 2 Then
                gmaint.DrawLine(New Pen(Color.Black), 5, 73, bmmaint.Width - 5, 73)
                gmaint.DrawString(lang.dialogsnext(432, 1), ft, New SolidBrush(Color.White), 74, ((maintinfodisplayed - 1) * 73) + 47)
            End If
            gmaint.Dispose()
        End If
        lastmaintinfodisplayed = maintinfodisplayed

        If maintinfodisplayed > 0 Then
            ' The banner is centred vertically; on an 800-pixel-high screen one row lands at y
            ' (800 - 73) \ 2 = 363, the band MouseUp tests.
            g.DrawImage(bmmaint, 16, (screenheight - bmmaint.Height) \ 2)
        End If

    End Sub

    ''' <summary>
    ''' Blocks until the measurement display closes. Afterwards it shuts the controller down, or
    ''' only shows the IP address when the application is exiting, then turns fans and lamp off
    ''' and, when exiting, ends the application.
    ''' </summary>
    Private Sub startupinstrument()
        ' Fans and lamp get argument 1 here and 0 after the measurement display closes; the
        ' Peltier and usage timer are started alongside.
        digipol.FansOffOn(1)
        digipol.LampOffOn(1)
        tec.startstoppeltier()
        usagetimers.timerusage.Enabled = True
        ' Both dialogs are modal, so this method does not continue until the user leaves the
        ' measurement display.
        frmSplashScreen.ShowDialog()
        frmMeasurementDisplay.ShowDialog()

        Dim g As Graphics = Me.CreateGraphics
        g.Clear(Color.Black)

        picBlackoutCurtain.Refresh()

        ' dontshutdown is set only when the application is quitting, so a normal return shuts the
        ' controller down and waits for it.
        If dontshutdown = False Then
            digipolshutdown.shutdown()
            DrawPopupMessage(g, lang.dialogs(492), ftmenubutton, "smallspinnerblack,0", True, False, False, True, -1)
            Dim i As Integer = 0
            ' Redraws the spinner every 200 ms, cycling frames 0 to 7, until the controller
            ' reports that shutdown has completed.
            Do
                ' Under Mono, what a screen Graphics drew shows once another one is made.
                g = Me.CreateGraphics
                Threading.Thread.Sleep(200)
                DrawPopupMessage(g, lang.dialogs(492), ftmenubutton, "smallspinnerblack," & i.ToString, False, False, True, True, -1)
                i += 1
                If i > 7 Then
                    i = 0
                End If
            Loop Until digipolshutdown.completed = True
        Else
            Dim ipstr As String = "n/a"
            If EthernetConnected() Then
                ipstr = GetIPv4Address()
            End If
            DrawPopupMessage(g, "Application Shutdown - IP Address: " & ipstr, ftmenuvalue, "", True, True, False, True, -1)
            Threading.Thread.Sleep(200)
        End If
        digipol.FansOffOn(0)
        digipol.LampOffOn(0)
        usagetimers.timerusage.Enabled = False
        ' When an update was requested, the updater is launched after the hardware is turned off.
        If startupdate = True Then
            System.Diagnostics.Process.Start("\SDMemory\Tools\Software Update.exe", "")
        End If
        FlushMouseMessages()
        If dontshutdown Then Application.Exit()
    End Sub

    Private Sub frmBlankScreen_KeyUp(ByVal sender As Object, _
                                        ByVal e As System.Windows.Forms.KeyEventArgs) _
        Handles MyBase.KeyUp
        ' Escape starts the same curtain count as a long swipe, but only while idle, so repeated
        ' presses don't restart it.
        If exiting = 0 Then
            If (e.KeyCode = Keys.Escape) Then
                exiting = 1
            End If
        End If
    End Sub

    Private Sub frmBlankScreen_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Initialise()
        Cursor.Hide()

        Dim major, minor, beta As Integer

        ' The whole start-up runs only when this returns True; after launching a support
        ' application it returns False and the form does nothing more.
        If usb_backdoor_closed() = True Then
            'check to see if backdoor usb has been closed before performing startup
            If Not System.IO.File.Exists("\SDMemory\ADP600\tx53_rfm340-dll.dll") Then
                MsgBox("Support DLL TX53_RFM340-DLL.DLL has not been found ", MsgBoxStyle.Critical)
                dontshutdown = True
                Application.Exit()
                Exit Sub
            End If

            ' The DLL version is read and checked for 2.1 or later: major 2 with minor 0, or any
            ' major below 2, shows a warning but start-up continues.
            If Version(major, minor, beta) = 1 Then
                If major = 2 Then
                    If minor < 1 Then
                        MsgBox("TX53_RFM340-DLL.dll out of date, version 2B or higher required.")
                    End If
                Else
                    If major < 2 Then
                        MsgBox("TX53_RFM340-DLL.dll out of date, version 2B or higher required.")
                    End If
                End If
            End If

            Hardware_Open()

            Dim datecheck As Boolean
            Dim timecheck As Boolean
            Dim timeval As SYSTEMTIME

            ' The system clock is set from the hardware real-time clock only when the clock read
            ' succeeds.
            datecheck = RTC_Read(timeval)
            If datecheck = True Then
                timecheck = SetSystemTime(timeval)
            End If


            Uart1_232()
            Uart2_232()
            Uart12_Enable()

            ' Stays True until the unlock screen and the optional automatic power-on are reached.
            initialising = True

            Dim ctlvalue As Integer
            Dim fpgaresult As Integer

            'set the user info used for network access
            NTLMSetUserInfo("developer", "<password>")


            ftmenubutton = CreateFont("Tahoma", stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
            ftmenuvalue = CreateFont("Tahoma", stdfontsize, LogFontWeight.Regular, LogFontQuality.ClearType)
            ftsmallnarrowfont = CreateFont("Arial Narrow", stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)

            ftboldarial = CreateFont("Arial", 26, LogFontWeight.Bold, LogFontQuality.ClearType)
            ftregulararial = CreateFont("Arial", 26, LogFontWeight.Regular, LogFontQuality.ClearType)

            ' Keeps the first-created fonts as the western set; drawMaintenance compares font
            ' names against them to choose a text font.
            ftmenuwesternbutton = ftmenubutton
            ftmenuwesternvalue = ftmenuvalue

            lang.loadbasicenglish()

            ' UI bitmaps are built only once per process, guarded by this flag.
            If uiobjectsloaded = False Then
                setupbmbuttonsblank()

                setupmenuicons(Me.CreateGraphics)
                init7segbitmaps()
                createpeltiericons()
                uiobjectsloaded = True
            End If

            fpgaresult = FPGA_Control(FPGA_CONTROL_WRITE, FPGA_CONTROL_REG_CTL, ctlvalue)

            CollectHardwareDetails()

            'check that the keypad version is correct
            If instrument.softwareinfo.keypad.code = "xx-xxx" Then
                msgpopup.showdialog("System Message", "Keypad driver is missing. Check that the driver has been programmed with 22-672-09 or later.", "", 9, False, False, False, False, False, True, False, False)
                Application.Exit()
                Exit Sub
            End If
            If instrument.softwareinfo.keypad.code = "22-672" And instrument.softwareinfo.keypad.version < 9 Then
                msgpopup.showdialog("System Message", "Keypad driver is out of date (version " & instrument.softwareinfo.keypad.outputcodever & " installed), instrument requires 22-672-09 or later.", "", 9, False, False, False, False, False, True, False, False)
                Application.Exit()
                Exit Sub
            End If

            ' Shows the loading screen modally before the display and ports are set up.
            frmPowerUpLoading.ShowDialog()

            If config.disp.remotedisp <> 0 Then
                process_remotedisp = New Process
                process_remotedisp = System.Diagnostics.Process.Start("\Windows\cerdisp.exe", "-c")
            End If

            ' Maps the 0–100 backlight setting onto 10–100, so 0 gives 10, 50 gives 55 and 100
            ' gives 100, and the screen is never fully dark.
            BackLight(CType(10 + (config.disp.backlight / 100 * 90), Integer))

            Dim ret As Boolean

            ' When today's date equals the fixed comparison date, the user is prompted to check
            ' the clock battery and may open the clock setup.
            Dim datetooearly As Date = Now.Date
            Dim datetooearlycompare As New Date(2006, 1, 1)
            If datetooearly = datetooearlycompare Then
                Dim resp As Integer = msgpopup.showdialog("System Message", "Check real-time clock battery.", "Set Clock", 9, False, False, False, False, False, True, False, False)
                If resp = 1 Then frmMenuSetupSystemTimeSet.ShowDialog()
            End If

            ' Port set-up repeats for as long as reportmissingports asks for a retry.
            Do
                modpolarimeter.initialiseports()
            Loop While reportmissingports()

            Dim currenttasks As Integer

            'begin loading program tasks
            currenttasks = 0

            ' Switching the fans off doubles as a test of communication with the controller. Retry
            ' repeats the test; Ignore clears the polarimeter handle and carries on.
            Do
                ret = True
                If digipol.FansOffOn(0) = False Then
                    Dim resp As Integer = msgpopup.showdialog("System Message", "Unable to communicate with polarimeter controller.", "Retry,Ignore", 9, False, False, False, False, False, True, False, False)
                    If resp = 1 Then
                        ret = False
                    Else
                        ftdi_pol_handle = 0
                    End If
                End If
            Loop While ret = False

            digipol.LampOffOn(0)

            ' The header is drawn once straight away, so it shows before the first header-timer
            ' tick.
            timerDrawHeaderInfo_Tick(New Object, New System.EventArgs)
            timerDrawInfoHeader.Enabled = True

            If config.service.startuplock <> 0 Then
                frmUnlockScreen.ShowDialog()
            End If
            initialising = False
            ' With automatic power-on, the measurement display opens before the standby animation
            ' is ever started.
            If autopoweron = True Then startupinstrument()

            ' 33 ms gives about 30 frames a second, which also sets the bubble lifetime and the
            ' 30-tick curtain duration.
            timerSnoozing.Interval = 33
            timerSnoozing.Enabled = True
            bubbles.Clear()
            custombitmap = False
            ' A custom standby logo is accepted only when its size matches the built-in one.
            If File.Exists("\SDMemory\ADP600\Pictures\standbylogo.png") Then
                bmcustom = New Bitmap("\SDMemory\ADP600\Pictures\standbylogo.png")
                If (bmcustom.Width = My.Resources.bm_standbylogo.Width) And (bmcustom.Height = My.Resources.bm_standbylogo.Height) Then
                    custombitmap = True
                End If
            End If
        End If
    End Sub

    Public Sub timerDrawHeaderInfo_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerDrawInfoHeader.Tick
        Dim bgcolour As Color = COLOUR_HEADER_WARNING

        ' The header is green unless a method is selected and its wavelength calibration span is
        ' overdue. Because OrElse stops at the first true test, the later lookups run only when
        ' methods exist and filters are set.
        If methods.items.Count = 0 OrElse digipol.filters Is Nothing OrElse newcalib.wavelength(digipol.filters.returnwavelengthindex(methods.items(methods.selected).wavelength)) Is Nothing OrElse newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).spanoverdue = False Then
            bgcolour = COLOUR_HEADER_SUCCESS
        End If

        headerinfographic.Clear(Color.Black)
        ' The coloured band is filled only during standby, where just the time is drawn; otherwise
        ' the time and Peltier data are drawn over black.
        If timerSnoozing.Enabled = True Then headerinfographic.FillRectangle(New SolidBrush(bgcolour), 0, 0, headerinfobitmap.Width, 74)

        If timerSnoozing.Enabled = False Then
            drawHeaderTime(headerinfographic, bgcolour, False)
            drawHeaderPeltierData(headerinfographic)
        Else
            drawHeaderTime(headerinfographic, bgcolour, True)
        End If

    End Sub

    Private Sub timerSnoozing_Tick() Handles timerSnoozing.Tick
        ' Moves ledcycle up or down by LEDSTEP and reverses direction at the ends, keeping it
        ' within 0 to 248.
        If direction = DIRUP Then
            If ledcycle >= 255 - LEDSTEP Then
                direction = DIRDOWN
            Else
                ledcycle += LEDSTEP
            End If
        Else
            If ledcycle <= 0 Then
                direction = DIRUP
            Else
                ledcycle -= LEDSTEP
            End If
        End If

        Dim g As Graphics
        ' txul boards draw straight onto the form and erase the old bubbles. Other boards compose
        ' the frame in bmbuff, which is copied to the screen at the end of the tick on tx53.
        If ReturnSOMType() = SOMTypes.txul Then
            g = Me.CreateGraphics
            clearbubbles(g)
        Else
            g = Graphics.FromImage(bmbuff)
            g.Clear(Color.Black)
        End If

        ' Bubbles are aged before drawing, so the frame shows their new positions.
        refreshbubbles()
        drawbubbles(g)

        drawSnoozeText(g)

        drawClock(g)

        drawMaintenance(g)

        ' When the count reaches 30, the animation stops, the user is logged out and the
        ' instrument starts. On return, the standby frame is redrawn and the timer restarted,
        ' unless the application is quitting.
        If exiting >= 30 Then
            'shutdown digipol, enter menu - or unlock screen - close programme on exit
            exiting = 0
            picBlackoutCurtain.Width = 1
            timerSnoozing.Enabled = False
            users.logoutuser()
            startupinstrument()
            If dontshutdown = False Then
                bubbles.Clear()
                g.Clear(Color.Black)
                drawSnoozeText(g)
                drawClock(g)
                drawMaintenance(g)
                timerSnoozing.Enabled = True
            End If
        ElseIf exiting >= 1 Then
            ' The curtain grows by 16 pixels per tick, for example 240 pixels at count 15,
            ' covering the 480-pixel width at 30.
            picBlackoutCurtain.Width = (exiting / 30) * 480
            exiting += 1
        End If

        ' Once the application is quitting, nothing more is drawn.
        If dontshutdown = False Then
            If ReturnSOMType() = SOMTypes.tx53 Then
                gfrm.DrawImage(bmbuff, 0, 0)
            End If
            g.Dispose()
        End If


    End Sub

    Private Sub frm_BlankScreen_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' A press adds a bubble and records the swipe start, but only while idle.
        If exiting = 0 Then
            Dim b As classBubble = New classBubble(e.X, e.Y)
            startx = e.X
            starty = e.Y
            distance = 0
            bubbles.Add(b)
        End If
        ' A press inside the 75-pixel lower-left square arms the hold timer, which offers to exit
        ' when it fires.
        If (e.X < 75) And (e.Y > (screenheight - 75)) Then
            timerHeldDown.Enabled = True
        End If
    End Sub

    Private Sub frm_BlankScreen_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If exiting = 0 Then
            If e.Button <> Windows.Forms.MouseButtons.None Then
                Dim b As classBubble = New classBubble(e.X, e.Y)
                bubbles.Add(b)
                Dim localx As Integer = bubbles(bubbles.Count - 1).x
                Dim localy As Integer = bubbles(bubbles.Count - 1).y
                If distance > -1 Then
                    ' Straight-line distance from the touch-down point; from (50, 100), the point
                    ' (250, 300) is about 283 and does not trigger, while (260, 310) is about 297
                    ' and starts the curtain.
                    distance = Math.Sqrt((localy - starty) ^ 2 + (localx - startx) ^ 2)
                    If distance > 288 Then
                        exiting = 1
                    End If
                End If
                ' Leaving the corner square while still pressed cancels the pending exit prompt.
                If timerHeldDown.Enabled = True Then
                    If (e.X < 75) And (e.Y > (screenheight - 75)) Then
                    Else
                        timerHeldDown.Enabled = False
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A release cancels the hold timer, and a tap inside the banner's vertical band opens the
    ''' maintenance service menu in standby mode.
    ''' </summary>
    Private Sub frmBlankScreen_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        timerHeldDown.Enabled = False
        If (maintinfodisplayed > 0) AndAlso (e.Y > ((screenheight / 2) - ((73 * maintinfodisplayed) / 2))) And (e.Y < ((screenheight / 2) + ((73 * maintinfodisplayed) / 2))) Then
            If exiting = 0 Then
                frmMenuMaintenanceService.standbymode = True
                frmMenuMaintenanceService.ShowDialog()
                ' The service menu can end the application, so its flag is checked before standby
                ' continues.
                If dontshutdown Then Application.Exit()
                bubbles.Clear()
            End If
        End If
    End Sub

    Private Sub timerHeldDown_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerHeldDown.Tick
        ' The timer is disabled before the prompt so it fires only once per hold.
        timerHeldDown.Enabled = False
        Dim msg As String
        msg = "Left corner held down!!" & Chr(13) & Chr(10) & "Do you want to exit application" & Chr(13) & Chr(10) & software.appcode & "?"
        ' Confirming sets dontshutdown, which makes the snooze tick stop drawing and skips the
        ' controller shutdown, then the application ends.
        If msgpopup.showdialog(lang.dialogs(9), msg, lang.keyrefsmuli(New Integer() {18, 19}), 9, True, False, False, False, False, True, False, False) = 1 Then
            dontshutdown = True
            'shutdown digipol, enter menu - or unlock screen - close programme on exit
            USBCommsClose()
            drawIPaddress()
            Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when Load should run port initialisation again, and False to carry on.
    ''' </summary>
    Private Function reportmissingports() As Boolean
        Dim retval As Boolean = False
        Dim resp As Integer
        Dim repstr As String
        Dim devicesmissing As Boolean = False

        'check all required ports are valid
        repstr = ""

        ' Builds a comma-separated list of the adaptors whose handles are unset.
        If ftdi_pol_handle = 0 Then repstr &= " Polarimeter,"
        If (ftdi_rfid_handle = 0) = True Then repstr &= " RFID module,"


        If repstr <> "" Then
            ' Perform auto setup....
            If autosetupports() = True Then
                ' Automatic matching of the two adaptors succeeded, so no message is shown and no
                ' retry is needed.
                Return False
            End If
            ' Drops the trailing comma: " Polarimeter, RFID module," becomes " Polarimeter, RFID
            ' module".
            repstr = repstr.Substring(0, repstr.Length - 1)
            repstr = "The following device(s) could not be found..." & ControlChars.CrLf & "   " & repstr
            resp = msgpopup.showdialogicons("Error Message", repstr, "Ignore,Retry,Reset,", 9, False, False, False, 25, 27, 6, 0, False, False)
            ' Response 2 asks for a retry; response 4 starts guided reconfiguration; any other
            ' response falls to the last message.
            If resp = 2 Then
                retval = True
            ElseIf resp = 4 Then
                'this is for a particular error whereby an end user plugs the ftdi
                'hub into the COM2 port on the ATX
                If (ftdi_pol_handle <> 0) And (ftdi_rfid_handle = 0) And (ftdi.noofdevices("") = 2) Then
                    'this is for the resetrestore function to complete successfully
                    instrument.ftdirfidserialno = "-"
                    ' The polarimeter answered, the RFID handle is unset and exactly two FTDI
                    ' devices exist, so the RFID is set up with a placeholder serial number.
                    ftdi_setrfid()
                    devicesmissing = False
                    retval = False
                Else
                    Dim ser(64) As Byte
                    Dim ftStatus As FT_STATUS
                    Dim countavail As Integer = 0

                    ' Guided set-up: all ports are closed, the user unplugs every adaptor, and the
                    ' count must read zero before continuing.
                    ftdi_closeserialports(True, True)

                    resp = msgpopup.showdialogicons("Configure USB serial ports", "Please ensure that all USB modules are unplugged.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                    countavail = ftdi.noofdevices("")

                    If countavail = 0 Then
                        'remove all USB connectors then work out which one is the polariser controller
                        If resp = 1 Then
                            resp = msgpopup.showdialogicons("Configure USB serial ports", "Connect just the USB adaptor to be used to connect the polarimeter controller board.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                            Thread.Sleep(5000)
                            Dim dev() As Integer
                            ' After a 5 s settling wait, exactly one matching adaptor must be
                            ' present; its serial number becomes the polarimeter's.
                            dev = ftdi.finddevices(New String() {"US232R", "FT232R", "USB-RS232 Cable"})
                            If dev.Length = 1 Then
                                'get the serial number to the variable here
                                ftStatus = FT_ListDevices(dev(0), ser, &H40000001)
                                Dim serstr As String = System.Text.Encoding.ASCII.GetString(ser, 0, Array.IndexOf(ser, CType(0, Byte)) - 1)
                                ' Only the first 8 characters of the serial number are kept.
                                If serstr.Length > 8 Then
                                    serstr = serstr.Substring(0, 8)
                                End If
                                instrument.ftdipolserialno = serstr
                                resp = msgpopup.showdialogicons("Configure USB serial ports", "Reconnect the RFID module as well.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                                Thread.Sleep(5000)
                                ' No name for the RFID module
                                instrument.ftdirfidserialno = "-"
                                ftdi_setrfid()
                                ' Marks the configuration as changed, so it is saved below and
                                ' True is returned to re-run port set-up.
                                devicesmissing = True
                            Else
                                retval = True
                            End If
                        Else
                            resp = msgpopup.showdialogicons("Configure USB serial ports", "Only 1 USB adaptor detected.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                        End If
                    Else
                        resp = msgpopup.showdialogicons("Configure USB serial ports", countavail & " USB adaptor(s) still detected.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
                    End If
                End If
            Else
                resp = msgpopup.showdialogicons("Configure USB serial ports", "None or too many USB adaptor detected.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
            End If
        End If
        ' Saves the new adaptor assignment and asks the user to reconnect everything before the
        ' retry.
        If devicesmissing = True Then
            instrument.save()
            resp = msgpopup.showdialogicons("Configure USB serial ports", "Completed, please connect all the USB adaptors.", "OK", 9, False, False, False, 25, 0, 0, 0, False, False)
            retval = True
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Needs exactly two FTDI devices and two matching adaptors. The first one that answers a
    ''' controller version query at 57600 baud becomes the polarimeter, and the other is opened at
    ''' 9600 baud as the RFID. Returns True only when both were assigned and saved.
    ''' </summary>
    Private Function autosetupports() As Boolean
        Dim ser(64) As Byte
        Dim ftStatus As FT_STATUS
        Dim rep As Boolean = True
        Dim s As String
        Dim cp As Graphics
        Dim i As Integer = 0
        Dim serbytes() As Byte
        Dim found As Boolean = False

        cp = Me.CreateGraphics
        If ftdi.noofdevices("") = 2 Then
            Dim devs() As Integer
            devs = ftdi.finddevices(New String() {"US232R", "FT232R", "USB-RS232 Cable", "61-A56,RFID Reader"})
            Dim ports(2) As Boolean
            ports(0) = False : ports(1) = False : ports(2) = False
            If devs.Length = 2 Then
                found = False
                ' ports marks which adaptor is already claimed, so the RFID pass skips the
                ' polarimeter's.
                Do
                    If ports(i) = False Then
                        ftStatus = FT_ListDevices(devs(i), ser, &H40000001)
                        s = System.Text.Encoding.ASCII.GetString(ser, 0, ser.Count - 1)
                        serbytes = System.Text.Encoding.ASCII.GetBytes(s)
                        s = System.Text.Encoding.ASCII.GetString(serbytes, 0, Array.IndexOf(serbytes, CType(0, Byte)) - 1)
                        ' Each candidate is opened into the polarimeter handle and configured as
                        ' 8N1 with no flow control and 3 s timeouts, so that GetVersion can talk
                        ' through it.
                        ftStatus = FT_Open(devs(i), ftdi_pol_handle)

                        ftStatus = FT_SetBaudRate(ftdi_pol_handle, 57600)
                        ftStatus = FT_SetDataCharacteristics(ftdi_pol_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
                        ftStatus = FT_SetFlowControl(ftdi_pol_handle, FT_FLOW.FT_FLOW_NONE, 0, 0)
                        ftStatus = FT_Purge(ftdi_pol_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
                        ftStatus = FT_SetTimeouts(ftdi_pol_handle, 3000, 3000)
                        If digipol.GetVersion("") = True Then
                            instrument.ftdipolserialno = s
                            ports(i) = True
                            found = True
                        Else
                            ' A non-answering adaptor is closed again before the next one is
                            ' tried.
                            ftStatus = FT_Close(ftdi_pol_handle)
                        End If
                        Thread.Sleep(500)
                    End If
                    i += 1
                Loop Until (found = True) Or (i >= devs.Length)
                If found = True Then
                    found = False
                    i = 0
                    Dim serbytes2() As Byte
                    Do
                        If ports(i) = False Then
                            ftStatus = FT_ListDevices(devs(i), ser, &H40000001)
                            s = System.Text.Encoding.ASCII.GetString(ser, 0, ser.Count - 1)
                            serbytes2 = System.Text.Encoding.ASCII.GetBytes(s)
                            s = System.Text.Encoding.ASCII.GetString(serbytes2, 0, Array.IndexOf(serbytes2, CType(0, Byte)) - 1)
                            ' The first adaptor not claimed by the polarimeter is taken as the
                            ' RFID module without any query.
                            ftStatus = FT_Open(devs(i), ftdi_rfid_handle)
                            instrument.ftdirfidserialno = s
                            found = True

                            ftStatus = FT_SetBaudRate(ftdi_rfid_handle, 9600)
                            ftStatus = FT_SetDataCharacteristics(ftdi_rfid_handle, FT_BITS.FT_BITS_8, FT_STOP.FT_STOP_BITS_1, FT_PARITY.FT_PARITY_NONE)
                            ftStatus = FT_SetFlowControl(ftdi_rfid_handle, FT_FLOW.FT_FLOW_NONE, 0, 0)
                            ftStatus = FT_Purge(ftdi_rfid_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
                            ftStatus = FT_SetTimeouts(ftdi_rfid_handle, 3000, 3000)
                        End If
                        i += 1
                    Loop Until (found = True) Or (i >= devs.Length)
                End If

                If found = True Then
                    'write the data to the config file so that no further devices are attempted to be located again
                    instrument.save()
                    Thread.Sleep(500)
                Else
                    rep = False
                End If
            Else
                rep = False
            End If
        Else
            rep = False
        End If
        Return rep
    End Function

    'feature update 2.6
    'this function runs some code at start up of the instrument and then returns whether the
    'usb stick is still inserted or not
    'backdoor usb checking only used for versions 2.5 and greater
    Public Function usb_backdoor_closed() As Boolean
        ' Holds True when normal start-up should go ahead.
        Dim closed As Boolean
        'look for files to see if backdoor USB device is inserted
        'this is only for support purposes and can set off checks with the signature key
        Dim backdoor_key As String
        Dim musb As String = "USBDisk"

        'add a delay in the start up to give usb mass storage device time to initialise
        Thread.Sleep(750)
        ' When key files exist in several places, USBStick wins over Hard Disk, and Hard Disk over
        ' USBDisk; musb records that folder's name.
        If File.Exists("\USBDisk\backdoor.key") Or File.Exists("\USBStick\backdoor.key") Or File.Exists("\Hard Disk\backdoor.key") Then
            backdoor_key = "\USBDisk\backdoor.key"
            If File.Exists("\USBStick\backdoor.key") Then
                backdoor_key = "\USBStick\backdoor.key"
                musb = "USBStick"
            ElseIf File.Exists("\Hard Disk\backdoor.key") Then
                backdoor_key = "\Hard Disk\backdoor.key"
                musb = "Hard Disk"
            End If

            Dim backdoor_file As New FileStream(backdoor_key, FileMode.Open, FileAccess.Read)
            Dim DES As New DESCryptoServiceProvider

            DES.Key = Encoding.ASCII.GetBytes("<DESKEY>")
            DES.IV = Encoding.ASCII.GetBytes("<DES_IV>")

            Dim cryptostream As CryptoStream


            ' The key file is read through a DES decryptor, so its plain text names the
            ' application to run.
            cryptostream = New CryptoStream(backdoor_file, DES.CreateDecryptor, CryptoStreamMode.Read)
            ' The buffer takes at most 1025 decrypted bytes; a longer file returns True without
            ' launching anything.
            Dim backdoor_data(1024) As Byte
            Dim data_byte As Integer

            Dim eof As Boolean = False
            Dim i As Integer = 0
            Dim asciistring As String

            ' Read in the data until there is and end of the file.
            Do
                ' A decryption or read error is treated as end of data.
                Try
                    data_byte = cryptostream.ReadByte()
                Catch excpt As Exception
                    data_byte = -1
                End Try
                If data_byte <> -1 Then
                    ' i ends two past the last stored index, because it is incremented after the
                    ' final failed read as well. With five bytes read, i is 6 and the array is
                    ' trimmed to indexes 0 to 4.
                    If i >= backdoor_data.Length Then
                        backdoor_file.Close()
                        closed = True
                        Return closed
                    End If
                    backdoor_data(i) = CType(data_byte, Byte)
                Else
                    eof = True
                End If
                i += 1
            Loop Until eof = True

            'trim the buffer to the bytes read
            ReDim Preserve backdoor_data(i - 2)
            'NEED TO DECODE THE BACKDOOR DATA TO OBTAIN FILE NAMES
            'EXTRACT TO STRING FOR EASIER MANIPULATION
            asciistring = System.Text.Encoding.ASCII.GetString(backdoor_data, 0, backdoor_data.Length)
            Try
                ' The "[USBDrive]" token is replaced with the folder where the key was found, so
                ' one key works on any of the three drives.
                asciistring = asciistring.Replace("[USBDrive]", musb)
                'check for a validly signed backdoor application
                If Not ValidateBackDoorApplication(asciistring) Then
                    closed = True
                    Return closed
                End If
                ' The application runs only when its signature verifies and the user confirms.
                If Not ConfirmExecutionOfBackDoorApp(asciistring) Then
                    closed = True
                    Return closed
                End If

                ' Returning False after launching stops Load from starting the instrument while
                ' the application exits.
                Process.Start(asciistring, "")
                Application.Exit()
                closed = False
            Catch ex As Exception
                ' Any failure while checking or launching falls back to a normal start-up.
                closed = True
            End Try
        Else
            closed = True
        End If
        Return closed
    End Function

    ''' <summary>
    ''' Writes the IP address, or "Not connected", straight onto the form just before the
    ''' application exits.
    ''' </summary>
    Private Sub drawIPaddress()
        Dim g As Graphics = Me.CreateGraphics
        Dim ipstr As String

        If EthernetConnected() Then
            ipstr = GetIPv4Address()
        Else
            ipstr = "Not connected"
        End If

        g.DrawString("Device IP Address: " & ipstr, ftsmallfontnotbold, New SolidBrush(Color.DimGray), 22, 479 - 282)

    End Sub

    ''' <summary>
    ''' Refreshes the instrument's software and hardware information; the function returns Integer's
    ''' default of 0.
    ''' </summary>
    Public Function CollectHardwareDetails() As Integer

        instrument.softwareinfo.CollectData()

    End Function
    ''' <summary>
    ''' Accepts the application only when it exists and a signature file beside it verifies against
    ''' the embedded RSA public key.
    ''' </summary>
    Public Function ValidateBackDoorApplication(backdoorApp As String) As Boolean
        Dim backdoorInfo As New FileInfo(backdoorApp)
        Dim strPubKey As String = _
               "<RSAKeyValue>" + _
               "<Modulus>" + _
               "s9EPEY1ZlCvEvSOkMRmTLW7NU6NLKvARwVlKJ8WyjG4/O5nHGKMCeQOfO" + _
               "frKiqBrPrDCxOXrO3zUwrLaWrJUxVbUELOiVRk6P4/2a4DNxKiihSrpO5NVAVL2++" + _
               "6ClOuxwhkoH10ngZUQODkNivohP7owQ+1zvxKZtTzdviMf8G0=" + _
               "</Modulus>" + _
               "<Exponent>AQAB</Exponent>" + _
               "</RSAKeyValue>"

        If Not backdoorInfo.Exists Then
            Return False
        End If

        ' The signature file is named after the application with a leading underscore and a .sig
        ' suffix, so \USBDisk\tool.exe needs \USBDisk\_tool.exe.sig.
        Dim strSigName As String = backdoorInfo.DirectoryName & "\_" & backdoorInfo.Name & ".sig"

        If Not File.Exists(strSigName) Then
            Return False
        End If

        If RSAFileVerifierCF.VerifyFileSignature(backdoorApp, strSigName, strPubKey) Then
            Return True
        End If

        Return False


    End Function

    ''' <summary>
    ''' Asks the user to confirm the launch and returns True only when the dialog's result is OK.
    ''' </summary>
    Private Function ConfirmExecutionOfBackDoorApp(backdoorAppFileName As String) As Boolean
        Dim cd As New CustomDialog("Security Warning", "Confirm that you intended to execute '" &
                            backdoorAppFileName & "' from the attached USB memorystick?" + vbCrLf + vbCrLf +
                            "This file has a valid signature.")
        Me.DialogResult = cd.ShowDialog()
        If cd.Result = Windows.Forms.DialogResult.OK Then
            Return True
        End If
        Return False
    End Function
End Class
