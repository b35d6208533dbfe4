Imports System.Data.SqlServerCe

''' <summary>
''' SQL helpers that work on the connection and command the caller hands in, so a class can keep a
''' database of its own open (the system log, the usage stats) beside the shared one of SQL. Each
''' call opens the connection on filename when it is not open yet. The SQL fragments the callers
''' give (columns, where clause, values list) are used as given. A class, not a module, because
''' SQL has functions of the same names with other parameters.
''' </summary>
Public NotInheritable Class sqlcommon

    Private Sub New()
    End Sub

    ''' <summary>
    ''' open True closes whatever the connection had open and opens filename; False only closes.
    ''' Returns False when the file cannot be opened.
    ''' </summary>
    Public Shared Function DB_Open(ByRef conn As SqlCeConnection, ByVal open As Boolean, ByVal filename As String, ByVal password As String) As Boolean
        If conn Is Nothing Then conn = New SqlCeConnection
        If conn.State <> ConnectionState.Closed Then conn.Close()
        If Not open Then Return True
        Try
            conn.ConnectionString = connectionstring(filename, password)
            conn.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Number of non-null values of column in the rows that match where ("" = all rows); 0 when the
    ''' query fails.
    ''' </summary>
    Public Shared Function Count(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                 ByVal table As String, ByVal column As String, ByVal where As String) As Integer
        Dim rows As List(Of String()) = Query(conn, cmd, filename, password, "SELECT COUNT(" & column & ") FROM " & table & wheretext(where))
        If rows Is Nothing OrElse rows.Count = 0 Then Return 0
        Return Convert.ToInt32(rows(0)(0))
    End Function

    ''' <summary>
    ''' Reads the first matching row of column (one column or a comma list, or an expression such
    ''' as max(i)) into value, the fields joined by tabs, a null as "". Returns False, leaving value
    ''' as it was, when no row matches or the query fails.
    ''' </summary>
    Public Shared Function Get_Text_Generic(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                            ByVal column As String, ByVal table As String, ByVal where As String, ByRef value As String) As Boolean
        Dim rows As List(Of String()) = Query(conn, cmd, filename, password, "SELECT " & column & " FROM " & table & wheretext(where), 1)
        If rows Is Nothing OrElse rows.Count = 0 Then Return False
        value = String.Join(vbTab, rows(0))
        Return True
    End Function

    ''' <summary>
    ''' Sets column to value (an SQL literal: a number, or text already in quotes) in the matching
    ''' rows. True only when at least one row was changed, so False also means "no such row".
    ''' </summary>
    Public Shared Function Set_Text_Generic(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                            ByVal column As String, ByVal table As String, ByVal where As String, ByVal value As String) As Boolean
        Dim changed As Integer
        Return Execute(conn, cmd, filename, password, "UPDATE " & table & " SET " & column & "=" & value & wheretext(where), changed) AndAlso changed > 0
    End Function

    ''' <summary>
    ''' Inserts one row: columns is the column list, values the matching SQL values list.
    ''' </summary>
    Public Shared Function Add_To_Table(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                        ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        Dim added As Integer
        Return Execute(conn, cmd, filename, password, "INSERT INTO " & table & " (" & columns & ") VALUES (" & values & ")", added) AndAlso added > 0
    End Function

    ''' <summary>
    ''' Deletes the matching rows. True only when at least one row went.
    ''' </summary>
    Public Shared Function Delete(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                  ByVal table As String, ByVal where As String) As Boolean
        Dim deleted As Integer
        Return Execute(conn, cmd, filename, password, "DELETE FROM " & table & wheretext(where), deleted) AndAlso deleted > 0
    End Function

    ' ---- the shared work of this class and of SQL ----

    Friend Shared Function connectionstring(ByVal filename As String, ByVal password As String) As String
        Return "Data Source=" & filename & ";Password=" & password & ";"
    End Function

    ''' <summary>
    ''' " WHERE x" for a given clause, "" for none.
    ''' </summary>
    Friend Shared Function wheretext(ByVal where As String) As String
        If where Is Nothing OrElse where.Trim = "" Then Return ""
        Return " WHERE " & where
    End Function

    ''' <summary>
    ''' Runs a statement; args become the parameters @p0, @p1, ... Returns False when it fails;
    ''' affected gets the number of rows changed.
    ''' </summary>
    Friend Shared Function Execute(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                   ByVal sqltext As String, ByRef affected As Integer, ByVal ParamArray args() As Object) As Boolean
        Dim command As SqlCeCommand = Nothing
        Try
            command = prepare(conn, cmd, filename, password, sqltext, args)
            affected = command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            affected = 0
            Return False
        Finally
            If command IsNot Nothing AndAlso command IsNot cmd Then command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs a query and returns its rows (at most maxrows, 0 = all) as texts, or Nothing when it
    ''' fails. args become the parameters @p0, @p1, ...
    ''' </summary>
    Friend Shared Function Query(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                 ByVal sqltext As String, Optional ByVal maxrows As Integer = 0, Optional ByVal args() As Object = Nothing) As List(Of String())
        Dim rows As New List(Of String())
        Dim command As SqlCeCommand = Nothing
        Try
            command = prepare(conn, cmd, filename, password, sqltext, args)
            Using reader As SqlCeDataReader = command.ExecuteReader()
                Do While (maxrows = 0 OrElse rows.Count < maxrows) AndAlso reader.Read()
                    Dim fields(reader.FieldCount - 1) As String
                    For f As Integer = 0 To reader.FieldCount - 1
                        fields(f) = astext(reader.GetValue(f))
                    Next
                    rows.Add(fields)
                Loop
            End Using
            Return rows
        Catch ex As Exception
            Return Nothing
        Finally
            If command IsNot Nothing AndAlso command IsNot cmd Then command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A field as text: null as "", dates as FormatDateAsString gives them (so they read back in
    ''' any culture), anything else as its own text.
    ''' </summary>
    Private Shared Function astext(ByVal value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
        If TypeOf value Is Date Then Return SQL.FormatDateAsString(CDate(value))
        Return Convert.ToString(value)
    End Function

    ''' <summary>
    ''' Opens the connection on filename if it is closed, then gives the command to run: cmd itself,
    ''' or, when there are parameters, a new command so that none pile up on the caller's cmd.
    ''' </summary>
    Private Shared Function prepare(ByRef conn As SqlCeConnection, ByRef cmd As SqlCeCommand, ByVal filename As String, ByVal password As String, _
                                    ByVal sqltext As String, ByVal args() As Object) As SqlCeCommand
        If (conn Is Nothing OrElse conn.State <> ConnectionState.Open) AndAlso filename <> "" Then DB_Open(conn, True, filename, password)
        If args IsNot Nothing AndAlso args.Length > 0 Then
            Dim withargs As New SqlCeCommand(sqltext, conn)
            For a As Integer = 0 To args.Length - 1
                withargs.Parameters.AddWithValue("@p" & a.ToString, args(a))
            Next
            Return withargs
        End If
        If cmd Is Nothing Then cmd = New SqlCeCommand
        cmd.Connection = conn
        cmd.CommandText = sqltext
        Return cmd
    End Function

End Class
