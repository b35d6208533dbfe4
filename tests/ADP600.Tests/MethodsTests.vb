Imports Xunit
Imports ADP600

''' <summary>
''' The measurement methods in the default database, and the rules the method editor relies on.
''' Same collection as the other database tests: all use SQL's one shared connection.
''' </summary>
<Collection("database")>
Public Class MethodsTests

    <Fact>
    Public Sub AnEmptyDatabaseGetsTheStartingMethodsThatThePackingPresetChecks()
        SQL.DB_Open()
        SQL.Delete_All("methods")
        SQL.DB_Open(False)
        Dim methods As New classmethods
        Assert.True(methods.load())
        ' frmmenuservicesettings.checkpresetsetup reads method 0 as angular, no compensation,
        ' 589 nm, one scan at 20 degC.
        Assert.Equal("angular (°a)", methods.items(0).scale)
        Assert.Equal("none", methods.items(0).tc)
        Assert.Equal(589, methods.items(0).wavelength)
        Assert.Equal(1S, methods.items(0).scans)
        Assert.Equal(20.0F, methods.items(0).settemp)
        Assert.Equal(0, methods.usemethods)
        Assert.Equal(0, methods.selected)
        Assert.Equal("quartz", methods.items(methods.findindex("span")).tc)
        Assert.True(methods.findindex("zero") > 1)

        ' The starting set was stored: loading again gives the same list.
        Dim again As New classmethods
        Assert.True(again.load())
        Assert.Equal(methods.items.ConvertAll(Function(m) m.name), again.items.ConvertAll(Function(m) m.name))
    End Sub

    <Fact>
    Public Sub AnEditedMethodLoadsBackAsItWasSaved()
        Dim methods As New classmethods
        methods.load()
        Dim method As classmethods.classmethod = methods.items(methods.items.Count - 1)
        method.name = "Sucrose 'pure'"
        method.scale = "sugar (°Z)"
        method.tc = "sugar"
        method.settemp = 25
        method.tubelength = 200
        method.wavelength = 546
        method.scans = 5
        method.multi = -2.5
        method.range = 5
        method.resol = 1
        method.resoltemp = 1
        method.eqconsts(3) = 12.3456
        Dim limit As New classmethods.classmethod.classlimits.classlimititem
        limit.parameter = classmethods.classmethod.classlimits.parameters.temp
        limit.lower = 19.9
        limit.upper = 20.1
        method.limits.items.Add(limit)
        method.stability.mode = STABILITYMODES.temp
        method.stability.value = 0.05
        method.stability.noof = 10
        Assert.True(method.save())

        Dim reloaded As New classmethods
        Assert.True(reloaded.load())
        Dim back As classmethods.classmethod = reloaded.items(reloaded.findindex("Sucrose 'pure'"))
        Assert.False(back.different(method))
        Assert.Equal(2.0F, back.tubelengthdm)
        Assert.Equal(classmethods.classmethod.classlimits.parameters.temp, back.limits.items(0).parameter)
        Assert.Equal(10, back.stability.noof)
    End Sub

    <Fact>
    Public Sub ResultColumnsAndValuesLineUpInTheOrderResultsReadThemBack()
        Dim method As New classmethods.classmethod
        method.name = "x"
        Dim limit As New classmethods.classmethod.classlimits.classlimititem
        limit.parameter = classmethods.classmethod.classlimits.parameters.reading
        method.limits.items.Add(limit)
        Dim columns() As String = method.output(classmethods.classmethod.outputmodes.columnsonly, True).Split(","c)
        Dim values() As String = method.output(classmethods.classmethod.outputmodes.dataonly, True).Split(","c)
        ' classresult.fromstring reads 10 settings, 3 limits of 3, 6 constants and 10 more.
        Assert.Equal(35, columns.Length)
        Assert.Equal(columns.Length, values.Length)
        Assert.Equal("'x'", values(0))
        Assert.Equal("scans", columns(34))
        ' An unused limit slot holds notset, which fromstring skips with its two values.
        Assert.Equal(CInt(classmethods.classmethod.classlimits.parameters.notset).ToString, values(Array.IndexOf(columns, "limitparameter_1")))
        ' The short list of a result is method_ and these.
        Assert.Equal("name,scale,tc,resoltemp,wavelength,tubelength,scans", method.output(classmethods.classmethod.outputmodes.columnsonly, False))
    End Sub

    <Fact>
    Public Sub ActivatingAMethodIsNoChangeToItsResultsButANewStabilityIs()
        ' On leaving the method editor, different(backup, False, True) decides whether the result
        ' and statistics made with the old settings are cleared.
        Dim method As New classmethods.classmethod
        Dim backup As New classmethods.classmethod
        method.copycontents(backup)
        method.active = 0
        Assert.False(method.different(backup, False, True))
        method.stability.noof = 3
        Assert.True(method.different(backup, False, True))
    End Sub

    <Fact>
    Public Sub ZeroAndSpanMethodsFollowTheSelectedMethodButKeepTheirCompensation()
        ADP600.methods = New classmethods
        ADP600.methods.load()
        Dim measuring As Integer = ADP600.methods.items.Count - 1
        ADP600.methods.selected = measuring
        ADP600.methods.items(measuring).wavelength = 436
        ADP600.methods.items(measuring).settemp = 30
        ADP600.methods.items(measuring).stability.mode = STABILITYMODES.time
        ADP600.methods.items(measuring).stability.value = 60
        optics.setupzerospanmethods()

        Dim stored As New classmethods
        stored.load()
        For Each name As String In New String() {"zero", "span"}
            Dim method As classmethods.classmethod = stored.items(stored.findindex(name))
            Assert.Equal(436, method.wavelength)
            Assert.Equal(30.0F, method.settemp)
            Assert.Equal(60.0, method.stability.value)
        Next
        Assert.Equal("quartz", stored.items(stored.findindex("span")).tc)
    End Sub

End Class
