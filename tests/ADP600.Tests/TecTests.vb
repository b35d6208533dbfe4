Imports Xunit
Imports ADP600

''' <summary>
''' The Peltier controller's probes: platinum resistance, probe constants and the reading history.
''' </summary>
<Collection("database")>
Public Class TecTests

    <Fact>
    Public Sub ProbeResistanceFollowsThePlatinumCurveBothWays()
        ' A fresh calibration object is taken for its default constants, under which 0 °C gives
        ' 100 Ω and 100 °C gives 138.5055 Ω. These are the values of a Pt100 probe.
        Dim pt As New tec.classtecsensorcalib
        Assert.Equal(100.0, tec.convertdegctoohm(0, pt.A, pt.B, pt.C, pt.Ro), 0.000001)
        Assert.Equal(138.5055, tec.convertdegctoohm(100, pt.A, pt.B, pt.C, pt.Ro), 0.0001)
        Assert.Equal(60.2558, tec.convertdegctoohm(-100, pt.A, pt.B, pt.C, pt.Ro), 0.0001)
        ' Each temperature is turned into ohms and back again. The points lie on both sides of
        ' zero, so both branches of the curve must invert to within a millionth of a degree.
        For Each t As Double In New Double() {-50, 20, 37.5}
            Assert.Equal(t, tec.convertohmtodegc(tec.convertdegctoohm(t, pt.A, pt.B, pt.C, pt.Ro), pt.A, pt.B, pt.C, pt.Ro), 0.000001)
        Next
    End Sub

    <Fact>
    Public Sub ACalibratedProbeConstantMovesTheReadingToTheAimAndIsKept()
        ' This is probe 0's own calibration object, so the curve used below matches the one the
        ' controller applies.
        Dim pt As tec.classtecsensorcalib = tec.tecsensorcalib(0)
        ' Inverting the calibration formula gives multiplier = 0.95 + constant × 0.1/40000. So
        ' 20000 gives exactly 1.0, and the scaled reading equals the raw one.
        tec.tempconsts.scalefactor(0) = 20000
        Assert.True(tec.teccontrol.update())
        ' 20000 is the probe as measured.
        Assert.Equal(tec.teccontrol.tempdegcunscaled(0), tec.teccontrol.tempdegc(0), 0.001)

        ' frmMenuServiceCalibrationProbe.calibrateprobe: constant = (R_aim / R_raw - 0.95) / (0.1 / 40000).
        Dim aim As Double = tec.teccontrol.tempdegcunscaled(0) + 0.5
        ' R_aim is the resistance of a temperature 0.5 °C above the current reading. It is divided
        ' by the raw resistance and mapped back to a constant. A ratio of 0.95 gives 0, and 1.05
        ' gives 40000.
        Dim constant As Double = (tec.convertdegctoohm(aim, pt.A, pt.B, pt.C, pt.Ro) / tec.teccontrol.temprt(0) - 0.95) / (0.1 / 40000)
        ' CInt rounds the constant to a whole number. That rounding is why the check below allows
        ' 0.01 °C.
        tec.tempconsts.scalefactor(0) = CInt(constant)
        ' The history count is taken before the update, so the one reading that update adds can be
        ' checked.
        Dim samples As Integer = tec.teccontrol.noofprevioustemps
        Assert.True(tec.teccontrol.update())
        Assert.Equal(0.5, tec.teccontrol.tempdegc(0) - tec.teccontrol.tempdegcunscaled(0), 0.01)
        ' The newest reading heads the history the chart and the stability wait use.
        Assert.Equal(Math.Min(samples + 1, tec.classteccontrol.MAXPREVIOUSTEMPS - 1), tec.teccontrol.noofprevioustemps)
        Assert.Equal(tec.teccontrol.tempdegc(0), tec.teccontrol.previoustemps(0, 0))

        ' The constant is saved and then loaded into a separate instance. The value must come back
        ' from storage, not from memory shared with tempconsts.
        Assert.True(tec.tempconsts.save())
        Dim stored As New tec.classtempconsts
        Assert.True(stored.load())
        Assert.Equal(CInt(constant), stored.scalefactor(0))
    End Sub

End Class
