''' <summary>
''' The shared instances of the program's classes, which every form and class reaches through
''' globals.
''' </summary>
Partial Module globals
    Public config As New classconfig
    Public lang As New classlang
End Module
