''' <summary>
''' Stability modes of a method: wait nothing, a number of seconds, or until the probe has been at
''' the set temperature for a number of readings.
''' </summary>
Public Enum STABILITYMODES
    none = 0
    time = 1
    temp = 2
End Enum

''' <summary>
''' The measurement methods (instance globals.methods). They live in the default database
''' (SQL.DB_Open(), config.sdf), table methods, one row per method, numbered by i in list order.
''' items(0) is "normal", the method used while methods are not in use (usemethods = 0), items(1)
''' the default method that new methods start from, then the "zero" and "span" methods that
''' optics.setupzerospanmethods keeps in step with the measuring method, then the user's methods.
''' usemethods and selected are kept in the config table (rows methods_usemethods and
''' methods_selected).
''' </summary>
Public Class classmethods
    Public items As New List(Of classmethod)
    Public selected As Integer = 0
    Public previousselected As Integer = 0
    Public usemethods As Integer = 0

    Friend Const TABLE_COLUMNS As String = "i int PRIMARY KEY, name nvarchar(50), active tinyint, scale nvarchar(50), tc nvarchar(50), " & _
        "settemp float, resol tinyint, stabilitymode tinyint, stabilityparameter tinyint, stabilityvalue float, stabilitynoof smallint, " & _
        "limitparameter_0 tinyint, limitlower_0 float, limitupper_0 float, limitparameter_1 tinyint, limitlower_1 float, limitupper_1 float, " & _
        "limitparameter_2 tinyint, limitlower_2 float, limitupper_2 float, " & _
        "eqconsts_0 float, eqconsts_1 float, eqconsts_2 float, eqconsts_3 float, eqconsts_4 float, eqconsts_5 float, " & _
        "secmode tinyint, secscale nvarchar(50), sectc nvarchar(50), secresol tinyint, resoltemp tinyint, multi float, " & _
        "tubelength float, range smallint, wavelength int, scans smallint"

    Public Function selectedmethod() As classmethod
        Return items(selected)
    End Function

    ''' <summary>
    ''' Index of the method called name, -1 when there is none.
    ''' </summary>
    Public Function findindex(ByVal name As String) As Integer
        For n As Integer = 0 To items.Count - 1
            If items(n).name = name Then Return n
        Next
        Return -1
    End Function

    Public Sub copycontents(ByRef source As classmethod, ByRef dest As classmethod)
        source.copycontents(dest)
    End Sub

    ''' <summary>
    ''' Reads the methods and the selection from the default database. A database without the
    ''' methods table, or with no method in it, gets the starting set (initialise).
    ''' </summary>
    Public Function load() As Boolean
        Dim rows As List(Of String())
        Dim blank As New classmethod
        SQL.DB_Open()
        rows = SQL.Get_Rows("SELECT " & blank.output(classmethod.outputmodes.columnsonly, True, True) & " FROM methods ORDER BY i")
        If rows Is Nothing Then SQL.Create_Table("methods", TABLE_COLUMNS)
        If rows IsNot Nothing AndAlso rows.Count > 0 Then
            items.Clear()
            For Each row As String() In rows
                Dim method As New classmethod
                method.fromfields(row)
                items.Add(method)
            Next
            Dim setting As Object = usemethods
            If classconfig.Load_Config_Item("methods_usemethods", setting, usemethods.ToString) Then usemethods = CInt(setting)
            setting = selected
            If classconfig.Load_Config_Item("methods_selected", setting, selected.ToString) Then selected = CInt(setting)
            If selected < 0 Or selected >= items.Count Then selected = 0
            previousselected = selected
        End If
        SQL.DB_Open(False)

        If rows Is Nothing OrElse rows.Count = 0 Then
            initialise()
        End If
        Return items.Count > 0
    End Function

    ''' <summary>
    ''' Replaces all methods with the starting set and saves it: normal and default (angular, no
    ''' compensation, 589 nm, 100 mm, 20 degC, one scan), zero, span (quartz compensation) and one
    ''' user method "Optical Rotation". Methods are not in use and normal is selected.
    ''' </summary>
    Public Sub initialise()
        items.Clear()
        For Each name As String In New String() {"normal", "default", "zero", "span", "Optical Rotation"}
            Dim method As New classmethod
            method.i = items.Count
            method.name = name
            If name = "span" Then method.tc = tcs.items(2).name
            items.Add(method)
        Next
        usemethods = 0
        selected = 0
        previousselected = 0

        SQL.DB_Open()
        If Not SQL.Delete_All("methods") Then SQL.Create_Table("methods", TABLE_COLUMNS)
        For Each method As classmethod In items
            method.save(True)
        Next
        savesetting("methods_usemethods", usemethods.ToString)
        savesetting("methods_selected", selected.ToString)
        SQL.DB_Open(False)
    End Sub

    Private Sub savesetting(ByVal lookup As String, ByVal value As String)
        Dim affected As Integer
        If Not SQL.Run_Statement("UPDATE config SET value=@p1 WHERE lookup=@p0", affected, lookup, value) OrElse affected = 0 Then
            SQL.Run_Statement("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", affected, lookup, value)
        End If
    End Sub

    ''' <summary>
    ''' A measurement method: scale and temperature compensation (names from scales and tcs),
    ''' resolutions (resol 0..2 = 0.1/0.01/0.001 deg, resoltemp 0..1 = 0.1/0.01 degC), set
    ''' temperature in degC (0 = Peltier off), tube length in mm, filter wavelength in nm, scans,
    ''' multiplier, range 0..6 (-360..-180 up to +180..+360 deg, 3 = -90..+90), the secondary
    ''' reading, the equation constants, up to three limits and the stability wait.
    ''' </summary>
    Public Class classmethod
        Public i As Integer
        Public name As String = ""
        Public active As Byte = 1
        Public scale As String = scales.items(0).name
        Public tc As String = tcs.items(0).name
        Public resol As Byte = 2
        Public resoltemp As Byte = 0
        Public settemp As Single = 20
        Public tubelength As Single = 100
        Public wavelength As Integer = 589
        Public scans As Short = 1
        Public multi As Single = 1
        Public range As Short = 3
        Public secmode As Byte = 0
        Public secscale As String = scales.items(0).name
        Public sectc As String = tcs.items(0).name
        Public secresol As Byte = 2
        Public eqconsts(5) As Double
        Public limits As New classlimits
        Public stability As New classstability
        Public picture As Bitmap

        Public Enum outputmodes
            columnsonly = 0
            dataonly = 1
        End Enum

        ''' <summary>
        ''' The tube length (mm) in decimetres.
        ''' </summary>
        Public ReadOnly Property tubelengthdm() As Single
            Get
                Return tubelength / 100
            End Get
        End Property

        ''' <summary>
        ''' Equation number of the method's scale (100 angular, 1 sugar, 102 ... see scales).
        ''' </summary>
        Public Function scaleequation() As Integer
            Return scales.items(scales.findindex(scale, True)).equation
        End Function

        ''' <summary>
        ''' Number format of temperatures at the method's temperature resolution: "0.0" or "0.00".
        ''' </summary>
        Public Function resoltempstring() As String
            Return "0." & New String("0"c, 1 + resoltemp)
        End Function

        ''' <summary>
        ''' The range as plain text for exports, "-" where the scale has no range (only the angular
        ''' equation 100 uses it).
        ''' </summary>
        Public Function rangebasicstring() As String
            Dim ranges() As String = {"-360 to -180", "-270 to -90", "-180 to 0", "-90 to +90", "0 to +180", "+90 to +270", "+180 to +360"}
            If scaleequation() <> 100 OrElse range < 0 OrElse range > 6 Then Return "-"
            Return ranges(range)
        End Function

        ''' <summary>
        ''' The limits as "parameter lower..upper" joined by separator.
        ''' </summary>
        Public Function limitssummary(ByVal separator As String) As String
            Dim parts As New List(Of String)
            For Each limit As classlimits.classlimititem In limits.items
                parts.Add(lang.values(36 + CInt(limit.parameter)) & " " & limit.lower.ToString & ".." & limit.upper.ToString)
            Next
            Return String.Join(separator, parts.ToArray)
        End Function

        ''' <summary>
        ''' The stability wait as text: the mode, and with values the seconds, or the tolerance and
        ''' the number of readings ("temperature 0.1/2").
        ''' </summary>
        Public Function stabilitysummary(ByVal withvalues As Boolean) As String
            Dim summary As String = lang.values(41 + stability.mode)
            If withvalues Then
                If stability.mode = STABILITYMODES.time Then
                    summary &= " " & stability.value.ToString
                ElseIf stability.mode = STABILITYMODES.temp Then
                    summary &= " " & stability.value.ToString & "/" & stability.noof.ToString
                End If
            End If
            Return summary
        End Function

        ''' <summary>
        ''' Loads the method's picture \SDMemory\ADP600\Pictures\Methods\name.png (Nothing when
        ''' there is none). Without reload a picture already loaded is kept.
        ''' </summary>
        Public Sub loadpicture(ByVal reload As Boolean)
            If picture IsNot Nothing AndAlso Not reload Then Exit Sub
            Dim filename As String = "\SDMemory\ADP600\Pictures\Methods\" & name & ".png"
            picture = Nothing
            If IO.File.Exists(filename) Then
                Using fs As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
                    picture = New Bitmap(fs)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The columns, or the values as an SQL values list, in the order the results table and
        ''' classresult.fromstring keep them: all of them with fulldata, else name, scale, tc,
        ''' resoltemp, wavelength, tubelength and scans; includeindex puts i first.
        ''' </summary>
        Public Function output(ByVal outputmode As outputmodes, ByVal fulldata As Boolean, Optional ByVal includeindex As Boolean = False) As String
            Dim parts As New List(Of String)
            For Each field As KeyValuePair(Of String, Object) In fields(fulldata, includeindex)
                If outputmode = outputmodes.columnsonly Then
                    parts.Add(field.Key)
                ElseIf TypeOf field.Value Is String Then
                    parts.Add("'" & SQL.FormatString(CStr(field.Value)) & "'")
                Else
                    parts.Add(Convert.ToString(field.Value, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            Return String.Join(",", parts.ToArray)
        End Function

        Private Function fields(ByVal fulldata As Boolean, ByVal includeindex As Boolean) As List(Of KeyValuePair(Of String, Object))
            Dim f As New List(Of KeyValuePair(Of String, Object))
            If includeindex Then f.Add(New KeyValuePair(Of String, Object)("i", i))
            f.Add(New KeyValuePair(Of String, Object)("name", name))
            If fulldata Then
                f.Add(New KeyValuePair(Of String, Object)("active", active))
                f.Add(New KeyValuePair(Of String, Object)("scale", scale))
                f.Add(New KeyValuePair(Of String, Object)("tc", tc))
                f.Add(New KeyValuePair(Of String, Object)("settemp", settemp))
                f.Add(New KeyValuePair(Of String, Object)("resol", resol))
                f.Add(New KeyValuePair(Of String, Object)("stabilitymode", stability.mode))
                f.Add(New KeyValuePair(Of String, Object)("stabilityparameter", stability.parameter))
                f.Add(New KeyValuePair(Of String, Object)("stabilityvalue", stability.value))
                f.Add(New KeyValuePair(Of String, Object)("stabilitynoof", stability.noof))
                For n As Integer = 0 To 2
                    Dim limit As New classlimits.classlimititem
                    If n < limits.items.Count Then limit = limits.items(n)
                    f.Add(New KeyValuePair(Of String, Object)("limitparameter_" & n.ToString, CInt(limit.parameter)))
                    f.Add(New KeyValuePair(Of String, Object)("limitlower_" & n.ToString, limit.lower))
                    f.Add(New KeyValuePair(Of String, Object)("limitupper_" & n.ToString, limit.upper))
                Next
                For n As Integer = 0 To 5
                    f.Add(New KeyValuePair(Of String, Object)("eqconsts_" & n.ToString, eqconsts(n)))
                Next
                f.Add(New KeyValuePair(Of String, Object)("secmode", secmode))
                f.Add(New KeyValuePair(Of String, Object)("secscale", secscale))
                f.Add(New KeyValuePair(Of String, Object)("sectc", sectc))
                f.Add(New KeyValuePair(Of String, Object)("secresol", secresol))
                f.Add(New KeyValuePair(Of String, Object)("resoltemp", resoltemp))
                f.Add(New KeyValuePair(Of String, Object)("multi", multi))
                f.Add(New KeyValuePair(Of String, Object)("tubelength", tubelength))
                f.Add(New KeyValuePair(Of String, Object)("range", range))
                f.Add(New KeyValuePair(Of String, Object)("wavelength", wavelength))
                f.Add(New KeyValuePair(Of String, Object)("scans", scans))
            Else
                f.Add(New KeyValuePair(Of String, Object)("scale", scale))
                f.Add(New KeyValuePair(Of String, Object)("tc", tc))
                f.Add(New KeyValuePair(Of String, Object)("resoltemp", resoltemp))
                f.Add(New KeyValuePair(Of String, Object)("wavelength", wavelength))
                f.Add(New KeyValuePair(Of String, Object)("tubelength", tubelength))
                f.Add(New KeyValuePair(Of String, Object)("scans", scans))
            End If
            Return f
        End Function

        ''' <summary>
        ''' Fills the method from one row of output(columnsonly, True, True).
        ''' </summary>
        Friend Sub fromfields(ByVal row() As String)
            Dim n As Integer = 0
            i = CInt(row(n)) : n += 1
            name = row(n) : n += 1
            active = CByte(row(n)) : n += 1
            scale = row(n) : n += 1
            tc = row(n) : n += 1
            settemp = CSng(row(n)) : n += 1
            resol = CByte(row(n)) : n += 1
            stability.mode = CInt(row(n)) : n += 1
            stability.parameter = CInt(row(n)) : n += 1
            stability.value = CDbl(row(n)) : n += 1
            stability.noof = CInt(row(n)) : n += 1
            limits.items.Clear()
            For l As Integer = 0 To 2
                Dim limit As New classlimits.classlimititem
                limit.parameter = CInt(row(n))
                limit.lower = CDbl(row(n + 1))
                limit.upper = CDbl(row(n + 2))
                n += 3
                If limit.parameter <> classlimits.parameters.notset Then limits.items.Add(limit)
            Next
            For e As Integer = 0 To 5
                eqconsts(e) = CDbl(row(n)) : n += 1
            Next
            secmode = CByte(row(n)) : n += 1
            secscale = row(n) : n += 1
            sectc = row(n) : n += 1
            secresol = CByte(row(n)) : n += 1
            resoltemp = CByte(row(n)) : n += 1
            multi = CSng(row(n)) : n += 1
            tubelength = CSng(row(n)) : n += 1
            range = CShort(row(n)) : n += 1
            wavelength = CInt(row(n)) : n += 1
            scans = CShort(row(n))
        End Sub

        ''' <summary>
        ''' Writes the method to its row (i) of the methods table, adding the row when it is new.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            Dim f As List(Of KeyValuePair(Of String, Object)) = fields(True, True)
            Dim columns As New List(Of String)
            Dim sets As New List(Of String)
            Dim marks As New List(Of String)
            Dim args As New List(Of Object)
            Dim affected As Integer
            For n As Integer = 0 To f.Count - 1
                columns.Add(f(n).Key)
                marks.Add("@p" & n.ToString)
                If n > 0 Then sets.Add(f(n).Key & "=@p" & n.ToString)
                args.Add(f(n).Value)
            Next
            SQL.DB_Open()
            save = SQL.Run_Statement("UPDATE methods SET " & String.Join(",", sets.ToArray) & " WHERE i=@p0", affected, args.ToArray) AndAlso affected > 0
            If Not save Then
                save = SQL.Run_Statement("INSERT INTO methods (" & String.Join(",", columns.ToArray) & ") VALUES (" & String.Join(",", marks.ToArray) & ")", affected, args.ToArray)
            End If
            If Not keepdbopen Then SQL.DB_Open(False)
        End Function

        Public Sub copycontents(ByRef dest As classmethod)
            dest.i = i
            dest.name = name
            dest.active = active
            dest.scale = scale
            dest.tc = tc
            dest.resol = resol
            dest.resoltemp = resoltemp
            dest.settemp = settemp
            dest.tubelength = tubelength
            dest.wavelength = wavelength
            dest.scans = scans
            dest.multi = multi
            dest.range = range
            dest.secmode = secmode
            dest.secscale = secscale
            dest.sectc = sectc
            dest.secresol = secresol
            For n As Integer = 0 To 5
                dest.eqconsts(n) = eqconsts(n)
            Next
            dest.limits.items.Clear()
            For Each limit As classlimits.classlimititem In limits.items
                Dim copy As New classlimits.classlimititem
                copy.parameter = limit.parameter
                copy.lower = limit.lower
                copy.upper = limit.upper
                dest.limits.items.Add(copy)
            Next
            dest.stability.mode = stability.mode
            dest.stability.value = stability.value
            dest.stability.parameter = stability.parameter
            dest.stability.noof = stability.noof
            dest.picture = picture
        End Sub

        ''' <summary>
        ''' True when any setting differs from comparedto; a new name or a change of active only
        ''' counts unless it is to be ignored.
        ''' </summary>
        Public Function different(ByRef comparedto As classmethod, Optional ByVal ignorenamechange As Boolean = False, Optional ByVal ignoreactivechange As Boolean = False) As Boolean
            If Not ignorenamechange AndAlso name <> comparedto.name Then Return True
            If Not ignoreactivechange AndAlso active <> comparedto.active Then Return True
            If scale <> comparedto.scale Or tc <> comparedto.tc Or resol <> comparedto.resol Or resoltemp <> comparedto.resoltemp Then Return True
            If settemp <> comparedto.settemp Or tubelength <> comparedto.tubelength Or wavelength <> comparedto.wavelength Or scans <> comparedto.scans Then Return True
            If multi <> comparedto.multi Or range <> comparedto.range Then Return True
            If secmode <> comparedto.secmode Or secscale <> comparedto.secscale Or sectc <> comparedto.sectc Or secresol <> comparedto.secresol Then Return True
            For n As Integer = 0 To 5
                If eqconsts(n) <> comparedto.eqconsts(n) Then Return True
            Next
            If limits.items.Count <> comparedto.limits.items.Count Then Return True
            For n As Integer = 0 To limits.items.Count - 1
                If limits.items(n).parameter <> comparedto.limits.items(n).parameter Or limits.items(n).lower <> comparedto.limits.items(n).lower Or _
                   limits.items(n).upper <> comparedto.limits.items(n).upper Then Return True
            Next
            Return stability.mode <> comparedto.stability.mode Or stability.value <> comparedto.stability.value Or _
                   stability.parameter <> comparedto.stability.parameter Or stability.noof <> comparedto.stability.noof
        End Function

        ''' <summary>
        ''' Limits on a result: the averaged reading, probe temperature or quality (od) must lie in
        ''' lower..upper. notset marks an empty limit slot in the database.
        ''' </summary>
        Public Class classlimits
            Public items As New List(Of classlimititem)

            Public Enum parameters
                reading = 0
                temp = 1
                quality = 2
                notset = 3
            End Enum

            Public Class classlimititem
                Public parameter As parameters = parameters.notset
                Public lower As Double
                Public upper As Double
            End Class
        End Class

        ''' <summary>
        ''' What the full read waits for before measuring (mode, see STABILITYMODES): value is the
        ''' seconds, or the degC tolerance within which noof probe readings must lie.
        ''' </summary>
        Public Class classstability
            Public mode As Integer = STABILITYMODES.none
            Public value As Double = 0
            Public parameter As Integer = 0
            Public noof As Integer = 2

            ''' <summary>
            ''' The mode as the stability menu lists it.
            ''' </summary>
            Public Function modeString() As String
                Dim names() As String = {lang.values(127), lang.values(128), lang.values(44)}
                If mode < 0 Or mode > 2 Then Return ""
                Return names(mode)
            End Function
        End Class
    End Class
End Class

''' <summary>
''' The scales a method can read in. dform is the number format at the coarsest resolution (bits
''' 4-6 decimal places, bits 0-3 the digits the reading's field has room for; see calcdform).
''' equation picks the calculation in classreading.calcreading: 100 angle (with range and
''' multiplier), 1 a plain rescale, 102 specific rotation from the concentration, 103
''' concentration from the specific rotation, 104 purity from the Brix. consts(0) converts degrees
''' to the scale's unit (for 104 to degZ, which the purity works from), consts(2) is the purity's
''' normal sugar weight in mg per 100 ml.
''' </summary>
Public Class scales
    Public Shared items As New List(Of classscaleitem)(New classscaleitem() { _
        New classscaleitem("angular (°a)", "A", &H16, 100, New Double() {1, 0, 0}), _
        New classscaleitem("sugar (°Z)", "Z", &H16, 1, New Double() {100 / 34.626, 0, 0}), _
        New classscaleitem("specific rotation", "SR", &H17, 102, New Double() {1, 0, 0}), _
        New classscaleitem("concentration", "C", &H16, 103, New Double() {1, 0, 0}), _
        New classscaleitem("purity", "P", &H16, 104, New Double() {100 / 34.626, 0, 26000})})

    ''' <summary>
    ''' Index of the scale called name; -1 when there is none, or 0 (angular) with firstifnotfound.
    ''' </summary>
    Public Shared Function findindex(ByVal name As String, Optional ByVal firstifnotfound As Boolean = False) As Integer
        For n As Integer = 0 To items.Count - 1
            If items(n).name = name Then Return n
        Next
        Return If(firstifnotfound, 0, -1)
    End Function

    ''' <summary>
    ''' The short id of the scale called name ("" when there is none).
    ''' </summary>
    Public Shared Function returnid(ByVal name As String) As String
        Dim index As Integer = findindex(name)
        Return If(index < 0, "", items(index).id)
    End Function

    Public Class classscaleitem
        Public name As String
        Public id As String
        Public dform As Integer
        Public equation As Integer
        Public consts() As Double

        Public Sub New(ByVal _name As String, ByVal _id As String, ByVal _dform As Integer, ByVal _equation As Integer, ByVal _consts() As Double)
            name = _name
            id = _id
            dform = _dform
            equation = _equation
            consts = _consts
        End Sub
    End Class
End Class

''' <summary>
''' The temperature compensations. none, sugar and quartz are worked out by classworkingdata
''' (sugar and quartz per wavelength); any other entry divides by 1 + consts(0) x (T - 20).
''' </summary>
Public Class tcs
    Public Shared items As New List(Of classtcitem)(New classtcitem() { _
        New classtcitem("none", "N", 0), _
        New classtcitem("sugar", "S", 0), _
        New classtcitem("quartz", "Q", 0)})

    ''' <summary>
    ''' Index of the compensation called name, 0 (none) when there is none.
    ''' </summary>
    Public Shared Function findindex(ByVal name As String) As Integer
        For n As Integer = 0 To items.Count - 1
            If items(n).name = name Then Return n
        Next
        Return 0
    End Function

    Public Shared Function returnid(ByVal name As String) As String
        Return items(findindex(name)).id
    End Function

    Public Class classtcitem
        Public name As String
        Public id As String
        Public consts() As Double

        Public Sub New(ByVal _name As String, ByVal _id As String, ByVal coefficient As Double)
            name = _name
            id = _id
            consts = New Double() {coefficient}
        End Sub
    End Class
End Class
