Imports System.Data.SqlServerCe

''' <summary>
''' The part of optics that works on results (modpolarimeter's classresult and the module-level
''' result of the full read). Left out of the build until modpolarimeter comes in.
''' </summary>
Partial Public Module optics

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

End Module
