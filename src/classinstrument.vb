' Holds the instrument's identity and settings and stores them as lookup/value rows in an
' "information" table through the SQL helper. It also copies the model and serial number into the
' registry. load reads the rows in a fixed order and skips every later read once one fails, then
' loads the tab-separated modification list and refreshes the registry. save writes the same rows
' in the same order to a fixed database path. checkcompatibility compares a backup's stored serial
' number with the current one. The nested classInformation collects software and board version
' data into classData records, which format it as code-version text with a letter revision.
Imports System.Reflection
Imports Microsoft.Win32

Public Class classinstrument
    Public serialno As String
    Public model As String
    ''' <summary>
    ''' setupmaxresol sets this to 2 after every load, so a stored value does not last past load.
    ''' </summary>
    Public maxresol As Byte
    Public cfrenabled As Byte
    Public disabledkeypad As Byte
    Public ftdipolserialno, ftditecserialno, ftdirfidserialno As String
    ''' <summary>
    ''' Its classData fields stay Nothing until CollectData is called.
    ''' </summary>
    Public softwareinfo As New classInformation
    Public chassis As String
    Public useunscaledrange As Byte
    Public modlist As String
    Public peltieraccuracylimit As Single

    Sub New()
        serialno = ""
        model = ""
        ' Neither load nor save reads or writes chassis, so this default stays unless other code
        ' sets it.
        chassis = "37-706-01+"
        useunscaledrange = 0
        modlist = "none"
        ' Like chassis, this limit is never read or written by load or save.
        peltieraccuracylimit = 0.2
    End Sub

    Function software(ByVal full As Boolean, ByVal revision As Boolean, ByVal release As Boolean) As String
        'collect version information from the executing assembly
        Dim curver As Version = Assembly.GetExecutingAssembly.GetName.Version
        Dim appname As String = Assembly.GetExecutingAssembly.GetName.Name
        If release Then
            Return appname & "-" & curver.Major.ToString("00") & " Rev. " & Chr(curver.Minor + 65) & "." & curver.Revision.ToString
        ElseIf revision Then
            Return appname & "-" & curver.Major.ToString("00") & " Rev. " & Chr(curver.Minor + 65)
        Else
            Return appname & "-" & curver.Major.ToString("00")
        End If
    End Function

    ''' <summary>
    ''' Sets the field to 2 no matter what was loaded or assigned before.
    ''' </summary>
    Function setupmaxresol() As Byte
        'setup max resolution
        maxresol = 2
    End Function
    ''' <summary>
    ''' The identity values are written to the fixed database path used by save, not to any file
    ''' given to load.
    ''' </summary>
    Sub initialise()
        'set instrument identity (non configurable, should only happen once)
        serialno = "PY00000"
        model = "ADP610"
        maxresol = 2 '0.1;1,0.01;2,0.001 - default device to 0.001 resolutiom
        cfrenabled = 1 'true
        disabledkeypad = 0 'false
        modlist = "none"  'tab seperated modification code list
        setupmaxresol()

        save()
    End Sub
    ''' <summary>
    ''' Assigning to the name load sets the return value; nonzero counts as success. It is the
    ''' result of the last step that was attempted.
    ''' </summary>
    Function load(ByVal filename As String, Optional ByVal loadonly As Boolean = False) As Integer
        Dim text_value As String = ""

        SQL.DB_Open(True, filename, "<database-password>")

        ' Each later read runs only while load is nonzero, so one missing row leaves that field
        ' and every field after it at its previous value.
        load = SQL.Get_Text_Generic("value", "information", "lookup='serialno'", text_value)
        If load Then serialno = text_value
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='model'", text_value)
        If load Then model = text_value
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='maxresol'", text_value)
        ' Convert.ToByte throws on text that is not numeric or is above 255, and the exception
        ' leaves load.
        If load Then maxresol = Convert.ToByte(text_value)
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='cfrenabled'", text_value)
        If load Then cfrenabled = Convert.ToByte(text_value)
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='disabledkeypad'", text_value)
        If load Then disabledkeypad = Convert.ToByte(text_value)
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='ftdipolserialno'", text_value)
        If load Then ftdipolserialno = text_value
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='ftditecserialno'", text_value)
        If load Then ftditecserialno = text_value
        If load Then load = SQL.Get_Text_Generic("value", "information", "lookup='ftdirfidserialno'", text_value)
        If load Then ftdirfidserialno = text_value
        If load Then
            ' useunscaledrange is the only setting whose row is created when missing. A zero
            ' result inserts the current in-memory value, which is 0 from the constructor, and
            ' load then holds the insert's result.
            load = SQL.Get_Text_Generic("value", "information", "lookup='useunscaledrange'", text_value)
            If load = 0 Then
                load = SQL.Add_To_Table("information", "lookup,value", "'useunscaledrange'," & useunscaledrange)
            Else
                useunscaledrange = Convert.ToByte(text_value)
            End If
        End If

        ' modlist_load opens nothing itself, so it depends on the connection opened above.
        If load Then load = modlist_load()

        'final validation and completion
        setupmaxresol()
        UpdateRegistryEntries()

        ' Every method here closes the connection by calling DB_Open with False and empty
        ' arguments.
        SQL.DB_Open(False, "", "")
    End Function
    Function save() As Integer
        Dim text_value As String = ""

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\instrument.sdf", "<database-password>")

        ' Text values are put in single quotes with any embedded quote doubled, so AB'1 is written
        ' as 'AB''1'; numeric values are written unquoted.
        save = SQL.Set_Text_Generic("value", "information", "lookup='serialno'", "'" & Replace(serialno, "'", "''") & "'")
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='model'", "'" & Replace(model, "'", "''") & "'")
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='maxresol'", maxresol.ToString)
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='cfrenabled'", cfrenabled.ToString)
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='disabledkeypad'", disabledkeypad.ToString)
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='ftdipolserialno'", "'" & Replace(ftdipolserialno, "'", "''") & "'")
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='ftditecserialno'", "'" & Replace(ftditecserialno, "'", "''") & "'")
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='ftdirfidserialno'", "'" & Replace(ftdirfidserialno, "'", "''") & "'")
        If save Then save = SQL.Set_Text_Generic("value", "information", "lookup='useunscaledrange'", useunscaledrange.ToString)
        If save Then
            ' modlist_save opens the same path itself and closes it before returning.
            save = modlist_save()
        End If
        UpdateRegistryEntries()

        SQL.DB_Open(False, "", "")
    End Function

    'backup and restore support
    Function checkcompatibility(ByVal filename As String, ByVal password As String, ByVal keepopen As Boolean) As Boolean
        ' The result is True only when the backup's serialno row can be read and matches this
        ' instrument's serialno. With keepopen the connection stays open so the caller can read
        ' more.
        Dim text_value As String = ""
        Dim bcc As Boolean = True       'assume backup compatible
        SQL.DB_Open(True, filename, password)

        If SQL.Get_Text_Generic("value", "information", "lookup='serialno'", text_value) Then
            If text_value <> serialno Then bcc = False
        Else : bcc = False
        End If

        If Not (keepopen) Then SQL.DB_Open(False, "", "")

        Return bcc
    End Function
    ''' <summary>
    ''' Needs the Ident key to exist under HKLM, because OpenSubKey returns Nothing when it is
    ''' missing. The key values come from globals.instrument, not from Me. Name becomes
    ''' model[serial], for example ADP610[PY00000], and SerialNos becomes the serial; each is
    ''' written only when it differs from the stored value.
    ''' </summary>
    Sub UpdateRegistryEntries()
        Dim theKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Ident", True)
        Dim regtext As String

        regtext = CType(theKey.GetValue("Name", ""), String)
        If regtext <> globals.instrument.model & "[" & globals.instrument.serialno & "]" Then
            theKey.SetValue("Name", globals.instrument.model & "[" & globals.instrument.serialno & "]")
        End If

        regtext = CType(theKey.GetValue("SerialNos", ""), String)
        If regtext <> globals.instrument.serialno Then
            theKey.SetValue("SerialNos", globals.instrument.serialno)
        End If

        theKey.Close()
    End Sub
    Function modlist_load() As Boolean
        ' error_code is an Integer but the function returns Boolean, so any nonzero value becomes
        ' True.
        Dim error_code As Integer = 0
        Dim text_value As String = ""
        Dim modlist_count As Integer = 0

        error_code = SQL.Get_Text_Generic("value", "information", "lookup='modlist_count'", text_value)
        ' When the count row is missing, it is inserted as 0 and the list becomes "none".
        ' Otherwise the text is converted to Integer implicitly, so "3" gives 3 and text that is
        ' not numeric throws.
        If error_code = 0 Then
            error_code = SQL.Add_To_Table("information", "lookup,value", "'modlist_count','" & modlist_count & "'")
        Else : modlist_count = text_value
        End If

        'get all modifications in list
        If modlist_count > 0 Then
            Dim loop_mods As Integer
            globals.instrument.modlist = ""
            ' Reads modlist_0 up to modlist_(count-1). After a failed read, no further reads
            ' happen, but the entries already collected are kept. With count 2 and rows M1 and M2
            ' the list becomes M1, tab, M2.
            For loop_mods = 0 To (modlist_count - 1)
                If error_code Then
                    error_code = SQL.Get_Text_Generic("value", "information", "lookup='modlist_" & loop_mods.ToString & "'", text_value)
                    If error_code Then globals.instrument.modlist &= text_value & vbTab  'read values and add to list
                End If
            Next
            ' TrimEnd removes every trailing tab, including those left by empty entries at the
            ' end.
            globals.instrument.modlist = globals.instrument.modlist.TrimEnd(Chr(9)) 'remove last tab
        Else : globals.instrument.modlist = "none"
        End If

        Return error_code
    End Function
    ''' <summary>
    ''' Splits Me.modlist on tabs. A first item of "none" gives a count of 0. Split always returns
    ''' at least one element, so an empty modlist gives a count of 1 with one empty entry.
    ''' </summary>
    Function modlist_save() As Boolean
        Dim ret_val As Integer = 0
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\instrument.sdf", "<database-password>")

        Dim modlist_count As Integer = 0
        Dim modlist_array() As String = modlist.Split(Chr(9))
        If modlist_array.Length > 0 Then
            If modlist_array(0) <> "none" Then
                modlist_count = modlist_array.Count
            End If
        End If
        ' The count is stored quoted, as text, which modlist_load converts back. Rows numbered at
        ' or above a smaller new count stay in the table, but modlist_load reads only up to the
        ' count.
        ret_val = SQL.Set_Text_Generic("value", "information", "lookup='modlist_count'", "'" & modlist_count.ToString & "'")
        If modlist_count > 0 Then
            Dim loop_mods = 0
            For loop_mods = 0 To (modlist_count - 1)
                ' Each entry is first updated in place. If the result is zero the row is inserted
                ' instead. After a failed insert, later entries skip the update and try an insert
                ' directly.
                If ret_val Then ret_val = SQL.Set_Text_Generic("value", "information", "lookup='modlist_" & loop_mods.ToString & "'", "'" & Replace(modlist_array(loop_mods), "'", "''") & "'")
                If ret_val = 0 Then ret_val = SQL.Add_To_Table("information", "lookup,value", "'modlist_" & loop_mods.ToString & "','" & Replace(modlist_array(loop_mods), "'", "''") & "'")
            Next
        End If

        SQL.DB_Open(False, "", "")
        Return ret_val
    End Function

    Public Class classInformation

        Public application As classData
        Public hardware As classData
        Public keypad As classData
        Public detector As classData
        Public polboard As classData
        Public platform As classData
        Public tecboard As classData

        ''' <summary>
        ''' board_version, board_revision and board_release are reused for each device in turn.
        ''' Every record is rebuilt on each call.
        ''' </summary>
        Sub CollectData()
            Dim board_version As Integer
            Dim board_revision As Integer
            Dim board_release As Integer
            Dim board_code As String = ""
            'application obtained from executing program assembly
            Dim curver As Version = Assembly.GetExecutingAssembly.GetName.Version
            Dim appname As String = Assembly.GetExecutingAssembly.GetName.Name
            application = New classData(appname, curver.Major, curver.Minor, curver.Revision)

            'get code for board using version strings stored in dll
            Version(board_version, board_revision, board_release)
            ' The hardware code depends only on the module type returned by ReturnSOMType; the
            ' version numbers come from the Version call above.
            If ReturnSOMType() = SOMTypes.tx53 Then
                hardware = New classData("22-622", board_version, board_revision, board_release)
            ElseIf ReturnSOMType() = SOMTypes.txul Then
                hardware = New classData("22-620", board_version, board_revision, board_release)
            Else : hardware = New classData("22-674", board_version, board_revision, board_release)
            End If
            ' This placeholder stays when KeyBuild returns 0.
            keypad = New classData("xx-xxx", 0, 0)
            If KeyBuild(board_version, board_revision, board_release) <> 0 Then
                keypad = New classData("22-672", board_version, board_revision, board_release)
            End If
            FPGA_Control(1, 0, board_version)
            ' The value read is split into two parts: the low four bits become the revision and
            ' the rest becomes the version. For 35 (0x23) the revision is 3 and the version is 2,
            ' which prints as 22-673-02 D.
            board_revision = board_version And 15
            board_version = board_version >> 4
            detector = New classData("22-673", board_version, board_revision)
            polboard = New classData("xx-xxx", 0, 0)
            ' Polboard stays the placeholder unless ftdi_pol_handle is nonzero.
            If ftdi_pol_handle Then
                SetPolboard()
            End If

            'get codes for hardware in registry
            Dim theKey As RegistryKey = Registry.LocalMachine.OpenSubKey("MyDevice", True)
            ' A missing key gives the placeholder code with all numbers 0. If it exists, its
            ' Device value picks the code and Major, Minor and Type become version, revision and
            ' release.
            If Not (theKey Is Nothing) Then
                board_code = CType(theKey.GetValue("Device"), String)
                If board_code = "SELTETEC" Then
                    If ReturnSOMType() = SOMTypes.tx53 Then
                        board_code = "22-624"
                    Else : board_code = "22-637"
                    End If
                Else : board_code = "22-621"
                End If
                board_version = CType(theKey.GetValue("Major"), Integer)
                board_revision = CType(theKey.GetValue("Minor"), Integer)
                board_release = CType(theKey.GetValue("Type"), Integer)
                theKey.Close()
            Else
                board_code = "xx-xxx"
                board_version = 0 : board_revision = 0 : board_release = 0
            End If
            platform = New classData(board_code, board_version, board_revision, board_release)

            Try
                ' PsuVer is read at fixed positions: characters 0–5 are the code, 7–8 the version
                ' and 10–11 the revision. For "12-345-06-07" that gives code 12-345, version 6,
                ' revision 7. A short or non-numeric string falls back to the placeholder.
                tecboard = New classData(tec.PsuVer.Substring(0, 6), CInt(tec.PsuVer.Substring(7, 2)), CInt(tec.PsuVer.Substring(10, 2)))
            Catch ex As Exception
                tecboard = New classData("xx-xxx", 0, 0, 0)
            End Try
        End Sub

        Sub SetPolboard()
            ' Each constructor replaces the previous record, so the first missing or non-numeric
            ' part stops the sequence and keeps the richest record built so far. "ABC.3.1" ends as
            ' code ABC, version 3, revision 1. With no dot at all, polboard keeps its earlier
            ' value.
            Dim polver() As String = polversion.Split(".")
            Try
                polboard = New classData(polver(0), Int(polver(1)))
                polboard = New classData(polver(0), Int(polver(1)), Int(polver(2)))
                polboard = New classData(polver(0), Int(polver(1)), Int(polver(2)), Int(polver(3)))
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' A value of -1 marks a missing part, and the output functions check it to decide what to
        ''' print.
        ''' </summary>
        Public Class classData
            Public code As String
            Public version As Integer
            Public revision As Integer
            Public release As Integer
            Sub New()
                ' The Integer -1 is converted to the string "-1".
                code = -1
                version = -1
                revision = -1
                release = -1
            End Sub
            Sub New(ByVal _code As String, ByVal _version As Integer)
                code = _code
                version = _version
                revision = -1
                release = -1
            End Sub
            Sub New(ByVal _code As String, ByVal _version As Integer, ByVal _revision As Integer)
                code = _code
                version = _version
                revision = _revision
                release = -1
            End Sub
            Sub New(ByVal _code As String, ByVal _version As Integer, ByVal _revision As Integer, ByVal _release As Integer)
                code = _code
                version = _version
                revision = _revision
                release = _release
            End Sub
            ''' <summary>
            ''' Version 5 gives code-05; with version -1, only the code is returned.
            ''' </summary>
            Function outputcodever() As String
                If version > -1 Then
                    Return code & "-" & version.ToString("00")
                Else : Return code
                End If
            End Function
            ''' <summary>
            ''' The revision becomes a letter (0 is A). When a release is present and showrelease is
            ''' True it follows a dot, as in D.4. The revision is not checked here, so callers check
            ''' it first, as output24col does.
            ''' </summary>
            Function outputrev(Optional ByVal showrelease As Boolean = True) As String
                If release > -1 Then
                    If showrelease Then
                        Return Chr(revision + 65) & "." & release.ToString
                    Else : Return Chr(revision + 65)
                    End If
                End If
                Return Chr(revision + 65)
            End Function
            ''' <summary>
            ''' The output is code-version, a space, then revision.release. For example, 22-673 with
            ''' version 2 and revision 3 gives "22-673-02 D".
            ''' </summary>
            Function output24col() As String
                If revision > -1 Then
                    Return outputcodever() & " " & outputrev()
                Else : Return outputcodever()
                End If
            End Function
            ''' <summary>
            ''' Joins the parts with no separator and leaves out the release, for example
            ''' 22-673-02D.
            ''' </summary>
            Function outputcodeverrev() As String
                Return outputcodever() & outputrev(False)
            End Function
        End Class
    End Class
End Class
