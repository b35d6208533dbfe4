''' <summary>
''' The power-up loading step, shown modally by frmBlankScreen_Load once the fonts, language and
''' hardware details are in place. It loads everything the rest of the program reads as already
''' loaded (settings, instrument identity, users, sensor settings, filters, linearisation,
''' calibration, methods, probe constants, service schedule, usage statistics), making the
''' databases and tables a fresh SD card lacks, showing each step as it goes, then closes itself.
''' </summary>
Public Class frmPowerUpLoading

    Private Const INSTRUMENTDB As String = "\SDMemory\ADP600\Databases\instrument.sdf"
    Private Const INSTRUMENTPASSWORD As String = "<database-password>"
    Private Const SYSLOGDB As String = "\SDMemory\ADP600\Databases\syslog.sdf"
    Private Const SYSLOGPASSWORD As String = "<db-password>"
    Private Const SENSORDB As String = "\SDMemory\ADP600\Databases\sensor.sdf"
    Private Const SENSORPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
    Private Const RESULTSDB As String = "\SDMemory\ADP600\Databases\results.sdf"
    Private Const RESULTSPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' The rows of instrument.sdf's information table that classinstrument reads and saves (save
    ''' only updates rows, so they must be there). Texts start empty, numbers at 0.
    ''' </summary>
    Private ReadOnly INSTRUMENTTEXTROWS() As String = {"serialno", "model", "ftdipolserialno", "ftditecserialno", "ftdirfidserialno"}
    Private ReadOnly INSTRUMENTNUMBERROWS() As String = {"maxresol", "cfrenabled", "disabledkeypad", "useunscaledrange", "modlist_count"}

    ''' <summary>
    ''' The user settings classusers.savesettingtodatabase writes into the default database's
    ''' config table. It only updates rows, so a new database gets them before users.initialise.
    ''' </summary>
    Private ReadOnly USERSETTINGROWS() As String = {"users_protectionlevel", "users_selectiontype", "users_pinlength", "users_maxage", _
        "users_rememberlastuser", "users_prohibitrecycling", "users_userlockout", "users_fastchange", "users_pinresetonly", _
        "users_keeploggedin", "users_netauthserverdomain", "users_netauthserverip", "users_netauthsharedpass"}

    Private Const NOOFSTEPS As Integer = 13
    Private stepno As Integer
    Private failures As New List(Of String)
    Private headerbitmap As New Bitmap(480, 78)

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
        ' Setting DialogResult closes the modal form.
        Me.DialogResult = Windows.Forms.DialogResult.OK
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
        Dim value As String = ""
        Dim fresh As Boolean

        If Not ensuretable(INSTRUMENTDB, INSTRUMENTPASSWORD, "information", "lookup nvarchar(50), value nvarchar(100)") Then Return False
        SQL.DB_Open(True, INSTRUMENTDB, INSTRUMENTPASSWORD)
        fresh = Not SQL.Get_Text_Generic("value", "information", "lookup='serialno'", value)
        addmissingrows("information", INSTRUMENTTEXTROWS, "")
        addmissingrows("information", INSTRUMENTNUMBERROWS, "0")
        SQL.DB_Open(False, "", "")

        If fresh Then instrument.initialise()
        Return instrument.load(INSTRUMENTDB) <> 0
    End Function

    Private Function loadsyslog() As Boolean
        Return ensuretable(SYSLOGDB, SYSLOGPASSWORD, "syslog", "i int, type tinyint, datetime datetime, username nvarchar(50), text nvarchar(1000), exported tinyint, comment nvarchar(255)")
    End Function

    ''' <summary>
    ''' A default database without users (a new one) gets the starting users, user types and
    ''' protection settings. Users already there are never replaced.
    ''' </summary>
    Private Function loadusers() As Boolean
        users.loadfromdatabase()
        If users.member.Count = 0 Then
            SQL.DB_Open()
            addmissingrows("config", USERSETTINGROWS, "0")
            SQL.DB_Open(False)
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
        Dim made As Boolean = ensuretable(SENSORDB, SENSORPASSWORD, "config", "lookup nvarchar(50) PRIMARY KEY, value nvarchar(255)")
        made = ensuretable(SENSORDB, SENSORPASSWORD, "filters", "wavelength int, title nvarchar(50), position int, steps smallint") And made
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
        Return linearisation.load() <> 0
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
    ''' statistics. On a new file their first load only adds the rows, so it is read once more.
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
        Dim made As Boolean = SQL.EnsureDatabase(RESULTSDB, RESULTSPASSWORD) AndAlso SQL.DB_Open(True, RESULTSDB, RESULTSPASSWORD)
        If made AndAlso Not tableexists("results") Then made = SQL.Create_Table("results", resultscolumns())
        SQL.DB_Open(False, "", "")
        Return made AndAlso modpolarimeter.result.updatedatabaseifrequired()
    End Function

    ''' <summary>
    ''' The column definitions of the results table: the columns classresult.savetodatabase writes
    ''' (output columnsonly, full data), each typed from the value output dataonly gives for it. A
    ''' quoted value is text (datetime and the signature dates are dates), any other a number; i
    ''' is the integer record id. The sample result has all ten scan slots filled so the scan
    ''' times come out as text.
    ''' </summary>
    Private Function resultscolumns() As String
        Dim sample As New classresult(methods.items(CInt(methods.selected)), New Double(6) {})
        For k As Integer = 0 To 9
            sample.source.Add(New classresult.classreading)
        Next
        Dim names() As String = sample.output(classresult.outputmodes.columnsonly, True, True).Split(","c)
        Dim values As List(Of String) = splitvalues(sample.output(classresult.outputmodes.dataonly, True, True))
        Dim columns As New List(Of String)
        Dim coltype As String

        For n As Integer = 0 To names.Length - 1
            coltype = "float"
            If names(n) = "i" Then
                coltype = "int"
            ElseIf n < values.Count AndAlso values(n).StartsWith("'") Then
                If names(n) = "datetime" Or (names(n).EndsWith("date") And names(n) <> "date") Then
                    coltype = "datetime"
                Else
                    coltype = "nvarchar(255)"
                End If
            End If
            columns.Add(names(n) & " " & coltype)
        Next
        Return String.Join(", ", columns.ToArray)
    End Function

    ''' <summary>
    ''' Splits an SQL values list at the commas outside quoted texts. "1,'a,b',2" gives 1, 'a,b'
    ''' and 2; a doubled quote inside a text toggles twice and so stays inside.
    ''' </summary>
    Private Function splitvalues(ByVal text As String) As List(Of String)
        Dim values As New List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim quoted As Boolean = False
        For Each c As Char In text
            If c = "'"c Then quoted = Not quoted
            If c = ","c And Not quoted Then
                values.Add(current.ToString)
                current.Length = 0
            Else
                current.Append(c)
            End If
        Next
        values.Add(current.ToString)
        Return values
    End Function

    ''' <summary>
    ''' Makes the database file when missing and the table in it when missing. True when both are
    ''' there afterwards. The database is closed again.
    ''' </summary>
    Private Function ensuretable(ByVal filename As String, ByVal password As String, ByVal table As String, ByVal columns As String) As Boolean
        Dim made As Boolean = SQL.EnsureDatabase(filename, password) AndAlso SQL.DB_Open(True, filename, password)
        If made AndAlso Not tableexists(table) Then made = SQL.Create_Table(table, columns)
        SQL.DB_Open(False, "", "")
        Return made
    End Function

    ''' <summary>
    ''' True when the database open on SQL has the table (a query of it, returning no rows,
    ''' succeeds).
    ''' </summary>
    Private Function tableexists(ByVal table As String) As Boolean
        Dim data(,) As String = Nothing
        Dim columns, rows As Integer
        Return SQL.Get_Table(table, data, columns, rows, "", "*", "1=0")
    End Function

    ''' <summary>
    ''' Adds a (lookup, value) row for each lookup the table of the database open on SQL lacks.
    ''' </summary>
    Private Sub addmissingrows(ByVal table As String, ByVal lookups() As String, ByVal value As String)
        Dim stored As String = ""
        For Each lookup As String In lookups
            If Not SQL.Get_Text_Generic("value", table, "lookup='" & lookup & "'", stored) Then
                SQL.Add_To_Table(table, "lookup,value", "'" & lookup & "','" & value & "'")
            End If
        Next
    End Sub

End Class
