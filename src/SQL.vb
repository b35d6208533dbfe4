Imports System.Data.SqlServerCe

''' <summary>
''' Database helper over one shared connection. DB_Open(True, file, password) opens a database
''' and leaves it open for the calls that follow, until DB_Open(False) closes it; DB_Open() with
''' no file opens the default database (users, user types and settings), making it first when it
''' is missing. The SQL fragments the callers give (columns, where clauses, values lists, set
''' clauses) are used as given; the functions that are the same as sqlcommon's run through it.
''' </summary>
Public Module SQL

    Public Const DEFAULT_DATABASE As String = "\SDMemory\ADP600\Databases\config.sdf"

    Public SQL_Connection As New SqlCeConnection
    ''' <summary>
    ''' The file open on SQL_Connection, "" while it is closed.
    ''' </summary>
    Public SQL_Database_Filename As String = ""
    Private SQL_Command As New SqlCeCommand
    Private SQL_Password As String = ""

    ''' <summary>
    ''' open True opens filename (the default database when none is named); the file already open
    ''' stays open, any other is closed first. open False closes. Returns False when the file
    ''' cannot be opened.
    ''' </summary>
    Public Function DB_Open(Optional ByVal open As Boolean = True, Optional ByVal filename As String = "", Optional ByVal password As String = "") As Boolean
        If Not open Then
            sqlcommon.DB_Open(SQL_Connection, False, "", "")
            SQL_Database_Filename = ""
            SQL_Password = ""
            Return True
        End If
        If filename = "" Then
            filename = DEFAULT_DATABASE
            If Not EnsureDatabase(filename, password, databases.CONFIGTABLES) Then Return False
        End If
        If SQL_Connection.State = ConnectionState.Open AndAlso String.Equals(SQL_Database_Filename, filename, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim opened As Boolean = sqlcommon.DB_Open(SQL_Connection, True, filename, password)
        SQL_Database_Filename = If(opened, filename, "")
        SQL_Password = If(opened, password, "")
        Return opened
    End Function

    ''' <summary>
    ''' Makes the database file with the given CREATE TABLE statements when it does not exist yet.
    ''' An existing file is left as it is. Returns False when making it fails.
    ''' </summary>
    Public Function EnsureDatabase(ByVal filename As String, ByVal password As String, ByVal ParamArray createtables() As String) As Boolean
        If IO.File.Exists(filename) Then Return True
        Dim conn As SqlCeConnection = Nothing
        Dim cmd As SqlCeCommand = Nothing
        Dim affected As Integer
        Dim made As Boolean
        Try
            Dim engine As New SqlCeEngine(sqlcommon.connectionstring(filename, password))
            engine.CreateDatabase()
            made = sqlcommon.DB_Open(conn, True, filename, password)
            For Each createtable As String In createtables
                If made Then made = sqlcommon.Execute(conn, cmd, filename, password, createtable, affected)
            Next
        Catch ex As Exception
            made = False
        End Try
        If conn IsNot Nothing Then conn.Close()
        Return made
    End Function

    Public Function Get_Text_Generic(ByVal column As String, ByVal table As String, ByVal where As String, ByRef value As String) As Boolean
        Return sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, column, table, where, value)
    End Function

    Public Function Set_Text_Generic(ByVal column As String, ByVal table As String, ByVal where As String, ByVal value As String) As Boolean
        Return sqlcommon.Set_Text_Generic(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, column, table, where, value)
    End Function

    Public Function Add_To_Table(ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        Return sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, table, columns, values)
    End Function

    Public Function Count(ByVal table As String, ByVal column As String, ByVal where As String) As Integer
        Return sqlcommon.Count(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, table, column, where)
    End Function

    Public Function Delete(ByVal table As String, ByVal where As String) As Boolean
        Return sqlcommon.Delete(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, table, where)
    End Function

    ''' <summary>
    ''' Reads the rows into data(column, row), at most as many rows and columns as data holds (data
    ''' is made to fit when it is Nothing). columns and rows get the numbers stored. Returns False
    ''' when the query fails, e.g. when the table does not exist; no rows is a success.
    ''' </summary>
    Public Function Get_Table(ByVal table As String, ByRef data(,) As String, ByRef columns As Integer, ByRef rows As Integer, _
                              Optional ByVal orderby As String = "", Optional ByVal selectcolumns As String = "*", Optional ByVal where As String = "") As Boolean
        Dim found As List(Of String()) = Get_Rows("SELECT " & selectcolumns & " FROM " & table & sqlcommon.wheretext(where) & If(orderby <> "", " ORDER BY " & orderby, ""))
        If found Is Nothing Then Return False
        columns = If(found.Count > 0, found(0).Length, 0)
        If data Is Nothing Then ReDim data(Math.Max(columns, 1) - 1, Math.Max(found.Count, 1) - 1)
        columns = Math.Min(columns, data.GetLength(0))
        rows = Math.Min(found.Count, data.GetLength(1))
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To columns - 1
                data(c, r) = found(r)(c)
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads one column of the matching rows into data, one item per row.
    ''' </summary>
    Public Function Get_Column(ByVal column As String, ByVal table As String, ByRef data() As String, _
                               Optional ByVal orderby As String = "", Optional ByVal where As String = "") As Boolean
        Dim found As List(Of String()) = Get_Rows("SELECT " & column & " FROM " & table & sqlcommon.wheretext(where) & If(orderby <> "", " ORDER BY " & orderby, ""))
        If found Is Nothing Then Return False
        ReDim data(found.Count - 1)
        For r As Integer = 0 To found.Count - 1
            data(r) = found(r)(0)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Applies setclause ("a=1,b='x'") to the matching rows; True when at least one row changed.
    ''' </summary>
    Public Function Edit_Table(ByVal table As String, ByVal setclause As String, ByVal where As String) As Boolean
        Dim changed As Integer
        Return Run_Statement("UPDATE " & table & " SET " & setclause & sqlcommon.wheretext(where), changed) AndAlso changed > 0
    End Function

    ''' <summary>
    ''' Highest value of column; -1 when the table is empty or cannot be read, so Max + 1 numbers
    ''' the first row 0.
    ''' </summary>
    Public Function Max(ByVal table As String, ByVal column As String) As Integer
        Dim found As List(Of String()) = Get_Rows("SELECT MAX(" & column & ") FROM " & table)
        If found Is Nothing OrElse found.Count = 0 OrElse found(0)(0) = "" Then Return -1
        Return Convert.ToInt32(found(0)(0))
    End Function

    Public Function Delete_All(ByVal table As String) As Boolean
        Dim deleted As Integer
        Return Run_Statement("DELETE FROM " & table, deleted)
    End Function

    ''' <summary>
    ''' Deletes the rows whose column equals value; True when at least one row went.
    ''' </summary>
    Public Function Remove_From_Table(ByVal table As String, ByVal column As String, ByVal value As String) As Boolean
        Dim deleted As Integer
        Return Run_Statement("DELETE FROM " & table & " WHERE " & column & "=@p0", deleted, value) AndAlso deleted > 0
    End Function

    ''' <summary>
    ''' columns is the column definition list, e.g. "i int PRIMARY KEY, data nvarchar(244)".
    ''' </summary>
    Public Function Create_Table(ByVal table As String, ByVal columns As String) As Boolean
        Dim affected As Integer
        Return Run_Statement("CREATE TABLE " & table & " (" & columns & ")", affected)
    End Function

    Public Function Insert_Column(ByVal table As String, ByVal column As String, ByVal coltype As String) As Boolean
        Dim affected As Integer
        Return Run_Statement("ALTER TABLE " & table & " ADD " & column & " " & coltype, affected)
    End Function

    ''' <summary>
    ''' Adds the column when the table lacks it, with defaultvalue (an SQL literal) as its default
    ''' and as its value in the rows already there. True when the column is there afterwards.
    ''' </summary>
    Public Function AddColumnIfRequired(ByVal table As String, ByVal column As String, ByVal coltype As String, ByVal defaultvalue As String) As Boolean
        If columninfo(table, column) IsNot Nothing Then Return True
        Dim affected As Integer
        Return Run_Statement("ALTER TABLE " & table & " ADD " & column & " " & coltype & " DEFAULT " & defaultvalue, affected) AndAlso _
               Run_Statement("UPDATE " & table & " SET " & column & "=" & defaultvalue, affected)
    End Function

    ''' <summary>
    ''' Widens a text column to width characters when it is narrower, keeping its type and data.
    ''' False when there is no such column or it has no width.
    ''' </summary>
    Public Function Ensure_ColumnWidth(ByVal table As String, ByVal column As String, ByVal width As Integer) As Boolean
        Dim info() As String = columninfo(table, column)
        If info Is Nothing OrElse info(1) = "" Then Return False
        If CInt(info(1)) >= width Then Return True
        Dim affected As Integer
        Return Run_Statement("ALTER TABLE " & table & " ALTER COLUMN " & column & " " & info(0) & "(" & width.ToString & ")", affected)
    End Function

    ''' <summary>
    ''' Text made safe to put inside an SQL string literal (the caller adds the quotes).
    ''' </summary>
    Public Function FormatString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function

    ''' <summary>
    ''' yyyy-MM-dd HH:mm:ss, which sorts and compares as text in date order.
    ''' </summary>
    Public Function FormatDateAsString(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rows of a query on the shared connection as texts, Nothing when it fails. args become the
    ''' parameters @p0, @p1, ...
    ''' </summary>
    Friend Function Get_Rows(ByVal sqltext As String, ByVal ParamArray args() As Object) As List(Of String())
        Return sqlcommon.Query(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, sqltext, 0, args)
    End Function

    ''' <summary>
    ''' Runs a statement on the shared connection; False when it fails.
    ''' </summary>
    Friend Function Run_Statement(ByVal sqltext As String, ByRef affected As Integer, ByVal ParamArray args() As Object) As Boolean
        Return sqlcommon.Execute(SQL_Connection, SQL_Command, SQL_Database_Filename, SQL_Password, sqltext, affected, args)
    End Function

    ''' <summary>
    ''' {data type, maximum length or ""} of a column, Nothing when the table has no such column.
    ''' </summary>
    Private Function columninfo(ByVal table As String, ByVal column As String) As String()
        Dim found As List(Of String()) = Get_Rows("SELECT DATA_TYPE, CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS " & _
                                                  "WHERE UPPER(TABLE_NAME)=UPPER(@p0) AND UPPER(COLUMN_NAME)=UPPER(@p1)", table, column)
        If found Is Nothing OrElse found.Count = 0 Then Return Nothing
        Return found(0)
    End Function

End Module
