''' <summary>
''' Icon numbers of the button icons that drawiconbutton draws. The numbers are the ones the
''' popups also take as literals (25 tick, 26 cross, 27 retry, 6 reset), so both ways give the same
''' icon.
''' </summary>
Public Class classkeyrefs

    Public Enum enumicons As Integer
        none = 0
        reset = 6
        home = 14
        listitem = 17
        add = 21
        quit = 23
        tick = 25
        cross = 26
        retry = 27
    End Enum

End Class
