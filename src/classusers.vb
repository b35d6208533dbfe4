''' <summary>
''' Keeps the instrument's user accounts, user types and login protection settings, stores them in
''' the users, usertypes and config database tables, and runs the login, PIN change and new-user
''' dialogs. Members and types live in two lists addressed by position. loggedin and lastloggedin
''' are member indices, with 0 meaning nobody. initialisemembers builds indices 0 to 4 in a fixed
''' order that find, changepin, checkpinuniqueness and the lockout rules depend on. Many methods act
''' through users or globals.users rather than Me. Settings must first come from loadfromdatabase or
''' setpresetprotectionlevel, because createpin, enterpin and login read pinlength and
''' selectiontype.
''' </summary>
Public Class classusers


    ''' <summary>
    ''' User types are looked up by name from each member's usertype string, in rights() and
    ''' returnApprovalLevel. loadfromdatabase forces the entries at positions 0 and 1, and
    ''' selectusertype lists only positions 2 and above.
    ''' </summary>
    Public usertype As New List(Of classusertype)

    ''' <summary>
    ''' A member's position in this list is its identity for loggedin, lastloggedin, find and
    ''' changepin. After initialisemembers the order is unknown user, engineer, administrator,
    ''' calibrator and operator. Removing an entry shifts every later index down by one.
    ''' </summary>
    Public member As New List(Of classmember)

    ''' <summary>
    ''' setpresetprotectionlevel derives the other settings from this value. It is saved to config
    ''' as its byte number.
    ''' </summary>
    Public protectionlevel As protectionlevels

    ''' <summary>
    ''' createnewuser compares these values with &lt; and &gt;=, so the order from basic to cfr is
    ''' part of their meaning.
    ''' </summary>
    Public Enum protectionlevels As Byte
        basic = 0
        low = 1
        med = 2
        high = 3
        cfr = 4
    End Enum

    ''' <summary>
    ''' passwordEntry and frm_UIPasswordEntry report their result with these values. CHANGE makes
    ''' login run changepin for the user once that user has logged in.
    ''' </summary>
    Public Enum enumpasswordentryresult As Byte
        QUIT = 0
        ENTER = 1
        CHANGE = 2
    End Enum

    ''' <summary>
    ''' These are single-bit flags, so adding distinct members gives the same value as Or. ALL sets
    ''' all eight bits. The DATA bit decides whether add and classmember.save give a member an
    ''' NTLM/FTP account.
    ''' </summary>
    Public Enum enumrights As Byte
        NONE = 0
        [READ] = 1
        CHANGEMETHOD = 2
        EDITMETHOD = 4
        [ZERO] = 8
        [SPAN] = 16
        DATA = 32
        [SETUP] = 64
        MAINTENANCE = 128
        ALL = 255
    End Enum

    ''' <summary>
    ''' approvalstring picks its text by this numeric value, so the values must stay 0 to 3 in this
    ''' order.
    ''' </summary>
    Public Enum enumapprovals As Byte
        NONE = 0
        SUBMITTER = 1
        REVIEWER = 2
        APPROVER = 3
    End Enum
    ''' <summary>
    ''' Code compares this setting with &gt; and &lt;=. Values up to userpin use the numeric entry
    ''' form and values above it use the alphain text dialog, so the order of selectiontypes
    ''' matters.
    ''' </summary>
    Public selectiontype As selectiontypes
    Public Enum selectiontypes As Byte
        pinonly = 0
        userpin = 1
        userpassword = 2
        usercomplexpassword = 3
        networkauthorisation = 4
    End Enum

    ''' <summary>
    ''' createpin pads default PINs to this length, so it must be at least 3. disablingpin returns
    ''' this many zeros, and text entry rejects anything shorter.
    ''' </summary>
    Public pinlength As Byte
    ''' <summary>
    ''' This is a PIN age limit in days, checked against lastpinchange in login. A value of 0 turns
    ''' the check off.
    ''' </summary>
    Public maxage As Integer
    ''' <summary>
    ''' This is a time in minutes. login pre-fills the last user's name when timeloggedin is no
    ''' older than this. A value of 0 turns pre-filling off.
    ''' </summary>
    Public rememberlastuser As Integer
    ''' <summary>
    ''' changepin compares a new PIN against this many entries of prevpins and against the current
    ''' PIN. A value of 0 allows any repeat.
    ''' </summary>
    Public prohibitrecycling As Byte
    ''' <summary>
    ''' This is the number of failed logins that deactivates a member in login. A value of 0 turns
    ''' lockout and failure counting off.
    ''' </summary>
    Public userlockout As Byte
    ''' <summary>
    ''' login passes this to passwordEntry as its change option. In network authorisation it is
    ''' forced off.
    ''' </summary>
    Public fastchange As Byte
    Public pinresetonly As Byte
    ''' <summary>
    ''' setpresetprotectionlevel sets this. It is forced to 0 while the administrator's PIN equals
    ''' disablingpin, and changepin puts it back to 30 when that PIN is changed away from the
    ''' disabling value.
    ''' </summary>
    Public keeploggedin As Integer
    Public showloggeduser As Byte = 1

    ''' <summary>
    ''' This is the index into member of the current user. 0 means nobody, and the unknown user
    ''' entry stands in for that case. Set it only through loginuser and logoutuser, which keep the
    ''' time and last-user fields consistent.
    ''' </summary>
    Public loggedin As Integer
    ''' <summary>
    ''' This keeps the most recent non-zero loggedin value so that login can offer that name again.
    ''' remove adjusts or clears it when members shift.
    ''' </summary>
    Public lastloggedin As Integer
    ''' <summary>
    ''' loginuser and logoutuser both stamp this. login measures the rememberlastuser window from
    ''' it.
    ''' </summary>
    Public timeloggedin As Date

    ''' <summary>
    ''' findtagid sets this when a factory tag matches. login clears it at the start of every
    ''' attempt.
    ''' </summary>
    Public factoryengineerloggedin As Boolean = False
    ''' <summary>
    ''' initialise resets this field and the two below it to their defaults, and loadfromdatabase
    ''' can replace them from config. userauthenticator is used for network authorisation.
    ''' </summary>
    Public netauthserverip As New System.Net.IPAddress(New Byte() {192, 168, 1, 192})
    Public netauthserverdomain As String = "LDAP://global"
    Public netauthsharedpass As String = "password"
    ' The engineer's PIN and the factory engineers' tags are settings (users_engineerpin,
    ' users_factorytagids); these are their defaults.
    Public engineerpin As String = "*4191"
    ''' <summary>
    ''' This is a comma-separated list. findtagid splits it and matches each entry by exact string,
    ''' and only while the engineer member has no tag of its own.
    ''' </summary>
    Public factorytagids As String = "001547634C,001547634E,001547635B,0015476365,001547637A,0015476352," & _
        "0015476354,0015476366,0015476343,0015476374,0015476373,0F00B3C990,0015476361,0015476383," & _
        "001547636B,001547636C,05004671B9,050047A7E7,06008DBCA8,0500478E92,06008DBEB1,05004671CA,3A0027A2D5,39008F8DB1"

#Region "initialise"

    ''' <summary>
    ''' Returns the whole user system to factory state: network defaults, the low preset, the five
    ''' default members and types, nobody logged in, and the settings saved.
    ''' setpresetprotectionlevel reads member 2, so the member list must already hold at least three
    ''' entries when this runs.
    ''' </summary>
    Public Sub initialise()

        netauthserverdomain = "LDAP://global"
        netauthserverip = New Global.System.Net.IPAddress(New Byte() {192, 168, 1, 192})
        netauthsharedpass = "password"

        Me.protectionlevel = protectionlevels.low
        ' The preset has to be applied before the members are built. createpin reads pinlength and
        ' selectiontype, and the calibrator and operator activity depends on protectionlevel.
        setpresetprotectionlevel()
        Me.initialisemembers()
        Me.initialiseusertypes()
        globals.users.logoutuser()

        globals.users.savesettingtodatabase()

    End Sub

    ''' <summary>
    ''' Deletes every stored member and rebuilds the default set, appended in the order that fixes
    ''' their indices 0 to 4. Each add assigns a fresh database id and writes the row immediately.
    ''' </summary>
    Public Sub initialisemembers()

        Me.removeall()
        Dim newmember As classUsers.classmember

        '################### unknown user ##################
        newmember = New classUsers.classmember
        ' Index 0 stands for "nobody logged in". It has an empty PIN and the rights-less type.
        newmember.name = "unknown user"
        newmember.actualname = "Unknown user"
        ' This type name must match one created by initialiseusertypes, because rights() and
        ' returnApprovalLevel find the type by name and fall back to no rights when none matches.
        newmember.usertype = "none"
        newmember.pin = ""
        Me.add(newmember, False)

        '################### Engineer ##################
        newmember = New classUsers.classmember
        newmember.name = "engineer"
        newmember.actualname = "Engineer"
        newmember.usertype = "engineer"
        ' The engineer PIN is used as stored, not padded by createpin. Forcing FTP access gives
        ' the engineer an NTLM account even though add's rights test would not.
        newmember.pin = engineerpin
        Me.add(newmember, True)

        '################### Administrator ##################
        newmember = New classUsers.classmember
        newmember.name = "administrator"
        newmember.actualname = "Administrator"
        newmember.usertype = "administrator"
        newmember.pin = createpin("000")
        Me.add(newmember, False)
        ' The administrator gets an NTLM account by this explicit call, separately from add's
        ' test.
        colourandconnect.NTLMSetUserInfo("administrator", newmember.pin)

        '##################### Calibrator ##########################
        newmember = New classUsers.classmember
        newmember.name = "calibrator"
        newmember.actualname = "Calibrator"
        newmember.pin = createpin("355")
        newmember.usertype = "calibrator"
        ' At cfr or basic the calibrator starts inactive, and login's name search skips inactive
        ' members.
        If protectionlevel = protectionlevels.cfr Or protectionlevel = protectionlevels.basic Then
            newmember.active = 0
        End If

        Me.add(newmember, False)

        '#################################### Operator #############################
        newmember = New classUsers.classmember
        newmember.name = "operator"
        newmember.actualname = "Operator"
        newmember.pin = createpin("123")
        newmember.usertype = "operator"
        If protectionlevel = protectionlevels.cfr Then
            newmember.active = 0
        End If
        Me.add(newmember)

        ' The FTP service is refreshed once more after all default members exist.
        refreshftpservice()
    End Sub
    ''' <summary>
    ''' Clears the PIN of every member from index 2 on and saves each one, which also re-syncs its
    ''' NTLM account and refreshes the FTP service once per member. Outside network authorisation,
    ''' an empty PIN makes login demand a new PIN at the next attempt.
    ''' </summary>
    Public Sub resetallpins()

        For n As Integer = 2 To member.Count - 1 'skip the unknown and engineer pins
            member.Item(n).pin = ""
            member.Item(n).save()
        Next
    End Sub
    ''' <summary>
    ''' Builds a default PIN by left-padding three digits with zeros to pinlength. For example, with
    ''' pinlength 4, "123" becomes "0123". A pinlength below 3 gives a negative count, and New
    ''' String throws.
    ''' </summary>
    Private Function createpin(ByVal pin3digits As String) As String
        If selectiontype = selectiontypes.usercomplexpassword Then
            ' Complex-password mode gets an empty PIN, so the member must set a password at first
            ' login.
            Return ""
        End If

        Return New String("0", pinlength - 3) + pin3digits

    End Function

    ''' <summary>
    ''' Deletes every stored user type and recreates the defaults in a fixed order. selectusertype
    ''' hides positions 0 and 1, so the rights-less and engineer types cannot be assigned from its
    ''' list.
    ''' </summary>
    Public Sub initialiseusertypes()
        Dim newtype As classUsers.classusertype

        Me.removeallusertypes()

        '################### no rights ##################
        newtype = New classUsers.classusertype
        newtype.name = "none"
        newtype.rights = classUsers.enumrights.NONE
        newtype.approval = enumapprovals.NONE
        Me.addtype(newtype)

        '################### Engineers ##################
        newtype = New classUsers.classusertype
        newtype.name = "engineer"
        newtype.rights = classUsers.enumrights.ALL
        newtype.approval = enumapprovals.NONE
        Me.addtype(newtype)

        newtype = New classUsers.classusertype
        newtype.name = "administrator"
        newtype.rights = classUsers.enumrights.ALL
        newtype.approval = enumapprovals.approver
        Me.addtype(newtype)

        newtype = New classUsers.classusertype
        newtype.name = "calibrator"
        ' The calibrator rights are 1+2+4+8+16+32 = 63: everything except SETUP and MAINTENANCE,
        ' including DATA, which gives active calibrators an FTP account.
        newtype.rights = (classUsers.enumrights.READ + _
             classUsers.enumrights.CHANGEMETHOD + _
             classUsers.enumrights.EDITMETHOD + _
             classUsers.enumrights.ZERO + _
             classUsers.enumrights.SPAN + _
             classUsers.enumrights.DATA)
        newtype.approval = enumapprovals.Reviewer
        Me.addtype(newtype)

        newtype = New classUsers.classusertype
        newtype.name = "operator"
        ' The operator rights are 1+2+8 = 11. There is no DATA bit, so an operator gets no
        ' NTLM/FTP account from add or save.
        newtype.rights = (classUsers.enumrights.READ + _
                          classUsers.enumrights.CHANGEMETHOD + _
                          classUsers.enumrights.ZERO)
        newtype.approval = enumapprovals.Submitter
        Me.addtype(newtype)

    End Sub

    ''' <summary>
    ''' Copies the ten login settings onto another instance. Network settings, members and types are
    ''' not copied; copyprotectionsettings covers the network fields.
    ''' </summary>
    Public Sub copysettings(ByRef dest As classUsers)

        dest.protectionlevel = Me.protectionlevel
        dest.selectiontype = Me.selectiontype
        dest.pinlength = Me.pinlength
        dest.maxage = Me.maxage
        dest.rememberlastuser = Me.rememberlastuser
        dest.prohibitrecycling = Me.prohibitrecycling
        dest.userlockout = Me.userlockout
        dest.fastchange = Me.fastchange
        dest.pinresetonly = Me.pinresetonly
        dest.keeploggedin = Me.keeploggedin

    End Sub

    ''' <summary>
    ''' Compares the same ten settings that copysettings copies and returns True if any of them
    ''' differs.
    ''' </summary>
    Public Function settingsdifferent(ByRef comparedto As classUsers) As Boolean

        settingsdifferent = False
        If Me.protectionlevel <> comparedto.protectionlevel Then settingsdifferent = True
        If Me.selectiontype <> comparedto.selectiontype Then settingsdifferent = True
        If Me.pinlength <> comparedto.pinlength Then settingsdifferent = True
        If Me.maxage <> comparedto.maxage Then settingsdifferent = True
        If Me.rememberlastuser <> comparedto.rememberlastuser Then settingsdifferent = True
        If Me.prohibitrecycling <> comparedto.prohibitrecycling Then settingsdifferent = True
        If Me.userlockout <> comparedto.userlockout Then settingsdifferent = True
        If Me.fastchange <> comparedto.fastchange Then settingsdifferent = True
        If Me.pinresetonly <> comparedto.pinresetonly Then settingsdifferent = True
        If Me.keeploggedin <> comparedto.keeploggedin Then settingsdifferent = True

    End Function

#End Region

#Region "login-sequence"

    Public Enum drawlogged_result As Integer
        unknown = 0
        loggedin = 1
        loggedout = 2
    End Enum

    ''' <summary>
    ''' Runs one interactive login and returns whether access was granted. With any mode above
    ''' pinonly the user first types a name or presents a tag. Then a PIN or password is checked
    ''' locally, through the network authenticator, or against a cached network password. Results
    ''' are applied through loginuser, lockout counting and PIN expiry. A failed or cancelled
    ''' attempt leaves nobody logged in.
    ''' </summary>
    Public Function login(ByVal title As String) As Boolean
        Dim password As String
        Dim username As String = ""

        Dim loggedinrfid As Boolean
        ' Indices below this (unknown user and engineer) are exempt from PIN expiry. Failed-login
        ' counting applies only above it, so the administrator at index 2 is never locked out by
        ' login.
        Const prevpinindex As Integer = 2
        Dim userindex As Integer
        Dim [continue] As Boolean
        ' authcounter is 1 once a user is identified and gains 2 when the secret matches, so only
        ' 3 means both checks passed. Network authentication sets 3 directly.
        Dim authcounter As Integer
        Dim entrycancelled As Integer
        Dim currentage As TimeSpan
        ' grantaccess starts True and success paths never set it, so only the failure branches
        ' change the result.
        Dim grantaccess As Boolean = True
        Dim approvedusing As String = ""
        factoryengineerloggedin = False
        password = ""
        Dim loginresult As enumpasswordentryresult

        authcounter = 0
        entrycancelled = 0


        If users.selectiontype > classusers.selectiontypes.pinonly Then
            currentage = Now.Subtract(users.timeloggedin)
            ' For example, with rememberlastuser 10, a last login or logout 7 minutes ago
            ' pre-fills that member's name, while 12 minutes ago leaves the field empty.
            If users.rememberlastuser > 0 And currentage.TotalMinutes <= users.rememberlastuser And users.lastloggedin > 0 Then
                alphain.text = users.member.Item(users.lastloggedin).name
            Else
                alphain.text = ""
            End If

            alphain.title = title
            alphain.caption = lang.names(160) + ":"
            alphain.maxtextlen = 24
            alphain.allowcase = False
            alphain.lcase = True
            If users.selectiontype = classusers.selectiontypes.networkauthorisation Then
                ' The icon shows the network state: white for connected, white slashed when the
                ' authenticator is unreachable, and grey slashed when there is no Ethernet. It is
                ' reset to none after the dialog, because alphain is shared.
                If EthernetConnected() Then
                    userauthenticator.testconnection()
                    userauthenticator.waittotestconnection()
                    If userauthenticator.status = classUserAuthenticator.enumuserauthprogress.connected Then
                        alphain.shownetworkicon = classalphain.enumnetworkicon.white
                    Else
                        alphain.shownetworkicon = classalphain.enumnetworkicon.whiteslashed
                    End If
                Else
                    alphain.shownetworkicon = classalphain.enumnetworkicon.greyslashed
                End If
            End If

            ' Tag reading is enabled only while this dialog is open. alphain.loggedinrfid then
            ' says whether a tag, not typing, produced the entry.
            alphain.allowrfid = True
            alphain.showdialog()
            alphain.allowrfid = False
            alphain.shownetworkicon = classalphain.enumnetworkicon.none

            If alphain.action = classalphain.alphainaction.enter Then
                username = alphain.text
                [continue] = False
                userindex = 1
                loggedinrfid = alphain.loggedinrfid
                ' The search starts at 1, so the unknown user can never be chosen by name.
                ' Inactive members with a matching name are passed over and the search continues.
                Do While userindex < users.member.Count And [continue] = False
                    If username = users.member.Item(userindex).name Then
                        If users.member.Item(userindex).active Then
                            [continue] = True
                        Else
                            userindex += 1
                        End If
                    Else
                        userindex += 1
                    End If
                Loop
                ' A tag login skips the PIN step entirely. A locked-out member is refused by
                ' pushing userindex past the list, which the next test turns into 0.
                If alphain.loggedinrfid And userindex < users.member.Count Then
                    If users.userlockout > 0 And users.member.Item(userindex).failedlogin >= users.userlockout Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(16), 2)
                        userindex = users.member.Count
                        users.logoutuser()
                    Else
                        If users.member.Item(userindex).active Then
                            users.loginuser(userindex, " (ID Tag used)")
                        End If

                    End If

                End If
                If userindex < users.member.Count Then
                    authcounter = 1
                Else
                    userindex = 0
                End If

            Else
                ' entrycancelled set to -1 sends control to the final ElseIf, which denies access.
                entrycancelled = -1
            End If

        Else
            ' In PIN-only mode no name is asked for. The user is identified later by find from the
            ' PIN itself, so authcounter starts at 1.
            authcounter = 1
            userindex = 0

        End If

        If entrycancelled = 0 And Not loggedinrfid Then


            ' An identified member with no PIN, for example after resetallpins or a cfr account
            ' creation, must set one first. The new PIN then counts as the entered password.
            If userindex > 0 And users.member.Item(userindex).pin = "" And users.selectiontype <> classusers.selectiontypes.networkauthorisation Then
                Dim output As New System.Text.StringBuilder
                output.AppendFormat(lang.dialogs(147) + lang.dialogs(148), users.member.Item(userindex).name)
                msgpopup.showdialog(lang.dialogs(9), output.ToString, lang.keyrefs(16), 2)
                frm_UIPasswordEntry.allowrfid = False
                If changepin(userindex) Then
                    password = users.member.Item(userindex).pin
                    loginresult = enumpasswordentryresult.ENTER
                Else
                    loginresult = enumpasswordentryresult.QUIT
                End If
            Else
                ' Fast change is offered only outside network authorisation, because a network
                ' password is not changed here.
                Dim cpf As Boolean = users.fastchange
                If users.selectiontype = classusers.selectiontypes.networkauthorisation Then cpf = False
                loginresult = passwordEntry(password, _
                                          title, _
                                          lang.dialogs(1), _
                                          users.pinlength, _
                                          cpf)
            End If


            If loginresult <> enumpasswordentryresult.QUIT Then

                If users.selectiontype = classusers.selectiontypes.pinonly Then
                    ' find returns 0 when no active or locked-out member has this PIN, so a wrong
                    ' PIN falls through to the failure branch with userindex 0.
                    userindex = Me.find(password, instrument.cfrenabled)
                End If

                'NETWORK CHECK ###################################################################
                If userindex <> 1 And (users.selectiontype = classusers.selectiontypes.networkauthorisation) And userindex > 0 Then

                    ' This applies only to network mode and to members other than the unknown user
                    ' and the engineer, who is checked against the local PIN instead. A successful
                    ' network check refreshes the cached password.
                    userauthenticator.authenticate(users.member.Item(userindex).name, password)
                    userauthenticator.waittoauthenticate()
                    If userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandpassed Then
                        '##################### password passed NETWORK authentication ###################################
                        userauthenticator.updatecachedpassword(users.member.Item(userindex).name, password)
                        authcounter = 3
                    ElseIf userauthenticator.result = classUserAuthenticator.enumUserAuthenticateResult.testedandfailed Then
                        '######################## password failed NETWORK test ####################
                        grantaccess = False
                    Else
                        '#################################################################
                        Dim cachedpass As String = ""
                        ' If the server could not be reached, a previously cached password for
                        ' this name is accepted. Without a matching cached copy access is refused.
                        Dim passwordcached As Boolean = userauthenticator.getcachedpassword(users.member.Item(userindex).name, cachedpass)
                        If passwordcached AndAlso password = cachedpass Then
                            authcounter = 3
                            approvedusing = " (cached password)"
                        Else
                            '######################## could not connect so could not compare cached password ######################
                            grantaccess = False
                        End If
                    End If
                ElseIf userindex > 0 And users.member.Item(userindex).pin = password Then
                    ' The local PIN check adds 2 to the 1 earned by identification, giving 3.
                    authcounter += 2
                End If


                ' A locked-out member can reach here with a correct PIN, because find also returns
                ' inactive members whose failure count has reached userlockout. The lockout
                ' message is then shown instead of logging in.
                If authcounter = 3 Then
                    If users.userlockout > 0 And users.member.Item(userindex).failedlogin >= users.userlockout Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(16), 2)
                        grantaccess = False
                    Else
                        currentage = Now.Subtract(users.member(userindex).lastpinchange)
                        ' For example, with maxage 120 and a PIN changed 121 days ago, the user
                        ' must change the PIN before being logged in. Refusing the change refuses
                        ' access.
                        If users.maxage = 0 Or currentage.Days <= users.maxage Or userindex < prevpinindex Then
                            users.loginuser(userindex, approvedusing)
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(197, 1), lang.keyrefs(16), 2)
                            If changepin(userindex) Then
                                users.loginuser(userindex)
                            Else
                                grantaccess = False
                            End If
                        End If
                    End If
                Else
                    Dim lockoutuser As Boolean = False
                    ' Counting stops at 255 to stay within the Byte field. The member is
                    ' deactivated, stamped and saved only on the attempt where the count reaches
                    ' userlockout exactly.
                    If userindex > prevpinindex And users.userlockout > 0 Then
                        If users.member.Item(userindex).failedlogin < 255 Then
                            users.member.Item(userindex).failedlogin += 1
                        End If
                        If users.member.Item(userindex).failedlogin = users.userlockout And users.member.Item(userindex).active = 1 Then
                            users.member.Item(userindex).active = 0
                            users.member.Item(userindex).lockedoutinfo = _
                                Now.ToString(config.datetime.currentdateformat + " HH:mm:ss")
                            users.member.Item(userindex).save()
                            lockoutuser = True
                        End If
                    End If

                    Dim failuremessage As String
                    ' When no member was identified, the typed name goes into the incident log.
                    If userindex > 0 Then
                        If users.userlockout > 0 Then
                            failuremessage = "User " + users.member.Item(userindex).name + _
                                " failed to login. (Attempt " + users.member.Item(userindex).failedlogin.ToString + ")"
                        Else
                            failuremessage = "User " + users.member.Item(userindex).name + _
                                " failed to login."
                        End If
                    Else
                        failuremessage = "User '" + username + "' failed to login."
                    End If
                    syslog.add(classsyslog.types.incidents, failuremessage)

                    If lockoutuser Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(195, 1), lang.keyrefs(16), 2)
                        syslog.add(classsyslog.types.incidents, "User " + users.member.Item(userindex).name + " locked out.")
                    Else
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(144, 2), lang.keyrefs(16), 2)
                    End If
                    ' loginuser(0) makes the unknown user current, leaving nobody logged in. It
                    ' also clears index 0's failure count.
                    userindex = 0
                    users.loginuser(userindex)
                    grantaccess = False
                End If

                ' The CHANGE result from the PIN form runs a PIN change for the user who has just
                ' logged in, and the change is confirmed on screen. A nobody or engineer result
                ' skips it.
                If users.loggedin > 1 And loginresult = enumpasswordentryresult.CHANGE Then
                    changepin(users.loggedin, True)

                End If

            Else
                ' Quitting the PIN form logs everybody out and denies access.
                userindex = 0
                users.loginuser(userindex)
                grantaccess = False

            End If
        ElseIf Not loggedinrfid Or userindex = 0 Then
            ' A tag whose user is locked out or inactive logs nobody in.
            grantaccess = False

        End If

        ' A successful tag login reaches here with grantaccess still True, because the final
        ' ElseIf only denies access when userindex is 0.
        Return grantaccess

    End Function

#End Region

#Region "USERS-"

    ''' <summary>
    ''' Stores a new member and appends it to the shared list, so its index becomes the old member
    ''' count. Its database id is one above the largest stored i and is unrelated to the list index.
    ''' The creation and PIN-change dates are stamped now and the failure state is reset. The
    ''' function always returns True.
    ''' </summary>
    Public Function add(ByRef newmember As classUsers.classmember, Optional ByVal forceftpaccess As Boolean = False) As Boolean

        SQL.DB_Open()
        newmember.i = SQL.Max("users", "i") + 1

        newmember.dob = Now
        newmember.lastpinchange = Now
        newmember.failedlogin = 0
        newmember.lockedoutinfo = ""

        ' The column list must stay in the same order as classmember.output(False), which emits
        ' name, actualname, usertype, pin, tagid, active, prevpins, dob, lastpinchange,
        ' failedlogins, lockedoutinfo and i.
        SQL.Add_To_Table("users", _
                         "name,actualname,usertype,pin,tagid,active,prevpins,dob,lastpinchange,failedlogins,lockedoutinfo,i", _
                          newmember.output(False))

        SQL.DB_Open(False)

        globals.users.member.Add(newmember)

        ' An NTLM/FTP account is created for an active member whose type carries the DATA bit,
        ' outside network mode, or whenever forceftpaccess is set. rights() reads the type by
        ' name, so usertype must already be assigned.
        If (newmember.active = 1 And _
            (newmember.rights And classusers.enumrights.DATA) And _
            selectiontype <> selectiontypes.networkauthorisation) Or _
            forceftpaccess Then

            colourandconnect.NTLMSetUserInfo(newmember.name, newmember.pin)
            users.refreshftpservice()

        End If

        Return True

    End Function

    ''' <summary>
    ''' Deletes a member by login name from the NTLM accounts, the list, the database and the
    ''' password cache. findname returns -1 for a name it cannot find, and it skips index 3 by
    ''' default.
    ''' </summary>
    Public Function remove(ByVal username As String) As Boolean

        Dim index As Integer = users.findname(username)

        ' The database id is read before the list entry is removed, because the row is deleted by
        ' i afterwards.
        Dim uniqueid As Integer = CInt(users.member.Item(index).i)

        ' Removing an entry below the current user shifts that user down one place. For example,
        ' with loggedin 5, removing index 3 makes loggedin 4, so it keeps pointing at the same
        ' member.
        If index < users.loggedin Then
            users.loggedin -= 1
            users.lastloggedin -= 1

        ElseIf index = users.loggedin Then
            users.logoutuser()
            ' logoutuser records the removed index as lastloggedin, so that value is cleared to
            ' stop the deleted member's name from being offered again.
            users.lastloggedin = 0
        End If
        If (users.member.Item(index).rights And classusers.enumrights.DATA) Then
            colourandconnect.NTLMDeleteUser(users.member.Item(index).name)
        End If
        users.member.Remove(users.member.Item(index))

        SQL.DB_Open()
        SQL.Remove_From_Table("users", "i", uniqueid.ToString)
        SQL.DB_Open(False)

        userauthenticator.clearsinglecached(username)

        Return True

    End Function

    ''' <summary>
    ''' Clears every member from the NTLM accounts, the list, the users table and the password
    ''' cache. Deletion errors for individual accounts are swallowed so that one failure does not
    ''' stop the rest.
    ''' </summary>
    Public Function removeall() As Boolean

        SQL.DB_Open()

        For n As Integer = 0 To users.member.Count - 1
            Try
                colourandconnect.NTLMDeleteUser(users.member.Item(n).name)
            Catch ex As Exception

            End Try
        Next

        users.member.Clear()

        SQL.Delete_All("users")

        SQL.DB_Open(False)

        userauthenticator.clearallcached()

        Return True

    End Function

#End Region

#Region "USERTYPES-"

    ''' <summary>
    ''' Stores a new user type under the next free database id and appends it to the shared type
    ''' list. The column order must match classusertype.output(False).
    ''' </summary>
    Public Function addtype(ByRef newtype As classUsers.classusertype) As Boolean


        SQL.DB_Open()
        newtype.i = SQL.Max("usertypes", "i") + 1

        SQL.Add_To_Table("usertypes", _
                         "i,name,active,rights,approval", _
                          newtype.output(False))

        SQL.DB_Open(False)


        globals.users.usertype.Add(newtype)

        Return True

    End Function

    ''' <summary>
    ''' Deletes the type at the given position in usertype, but only when no member's usertype
    ''' string names it. It returns False and changes nothing when the type is in use.
    ''' </summary>
    Public Function removetype(ByVal userindex As Integer) As Boolean

        Dim inuse As Boolean = False

        For n As Integer = 0 To users.member.Count - 1
            If users.member.Item(n).usertype = users.usertype.Item(userindex).name Then
                inuse = True
            End If
        Next

        If inuse = False Then
            Dim uniqueid As Integer = users.usertype.Item(userindex).i
            users.usertype.Remove(users.usertype.Item(userindex))

            SQL.DB_Open()
            SQL.Remove_From_Table("usertypes", "i", uniqueid.ToString)
            SQL.DB_Open(False)

            Return True

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Empties the type list and the usertypes table. Members keep their type names, so until
    ''' matching types are re-added, rights() gives them NONE.
    ''' </summary>
    Public Function removeallusertypes() As Boolean


        users.usertype.Clear()

        SQL.DB_Open()
        SQL.Delete_All("usertypes")
        SQL.DB_Open(False)


        Return True

    End Function


#End Region

#Region "DATABASE"

    ''' <summary>
    ''' Rebuilds the type and member lists from the database and then reads the settings from
    ''' config. The database stays open throughout and is closed once at the end. contents is
    ''' addressed as (column, row), and comnum rows are read from each table.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean

        Dim recordcount As Integer
        Dim contents(20, 505) As String
        Dim member As classUsers.classMember
        Dim prevpins() As String
        Dim usertype As classUsers.classusertype
        Dim receiver As String = ""
        Dim result As Integer


        Dim comnum As Integer

        SQL.DB_Open()

        users.usertype.Clear()
        users.member.Clear()


        result = SQL.Get_Table("usertypes", contents, recordcount, comnum)
        If result Then

            ' Rows 0 and 1 are always given the rights-less and engineer definitions, whatever the
            ' stored columns say, so those two positions cannot be altered through the database.
            For n As Integer = 0 To comnum - 1

                usertype = New classUsers.classusertype
                usertype.i = contents(0, n)

                If n = 0 Then

                    usertype.name = "norights"
                    usertype.rights = classUsers.enumrights.NONE
                    usertype.approval = enumapprovals.NONE

                ElseIf n = 1 Then

                    usertype.name = "engineer"
                    usertype.rights = classUsers.enumrights.ALL
                    usertype.approval = enumapprovals.NONE

                Else

                    usertype.name = contents(1, n)
                    ' Convert.ToByte throws if the stored rights or approval text is not a number
                    ' from 0 to 255.
                    usertype.rights = Convert.ToByte(contents(2, n))
                    usertype.approval = Convert.ToByte(contents(3, n))
                End If
                users.usertype.Add(usertype)

            Next

        End If

        '########################  read in members ##################
        result = SQL.Get_Table("users", contents, recordcount, comnum)
        If result Then

            For n As Integer = 0 To comnum - 1

                member = New classUsers.classmember
                member.i = contents(0, n)

                If n = 0 Then

                    ' Row 0 is always the unknown user and row 1 always the engineer, with name,
                    ' PIN and type fixed in code rather than taken from the table.
                    member.name = "unknown user"
                    member.actualname = "Unknown user"
                    member.pin = ""
                    member.usertype = "none"

                ElseIf n = 1 Then

                    member.name = "engineer"
                    member.actualname = "Engineer"
                    ' The config values replace the defaults, which are passed as fallbacks. So
                    ' the engineer's PIN and the factory tag list come from config, not from the
                    ' users table.
                    config.Load_Config_Item("users_engineerpin", users.engineerpin, users.engineerpin)
                    config.Load_Config_Item("users_factorytagids", users.factorytagids, users.factorytagids)
                    member.pin = users.engineerpin
                    member.usertype = "engineer"

                    If contents(5, n) <> "" Then
                        member.dob = Now
                        member.lastpinchange = Now
                        ' save is called with keepdbopen set to True, because this method still
                        ' needs the database open for the rest of the load.
                        member.save(True)
                        member.tagid = contents(5, n)
                    End If

                Else
                    member.name = contents(1, n)
                    member.actualname = contents(2, n)
                    member.usertype = contents(3, n)
                    member.pin = contents(4, n)
                    member.tagid = contents(5, n)
                    member.active = contents(6, n)

                    ' The stored history is tab-separated, in the format written by output. An
                    ' empty field splits into one empty string, so prevpins(0) becomes "".
                    prevpins = contents(7, n).Split(vbTab)
                    ' The array is re-sized to 16 slots, enough for the 15 entries that output
                    ' writes.
                    ReDim member.prevpins(15)
                    For index As Integer = 0 To prevpins.Count - 1

                        member.prevpins(index) = prevpins(index)

                    Next

                    ' A missing date is replaced by the current time. For lastpinchange this
                    ' restarts the maxage clock.
                    If contents(8, n) <> "" Then
                        member.dob = CType(contents(8, n), Date)
                    Else
                        member.dob = Now
                    End If

                    If contents(9, n) <> "" Then
                        member.lastpinchange = CType(contents(9, n), Date)
                    Else
                        member.lastpinchange = Now
                    End If

                    member.failedlogin = CType(contents(10, n), Byte)
                    member.lockedoutinfo = contents(11, n)
                End If

                ' A tag of a single space is treated as no tag, which lets findtagid's engineer
                ' test see an empty tag.
                If member.tagid = " " Then member.tagid = ""
                If member.name = "administrator" Then
                    ' The administrator's NTLM account is re-registered with the loaded PIN on
                    ' every load.
                    colourandconnect.NTLMSetUserInfo("administrator", member.pin)
                End If
                users.member.Add(member)

            Next

        End If

        'get protection level for users
        result = SQL.Get_Text_Generic("value", "config", "lookup='users_protectionlevel'", receiver)
        ' A missing protectionlevel entry leaves the current value in place. Its result is
        ' overwritten by the next lookup, so it does not stop the chain below.
        If result Then
            users.protectionlevel = Convert.ToByte(receiver)
        End If

        result = SQL.Get_Text_Generic("value", "config", "lookup='users_selectiontype'", receiver)
        If result Then
            users.selectiontype = Convert.ToByte(receiver)
        End If

        'pin length
        If result Then
            ' Each later setting is read only while every earlier step succeeded. After the first
            ' failure the remaining settings keep their current values, and the method returns
            ' False.
            result = config.Load_Config_Item("users_pinlength", users.pinlength, users.pinlength.ToString)
        End If

        'maxage
        If result Then
            result = config.Load_Config_Item("users_maxage", users.maxage, users.maxage.ToString)
        End If

        'rememberlastuser
        If result Then
            result = config.Load_Config_Item("users_rememberlastuser", users.rememberlastuser, users.rememberlastuser.ToString)
        End If

        'prohibitrecycling
        If result Then
            result = config.Load_Config_Item("users_prohibitrecycling", users.prohibitrecycling, users.prohibitrecycling.ToString)
        End If

        'userlockout
        If result Then
            result = config.Load_Config_Item("users_userlockout", users.userlockout, users.userlockout.ToString)
        End If

        'fastchange
        If result Then
            result = config.Load_Config_Item("users_fastchange", users.fastchange, users.fastchange.ToString)
        End If

        'pinresetonly
        If result Then
            result = config.Load_Config_Item("users_pinresetonly", users.pinresetonly, users.pinresetonly.ToString)
        End If

        'keeploggedin
        If result Then
            result = config.Load_Config_Item("users_keeploggedin", users.keeploggedin, users.keeploggedin.ToString)
        End If
        If result Then
            result = config.Load_Config_Item("users_netauthserverdomain", users.netauthserverdomain, users.netauthserverdomain)
        End If
        If result Then
            result = config.Load_Config_Item("users_netauthserverip", users.netauthserverip, users.netauthserverip.ToString)
        End If
        If result Then
            result = config.Load_Config_Item("users_netauthsharedpass", users.netauthsharedpass, users.netauthsharedpass)
        End If

        SQL.DB_Open(False)


        ' The return value is the result of the last step attempted, so False means some setting
        ' from the selection type onward could not be loaded.
        loadfromdatabase = result

    End Function

    ''' <summary>
    ''' Writes all login and network settings to the config table with the database held open. Enums
    ''' are written as their byte numbers.
    ''' </summary>
    Public Function savesettingtodatabase() As Boolean

        Dim received As Boolean


        SQL.DB_Open()

        ' Each write overwrites received, so individual failures are not reported.
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_protectionlevel'", _
                             System.Convert.ToByte(users.protectionlevel).ToString)

        received = SQL.Set_Text_Generic("value", "config", "lookup='users_selectiontype'", _
                             System.Convert.ToByte(users.selectiontype).ToString)

        'pinlength 
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_pinlength'", _
                             users.pinlength.ToString)
        'maxage
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_maxage'", _
                             users.maxage.ToString)

        'rememberlastuser
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_rememberlastuser'", _
                             users.rememberlastuser.ToString)

        'prohibitrecycling
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_prohibitrecycling'", _
                             users.prohibitrecycling.ToString)

        'userlockout
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_userlockout'", _
                             users.userlockout.ToString)

        'fastchange
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_fastchange'", _
                             users.fastchange.ToString)


        'pinresetonly
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_pinresetonly'", _
                             users.pinresetonly.ToString)


        'keeploggedin
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_keeploggedin'", _
                             users.keeploggedin.ToString)

        ' String settings are wrapped in quotes, and the domain and shared secret also go through
        ' SQL.FormatString. Numeric settings are written without quotes.
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_netauthserverdomain'", _
                            "'" + SQL.FormatString(users.netauthserverdomain) + "'")
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_netauthserverip'", _
                           "'" + users.netauthserverip.ToString + "'")
        received = SQL.Set_Text_Generic("value", "config", "lookup='users_netauthsharedpass'", _
                          "'" + SQL.FormatString(users.netauthsharedpass) + "'")


        SQL.DB_Open(False)

    End Function

#End Region

    ''' <summary>
    ''' Overwrites the nine derived login settings with the fixed preset for protectionlevel. The
    ''' network settings are left alone. A value outside the five levels changes none of the nine.
    ''' </summary>
    Public Sub setpresetprotectionlevel()

        If Me.protectionlevel = protectionlevels.basic Then
            '####################### basic ##################################
            selectiontype = selectiontypes.pinonly
            ' The basic preset identifies users by a three-digit PIN alone, with no timeouts,
            ' expiry, history or lockout.
            pinlength = 3
            keeploggedin = 0
            maxage = 0
            rememberlastuser = 0
            prohibitrecycling = 0
            userlockout = 0
            fastchange = 0
            pinresetonly = 0
        ElseIf Me.protectionlevel = protectionlevels.low Then

            '####################### low protection needed only for leds ##################################
            selectiontype = selectiontypes.pinonly
            pinlength = 3
            ' The low preset is the same as basic except that keeploggedin is 30.
            keeploggedin = 30
            maxage = 0
            rememberlastuser = 0
            prohibitrecycling = 0
            userlockout = 0
            fastchange = 0
            pinresetonly = 0

        ElseIf Me.protectionlevel = protectionlevels.med Then

            '####################### intermediate ##################################
            selectiontype = selectiontypes.userpin
            ' The med preset asks for a name plus a four-digit PIN and remembers the last user for
            ' 10 minutes.
            pinlength = 4
            keeploggedin = 30
            maxage = 0
            rememberlastuser = 10
            prohibitrecycling = 0
            userlockout = 0
            fastchange = 0
            pinresetonly = 0

        ElseIf Me.protectionlevel = protectionlevels.high Then

            '####################### high ##################################
            selectiontype = selectiontypes.userpin
            pinlength = 4
            keeploggedin = 0
            ' The high preset adds PIN expiry after 120 days, a 10-PIN history, lockout after 5
            ' failures, and the fast change and reset-only options.
            maxage = 120
            rememberlastuser = 10
            prohibitrecycling = 10

            userlockout = 5
            fastchange = 1
            pinresetonly = 1


        ElseIf Me.protectionlevel = protectionlevels.cfr Then

            '####################### CFR ##################################
            selectiontype = selectiontypes.usercomplexpassword
            ' The cfr preset uses complex passwords of at least 8 characters, with the same
            ' expiry, history and lockout values as high.
            pinlength = 8
            keeploggedin = 0
            maxage = 120
            rememberlastuser = 10
            prohibitrecycling = 10
            userlockout = 5
            fastchange = 1
            pinresetonly = 1

            '##################### CFR protection needs auto logoff to be OFF
            If config.read.recurrence = RECURRENCES.repeat Then
                config.read.recurrence = RECURRENCES.once
                config.read.save()
            End If

        End If
        ' While the administrator (index 2) holds the all-zero disabling PIN, keeploggedin is
        ' forced to 0. For example, at the low preset with pinlength 3, an administrator PIN of
        ' "000" cancels the 30. disablingpin reads globals.users.pinlength, not Me.
        If Me.member.Item(2).pin = Me.disablingpin() Then
            keeploggedin = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns False when the member at index testpin shares a PIN with the other of indices 2 and
    ''' 4. The loop visits n = 2, jumps from 3 to 4, and stops at 5, so only those two indices are
    ''' ever compared.
    ''' </summary>
    Public Function checkpinuniqueness(ByVal testpin As Byte, Optional ByVal showcalibpin As Boolean = False) As Boolean
        Dim pinmatches As Boolean = True
        Dim n As Byte = 2 'skip the engineer   calibrators pin
        Do While (n <= 4)
            If n = 3 Then n += 1

            If n <> testpin AndAlso users.member.Item(n).pin = users.member.Item(testpin).pin Then
                pinmatches = False
            End If
            n += 1
        Loop
        Return pinmatches

    End Function

    ''' <summary>
    ''' Returns the index of the first member whose PIN equals pin and who is active, or is inactive
    ''' only because of lockout, so that login can report the lockout. Index 3 is skipped unless
    ''' cfrenabled is set. With no match it returns 0, the unknown user.
    ''' </summary>
    Public Function find(ByVal pin As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        Dim usertocheck As Integer
        For usertocheck = 0 To member.Count - 1
            If usertocheck = 3 And cfrenabled = False Then
                'do nothing
            Else
                If member.Item(usertocheck).pin = pin Then
                    If users.member.Item(usertocheck).active Then
                        Return usertocheck
                    Else
                        If users.userlockout > 0 And users.member.Item(usertocheck).failedlogin >= users.userlockout Then
                            Return usertocheck
                        End If
                    End If

                End If
            End If
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Returns the last index whose name matches, because there is no early exit, or -1 when none
    ''' does. Index 3 is skipped unless cfrenabled is set.
    ''' </summary>
    Public Function findname(ByVal name As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        findname = -1

        For usertocheck = 0 To member.Count - 1
            If usertocheck = 3 And cfrenabled = False Then
                'dont check
            Else
                If member.Item(usertocheck).name = name Then
                    findname = usertocheck
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' This works like findname but on actualname. Unlike findactualname, it returns the last match
    ''' and skips index 3 by default.
    ''' </summary>
    Public Function findactual(ByVal actualname As String, Optional ByVal cfrenabled As Boolean = False) As Integer
        findactual = -1

        For usertocheck = 0 To member.Count - 1
            If usertocheck = 3 And cfrenabled = False Then
                'dont check
            Else
                If member.Item(usertocheck).actualname = actualname Then
                    findactual = usertocheck
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Asks for a new PIN or password with confirmation, enforces uniqueness in PIN-only mode and
    ''' the recycling history, then stores it and saves the member. It returns False, after a
    ''' message for a rejected PIN, when the change did not happen. changepinok holds 255 or 0 and
    ''' is returned as a Boolean.
    ''' </summary>
    Public Function changepin(ByRef userindex As Integer, Optional ByVal showpinchanged As Boolean = False) As Boolean
        Dim pin As String = ""
        Dim changepinok As Byte = 0
        Dim n As Byte
        Dim answer As String
        Dim ttl As String = lang.names(59)
        If selectiontype > selectiontypes.userpin Then ttl = lang.names(414)
        If enterpin(pin, userindex, ttl) Then
            If selectiontype = selectiontypes.pinonly Then
                ' In PIN-only mode the PIN alone identifies the user, so it must not match any
                ' other member's PIN. enterpin has already checked this, and it is tested again
                ' here.
                If duplicatepin(pin, userindex) = 0 Then
                    changepinok = 255
                Else
                    answer = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefs(16), 2)
                    changepinok = 0
                End If
            Else
                changepinok = 255
            End If

            If changepinok Then
                '########################## check that the pin hasn't already been used
                If prohibitrecycling And userindex = 2 And pin = disablingpin() Then
                    '############ don't need to calculate recycling on the disabling pin
                Else
                    ' For example, with prohibitrecycling 10, the new PIN is rejected if it equals
                    ' any of prevpins(0) to prevpins(9) or the current PIN. The loop stops early
                    ' once a match is found.
                    If prohibitrecycling Then
                        n = 0
                        Do While (n < prohibitrecycling) And changepinok
                            If users.member.Item(userindex).prevpins(n) = pin Then changepinok = 0
                            n += 1
                        Loop
                        If member.Item(userindex).pin = pin Then changepinok = 0

                    End If

                End If
            End If

            If changepinok Then
                '############################# save old pin in history.
                If member.Item(userindex).pin <> "" Then
                    ' This shifts the history up one place, from prevpins(13) into prevpins(14)
                    ' down to prevpins(0) into prevpins(1), dropping the oldest entry. The old PIN
                    ' then goes into slot 0. An empty old PIN is not recorded.
                    For n = 1 To 14
                        member.Item(userindex).prevpins(15 - n) = member.Item(userindex).prevpins(14 - n)
                    Next n
                    member.Item(userindex).prevpins(0) = member.Item(userindex).pin
                End If

                ' This test needs the old PIN, so it must run before the new one is assigned. When
                ' the administrator leaves the disabling PIN at any level above basic, the timeout
                ' forced off by setpresetprotectionlevel is turned back on at 30 and saved.
                If userindex = 2 And member.Item(userindex).pin = disablingpin() And pin <> disablingpin() And protectionlevel Then
                    keeploggedin = 30
                    savesettingtodatabase()
                End If
                '############################ asign new pin
                member.Item(userindex).pin = pin
                ' Resetting lastpinchange restarts the maxage clock. Clearing failedlogin also
                ' clears any count toward lockout.
                member.Item(userindex).lastpinchange = System.DateTime.Now
                member.Item(userindex).failedlogin = 0
                member.Item(userindex).save()
                syslog.add(classsyslog.types.usaction, "User " + users.member.Item(userindex).name + " PIN changed.")

                ' Setting a member to the disabling PIN shows a notice for indices 4, 2 and 3 in
                ' place of the plain confirmation.
                If users.member.Item(userindex).pin = disablingpin() Then
                    If userindex = 4 Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(126), lang.keyrefs(16), 2)
                    ElseIf userindex = 2 Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(125), lang.keyrefs(16), 2)
                    ElseIf userindex = 3 Then
                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(124) + lang.dialogs(297), lang.keyrefs(16), 2)
                    End If
                Else
                    If showpinchanged Then
                        msgpopup.showdialogicons(lang.dialogs(9), _
                        lang.dialogs(633), _
                        lang.keyrefs(16), 2, , , , 25)
                    End If
                End If
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(199, 2), lang.keyrefs(16), 2)
            End If


        End If

        Return changepinok

    End Function

#Region "member"

    ''' <summary>
    ''' Writes newmember over the member at memberindex, and only when different() finds a change.
    ''' The database row is updated first, then the list entry receives the values through
    ''' copycontents. failedlogin and lockedoutinfo are neither compared nor copied. The function
    ''' always returns True.
    ''' </summary>
    Public Function edit(ByRef newmember As classUsers.classMember, ByVal memberindex As Integer) As Boolean

        If newmember.different(member.Item(memberindex)) Then

            SQL.DB_Open()
            SQL.Edit_Table("users", _
                           newmember.output(True), _
                           "i=" + member.Item(memberindex).i.ToString)


            SQL.DB_Open(False)

            newmember.copycontents(member.Item(memberindex))

        End If

        Return True


    End Function

    ''' <summary>
    ''' Asks for a new PIN or password twice and returns -1 with entered set when both entries
    ''' match, or 0 when the user gives up. ignoreuser is the member index excluded from
    ''' duplicatepin, so a user's own current PIN does not count as a clash. The outer loop repeats
    ''' until quit, and the inner loop repeats the first entry while answer is nonzero.
    ''' </summary>
    Public Function enterpin(ByRef entered As String, ByVal ignoreuser As Integer, ByRef title As String, Optional ByVal showchange As Boolean = False) As Integer
        Dim pin As String
        Dim unique As Integer
        Dim answer As Integer
        Dim quit As Boolean
        Dim retry As Boolean
        Dim entryok As Integer

        ' trimtrailingspaces is turned off so that trailing spaces count as part of a password. It
        ' and the other shared alphain flags are restored at the end.
        alphain.trimtrailingspaces = False
        Do

            enterpin = 0
            answer = -1
            entryok = -1
            retry = False
            Dim firstpin As String = ""
            Do While answer
                ' Modes up to userpin use the numeric PIN form, limited to pinlength digits. The
                ' text modes use alphain, hiding every character at cfr and otherwise showing only
                ' the last one typed.
                If users.selectiontype <= selectiontypes.userpin Then
                    frm_UIPasswordEntry.title = title
                    frm_UIPasswordEntry.pinlen = users.pinlength
                    frm_UIPasswordEntry.caption = lang.dialogs(123)
                    frm_UIPasswordEntry.allowoverride = False
                    frm_UIPasswordEntry.allowrfid = False
                    frm_UIPasswordEntry.showchange = showchange
                    frm_UIPasswordEntry.ShowDialog()

                    firstpin = frm_UIPasswordEntry.enteredpin
                    If frm_UIPasswordEntry.result <> enumpasswordentryresult.ENTER Then
                        entryok = 0
                        quit = True 'cancel out of while later
                    End If
                Else
                    Do
                        alphain.title = title
                        alphain.maxtextlen = 24
                        If protectionlevel = protectionlevels.cfr Then
                            alphain.entrytype = classalphain.enumentrytypes.hide
                        Else
                            alphain.entrytype = classalphain.enumentrytypes.reveallastchr
                        End If
                        alphain.caption = lang.names(416) + ":"
                        alphain.allowrfid = False
                        alphain.lcase = True
                        alphain.allowcase = True

                        alphain.showchange = showchange
                        alphain.text = ""
                        alphain.showdialog()
                        'present the message if the entered pin is insufficient length.
                        If alphain.action = classalphain.alphainaction.enter Then
                            ' This inner loop keeps asking until the text is at least pinlength
                            ' long or the user quits. For example, with pinlength 8, "abc" shows
                            ' the length message and asks again.
                            If alphain.text.Length < pinlength Then
                                Dim output As New System.Text.StringBuilder
                                output.AppendFormat(lang.dialogsnext(631, 1), pinlength.ToString)

                                msgpopup.showdialog(alphain.title, output.ToString(), "", 2)
                            End If

                        End If
                    Loop Until (alphain.action = classalphain.alphainaction.enter And alphain.text.Length >= pinlength) Or alphain.action = classalphain.alphainaction.quit
                    ' A complexity or length failure sets entryok to 0 but not quit, so the outer
                    ' loop asks again from the beginning instead of giving up.
                    If alphain.action <> classalphain.alphainaction.enter Then
                        entryok = 0
                        quit = True
                    Else
                        firstpin = alphain.text
                        If selectiontype = selectiontypes.usercomplexpassword AndAlso ispasswordcomplex(firstpin) = False Then
                            msgpopup.showdialog(alphain.title, lang.dialogsnext(634, 2), "", 2)
                            entryok = 0
                        ElseIf selectiontype = selectiontypes.userpassword AndAlso firstpin.Length < globals.users.pinlength Then
                            Dim output As New System.Text.StringBuilder
                            output.AppendFormat(lang.dialogsnext(631, 1), pinlength.ToString)

                            msgpopup.showdialog(alphain.title, output.ToString(), "", 2)
                            entryok = 0
                        End If

                    End If

                End If

                ' In PIN-only mode a clash shows a message. Answer 1 retries the first entry, and
                ' any other answer abandons the whole entry.
                If entryok Then

                    If selectiontype = selectiontypes.pinonly Then
                        unique = duplicatepin(firstpin, ignoreuser)

                        If unique Then
                            answer = msgpopup.showdialog(lang.dialogs(9), lang.dialogs(5), lang.keyrefs(16), 2)
                            If answer = 1 Then
                                answer = -1
                            Else
                                answer = 0
                                entryok = 0
                                quit = True
                            End If
                        Else
                            answer = 0
                            entryok = -1

                        End If
                    Else
                        answer = 0
                        entryok = -1


                    End If
                Else
                    answer = 0
                    entryok = 0
                End If


            Loop
            'If not quit then confirm the pin
            If entryok Then

                ' The PIN form is reopened with only its caption changed, so the rest of its setup
                ' from the first entry still applies.
                If selectiontype <= selectiontypes.userpin Then
                    frm_UIPasswordEntry.caption = lang.names(84)
                    frm_UIPasswordEntry.ShowDialog()
                    pin = frm_UIPasswordEntry.enteredpin
                    If frm_UIPasswordEntry.result <> enumpasswordentryresult.ENTER Then
                        entryok = 0
                        quit = True
                    End If

                Else
                    alphain.caption = lang.names(417) + ":"
                    alphain.text = ""
                    alphain.showdialog()
                    pin = alphain.text

                    If alphain.action <> classalphain.alphainaction.enter Then
                        entryok = 0
                        quit = True
                    End If
                End If

                If entryok Then


                    ' When the two entries differ, answer 1 on the message starts the entry over,
                    ' and any other answer ends it with 0.
                    If firstpin = pin Then
                        entered = pin
                        quit = True
                        enterpin = -1
                    Else
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(6), lang.keyrefs(16), 2) <> 1 Then
                            quit = True
                        End If
                        enterpin = 0

                    End If
                End If

            Else
                'cancel out of while later
                enterpin = 0
            End If
        Loop Until quit = True


        alphain.allowcase = False
        alphain.trimtrailingspaces = True
        alphain.entrytype = classalphain.enumentrytypes.show
    End Function

    Public Function complexcharacters() As String
        Return ";,./<>#@*+?-%£$=_!:" + Chr(34) + "'(){}[]^&:"

    End Function
    ''' <summary>
    ''' Returns True only when the password is at least pinlength long and contains an ASCII
    ''' capital, a lowercase letter, a digit and one of complexcharacters. For example, with
    ''' pinlength 8, "Abcdef1!" passes and "abcdef1!" fails for lack of a capital. Other characters
    ''' count toward no class but do not cause a failure.
    ''' </summary>
    Public Function ispasswordcomplex(ByVal password As String) As Boolean
        ispasswordcomplex = True
        Dim complexchars As String = complexcharacters()

        If password.Length < pinlength Then ispasswordcomplex = False
        If ispasswordcomplex Then
            Dim uppercase, lowercase, numeric, symbol As Boolean
            uppercase = False : lowercase = False : numeric = False : symbol = False
            Dim accessCharacter As String
            For n As Integer = 0 To password.Length - 1
                accessCharacter = password.Substring(n, 1)
                If Asc(accessCharacter) >= 65 And Asc(accessCharacter) <= 90 Then
                    uppercase = True
                ElseIf Asc(accessCharacter) >= 97 And Asc(accessCharacter) <= 122 Then
                    lowercase = True
                ElseIf Asc(accessCharacter) >= 48 And Asc(accessCharacter) <= 57 Then
                    numeric = True
                ElseIf complexchars.Contains(accessCharacter) Then
                    symbol = True
                End If
            Next

            ispasswordcomplex = lowercase And uppercase And numeric And symbol
        End If


    End Function

    ''' <summary>
    ''' Returns -1 when any member from index 1 on, other than ignoreuser, already has newpin. Index
    ''' 0 is skipped so that its empty PIN does not clash. Inactive members still count.
    ''' </summary>
    Public Function duplicatepin(ByVal newpin As String, ByVal ignoreuser As Integer) As Integer
        Dim n As Integer

        duplicatepin = 0
        For n = 1 To member.Count - 1
            If newpin = member.Item(n).pin And n <> ignoreuser Then
                duplicatepin = -1
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns -1 when any other member has the same login name. The comparison is case-sensitive.
    ''' Passing member.Count as ignoreuser excludes nobody.
    ''' </summary>
    Public Function duplicatename(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        Dim n As Integer

        duplicatename = 0
        For n = 0 To member.Count - 1
            If newname = member.Item(n).name And n <> ignoreuser Then
                duplicatename = -1
            End If
        Next

    End Function
    ''' <summary>
    ''' This is the same test as duplicatename, applied to actualname.
    ''' </summary>
    Public Function duplicateactualname(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        Dim n As Integer

        duplicateactualname = 0
        For n = 0 To member.Count - 1
            If newname = member.Item(n).actualname And n <> ignoreuser Then
                duplicateactualname = -1
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns -1 when another user type, by position in usertype, already has this name.
    ''' </summary>
    Public Function duplicateusertypename(ByVal newname As String, ByVal ignoreuser As Integer) As Integer
        Dim n As Integer

        duplicateusertypename = 0
        For n = 0 To usertype.Count - 1
            If newname = usertype.Item(n).name And n <> ignoreuser Then
                duplicateusertypename = -1
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns the PIN that disables a member's protection: pinlength zeros, for example "0000" for
    ''' pinlength 4. In network mode it returns an empty string, so comparisons with it then match
    ''' empty PINs instead.
    ''' </summary>
    Public Function disablingpin() As String
        Dim zeropin As String = New String("0", CInt(globals.users.pinlength))

        If selectiontype = selectiontypes.networkauthorisation Then
            Return ""
        Else
            Return zeropin
        End If

    End Function

    Public Function findtagid(ByVal testtagid As String, ByRef foundat As Integer, Optional ByVal ignoreinactive As Boolean = True) As Boolean
        'find the user by ID tag.

        'loop through all users, if field tagid=testtagid then return true else, return false.
        Dim encodedtagids() As String = factorytagids.Split(","c)
        ' foundat is returned as the member index plus one, and stays -1 when nothing matches. So
        ' the factory-tag result of 2 refers to the engineer at index 1.
        Dim n As Integer

        foundat = -1

        'factory engineer not yet logged in
        If member(1).tagid = "" AndAlso encodedtagids.Contains(testtagid) Then
            ' Factory tags are accepted only while the engineer has no tag of its own. Loading an
            ' engineer tag from the database therefore turns the factory list off.
            foundat = 2
            factoryengineerloggedin = True
        Else

            ' The last matching member wins. An inactive member matches if ignoreinactive is
            ' False, or if its failure count has reached userlockout. With userlockout 0 that
            ' count test always holds.
            For n = 0 To member.Count - 1
                If member.Item(n).tagid = testtagid Then
                    If (ignoreinactive = False) Or (member.Item(n).active) Then
                        foundat = n + 1
                    Else
                        If member.Item(n).failedlogin >= userlockout Then
                            foundat = n + 1
                        End If
                    End If
                End If
            Next

        End If


        Return foundat >= 0


    End Function

    ''' <summary>
    ''' Shows the assignable types, skipping positions 0 and 1, and writes the chosen name into
    ''' user.usertype. With defaultoption False, the member's current type is preselected; otherwise
    ''' list position 2 is. For the default types that list is administrator, calibrator, operator,
    ''' so position 2 is operator. Returns whether a type was selected.
    ''' </summary>
    Public Function selectusertype(ByRef user As classUsers.classMember, ByVal defaultoption As Boolean) As Boolean

        'create a list
        Dim listcontents(globals.users.usertype.Count - 3) As String
        Dim userindex As Integer = 2 'default user type

        For n As Integer = 2 To usertype.Count - 1

            listcontents(n - 2) = usertype.Item(n).name
            If defaultoption = False Then
                If usertype.Item(n).name = user.usertype Then
                    userindex = n - 2
                End If

            End If

        Next


        ' userindex is read back after the list closes as the chosen position in listcontents.
        globals.alist.autolistfromarray(userindex, lang.names(395), listcontents)


        If globals.alist.action = classalist.actionresult.selected Then
            user.usertype = listcontents(userindex)

        End If

        Return globals.alist.action = classalist.actionresult.selected


    End Function
#End Region

    ''' <summary>
    ''' Starts the external SERVICES program to refresh FTP0: and blocks until it exits. It runs
    ''' after each change to NTLM accounts, so every add or save waits for this process.
    ''' </summary>
    Public Function refreshftpservice() As Boolean

        Dim procinfo As Process
        procinfo = Process.Start("SERVICES", "REFRESH FTP0:")
        procinfo.WaitForExit()
        procinfo.Close()


    End Function

    ''' <summary>
    ''' Copies every login setting, including the three network ones, onto another instance. The IP
    ''' address is rebuilt from its bytes, so the destination gets its own IPAddress object.
    ''' </summary>
    Public Sub copyprotectionsettings(ByRef destination As classUsers)

        destination.protectionlevel = protectionlevel
        destination.selectiontype = selectiontype
        destination.pinlength = pinlength
        destination.keeploggedin = keeploggedin
        destination.maxage = maxage
        destination.rememberlastuser = rememberlastuser
        destination.prohibitrecycling = prohibitrecycling
        destination.userlockout = userlockout
        destination.fastchange = fastchange
        destination.pinresetonly = pinresetonly
        'domain,ip and shared password
        destination.netauthserverdomain = netauthserverdomain
        destination.netauthserverip = New System.Net.IPAddress(netauthserverip.GetAddressBytes)
        destination.netauthsharedpass = netauthsharedpass
    End Sub

    ''' <summary>
    ''' Returns True when any selected group differs from comparedto. checksettings covers nine
    ''' login fields but not protectionlevel. The network domain, IP and shared secret are each
    ''' compared only when their own flag is set. The parameters are ByRef but only read.
    ''' </summary>
    Public Function protectionsettingsdifferent(ByRef comparedto As classUsers, ByRef checksettings As Boolean, Optional ByRef checknetauthdomain As Boolean = False, Optional ByRef checknetauthserverip As Boolean = False, Optional ByRef checknetauthpass As Boolean = False) As Boolean
        protectionsettingsdifferent = False
        If checksettings Then
            'settings which all have user rights
            If comparedto.selectiontype <> selectiontype Then protectionsettingsdifferent = True
            If comparedto.pinlength <> pinlength Then protectionsettingsdifferent = True
            If comparedto.keeploggedin <> keeploggedin Then protectionsettingsdifferent = True

            '###################### high settings
            If comparedto.maxage <> maxage Then protectionsettingsdifferent = True
            If comparedto.rememberlastuser <> rememberlastuser Then protectionsettingsdifferent = True
            If comparedto.prohibitrecycling <> prohibitrecycling Then protectionsettingsdifferent = True
            ' In network mode lockout is not compared, because this instance's own selectiontype
            ' decides that.
            If (selectiontype <> classusers.selectiontypes.networkauthorisation) AndAlso comparedto.userlockout <> userlockout Then protectionsettingsdifferent = True
            If comparedto.fastchange <> fastchange Then protectionsettingsdifferent = True
            If comparedto.pinresetonly <> pinresetonly Then protectionsettingsdifferent = True
        End If

        If checknetauthdomain = True And comparedto.netauthserverdomain <> netauthserverdomain Then
            protectionsettingsdifferent = True
        End If
        ' IP addresses are compared through their text form, so two separate objects holding the
        ' same address count as equal.
        If checknetauthserverip = True And comparedto.netauthserverip.ToString <> netauthserverip.ToString Then
            protectionsettingsdifferent = True
        End If
        If checknetauthpass = True And comparedto.netauthsharedpass <> netauthsharedpass Then
            protectionsettingsdifferent = True
        End If
    End Function

#Region "loggedin"

    ''' <summary>
    ''' With nobody logged in this returns the unknown user entry at index 0.
    ''' </summary>
    Public Function loggedinuser() As classUsers.classmember


        Return member.Item(loggedin)

    End Function

    ''' <summary>
    ''' Returns the first index whose actualname matches, checking every member including index 3,
    ''' or -1.
    ''' </summary>
    Public Function findactualname(ByVal actualname As String) As Integer
        Dim indexcheck As Integer = 0


        Do While indexcheck < member.Count
            If member.Item(indexcheck).actualname = actualname Then
                Return indexcheck
            End If
            indexcheck += 1
        Loop
        Return -1 'not found
    End Function

    ''' <summary>
    ''' Makes member userindex current, where 0 means nobody. Only a non-zero index updates
    ''' timeloggedin and lastloggedin, so logging nobody in keeps the previous real user available
    ''' for pre-filling. The new member's failure count is reset. At cfr, a change of user is
    ''' written to the incident log.
    ''' </summary>
    Public Sub loginuser(ByVal userindex As Integer, Optional ByVal authorisedusing As String = "")
        Dim previous As Integer = loggedin
        loggedin = userindex
        If users.loggedin Then
            users.timeloggedin = System.DateTime.Now
            users.lastloggedin = users.loggedin
        End If

        member.Item(users.loggedin).failedlogin = 0
        If users.loggedin <> previous And users.loggedin Then
            If protectionlevel = protectionlevels.cfr Then
                syslog.add(classsyslog.types.incidents, users.loggedinuser.name, "User logged in." + authorisedusing)

            End If
        End If


    End Sub

    ''' <summary>
    ''' Does nothing when nobody is logged in. The cfr log entry is written before loggedin is
    ''' cleared, because loggedinuser reads it. lastloggedin and timeloggedin are set so that login
    ''' can offer this user again within rememberlastuser.
    ''' </summary>
    Public Sub logoutuser()

        If users.loggedin Then
            If users.protectionlevel = classusers.protectionlevels.cfr Then
                syslog.add(classsyslog.types.incidents, users.loggedinuser.name, "User logged out.")
            End If

            users.timeloggedin = System.DateTime.Now
            users.lastloggedin = users.loggedin
            users.loggedin = 0


        End If

    End Sub

#End Region

    ''' <summary>
    ''' Collects a new member's login name, full name, PIN and type through dialogs and fills
    ''' newuser. It stores nothing, so the caller must pass newuser to add. It returns False as soon
    ''' as a dialog is quit, a duplicate is found, or the review form is declined.
    ''' </summary>
    Public Function createnewuser(ByRef newuser As classusers.classmember, ByVal showcfrwarning As Boolean, ByVal checkduplicate As Boolean, Optional ByVal setusertype As String = "") As Boolean
        Dim continueentry As Boolean = True

        '################ user name
        alphain.title = lang.names(165)
        alphain.caption = lang.names(160) + ":"
        alphain.lcase = True
        alphain.allowcase = False
        alphain.maxtextlen = 24
        ' Names must be 5 to 24 characters. Login names are forced to lowercase. mintextlen is
        ' reset to -1 afterwards because alphain is shared.
        alphain.mintextlen = 5
        alphain.text = ""
        alphain.showdialog()
        alphain.mintextlen = -1
        If alphain.action = classalphain.alphainaction.quit Then
            continueentry = False
        End If

        If continueentry Then
            ' member.Count is passed as ignoreuser, so every existing member is checked. With
            ' checkduplicate False the name is accepted regardless.
            If users.duplicatename(alphain.text, users.member.Count) = 0 Or Not checkduplicate Then
                newuser.name = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", 8)
                continueentry = False
            End If
        End If

        '################ actual name
        If continueentry Then
            alphain.title = lang.names(165)
            alphain.caption = lang.names(396) + ":"
            alphain.maxtextlen = 24
            alphain.mintextlen = 5
            alphain.allowcase = True
            alphain.text = ""
            alphain.showdialog()
            alphain.allowcase = False
            alphain.mintextlen = -1
            If alphain.action = classalphain.alphainaction.quit Then
                continueentry = False
            End If
        End If

        If continueentry Then
            If users.duplicateactualname(alphain.text, users.member.Count) = 0 Or Not checkduplicate Then
                newuser.actualname = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(16), 8)
                continueentry = False
            End If
        End If

        '################ pin
        If continueentry And users.protectionlevel < protectionlevels.cfr And users.selectiontype <> selectiontypes.networkauthorisation Then
            ' No PIN is asked for at cfr or in network mode. A cfr account therefore starts with
            ' an empty PIN, and login makes the user set one on first use.
            continueentry = users.enterpin(newuser.pin, users.member.Count, lang.names(165)) <> 0
        End If

        '################ user type
        If continueentry And setusertype = "" Then
            continueentry = users.selectusertype(newuser, True)
        Else
            newuser.usertype = setusertype
        End If

        ' From the high level up, the reviewer form must return Yes before the new member is
        ' accepted.
        If showcfrwarning And continueentry And users.protectionlevel >= protectionlevels.high Then
            frmMenuSetupUsersCFRReview.username = newuser.name
            frmMenuSetupUsersCFRReview.actname = newuser.actualname
            If frmMenuSetupUsersCFRReview.ShowDialog() <> DialogResult.Yes Then
                continueentry = False
            End If
        End If

        Return continueentry

    End Function

    ''' <summary>
    ''' Holds one member as stored in a users row. i is the database id used by save and edit, not
    ''' the list index. active is 1 or 0. Only prevpins(0) to prevpins(14) are written, copied and
    ''' compared.
    ''' </summary>
    Public Class classmember
        Public i As Long
        Public name As String
        Public actualname As String
        Public usertype As String
        Public pin As String
        Public tagid As String = ""
        Public active As Byte = 1
        Public prevpins(20) As String
        Public dob As Date
        Public lastpinchange As Date
        Public failedlogin As Byte
        Public lockedoutinfo As String = ""


        ''' <summary>
        ''' Finds the member's type in the shared type list by name and returns that type's rights
        ''' from the first match. It returns NONE when no type has that name.
        ''' </summary>
        Public Function rights() As enumrights

            Rights = enumrights.NONE
            For Each usertype_i As classusertype In users.usertype
                If usertype = usertype_i.name Then
                    Rights = usertype_i.rights
                    Exit For
                End If
            Next

            Return rights
        End Function

        ''' <summary>
        ''' Builds the member's row text. With includefieldnames it emits "column=value" pairs for
        ''' an update; otherwise it emits bare values in the column order used by add. Non-empty
        ''' history entries are joined by tabs, for example "1111", "2222" becomes
        ''' "1111&lt;tab&gt;2222".
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String

            Dim xx As String = ""

            If includefieldnames Then
                If includename Then
                    xx = "name='" + SQL.FormatString(name) + "',"
                End If
                xx += "actualname='" + SQL.FormatString(actualname) + "',"
                xx += "usertype='" + SQL.FormatString(usertype) + "',"
                xx += "pin='" + SQL.FormatString(pin) + "',"
                xx += "tagid='" + tagid + "',"
                xx += "active=" + active.ToString + ","

                xx = xx + "prevpins='"
                For n As Byte = 0 To 14
                    If Me.prevpins(n) <> vbNullString Then xx = xx + SQL.FormatString(Me.prevpins(n).ToString) + vbTab
                Next
                If Me.prevpins(0) <> vbNullString Then xx = xx.TrimEnd(vbTab)
                xx += "',"
                xx += "dob='" + SQL.FormatDateAsString(dob) + "',"
                xx += "lastpinchange='" + SQL.FormatDateAsString(lastpinchange) + "',"
                xx += "failedlogins=" + failedlogin.ToString + ","
                xx += "lockedoutinfo='" + lockedoutinfo + "',"
                xx += "i=" + i.ToString + ","

            Else
                If includename Then
                    xx = "'" + SQL.FormatString(name) + "',"
                End If
                xx += "'" + SQL.FormatString(actualname) + "',"
                xx += "'" + SQL.FormatString(usertype) + "',"
                xx += "'" + SQL.FormatString(pin) + "',"
                xx += "'" + tagid + "',"
                xx += active.ToString + ","

                xx = xx + "'"
                For n As Byte = 0 To 14
                    If Me.prevpins(n) <> vbNullString Then xx = xx + SQL.FormatString(Me.prevpins(n).ToString) + vbTab
                Next
                If Me.prevpins(0) <> vbNullString Then xx = xx.TrimEnd(vbTab)
                xx += "',"

                xx += "'" + SQL.FormatDateAsString(dob) + "',"
                xx += "'" + SQL.FormatDateAsString(lastpinchange) + "',"
                xx += failedlogin.ToString + ","
                xx += "'" + lockedoutinfo + "',"
                xx += i.ToString + ","


            End If
            ' Every piece ends with a comma, so removing the last character leaves a well-formed
            ' list.
            xx = xx.Substring(0, xx.Length - 1)
            Return xx

        End Function

        ''' <summary>
        ''' Copies the stored fields into dest. failedlogin and lockedoutinfo are left as they are.
        ''' </summary>
        Public Sub copycontents(ByRef dest As classUsers.classmember)
            dest.name = name
            dest.actualname = actualname
            dest.pin = pin
            For n As Integer = 0 To 14
                dest.prevpins(n) = prevpins(n)
            Next
            dest.tagid = tagid
            dest.dob = dob
            dest.usertype = usertype
            dest.lastpinchange = lastpinchange
            dest.active = active
            dest.i = i
        End Sub

        ''' <summary>
        ''' Returns True when any field that edit stores differs. Differences only in failedlogin or
        ''' lockedoutinfo are ignored.
        ''' </summary>
        Public Function different(ByRef comparedto As classMember) As Boolean

            different = False
            If name <> comparedto.name Then different = True
            If actualname <> comparedto.actualname Then different = True
            If pin <> comparedto.pin Then different = True
            For n As Integer = 0 To 14
                If prevpins(n) <> comparedto.prevpins(n) Then different = True
            Next
            If tagid <> comparedto.tagid Then different = True
            If usertype <> comparedto.usertype Then different = True
            If dob <> comparedto.dob Then different = True
            If lastpinchange <> comparedto.lastpinchange Then different = True
            If i <> comparedto.i Then different = True
            If active <> comparedto.active Then different = True

        End Function

        ''' <summary>
        ''' Updates this member's row by i and then syncs its NTLM account. In network mode an
        ''' inactive member's account is deleted. Otherwise the account is set from the PIN when the
        ''' member is active with the DATA right, and deleted if not. The FTP service is then
        ''' refreshed. keepdbopen lets a caller that holds the database open keep it open.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean

            SQL.DB_Open()

            SQL.Edit_Table("users", _
                            Me.output(True), _
                            "i='" + i.ToString + "'")
            If keepdbopen = False Then
                SQL.DB_Open(False)
            End If

            If globals.users.selectiontype = classusers.selectiontypes.networkauthorisation Then
                If active = 0 Then
                    colourandconnect.NTLMDeleteUser(name)
                End If

            ElseIf (active = 1) _
                And _
                (rights() And classusers.enumrights.DATA) Then

                colourandconnect.NTLMSetUserInfo(name, pin)
            Else
                colourandconnect.NTLMDeleteUser(name)
            End If

            users.refreshftpservice()

            Return True

        End Function

        ''' <summary>
        ''' Returns the approval level of the first type whose name matches usertype, or NONE when
        ''' none does.
        ''' </summary>
        Public Function returnApprovalLevel() As enumapprovals

            Dim userindex As Integer = -1


            For n As Integer = 0 To globals.users.usertype.Count - 1
                If globals.users.usertype.Item(n).name = Me.usertype Then
                    userindex = n
                    Exit For
                End If
            Next


            If userindex > -1 Then Return globals.users.usertype.Item(userindex).approval


            Return enumapprovals.none
        End Function

    End Class

    ''' <summary>
    ''' Holds one stored user type. rights is a set of enumrights flags, and members refer to the
    ''' type by name.
    ''' </summary>
    Public Class classusertype
        Public i As Long
        Public name As String
        Public active As Byte
        Public rights As enumrights
        Public approval As enumapprovals

        ''' <summary>
        ''' The bare-value form emits i, name, active, rights and approval in the column order used
        ''' by addtype. Enums are written as their byte numbers.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String
            output = ""
            If includefieldnames Then
                output = "i=" + i.ToString + ","
                If includename Then
                    output += "name='" + SQL.FormatString(name) + "',"
                End If
                output += "active=" + active.ToString + ","
                output += "rights=" + Convert.ToByte(rights).ToString + ","
                output += "approval=" + Convert.ToByte(approval).ToString
            Else
                output += i.ToString + ","
                If includename Then
                    output += "'" + SQL.FormatString(name) + "',"
                End If
                output += active.ToString + ","
                output += Convert.ToByte(rights).ToString + ","
                output += Convert.ToByte(approval).ToString
            End If
            Return output

        End Function

        Public Sub copycontents(ByRef dest As classUsers.classusertype)
            dest.i = i
            dest.name = name
            dest.active = active
            dest.rights = rights
            dest.approval = approval
        End Sub

        ''' <summary>
        ''' Returns True when any field differs. ignorenamechange lets a rename alone count as
        ''' unchanged.
        ''' </summary>
        Public Function different(ByRef comparedto As classusertype, Optional ByVal ignorenamechange As Boolean = False) As Boolean

            different = False
            If i <> comparedto.i Then different = True
            If active <> comparedto.active Then different = True
            If name <> comparedto.name And Not ignorenamechange Then different = True
            If rights <> comparedto.rights Then different = True
            If approval <> comparedto.approval Then different = True

        End Function

        ''' <summary>
        ''' Updates this type's row by its id i. keepdbopen works as in classmember.save.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean

            SQL.DB_Open()

            SQL.Edit_Table("usertypes", _
                            Me.output(True), _
                            "i='" + i.ToString + "'")
            If keepdbopen = False Then
                SQL.DB_Open(False)
            End If

            Return True

        End Function

        ''' <summary>
        ''' A new type starts active, unnamed, with no rights and at the submitter level.
        ''' </summary>
        Public Sub New()
            active = 1
            name = ""
            active = 1
            approval = classUsers.enumapprovals.SUBMITTER
            rights = classUsers.enumrights.NONE
        End Sub

        ''' <summary>
        ''' Uses the approval number as an index into the word list, for example REVIEWER (2) gives
        ''' "reviewer". Any value above APPROVER gives "error".
        ''' </summary>
        Public Function approvalstring() As String
            Dim approvalvals As String = "none,submitter,reviewer,approver"
            Dim splitApprovals() As String = approvalvals.Split(",")
            If approval <= enumapprovals.APPROVER Then Return splitApprovals(approval)
            Return "error"
        End Function

    End Class


End Class
