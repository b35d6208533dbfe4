Option Strict Off
Option Explicit On

Imports System.Data.SqlServerCe

Module stats

    'classic database file
    Const STATSDBFILENAME As String = "STATS.SDF"
    Const STATSDBPASSWORD As String = "<stats-db-password>"

    ''' <summary>
    ''' Shared by every classUsageTimers instance. save checks its state so it never writes while
    ''' the connection is open.
    ''' </summary>
    Private stats_SQL_Connection As New SqlCeConnection
    Private stats_SQL_Command As New SqlCeCommand

    Const ENABLED As Boolean = True

    ''' <summary>
    ''' Creates a new classic database type file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createstatstables(ByVal filename As String)

        Dim ceConnectionString As String = "data source = " & filename & ";Password=" & STATSDBPASSWORD & ";"

        'if the file does not exist
        If Not System.IO.File.Exists(filename) Then
            'create the database
            Dim ceEngine As New SqlCeEngine(ceConnectionString)
            ' Tables are created only for a new file. An existing file is left as it is, apart
            ' from the lifetime table, which addtolifetimetable creates when it is missing.
            ceEngine.CreateDatabase()
            ' The table helpers open the fixed path under \SDMemory rather than filename. Both
            ' callers pass that same path.
            createkeyactivitytable()
            createreadingtable()
            createlifetimereadingtable()
            createusagetable()

        End If

    End Sub

    ''' <summary>
    ''' creates the key activities table if it doesn't exist yet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createkeyactivitytable()

        Dim myConn As New SqlCeConnection
        Dim myCmd As New SqlCeCommand
        Dim sqlFileName As String
        Dim sqlConnectionString As String

        sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
        sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

        myConn = New SqlCeConnection(sqlConnectionString)
        myConn.Open()
        myCmd.Connection = myConn
        myCmd.CommandText = "CREATE TABLE keyactivity (object nvarchar(50), data nvarchar(100));"
        ' CREATE TABLE fails when the table already exists, and that error is ignored.
        Try
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        myConn.Close()

    End Sub

    Private Sub createreadingtable()

        Dim myConn As New SqlCeConnection
        Dim myCmd As New SqlCeCommand
        Dim sqlFileName As String
        Dim sqlConnectionString As String
        Dim i As Integer
        Dim strParam As String

        sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
        sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

        myConn = New SqlCeConnection(sqlConnectionString)
        myConn.Open()
        myCmd.Connection = myConn
        myCmd.CommandText = "CREATE TABLE readings (parameter nvarchar(50), value bigint);"
        Try
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        ' Builds 183 rows: rangelow for -91, range-90 to range+90, then rangehigh for 91. The
        ' format gives a sign and two digits, so -5 becomes range-05. Zero takes the first section
        ' and becomes range+00.
        For i = -91 To 91

            If i = -91 Then
                strParam = "rangelow"
            ElseIf i = 91 Then
                strParam = "rangehigh"
            Else
                strParam = "range" & i.ToString("+00;-00")
            End If
            myCmd.CommandText = "INSERT INTO readings (parameter,value) VALUES ('" & strParam & "',0)"
            Try
                myCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

        Next

        myConn.Close()

    End Sub

    ''' <summary>
    ''' creates the usage table if it doesn't exist yet
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub createusagetable()

        Dim myConn As New SqlCeConnection
        Dim myCmd As New SqlCeCommand
        Dim sqlFileName As String
        Dim sqlConnectionString As String

        sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
        sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

        myConn = New SqlCeConnection(sqlConnectionString)
        myConn.Open()
        myCmd.Connection = myConn
        myCmd.CommandText = "CREATE TABLE usage (parameter nvarchar(50), value nvarchar(50));"
        Try
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        myConn.Close()

    End Sub

    Private Function doeslifetimereadingtableexist() As Boolean


        Dim myConn As New SqlCeConnection
        Dim myCmd As New SqlCeCommand
        Dim sqlFileName As String
        Dim sqlConnectionString As String
        Dim bOK As Boolean = True
        Dim myData As SqlCeDataReader = Nothing
        Dim myRow(9, 4) As String
        Dim i, j, irow, ifield As Integer
        Dim b As Integer = 0
        Dim blnFound As Boolean = False

        sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
        sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

        ' initialize db vars
        bOK = True
        i = 0
        j = 0
        irow = 0
        ifield = 0

        ' open database
        myConn = New SqlCeConnection(sqlConnectionString)
        myConn.Open()
        myCmd.Connection = myConn

        ' list the tables in the database
        myCmd.CommandText = "SELECT * FROM information_schema.tables"

        ' open db
        Try
            myData = myCmd.ExecuteReader()
        Catch ex As Exception
            ' A failed query skips the read and the check, so the function returns False.
            bOK = False
        End Try

        ' get results
        If (bOK = True) Then
            Do While (myData.Read())
                i = 0
                Do While (i < myData.FieldCount)
                    myRow(i, j) = (myData.GetValue(i).ToString)
                    i = i + 1
                Loop
                j = j + 1
            Loop
        End If

        ' close db
        myConn.Close()

        If (bOK = True) Then
            j = 0
            Do Until (j > 4)
                ' Column 2 of each schema row holds the table name. Only the first five rows are
                ' compared, and myRow has room for 10 columns and 5 rows.
                If myRow(2, j) = "lifetimereadings" Then
                    blnFound = True

                End If
                j = j + 1
            Loop

        End If
        Return blnFound

    End Function

    Private Function createlifetimereadingtable() As Boolean

        Dim myConn As New SqlCeConnection
        Dim myCmd As New SqlCeCommand
        Dim sqlFileName As String
        Dim sqlConnectionString As String
        Dim i As Integer
        Dim strParam As String
        Dim returnValue As Boolean


        sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
        sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

        returnValue = True

        myConn = New SqlCeConnection(sqlConnectionString)
        myConn.Open()
        myCmd.Connection = myConn
        myCmd.CommandText = "CREATE TABLE lifetimereadings (parameter nvarchar(50), value bigint);"
        Try
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        ' Uses the same 183 row names as the readings table.
        For i = -91 To 91

            If i = -91 Then
                strParam = "rangelow"
            ElseIf i = 91 Then
                strParam = "rangehigh"
            Else
                strParam = "range" & i.ToString("+00;-00")
            End If
            myCmd.CommandText = "INSERT INTO lifetimereadings (parameter,value) VALUES ('" & strParam & "',0)"
            ' Stops at the first failed insert and reports False. Rows inserted before it stay.
            Try
                myCmd.ExecuteNonQuery()
            Catch ex As Exception
                returnValue = False
                Exit For
            End Try

        Next

        myConn.Close()

        Return returnValue

    End Function

    ' FOR LEGACY COMPATIBILITY ONLY
    ' USE sqlcommon to update tables
    ' CONSIDER INTEGRATING TABLE CLASS
    REM *******************************************************************
    ''' <summary>
    ''' class to store the usage summary info into classic database file
    ''' </summary>
    ''' <remarks></remarks>
    Public Class classUsageTimers

        Const SAVEINTERVALMINS As Integer = 1

        Public lampmins As Int64 = 0
        Public lampchangedetails As String = "--/--/-- --:--"
        Public wearlastreset As String = "--/--/-- --:--:--"
        Public tecmins As Int64 = 0
        Public displaymins As Int64 = 0
        Public psumins As Int64 = 0
        Public WithEvents timerusage As New Windows.Forms.Timer
        Public loadedok As Boolean

        Public Function lamphours() As Int64
            ' Math.Round sends halves to the even number, so 90 minutes gives 2 hours and 150
            ' minutes also gives 2.
            Return Math.Round(lampmins / 60)
        End Function

        Public Sub New()
            Dim sqlFileName As String
            ' get filename
            sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
            ' if the files do not exist
            If (System.IO.File.Exists(sqlFileName) = False) Then
                'create them
                createstatstables(sqlFileName)
            End If

            timerusage.Interval = 60000 '1 min = 60000

            ' try load timers
            ' enable tick if load ok
            If (load() = True) Then
                loadedok = True
                timerusage.Enabled = True
            End If

        End Sub

        Private Sub tick() Handles timerusage.Tick
            'only increment lamp usage when lamp is actually on
            If digipol.lampstatus = 1 Then
                ' At the 60000 ms interval, Interval / 60000 is 1, so each tick adds one minute.
                lampmins += timerusage.Interval / 60000
            End If
            'increment polarimeter usage
            tecmins += timerusage.Interval / 60000
            displaymins += timerusage.Interval / 60000
            psumins += timerusage.Interval / 60000

            'save to sdf file
            save()

        End Sub

        Public Function load() As Boolean
            Dim sValue As String = ""
            Dim b As Boolean

            sqlcommon.DB_Open(stats_SQL_Connection, True, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD)
            ' lampmins
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='lampmins'", sValue)
            ' check if overwrite with base value
            If b = False Then
                sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'lampmins'," & lampmins.ToString)
            Else
                lampmins = Convert.ToInt64(sValue)
            End If
            ' tecmins
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='tecmins'", sValue)
            ' check if overwrite with base value
            If b = False Then
                sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'tecmins'," & tecmins.ToString)
            Else
                tecmins = Convert.ToInt64(sValue)
            End If
            ' displaymins
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='displaymins'", sValue)
            ' check if overwrite with base value
            If b = False Then
                sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'displaymins'," & displaymins.ToString)
            Else
                displaymins = Convert.ToInt64(sValue)
            End If
            ' psumins
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='psumins'", sValue)
            ' check if overwrite with base value
            If b = False Then
                sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'psumins'," & psumins.ToString)
            Else
                psumins = Convert.ToInt64(sValue)
            End If

            'lampchangedate
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='lampchangedetails'", sValue)
            ' check if overwrite with base value
            If b = False Then
                sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'lampchangedetails','" & lampchangedetails & "'")
            Else
                lampchangedetails = sValue
            End If

            'WearLastReset
            b = sqlcommon.Get_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='wearlastreset'", sValue)
            ' check if overwrite with base value
            If b = False Then
                b = sqlcommon.Add_To_Table(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "usage", "parameter,value", "'wearlastreset','" & wearlastreset & "'")
            Else
                wearlastreset = sValue
            End If

            ' close db    
            sqlcommon.DB_Open(stats_SQL_Connection, False, "", "")
            ' The result reflects only the last row, wearlastreset, read or added when missing (as on
            ' a new file). Earlier rows can be missing and get added without changing it.
            Return b
        End Function

        Public Function save() As Boolean
            'write to classic database file
            Dim b As Boolean = False
            ' Writes only when the shared connection is closed. If it is already open, nothing is
            ' saved and False is returned. Each write runs only if the previous one succeeded, so
            ' one failure leaves the later rows at their old values.
            If stats_SQL_Connection.State = ConnectionState.Closed Then
                sqlcommon.DB_Open(stats_SQL_Connection, True, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD)
                b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='lampmins'", lampmins.ToString)
                If b = True Then
                    b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='tecmins'", tecmins.ToString)
                End If
                If b = True Then
                    b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='displaymins'", displaymins.ToString)
                End If
                If b = True Then
                    b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='psumins'", psumins.ToString)
                End If
                If b = True Then
                    b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='lampchangedetails'", "'" & lampchangedetails & "'")
                End If
                If b = True Then
                    b = sqlcommon.Set_Text_Generic(stats_SQL_Connection, stats_SQL_Command, "\SDMemory\ADP600\Databases\" & STATSDBFILENAME, STATSDBPASSWORD, "value", "usage", "parameter='wearlastreset'", "'" & wearlastreset & "'")
                End If
                ' close db    
                sqlcommon.DB_Open(stats_SQL_Connection, False, "", "")
            End If
            Return b
        End Function

    End Class

    REM *******************************************************************
    Public Class classStatsReading

        ' stuff for database
        Private sqlConnection As New SqlCeConnection
        Private sqlConnectionString As String
        Private sqlCommand As New SqlCeCommand

        Private binschanged As Boolean = False 'when the readings are changed, this is set to true, when the database is read it is set false - used to determine if the data is stale or not.

        ''' <summary>
        ''' initialise class
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

            Dim sqlFileName As String
            ' get filename
            sqlFileName = "\SDMemory\ADP600\Databases\" & STATSDBFILENAME
            sqlConnectionString = "data source = " & sqlFileName & ";Password=" & STATSDBPASSWORD & ";"

            ' if the file does not exist
            If (System.IO.File.Exists(sqlFileName) = False) Then
                'create the tables
                createstatstables(sqlFileName)

            End If
            ' config sql command
            sqlConnection.ConnectionString = sqlConnectionString

        End Sub

        ''' <summary>
        ''' reset the bins to zero count
        ''' </summary>
        ''' <remarks></remarks>
        Public Function resetbins() As Boolean
            Dim bOK As Boolean = True

            'first add to the lifetime table
            bOK = addtolifetimetable()
            If bOK = True Then
                ' open db
                If sqlConnection.State = ConnectionState.Closed Then
                    sqlConnection.Open()
                End If
                ' setup command
                sqlCommand.Connection = sqlConnection
                ' Zeroes every row, including rangelow and rangehigh.
                sqlCommand.CommandText = "UPDATE readings SET value='0'"
                Try
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    bOK = False
                End Try
                ' close db
                If sqlConnection.State = ConnectionState.Open Then
                    sqlConnection.Close()
                End If
            End If
            If bOK = True Then
                ' clear the last reset of wear to now
                globals.usagetimers.wearlastreset = Now.ToString
                ' save writes nothing if the shared stats connection is already open.
                globals.usagetimers.save()

                binschanged = True 'this ensures that if reset, it thinks the data has changed.
            End If

            Return bOK

        End Function

        ''' <summary>
        ''' record a reading
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub recordreading(ByVal value As Double)

            Dim myData As SqlCeDataReader
            Dim bData As Boolean
            Dim ivalue As Integer
            Dim dvalue As Double

            ' get parameter name
            dvalue = value
            If dvalue < -90 Then
                dvalue = -91
            ElseIf dvalue > 90 Then
                dvalue = 91
            End If
            ' Math.Floor puts a reading in the bin of its lower whole degree, so 12.7 goes to
            ' range+12 and -0.3 to range-01. Values below -90 or above 90 are first pinned to -91
            ' or 91, the rows rangelow and rangehigh.
            ivalue = Math.Floor(dvalue)
            Dim strParam As String = "range" & ivalue.ToString("+00;-00")
            If ivalue = -91 Then strParam = "rangelow"
            If ivalue = 91 Then strParam = "rangehigh"

            ' open db
            If sqlConnection.State = ConnectionState.Closed Then
                sqlConnection.Open()
            End If
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandText = "SELECT * FROM readings WHERE parameter='" & strParam & "'"
            Try
                sqlCommand.ExecuteReader()
            Catch ex As Exception
                sqlConnection.Close()
                Exit Sub
            End Try
            ' get results
            Try
                myData = sqlCommand.ExecuteReader()
            Catch ex As Exception
                sqlConnection.Close()
                Exit Sub
            End Try

            bData = myData.Read
            ' With no matching row the count becomes 0, and the UPDATE below then changes no row.
            If bData = True Then
                ivalue = CInt(myData("value")) + 1
            Else
                ivalue = 0
            End If

            ' setup command
            sqlCommand.Connection = sqlConnection
            sqlCommand.CommandText = "UPDATE readings SET value='" & ivalue.ToString & "' WHERE parameter='" & strParam & "'"
            Try
                sqlCommand.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            binschanged = True 'a reading was recorded

            ' close db
            sqlConnection.Close()

        End Sub

        ''' <summary>
        ''' gets the histogram of values from the stat db
        ''' </summary>
        ''' <param name="bindata"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function returnReadingBins(ByRef bindata() As Int32) As Boolean

            Return (returnBins("readings", bindata))

        End Function

        ''' <summary>
        ''' gets the histogram of values from the stat db
        ''' </summary>
        ''' <param name="bindata"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function returnLifeTimeReadingBins(ByRef bindata() As Int32) As Boolean

            Return (returnBins("lifetimereadings", bindata))

        End Function

        Private Function returnBins(ByVal tablename As String, ByRef bindata() As Int32) As Boolean

            Dim sValue As String = ""
            Dim bOK As Boolean = True
            Dim myData As SqlCeDataReader = Nothing
            ' Room for 3 columns by 184 rows, so the table read must not be larger. The readings
            ' tables are built with 2 columns and 183 rows.
            Dim myRow(2, 183) As String
            Dim i, j, irow, ifield As Integer

            ' initialize db vars
            bOK = True
            i = 0
            j = 0
            irow = 0
            ifield = 0

            ' open db
            If sqlConnection.State = ConnectionState.Closed Then
                Try
                    sqlConnection.Open()
                Catch ex As Exception
                    bOK = False
                End Try
            End If

            If (bOK = True) Then
                sqlCommand.Connection = sqlConnection

                ' read all rows of the table
                sqlCommand.CommandText = "SELECT * FROM " & tablename & " ORDER BY parameter"
                ' open db
                Try
                    myData = sqlCommand.ExecuteReader()
                Catch ex As Exception
                    bOK = False
                End Try
            End If

            ' get results
            If (bOK = True) Then
                Do While (myData.Read())
                    i = 0
                    Do While (i < myData.FieldCount)
                        myRow(i, j) = (myData.GetValue(i).ToString)
                        i = i + 1
                    Loop
                    j = j + 1
                Loop
            End If

            'trim inadvertant overrange values out of the data, if they exist
            'redim to 182 readings
            If (bOK = True) Then
                '=====================================
                'reorgonse the data manually
                ReDim bindata(181)

                ' Bins 0 to 89 take rows 89 down to 0, so bindata(0) gets row 89 and bindata(89)
                ' gets row 0. Bins 90 to 180 take the row at the same index. Bin 181 is never
                ' filled and stays 0 from the ReDim.
                For i = 0 To 180
                    If (i < 90) Then 'insert these in reverse to allow for oddities in how the data is retrieved from database
                        bindata(i) = CInt(myRow(1, 89 - i))
                    Else
                        bindata(i) = CInt(myRow(1, i))
                    End If
                Next
                '=====================================

            End If

            Try
                sqlConnection.Close()
            Catch ex As Exception
                bOK = False
            End Try

            Return bOK

        End Function

        'this returns the count in the most occuring bin
        Public Function maxbinquantity(ByRef maxvalue As Integer) As Boolean

            Dim bindata(183) As Integer
            Static iMax As Integer = -1 'return the max value, as this function is often called repetitively the call dp: once the max for the current data has been gotten, there is no need to recalc it until the data is changed or reset

            Dim success As Boolean

            ' The cached maximum belongs to this instance. binschanged forces a fresh read after
            ' any reading or reset.
            If binschanged Or iMax = -1 Then
                success = returnReadingBins(bindata)
                binschanged = False 'reset this so that the next call is quicker
            Else
                maxvalue = iMax
                Return True
            End If

            If success = True Then
                ' returnBins resizes bindata to 182 entries, so Max runs over those and not the
                ' 184 declared above.
                maxvalue = bindata.Max
                iMax = maxvalue
            End If

            Return success

        End Function

        Public Function estimatewhenexcesswear(ByVal wearlastreset As Date, ByRef wearexcess As Date) As Boolean

            Dim result As Boolean
            Dim maxvalue As Integer = 0
            Dim averagewearperday As Integer

            result = maxbinquantity(maxvalue)

            If result = True And maxvalue < 100 Then 'only return true if 100 readings have been taken
                result = False
            End If

            If result = True Then

                ' Example: 300 in the fullest bin 10 days after the reset gives 30 per day. With
                ' usagemaxqty at 1500 the estimate is (1500 - 300) / 30 = 40 days from now. CInt
                ' rounds, so fewer than half a reading per day gives 0.
                averagewearperday = CInt(maxvalue / Now.Subtract(wearlastreset).TotalDays) ' take the average wear over that number of days and extrapolate how many days before we get to say 1500
                ' A zero or negative rate returns False and leaves wearexcess unchanged. A reset
                ' date later than now also gives a negative rate.
                If averagewearperday > 0 Then
                    ' If the fullest bin already exceeds usagemaxqty, the returned date lies in
                    ' the past.
                    wearexcess = Now.AddDays((globals.config.service.usagemaxqty - maxvalue) / averagewearperday)
                Else
                    result = False
                End If

            End If

            Return result

        End Function

        Public Function excessivewear() As Boolean

            Dim nosampling As Boolean = False
            Dim value As Integer = 0

            ' A zero usageservicenotification turns the check off. Otherwise the result is True
            ' only when the fullest bin is strictly above usagemaxqty. The bins come from
            ' globals.statsreadings, not necessarily from this instance.
            If (globals.config.service.usageservicenotification <> 0) Then
                ' check tec service quantity
                If (globals.statsreadings.maxbinquantity(value) = True) Then
                    If (value > globals.config.service.usagemaxqty) Then
                        nosampling = True
                    End If
                End If
            End If

            Return nosampling

        End Function

        ''' <summary>
        '''  update the lifetime readings table in the db with the new bindata
        '''  CONSIDER UPDATING TO INTEGRATED TABLE CLASS
        ''' </summary>
        ''' <param name="bindata"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function updatelifetimebins(ByRef bindata() As Int32) As Boolean

            Dim sValue As String = ""
            Dim bOK As Boolean = True
            Dim myData As SqlCeDataReader = Nothing
            Dim myRow(2, 183) As String
            Dim i, j, irow, ifield As Integer
            Dim strParam As String = ""

            ' initialize db vars
            bOK = True
            i = 0
            j = 0
            irow = 0
            ifield = 0
            ' open db
            If sqlConnection.State = ConnectionState.Closed Then
                sqlConnection.Open()
            End If

            ' Index j is written to degree -90 + j, so j = 0 goes to range-90 and j = 90 to
            ' range+00.
            For j = 0 To 181
                strParam = "range" & (-90 + (j)).ToString("+00;-00")
                'setup the new data
                sqlCommand.Connection = sqlConnection
                sqlCommand.CommandText = "UPDATE lifetimereadings SET value='" & bindata(j).ToString & "' WHERE parameter='" & strParam & "'"
                Try
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    bOK = False
                    ' Rows already written keep their new totals when a later one fails.
                    Exit For
                End Try

            Next

            sqlConnection.Close()

            Return bOK

        End Function

        ''' <summary>
        ''' takes the data from the readings table, adds to the readings values in the usage table, then resets the readings table to zero
        ''' CONSIDER UPDATING TO INTEGRATED TABLE CLASS - alos does little to confirm that the readings table was actualy in the database
        ''' </summary>
        ''' <remarks>the result is a running total of readings</remarks>
        Public Function addtolifetimetable() As Boolean

            Dim bindata(183) As Integer
            Dim bindatalife(183) As Integer
            Dim bOK As Boolean = True
            Dim i As Integer

            ' A file without a lifetime table gets one here before the totals are read.
            If doeslifetimereadingtableexist() = False Then
                bOK = createlifetimereadingtable()
            End If

            If bOK = True Then
                bOK = returnLifeTimeReadingBins(bindatalife)
            End If
            If bOK = True Then
                bOK = returnReadingBins(bindata)
            End If
            If bOK = True Then
                '=====================================
                'add the bins to the lifetime bins
                For i = 0 To bindatalife.Length - 1
                    bindatalife(i) += bindata(i)
                Next
            End If
            If bOK = True Then
                bOK = updatelifetimebins(bindatalife)
            End If

            Return bOK

        End Function

    End Class

End Module
