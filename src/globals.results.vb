''' <summary>
''' The scale conversions and number formats of a reading.
''' </summary>
Partial Module globals

    ''' <summary>
    ''' The number format of a reading on its method's scale at the method's resolution.
    ''' </summary>
    Public Function calcdform(ByVal method As classmethods.classmethod, ByVal reading As modpolarimeter.classresult.classreading) As Integer
        Return calcdform(scales.items(scales.findindex(method.scale, True)).dform, method.resol, reading.reading)
    End Function

    ''' <summary>
    ''' An angle in degrees on the scale at scaleindex.
    ''' </summary>
    Public Function rescaleri(ByVal degree As Double, ByVal scaleindex As Integer) As Double
        Return degree * scales.items(scaleindex).consts(0)
    End Function

    ''' <summary>
    ''' The pol factor of a sugar solution of the given dry substance (Brix): the normal weight
    ''' (26 g in 100 ml) over the solution's density at 20 °C, which grows with the Brix.
    ''' </summary>
    Public Function sapurityfactorlookup(ByVal brix As Double) As Double
        Return 0.26 / (1 + 0.003865 * brix + 0.0000137 * brix * brix)
    End Function

End Module
