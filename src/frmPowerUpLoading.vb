''' <summary>
''' The power-up loading step, shown modally by frmBlankScreen_Load once the fonts, language and
''' hardware details are in place. It loads everything the rest of the program reads as already
''' loaded (settings, instrument identity, users, sensor settings, filters, linearisation,
''' calibration, methods, probe constants, service schedule, usage statistics), making the
''' databases and tables a fresh SD card lacks, showing each step as it goes, then closes itself.
''' </summary>
Public Class frmPowerUpLoading

    Private Const NOOFSTEPS As Integer = 13
    Private stepno As Integer
    Private failures As New List(Of String)
    Private headerbitmap As New Bitmap(480, HEADERHEIGHT)

    Private Sub frmPowerUpLoading_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        drawHeader(headerbitmap, "Loading", False, True)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' The loading runs once the form is on the screen, so each step's progress shows. The order
    ''' matters: filters follow the instrument's model, linearisation and calibration follow the
    ''' filters, and the results table is built from a result of the loaded methods.
    ''' </summary>
    Private Sub frmPowerUpLoading_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        stepno = 0
        failures.Clear()

        loadstep("Settings", AddressOf loadsettings)
        loadstep("Instrument", AddressOf loadinstrument)
        loadstep("System log", AddressOf loadsyslog)
        loadstep("Users", AddressOf loadusers)
        loadstep("Sensor settings", AddressOf loadsensor)
        loadstep("Filters", AddressOf loadfilters)
        loadstep("Linearisation", AddressOf loadlinearisation)
        loadstep("Calibration", AddressOf loadcalibration)
        loadstep("Methods", AddressOf loadmethods)
        loadstep("Temperature probes", AddressOf loadprobes)
        loadstep("Service inspection", AddressOf loadmaintenance)
        loadstep("Usage statistics", AddressOf loadstats)
        loadstep("Results", AddressOf loadresults)

        If failures.Count > 0 Then
            msgpopup.showdialog("System Message", "Unable to load:" & vbCrLf & String.Join(vbCrLf, failures.ToArray), "", 9, False, False, False, False, False, True, False, False)
        End If
        ' Setting DialogResult closes the modal form. Under Mono, Shown may run before ShowDialog's
        ' own loop starts, which then drops a result set here, so it is set from that loop.
        Me.BeginInvoke(New MethodInvoker(Sub() Me.DialogResult = Windows.Forms.DialogResult.OK))
    End Sub

    ''' <summary>
    ''' Shows the step, runs it and notes it when it fails or throws. Later steps still run, so
    ''' one bad table does not stop the instrument from starting.
    ''' </summary>
    Private Sub loadstep(ByVal name As String, ByVal work As Func(Of Boolean))
        stepno += 1
        drawprogress(picProgress, picIcon, "Loading", name, stepno.ToString & " of " & NOOFSTEPS.ToString)
        Try
            If Not work() Then failures.Add(name)
        Catch ex As Exception
            failures.Add(name & " (" & ex.Message & ")")
            ' A step that threw may have left its database open.
            SQL.DB_Open(False, "", "")
        End Try
    End Sub

    Private Function loadsettings() As Boolean
        Return config.load()
    End Function

    ''' <summary>
    ''' A new instrument.sdf gets its information rows and the starting identity (initialise);
    ''' then the identity is read back.
    ''' </summary>
    Private Function loadinstrument() As Boolean
        Dim fresh As Boolean

        If Not databases.makeinstrument(fresh) Then Return False
        If fresh Then instrument.initialise()
        Return instrument.load(databases.INSTRUMENTDB) <> 0
    End Function

    Private Function loadsyslog() As Boolean
        Return databases.makesyslog()
    End Function

    ''' <summary>
    ''' A default database without users (a new one) gets the starting users, user types and
    ''' protection settings. Users already there are never replaced.
    ''' </summary>
    Private Function loadusers() As Boolean
        users.loadfromdatabase()
        If users.member.Count = 0 Then
            databases.makeconfig()
            ' initialise applies the low protection preset, which reads the members it then
            ' makes again: a new list is first made at that preset's PIN length.
            users.pinlength = 3
            users.initialisemembers()
            users.initialise()
        End If
        Return users.member.Count > 0
    End Function

    ''' <summary>
    ''' sensor.sdf holds the controller's settings (config) and the filter table; both are read by
    ''' the steps that follow.
    ''' </summary>
    Private Function loadsensor() As Boolean
        Dim made As Boolean = databases.makesensor()
        Return (digipol.load() <> 0) And made
    End Function

    ''' <summary>
    ''' An empty filter table (a new instrument) is filled with the filters of the model.
    ''' </summary>
    Private Function loadfilters() As Boolean
        digipol.filters.load()
        If digipol.filters.items.Count = 0 Then digipol.filters.initialise()
        Return digipol.filters.items.Count > 0
    End Function

    Private Function loadlinearisation() As Boolean
        loadlinearisation = linearisation.load() <> 0
        linearisation.reallocate()
    End Function

    Private Function loadcalibration() As Boolean
        Return optics.newcalib.load()
    End Function

    Private Function loadmethods() As Boolean
        Return methods.load()
    End Function

    Private Function loadprobes() As Boolean
        Return tec.tempconsts.load()
    End Function

    Private Function loadmaintenance() As Boolean
        Return maintenance.serviceinspection.load()
    End Function

    ''' <summary>
    ''' The usage timers make STATS.SDF when it is missing, so they come before the reading
    ''' statistics. A first load that failed is tried once more.
    ''' </summary>
    Private Function loadstats() As Boolean
        If usagetimers Is Nothing Then usagetimers = New stats.classUsageTimers
        If statsreadings Is Nothing Then statsreadings = New stats.classStatsReading
        If Not usagetimers.loadedok Then usagetimers.loadedok = usagetimers.load()
        Return usagetimers.loadedok
    End Function

    ''' <summary>
    ''' Makes results.sdf and its results table when missing, then brings an older table up to the
    ''' current columns.
    ''' </summary>
    Private Function loadresults() As Boolean
        Return databases.makeresults() AndAlso modpolarimeter.result.updatedatabaseifrequired()
    End Function

End Class
