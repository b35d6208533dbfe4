Imports System.Globalization
Imports System.Threading
Imports Xunit
Imports ADP600

''' <summary>
''' The users: protection presets, login with PIN or tag and its lockout, PIN changes, a new user at
''' high protection, and network sign-in against an LDAP server on this machine.
''' </summary>
<Collection("database")>
Public Class UsersTests
    Implements IClassFixture(Of InstrumentFixture)

    ''' <summary>
    ''' A line written to this file stands for a tag held to the simulated RFID reader.
    ''' </summary>
    Private Const RFIDFILE As String = "\SDMemory\ADP600\Simulator\rfid.txt"

    ''' <summary>
    ''' xUnit builds a new instance for each test. Every test therefore starts with users reloaded
    ''' from the database and nobody logged in.
    ''' </summary>
    Public Sub New(ByVal fixture As InstrumentFixture)
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        users.loadfromdatabase()
        users.logoutuser()
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.none
    End Sub

    ''' <summary>
    ''' The protection level with its preset, and the operator's PIN for its PIN length.
    ''' </summary>
    Friend Shared Sub Protect(ByVal level As classusers.protectionlevels)
        ' Applying the preset after setting the level fills in pinlength and the other login
        ' settings that the PIN below depends on.
        users.protectionlevel = level
        users.setpresetprotectionlevel()
        Dim op As classusers.classmember = users.member(users.findname("operator"))
        ' The PIN is the last pinlength digits of "0123". A length of 4 gives "0123", and a length
        ' of 3 gives "123".
        op.pin = "0123".Substring(4 - users.pinlength)
        op.active = 1
        op.failedlogin = 0
        op.tagid = ""
        ' All fifteen history slots are cleared, and the member is saved. Earlier tests' PIN
        ' changes, lockouts and tags then cannot affect this one.
        For n As Integer = 0 To 14
            op.prevpins(n) = Nothing
        Next
        op.save()
    End Sub

    <Fact>
    Public Sub PresetsSetHowUsersLogIn()
        ' There is one row per protection level 0 to 4. The columns are selectiontype, pinlength,
        ' keeploggedin, maxage, prohibitrecycling and userlockout. For example, row 3 means a
        ' 4-digit PIN, no staying logged in, a maximum age of 120, 10 recycled PINs barred and a
        ' lockout after 5 failures.
        Dim expected(,) As Integer = {{0, 3, 0, 0, 0, 0}, {0, 3, 30, 0, 0, 0}, {1, 4, 30, 0, 0, 0}, {1, 4, 0, 120, 10, 5}, {3, 8, 0, 120, 10, 5}}
        ' Repeat is set first, so the preset's switch back to once can be seen.
        config.read.recurrence = RECURRENCES.repeat
        ' Member 2 is given a PIN other than "000". Otherwise the keeploggedin column would be
        ' overridden, as the end of this test shows.
        users.member(2).pin = "999"
        For level As Integer = 0 To 4
            users.protectionlevel = CType(level, classusers.protectionlevels)
            users.setpresetprotectionlevel()
            Assert.Equal(New Integer() {expected(level, 0), expected(level, 1), expected(level, 2), expected(level, 3), expected(level, 4), expected(level, 5)},
                         New Integer() {users.selectiontype, users.pinlength, users.keeploggedin, users.maxage, users.prohibitrecycling, users.userlockout})
        Next
        ' cfr protection turns repeated reading off.
        Assert.Equal(RECURRENCES.once, CType(config.read.recurrence, RECURRENCES))
        ' The administrator on the all-zero PIN turns user tracking off: nobody stays logged in.
        users.member(2).pin = "000"
        ' The preset is re-applied with that PIN in place. keeploggedin comes out 0 whatever the
        ' level's own row holds.
        users.protectionlevel = classusers.protectionlevels.low
        users.setpresetprotectionlevel()
        Assert.Equal(0, users.keeploggedin)
    End Sub

    <Fact>
    Public Sub FiveWrongPinsLockTheUserOut()
        Protect(classusers.protectionlevels.high)
        For attempt As Integer = 1 To 5
            ' Each wrong PIN raises a popup, which is answered with button 0. The fifth failure is
            ' the one that locks the user out.
            Call New Screens().Text("operator").Pin("9999").Popup(0).Run(Sub() Assert.False(users.login("Login")))
        Next
        Dim op As classusers.classmember = users.member(users.findname("operator"))
        Assert.Equal(0, CInt(op.active))
        Assert.NotEqual("", op.lockedoutinfo)
        Assert.True(ResultsTests.LogHas("User operator failed to login. (Attempt 5)"))
        Assert.True(ResultsTests.LogHas("User operator locked out."))
        ' Locked out, the right PIN is refused too.
        Call New Screens().Text("operator").Pin("0123").Popup(0).Run(Sub() Assert.False(users.login("Login")))
        Assert.Equal(0, users.loggedin)
        ' and so is their tag.
        op.tagid = "04A1B2C3D5"
        ' The simulator folder may not exist yet. The tag file is written only while the name
        ' prompt is on screen, so login picks up the tag there.
        IO.Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        Call New Screens().Answer(Of frm_UIAlphaEntry)(Sub(f) IO.File.WriteAllText(RFIDFILE, "04A1B2C3D5" & vbLf)) _
            .Run(Sub() Assert.False(users.login("Login")))
        ' The file is removed so later logins don't read the tag.
        IO.File.Delete(RFIDFILE)
        Assert.Equal(0, users.loggedin)
        ' Protect sets active to 1, clears failedlogin and the tag, and saves. This lifts the
        ' lockout so the right PIN works again.
        Protect(classusers.protectionlevels.high)
        Call New Screens().Text("operator").Pin("0123").Run(Sub() Assert.True(users.login("Login")))
        Assert.Equal("operator", users.loggedinuser.name)
    End Sub

    <Fact>
    Public Sub AUsersTagOnTheReaderLogsThemInAndTheirNameIsOfferedNextTime()
        Protect(classusers.protectionlevels.high)
        Dim op As classusers.classmember = users.member(users.findname("operator"))
        op.tagid = "04A1B2C3D5"
        op.save()
        IO.Directory.CreateDirectory("\SDMemory\ADP600\Simulator")
        ' A file left by an earlier run would log someone in before the prompt appears, so it is
        ' removed first.
        IO.File.Delete(RFIDFILE)
        Call New Screens().Answer(Of frm_UIAlphaEntry)(Sub(f) IO.File.WriteAllText(RFIDFILE, "04A1B2C3D5" & vbLf)) _
            .Run(Sub() Assert.True(users.login("Login")))
        Assert.Equal("operator", users.loggedinuser.name)
        IO.File.Delete(RFIDFILE)
        ' The name of the last user is offered for the next login, for ten minutes.
        users.logoutuser()
        Dim offered As New List(Of String)
        ' Nine minutes falls within the ten-minute window and 65 falls outside it. That gives
        ' "operator" and then an empty name.
        For Each minutesago As Integer In New Integer() {9, 65}
            users.timeloggedin = Now.AddMinutes(-minutesago)
            Call New Screens().Answer(Of frm_UIAlphaEntry)(Sub(f)
                                                              offered.Add(alphain.text)
                                                              ' Quit abandons the login once the offered name has
                                                              ' been recorded. The result of login is ignored
                                                              ' here.
                                                              Screens.Tap(f, "picQuit")
                                                          End Sub).Run(Sub() users.login("Login"))
        Next
        Assert.Equal(New String() {"operator", ""}, offered)
    End Sub

    <Fact>
    Public Sub TheEngineersPinAndTheFactoryTagsAreSettingsKeptOverALoad()
        ' The settings are kept so the Run_Statement calls at the end can write them back and
        ' leave the database as it was.
        Dim saved() As String = {users.engineerpin, users.factorytagids}
        Dim affected As Integer
        ' The database is opened before each batch of statements, and affected receives the row
        ' count.
        SQL.DB_Open()
        SQL.Run_Statement("UPDATE config SET value='*1234' WHERE lookup='users_engineerpin'", affected)
        SQL.Run_Statement("UPDATE config SET value='0A0B0C0D0E' WHERE lookup='users_factorytagids'", affected)
        users.loadfromdatabase()
        ' The engineer's PIN is read from the config table into member 1 on load.
        Assert.Equal("*1234", users.member(1).pin)
        Assert.False(users.findtagid("001547634C", 0))
        SQL.DB_Open()
        ' The saved values are passed as parameter @p0, then reloaded so the users list matches
        ' them again.
        SQL.Run_Statement("UPDATE config SET value=@p0 WHERE lookup='users_engineerpin'", affected, saved(0))
        SQL.Run_Statement("UPDATE config SET value=@p0 WHERE lookup='users_factorytagids'", affected, saved(1))
        users.loadfromdatabase()
    End Sub

    <Fact>
    Public Sub ANewPinGoesIntoTheHistoryAndOldPinsAreRefused()
        Protect(classusers.protectionlevels.high)
        Dim index As Integer = users.findname("operator")
        ' changepin asks for the new PIN twice, and both entries must match.
        Call New Screens().Pin("1111").Pin("1111").Run(Sub() Assert.True(users.changepin(index)))
        Call New Screens().Pin("2222").Pin("2222").Run(Sub() Assert.True(users.changepin(index)))
        ' prevpins holds the earlier PINs newest first, separated by tabs. After two changes the
        ' PIN is 2222, with 1111 and then 0123 behind it.
        Assert.Equal(New String() {"2222", "1111" & vbTab & "0123"}, ResultsTests.Rows("SELECT pin, prevpins FROM users WHERE name='operator'", SQL.DEFAULT_DATABASE)(0))
        Assert.True(ResultsTests.LogHas("User operator PIN changed."))
        ' Any of the last ten, or the PIN itself, is refused.
        For Each old As String In New String() {"0123", "2222"}
            ' Reusing the current PIN or one from the history is refused with a popup, which is
            ' answered with button 0.
            Call New Screens().Pin(old).Pin(old).Popup(0).Run(Sub() Assert.False(users.changepin(index)))
        Next
        ' Two entries that differ are asked again, or given up.
        Call New Screens().Pin("3333").Pin("3334").Answer(Of frm_UIPopupMessage)(Sub(f) Screens.Tap(f, "picQuit")).Run(Sub() Assert.False(users.changepin(index)))
        Assert.Equal("2222", users.member(index).pin)
    End Sub

    <Fact>
    Public Sub ANewUserAtHighProtectionIsReviewedBeforeItIsMade()
        Protect(classusers.protectionlevels.high)
        Dim newuser As New classusers.classmember
        ' Cancel on the review makes no user.
        Call New Screens().Text("trainee").Text("Tom Trainee").Pin("4321").Pin("4321").Item(1) _
            .Answer(Of frmMenuSetupUsersCFRReview)(Sub(f) Screens.Tap(f, "picCancel")) _
            .Run(Sub() Assert.False(users.createnewuser(newuser, True, True)))
        Call New Screens().Text("trainee").Text("Tom Trainee").Pin("4321").Pin("4321").Item(1) _
            .Answer(Of frmMenuSetupUsersCFRReview)(Sub(f) Screens.Tap(f, "picConfirm")) _
            .Run(Sub() Assert.True(users.createnewuser(newuser, True, True)))
        Assert.Equal(New String() {"trainee", "Tom Trainee", "4321", "calibrator"}, New String() {newuser.name, newuser.actualname, newuser.pin, newuser.usertype})
        ' The user is added and then reloaded to show it was stored. The Finally removes it even
        ' when an assertion fails.
        users.add(newuser)
        Try
            users.loadfromdatabase()
            Assert.Equal("Tom Trainee", users.member(users.findname("trainee")).actualname)
            ' A user with the data right gets an account on the instrument's file server.
            Assert.True(colourandconnect.NTLMDeleteUser("trainee"))
        Finally
            users.remove("trainee")
        End Try
        ' findname returns -1 for a name that isn't present.
        Assert.Equal(-1, users.findname("trainee"))
    End Sub

    <Fact>
    Public Sub NetworkSignInBindsToTheServerAndUsesTheCacheWhenItIsAway()
        users.protectionlevel = classusers.protectionlevels.high
        users.setpresetprotectionlevel()
        ' Network authorisation is set after the preset, which would otherwise replace it.
        users.selectiontype = classusers.selectiontypes.networkauthorisation
        ' The server is the one of the setting users_netauthserverip, never a fixed address.
        users.netauthserverip = Net.IPAddress.Loopback
        ' The port and base path match the LdapServer below.
        users.netauthserverdomain = "LDAP://global:3389/ou=people,dc=global"
        ' Saving and reloading shows the server address survives the database round trip.
        users.savesettingtodatabase()
        users.loadfromdatabase()
        Assert.Equal("127.0.0.1", users.netauthserverip.ToString)
        ' The cache is cleared first, so only a password accepted during this test can satisfy the
        ' offline login later.
        userauthenticator.clearallcached()
        Try
            Using server As New LdapServer
                ' The connection test runs asynchronously, so the wait must come before status is
                ' read.
                userauthenticator.testconnection()
                userauthenticator.waittotestconnection()
                Assert.Equal(classUserAuthenticator.enumuserauthprogress.connected, userauthenticator.status)
                Call New Screens().Text("operator").Text("wrong").Popup(0).Run(Sub() Assert.False(users.login("Login")))
                Call New Screens().Text("operator").Text(LdapServer.PASSWORD).Run(Sub() Assert.True(users.login("Login")))
                Assert.Equal("operator", users.loggedinuser.name)
                users.logoutuser()
                ' With the server stopped, only the cached credential can let the operator in.
                server.Stop()
                ' The server away: the password that passed last is taken from the cache, no other.
                Call New Screens().Text("operator").Text("wrong").Popup(0).Run(Sub() Assert.False(users.login("Login")))
                Call New Screens().Text("operator").Text(LdapServer.PASSWORD).Run(Sub() Assert.True(users.login("Login")))
                Assert.Equal("operator", users.loggedinuser.name)
            End Using
        Finally
            ' initialise runs whether the test passes or fails, so the network sign-in settings
            ' don't carry into other tests.
            users.initialise()
        End Try
    End Sub

    ''' <summary>
    ''' The startup lock: a PIN without maintenance rights is refused and the lock stays; the
    ''' administrator's PIN unlocks it.
    ''' </summary>
    <Fact>
    Public Sub TheStartupLockOpensOnlyToMaintenanceRights()
        Protect(classusers.protectionlevels.low)
        Dim stayed As Boolean
        ' The first tap asks for a PIN, and "123" is refused with a popup. stayed records that the
        ' form is still open, and the second tap takes "000".
        Call New Screens().Answer(Of frmUnlockScreen)(Sub(f)
                                                          Screens.Tap(f, "picUnlock")
                                                          stayed = f.DialogResult = Windows.Forms.DialogResult.None
                                                          Screens.Tap(f, "picUnlock")
                                                      End Sub).Pin("123").Popup(0).Pin("000") _
            .Run(Sub() Assert.Equal(Windows.Forms.DialogResult.OK, Screens.Shown(Of frmUnlockScreen)().ShowDialog()))
        Assert.True(stayed)
    End Sub

End Class

''' <summary>
''' Debian's slapd on 127.0.0.1:3389, from a folder of its own: suffix dc=global, one user
''' uid=operator,ou=people,dc=global with the password Net-pass1.
''' </summary>
Public Class LdapServer
    Implements IDisposable

    Public Const PASSWORD As String = "Net-pass1"
    ''' <summary>
    ''' Each instance gets its own folder with a unique name, so servers from separate runs don't
    ''' share files.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "adp600-ldap-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "db"))
        ' The configuration uses the mdb backend with its data in the db subfolder. It writes a
        ' pid file that Stop reads later.
        IO.File.WriteAllText(IO.Path.Combine(folder, "slapd.conf"), String.Join(vbLf, New String() {
            "include /etc/ldap/schema/core.schema", "include /etc/ldap/schema/cosine.schema", "include /etc/ldap/schema/inetorgperson.schema",
            "modulepath /usr/lib/ldap", "moduleload back_mdb", "pidfile " & folder & "/slapd.pid",
            "database mdb", "suffix ""dc=global""", "directory " & folder & "/db", ""}))
        ' The LDIF creates the suffix, the people unit and then the operator entry, parents before
        ' children.
        IO.File.WriteAllText(IO.Path.Combine(folder, "users.ldif"), String.Join(vbLf, New String() {
            "dn: dc=global", "objectClass: dcObject", "objectClass: organization", "o: global", "dc: global", "",
            "dn: ou=people,dc=global", "objectClass: organizationalUnit", "ou: people", "",
            "dn: uid=operator,ou=people,dc=global", "objectClass: inetOrgPerson", "uid: operator", "cn: Operator", "sn: Operator", "userPassword: " & PASSWORD, ""}))
        ' slapadd writes the entries straight into the database files before the daemon is
        ' started.
        Run("/usr/sbin/slapadd", "-f slapd.conf -l users.ldif")
        Start()
    End Sub

    Private Sub Run(ByVal program As String, ByVal arguments As String)
        ' Every command runs in the instance's folder, so the relative paths slapd.conf and
        ' users.ldif resolve there.
        Dim info As New ProcessStartInfo(program, arguments) With {.WorkingDirectory = folder, .UseShellExecute = False}
        Using p As Process = Process.Start(info)
            p.WaitForExit()
            ' A nonzero exit fails the test at once, rather than at a later connection attempt.
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Public Sub Start()
        Run("/usr/sbin/slapd", "-f slapd.conf -h ldap://127.0.0.1:3389/")
    End Sub

    ''' <summary>
    ''' Ends the server this started (its pid file), and waits until it is gone.
    ''' </summary>
    Public Sub [Stop]()
        Dim pidfile As String = IO.Path.Combine(folder, "slapd.pid")
        ' Without a pid file nothing is running, so the server can be stopped by the test and then
        ' again by Dispose.
        If Not IO.File.Exists(pidfile) Then Return
        Dim pid As Integer = CInt(IO.File.ReadAllText(pidfile).Trim)
        Using p As Process = Process.GetProcessById(pid)
            p.Kill()
            ' The wait is capped at ten seconds.
            p.WaitForExit(10000)
        End Using
        ' The pid file is deleted so a later Stop returns early. Start can then be called again.
        IO.File.Delete(pidfile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        ' The folder is deleted only after the server is stopped, along with its database and
        ' config.
        IO.Directory.Delete(folder, True)
    End Sub
End Class
