Imports System.Data
Imports System.Data.SqlServerCe
Imports Xunit

''' <summary>
''' The SQL helpers on fresh databases of the stand-in SD card. SQL has one shared connection, so
''' every class that uses it runs in the "database" collection, one test at a time.
''' </summary>
<Collection("database")>
Public Class SqlTests

    ''' <summary>
    ''' Each test makes its own database file under this folder, so no test reads rows left behind
    ''' by another.
    ''' </summary>
    Private Const FOLDER As String = "\SDMemory\ADP600\Databases\"

    ''' <summary>
    ''' A new database file holding the given tables, opened on the shared connection.
    ''' </summary>
    Private Shared Function OpenNew(ByVal name As String, ByVal ParamArray tables() As String) As String
        ' For example, "sqltest_rows" gives "\SDMemory\ADP600\Databases\sqltest_rows.sdf".
        Dim file As String = FOLDER & name & ".sdf"
        ' Closes whatever an earlier test left on the shared connection before the new file is
        ' made. Its result is not asserted, as the connection may already be closed.
        ADP600.SQL.DB_Open(False)
        ' EnsureDatabase makes the file and runs each given CREATE TABLE. DB_Open on the next line
        ' must be given the same password.
        Assert.True(ADP600.SQL.EnsureDatabase(file, "<db-password>", tables))
        ' The SQL helpers name no file: they act on whatever the shared connection last opened, so
        ' the caller uses this reopened database from here on.
        Assert.True(ADP600.SQL.DB_Open(True, file, "<db-password>"))
        Return file
    End Function

    <Fact>
    Public Sub RowsAreAddedReadChangedCountedAndDeletedOnTheOpenDatabase()
        ' Both columns are text, so every value below reads back as a string.
        Dim file As String = OpenNew("sqltest_rows", "CREATE TABLE information (lookup nvarchar(50), value nvarchar(100))")
        Dim value As String = "unchanged"
        Assert.Equal(file, ADP600.SQL.SQL_Database_Filename)

        ' Values are passed as SQL literals, so text goes in single quotes.
        Assert.True(ADP600.SQL.Add_To_Table("information", "lookup,value", "'serialno','S1'"))
        ' The number 3 goes unquoted into a text column and reads back as "3" further down.
        Assert.True(ADP600.SQL.Add_To_Table("information", "lookup,value", "'maxresol',3"))
        ' An unknown column makes the insert fail, and the helper reports that as False instead of
        ' throwing.
        Assert.False(ADP600.SQL.Add_To_Table("information", "lookup,nosuchcolumn", "'x','y'"))

        ' value is written through the last argument only when a row is found.
        Assert.True(ADP600.SQL.Get_Text_Generic("value", "information", "lookup='serialno'", value))
        Assert.Equal("S1", value)
        ' Several columns come back in one text, separated by tabs.
        Assert.True(ADP600.SQL.Get_Text_Generic("lookup,value", "information", "lookup='maxresol'", value))
        Assert.Equal("maxresol" & vbTab & "3", value)
        ' No such row: False, and value is left alone.
        Assert.False(ADP600.SQL.Get_Text_Generic("value", "information", "lookup='model'", value))
        Assert.Equal("maxresol" & vbTab & "3", value)

        ' The value is the caller's SQL literal. Changing no row is False (the callers then add it).
        Assert.True(ADP600.SQL.Set_Text_Generic("value", "information", "lookup='serialno'", "'S2'"))
        ' No row has lookup 'model' yet, so no row changes.
        Assert.False(ADP600.SQL.Set_Text_Generic("value", "information", "lookup='model'", "'M1'"))
        ADP600.SQL.Get_Text_Generic("value", "information", "lookup='serialno'", value)
        Assert.Equal("S2", value)
        ' Edit_Table takes a whole SET list and a WHERE clause. Here it renames the serialno row
        ' to model with value M1.
        Assert.True(ADP600.SQL.Edit_Table("information", "lookup='model',value='M1'", "lookup='serialno'"))
        ' After the rename no row has lookup 'serialno', so nothing changes and the call gives
        ' False.
        Assert.False(ADP600.SQL.Edit_Table("information", "value='M2'", "lookup='serialno'"))

        ' An empty filter counts every row: the model and maxresol rows.
        Assert.Equal(2, ADP600.SQL.Count("information", "lookup", ""))
        Assert.Equal(1, ADP600.SQL.Count("information", "lookup", "value='M1'"))
        Assert.True(ADP600.SQL.Delete("information", "lookup='model'"))
        ' The row is already gone, so the second delete removes nothing and gives False.
        Assert.False(ADP600.SQL.Delete("information", "lookup='model'"))
        ' Unlike Delete, Remove_From_Table takes a column and a bare value. The unquoted
        ' "maxresol" still matches, so the helper quotes it itself.
        Assert.True(ADP600.SQL.Remove_From_Table("information", "lookup", "maxresol"))
        Assert.Equal(0, ADP600.SQL.Count("information", "lookup", ""))

        ' Closed: the file name is cleared and nothing can be read.
        Assert.True(ADP600.SQL.DB_Open(False))
        Assert.Equal("", ADP600.SQL.SQL_Database_Filename)
        Assert.Equal(ConnectionState.Closed, ADP600.SQL.SQL_Connection.State)
        Assert.False(ADP600.SQL.Get_Text_Generic("value", "information", "", value))
        ' A file that does not exist cannot be opened, and DB_Open gives False.
        Assert.False(ADP600.SQL.DB_Open(True, FOLDER & "sqltest_missing.sdf", ""))
    End Sub

    <Fact>
    Public Sub MaxAndMinOfAnEmptyTableLetTheFirstRowBeNumberedZero()
        OpenNew("sqltest_index", "CREATE TABLE syslog (i int, type tinyint, text nvarchar(100))")
        Dim value As String = "x"
        ' Max gives -1 for a table with no rows, so Max + 1 numbers the first row 0.
        Assert.Equal(-1, ADP600.SQL.Max("syslog", "i"))
        ' An aggregate over no rows still gives a row, with an empty value.
        Assert.True(ADP600.SQL.Get_Text_Generic("max(i)", "syslog", "", value))
        Assert.Equal("", value)

        ' First row: Max is -1, so i = 0. Second row: Max is 0, so i = 1, which the assertion
        ' after them checks.
        ADP600.SQL.Add_To_Table("syslog", "i,type,text", (ADP600.SQL.Max("syslog", "i") + 1).ToString & ",1,'a'")
        ADP600.SQL.Add_To_Table("syslog", "i,type,text", (ADP600.SQL.Max("syslog", "i") + 1).ToString & ",3,'b'")
        Assert.Equal(1, ADP600.SQL.Max("syslog", "i"))
        ' Delete_All empties the table but keeps it, so Count can still run on it.
        Assert.True(ADP600.SQL.Delete_All("syslog"))
        Assert.Equal(0, ADP600.SQL.Count("syslog", "i", ""))
    End Sub

    <Fact>
    Public Sub GetTableFillsDataByColumnThenRowWithinTheArray()
        ' The loop gives wavelengths 500, 600 and 700, titles F1 to F3, and positions 1 to 3.
        OpenNew("sqltest_table", "CREATE TABLE filters (wavelength float, title nvarchar(20), position int)")
        For n As Integer = 1 To 3
            ADP600.SQL.Add_To_Table("filters", "wavelength,title,position", (400 + n * 100).ToString & ",'F" & n.ToString & "'," & n.ToString)
        Next
        Dim columns, rows As Integer

        Dim all(,) As String = Nothing
        ' The arguments are the order, the column list and the filter. The array is indexed
        ' (column, row). Sorting by position DESC makes row 0 F3, so all(1, 2) is the position of
        ' the last row, 1.
        Assert.True(ADP600.SQL.Get_Table("filters", all, columns, rows, "position DESC", "title,position", ""))
        Assert.Equal(2, columns)
        Assert.Equal(3, rows)
        Assert.Equal("F3", all(0, 0))
        Assert.Equal("1", all(1, 2))

        ' A fixed array takes what fits; the counts say what it holds.
        Dim small(1, 1) As String
        ' "*" selects three columns, but a 2 by 2 array keeps only wavelength and title. The
        ' filter leaves positions 2 and 3, so small(0, 0) is 600 and small(1, 1) is F3.
        Assert.True(ADP600.SQL.Get_Table("filters", small, columns, rows, "position", "*", "position>1"))
        Assert.Equal(2, rows)
        Assert.Equal(2, columns)
        Assert.Equal("600", small(0, 0))
        Assert.Equal("F3", small(1, 1))

        ' An unknown table gives False. The order, columns and filter arguments are optional.
        Assert.False(ADP600.SQL.Get_Table("nosuchtable", small, columns, rows))
    End Sub

    <Fact>
    Public Sub ColumnsAreAddedOnceAndTextColumnsWidenedKeepingTheirData()
        ' The column starts 10 wide, narrower than the 24-character text written below.
        OpenNew("sqltest_schema", "CREATE TABLE results (i int, location nvarchar(10))")
        ADP600.SQL.Add_To_Table("results", "i,location", "0,'Lab 1'")
        Dim names() As String = Nothing
        Dim value As String = ""

        Assert.True(ADP600.SQL.Ensure_ColumnWidth("results", "location", 24))
        ' The width is read back from INFORMATION_SCHEMA.COLUMNS through the same text helper.
        Assert.True(ADP600.SQL.Get_Text_Generic("CHARACTER_MAXIMUM_LENGTH", "INFORMATION_SCHEMA.COLUMNS", "TABLE_NAME='results' AND COLUMN_NAME='location'", value))
        Assert.Equal("24", value)
        ' Never narrowed.
        Assert.True(ADP600.SQL.Ensure_ColumnWidth("results", "location", 12))
        ADP600.SQL.Get_Text_Generic("CHARACTER_MAXIMUM_LENGTH", "INFORMATION_SCHEMA.COLUMNS", "TABLE_NAME='results' AND COLUMN_NAME='location'", value)
        Assert.Equal("24", value)
        ' A 24-character value fits only because the column was widened.
        Assert.True(ADP600.SQL.Set_Text_Generic("location", "results", "i=0", "'" & New String("x"c, 24) & "'"))
        Assert.False(ADP600.SQL.Ensure_ColumnWidth("results", "nosuchcolumn", 24))

        ' A new column holds the default in the rows already there; a second call changes nothing.
        Assert.True(ADP600.SQL.AddColumnIfRequired("results", "stddevangle", "float", "0"))
        ' A column that already exists still counts as success, so AddColumnIfRequired can be
        ' called on every start.
        Assert.True(ADP600.SQL.AddColumnIfRequired("results", "stddevangle", "float", "0"))
        Assert.True(ADP600.SQL.Get_Text_Generic("location,stddevangle", "results", "i=0", value))
        Assert.Equal(New String("x"c, 24) & vbTab & "0", value)

        Assert.True(ADP600.SQL.Insert_Column("results", "steps", "smallint"))
        ' Insert_Column, unlike AddColumnIfRequired, gives False when the column is already there.
        Assert.False(ADP600.SQL.Insert_Column("results", "steps", "smallint"))
        Assert.True(ADP600.SQL.Get_Column("column_name", "information_schema.columns", names, "", "table_name='results'"))
        ' With no order given, the names come back in the order the columns were made.
        Assert.Equal(New String() {"i", "location", "stddevangle", "steps"}, names)
    End Sub

    <Fact>
    Public Sub QuotedTextAndDatesGoInAsLiteralsAndCompareAsTheCallersExpect()
        OpenNew("sqltest_text", "CREATE TABLE syslog (i int, datetime datetime, username nvarchar(50))")
        Dim value As String = ""
        ' FormatString makes O'Brien fit inside a quoted literal, and FormatDateAsString gives the
        ' date text to put in quotes.
        ADP600.SQL.Add_To_Table("syslog", "i,datetime,username", "0,'" & ADP600.SQL.FormatDateAsString(New Date(2024, 3, 4, 23, 59, 0)) & "','" & ADP600.SQL.FormatString("O'Brien") & "'")
        ADP600.SQL.Add_To_Table("syslog", "i,datetime,username", "1,'" & ADP600.SQL.FormatDateAsString(New Date(2024, 3, 5, 0, 1, 0)) & "','x'")

        Assert.True(ADP600.SQL.Get_Text_Generic("username", "syslog", "username='" & ADP600.SQL.FormatString("O'Brien") & "'", value))
        Assert.Equal("O'Brien", value)
        ' The filters compare the stored text with 'yyyy-MM-dd'.
        Assert.Equal(1, ADP600.SQL.Count("syslog", "i", "datetime>'2024-03-05'"))
        Assert.Equal(1, ADP600.SQL.Count("syslog", "i", "datetime>'2024-03-04' AND datetime<'2024-03-05'"))
        ' A date reads back as the same moment.
        ADP600.SQL.Get_Text_Generic("datetime", "syslog", "i=0", value)
        ' CDate parses the returned text back into the stored moment.
        Assert.Equal(New Date(2024, 3, 4, 23, 59, 0), CDate(value))
    End Sub

    <Fact>
    Public Sub SqlcommonWorksOnItsOwnConnectionAndOpensItWhenClosed()
        ' The shared connection is opened on a file of its own, so the end of the test can show
        ' sqlcommon left it alone.
        Dim sharedfile As String = OpenNew("sqltest_shared", "CREATE TABLE t (i int)")
        Dim file As String = FOLDER & "sqltest_own.sdf"
        Assert.True(ADP600.SQL.EnsureDatabase(file, "<stats-db-password>", "CREATE TABLE usage (parameter nvarchar(50), value nvarchar(50))"))
        ' The test owns this connection and command. Each sqlcommon call takes them along with the
        ' file and password it opens on when closed.
        Dim conn As New SqlCeConnection
        Dim cmd As New SqlCeCommand
        Dim value As String = ""

        ' Closed: the first call opens it on the file it is given.
        Assert.True(ADP600.sqlcommon.Add_To_Table(conn, cmd, file, "<stats-db-password>", "usage", "parameter,value", "'lampmins',5"))
        Assert.Equal(ConnectionState.Open, conn.State)
        Assert.True(ADP600.sqlcommon.Set_Text_Generic(conn, cmd, file, "<stats-db-password>", "value", "usage", "parameter='lampmins'", "6"))
        Assert.True(ADP600.sqlcommon.Get_Text_Generic(conn, cmd, file, "<stats-db-password>", "value", "usage", "parameter='lampmins'", value))
        Assert.Equal("6", value)
        Assert.Equal(1, ADP600.sqlcommon.Count(conn, cmd, file, "<stats-db-password>", "usage", "parameter", ""))
        Assert.True(ADP600.sqlcommon.Delete(conn, cmd, file, "<stats-db-password>", "usage", "parameter='lampmins'"))
        ' Closing needs no password, so an empty one is given.
        Assert.True(ADP600.sqlcommon.DB_Open(conn, False, file, ""))
        Assert.Equal(ConnectionState.Closed, conn.State)

        ' The shared connection kept its own database.
        Assert.Equal(sharedfile, ADP600.SQL.SQL_Database_Filename)
        ' Table t is still reachable, and it has no rows.
        Assert.Equal(0, ADP600.SQL.Count("t", "i", ""))
    End Sub

    <Fact>
    Public Sub TheDefaultDatabaseIsMadeWithTheUsersAndConfigTables()
        ' The file is closed before it is deleted, so DB_Open with no arguments must make the
        ' default database anew.
        ADP600.SQL.DB_Open(False)
        If IO.File.Exists(ADP600.SQL.DEFAULT_DATABASE) Then IO.File.Delete(ADP600.SQL.DEFAULT_DATABASE)
        Dim tables() As String = Nothing
        Dim contents(20, 10) As String
        Dim columns, rows As Integer

        Assert.True(ADP600.SQL.DB_Open())
        Assert.True(IO.File.Exists(ADP600.SQL.DEFAULT_DATABASE))
        ' Sorting by TABLE_NAME gives the names alphabetically.
        Assert.True(ADP600.SQL.Get_Column("TABLE_NAME", "INFORMATION_SCHEMA.TABLES", tables, "TABLE_NAME", ""))
        Assert.Equal(New String() {"config", "users", "usertypes"}, tables)

        ' Users go in with the column list of classusers.add and come back in the order its
        ' loadfromdatabase reads: i, name, actualname, usertype, pin, tagid, active, prevpins, dob, ...
        Dim dob As New Date(2020, 1, 2, 3, 4, 5)
        ' i is last in the insert list, yet Get_Table returns the table's own column order, where
        ' i is column 0 and dob column 8.
        Assert.True(ADP600.SQL.Add_To_Table("users", "name,actualname,usertype,pin,tagid,active,prevpins,dob,lastpinchange,failedlogins,lockedoutinfo,i", _
                    "'engineer','Engineer','engineer','*4191',' ',1,'','" & ADP600.SQL.FormatDateAsString(dob) & "','" & ADP600.SQL.FormatDateAsString(dob) & "',0,'',7"))
        Assert.True(ADP600.SQL.Get_Table("users", contents, columns, rows))
        Assert.Equal("7", contents(0, 0))
        Assert.Equal("engineer", contents(1, 0))
        Assert.Equal(dob, CType(contents(8, 0), Date))
        Assert.True(ADP600.SQL.Add_To_Table("usertypes", "i,name,active,rights,approval", "2,'administrator',1,255,3"))
        ' The usertypes columns come back in the table's order, with rights third and approval
        ' fourth, not in the order of the insert list.
        Assert.True(ADP600.SQL.Get_Table("usertypes", contents, columns, rows))
        Assert.Equal("255", contents(2, 0))
        Assert.Equal("3", contents(3, 0))
        ' Closes the default database so the next test in the collection starts from a closed
        ' connection.
        ADP600.SQL.DB_Open(False)
    End Sub

End Class
