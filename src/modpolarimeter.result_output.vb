' Builds and reports a measurement result made of individual source readings, their average, the
' method used and up to three signatures. calcaverage rebuilds average, limits and stats from the
' source list, and recalc reruns each reading's own calculations before calling it, so the output
' routines see consistent values only after one of these has run. From that shared state the
' result can be written out in several forms: outputxml writes an XML document whose sections are
' chosen by a bitmask, output writes column headers or SQL-style values for storage,
' outputresulttoserial writes one value per line, and printresult sends the result to a printer.
' copycontents copies another result into this one, building new method, average and source
' objects.
Partial Public Module modpolarimeter
    Partial Public Class classresult

        ''' <summary>
        ''' Each section is emitted only when its bits are set in outputfields. For Integer,
        ''' "&lt;&gt; Nothing" compares against 0, so "(outputfields And mask) &lt;&gt; Nothing"
        ''' means "any bit of mask is set". The returned string is the document's InnerXml,
        ''' including the declaration when createdeclaration is True.
        ''' </summary>
        Public Function outputxml(ByVal createdeclaration As Boolean, ByVal outputfields As Integer) As String
            Dim reading As String
            Dim doc As Xml.XmlDocument
            Dim xmldeclaration As Xml.XmlNode
            Dim sourceitem As Integer
            Dim methodnode As Xml.XmlNode
            Dim instrumentnode As Xml.XmlNode
            Dim calnode As Xml.XmlNode
            Dim resnode As Xml.XmlNode
            Dim methodsettings As Xml.XmlNode
            Dim scansnode As Xml.XmlNode
            Dim signingnode As Xml.XmlNode

            ' The average is formatted up front because reading is reused as scratch text in the
            ' sourcedata branch. The final reading element must be written before that branch
            ' overwrites it.
            reading = formatreading(average.reading, average.numformat)
            doc = New Xml.XmlDocument
            If createdeclaration Then
                ' The declaration names US-ASCII encoding, but the text is returned as a .NET
                ' string and is not encoded here.
                xmldeclaration = doc.CreateXmlDeclaration("1.0", "US-ASCII", "yes")
                doc.AppendChild(xmldeclaration)
            End If
            resnode = doc.CreateElement("result")
            doc.AppendChild(resnode)
            'INSTRUMENT
            If (outputfields And &H1E) <> Nothing Then
                instrumentnode = createXMLNewNode(doc, resnode, "instrument")
                If (outputfields And &H2) <> Nothing Then createXMLInnerTextNode(doc, instrumentnode, "model", formatstringforXML(Me.model))
                If (outputfields And &H4) <> Nothing Then createXMLInnerTextNode(doc, instrumentnode, "serialno", formatstringforXML(Me.serialno))
                If (outputfields And &H8) <> Nothing Then createXMLInnerTextNode(doc, instrumentnode, "location", formatstringforXML(Me.location))
                If (outputfields And &H10) <> Nothing Then createXMLInnerTextNode(doc, instrumentnode, "software", formatstringforXML(Me.software))
            End If
            'CALIBRATION
            If (outputfields And &H60) <> Nothing Then
                calnode = createXMLNewNode(doc, resnode, "calibration")
                If (outputfields And &H20) <> Nothing Then
                    Dim lastzero As Xml.XmlNode = createXMLNewNode(doc, calnode, "lastzero")
                    createXMLInnerTextNode(doc, lastzero, "value", Me.lastzero)
                    createXMLInnerTextNode(doc, lastzero, "format", config.datetime.currentdateformat().ToLower & " HH:mm:ss")
                End If
                If (outputfields And &H40) <> Nothing Then
                    Dim lastspan As Xml.XmlNode = createXMLNewNode(doc, calnode, "lastspan")
                    createXMLInnerTextNode(doc, lastspan, "value", Me.lastspan)
                    createXMLInnerTextNode(doc, lastspan, "format", config.datetime.currentdateformat().ToLower & " HH:mm:ss")
                End If
            End If
            'METHODSETTINGS
            If (outputfields And &H8000) <> Nothing Then
                methodsettings = createXMLNewNode(doc, resnode, "method")
                createXMLInnerTextNode(doc, methodsettings, "name", formatstringforXML(Me.method.name))
                methodnode = createXMLNewNode(doc, methodsettings, "scales")
                createXMLInnerTextNode(doc, methodnode, "fullscale", formatstringforXML(Me.method.scale))
                ' shortscale and shorttc are the ids that scales.returnid and tcs.returnid look up
                ' from the full names.
                createXMLInnerTextNode(doc, methodnode, "shortscale", formatstringforXML(scales.returnid(Me.method.scale)))
                methodnode = createXMLNewNode(doc, methodsettings, "tempcomps")
                createXMLInnerTextNode(doc, methodnode, "fulltc", formatstringforXML(Me.method.tc))
                createXMLInnerTextNode(doc, methodnode, "shorttc", formatstringforXML(tcs.returnid(Me.method.tc)))
                ' Zero and span methods carry no set temperature, so settemp is written only for
                ' other method names.
                If Me.method.name <> "zero" And Me.method.name <> "span" Then
                    methodnode = createXMLNewNode(doc, methodsettings, "settemp")
                    createXMLInnerTextNode(doc, methodnode, "value", Me.method.settemp.ToString("0.0"))
                    createXMLInnerTextNode(doc, methodnode, "scale", "'C")
                End If
                methodnode = createXMLNewNode(doc, methodsettings, "stability")
                ' The mode text comes from the language table at offset 41 plus the mode number.
                ' Time mode adds seconds, modes at or above temp add tolerance and reading count,
                ' and any lower mode writes the mode text alone.
                createXMLInnerTextNode(doc, methodnode, "mode", lang.values(41 + Me.method.stability.mode))
                If Me.method.stability.mode = STABILITYMODES.time Then
                    createXMLInnerTextNode(doc, methodnode, "seconds", Me.method.stability.value.ToString)
                ElseIf Me.method.stability.mode >= STABILITYMODES.temp Then
                    createXMLInnerTextNode(doc, methodnode, "tolerance", Me.method.stability.value.ToString)
                    createXMLInnerTextNode(doc, methodnode, "readings", Me.method.stability.noof.ToString)
                End If
                ' Up to three limits are written as limit1..limit3. Each parameter name is read
                ' from the language table at offset 36 plus its parameter number.
                If Me.method.limits.items.Count > 0 Then
                    Dim limitsnode As Xml.XmlNode = createXMLNewNode(doc, methodsettings, "limits")
                    methodnode = createXMLNewNode(doc, limitsnode, "limit1")
                    createXMLInnerTextNode(doc, methodnode, "parameter", lang.values(36 + Me.method.limits.items(0).parameter))
                    createXMLInnerTextNode(doc, methodnode, "lower", Me.method.limits.items(0).lower.ToString)
                    createXMLInnerTextNode(doc, methodnode, "upper", Me.method.limits.items(0).upper.ToString)
                    If Me.method.limits.items.Count > 1 Then
                        methodnode = createXMLNewNode(doc, limitsnode, "limit2")
                        createXMLInnerTextNode(doc, methodnode, "parameter", lang.values(36 + Me.method.limits.items(1).parameter))
                        createXMLInnerTextNode(doc, methodnode, "lower", Me.method.limits.items(1).lower.ToString)
                        createXMLInnerTextNode(doc, methodnode, "upper", Me.method.limits.items(1).upper.ToString)
                    End If
                    If Me.method.limits.items.Count = 3 Then
                        methodnode = createXMLNewNode(doc, limitsnode, "limit3")
                        createXMLInnerTextNode(doc, methodnode, "parameter", lang.values(36 + Me.method.limits.items(2).parameter))
                        createXMLInnerTextNode(doc, methodnode, "lower", Me.method.limits.items(2).lower.ToString)
                        createXMLInnerTextNode(doc, methodnode, "upper", Me.method.limits.items(2).upper.ToString)
                    End If
                End If
                createXMLInnerTextNode(doc, methodsettings, "tubelength", Me.method.tubelength.ToString)
                createXMLInnerTextNode(doc, methodsettings, "wavelength", Me.method.wavelength.ToString)
                createXMLInnerTextNode(doc, methodsettings, "multifactor", Me.method.multi.ToString("0.0"))
                createXMLInnerTextNode(doc, methodsettings, "range", Me.method.rangebasicstring)
            End If
            'FINAL
            If (outputfields And &H3FD80) <> Nothing Then
                Dim finalnode As Xml.XmlNode = createXMLNewNode(doc, resnode, "final")
                If (outputfields And &H80) <> Nothing Then
                    Dim datenode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "date")
                    createXMLInnerTextNode(doc, datenode, "value", Me.average.vdate)
                    ' The date value is written as already formatted, and the pattern is reported
                    ' in lowercase for readability.
                    createXMLInnerTextNode(doc, datenode, "format", config.datetime.currentdateformat().ToLower)
                End If
                If (outputfields And &H100) <> Nothing Then
                    Dim timenode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "time")
                    createXMLInnerTextNode(doc, timenode, "value", Me.average.time)
                    createXMLInnerTextNode(doc, timenode, "format", "HH:mm:ss")
                End If
                ' The traceability element is created from outputfields, but each child is gated
                ' on the same bits within config.record.limsoutputfields, not on outputfields.
                If (outputfields And &H1C00) <> Nothing Then
                    Dim traceabiltynode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "traceabilty")
                    If (config.record.limsoutputfields And &H400) <> Nothing Then createXMLInnerTextNode(doc, traceabiltynode, "batch", formatstringforXML(Me.batch))
                    If (config.record.limsoutputfields And &H800) <> Nothing Then createXMLInnerTextNode(doc, traceabiltynode, "operator", formatstringforXML(Me.user))
                    If (config.record.limsoutputfields And &H1000) <> Nothing Then createXMLInnerTextNode(doc, traceabiltynode, "usertype", formatstringforXML(Me.usertype))
                End If
                If (outputfields And &H2000) <> Nothing Then
                    Dim readingnode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "reading")
                    createXMLInnerTextNode(doc, readingnode, "value", reading)
                End If
                If (outputfields And &H4000) <> Nothing Then
                    Dim tempsnode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "temperatures")
                    Dim tempnode As Xml.XmlNode = createXMLNewNode(doc, tempsnode, "probe")
                    ' Only probe temperature temp(0) is written. It is rounded to the method's
                    ' temperature resolution pattern.
                    createXMLInnerTextNode(doc, tempnode, "value", Me.average.temp(0).ToString(Me.method.resoltempstring))
                    createXMLInnerTextNode(doc, tempnode, "scale", "'C")
                End If
                If (outputfields And &H10000) <> Nothing Then
                    ' The pass or fail verdict appears only when the method defines limits. Any
                    ' nonzero limitcount from the limit check turns it into "fail".
                    If Me.method.limits.items.Count > 0 Then
                        Dim limitnode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "limit")
                        Dim result As String = "pass"
                        If Me.average.limitcount > 0 Then result = "fail"
                        createXMLInnerTextNode(doc, limitnode, "result", result)
                    End If
                End If
                If (outputfields And &H20000) <> Nothing Then
                    Dim sourcedatanode As Xml.XmlNode = createXMLNewNode(doc, finalnode, "sourcedata")
                    ' The scale equation decides which intermediate values go into sourcedata.
                    ' Equations not listed here add nothing before the per-scan list.
                    Select Case Me.method.scaleequation
                        Case 102
                            reading = formatreading(Me.average.misc(0), Me.calcdeganumformat(average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "angle", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "conc.", Me.eqconsts(3).ToString("0.0000"))
                        Case 103, 108
                            reading = formatreading(Me.average.misc(0), Me.calcdeganumformat(average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "angle", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "specrot.", Me.eqconsts(2).ToString("0.0000"))
                        Case 104
                            ' reading is passed to variabledisplay as its output argument, and
                            ' whatever it holds afterwards is written as the pol value.
                            variabledisplay(Me.average.misc(1), Me.average.numformat, reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "pol", reading)
                            reading = formatreading(Me.average.misc(0), Me.calcdegznumformat(Me.average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "degz", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "brix", Me.eqconsts(3).ToString("0.00"))
                            If Me.method.scaleequation = 104 And config.service.purityequ = 2 Then createXMLInnerTextNode(doc, sourcedatanode, "sucrose", Me.average.eqconsts(5).ToString("0.000"))
                        Case 105
                            reading = formatreading(Me.average.misc(0), Me.calcdeganumformat(average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "angle", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "conc.", Me.eqconsts(3).ToString("0.0000"))
                        Case 106
                            reading = formatreading(Me.average.misc(0), Me.calcdeganumformat(average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "angle", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "conc.", Me.eqconsts(3).ToString("0.0000"))
                        Case 107
                            reading = formatreading(Me.average.misc(0), Me.calcdeganumformat(average.misc(0), False))
                            createXMLInnerTextNode(doc, sourcedatanode, "angle", reading)
                            createXMLInnerTextNode(doc, sourcedatanode, "conc.", Me.eqconsts(3).ToString("0.0000"))
                            createXMLInnerTextNode(doc, sourcedatanode, "moisture", Me.eqconsts(4).ToString("0.0000"))
                    End Select
                    ' One scanN element is written per configured scan, numbered from 1. This
                    ' needs source to hold at least method.scans readings.
                    For sourceitem = 0 To Me.method.scans - 1
                        scansnode = createXMLNewNode(doc, sourcedatanode, "scan" & (sourceitem + 1).ToString)
                        reading = formatreading(Me.source(sourceitem).reading, Me.source(sourceitem).numformat)
                        createXMLInnerTextNode(doc, scansnode, "time", Me.source(sourceitem).time)
                        createXMLInnerTextNode(doc, scansnode, "reading", reading)
                        createXMLInnerTextNode(doc, scansnode, "temp", Me.source(sourceitem).temp(0).ToString(Me.method.resoltempstring))
                    Next
                    Dim stddevnode As Xml.XmlNode = createXMLNewNode(doc, sourcedatanode, "stddev")
                    variabledisplay(Me.stats(0).stddev, Me.average.numformatextradp(), reading)
                    createXMLInnerTextNode(doc, stddevnode, "reading", reading)
                    ' Appending "0" to the resolution pattern adds one decimal place to the
                    ' temperature standard deviation. For example, "0.0" becomes "0.00".
                    createXMLInnerTextNode(doc, stddevnode, "temp", Me.stats(1).stddev.ToString(Me.method.resoltempstring & "0"))
                End If
            End If
            'SIGNING
            If (outputfields And &H1C0000) <> Nothing Then
                signingnode = createXMLNewNode(doc, resnode, "signing")
                If (outputfields And &H40000) <> Nothing Then Me.outputxmlsignature(doc, signingnode, Me.signaturesubmitter, "submitter")
                If (outputfields And &H80000) <> Nothing Then Me.outputxmlsignature(doc, signingnode, Me.signaturereviewer, "reviewer")
                If (outputfields And &H100000) <> Nothing Then Me.outputxmlsignature(doc, signingnode, Me.signatureapprover, "approver")
            End If

            Return doc.InnerXml
        End Function


        ''' <summary>
        ''' Writes one signature as an element named by name. Signed and unsigned signatures produce
        ''' the same five children plus the value, so consumers always see the same shape.
        ''' </summary>
        Private Sub outputxmlsignature(ByRef doc As Xml.XmlDocument, ByRef signingnode As Xml.XmlNode, ByRef signature As classsignature, ByVal name As String)
            Dim signaturenode As Xml.XmlNode

            'FINAL SIGNATURE
            signaturenode = createXMLNewNode(doc, signingnode, name)
            createXMLInnerTextNode(doc, signaturenode, "value", signature.resultstring(True))
            If signature.result <> classsignature.signresult.notsigned Then
                createXMLInnerTextNode(doc, signaturenode, "name", formatstringforXML(signature.name))
                createXMLInnerTextNode(doc, signaturenode, "type", formatstringforXML(signature.type))
                ' The timestamp is formatted with the regional date pattern in its original case.
                ' In .NET patterns "MM" means month and "mm" means minutes, so only the timeformat
                ' label below is lowercased.
                createXMLInnerTextNode(doc, signaturenode, "datetime", signature.datetime.ToString(config.datetime.currentdateformat() & " HH:mm:ss"))
                createXMLInnerTextNode(doc, signaturenode, "timeformat", config.datetime.currentdateformat().ToLower & " HH:mm:ss")
                createXMLInnerTextNode(doc, signaturenode, "comment", formatstringforXML(signature.comment))
            Else
                ' Unsigned entries get placeholder dashes instead of the stored name, type, time
                ' and comment.
                createXMLInnerTextNode(doc, signaturenode, "name", "-")
                createXMLInnerTextNode(doc, signaturenode, "type", "-")
                createXMLInnerTextNode(doc, signaturenode, "datetime", "--/--/-- --:--:--")
                createXMLInnerTextNode(doc, signaturenode, "timeformat", config.datetime.currentdateformat().ToLower & " HH:mm:ss")
                createXMLInnerTextNode(doc, signaturenode, "comment", "-")
            End If
        End Sub

        ''' <summary>
        ''' Only the saved state, user and batch are reset. Readings, method and signatures keep
        ''' their current contents.
        ''' </summary>
        Public Sub clear()
            Me.saved = resultsavedstates.notsaved

            Me.user = "-"
            Me.batch = "-"
        End Sub

        ''' <summary>
        ''' Returns False only when a network printer connection cannot be opened. Every other path
        ''' returns True.
        ''' </summary>
        Public Function printresult(ByRef printer As Byte, ByRef printeripaddress As Net.IPAddress) As Boolean

            printresult = True
            If printer = printertypes.network Then
                ' Only network printers need an explicit connection, and it is closed again after
                ' the form feed.
                If openprinterconnection(printer, printeripaddress) = False Then Return False
            End If

            ' The header must go out before the data block, because both write to the same printer
            ' stream in order.
            print24columnheader(True, Me, printer)
            print24columndata(Me, printer)

            ' With a Zebra printer nothing extra is sent. Otherwise alwaysprintheader adds spacing
            ' before the form feed.
            If config.service.usezebraprinter <> 0 Then
            ElseIf config.service.alwaysprintheader <> 0 Then
                ' VB string literals have no escape sequences, so this string holds backslash
                ' characters. Any translation into CR and LF is up to sendstringtoprinter.
                sendstringtoprinter("\r\n\r\n", printer)
            End If

            sendformfeedtoprinter(printer)

            If printer = printertypes.network Then closenetworkprinterconnection()
        End Function

        ''' <summary>
        ''' Rebuilds average from the source readings. recalcmisc chooses between averaging misc
        ''' values and keeping the previous ones, newtimestamp chooses between stamping now and
        ''' keeping the old time and date, and calcnumformat chooses between recomputing the display
        ''' format and keeping the old one.
        ''' </summary>
        Public Sub calcaverage(ByVal recalcmisc As Boolean, ByVal newtimestamp As Boolean, ByVal calcnumformat As Boolean)
            Dim t As String
            Dim vd As String
            Dim dt As Date
            Dim x As Integer
            Dim dform As Integer
            Dim temps() As Double
            Dim misc() As Double
            Dim oldmisc() As Double

            ReDim temps(6)
            ReDim misc(6)
            ReDim oldmisc(6)
            ' The old time, date, date value and format are captured before average is replaced,
            ' so they can be restored when the caller asks to keep them.
            t = average.time
            vd = average.vdate
            dt = average.datenum
            dform = average.numformat

            Me.errors = ""

            ' The old misc values are saved for the recalcmisc = False path, which copies them
            ' back into the new average.
            If Me.average IsNot Nothing Then
                For x = 0 To 5
                    oldmisc(x) = Me.average.misc(x)
                Next
            End If

            Me.average = New classreading
            average.reading = 0
            For x = 0 To 5
                temps(x) = 0
                misc(x) = 0
            Next
            For x = 0 To source.Count - 1
                ' Each reading is first formatted with its own display format and then implicitly
                ' converted back to a number, so the sum uses rounded values. For example, 12.3456
                ' shown with "0.00" contributes 12.35. The conversion from text uses the current
                ' culture.
                average.reading += source(x).reading.ToString(dformToStringFormat(source(x).numformat))
                For y As Integer = 0 To 5
                    ' Temperatures are likewise rounded to the method's temperature resolution
                    ' before they are summed in temps().
                    temps(y) += source(x).temp(y).ToString(method.resoltempstring)
                    If recalcmisc Then
                        misc(y) += source(x).misc(y)
                    End If
                Next
            Next
            average.reading = average.reading / source.Count
            For x = 0 To 5
                average.temp(x) = temps(x) / source.Count
                If recalcmisc Then
                    average.misc(x) = misc(x) / source.Count
                Else
                    average.misc(x) = oldmisc(x)
                End If
            Next
            ' When the format is not recalculated, the display format captured before the rebuild
            ' is reused.
            If calcnumformat Then
                average.numformat = calcdform(Me.method, average)
            Else
                average.numformat = dform
            End If
            ' od is taken from the polarimeter's current state, not averaged from the sources.
            average.od = pol.od
            average.equation = Me.method.scaleequation

            ' A new timestamp stores time as HH:mm:ss built from the clock parts, the date text in
            ' the first configured date format, and the full Date value.
            If newtimestamp Then
                Dim mom As Date = Now
                average.time = mom.Hour.ToString("00") & ":" & _
                                mom.Minute.ToString("00") & ":" & _
                                mom.Second.ToString("00")
                average.vdate = mom.ToString(config.datetime.dateformatstring(0))
                average.datenum = mom
            Else
                average.time = t
                average.vdate = vd
                average.datenum = dt
            End If
            Me.saved = resultsavedstates.saved

            ' Only measurements are checked against method limits. Zero and span results clear the
            ' limit fields and update the matching calibration date instead. Any readtype other
            ' than measurement or zero is treated as span.
            If Me.readtype = modpolarimeter.resultreadtypes.measurement Then
                optics.checklimits(Me.average, Me.method)
            Else
                average.limitcount = 0
                average.limlo = 0
                average.limhi = 0
                If readtype = resultreadtypes.zero Then
                    Me.lastzero = optics.newcalib.returncalibwavelen(Me.method.wavelength).current_zero_date_regional
                Else
                    Me.lastspan = optics.newcalib.returncalibwavelen(Me.method.wavelength).current_span_date_regional
                End If
            End If

            ' The four statistics are rebuilt with Me after the new average and sources are in
            ' place. outputxml and output read stats(0) and stats(1).
            Me.stats(0) = New classstat(Me, classstat.stat_paramters.reading)
            Me.stats(1) = New classstat(Me, classstat.stat_paramters.tempprobe)
            Me.stats(2) = New classstat(Me, classstat.stat_paramters.tempchamber)
            Me.stats(3) = New classstat(Me, classstat.stat_paramters.angle)

            ' Phase is averaged separately over all sources, using raw values without the rounding
            ' applied to readings.
            Me.average.workings.phase = 0
            For x = 0 To Me.source.Count - 1
                Me.average.workings.phase += Me.source(x).workings.phase
            Next
            Me.average.workings.phase = Me.average.workings.phase / Me.source.Count
        End Sub

        ''' <summary>
        ''' method, average and each source reading become new objects filled from sourceresult. The
        ''' three signatures are copied into the objects this result already holds, so those must
        ''' exist.
        ''' </summary>
        Public Sub copycontents(ByVal sourceresult As classresult)
            Dim x As Integer
            Dim cr As classreading

            Me.i = sourceresult.i
            Me.readtype = sourceresult.readtype
            Me.saved = sourceresult.saved
            Me.batch = sourceresult.batch
            Me.user = sourceresult.user
            Me.software = sourceresult.software
            Me.lastzero = sourceresult.lastzero
            Me.lastspan = sourceresult.lastspan
            Me.serialno = sourceresult.serialno
            Me.scaleid = sourceresult.scaleid
            Me.tcid = sourceresult.tcid
            ' The loop runs over this object's eqconsts bounds, so sourceresult.eqconsts must be
            ' at least as long.
            For x = 0 To UBound(eqconsts)
                Me.eqconsts(x) = sourceresult.eqconsts(x)
            Next
            method = New classmethods.classmethod
            ' The direction is reversed here: the source method copies itself into the new target,
            ' while average and the readings call copycontents on the target with the source as
            ' argument.
            sourceresult.method.copycontents(method)
            average = New classreading
            average.copycontents(sourceresult.average)
            source = New List(Of classreading)
            For x = 0 To sourceresult.source.Count - 1
                cr = New classreading
                cr.copycontents(sourceresult.source(x))
                source.Add(cr)
            Next
            signaturesubmitter.copycontents(sourceresult.signaturesubmitter)
            signaturereviewer.copycontents(sourceresult.signaturereviewer)
            signatureapprover.copycontents(sourceresult.signatureapprover)
        End Sub

        ''' <summary>
        ''' Works on the module-level result, not on Me. For each reading, degrees are computed
        ''' before the reading that depends on them. The average is then rebuilt with fresh misc
        ''' values and format but with the original timestamp kept.
        ''' </summary>
        Public Sub recalc(ByVal readtype As readtypes)
            Dim sr As classreading

            For Each sr In modpolarimeter.result.source
                sr.workings.calcdegree(modpolarimeter.result.method)
                sr.calcreading(modpolarimeter.result.method, readtype)
            Next
            modpolarimeter.result.calcaverage(True, False, True)
        End Sub

        ''' <summary>
        ''' columnsonly returns the header list and dataonly returns the matching values, so both
        ''' branches must keep the same order and count for any change. Text values are wrapped in
        ''' single quotes after SQL.FormatString. Numbers use the invariant culture so the decimal
        ''' separator is always a point.
        ''' </summary>
        Public Function output(ByVal outputmode As outputmodes, ByVal fulldata As Boolean, Optional ByVal includeindex As Boolean = True) As String
            Dim idx As Byte
            Dim temp As String

            output = ""
            If outputmode = outputmodes.columnsonly Then
                If includeindex Then output = "i,"
                output &= "reading,numformat,temp_0,temp_1,temp_2,temp_3,temp_4,od,datetime,time,date,batch,[user],exported,"
                If fulldata Then
                    output &= "peltierstatus,serialno,software,lastzero,lastspan,servicestatus,secreading,secnumformat,equation,"
                    output &= "model,location,usertype,stddevread,stddevtemp,stddevchtemp,stddevangle,misc_0,misc_1,misc_2,misc_3,misc_4,"
                    ' The method's own column names are prefixed with "method_" so they cannot
                    ' collide with result columns, for example "name" becomes "method_name".
                    temp = Me.method.output(classmethods.classmethod.outputmodes.columnsonly, True, False)
                    Dim arraytempstring() As String = temp.Split(","c)
                    For idx = 0 To arraytempstring.Length - 1
                        arraytempstring(idx) = "method_" & arraytempstring(idx)
                    Next
                    temp = String.Join(",", arraytempstring)
                    output &= temp & ","
                    output &= "eqconsts_0,eqconsts_1,eqconsts_2,eqconsts_3,eqconsts_4,eqconsts_5,eqconsts_6,"
                    ' Ten source slots are declared, each with time, reading, temperature, format
                    ' and angle columns, named with the digits 0 to 9 via Chr(48 + idx).
                    For idx = 0 To 9
                        output &= "sourcetime_" & Chr(48 + idx) & ",sourceread_" & Chr(48 + idx) & ",sourcetemp_" & Chr(48 + idx) & ",sourcedform_" & Chr(48 + idx) & ",sourceangle_" & Chr(48 + idx) & ","
                    Next
                    output &= Me.signaturesubmitter.output(outputmodes.columnsonly, "submitter") & ","
                    output &= Me.signaturereviewer.output(outputmodes.columnsonly, "reviewer") & ","
                    output &= Me.signatureapprover.output(outputmodes.columnsonly, "approver") & ","
                    output &= "readtype"
                Else
                    output &= "method_name,method_scale,method_tc,method_resoltemp,method_wavelength,method_tubelength,method_scans"
                End If
            ElseIf outputmode = outputmodes.dataonly Then
                If includeindex Then output = Me.i.ToString & ","
                output &= Me.average.reading.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                output &= Me.average.numformat.ToString & ","
                ' Five temperatures (0 to 4) are written, matching temp_0..temp_4 in the header.
                For idx = 0 To 4
                    output &= Me.average.temp(idx).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                Next
                output &= Me.average.od.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                output &= "'" & Me.average.datenum.ToString & "',"
                output &= "'" & Me.average.time & "',"
                output &= "'" & Me.average.vdate & "',"
                output &= "'" & SQL.FormatString(Me.batch) & "',"
                output &= "'" & SQL.FormatString(Me.user) & "',"
                output &= Me.exported.ToString & ","
                If fulldata Then
                    output &= Me.peltierstatus.ToString & ","
                    output &= "'" & SQL.FormatString(Me.serialno) & "',"
                    output &= "'" & SQL.FormatString(Me.software) & "',"
                    output &= "'" & Me.lastzero & "',"
                    output &= "'" & Me.lastspan & "',"
                    output &= "'" & SQL.FormatString(Me.servicestatus) & "',"
                    output &= Me.average.secreading.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    output &= Me.average.secnumformat.ToString & ","
                    output &= Me.average.equation.ToString & ","
                    output &= "'" & SQL.FormatString(Me.model) & "',"
                    output &= "'" & SQL.FormatString(Me.location) & "',"
                    output &= "'" & SQL.FormatString(Me.usertype) & "',"
                    output &= Me.stats(0).stddev.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    output &= Me.stats(1).stddev.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    output &= Me.stats(2).stddev.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    output &= Me.stats(3).stddev.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    For idx = 0 To 4
                        output &= Me.average.misc(idx).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    Next
                    output &= Me.method.output(classmethods.classmethod.outputmodes.dataonly, True, False) & ","

                    For idx = 0 To 6
                        output &= Me.eqconsts(idx).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    Next
                    ' There is always room for ten sources. Slots beyond source.Count are filled
                    ' with five zeros so the value count still matches the header.
                    For idx = 0 To 9
                        If idx < Me.source.Count Then
                            output &= "'" & Me.source(idx).time & "',"
                            output &= Me.source(idx).reading.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                            output &= Me.source(idx).temp(0).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                            output &= Me.source(idx).numformat.ToString & ","
                            output &= Me.source(idx).misc(0).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                        Else
                            output &= "0,"
                            output &= "0,"
                            output &= "0,"
                            output &= "0,"
                            output &= "0,"
                        End If
                    Next
                    output &= Me.signaturesubmitter.output(outputmodes.dataonly, "") & ","
                    output &= Me.signaturereviewer.output(outputmodes.dataonly, "") & ","
                    output &= Me.signatureapprover.output(outputmodes.dataonly, "")
                    ' readtype is written last as its byte value, with no trailing comma, matching
                    ' the header that ends in "readtype".
                    output &= "," & CByte(Me.readtype).ToString
                Else
                    ' In the short form, only seven method fields are written after the common
                    ' columns, in the order of the short header.
                    output &= "'" & SQL.FormatString(Me.method.name) & "',"
                    output &= "'" & SQL.FormatString(Me.method.scale) & "',"
                    output &= "'" & SQL.FormatString(Me.method.tc) & "',"
                    output &= Me.method.resoltemp.ToString & ","
                    output &= Me.method.wavelength.ToString & ","
                    output &= Me.method.tubelength.ToString(Globalization.CultureInfo.InvariantCulture) & ","
                    output &= Me.method.scans.ToString
                End If
            End If
        End Function

        ''' <summary>
        ''' Produces one value per line in a fixed order, so the receiver reads by position and the
        ''' order must not change. Readings, tube length and misc values use E6 scientific notation.
        ''' </summary>
        Public Function outputresulttoserial() As String
            Dim x As Byte

            outputresulttoserial = Me.average.reading.ToString("E6") & vbNewLine
            outputresulttoserial &= Me.average.numformat.ToString & vbNewLine
            outputresulttoserial &= Me.average.od.ToString("0.0") & vbNewLine
            outputresulttoserial &= method.tubelength.ToString("E6") & vbNewLine
            ' The "-" line here and the "0" line after the equation constants are fixed entries
            ' that only hold their positions.
            outputresulttoserial &= "-" & vbNewLine
            For x = 0 To 5
                ' The six equation constants come from the average reading, not from this result's
                ' own eqconsts.
                outputresulttoserial &= Me.average.eqconsts(x).ToString("0.0") & vbNewLine
            Next
            outputresulttoserial &= "0" & vbNewLine
            For x = 0 To 3
                outputresulttoserial &= Me.average.temp(x).ToString(method.resoltempstring) & vbNewLine
            Next
            outputresulttoserial &= Me.method.wavelength.ToString & vbNewLine
            For x = 0 To 4
                outputresulttoserial &= Me.average.misc(x).ToString("E6") & vbNewLine
            Next
            outputresulttoserial &= Me.batch & vbNewLine
            outputresulttoserial &= Me.user & vbNewLine
            outputresulttoserial &= Me.average.time & vbNewLine
            ' The stored date text is converted by config.datetime.datestrformat before sending.
            outputresulttoserial &= config.datetime.datestrformat(Me.average.vdate) & vbNewLine
            outputresulttoserial &= Me.method.name & vbNewLine
            outputresulttoserial &= Me.method.scale & vbNewLine
            outputresulttoserial &= Me.method.tc & vbNewLine
            outputresulttoserial &= Me.average.limitcount.ToString & vbNewLine
            outputresulttoserial &= Me.average.limlo.ToString & vbNewLine
            outputresulttoserial &= Me.average.limhi.ToString & vbNewLine
        End Function

    End Class

End Module
