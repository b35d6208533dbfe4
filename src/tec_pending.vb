''' <summary>
''' The part of tec that needs the instrument settings (classinstrument). Left out of the build
''' until classinstrument comes in.
''' </summary>
Partial Public Module tec

    ''' <summary>
    ''' True while the Peltier is on and the prism probe is within the instrument's Peltier
    ''' accuracy of the set temperature.
    ''' </summary>
    Public Function intick() As Boolean
        Return teccontrol.enabled AndAlso teccontrol.communicating AndAlso _
               Math.Abs(teccontrol.tempdegc(0) - teccontrol.setpoint) <= instrument.peltieraccuracylimit
    End Function

End Module
