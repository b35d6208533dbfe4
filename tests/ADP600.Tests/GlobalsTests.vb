Imports System.Drawing
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms
Imports Xunit

' The "ui" collection keeps the tests that show forms from running beside each other.
<Collection("ui")>
Public Class GlobalsTests

    Public Sub New()
        ' Makes "." the decimal separator for the expected strings whatever culture the machine
        ' uses.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Public Sub NumberFormatDecimalsComeFromBitsFourToSix()
        ' The decimals come from bits 4 to 6: &H35 gives 3 and &H7 gives 0. &H91 has bit 7 set,
        ' which is ignored, leaving 1.
        Assert.Equal("0.000", ADP600.globals.dformToStringFormat(&H35))
        Assert.Equal("0", ADP600.globals.dformToStringFormat(&H7))
        ' Bit 7 is not part of the decimal places.
        Assert.Equal("0.0", ADP600.globals.dformToStringFormat(&H91))
        ' &H23 gives 2 decimals, so "1.23". &H45 gives 4 decimals, and -12.345678 rounds to
        ' -12.3457. &H0 gives none, and 2.5001 rounds up to 3.
        Assert.Equal("1.23", ADP600.globals.formatreading(1.23456, &H23))
        Assert.Equal("-12.3457", ADP600.globals.formatreading(-12.345678, &H45))
        Assert.Equal("3", ADP600.globals.formatreading(2.5001, &H0))
    End Sub

    <Fact>
    Public Sub ResolutionAddsDecimalsAsFarAsTheFieldHasDigits()
        ' No digit limit: one decimal on the scale plus resolution 2.
        Assert.Equal(&H30, ADP600.globals.calcdform(&H10, 2, 123456.7))
        Assert.Equal(&H10, ADP600.globals.calcdform(&H10, 0))
        ' Six digits hold 123.456; five only 123.45.
        Assert.Equal(&H36, ADP600.globals.calcdform(&H16, 2, 123.4))
        Assert.Equal(&H25, ADP600.globals.calcdform(&H15, 2, 123.4))
        Assert.Equal(&H25, ADP600.globals.calcdform(&H15, 2, -123.4))
        ' 98765.4 fills all five digits, so no decimals are left. 9999999 has more digits than the
        ' field, and the decimals also fall to 0. In both cases the digit limit in the low nibble
        ' stays.
        Assert.Equal(&H5, ADP600.globals.calcdform(&H15, 2, 98765.4))
        Assert.Equal(&H5, ADP600.globals.calcdform(&H15, 2, 9999999))
        ' 9.9996 shows as 10.000 at three decimals, which needs five digits: four give 10.00.
        Assert.Equal(&H24, ADP600.globals.calcdform(&H14, 2, 9.9996))
    End Sub

    <Fact>
    Public Sub VariableDisplayGivesUpDecimalsForTheWholePart()
        Dim s As String = ""
        ' With &H46, at most six digits are shown and at most four decimals. 0.012345 keeps four
        ' decimals, "0.0123", while 1234.5678 uses four whole digits and keeps two, "1234.57".
        ' &H40 sets no limit, so all four decimals are kept.
        ADP600.globals.variabledisplay(0.012345, &H46, s)
        Assert.Equal("0.0123", s)
        ADP600.globals.variabledisplay(1234.5678, &H46, s)
        Assert.Equal("1234.57", s)
        ADP600.globals.variabledisplay(1234.5678, &H40, s)
        Assert.Equal("1234.5678", s)
    End Sub

    <Fact>
    Public Sub CreateFontIsBoldFromBoldWeightAndSizedInPoints()
        Dim bold As Font = ADP600.globals.CreateFont("Tahoma", 12, LogFontWeight.Bold, LogFontQuality.ClearType)
        Assert.True(bold.Bold)
        Assert.Equal(GraphicsUnit.Point, bold.Unit)
        Assert.Equal(12.0F, bold.SizeInPoints)
        Assert.False(ADP600.globals.CreateFont("Tahoma", 12, LogFontWeight.Normal, LogFontQuality.ClearType).Bold)
    End Sub

    ''' <summary>
    ''' A pixel counts as drawn when any channel is above 40, so near-black pixels do not count.
    ''' </summary>
    Private Shared Function HasNonBlack(bm As Bitmap, r As Rectangle) As Boolean
        For x As Integer = r.Left To r.Right - 1
            For y As Integer = r.Top To r.Bottom - 1
                Dim c As Color = bm.GetPixel(x, y)
                If c.R > 40 Or c.G > 40 Or c.B > 40 Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub HeaderHasTitleLeftTimeRightAndSeparatorBelow()
        Dim bm As Bitmap = Nothing
        ' Title only: nothing right of the title area.
        ADP600.globals.headerinfographic.Clear(Color.Black)
        ' bm starts as Nothing, and drawHeader creates the 480 by 78 bitmap. It must therefore
        ' take bm ByRef.
        ADP600.colourandconnect.drawHeader(bm, "Probe", True, True)
        Assert.Equal(480, bm.Width)
        Assert.Equal(78, bm.Height)
        Assert.True(HasNonBlack(bm, New Rectangle(16, 0, 200, 74)))
        Assert.False(HasNonBlack(bm, New Rectangle(ADP600.globals.HEADERINFOLEFT, 0, 480 - ADP600.globals.HEADERINFOLEFT, 74)))
        ' The separator runs at y 76, below the 74-pixel band checked above.
        Assert.Equal(ADP600.globals.separatorcolor.ToArgb, bm.GetPixel(240, 76).ToArgb)

        ' With the time drawn by the header itself, the time shows at the right.
        ADP600.colourandconnect.drawHeader(bm, "Probe", False, True)
        Assert.True(HasNonBlack(bm, New Rectangle(ADP600.globals.HEADERINFOLEFT, 0, 480 - ADP600.globals.HEADERINFOLEFT, 40)))

        ' Otherwise it copies what the info timer drew.
        ADP600.globals.headerinfographic.Clear(Color.Black)
        ' A red square in the info graphic must appear at the same place in the header, which
        ' shows the info area is copied pixel for pixel.
        ADP600.globals.headerinfographic.FillRectangle(Brushes.Red, 470, 60, 4, 4)
        ADP600.colourandconnect.drawHeader(bm, "", False, False)
        Assert.Equal(Color.Red.ToArgb, bm.GetPixel(471, 61).ToArgb)
        ' With an empty title and a black info graphic apart from the square, everything left of
        ' it stays black.
        Assert.False(HasNonBlack(bm, New Rectangle(0, 0, 460, 74)))
    End Sub

    <Fact>
    Public Sub ButtonFaceShowsItsStateAndColour()
        ADP600.globals.setupbmbuttonsblank()
        For Each size As Size In {New Size(216, 76), New Size(145, 76)}
            Dim bm As New Bitmap(size.Width, size.Height)
            ' The pixel at (6, 70), near the lower-left corner, is read on both button widths.
            ' State 1 shows buttoncolours(2) as it is, state 2 shows it with less green, and a
            ' disabled button turns grey, with R, G and B equal.
            ADP600.globals.drawiconbutton(bm, 1, "OK", 0, True, 2)
            Assert.Equal(ADP600.globals.buttoncolours(2).ToArgb, bm.GetPixel(6, 70).ToArgb)
            ADP600.globals.drawiconbutton(bm, 2, "OK", 0, True, 2)
            Dim pressed As Color = bm.GetPixel(6, 70)
            Assert.True(pressed.G < ADP600.globals.buttoncolours(2).G)
            ADP600.globals.drawiconbutton(bm, 1, "OK", 0, False, 2)
            Dim disabled As Color = bm.GetPixel(6, 70)
            Assert.True(disabled.R = disabled.G And disabled.G = disabled.B)
        Next
    End Sub

    <Fact>
    Public Sub ButtonIconsAreCutFromTheIconStripResource()
        ADP600.globals.setupmenuicons(Nothing)
        ' 41 entries are expected: index 0 is left empty, and each of the others is a 48 by 48
        ' icon.
        Assert.Equal(41, ADP600.globals.menuicons.Length)
        Assert.Null(ADP600.globals.menuicons(0))
        Assert.Equal(48, ADP600.globals.menuicons(23).Width)
        Assert.Equal(48, ADP600.globals.menuicons(40).Height)
    End Sub

    <Fact>
    Public Sub PopupSpinnerUpdateRedrawsOnlyTheIcon()
        Dim bm As New Bitmap(480, 800)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(Color.Black)
        ADP600.globals.DrawPopupMessage(g, "Shutting down", ADP600.globals.ftmenubutton, "smallspinnerblack,0", True, False, False, True, -1)
        ' The panel is centred on the screen, white, with the message right of the icon.
        Assert.Equal(Color.White.ToArgb, bm.GetPixel(440, 400).ToArgb)
        Assert.Equal(Color.Black.ToArgb, bm.GetPixel(240, 300).ToArgb)

        Dim bm2 As New Bitmap(480, 800)
        Dim g2 As Graphics = Graphics.FromImage(bm2)
        g2.Clear(Color.Black)
        ' This call draws frame 3 of the spinner with different flags. The checks show that only
        ' the 73 by 73 icon area at the panel's left is painted, and the message area stays black.
        ADP600.globals.DrawPopupMessage(g2, "Shutting down", ADP600.globals.ftmenubutton, "smallspinnerblack,3", False, False, True, True, -1)
        ' Only the 73 x 73 icon at the panel's left was painted.
        Assert.Equal(Color.White.ToArgb, bm2.GetPixel(36, 400).ToArgb)
        Assert.False(HasNonBlack(bm2, New Rectangle(130, 340, 330, 120)))
        g.Dispose()
        g2.Dispose()
    End Sub

    Private Class ClickCounter
        Inherits Form
        ''' <summary>
        ''' Counts every mouse-down that reaches the form.
        ''' </summary>
        Public clicks As Integer
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            clicks += 1
        End Sub
    End Class

    Private Shared Function TapAndWait(f As ClickCounter, flush As Boolean) As Integer
        f.clicks = 0
        Dim p As Point = f.PointToScreen(New Point(100, 100))
        ' xdotool moves the real pointer and clicks through the X server, so the click arrives as
        ' a queued message rather than as a direct call.
        Dim xdo As Process = Process.Start("xdotool", "mousemove " & p.X & " " & p.Y & " click 1")
        xdo.WaitForExit()
        ' Gives the click time to reach the queue before FlushMouseMessages runs.
        Thread.Sleep(300)
        If flush Then ADP600.globals.FlushMouseMessages()
        ' Pumps the queue, so any click still in it reaches OnMouseDown before clicks is read.
        For i As Integer = 1 To 10
            Application.DoEvents()
            Thread.Sleep(20)
        Next
        Return f.clicks
    End Function

    <Fact>
    Public Sub FlushMouseMessagesDropsQueuedTaps()
        Dim f As New ClickCounter
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(0, 0)
        f.Size = New Size(300, 300)
        f.Show()
        ' Pumps messages for about 400 ms so the form is mapped and placed before xdotool clicks
        ' on it.
        For i As Integer = 1 To 20
            Application.DoEvents()
            Thread.Sleep(20)
        Next
        Assert.Equal(1, TapAndWait(f, False))
        ' A click that is flushed before the pump must never reach the form.
        Assert.Equal(0, TapAndWait(f, True))
        f.Close()
    End Sub

End Class
