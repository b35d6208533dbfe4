''' <summary>
''' The shared instances of the program's classes, which every form and class reaches through
''' globals.
''' </summary>
Partial Module globals
    Public config As New classconfig
    Public lang As New classlang
    Public methods As New classmethods
    Public menus As New classmenu
    Public msgpopup As New classmsgpopup
    Public alist As New classalist
    Public numin As New classnumin
    Public alphain As New classalphain
    Public users As New classusers
    Public syslog As New classsyslog
    Public lastloggederror As New classsyslog
    Public instrument As New classinstrument
    Public software As New classsoftware
    Friend statsreadings As stats.classStatsReading
    Friend usagetimers As stats.classUsageTimers
    ''' <summary>
    ''' The method the method editor works on.
    ''' </summary>
    Public methodtoedit As classmethods.classmethod
End Module
