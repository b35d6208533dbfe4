' Holds stored polarimeter results: it derives angle and scale readings from raw phase
' measurements, checks them against method limits, and saves signatures to a results database. A
' raw phase in classworkingdata passes through calcdegree, which applies zero, linearisation,
' range, temperature and span corrections to give degree. classreading.calcreading turns that
' degree into the method's scale reading, numeric format and timestamp, and calclimits then marks
' limit failures as bitmasks. Number formats are packed integers whose bits 4 to 6 hold a
' decimal-place count, and several helpers raise that count by one. Much of the work reads shared
' globals such as methods, scales, config, lang and the module-level result.
Partial Public Module modpolarimeter

    Partial Public Class classresult

        ''' <summary>
        ''' Brings the results table up to the expected layout: eight user-name columns are widened
        ''' to 24 and the standard-deviation and ten source-angle float columns are added with
        ''' default 0. Each assignment overwrites success, so the returned flag reflects only the
        ''' last call, the one for sourceangle_9.
        ''' </summary>
        Public Function updatedatabaseifrequired() As Boolean

            Dim success As Boolean
            Dim i As Integer

            ' The database is opened once here and closed at the end, so all schema changes run
            ' against the same open connection.
            success = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")

            success = SQL.Ensure_ColumnWidth("results", "location", 24)
            success = SQL.Ensure_ColumnWidth("results", "usertype", 24)
            success = SQL.Ensure_ColumnWidth("results", "submitter", 24)
            success = SQL.Ensure_ColumnWidth("results", "submittertype", 24)
            success = SQL.Ensure_ColumnWidth("results", "reviewer", 24)
            success = SQL.Ensure_ColumnWidth("results", "reviewertype", 24)
            success = SQL.Ensure_ColumnWidth("results", "approver", 24)
            success = SQL.Ensure_ColumnWidth("results", "approvertype", 24)

            success = SQL.AddColumnIfRequired("results", "stddevchtemp", "float", "0")
            success = SQL.AddColumnIfRequired("results", "stddevangle", "float", "0")
            ' Creates columns sourceangle_0 through sourceangle_9, ten in all.
            For i = 0 To 9
                success = SQL.AddColumnIfRequired("results", "sourceangle_" & (i).ToString, "float", "0")
            Next

            ' Passing False with empty arguments closes the database again.
            SQL.DB_Open(False, "", "")

            Return success

        End Function

        ''' <summary>
        ''' Computes the display format for a reading on the first scale (scales.items(0)) at the
        ''' global method's resolution. With addextradp, the decimal-place count in bits 4 to 6 is
        ''' raised by one and the low nibble is kept. For example, &amp;H23 has count 2, becomes
        ''' count 3, and gives &amp;H33. Bit 7 of the input is cleared, and a count of 7 becomes 8,
        ''' which lands in bit 7.
        ''' </summary>
        Public Function calcdeganumformat(ByVal value As Double, Optional ByVal addextradp As Boolean = False) As Integer

            calcdeganumformat = calcdform(scales.items(0).dform, method.resol, value)

            If addextradp Then
                Dim adp As Byte
                adp = (calcdeganumformat And &H70) >> 4
                adp += 1
                adp <<= 4
                calcdeganumformat = (calcdeganumformat And &HF) Or adp
            End If

        End Function

        ''' <summary>
        ''' Same as calcdeganumformat, but the base format comes from the second scale
        ''' (scales.items(1)), the one used for zeroed readings.
        ''' </summary>
        Public Function calcdegznumformat(ByVal value As Double, Optional ByVal addextradp As Boolean = False) As Integer

            calcdegznumformat = calcdform(scales.items(1).dform, method.resol, value)

            If addextradp Then
                Dim adp As Byte
                adp = (calcdegznumformat And &H70) >> 4
                adp += 1
                adp <<= 4
                calcdegznumformat = (calcdegznumformat And &HF) Or adp
            End If

        End Function

        ''' <summary>
        ''' One approval-style signature (name, type, pass/fail result, comment, time) that can be
        ''' emitted as SQL or CSV fragments, or written straight into a results row.
        ''' </summary>
        Public Class classsignature

            Public name As String
            Public type As String
            Public result As signresult
            Public comment As String
            Public datetime As DateTime

            Public Sub New()

                clear()

            End Sub

            Public Sub clear()

                name = ""
                type = ""
                result = signresult.notsigned
                comment = ""
                ' A cleared signature is stamped with the current time rather than a fixed empty
                ' date, so the date column always holds a real value.
                datetime = System.DateTime.Now

            End Sub

            ''' <summary>
            ''' Builds one of four fragments, keyed on outputmode. The SQL column list (name, type,
            ''' result, comment, date) lines up with the dataonly value list, but the CSV header
            ''' puts result first to match dataonlycsv. Any other mode returns an empty string.
            ''' </summary>
            Public Function output(ByVal outputmode As outputmodes, Optional ByVal objectname As String = "") As String

                Dim outstring As String

                outstring = ""

                If outputmode = outputmodes.columnsonly Then
                    outstring = objectname & "," & objectname & "type," & objectname & "result," & objectname & "comment," & objectname & "date"
                ElseIf outputmode = outputmodes.dataonly Then
                    ' Text values are single-quoted and passed through SQL.FormatString. The
                    ' result is written as its byte value (0, 1 or 2), not as text.
                    outstring = "'" & SQL.FormatString(name) & "','" & SQL.FormatString(type) & "'," & CByte(result).ToString & ",'" & _
                        SQL.FormatString(comment) & "','" & SQL.FormatDateAsString(datetime) & "'"
                ElseIf outputmode = outputmodes.columnsonlycsv Then
                    outstring = objectname & "result," & objectname & "name," & objectname & "type," & objectname & "comment," & objectname & "date"
                ElseIf outputmode = outputmodes.dataonlycsv Then
                    ' An unsigned entry still emits five fields, the result word plus four empty
                    ' ones, so CSV rows keep the same column count as the header.
                    If result = signresult.notsigned Then
                        outstring = resultstring & ",,,,"
                    Else
                        ' Here name and type are written as they stand, and only the comment goes
                        ' through SQL.FormatString.
                        outstring = resultstring & "," & name & "," & type & "," & SQL.FormatString(comment) & "," & SQL.FormatDateAsString(datetime)
                    End If
                End If

                output = outstring

            End Function

            ''' <summary>
            ''' Returns the result as lower-case text. With inenglish it uses fixed English words;
            ''' otherwise it uses entries from the language tables. Any value other than pass or
            ''' fail is treated as not signed.
            ''' </summary>
            Public Function resultstring(Optional ByVal inenglish As Boolean = False) As String

                If result = signresult.pass Then
                    If inenglish Then
                        Return "pass"
                    Else
                        Return lang.keyrefs(50).ToLower
                    End If
                ElseIf result = signresult.fail Then
                    If inenglish Then
                        Return "fail"
                    Else
                        Return lang.keyrefs(51).ToLower
                    End If
                Else
                    If inenglish Then
                        Return "not signed"
                    Else
                        Return lang.values(181).ToLower
                    End If
                End If

            End Function

            ''' <summary>
            ''' Writes this signature into the results row whose i column equals i. The column names
            ''' are built from objectname, so "reviewer" targets reviewer, reviewertype,
            ''' reviewerresult, reviewercomment and reviewerdate, the same names output produces in
            ''' columnsonly mode.
            ''' </summary>
            Public Function save(ByVal objectname As String, ByVal i As Long, ByVal keepopen As Boolean) As Boolean

                Dim success As Boolean

                success = False

                ' The return value of the open is ignored, so success comes only from the table
                ' edit.
                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DB_PASSWORD_PLACEHOLDER")

                success = SQL.Edit_Table("results", objectname & "='" & SQL.FormatString(name) & "'," & _
                                                    objectname & "type='" & SQL.FormatString(type) & "'," & _
                                                    objectname & "result=" & CByte(result).ToString & "," & _
                                                    objectname & "comment='" & SQL.FormatString(comment) & "'," & _
                                                    objectname & "date='" & SQL.FormatDateAsString(datetime) & "'", _
                                                    "i=" & i.ToString)

                ' keepopen lets a caller save several signatures in a row without reopening. That
                ' caller then has to close the database itself.
                If Not keepopen Then
                    SQL.DB_Open(False, "", "")
                End If

                save = success

            End Function

            ''' <summary>
            ''' Copies all five fields from sourcesignature. The two objects stay separate, so later
            ''' changes to one do not affect the other.
            ''' </summary>
            Public Sub copycontents(ByVal sourcesignature As classsignature)

                comment = sourcesignature.comment
                datetime = sourcesignature.datetime
                name = sourcesignature.name
                result = sourcesignature.result
                type = sourcesignature.type

            End Sub

            ''' <summary>
            ''' Backed by Byte because the result is stored and emitted through CByte as 0, 1 or 2.
            ''' </summary>
            Public Enum signresult As Byte
                notsigned = 0
                fail = 1
                pass = 2
            End Enum

        End Class

        ''' <summary>
        ''' One measured result: the processed working data plus the final scale reading, formats,
        ''' temperatures, equation constants and limit-failure bitmasks.
        ''' </summary>
        Public Class classreading

            Public workings As classworkingdata
            Public time As String
            Public vdate As String
            Public datenum As Date
            Public reading As Double
            Public numformat As Integer
            Public peltierstatus As Byte
            ''' <summary>
            ''' temp, misc and eqconsts are declared with upper bounds, so they hold 6, 6 and 7
            ''' elements respectively.
            ''' </summary>
            Public temp(5) As Single
            Public od As Single
            Public misc(5) As Double
            Public equation As Byte
            ''' <summary>
            ''' limlo and limhi are bitmasks in which bit c marks limit c as below or above range.
            ''' limitcount records how many limits were checked.
            ''' </summary>
            Public limitcount As Byte = 0
            Public limlo As Byte = 0
            Public limhi As Byte = 0
            Public secreading As Double
            Public secnumformat As Integer
            Public eqconsts(6) As Single
            Public scandata As classscandata


            Public Sub New()

                workings = New classworkingdata()
                scandata = New classscandata()

            End Sub

            ''' <summary>
            ''' Copies the supplied constants into eqconsts, narrowing each from Double to Single.
            ''' An input array with more than seven elements raises an index error, and a shorter
            ''' one leaves the remaining entries at zero.
            ''' </summary>
            Public Sub New(ByVal _eqconsts() As Double)

                workings = New classworkingdata()
                scandata = New classscandata()

                For i As Integer = 0 To UBound(_eqconsts)

                    eqconsts(i) = _eqconsts(i)

                Next

            End Sub

            Public Function rdate() As String

                Return config.datetime.datestrformat(vdate)

            End Function

            ''' <summary>
            ''' Returns numformat with its decimal-place count in bits 4 to 6 raised by one, using
            ''' the same bit handling as calcdeganumformat. For example, &amp;H12 gives &amp;H22.
            ''' </summary>
            Public Function numformatextradp() As Integer

                Dim adp As Byte
                adp = (numformat And &H70) >> 4
                adp += 1
                adp <<= 4
                Return (numformat And &HF) Or adp

            End Function

            ''' <summary>
            ''' Takes the enum value of parameter plus one as a bit mask and reports failure if
            ''' either limlo or limhi shares a bit with it. In VB, + binds tighter than And. For
            ''' example, a value of 1 gives mask 2, which tests bit 1.
            ''' </summary>
            Public Function limitfailed(ByVal parameter As classmethods.classmethod.classlimits.parameters) As Boolean

                Dim failed As Boolean

                failed = False

                If ((limlo And parameter + 1) <> 0) Or _
                   ((limhi And parameter + 1) <> 0) Then
                    failed = True
                End If

                Return failed

            End Function

            ''' <summary>
            ''' Copies every field from source. workings and scandata are filled in place through
            ''' their own copycontents rather than reassigned, so this reading keeps its own
            ''' instances. The array loops use the fixed bounds 5, 5 and 6.
            ''' </summary>
            Public Sub copycontents(ByRef source As classreading)

                workings.copycontents(source.workings)
                time = source.time
                vdate = source.vdate
                datenum = source.datenum
                reading = source.reading
                numformat = source.numformat
                peltierstatus = source.peltierstatus
                For i As Integer = 0 To 5
                    temp(i) = source.temp(i)
                Next
                od = source.od
                For i As Integer = 0 To 5
                    misc(i) = source.misc(i)
                Next
                equation = source.equation
                limitcount = source.limitcount
                limlo = source.limlo
                limhi = source.limhi
                secreading = source.secreading
                secnumformat = source.secnumformat
                For i As Integer = 0 To 6
                    eqconsts(i) = source.eqconsts(i)
                Next
                scandata.copycontents(source.scandata)

            End Sub

            ''' <summary>
            ''' Turns workings.degree into reading according to the method's scaleequation and the
            ''' read type. It then records the service status, format, temperatures and timestamp.
            ''' </summary>
            Public Sub calcreading(ByVal methodselected As classmethods.classmethod, ByVal readtype As readtypes)

                '''''''''''''''''''''
                '' NOTES: THIS CODE HAS BEEN UPDATED SO THAT THE NUMERICAL FORMAT FOR
                '' THE DEGREE READING, ZEROED READING AND PURITY READING ARE ALL CALCULATED
                '' INDEPENDENTLY. THIS IS RELEVANT ONLY FOR THE PURITY READINGS WHERE
                '' THE ACCURACY OF THE PURITY CALCULATION WAS INCREASED BY USING THE DEGREE READING
                '' FROM BEFORE IT WAS FORMATTED.
                ''''''''''''''''''''''''

                Dim temp8, tempf, tempt As Single
                Dim nopiv As Integer
                Dim sindex() As Integer

                Dim scin() As Single
                Dim sepoly() As Single
                Dim degnumformat As Integer
                Dim sutc As Double

                ReDim scin(3)

                scin(0) = -0.0003642283
                scin(1) = -4.591232E-06
                scin(2) = 4.586383E-08
                scin(3) = -1.425886E-10

                ReDim sepoly(5)

                sepoly(0) = 384.588
                sepoly(1) = 141.97
                sepoly(2) = 12.6678
                sepoly(3) = 51.7883
                sepoly(4) = -37.3002
                sepoly(5) = 998.203

                ReDim sindex(13)

                sindex(0) = 1
                sindex(1) = 1
                sindex(2) = 2
                sindex(3) = 2
                sindex(4) = 3
                sindex(5) = 3
                sindex(6) = 4
                sindex(7) = 0
                sindex(8) = 1
                sindex(9) = 1
                sindex(10) = 2
                sindex(11) = 2
                sindex(12) = 3
                sindex(13) = 3

                'format degree reading according to method resolution
                degnumformat = calcdform(scales.items(0).dform, methodselected.resol, workings.degree)
                'format zeroed reading if necessary
                If readtype = readtypes.zero Then
                    ' For a zero reading, equation codes 102 to 108 keep the plain angle, 101
                    ' applies the AtoZ factor, and every other code rescales through the method's
                    ' scale.
                    If methodselected.scaleequation = 102 Or methodselected.scaleequation = 107 Or _
                       methodselected.scaleequation = 103 Or methodselected.scaleequation = 108 Or _
                       methodselected.scaleequation = 104 Or _
                       methodselected.scaleequation = 105 Or _
                       methodselected.scaleequation = 106 Then
                        reading = workings.degree
                    ElseIf methodselected.scaleequation = 101 Then
                        reading = workings.degree * AtoZ(methodselected.wavelength)
                    Else
                        reading = rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                    End If
                Else
                    If methodselected.scaleequation = 102 Then  ' new proteins method
                        ' Formatting to text and assigning back to the Double misc(0) rounds the
                        ' angle to the displayed decimals. For example, 12.34567 at three places
                        ' becomes 12.346. Each branch below that does this works from the rounded
                        ' value.
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        If methodselected.tubelength <> 0 And _
                           eqconsts(3) <> 0 Then
                            ' Example: misc(0)=1.5, eqconsts(3)=10 and tubelengthdm=2 give
                            ' 1.5/(0.1*2)=7.5. The value 9999999 marks a result that could not be
                            ' computed because a divisor input is zero.
                            reading = misc(0) / ((eqconsts(3) / 100) * methodselected.tubelengthdm)
                        Else
                            reading = 9999999
                        End If
                    ElseIf methodselected.scaleequation = 107 Then  ' new proteins method
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        If methodselected.tubelength <> 0 And _
                           eqconsts(3) <> 0 Then
                            ' The same as the branch above, with the extra factor
                            ' (100-eqconsts(4))/100. With eqconsts(4)=20 the example above gives
                            ' 1.5/(0.1*0.8*2)=9.375.
                            reading = misc(0) / ((eqconsts(3) / 100) * ((100 - eqconsts(4)) / 100) * methodselected.tubelengthdm)
                        Else
                            reading = 9999999
                        End If
                    ElseIf methodselected.scaleequation = 103 Then  ' Fructose in solid foods
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        If methodselected.tubelength <> 0 And _
                           eqconsts(2) <> 0 Then
                            reading = misc(0) / (eqconsts(2) * methodselected.tubelengthdm)
                        Else
                            reading = 9999999
                        End If
                    ElseIf methodselected.scaleequation = 108 Then  ' Glucose intille
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        If methodselected.tubelength <> 0 And _
                           eqconsts(2) <> 0 Then
                            ' Identical to the 103 branch except that the result is multiplied by
                            ' 100.
                            reading = (misc(0) / (eqconsts(2) * methodselected.tubelengthdm)) * 100
                        Else
                            reading = 9999999
                        End If
                    ElseIf methodselected.scaleequation = 104 Then  ' industrial purity coefficient A
                        'format angle reading to zero resolution, then use this for the calculation
                        misc(0) = rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                        'format zeroed reading the according to the z resolution (ie. assumed accuracy of the result)
                        misc(0) = formatreading(misc(0), calcdform(scales.items(1).dform, methodselected.resol, misc(0)))
                        ' config.service.purityequ selects the calculation. Value 1 divides the
                        ' zeroed reading by eqconsts(3) and scales by 100. Value 2 first
                        ' multiplies by a factor looked up from eqconsts(3). Any other value uses
                        ' the polynomial path below.
                        If config.service.purityequ = 1 Then        'standard maths
                            reading = misc(0) / eqconsts(3) * 100
                        ElseIf config.service.purityequ = 2 Then    'sep maths - including actual d20 lookup
                            ' misc(5) keeps the factor-adjusted reading. If eqconsts(3) is zero
                            ' the reading falls back to 0 rather than the 9999999 used elsewhere.
                            misc(5) = sapurityfactorlookup(eqconsts(3)) * misc(0)
                            If eqconsts(3) <> 0 Then
                                reading = misc(5) / eqconsts(3) * 100
                            Else
                                reading = 0
                            End If
                        Else
                            ' sutc takes the third constant of the method's scale. tempf is
                            ' eqconsts(3) expressed as a fraction.
                            sutc = scales.items(scales.findindex(methodselected.scale, True)).consts(2)
                            tempf = eqconsts(3) / 100
                            nopiv = 0
                            tempt = tempf
                            ' The loop evaluates sepoly(5) + sepoly(0)*t + sepoly(1)*t^2 + ... +
                            ' sepoly(4)*t^5 with t=tempf. Each of its four passes multiplies tempt
                            ' by t once more, and misc(4) stores the sum.
                            temp8 = sepoly(5) + sepoly(0) * tempt
                            Do Until nopiv = 4
                                nopiv += 1
                                tempt = tempt * tempf
                                temp8 += sepoly(nopiv) * tempt
                            Loop
                            misc(4) = temp8
                            ' The AtoZ-converted angle is scaled by 2/tubelengthdm, so a 1 dm tube
                            ' doubles it and a 2 dm tube leaves it unchanged.
                            misc(0) = (workings.degree * AtoZ(methodselected.wavelength)) * (2 / methodselected.tubelengthdm)
                            'format filtered degree reading according to the assumed accuracy of the A-Z conversion
                            misc(0) = formatreading(misc(0), calcdform(scales.items(1).dform, methodselected.resol, misc(0)))
                            If misc(4) <> 0 Then
                                ' misc(1) is the intermediate misc(0)*sutc/misc(4)/100, so reading
                                ' equals misc(1)*100/eqconsts(3).
                                misc(1) = ((misc(0) * sutc / misc(4)) / 100)
                                reading = ((misc(0) * sutc) / (misc(4) * eqconsts(3)))
                            Else
                                reading = 9999999
                            End If
                        End If
                    ElseIf methodselected.scaleequation = 105 Then  ' Lactose in caramel
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        If methodselected.tubelength <> 0 And _
                           eqconsts(3) <> 0 Then
                            ' The angle is divided by tube length and by eqconsts(3) before the
                            ' linear transform (10.57 - x*158.874)/13.71*100.
                            reading = (10.57 - (((misc(0) / (methodselected.tubelengthdm)) / eqconsts(3)) * 158.874)) / 13.71 * 100
                        Else
                            reading = 9999999
                        End If


                    ElseIf methodselected.scaleequation = 106 Then    'blood 
                        misc(0) = workings.degree.ToString(dformToStringFormat(degnumformat))
                        ' Constants 2, 4 and 5 are taken from the method and stored in this
                        ' reading, so they are saved with it. Constant 3 keeps the value the
                        ' reading already holds.
                        eqconsts(2) = methodselected.eqconsts(2)
                        eqconsts(4) = methodselected.eqconsts(4)
                        eqconsts(5) = methodselected.eqconsts(5)
                        If eqconsts(3) <> 0 And _
                           ((eqconsts(4) - eqconsts(5)) <> 0) Then
                            reading = (((misc(0) * eqconsts(2) / eqconsts(3)) - eqconsts(4)) / (eqconsts(4) - eqconsts(5))) * 100
                        Else
                            reading = 9999999
                        End If
                    ElseIf methodselected.scaleequation = 101 Then  ' industrial purity coefficient AZ
                        reading = workings.degree * AtoZ(methodselected.wavelength)
                    Else
                        reading = rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                    End If
                End If

                'get latest service status before saving the result

                If maintenance.serviceinspection.overdue Then
                    ' Writes to the shared module-level result, not to this reading. It stores two
                    ' day counts joined by a comma when an inspection is overdue, and "-,-"
                    ' otherwise.
                    modpolarimeter.result.servicestatus = maintenance.serviceinspection.daysuntilnextdue(True) & "," & _
                        maintenance.serviceinspection.daysuntilnextdue(False)
                Else
                    modpolarimeter.result.servicestatus = "-,-"
                End If

                ' This calcdform overload receives Me, so it must run after reading has been set
                ' above.
                numformat = calcdform(methods.items(methods.selected), Me)
                ' The quality value comes from pol.od rather than workings.od.
                od = pol.od
                temp(0) = workings.tempdegc(0)
                temp(1) = workings.tempdegc(1)
                equation = methodselected.scaleequation()
                ' The timestamp is copied from the working data, so the reading carries the
                ' measurement time rather than the time of this calculation.
                datenum = workings.datenum
                time = workings.time
                vdate = workings.vdate

            End Sub

            ''' <summary>
            ''' Computes a conversion factor for the given filter. The filter's wavelength is
            ''' divided by 1000, and a reciprocal even polynomial in that value is formed. The
            ''' result times CrangeVal gives A_Z_Rev, and the factor is 100 divided by that product.
            ''' </summary>
            Private Function AtoZ(ByVal intWavelength As Integer) As Single

                Dim wavelen As Double
                Dim konstant1, konstant2, konstant3, konstant4, lambda, wavelensq As Double
                Dim A_Z_Rev, A_Z_Correction_Factor, CrangeVal As Double

                wavelen = digipol.filters.wavelensingle(intWavelength)

                konstant1 = -0.075047659

                konstant3 = 3.588221904585

                konstant2 = 0.0519461783

                konstant4 = -0.006515194377


                lambda = wavelen / 1000
                wavelensq = 1 / (konstant1 + (konstant3 * lambda ^ 2) + (konstant2 * lambda ^ 4) + (konstant4 * lambda ^ 6))

                CrangeVal = 40.777   'Scale range rev/g at 20C (wavelen)

                A_Z_Rev = wavelensq * CrangeVal
                A_Z_Correction_Factor = 100 / A_Z_Rev

                AtoZ = CSng(A_Z_Correction_Factor)

            End Function

            ''' <summary>
            ''' Rebuilds limlo and limhi from scratch for testmethod. A method named "span" skips
            ''' all checks and reports zero limits.
            ''' </summary>
            Public Sub calclimits(ByVal testmethod As classmethods.classmethod)

                Dim dp As Integer
                Dim parameter As Single

                limlo = 0
                limhi = 0

                If testmethod.name <> "span" Then

                    limitcount = testmethod.limits.items.Count

                    ' Limit index c maps to bit c. Convert.ToByte raises an OverflowException if a
                    ' limit at index 8 or higher fails, so only the first eight limits fit in the
                    ' masks.
                    For c As Integer = 0 To testmethod.limits.items.Count - 1

                        With testmethod.limits.items(c)

                            Select Case .parameter
                                Case classmethods.classmethod.classlimits.parameters.reading
                                    parameter = reading
                                    ' A reading is rounded to the decimal count in numformat's
                                    ' upper nibble, a temperature to 1+resoltemp places, and
                                    ' quality to whole numbers. Rounding first means, for example,
                                    ' 12.346 at two places becomes 12.35 and passes an upper limit
                                    ' of 12.35.
                                    dp = (numformat And &HF0) >> 4
                                Case classmethods.classmethod.classlimits.parameters.temp
                                    parameter = temp(0)
                                    dp = 1 + testmethod.resoltemp
                                Case classmethods.classmethod.classlimits.parameters.quality
                                    parameter = od
                                    dp = 0
                            End Select

                            ' NaN and infinity skip rounding. A NaN then compares false with both
                            ' bounds, so it sets no bit.
                            If Not Double.IsNaN(parameter) And _
                               Not Double.IsInfinity(parameter) Then
                                parameter = Math.Round(parameter, dp)
                            End If

                            ' A value equal to a bound passes. Only values strictly below lower or
                            ' strictly above upper are flagged.
                            If parameter < .lower Then
                                limlo = System.Convert.ToByte(limlo Or 1 << c)
                            ElseIf parameter > .upper Then
                                limhi = System.Convert.ToByte(limhi Or 1 << c)
                            End If

                        End With

                    Next

                Else

                    limitcount = 0

                End If

            End Sub

            ''' <summary>
            ''' Intermediate stages of one measurement, from the raw phase through each correction
            ''' to the final degree, together with temperatures and time stamps.
            ''' </summary>
            Public Class classworkingdata

                Public time As String
                Public vdate As String
                Public datenum As Date
                Public phase As Double
                Public phasezero As Double
                Public phaselin As Double
                Public phaserange As Double
                Public phasetc As Double
                Public phasespan As Double
                Public phasemulti As Double
                Public degree As Double
                Public od As Single
                Public cancelled As Byte
                Public errorcode As Byte
                Public temprt(7) As Single
                Public tempdegcunscaled(7) As Single
                Public tempdegc(7) As Single
                Public consts(6) As Single

                ''' <summary>
                ''' Stamps the working data with the current time as hh:mm:ss, the date in the
                ''' configured format, and the two current temperatures from teccontrol.
                ''' </summary>
                Public Sub newdata()

                    Dim d As Date

                    d = System.DateTime.Now
                    time = d.Hour.ToString("00") & ":" & d.Minute.ToString("00") & ":" & d.Second.ToString("00")
                    vdate = System.DateTime.Now.ToString(config.datetime.dateformatstring(0))
                    datenum = d
                    tempdegc(0) = teccontrol.tempdegc(0)
                    tempdegc(1) = teccontrol.tempdegc(1)

                End Sub

                ''' <summary>
                ''' A full copy of all fields, including all 8 temperature entries of each array and
                ''' all 7 constants.
                ''' </summary>
                Public Sub copycontents(ByVal source As classworkingdata)

                    time = source.time
                    vdate = source.vdate
                    datenum = source.datenum
                    phase = source.phase
                    phasezero = source.phasezero
                    phaselin = source.phaselin
                    phaserange = source.phaserange
                    phasetc = source.phasetc
                    phasespan = source.phasespan
                    phasemulti = source.phasemulti
                    degree = source.degree
                    od = source.od
                    cancelled = source.cancelled
                    errorcode = source.errorcode
                    For i As Integer = 0 To 7
                        temprt(i) = source.temprt(i)
                        tempdegcunscaled(i) = source.tempdegcunscaled(i)
                        tempdegc(i) = source.tempdegc(i)
                    Next
                    For i As Integer = 0 To 6
                        consts(i) = source.consts(i)
                    Next

                End Sub

                ''' <summary>
                ''' Evaluates the cubic konst(0) + konst(1)*p + konst(2)*p^2 + konst(3)*p^3 at
                ''' p=phaseval, using coefficients chosen by wavelength. Any wavelength not listed
                ''' uses the same set as 589.
                ''' </summary>
                Private Function sutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double

                    Dim konst(3) As Double
                    Dim sutctemp, sutcphase2 As Double

                    Select Case wavelength
                        Case 325
                            konst(0) = -0.0003643362
                            konst(1) = -0.000001194322
                            konst(2) = 3.103522E-09
                            konst(3) = -2.50993E-12
                        Case 365
                            konst(0) = -0.0003643362
                            konst(1) = -0.000001578755
                            konst(2) = 5.423024E-09
                            konst(3) = -5.797514E-12
                        Case 405
                            konst(0) = -0.0003643362
                            konst(1) = -0.000002007448
                            konst(2) = 8.768004E-09
                            konst(3) = -1.191875E-11
                        Case 435
                            konst(0) = -0.0003643362
                            konst(1) = -0.000002371661
                            konst(2) = 1.223819E-08
                            konst(3) = -1.965421E-11
                        Case 546
                            konst(0) = -0.0003643362
                            konst(1) = -0.000003898672
                            konst(2) = 3.307087E-08
                            konst(3) = -8.730676E-11
                        Case 578
                            konst(0) = -0.0003643362
                            konst(1) = -0.000004408957
                            konst(2) = 4.229449E-08
                            konst(3) = -1.262715E-10
                        Case 589
                            konst(0) = -0.0003643362
                            konst(1) = -0.000004591232
                            konst(2) = 4.586386E-08
                            konst(3) = -1.425888E-10
                        Case 633
                            konst(0) = -0.0003643362
                            konst(1) = -0.000005343493
                            konst(2) = 6.212446E-08
                            konst(3) = -2.247881E-10
                        Case 880
                            konst(0) = -0.0003643362
                            konst(1) = -0.00001065038
                            konst(2) = 2.467986E-07
                            konst(3) = -1.779891E-09
                        Case 882
                            konst(0) = -0.0003643362
                            konst(1) = -0.00001070063
                            konst(2) = 2.491327E-07
                            konst(3) = -1.805201E-09
                        Case 883
                            konst(0) = -0.0003643362
                            konst(1) = -0.00001071572
                            konst(2) = 2.498361E-07
                            konst(3) = -1.812852E-09
                        Case Else
                            konst(0) = -0.0003643362
                            konst(1) = -0.000004591232
                            konst(2) = 4.586386E-08
                            konst(3) = -1.425888E-10
                    End Select

                    sutcphase2 = phaseval * phaseval

                    sutctemp = konst(0) + konst(1) * phaseval + _
                               konst(2) * sutcphase2

                    sutcphase2 = sutcphase2 * phaseval

                    sutctemp = sutctemp + konst(3) * sutcphase2

                    Return sutctemp

                End Function

                ''' <summary>
                ''' Picks the correction order: calcdegreenew when instrument.useunscaledrange is 1,
                ''' and calcdegreeold otherwise.
                ''' </summary>
                Public Sub calcdegree(ByVal methodselected As classmethods.classmethod)

                    If instrument.useunscaledrange = 1 Then
                        Me.calcdegreenew(methodselected)
                    Else
                        Me.calcdegreeold(methodselected)
                    End If

                End Sub

                ''' <summary>
                ''' Applies the zero offset, then linearisation, then the range offset, temperature
                ''' compensation, span and multiplier, in that order.
                ''' </summary>
                Public Sub calcdegreeold(ByVal methodselected As classmethods.classmethod)

                    Dim products(3) As Double
                    Dim sIndex() As Integer = {1, 1, 2, 2, 3, 3, 4, 0, 1, 1, 2, 2, 3, 3}
                    Dim sePoly() As Single = {384.588, 141.97, 12.6678, 51.7883, -37.3002, 998.203}
                    Dim j As Integer

                    phasezero = phase + newcalib.returncalibwavelen(methodselected.wavelength).current_zero_const
                    phaselin = phasezero + linearisation.returnlinwavelen(methodselected.wavelength).calccorrection(phasezero)

                    ' j selects the second half of sIndex for non-negative phases. For example,
                    ' phaselin=10 with range 2 reads sIndex(9)=1, so the offset is 180-360=-180
                    ' and phaserange is -170. A phaselin of -10 with range 2 reads sIndex(2)=2, so
                    ' the offset is 0.
                    If phaselin < 0 Then
                        j = 0
                    Else
                        j = 7
                    End If

                    ' The equation check reads the globally selected method, while the range and
                    ' everything else come from methodselected.
                    If methods.items(methods.selected).scaleequation = 100 Then

                        'removed check for antisauerstabilisation range
                        'because now a solid 360 range is permitted - check was if range was < 280
                        phaserange = phaselin + sIndex(methodselected.range + j) * 180 - 360

                    Else
                        phaserange = phaselin
                    End If

                    products(0) = 1

                    If methodselected.tc = "sugar" Then
                        products(1) = sutc(methodselected.wavelength, phaserange)
                    ElseIf methodselected.tc = "quartz" Then
                        products(1) = QuartzRotnAt20(digipol.filters.wavelensingle(methodselected.wavelength))
                    ElseIf methodselected.tc = "none" Then
                        products(1) = 0
                    Else
                        products(1) = tcs.items(tcs.findindex(methodselected.tc)).consts(0)
                    End If

                    ' The coefficient becomes a divisor 1 + k*(T-20). For example, k=0.0003 at 25
                    ' degrees gives 1.0015, and dividing by it compensates to 20 degrees. With tc
                    ' "none" the divisor is 1.
                    products(1) = 1 + products(1) * (tempdegc(0) - 20)

                    phasetc = (phaserange / products(1))

                    phasespan = phasetc * newcalib.returncalibwavelen(methodselected.wavelength).current_span_const

                    ' The method multiplier applies only to equation codes 100, 101 and 1.
                    If methodselected.scaleequation = 100 Or methodselected.scaleequation = 101 Or methodselected.scaleequation = 1 Then
                        phasemulti = phasespan * methodselected.multi
                    Else
                        phasemulti = phasespan
                    End If

                    degree = phasemulti / products(0)

                End Sub

                ''' <summary>
                ''' Applies the same corrections as calcdegreeold, but the span constant is applied
                ''' right after linearisation, before the range offset and temperature compensation.
                ''' Those later steps therefore work on span-corrected phase.
                ''' </summary>
                Public Sub calcdegreenew(ByVal methodselected As classmethods.classmethod)

                    Dim products(3) As Double
                    Dim sIndex() As Integer = {1, 1, 2, 2, 3, 3, 4, 0, 1, 1, 2, 2, 3, 3}
                    Dim sePoly() As Single = {384.588, 141.97, 12.6678, 51.7883, -37.3002, 998.203}
                    Dim j As Integer

                    phasezero = phase + newcalib.returncalibwavelen(methodselected.wavelength).current_zero_const
                    phaselin = phasezero + linearisation.returnlinwavelen(methodselected.wavelength).calccorrection(phasezero)
                    phasespan = phaselin * newcalib.returncalibwavelen(methodselected.wavelength).current_span_const

                    If phaselin < 0 Then
                        j = 0
                    Else
                        j = 7
                    End If

                    If methods.items(methods.selected).scaleequation = 100 Then

                        'removed check for antisauerstabilisation range
                        'because now a solid 360 range is permitted - check was if range was < 280
                        phaserange = phasespan + sIndex(methodselected.range + j) * 180 - 360

                    Else
                        phaserange = phasespan
                    End If

                    If methodselected.tc = "sugar" Then
                        products(1) = sutc(methodselected.wavelength, phaserange)
                    ElseIf methodselected.tc = "quartz" Then
                        products(1) = QuartzRotnAt20(digipol.filters.wavelensingle(methodselected.wavelength))
                    ElseIf methodselected.tc = "none" Then
                        products(1) = 0
                    Else
                        products(1) = tcs.items(tcs.findindex(methodselected.tc)).consts(0)
                    End If

                    products(1) = 1 + products(1) * (tempdegc(0) - 20)

                    phasetc = phaserange / products(1)

                    If methodselected.scaleequation = 100 Or methodselected.scaleequation = 101 Or methodselected.scaleequation = 1 Then
                        phasemulti = phasetc * methodselected.multi
                    Else
                        phasemulti = phasetc
                    End If

                    ' Unlike calcdegreeold, there is no final division by products(0).
                    degree = phasemulti

                End Sub

                'returns generic angle value for quartz wavelength at 20C 
                Private Function QuartzRotnAt20(ByVal Wavelength As Double) As Double
                    Dim A, B, C As Double
                    Dim WlenMicrMeters As Double
                    A = 0.0001280924
                    B = 0.000010852636
                    C = -0.00000090311692
                    WlenMicrMeters = Wavelength / 1000
                    ' Evaluates A + B/w + C/w^2, where w is the wavelength divided by 1000.
                    QuartzRotnAt20 = A + B * WlenMicrMeters ^ -1 + C * WlenMicrMeters ^ -2
                End Function

            End Class

        End Class

        Partial Public Class classstat

            Public stddev As Double
            Public mean As Double
            Public min As Double
            Public max As Double
            Public spread As Double

            Public Sub New()

            End Sub

            ''' <summary>
            ''' The parameterless constructor leaves every statistic at zero. This one fills them at
            ''' once by passing datain to calcstats.
            ''' </summary>
            Public Sub New(ByVal datain() As Double)

                calcstats(datain)

            End Sub

        End Class

    End Class

End Module
