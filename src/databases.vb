''' <summary>
''' The databases under \SDMemory\ADP600\Databases\ that the program reads and writes but that the
''' classes using them never make: their tables, and the rows that those classes only ever update.
''' Each make function makes the file when it is missing and any of its tables the file lacks,
''' leaves what is there as it is, and closes the database again. The power-up loading calls them
''' before the classes load. (STATS.SDF is made by stats itself.)
''' </summary>
Public Module databases

    Public Const INSTRUMENTDB As String = "\SDMemory\ADP600\Databases\instrument.sdf"
    Private Const INSTRUMENTPASSWORD As String = "<database-password>"
    Public Const SYSLOGDB As String = "\SDMemory\ADP600\Databases\syslog.sdf"
    Private Const SYSLOGPASSWORD As String = "<db-password>"
    Public Const SENSORDB As String = "\SDMemory\ADP600\Databases\sensor.sdf"
    Private Const SENSORPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
    Public Const RESULTSDB As String = "\SDMemory\ADP600\Databases\results.sdf"
    Private Const RESULTSPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' The tables of the default database, config.sdf, which SQL.DB_Open() makes: the users and
    ''' user types (the column order is the one classusers reads back with Get_Table) and the config
    ''' table of lookup/value settings.
    ''' </summary>
    Public ReadOnly CONFIGTABLES() As String = { _
        "CREATE TABLE config (lookup nvarchar(50) PRIMARY KEY, value nvarchar(255))", _
        "CREATE TABLE users (i int, name nvarchar(50), actualname nvarchar(100), usertype nvarchar(50), pin nvarchar(50), " & _
            "tagid nvarchar(50), active tinyint, prevpins nvarchar(1000), dob datetime, lastpinchange datetime, " & _
            "failedlogins tinyint, lockedoutinfo nvarchar(255))", _
        "CREATE TABLE usertypes (i int, name nvarchar(50), rights tinyint, approval tinyint, active tinyint)"}

    Private Const INFORMATIONTABLE As String = "CREATE TABLE information (lookup nvarchar(50), value nvarchar(100))"
    Private Const SYSLOGTABLE As String = "CREATE TABLE syslog (i int, type tinyint, datetime datetime, username nvarchar(50), " & _
        "text nvarchar(1000), exported tinyint, comment nvarchar(255))"
    Private Const SENSORCONFIGTABLE As String = "CREATE TABLE config (lookup nvarchar(50) PRIMARY KEY, value nvarchar(255))"
    Private Const FILTERSTABLE As String = "CREATE TABLE filters (wavelength int, title nvarchar(50), position int, steps smallint)"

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

    ''' <summary>
    ''' instrument.sdf with its information table and rows. fresh tells whether it had no serial
    ''' number yet (a new instrument, which then gets its starting identity).
    ''' </summary>
    Public Function makeinstrument(ByRef fresh As Boolean) As Boolean
        Dim value As String = ""
        If Not maketables(INSTRUMENTDB, INSTRUMENTPASSWORD, INFORMATIONTABLE) Then Return False
        SQL.DB_Open(True, INSTRUMENTDB, INSTRUMENTPASSWORD)
        fresh = Not SQL.Get_Text_Generic("value", "information", "lookup='serialno'", value)
        addmissingrows("information", INSTRUMENTTEXTROWS, "")
        addmissingrows("information", INSTRUMENTNUMBERROWS, "0")
        SQL.DB_Open(False, "", "")
        Return True
    End Function

    Public Function makesyslog() As Boolean
        Return maketables(SYSLOGDB, SYSLOGPASSWORD, SYSLOGTABLE)
    End Function

    ''' <summary>
    ''' sensor.sdf: the controller's settings (config) and the filter table.
    ''' </summary>
    Public Function makesensor() As Boolean
        Return maketables(SENSORDB, SENSORPASSWORD, SENSORCONFIGTABLE, FILTERSTABLE)
    End Function

    ''' <summary>
    ''' The default database (SQL.DB_Open() makes it with CONFIGTABLES) with the user setting rows.
    ''' </summary>
    Public Function makeconfig() As Boolean
        If Not SQL.DB_Open() Then Return False
        addmissingrows("config", USERSETTINGROWS, "0")
        SQL.DB_Open(False)
        Return True
    End Function

    ''' <summary>
    ''' results.sdf and its results table, whose columns follow the results of the loaded methods.
    ''' </summary>
    Public Function makeresults() As Boolean
        Dim made As Boolean = SQL.EnsureDatabase(RESULTSDB, RESULTSPASSWORD) AndAlso SQL.DB_Open(True, RESULTSDB, RESULTSPASSWORD)
        ' The columns are worked out only for a new table.
        If made AndAlso Not tableexists("results") Then made = SQL.Create_Table("results", resultscolumns())
        SQL.DB_Open(False, "", "")
        Return made
    End Function

    ''' <summary>
    ''' The column definitions of the results table: the columns classresult.savetodatabase writes
    ''' (output columnsonly, full data), each typed from the value output dataonly gives for it. A
    ''' quoted value is text (datetime and the signature dates are dates), any other a number; i
    ''' is the integer record id. The sample result has all ten scan slots filled so the scan
    ''' times come out as text.
    ''' </summary>
    Private Function resultscolumns() As String
        Dim sample As New classresult(methods.items(methods.selected), New Double(6) {})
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
    ''' Makes the database file when missing and each table ("CREATE TABLE name (...)") it lacks.
    ''' True when all are there afterwards. The database is closed again.
    ''' </summary>
    Private Function maketables(ByVal filename As String, ByVal password As String, ByVal ParamArray createtables() As String) As Boolean
        Dim affected As Integer
        Dim made As Boolean = SQL.EnsureDatabase(filename, password) AndAlso SQL.DB_Open(True, filename, password)
        For Each createtable As String In createtables
            If made AndAlso Not tableexists(createtable.Split(" "c)(2)) Then made = SQL.Run_Statement(createtable, affected)
        Next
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

End Module
