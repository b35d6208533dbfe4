Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Network authentication of the users (selection type networkauthorisation): a user's password
''' is checked by an LDAP simple bind to the sign-in server, with a cache of the passwords that
''' passed so a user can still log in while the server cannot be reached.
''' The server is the one the user settings name: its address is users.netauthserverip (setting
''' users_netauthserverip) and users.netauthserverdomain (setting users_netauthserverdomain) is an
''' LDAP path, "LDAP://domain[:port][/base DN]". With a base DN the user binds as
''' uid=name,base DN; without one as name@domain, the form Active Directory takes. The port is
''' 389 unless the path names one.
''' The LDAP exchange is written here on a plain TCP connection (a bind request and its answer),
''' so it behaves the same on every platform.
''' The work runs on a thread: testconnection and authenticate start it, waittotestconnection and
''' waittoauthenticate wait for it (no longer than the connect and answer timeouts).
''' </summary>
Public Class classUserAuthenticator

    Public Enum enumuserauthprogress
        idle = 0
        connecting = 1
        ''' <summary>
        ''' The server answered.
        ''' </summary>
        connected = 2
        ''' <summary>
        ''' No answer from the server: no connection, a timeout, or no server set.
        ''' </summary>
        notconnected = 3
        authenticating = 4
    End Enum

    Public Enum enumUserAuthenticateResult
        ''' <summary>
        ''' The server could not say (not reached, busy or unavailable): the cache may decide.
        ''' </summary>
        nottested = 0
        testedandpassed = 1
        testedandfailed = 2
    End Enum

    Public status As enumuserauthprogress = enumuserauthprogress.idle
    Public result As enumUserAuthenticateResult = enumUserAuthenticateResult.nottested

    Public Const LDAPPORT As Integer = 389
    Private Const CONNECTTIMEOUT As Integer = 3000
    Private Const ANSWERTIMEOUT As Integer = 5000

    ' LDAP result codes that say the server could not check the password now.
    Private Const LDAP_SUCCESS As Integer = 0
    Private Const LDAP_BUSY As Integer = 51
    Private Const LDAP_UNAVAILABLE As Integer = 52

    ''' <summary>
    ''' Cached passwords are rows "netauthcache_name" of the default database's config table,
    ''' holding "salt:hash" (PBKDF2, base 64); the password itself is never stored.
    ''' </summary>
    Private Const CACHEPREFIX As String = "netauthcache_"
    Private Const HASHITERATIONS As Integer = 10000

    Private worker As Thread
    ''' <summary>
    ''' Counts the jobs started; a job that ends after its wait gave up does not report.
    ''' </summary>
    Private jobno As Integer
    Private ReadOnly jobslock As New Object

    ''' <summary>
    ''' The user and password of the last authenticate, kept in memory only until
    ''' getcachedpassword has checked them against the cache.
    ''' </summary>
    Private lastusername As String = ""
    Private lastpassword As String = ""

#Region "server"

    ''' <summary>
    ''' Starts asking the server for an (anonymous) bind: status becomes connected when it
    ''' answers, whatever it answers, else notconnected.
    ''' </summary>
    Public Sub testconnection()
        startjob(enumuserauthprogress.connecting, "", "")
    End Sub

    Public Sub waittotestconnection()
        waitforjob()
    End Sub

    ''' <summary>
    ''' Starts checking username's password with the server. result becomes testedandpassed when
    ''' the bind succeeds, testedandfailed when the server refuses it, nottested when the server
    ''' gives no answer or is busy. An empty password fails at once, without asking the server: a
    ''' bind without a password would be an anonymous one.
    ''' </summary>
    Public Sub authenticate(ByVal username As String, ByVal password As String)
        If password Is Nothing Then password = ""
        lastusername = username
        lastpassword = password
        startjob(enumuserauthprogress.authenticating, bindname(username), password)
    End Sub

    Public Sub waittoauthenticate()
        waitforjob()
    End Sub

    ''' <summary>
    ''' Runs one bind on a thread. The server's address and port are taken from the settings now,
    ''' on the caller's thread.
    ''' </summary>
    Private Sub startjob(ByVal firststatus As enumuserauthprogress, ByVal name As String, ByVal password As String)
        Dim server As IPAddress = globals.users.netauthserverip
        Dim port As Integer = serverport()
        Dim authenticating As Boolean = (firststatus = enumuserauthprogress.authenticating)
        Dim thisjob As Integer
        SyncLock jobslock
            jobno += 1
            thisjob = jobno
            status = firststatus
            result = enumUserAuthenticateResult.nottested
        End SyncLock
        worker = New Thread(Sub()
                                Dim asked As Boolean = Not authenticating OrElse password <> ""
                                Dim code As Integer = -1
                                If asked Then code = bind(server, port, name, password)
                                SyncLock jobslock
                                    If thisjob = jobno Then
                                        If Not asked Then
                                            status = enumuserauthprogress.idle
                                        ElseIf code >= 0 Then
                                            status = enumuserauthprogress.connected
                                        Else
                                            status = enumuserauthprogress.notconnected
                                        End If
                                        If authenticating Then result = judge(asked, code)
                                    End If
                                End SyncLock
                            End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Shared Function judge(ByVal asked As Boolean, ByVal code As Integer) As enumUserAuthenticateResult
        If Not asked Then Return enumUserAuthenticateResult.testedandfailed
        If code = LDAP_SUCCESS Then Return enumUserAuthenticateResult.testedandpassed
        If code < 0 Or code = LDAP_BUSY Or code = LDAP_UNAVAILABLE Then Return enumUserAuthenticateResult.nottested
        Return enumUserAuthenticateResult.testedandfailed
    End Function

    ''' <summary>
    ''' Waits for the running job; one that is not done by the timeouts counts as no answer.
    ''' </summary>
    Private Sub waitforjob()
        If worker Is Nothing Then Return
        If Not worker.Join(CONNECTTIMEOUT + ANSWERTIMEOUT + 1000) Then
            SyncLock jobslock
                jobno += 1
                status = enumuserauthprogress.notconnected
                result = enumUserAuthenticateResult.nottested
            End SyncLock
        End If
        worker = Nothing
    End Sub

    ''' <summary>
    ''' The parts of the LDAP path of users.netauthserverdomain.
    ''' </summary>
    Private Shared Sub parsedomain(ByRef domain As String, ByRef port As Integer, ByRef basedn As String)
        Dim path As String = globals.users.netauthserverdomain
        If path Is Nothing Then path = ""
        path = path.Trim
        If path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then path = path.Substring(7)
        basedn = ""
        Dim slash As Integer = path.IndexOf("/"c)
        If slash >= 0 Then
            basedn = path.Substring(slash + 1).Trim
            path = path.Substring(0, slash)
        End If
        port = LDAPPORT
        Dim colon As Integer = path.LastIndexOf(":"c)
        If colon >= 0 Then
            If Not Integer.TryParse(path.Substring(colon + 1), port) OrElse port < 1 OrElse port > 65535 Then port = LDAPPORT
            path = path.Substring(0, colon)
        End If
        domain = path.Trim
    End Sub

    Private Shared Function serverport() As Integer
        Dim domain As String = "", port As Integer, basedn As String = ""
        parsedomain(domain, port, basedn)
        Return port
    End Function

    Private Shared Function bindname(ByVal username As String) As String
        Dim domain As String = "", port As Integer, basedn As String = ""
        parsedomain(domain, port, basedn)
        If basedn <> "" Then Return "uid=" & escapedn(username) & "," & basedn
        If domain <> "" Then Return username & "@" & domain
        Return username
    End Function

    ''' <summary>
    ''' username as an attribute value of a DN (RFC 4514).
    ''' </summary>
    Private Shared Function escapedn(ByVal value As String) As String
        Dim sb As New Text.StringBuilder
        For n As Integer = 0 To value.Length - 1
            Dim c As Char = value(n)
            If ",+""\<>;=".IndexOf(c) >= 0 Or (n = 0 And (c = " "c Or c = "#"c)) Or (n = value.Length - 1 And c = " "c) Then
                sb.Append("\"c)
            End If
            sb.Append(c)
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' One LDAP v3 simple bind of name with password at server:port. Returns the server's result
    ''' code (0 success, 49 invalid credentials, ...), or -1 when no answer came.
    ''' </summary>
    Private Shared Function bind(ByVal server As IPAddress, ByVal port As Integer, ByVal name As String, ByVal password As String) As Integer
        If server Is Nothing Then Return -1
        Dim client As TcpClient = Nothing
        Try
            client = New TcpClient(server.AddressFamily)
            Dim connecting As IAsyncResult = client.BeginConnect(server, port, Nothing, Nothing)
            If Not connecting.AsyncWaitHandle.WaitOne(CONNECTTIMEOUT) Then Return -1
            client.EndConnect(connecting)
            Dim stream As NetworkStream = client.GetStream
            stream.ReadTimeout = ANSWERTIMEOUT
            stream.WriteTimeout = ANSWERTIMEOUT

            ' BindRequest ::= [APPLICATION 0] SEQUENCE { version INTEGER (3), name LDAPDN,
            ' authentication [0] simple password }, in an LDAPMessage with message id 1.
            Dim request() As Byte = ber(&H30, join(ber(&H2, New Byte() {1}), _
                                       ber(&H60, join(ber(&H2, New Byte() {3}), _
                                                      ber(&H4, Text.Encoding.UTF8.GetBytes(name)), _
                                                      ber(&H80, Text.Encoding.UTF8.GetBytes(password))))))
            stream.Write(request, 0, request.Length)

            Dim code As Integer = readresultcode(stream)

            ' UnbindRequest ::= [APPLICATION 2] NULL, message id 2; the server closes then.
            If code >= 0 Then
                Dim unbind() As Byte = ber(&H30, join(ber(&H2, New Byte() {2}), ber(&H42, New Byte() {})))
                Try
                    stream.Write(unbind, 0, unbind.Length)
                Catch ex As Exception
                End Try
            End If
            Return code
        Catch ex As Exception
            Return -1
        Finally
            If client IsNot Nothing Then client.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads one LDAPMessage and gives the resultCode of its BindResponse ([APPLICATION 1]) or of
    ''' a notice of disconnection ([APPLICATION 24]); -1 for anything else.
    ''' </summary>
    Private Shared Function readresultcode(ByVal stream As IO.Stream) As Integer
        Dim head() As Byte = readbytes(stream, 2)
        If head(0) <> &H30 Then Return -1
        Dim length As Integer = head(1)
        If (length And &H80) <> 0 Then
            Dim lengthbytes As Integer = length And &H7F
            If lengthbytes < 1 Or lengthbytes > 3 Then Return -1
            length = 0
            For Each b As Byte In readbytes(stream, lengthbytes)
                length = (length << 8) Or b
            Next
        End If
        Dim message() As Byte = readbytes(stream, length)

        Dim pos As Integer = 0
        Dim content() As Byte = Nothing
        If readelement(message, pos, &H2, content) Then
            Dim optag As Byte = 0
            If pos < message.Length Then optag = message(pos)
            If (optag = &H61 Or optag = &H78) AndAlso readelement(message, pos, optag, content) Then
                Dim oppos As Integer = 0
                Dim code() As Byte = Nothing
                If readelement(content, oppos, &HA, code) AndAlso code.Length >= 1 Then
                    Dim value As Integer = 0
                    For Each b As Byte In code
                        value = (value << 8) Or b
                    Next
                    Return value
                End If
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Reads the element at pos of data when its tag is tag: content gets its content and pos
    ''' moves past it.
    ''' </summary>
    Private Shared Function readelement(ByVal data() As Byte, ByRef pos As Integer, ByVal tag As Byte, ByRef content() As Byte) As Boolean
        If pos + 2 > data.Length OrElse data(pos) <> tag Then Return False
        Dim length As Integer = data(pos + 1)
        Dim start As Integer = pos + 2
        If (length And &H80) <> 0 Then
            Dim lengthbytes As Integer = length And &H7F
            If lengthbytes < 1 Or lengthbytes > 3 Or start + lengthbytes > data.Length Then Return False
            length = 0
            For n As Integer = 0 To lengthbytes - 1
                length = (length << 8) Or data(start + n)
            Next
            start += lengthbytes
        End If
        If start + length > data.Length Then Return False
        ReDim content(length - 1)
        Array.Copy(data, start, content, 0, length)
        pos = start + length
        Return True
    End Function

    Private Shared Function readbytes(ByVal stream As IO.Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim got As Integer = 0
        Do While got < count
            Dim n As Integer = stream.Read(data, got, count - got)
            If n <= 0 Then Throw New IO.EndOfStreamException
            got += n
        Loop
        Return data
    End Function

    ''' <summary>
    ''' A BER element: tag, definite length, content.
    ''' </summary>
    Private Shared Function ber(ByVal tag As Byte, ByVal content() As Byte) As Byte()
        Dim element As New List(Of Byte)
        element.Add(tag)
        If content.Length < &H80 Then
            element.Add(CByte(content.Length))
        Else
            Dim lengthbytes As New List(Of Byte)
            Dim length As Integer = content.Length
            Do While length > 0
                lengthbytes.Insert(0, CByte(length And &HFF))
                length >>= 8
            Loop
            element.Add(CByte(&H80 Or lengthbytes.Count))
            element.AddRange(lengthbytes)
        End If
        element.AddRange(content)
        Return element.ToArray
    End Function

    Private Shared Function join(ByVal ParamArray parts()() As Byte) As Byte()
        Dim all As New List(Of Byte)
        For Each part As Byte() In parts
            all.AddRange(part)
        Next
        Return all.ToArray
    End Function

#End Region

#Region "password cache"

    ''' <summary>
    ''' Remembers that password passed the server for username (as a salted hash).
    ''' </summary>
    Public Sub updatecachedpassword(ByVal username As String, ByVal password As String)
        If password Is Nothing OrElse password = "" Then Return
        Dim salt(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using
        Dim stored As String = Convert.ToBase64String(salt) & ":" & Convert.ToBase64String(hash(password, salt))
        Dim changed As Integer
        If SQL.DB_Open() Then
            If SQL.Run_Statement("UPDATE config SET value=@p0 WHERE lookup=@p1", changed, stored, CACHEPREFIX & username) AndAlso changed = 0 Then
                SQL.Run_Statement("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", changed, CACHEPREFIX & username, stored)
            End If
        End If
        SQL.DB_Open(False)
    End Sub

    ''' <summary>
    ''' Only a hash is cached, so the cached password cannot be given back as text. Instead the
    ''' password of the last authenticate for username is checked against the cache: when it is
    ''' the cached one, password gets it and the result is True (so the caller's comparison
    ''' passes); otherwise the result is False. The remembered password is dropped either way.
    ''' </summary>
    Public Function getcachedpassword(ByVal username As String, ByRef password As String) As Boolean
        Dim attempt As String = lastpassword
        Dim attemptuser As String = lastusername
        lastpassword = ""
        lastusername = ""
        If attempt = "" OrElse attemptuser <> username Then Return False

        Dim stored As String = ""
        If SQL.DB_Open() Then
            Dim found As List(Of String()) = SQL.Get_Rows("SELECT value FROM config WHERE lookup=@p0", CACHEPREFIX & username)
            If found IsNot Nothing AndAlso found.Count > 0 Then stored = found(0)(0)
        End If
        SQL.DB_Open(False)

        Dim parts() As String = stored.Split(":"c)
        If parts.Length <> 2 Then Return False
        Try
            Dim expected() As Byte = Convert.FromBase64String(parts(1))
            Dim actual() As Byte = hash(attempt, Convert.FromBase64String(parts(0)))
            If expected.Length <> actual.Length Then Return False
            Dim difference As Integer = 0
            For n As Integer = 0 To actual.Length - 1
                difference = difference Or (expected(n) Xor actual(n))
            Next
            If difference <> 0 Then Return False
        Catch ex As FormatException
            Return False
        End Try
        password = attempt
        Return True
    End Function

    Public Sub clearsinglecached(ByVal username As String)
        Dim changed As Integer
        If SQL.DB_Open() Then
            SQL.Run_Statement("DELETE FROM config WHERE lookup=@p0", changed, CACHEPREFIX & username)
        End If
        SQL.DB_Open(False)
        If lastusername = username Then
            lastusername = ""
            lastpassword = ""
        End If
    End Sub

    Public Sub clearallcached()
        Dim changed As Integer
        If SQL.DB_Open() Then
            SQL.Run_Statement("DELETE FROM config WHERE lookup LIKE @p0", changed, CACHEPREFIX & "%")
        End If
        SQL.DB_Open(False)
        lastusername = ""
        lastpassword = ""
    End Sub

    Private Shared Function hash(ByVal password As String, ByVal salt() As Byte) As Byte()
        Using kdf As New Rfc2898DeriveBytes(Text.Encoding.UTF8.GetBytes(password), salt, HASHITERATIONS)
            Return kdf.GetBytes(32)
        End Using
    End Function

#End Region

End Class
