Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module colourandconnect

    ''' <summary>
    ''' The one-page PDF reports (drift test, inspection check), written with PDFsharp. A report is
    ''' made in three steps: createnewpdf starts the document, one output* call draws the page, and
    ''' outputfinished saves it. One report is open at a time.
    ''' </summary>
    Public Class pdfoutput

        ''' <summary>
        ''' createnewpdf sets document, page and gfx, the drawing helpers and output methods draw
        ''' through gfx and page, and outputfinished releases them; the output methods read gfx
        ''' being Nothing as "no report started" and then draw nothing.
        ''' </summary>
        Private Shared document As PdfDocument
        Private Shared page As PdfPage
        Private Shared gfx As XGraphics
        ''' <summary>
        ''' The full path createnewpdf builds and outputfinished saves to.
        ''' </summary>
        Private Shared outputfile As String = ""
        ''' <summary>
        ''' The top of the next line on the page, in points.
        ''' </summary>
        Private Shared ypos As Double
        ''' <summary>
        ''' Guards setupfonts, so the resolver check and the three fonts happen once per process; it
        ''' covers the fonts too, not only the resolver.
        ''' </summary>
        Private Shared fontresolverset As Boolean = False

        ''' <summary>
        ''' Layout in PDF points. MARGIN is kept on the left, right and top; LINEHEIGHT is the step
        ''' from one line to the next; VALUECOLUMN is measured from the margin, so writefield's
        ''' values start at x = 230.
        ''' </summary>
        Private Const MARGIN As Double = 50
        Private Const LINEHEIGHT As Double = 15
        Private Const VALUECOLUMN As Double = 180
        Private Const FONTFACE As String = "Arial"

        ''' <summary>
        ''' Made by setupfonts, so they are Nothing until createnewpdf has run once.
        ''' </summary>
        Private Shared fttitle As XFont
        Private Shared ftbold As XFont
        Private Shared ftnormal As XFont

        ''' <summary>
        ''' PDFsharp finds no fonts of its own under Mono; its fail-safe resolver (the fonts the
        ''' package carries) is set once, before any font is made. Windows uses the system fonts.
        ''' </summary>
        Private Shared Sub setupfonts()
            If fontresolverset Then Exit Sub
            ' Type.GetType("Mono.Runtime") finds a type only under Mono; a resolver that is
            ' already set is kept as it is.
            If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then
                PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
            End If
            fttitle = New XFont(FONTFACE, 16, XFontStyleEx.Bold)
            ftbold = New XFont(FONTFACE, 10, XFontStyleEx.Bold)
            ftnormal = New XFont(FONTFACE, 10, XFontStyleEx.Regular)
            ' Set only after all three fonts are made, so a constructor that throws leaves the
            ' next call to try again.
            fontresolverset = True
        End Sub

        ''' <summary>
        ''' Starts a new one-page A4 document that outputfinished saves as path &amp; filename (the
        ''' folder is made when missing). orientation 0 is portrait, any other value landscape.
        ''' </summary>
        Public Shared Sub createnewpdf(ByVal path As String, ByVal filename As String, ByVal orientation As Integer)
            ' The fonts are needed before any helper draws.
            setupfonts()
            ' Releases the drawing of a report that was started but not finished; the document
            ' assigned below replaces that report, which is then not saved.
            If gfx IsNot Nothing Then gfx.Dispose()
            ' "\SDMemory\Reports" with "a.pdf" gives "\SDMemory\Reports\a.pdf"; an empty path
            ' leaves filename as it is.
            If path <> "" AndAlso Not path.EndsWith("\") Then path &= "\"
            ' CreateDirectory does nothing when the folder is already there.
            If path <> "" Then System.IO.Directory.CreateDirectory(path)
            outputfile = path & filename

            document = New PdfDocument
            document.Info.Title = filename
            document.Info.Creator = instrument.software(True, True, True)
            page = document.AddPage()
            page.Size = PageSize.A4
            If orientation <> 0 Then page.Orientation = PageOrientation.Landscape
            gfx = XGraphics.FromPdfPage(page)
            ' Every helper only moves ypos down from here and nothing adds a second page, so a
            ' report must fit on one page.
            ypos = MARGIN
        End Sub

        ''' <summary>
        ''' Saves the document started by createnewpdf and closes it.
        ''' </summary>
        Public Shared Sub outputfinished()
            ' Exits quietly when no report is open, for example on a second call.
            If document Is Nothing Then Exit Sub
            ' Closes the drawing on the page before it is written. Setting gfx to Nothing makes
            ' the output methods draw nothing until the next createnewpdf.
            gfx.Dispose()
            gfx = Nothing
            document.Save(outputfile)
            document.Dispose()
            document = Nothing
            page = Nothing
        End Sub

#Region " Drawing helpers "

        ''' <summary>
        ''' The rectangle runs from x to the right margin and is one line high, with y as the top of
        ''' the text; on portrait A4 (about 595 points wide) a value at x = 230 gets a box about 315
        ''' points wide.
        ''' </summary>
        Private Shared Sub drawtext(ByVal text As String, ByVal ft As XFont, ByVal brush As XBrush, ByVal x As Double, ByVal y As Double)
            gfx.DrawString(text, ft, brush, New XRect(x, y, page.Width.Point - x - MARGIN, LINEHEIGHT), XStringFormats.TopLeft)
        End Sub

        ''' <summary>
        ''' Leaves ypos where it is; callers move down past the rule themselves.
        ''' </summary>
        Private Shared Sub drawrule(ByVal pen As XPen)
            gfx.DrawLine(pen, MARGIN, ypos, page.Width.Point - MARGIN, ypos)
        End Sub

        ''' <summary>
        ''' A "label: value" line.
        ''' </summary>
        Private Shared Sub writefield(ByVal label As String, ByVal value As String)
            drawtext(label, ftbold, XBrushes.Black, MARGIN, ypos)
            drawtext(value, ftnormal, XBrushes.Black, MARGIN + VALUECOLUMN, ypos)
            ypos += LINEHEIGHT
        End Sub

        Private Shared Sub writeheading(ByVal heading As String)
            ' Half a line of space, the heading, 17 points down to the rule and 4 more below it,
            ' so each heading takes 28.5 points.
            ypos += LINEHEIGHT / 2
            drawtext(heading, ftbold, XBrushes.Black, MARGIN, ypos)
            ypos += LINEHEIGHT + 2
            drawrule(XPens.Black)
            ypos += 4
        End Sub

        ''' <summary>
        ''' Report title, a thick rule, then the instrument's identity and the date and time.
        ''' </summary>
        Private Shared Sub writereporthead(ByVal title As String)
            ' The title gets its own 24-point-high box, because the 16-point font is too tall for
            ' drawtext's LINEHEIGHT box; it then moves down 28 points.
            gfx.DrawString(title, fttitle, XBrushes.Black, New XRect(MARGIN, ypos, page.Width.Point - 2 * MARGIN, 24), XStringFormats.TopLeft)
            ypos += 28
            drawrule(New XPen(XColors.Black, 1.5))
            ypos += 8
            ' The configured date format followed by a 24-hour time.
            writefield("Date/Time", Now.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"))
            writefield("Instrument", instrument.model & " " & instrument.serialno)
            writefield("Software", instrument.software(True, True, True))
        End Sub

#End Region

        ''' <summary>
        ''' The drift test of frmMenuServiceToolsMeasureTest: the scans of each run, each run's mean
        ''' and spread, every scan's deviation from the average of run 1 and the same three checks
        ''' as the screen (scan value, step between neighbouring scans, run mean deviation, each
        ''' against tolerance), with Pass or Fail. measurements holds the runs from index 0; the
        ''' first empty entry ends them.
        ''' </summary>
        Public Shared Sub outputdrifttest(ByVal measurements() As modpolarimeter.classresult, ByVal tolerance As Double)
            ' Nothing is drawn unless createnewpdf has run since the last outputfinished.
            If gfx Is Nothing Then Exit Sub

            Dim runs As New List(Of modpolarimeter.classresult)
            For Each m As modpolarimeter.classresult In measurements
                ' Runs after the first empty entry are left out, even when later entries are
                ' filled.
                If m Is Nothing OrElse m.source Is Nothing Then Exit For
                runs.Add(m)
            Next

            writereporthead("Drift Test Report")
            ' The method line is taken from run 1 only.
            If runs.Count > 0 AndAlso runs(0).method IsNot Nothing Then
                writefield("Method", runs(0).method.scale & ", " & runs(0).method.wavelength.ToString & " nm, " & runs(0).method.scans.ToString & " scans")
            End If
            writefield("Runs", runs.Count.ToString)
            writefield("Tolerance", tolerance.ToString("0.0000"))

            ' Exits before runs(0) is read below, which needs at least one run.
            If runs.Count = 0 Then
                writeheading("Result: Fail, no runs measured")
                Exit Sub
            End If

            ' Every deviation and mean deviation below is measured from run 1's average reading.
            Dim reference As Double = runs(0).average.reading
            ' The tables get as many rows as the longest run has scans; shorter runs leave their
            ' lower cells blank.
            Dim maxscans As Integer = 0
            For Each m As modpolarimeter.classresult In runs
                If m.source.Count > maxscans Then maxscans = m.source.Count
            Next

            ' The runs share the width left after both margins and the 70-point scan column:
            ' portrait A4 with 3 runs gives about (595 − 100 − 70) / 3 ≈ 142 points per run.
            Dim colwidth As Double = (page.Width.Point - 2 * MARGIN - 70) / Math.Max(runs.Count, 1)
            Dim r, s As Integer
            Dim dev, prevdev As Double
            Dim brush As XBrush
            ' Set by the checks in the deviation table below and combined into the result line at
            ' the end.
            Dim scanvalueerror As Boolean = False
            Dim spikeerror As Boolean = False
            Dim driftaveerror As Boolean = False

            '---- readings
            writeheading("Readings")
            drawtext("Scan", ftbold, XBrushes.Black, MARGIN, ypos)
            For r = 0 To runs.Count - 1
                drawtext("Run " & (r + 1).ToString, ftbold, XBrushes.Black, MARGIN + 70 + r * colwidth, ypos)
            Next
            ypos += LINEHEIGHT
            For s = 0 To maxscans - 1
                drawtext((s + 1).ToString, ftnormal, XBrushes.Black, MARGIN, ypos)
                For r = 0 To runs.Count - 1
                    If s < runs(r).source.Count Then
                        ' Each reading is formatted with its own numformat through
                        ' dformToStringFormat.
                        drawtext(runs(r).source(s).reading.ToString(dformToStringFormat(runs(r).source(s).numformat)), ftnormal, XBrushes.Black, MARGIN + 70 + r * colwidth, ypos)
                    End If
                Next
                ypos += LINEHEIGHT
            Next
            drawrule(XPens.Gray)
            ypos += 2
            drawtext("Mean", ftbold, XBrushes.Black, MARGIN, ypos)
            drawtext("Spread", ftbold, XBrushes.Black, MARGIN, ypos + LINEHEIGHT)
            For r = 0 To runs.Count - 1
                ' Spread is the largest minus the smallest reading after sorting: 10.001, 10.003
                ' and 10.002 give mean 10.00200 and spread 0.0020. A run with no scans leaves both
                ' cells blank.
                Dim values As New List(Of Double)
                For Each reading As modpolarimeter.classresult.classreading In runs(r).source
                    values.Add(reading.reading)
                Next
                If values.Count > 0 Then
                    Dim mean As Double = 0
                    For Each v As Double In values
                        mean += v
                    Next
                    mean /= values.Count
                    values.Sort()
                    drawtext(mean.ToString("0.00000"), ftnormal, XBrushes.Black, MARGIN + 70 + r * colwidth, ypos)
                    drawtext((values(values.Count - 1) - values(0)).ToString("0.0000"), ftnormal, XBrushes.Black, MARGIN + 70 + r * colwidth, ypos + LINEHEIGHT)
                End If
            Next
            ' Moves past the two lines, Mean and Spread.
            ypos += 2 * LINEHEIGHT

            '---- deviations from the average of run 1, marked red where a check fails
            writeheading("Deviation from the average of run 1 (" & reference.ToString("0.0000") & ")")
            drawtext("Scan", ftbold, XBrushes.Black, MARGIN, ypos)
            For r = 0 To runs.Count - 1
                drawtext("Run " & (r + 1).ToString, ftbold, XBrushes.Black, MARGIN + 70 + r * colwidth, ypos)
            Next
            ypos += LINEHEIGHT
            For s = 0 To maxscans - 1
                drawtext((s + 1).ToString, ftnormal, XBrushes.Black, MARGIN, ypos)
                For r = 0 To runs.Count - 1
                    If s < runs(r).source.Count Then
                        dev = runs(r).source(s).reading - reference
                        brush = XBrushes.Black
                        ' The scan value check uses >=, so a deviation exactly equal to the
                        ' tolerance fails here, while the mean deviation check below uses > and
                        ' passes it.
                        If Math.Abs(dev) >= tolerance Then
                            scanvalueerror = True
                            brush = XBrushes.Red
                        End If
                        ' The step check compares each scan with the one before it in the same
                        ' run, so the first scan has none. The reference cancels out, so this is
                        ' the difference of the two readings: 10.000 then 10.006 with tolerance
                        ' 0.005 fails.
                        If s > 0 Then
                            prevdev = runs(r).source(s - 1).reading - reference
                            If Math.Abs(dev - prevdev) >= tolerance Then
                                spikeerror = True
                                brush = XBrushes.Red
                            End If
                        End If
                        ' The format always shows a sign; zero takes the first section and prints
                        ' +0.0000.
                        drawtext(dev.ToString("+0.0000;-0.0000"), ftnormal, brush, MARGIN + 70 + r * colwidth, ypos)
                    End If
                Next
                ypos += LINEHEIGHT
            Next
            drawrule(XPens.Gray)
            ypos += 2
            drawtext("Mean dev.", ftbold, XBrushes.Black, MARGIN, ypos)
            For r = 0 To runs.Count - 1
                ' The mean of the run's (reading − reference) values; it is marked red and fails
                ' only when it is strictly beyond the tolerance.
                If runs(r).source.Count > 0 Then
                    dev = 0
                    For Each reading As modpolarimeter.classresult.classreading In runs(r).source
                        dev += reading.reading - reference
                    Next
                    dev /= runs(r).source.Count
                    brush = XBrushes.Black
                    If Math.Abs(dev) > tolerance Then
                        driftaveerror = True
                        brush = XBrushes.Red
                    End If
                    drawtext(dev.ToString("+0.0000;-0.0000"), ftnormal, brush, MARGIN + 70 + r * colwidth, ypos)
                End If
            Next
            ypos += LINEHEIGHT

            Dim drifttest As String = "Pass"
            ' The result names each failed check in a fixed order, for example "Fail, Average
            ' drift, Scan spikes".
            If driftaveerror Or scanvalueerror Or spikeerror Then
                drifttest = "Fail"
                If driftaveerror Then drifttest &= ", Average drift"
                If scanvalueerror Then drifttest &= ", Scan value"
                If spikeerror Then drifttest &= ", Scan spikes"
            End If
            writeheading("Result: " & drifttest)
        End Sub

        ''' <summary>
        ''' The inspection check report of the packing set-up: operator, the instrument's identity,
        ''' modifications and software versions, then each item of globals.inspectioncheckitems
        ''' with Yes when its bit in status is set, and PASS when all are.
        ''' </summary>
        Public Shared Sub outputInspectionCheckReport(ByVal initials As String, ByVal status As Integer)
            ' Nothing is drawn unless createnewpdf has run since the last outputfinished.
            If gfx Is Nothing Then Exit Sub

            writereporthead("Inspection Check Report")
            writefield("Operator", initials)
            writefield("Chassis", instrument.chassis)
            ' "none" means no entries; otherwise the list is split at tabs and each entry gets its
            ' own Add. Info line.
            If instrument.modlist <> "none" Then
                For Each moditem As String In instrument.modlist.Split(vbTab)
                    writefield("Add. Info", moditem)
                Next
            End If

            ' The Versions section needs the hardware entry; each of the other boards is listed
            ' only when it is present.
            Dim info As classinstrument.classInformation = instrument.softwareinfo
            If info IsNot Nothing AndAlso info.hardware IsNot Nothing Then
                writeheading("Versions")
                writefield("Hardware", info.hardware.outputcodever & " Rev. " & info.hardware.outputrev(True))
                If info.keypad IsNot Nothing Then writefield("Keypad", info.keypad.outputcodever & " Rev. " & info.keypad.outputrev(True))
                If info.detector IsNot Nothing Then writefield("Detector", info.detector.outputcodever & " Rev. " & info.detector.outputrev(True))
                If info.polboard IsNot Nothing Then writefield("Polarimeter", info.polboard.outputcodever & " Rev. " & info.polboard.outputrev(True))
                If info.tecboard IsNot Nothing Then writefield("TEC", info.tecboard.outputcodever & " Rev. " & info.tecboard.outputrev(True))
                If info.platform IsNot Nothing Then writefield("Platform", info.platform.outputcodever & " Rev. " & info.platform.outputrev(True))
            End If

            writeheading("Checks")
            Dim c As Integer
            Dim allchecked As Boolean = True
            For c = 0 To inspectioncheckitems.Length - 1
                ' Item c is checked when bit c of status is set: status 5 (binary 101) marks items
                ' 0 and 2 Yes and item 1 No.
                Dim checked As Boolean = (status And (1 << c)) <> 0
                ' With no items the loop never runs, so allchecked stays True and the report says
                ' PASS.
                If Not checked Then allchecked = False
                drawtext(inspectioncheckitems(c), ftnormal, XBrushes.Black, MARGIN, ypos)
                If checked Then
                    ' Yes or No goes in a column 60 points left of the right margin.
                    drawtext("Yes", ftbold, XBrushes.Black, page.Width.Point - MARGIN - 60, ypos)
                Else
                    drawtext("No", ftbold, XBrushes.Red, page.Width.Point - MARGIN - 60, ypos)
                End If
                ypos += LINEHEIGHT
                ' A light rule 2 points above the next line's top, under the item just written.
                gfx.DrawLine(XPens.LightGray, MARGIN, ypos - 2, page.Width.Point - MARGIN, ypos - 2)
            Next

            If allchecked Then
                writeheading("Inspection result: PASS")
            Else
                writeheading("Inspection result: FAIL")
            End If
            ' Three lines of space, then the Signature label and a line to sign on, from x = 120
            ' to x = 350, just under the label's text.
            ypos += 3 * LINEHEIGHT
            drawtext("Signature:", ftbold, XBrushes.Black, MARGIN, ypos)
            gfx.DrawLine(XPens.Black, MARGIN + 70, ypos + LINEHEIGHT - 2, MARGIN + 300, ypos + LINEHEIGHT - 2)
        End Sub

    End Class

End Module
