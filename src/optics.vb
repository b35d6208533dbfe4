Imports System.Data.SqlServerCe

''' <summary>
''' Zero and span calibration of the optics, per filter wavelength. A reading's phase becomes
''' (phase + zero constant) x span constant (see classworkingdata.calcdegree). The calibrations
''' are kept in the calibration database sensor.sdf, table calibration, one row per wavelength:
''' the current zero and span with date and user, the span before the last one, the factory
''' values, the value of the span standard (degrees at 20 degC) and the span check interval (days).
''' </summary>
Public Module optics
    Public Enum enumautozero
        off = 0
        required = 1
    End Enum

    ''' <summary>
    ''' Whether a zero is due before the next reading (enumautozero).
    ''' </summary>
    Public autozero As Integer = enumautozero.off
    Public newcalib As New classnewcalib
    ''' <summary>
    ''' Running statistics of the measurement results since the method last changed.
    ''' </summary>
    Public statresults As New classstatresults

    Friend Const CALIBDBFILE As String = "\SDMemory\ADP600\Databases\sensor.sdf"
    Friend Const CALIBDBPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' The settings table of sensor.sdf, made with the file when it is new.
    ''' </summary>
    Friend Const SENSORCONFIGTABLE As String = "CREATE TABLE config (lookup nvarchar(50) PRIMARY KEY, value nvarchar(255))"
    Friend Const CALIB_COLUMNS As String = "wavelength int PRIMARY KEY, zeroconst float, zerodate datetime, zerouser nvarchar(50), " & _
        "spanconst float, spandate datetime, spanuser nvarchar(50), previousspanconst float, previousspandate datetime, previousspanuser nvarchar(50), " & _
        "factoryzeroconst float, factoryspanconst float, spantarget float, spaninterval int"

    ''' <summary>
    ''' Brings the zero and span methods in step with the measuring method (the selected one, or
    ''' the one selected before a zero or span method was): same wavelength, set temperature,
    ''' stability, scans, tube and resolutions, the plain range and multiplier and no limits. Their
    ''' own scale and compensation stay. Saves both.
    ''' </summary>
    Public Sub setupzerospanmethods()
        Dim sourceindex As Integer = methods.selected
        If sourceindex < 0 Or sourceindex >= methods.items.Count Then Exit Sub
        If methods.items(sourceindex).name = "zero" Or methods.items(sourceindex).name = "span" Then sourceindex = methods.previousselected
        If sourceindex < 0 Or sourceindex >= methods.items.Count Then Exit Sub
        Dim source As classmethods.classmethod = methods.items(sourceindex)
        For Each name As String In New String() {"zero", "span"}
            Dim index As Integer = methods.findindex(name)
            If index >= 0 AndAlso index <> sourceindex Then
                With methods.items(index)
                    .wavelength = source.wavelength
                    .settemp = source.settemp
                    .scans = source.scans
                    .tubelength = source.tubelength
                    .resol = source.resol
                    .resoltemp = source.resoltemp
                    .stability.mode = source.stability.mode
                    .stability.value = source.stability.value
                    .stability.parameter = source.stability.parameter
                    .stability.noof = source.stability.noof
                    .range = 3
                    .multi = 1
                    .active = 1
                    .limits.items.Clear()
                    .save(True)
                End With
            End If
        Next
        SQL.DB_Open(False)
    End Sub

    ''' <summary>
    ''' Checks a measurement's averaged reading against the method's limits and adds it to the
    ''' running statistics of results.
    ''' </summary>
    Public Sub checklimits(ByRef average As modpolarimeter.classresult.classreading, ByRef method As classmethods.classmethod)
        average.calclimits(method)
        statresults.add(average.reading)
    End Sub

    ''' <summary>
    ''' After a zero reading: the zero constant of the reading's wavelength becomes the negative of
    ''' its averaged phase, dated and signed by user, and is saved over conn.
    ''' </summary>
    Public Function zeropol(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal user As String) As Boolean
        Dim calib As classcalibwavelen = newcalib.returncalibwavelen(modpolarimeter.result.method.wavelength)
        calib.setzero(modpolarimeter.result.average.workings.phase, user)
        Return calib.save(conn, cmd)
    End Function

    ''' <summary>
    ''' After a span reading of the standard: scales the span constant of the reading's wavelength
    ''' so the standard reads its value (in the span method's scale). The caller saves it.
    ''' </summary>
    Public Function executespan(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal user As String) As Boolean
        Dim calib As classcalibwavelen = newcalib.returncalibwavelen(modpolarimeter.result.method.wavelength)
        Dim unitsperdegree As Double = scales.items(scales.findindex(modpolarimeter.result.method.scale, True)).consts(0)
        Return calib.setspan(modpolarimeter.result.average.reading, unitsperdegree, user)
    End Function

    Public Class classnewcalib
        ''' <summary>
        ''' One calibration per filter, in the order of the filters table (digipol.filters), and
        ''' one slot more that stays Nothing, for a wavelength that has no filter.
        ''' </summary>
        Public wavelength() As classcalibwavelen = New classcalibwavelen(0) {}

        ''' <summary>
        ''' True when every filter has been spanned.
        ''' </summary>
        Public ReadOnly Property allcalibrated() As Boolean
            Get
                For Each calib As classcalibwavelen In wavelength
                    If calib IsNot Nothing AndAlso calib.current_span_date = Date.MinValue Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' True when every filter's current zero and span are its factory ones.
        ''' </summary>
        Public ReadOnly Property allfactoryset() As Boolean
            Get
                For Each calib As classcalibwavelen In wavelength
                    If calib IsNot Nothing AndAlso (calib.current_zero_const <> calib.factory_zero_const Or calib.current_span_const <> calib.factory_span_const) Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The calibration of the filter for wavelength (nm). A wavelength without a filter gets an
        ''' uncalibrated one (no zero offset, span 1) that is not kept.
        ''' </summary>
        Public Function returncalibwavelen(ByVal nm As Integer) As classcalibwavelen
            For Each calib As classcalibwavelen In wavelength
                If calib IsNot Nothing AndAlso calib.wavelength = nm Then Return calib
            Next
            Return New classcalibwavelen(nm)
        End Function

        ''' <summary>
        ''' Reads the calibrations of the filters in sensor.sdf. The table is made when missing, and
        ''' a filter without a row gets an uncalibrated one.
        ''' </summary>
        Public Function load() As Boolean
            Dim filters As List(Of String())
            Dim rows As List(Of String())
            Dim added As New List(Of classcalibwavelen)

            SQL.EnsureDatabase(CALIBDBFILE, CALIBDBPASSWORD, SENSORCONFIGTABLE)
            If Not SQL.DB_Open(True, CALIBDBFILE, CALIBDBPASSWORD) Then Return False
            filters = SQL.Get_Rows("SELECT wavelength FROM filters")
            If filters Is Nothing Then filters = New List(Of String())
            Dim blank As New classcalibwavelen(0)
            rows = SQL.Get_Rows("SELECT " & blank.columns() & " FROM calibration")
            If rows Is Nothing Then
                SQL.Create_Table("calibration", CALIB_COLUMNS)
                rows = New List(Of String())
            End If
            SQL.DB_Open(False)

            Dim calibs(filters.Count) As classcalibwavelen
            For f As Integer = 0 To filters.Count - 1
                Dim nm As Integer = CInt(CSng(filters(f)(0)))
                calibs(f) = New classcalibwavelen(nm)
                Dim row() As String = rows.Find(Function(r) CInt(CSng(r(0))) = nm)
                If row Is Nothing Then
                    added.Add(calibs(f))
                Else
                    calibs(f).fromfields(row)
                End If
            Next
            wavelength = calibs

            Dim conn As SqlCeConnection = Nothing
            Dim cmd As SqlCeCommand = Nothing
            load = True
            For Each calib As classcalibwavelen In added
                If Not calib.save(conn, cmd) Then load = False
            Next
            sqlcommon.DB_Open(conn, False, "", "")
        End Function

        ''' <summary>
        ''' Makes every filter's current zero and span its factory calibration, and saves them.
        ''' </summary>
        Public Sub setallfactory()
            Dim conn As SqlCeConnection = Nothing
            Dim cmd As SqlCeCommand = Nothing
            For Each calib As classcalibwavelen In wavelength
                If calib IsNot Nothing Then
                    calib.factory_zero_const = calib.current_zero_const
                    calib.factory_span_const = calib.current_span_const
                    calib.save(conn, cmd)
                End If
            Next
            sqlcommon.DB_Open(conn, False, "", "")
        End Sub
    End Class

    Public Class classcalibwavelen
        Public wavelength As Integer
        Public current_zero_const As Double = 0
        Public current_zero_date As Date = Date.MinValue
        Public current_zero_user As String = ""
        Public current_span_const As Double = 1
        Public current_span_date As Date = Date.MinValue
        Public current_span_user As String = ""
        Public previous_span_const As Double = 1
        Public previous_span_date As Date = Date.MinValue
        Public previous_span_user As String = ""
        Public factory_zero_const As Double = 0
        Public factory_span_const As Double = 1
        ''' <summary>
        ''' Value of the span standard in degrees at 20 degC; 0 while it has not been set.
        ''' </summary>
        Public span_target As Double = 0
        ''' <summary>
        ''' Days after a span until the next one is due.
        ''' </summary>
        Public span_interval As Integer = 365

        Public Sub New(ByVal nm As Integer)
            wavelength = nm
        End Sub

        ''' <summary>
        ''' Date and time of the zero in the instrument's date format, "-" when never zeroed.
        ''' </summary>
        Public ReadOnly Property current_zero_date_regional() As String
            Get
                Return regional(current_zero_date)
            End Get
        End Property

        Public ReadOnly Property current_span_date_regional() As String
            Get
                Return regional(current_span_date)
            End Get
        End Property

        Private Shared Function regional(ByVal d As Date) As String
            If d = Date.MinValue Then Return "-"
            Return d.ToString(globals.config.datetime.currentdateformat() & " HH:mm:ss")
        End Function

        ''' <summary>
        ''' True when the wavelength has never been spanned or its span interval has run out.
        ''' </summary>
        Public Function spanoverdue() As Boolean
            Return current_span_date = Date.MinValue OrElse Now > current_span_date.AddDays(span_interval)
        End Function

        ''' <summary>
        ''' Keeps the current span as the previous one before a new span replaces it.
        ''' </summary>
        Public Sub backup()
            previous_span_const = current_span_const
            previous_span_date = current_span_date
            previous_span_user = current_span_user
        End Sub

        ''' <summary>
        ''' A zero reading of phase (degrees) makes the zero constant its negative, so that the
        ''' same reading gives 0 from now on.
        ''' </summary>
        Public Sub setzero(ByVal phase As Double, ByVal user As String)
            current_zero_const = -phase
            current_zero_date = Now
            current_zero_user = user
        End Sub

        ''' <summary>
        ''' A span reading of the standard (reading, in a scale of unitsperdegree units to the
        ''' degree) scales the span constant so that the standard reads span_target. Nothing in the
        ''' program enters the standard's value, so the first span sets span_target to what the
        ''' standard reads then. Refused, and the span kept, when the reading is 0 or more than 5 %
        ''' away from the target (not the standard in the tube).
        ''' </summary>
        Public Function setspan(ByVal reading As Double, ByVal unitsperdegree As Double, ByVal user As String) As Boolean
            If reading = 0 Then Return False
            If span_target = 0 Then span_target = reading / unitsperdegree
            Dim ratio As Double = span_target * unitsperdegree / reading
            If ratio < 0.95 Or ratio > 1.05 Then Return False
            current_span_const *= ratio
            current_span_date = Now
            current_span_user = user
            Return True
        End Function

        Friend Function columns() As String
            Dim names As New List(Of String)
            For Each field As KeyValuePair(Of String, Object) In fields()
                names.Add(field.Key)
            Next
            Return String.Join(",", names.ToArray)
        End Function

        Private Function fields() As List(Of KeyValuePair(Of String, Object))
            Dim f As New List(Of KeyValuePair(Of String, Object))
            f.Add(New KeyValuePair(Of String, Object)("wavelength", wavelength))
            f.Add(New KeyValuePair(Of String, Object)("zeroconst", current_zero_const))
            f.Add(New KeyValuePair(Of String, Object)("zerodate", dbdate(current_zero_date)))
            f.Add(New KeyValuePair(Of String, Object)("zerouser", current_zero_user))
            f.Add(New KeyValuePair(Of String, Object)("spanconst", current_span_const))
            f.Add(New KeyValuePair(Of String, Object)("spandate", dbdate(current_span_date)))
            f.Add(New KeyValuePair(Of String, Object)("spanuser", current_span_user))
            f.Add(New KeyValuePair(Of String, Object)("previousspanconst", previous_span_const))
            f.Add(New KeyValuePair(Of String, Object)("previousspandate", dbdate(previous_span_date)))
            f.Add(New KeyValuePair(Of String, Object)("previousspanuser", previous_span_user))
            f.Add(New KeyValuePair(Of String, Object)("factoryzeroconst", factory_zero_const))
            f.Add(New KeyValuePair(Of String, Object)("factoryspanconst", factory_span_const))
            f.Add(New KeyValuePair(Of String, Object)("spantarget", span_target))
            f.Add(New KeyValuePair(Of String, Object)("spaninterval", span_interval))
            Return f
        End Function

        Private Shared Function dbdate(ByVal d As Date) As Object
            If d = Date.MinValue Then Return DBNull.Value
            Return SQL.FormatDateAsString(d)
        End Function

        Private Shared Function fromdb(ByVal s As String) As Date
            If s = "" Then Return Date.MinValue
            Return Date.Parse(s, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Fills the calibration from a row of columns().
        ''' </summary>
        Friend Sub fromfields(ByVal row() As String)
            wavelength = CInt(CSng(row(0)))
            current_zero_const = CDbl(row(1))
            current_zero_date = fromdb(row(2))
            current_zero_user = row(3)
            current_span_const = CDbl(row(4))
            current_span_date = fromdb(row(5))
            current_span_user = row(6)
            previous_span_const = CDbl(row(7))
            previous_span_date = fromdb(row(8))
            previous_span_user = row(9)
            factory_zero_const = CDbl(row(10))
            factory_span_const = CDbl(row(11))
            span_target = CDbl(row(12))
            span_interval = CInt(row(13))
        End Sub

        ''' <summary>
        ''' Writes the calibration to its row of sensor.sdf over conn (opened there when it is
        ''' not open), adding the row when it is new.
        ''' </summary>
        Public Function save(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand) As Boolean
            Dim f As List(Of KeyValuePair(Of String, Object)) = fields()
            Dim names As New List(Of String)
            Dim sets As New List(Of String)
            Dim marks As New List(Of String)
            Dim args As New List(Of Object)
            Dim affected As Integer
            For n As Integer = 0 To f.Count - 1
                names.Add(f(n).Key)
                marks.Add("@p" & n.ToString)
                If n > 0 Then sets.Add(f(n).Key & "=@p" & n.ToString)
                args.Add(f(n).Value)
            Next
            If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then sqlcommon.DB_Open(conn, True, CALIBDBFILE, CALIBDBPASSWORD)
            save = sqlcommon.Execute(conn, cmd, CALIBDBFILE, CALIBDBPASSWORD, "UPDATE calibration SET " & String.Join(",", sets.ToArray) & " WHERE wavelength=@p0", affected, args.ToArray) AndAlso affected > 0
            If Not save Then
                save = sqlcommon.Execute(conn, cmd, CALIBDBFILE, CALIBDBPASSWORD, "INSERT INTO calibration (" & String.Join(",", names.ToArray) & ") VALUES (" & String.Join(",", marks.ToArray) & ")", affected, args.ToArray)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Count, mean and standard deviation of the results added since the count was last set to 0.
    ''' </summary>
    Public Class classstatresults
        Public count As Integer = 0
        Public mean As Double = 0
        Public stddev As Double = 0
        Private sumsquares As Double = 0

        Public Sub add(ByVal value As Double)
            If count <= 0 Then
                count = 0
                mean = 0
                sumsquares = 0
            End If
            count += 1
            Dim delta As Double = value - mean
            mean += delta / count
            sumsquares += delta * (value - mean)
            stddev = If(count > 1, Math.Sqrt(sumsquares / (count - 1)), 0)
        End Sub
    End Class
End Module
