Imports System.Data.SqlServerCe
Imports Xunit
Imports ADP600

''' <summary>
''' Zero and span calibrations per filter in the calibration database sensor.sdf.
''' </summary>
<Collection("database")>
Public Class OpticsTests

    Private Const SENSORDB As String = "\SDMemory\ADP600\Databases\sensor.sdf"

    Private Shared Sub SetFilters(ByVal ParamArray wavelengths() As Integer)
        SQL.EnsureDatabase(SENSORDB, "", "CREATE TABLE config (lookup nvarchar(50) PRIMARY KEY, value nvarchar(255))")
        SQL.DB_Open(True, SENSORDB, "")
        If Not SQL.Delete_All("filters") Then SQL.Create_Table("filters", "wavelength float, title nvarchar(20), position int, steps smallint")
        SQL.Delete_All("calibration")
        For n As Integer = 0 To wavelengths.Length - 1
            SQL.Add_To_Table("filters", "wavelength,title,position,steps", wavelengths(n) & ",'" & wavelengths(n) & "nm'," & n & ",400")
        Next
        SQL.DB_Open(False)
    End Sub

    <Fact>
    Public Sub AZeroAndASpanOfTheStandardAreKeptPerFilter()
        SetFilters(589, 546)
        Dim calib As New optics.classnewcalib
        Assert.True(calib.load())
        ' One per filter, and a slot left empty for a wavelength that has no filter.
        Assert.Equal(3, calib.wavelength.Length)
        Assert.Null(calib.wavelength(2))
        Dim c589 As optics.classcalibwavelen = calib.returncalibwavelen(589)
        Assert.Same(calib.wavelength(0), c589)
        Assert.True(c589.spanoverdue())

        ' A zero reading of 0.25 deg makes that phase read 0 from then on.
        c589.setzero(0.25, "calibrator")
        Assert.Equal(-0.25, c589.current_zero_const)
        ' The standard (17.40 deg) reads 17.45: the span constant scales by 17.40 / 17.45.
        c589.span_target = 17.4
        c589.backup()
        Assert.True(c589.setspan(17.45, 1, "calibrator"))
        Assert.Equal(17.4 / 17.45, c589.current_span_const, 9)
        ' A tube that reads 10 % away is not the standard: refused, the span stays.
        Assert.False(c589.setspan(19.2, 1, "calibrator"))
        Dim conn As SqlCeConnection = Nothing
        Dim cmd As SqlCeCommand = Nothing
        Assert.True(c589.save(conn, cmd))
        conn.Close()

        Dim reloaded As New optics.classnewcalib
        Assert.True(reloaded.load())
        Dim back As optics.classcalibwavelen = reloaded.returncalibwavelen(589)
        Assert.Equal(-0.25, back.current_zero_const)
        Assert.Equal(17.4 / 17.45, back.current_span_const, 9)
        Assert.Equal(1.0, back.previous_span_const)
        Assert.Equal("calibrator", back.current_span_user)
        Assert.False(back.spanoverdue())
        ' 546 nm has never been spanned.
        Assert.False(reloaded.allcalibrated)
    End Sub

    <Fact>
    Public Sub AReallocationKeepsTheLinearisationStoredInTheLastSlot()
        instrument.model = "ADP620"
        digipol.filters.initialise()
        linearisation.initialise()
        linearisation.wavelengths(1).wavelength = 0
        linearisation.wavelengths(7).wavelength = digipol.filters.items(1).wavelength
        linearisation.wavelengths(7).points.Clear()
        linearisation.wavelengths(7).points.Add(New classlinearisation.classlinwavelen.classlinearistionpoint(90, 0.5))
        linearisation.reallocate()
        Assert.Equal(0.5!, linearisation.wavelengths(1).points.Single().correction)
    End Sub

End Class
