' Stand-in for SQL Server Compact's System.Data.SqlServerCe, so ADP600 builds and runs under Mono on Linux.
' All work is handed to SQLite through Mono.Data.Sqlite: one .sdf path = one SQLite file.
' Passwords in connection strings are accepted and ignored; nothing is encrypted.
' The few SQL Server Compact statements SQLite lacks (INFORMATION_SCHEMA.TABLES/COLUMNS,
' ALTER TABLE .. ALTER COLUMN, SELECT TOP n) are carried out with the same meaning.
' A datetime column holds a date, whatever text it was given in (SQL Server Compact converts it):
' here it is kept as yyyy-MM-dd HH:mm:ss, so it compares and sorts as a date and reads back.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Implements IDisposable

        Public Property ConnectionString As String = ""
        Friend Inner As SqliteConnection
        Friend OpenReaders As New List(Of SqlCeDataReader)

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Inner Is Nothing Then Return ConnectionState.Closed
                Return Inner.State
            End Get
        End Property

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(SqlCeDateTime))
        End Sub

        Public Sub Open()
            If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            Dim file As String = DataSourcePath(ConnectionString)
            Dim c As New SqliteConnection("Data Source=" & file & ";Version=3;FailIfMissing=True")
            c.Open() ' throws when the file does not exist, like SQL Server Compact
            Inner = c
        End Sub

        Public Sub Close()
            For Each r In OpenReaders.ToArray()
                r.Close()
            Next
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' "data source = \SDMemory\x.sdf;Password=xyz;" -> the existing Linux path, matched case-insensitively.
        Friend Shared Function DataSourcePath(connectionString As String) As String
            Dim source As String = Nothing
            For Each part In If(connectionString, "").Split(";"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq < 0 Then Continue For
                Dim key As String = Regex.Replace(part.Substring(0, eq).Trim(), "\s+", " ").ToLowerInvariant()
                If key = "data source" OrElse key = "datasource" Then source = part.Substring(eq + 1).Trim()
            Next
            If String.IsNullOrEmpty(source) Then Throw New ArgumentException("The connection string has no Data Source.")
            source = source.Replace("\"c, "/"c)
            Dim current As String = If(source.StartsWith("/"), "/", Directory.GetCurrentDirectory())
            For Each name In source.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim nextPath As String = Path.Combine(current, name)
                If Not File.Exists(nextPath) AndAlso Not Directory.Exists(nextPath) AndAlso Directory.Exists(current) Then
                    For Each entry In Directory.GetFileSystemEntries(current)
                        If String.Equals(Path.GetFileName(entry), name, StringComparison.OrdinalIgnoreCase) Then nextPath = entry : Exit For
                    Next
                End If
                current = nextPath
            Next
            Return current
        End Function
    End Class

    Public Class SqlCeParameterCollection
        Friend Inner As SqliteParameterCollection

        Friend Sub New(inner As SqliteParameterCollection)
            Me.Inner = inner
        End Sub

        Public Function AddWithValue(name As String, value As Object) As Common.DbParameter
            Return Inner.AddWithValue(name, If(value, DBNull.Value))
        End Function
    End Class

    Public Class SqlCeCommand
        Implements IDisposable

        Private ReadOnly proto As New SqliteCommand()
        Public Property CommandText As String = ""
        Public Property Connection As SqlCeConnection
        Public ReadOnly Property Parameters As New SqlCeParameterCollection(proto.Parameters)

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As SqlCeConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Dim c = Prepare()
            If c Is Nothing Then Return -1
            Using c
                ExecuteNonQuery = c.ExecuteNonQuery()
            End Using
            Dim made = Regex.Match(CommandText, "^\s*(?:CREATE|ALTER)\s+TABLE\s+[\[""`]?(\w+)", RegexOptions.IgnoreCase)
            If made.Success Then DateTimeTriggers(Unquote(made.Groups(1).Value))
        End Function

        ' After a table gains columns: triggers that turn what is written to its datetime columns into
        ' yyyy-MM-dd HH:mm:ss (sqlce_datetime), made again for the columns it now has.
        Private Sub DateTimeTriggers(table As String)
            Dim conn = Connection.Inner
            Dim sets As New List(Of String)
            Using info As New SqliteCommand("SELECT name FROM pragma_table_info(@t) WHERE lower(type) LIKE 'datetime%'", conn)
                info.Parameters.AddWithValue("@t", table)
                Using r = info.ExecuteReader()
                    Do While r.Read()
                        sets.Add(Q(r.GetString(0)) & " = sqlce_datetime(" & Q(r.GetString(0)) & ")")
                    Loop
                End Using
            End Using
            Dim body As String = " ON " & Q(table) & " BEGIN UPDATE " & Q(table) & " SET " & String.Join(", ", sets) & " WHERE rowid = NEW.rowid; END"
            Dim steps As New List(Of String) From {"DROP TRIGGER IF EXISTS " & Q(table & "_sqlce_insert"), "DROP TRIGGER IF EXISTS " & Q(table & "_sqlce_update")}
            If sets.Count > 0 Then
                steps.Add("CREATE TRIGGER " & Q(table & "_sqlce_insert") & " AFTER INSERT" & body)
                steps.Add("CREATE TRIGGER " & Q(table & "_sqlce_update") & " AFTER UPDATE" & body)
            End If
            For Each s In steps
                Using c As New SqliteCommand(s, conn)
                    c.ExecuteNonQuery()
                End Using
            Next
        End Sub

        Public Function ExecuteScalar() As Object
            Dim c = Prepare()
            If c Is Nothing Then Return Nothing
            Using c
                Return c.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader() As SqlCeDataReader
            Dim c = Prepare()
            If c Is Nothing Then c = New SqliteCommand("SELECT NULL WHERE 0", Connection.Inner)
            Return New SqlCeDataReader(c, Connection)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            proto.Dispose()
        End Sub

        ' A fresh SQLite command per execution (so several readers may stay open, as in SQL Server Compact),
        ' with the SQL Server Compact dialect turned into SQLite. Returns Nothing after an ALTER COLUMN.
        Private Function Prepare() As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command needs an open connection.")
            End If
            Dim sql As String = CommandText
            Dim alter = Regex.Match(sql, "^\s*ALTER\s+TABLE\s+(\S+)\s+ALTER\s+COLUMN\s+(\S+)\s+(.+?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If alter.Success Then
                AlterColumn(Unquote(alter.Groups(1).Value), Unquote(alter.Groups(2).Value), alter.Groups(3).Value)
                Return Nothing
            End If
            sql = Regex.Replace(sql, "^\s*SELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))\s+(.*?)\s*;?\s*$", "SELECT $1$4 LIMIT $2$3", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\s*\.\s*TABLES\b", TablesView, RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\s*\.\s*COLUMNS\b", ColumnsView, RegexOptions.IgnoreCase)
            Dim c = DirectCast(proto.Clone(), SqliteCommand)
            c.Connection = Connection.Inner
            c.CommandText = sql
            Return c
        End Function

        Private Const UserTables As String = "FROM sqlite_master m WHERE m.type = 'table' AND substr(m.name, 1, 7) <> 'sqlite_'"

        Private Const TablesView As String = "(SELECT NULL AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, m.name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE, " &
            "NULL AS TABLE_GUID, NULL AS DESCRIPTION, NULL AS TABLE_PROPID, NULL AS DATE_CREATED, NULL AS DATE_MODIFIED " & UserTables & ")"

        Private Const ColumnsView As String = "(SELECT NULL AS TABLE_CATALOG, NULL AS TABLE_SCHEMA, m.name AS TABLE_NAME, p.name AS COLUMN_NAME, " &
            "NULL AS COLUMN_GUID, NULL AS COLUMN_PROPID, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value IS NOT NULL AS COLUMN_HASDEFAULT, " &
            "p.dflt_value AS COLUMN_DEFAULT, NULL AS COLUMN_FLAGS, CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, " &
            "lower(trim(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END)) AS DATA_TYPE, " &
            "NULL AS TYPE_GUID, CASE WHEN instr(p.type, '(') > 0 AND (lower(p.type) LIKE '%char%' OR lower(p.type) LIKE '%binary%') " &
            "THEN CAST(trim(substr(p.type, instr(p.type, '(') + 1, instr(p.type, ')') - instr(p.type, '(') - 1)) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH " &
            "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND substr(m.name, 1, 7) <> 'sqlite_')"

        Private Shared Function Unquote(name As String) As String
            Return name.Trim("["c, "]"c, """"c, "`"c)
        End Function

        Private Shared Function Q(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        ' SQLite cannot change a column's type: rebuild the table with the same columns, only this one's type changed.
        Private Sub AlterColumn(table As String, column As String, newType As String)
            ' SQLite refuses DROP TABLE while any statement is pending, so close the readers left open on this connection.
            For Each r In Connection.OpenReaders.ToArray()
                r.Close()
            Next
            Dim conn = Connection.Inner
            Dim cols As New List(Of String), names As New List(Of String), keys As New SortedList(Of Integer, String)
            Dim found As Boolean = False
            Using info As New SqliteCommand("SELECT name, type, ""notnull"", dflt_value, pk FROM pragma_table_info(@t)", conn)
                info.Parameters.AddWithValue("@t", table)
                Using r = info.ExecuteReader()
                    Do While r.Read()
                        Dim name As String = r.GetString(0)
                        Dim dflt As String = If(r.IsDBNull(3), "", " DEFAULT " & r.GetString(3))
                        names.Add(Q(name))
                        If String.Equals(name, column, StringComparison.OrdinalIgnoreCase) Then
                            ' the default stays, as in SQL Server Compact; NULL / NOT NULL come from the new text
                            cols.Add(Q(name) & " " & newType & If(Regex.IsMatch(newType, "\bDEFAULT\b", RegexOptions.IgnoreCase), "", dflt))
                            found = True
                        Else
                            cols.Add(Q(name) & " " & r.GetString(1) & If(Convert.ToInt64(r(2)) <> 0, " NOT NULL", "") & dflt)
                        End If
                        If Convert.ToInt64(r(4)) > 0 Then keys.Add(CInt(r(4)), Q(name))
                    Loop
                End Using
            End Using
            If Not found Then Throw New InvalidOperationException("The column " & column & " does not exist in table " & table & ".")
            If keys.Count > 0 Then cols.Add("PRIMARY KEY (" & String.Join(", ", keys.Values) & ")")
            Dim indexes As New List(Of String)
            Using idx As New SqliteCommand("SELECT sql FROM sqlite_master WHERE type IN ('index', 'trigger') AND tbl_name = @t AND sql IS NOT NULL", conn)
                idx.Parameters.AddWithValue("@t", table)
                Using r = idx.ExecuteReader()
                    Do While r.Read()
                        indexes.Add(r.GetString(0))
                    Loop
                End Using
            End Using
            Dim temp As String = Q(table & "_sqlce_rebuild")
            Dim list As String = String.Join(", ", names)
            Using tx = conn.BeginTransaction()
                Dim steps As New List(Of String) From {
                    "CREATE TABLE " & temp & " (" & String.Join(", ", cols) & ")",
                    "INSERT INTO " & temp & " (" & list & ") SELECT " & list & " FROM " & Q(table),
                    "DROP TABLE " & Q(table),
                    "ALTER TABLE " & temp & " RENAME TO " & Q(table)}
                steps.AddRange(indexes)
                For Each s In steps
                    Using c As New SqliteCommand(s, conn, tx)
                        c.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Sub
    End Class

    Public Class SqlCeDataReader
        Implements IDisposable

        Private ReadOnly command As SqliteCommand
        Private ReadOnly owner As SqlCeConnection
        Private reader As SqliteDataReader

        Friend Sub New(command As SqliteCommand, owner As SqlCeConnection)
            Me.command = command
            Me.owner = owner
            reader = command.ExecuteReader()
            owner.OpenReaders.Add(Me)
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return reader(i)
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Public Function GetValue(i As Integer) As Object
            Return reader.GetValue(i)
        End Function

        Public Function GetName(i As Integer) As String
            Return reader.GetName(i)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return reader.IsDBNull(i)
        End Function

        Public Sub Close()
            If reader Is Nothing Then Return
            reader.Dispose()
            command.Dispose()
            reader = Nothing
            owner.OpenReaders.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ' A text given for a datetime column as yyyy-MM-dd HH:mm:ss: the program writes dates in the
    ' culture's format or as that; text that is no date is kept as it is.
    <SqliteFunction(Name:="sqlce_datetime", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class SqlCeDateTime
        Inherits SqliteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            Dim d As DateTime
            If TypeOf args(0) Is String AndAlso DateTime.TryParse(CStr(args(0)), Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then
                Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If
            Return args(0)
        End Function
    End Class

    Public Class SqlCeEngine
        Public Property LocalConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        ' Makes the empty database file (and its folder); an existing file is an error, as in SQL Server Compact.
        Public Sub CreateDatabase()
            Dim file As String = SqlCeConnection.DataSourcePath(LocalConnectionString)
            If IO.File.Exists(file) Then Throw New IOException("The database file already exists: " & file)
            Dim folder As String = Path.GetDirectoryName(file)
            If folder <> "" Then Directory.CreateDirectory(folder)
            SqliteConnection.CreateFile(file)
        End Sub
    End Class

End Namespace
