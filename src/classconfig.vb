Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The values of config.read.recurrence.
''' </summary>
Public Enum RECURRENCES
    once = 0
    repeat = 1
End Enum

''' <summary>
''' The instrument settings, in option groups. Each public field of a group is one setting, kept
''' in the config table (lookup, value) of the default database as "group_field" (for example
''' service_autocalib); the value a field starts with is what a new instrument has. load reads them
''' all, a group's save writes that group, initialiseconfig goes back to the defaults.
''' </summary>
Public Class classconfig

    ''' <summary>
    ''' When the user is asked to log a GLP entry.
    ''' </summary>
    Public Enum glpuser
        never = 0
        demand = 1
        always = 2
    End Enum

    Public service As New classservice
    Public datetime As New classdatetime
    Public disp As New classdisp
    Public glp As New classglp
    Public read As New classread
    Public record As New classrecord
    Public network As New classnetwork

    ''' <summary>
    ''' Reads every setting from the default database. Settings not stored yet are stored with
    ''' their current value. False when the database or any setting could not be read.
    ''' </summary>
    Public Function load() As Boolean
        Dim loaded As Boolean = SQL.DB_Open()
        If loaded Then
            For Each group As classoptions In groups()
                loaded = group.loaditems() And loaded
            Next
        End If
        SQL.DB_Open(False)
        Return loaded
    End Function

    ''' <summary>
    ''' Puts every setting back to what a new instrument has and saves them.
    ''' </summary>
    Public Sub initialiseconfig()
        service = New classservice
        datetime = New classdatetime
        disp = New classdisp
        glp = New classglp
        read = New classread
        record = New classrecord
        network = New classnetwork
        If SQL.DB_Open() Then
            For Each group As classoptions In groups()
                group.saveitems()
            Next
        End If
        SQL.DB_Open(False)
    End Sub

    Private Function groups() As classoptions()
        Return New classoptions() {service, datetime, disp, glp, read, record, network}
    End Function

    ''' <summary>
    ''' Reads the setting lookup from the config table of the database open on SQL into value,
    ''' converted to the type value holds. A setting not stored yet is stored with defaultvalue,
    ''' and value gets that. False when the table cannot be read or written, or the stored text
    ''' does not convert; value then stays as it was.
    ''' </summary>
    Public Shared Function Load_Config_Item(ByVal lookup As String, ByRef value As Object, ByVal defaultvalue As String) As Boolean
        Dim found As List(Of String()) = SQL.Get_Rows("SELECT value FROM config WHERE lookup=@p0", lookup)
        If found Is Nothing Then Return False
        Dim text As String = defaultvalue
        If found.Count > 0 Then
            text = found(0)(0)
        Else
            Dim added As Integer
            If Not SQL.Run_Statement("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", added, lookup, defaultvalue) Then Return False
        End If
        Try
            value = fromtext(text, value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores one setting in the config table of the database open on SQL, adding its row when
    ''' there is none.
    ''' </summary>
    Private Shared Function Save_Config_Item(ByVal lookup As String, ByVal text As String) As Boolean
        Dim changed As Integer
        If Not SQL.Run_Statement("UPDATE config SET value=@p0 WHERE lookup=@p1", changed, text, lookup) Then Return False
        If changed > 0 Then Return True
        Return SQL.Run_Statement("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", changed, lookup, text)
    End Function

    Private Shared Function fromtext(ByVal text As String, ByVal current As Object) As Object
        If current Is Nothing OrElse TypeOf current Is String Then Return text
        Dim t As Type = current.GetType()
        If t Is GetType(Net.IPAddress) Then Return Net.IPAddress.Parse(text)
        If t.IsEnum Then Return [Enum].Parse(t, text)
        Return Convert.ChangeType(text, t, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function astext(ByVal value As Object) As String
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An option group: its public instance fields are its settings, stored as prefix_field.
    ''' Run-time state is kept in properties, which are not stored.
    ''' </summary>
    Public MustInherit Class classoptions
        Private ReadOnly prefix As String

        Protected Sub New(ByVal prefix As String)
            Me.prefix = prefix
        End Sub

        ''' <summary>
        ''' Saves this group's settings to the default database.
        ''' </summary>
        Public Function save() As Boolean
            Dim saved As Boolean = SQL.DB_Open() AndAlso saveitems()
            SQL.DB_Open(False)
            Return saved
        End Function

        Friend Function loaditems() As Boolean
            Dim loaded As Boolean = True
            For Each field As FieldInfo In settings()
                Dim value As Object = field.GetValue(Me)
                If Load_Config_Item(prefix & "_" & field.Name, value, astext(value)) Then
                    field.SetValue(Me, value)
                Else
                    loaded = False
                End If
            Next
            Return loaded
        End Function

        Friend Function saveitems() As Boolean
            Dim saved As Boolean = True
            For Each field As FieldInfo In settings()
                If saved Then saved = Save_Config_Item(prefix & "_" & field.Name, astext(field.GetValue(Me)))
            Next
            Return saved
        End Function

        Private Function settings() As FieldInfo()
            Return Me.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
        End Function
    End Class

    Public Class classservice
        Inherits classoptions

        Public activesyncenabled As Integer = 0
        Public alwaysprintheader As Integer = 0
        Public autocalib As Integer = 1
        Public disablesetupwhenreading As Integer = 0
        Public fanmaxspeed As Integer = 100
        Public homeonwavelenchange As Integer = 0
        Public lampidleoffsecs As Integer = 1800
        Public lamponwarmupuvsecs As Integer = 900
        Public lamponwarmupvissecs As Integer = 600
        Public maxcontroltemp As Single = 40
        Public mincontroltemp As Single = 15
        Public networkcomms As Integer = 1
        ''' <summary>
        ''' Purity equation: 1 standard, 2 with the d20 density lookup.
        ''' </summary>
        Public purityequ As Integer = 1
        Public recordrawdata As Integer = 0
        Public recordtempdata As Integer = 0
        Public setupwizard As Integer = 1
        Public startuplock As Integer = 0
        Public tecadjust As Single = 0
        Public tempminitrace As Integer = 0
        Public touchscreencfg As String = "50,2,200,100,50,2,10,100,50,2,10,100"
        ''' <summary>
        ''' Full scale, in scans, of the service-wear histogram.
        ''' </summary>
        Public usagemaxqty As Integer = 100000
        Public usageservicenotification As Integer = 0
        Public usezebraprinter As Integer = 0

        Public Sub New()
            MyBase.New("service")
        End Sub

        ''' <summary>
        ''' Whether ActiveSync connects over USB: the AutoCnct value under HKCU\ControlPanel\Comm,
        ''' on when the value is missing, as on Windows CE.
        ''' </summary>
        Public Function activesyncenabledinregistry() As Boolean
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("ControlPanel\Comm")
            If key Is Nothing Then Return True
            Dim enabled As Boolean = Convert.ToInt32(key.GetValue("AutoCnct", 1)) <> 0
            key.Close()
            Return enabled
        End Function

        ''' <summary>
        ''' Writes activesyncenabled to the registry value activesyncenabledinregistry reads.
        ''' </summary>
        Public Sub activesyncenableupdateregistry()
            Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("ControlPanel\Comm")
            key.SetValue("AutoCnct", If(activesyncenabled <> 0, 1, 0), RegistryValueKind.DWord)
            key.Close()
        End Sub
    End Class

    Public Class classdatetime
        Inherits classoptions

        ''' <summary>
        ''' The display date format, an index into the formats of dateformatstring.
        ''' </summary>
        Public dateformat As Integer = 1

        ''' <summary>
        ''' Format 0 is the 8-character form dates are stored in (results' date column, syslog
        ''' comments); the others are the display formats to choose from.
        ''' </summary>
        Private Shared ReadOnly formats() As String = {"dd/MM/yy", "dd/MM/yyyy", "MM/dd/yyyy", "yyyy/MM/dd"}

        Public Sub New()
            MyBase.New("datetime")
        End Sub

        Public Function dateformatstring(ByVal index As Integer) As String
            Return formats(index)
        End Function

        Public Function currentdateformat() As String
            Return dateformatstring(dateformat)
        End Function

        ''' <summary>
        ''' A date stored in format 0 shown in the current format; any other text comes back as
        ''' it is.
        ''' </summary>
        Public Function datestrformat(ByVal s As String) As String
            Dim d As Date
            If Date.TryParseExact(s, dateformatstring(0), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d.ToString(currentdateformat())
            End If
            Return s
        End Function
    End Class

    Public Class classdisp
        Inherits classoptions

        ''' <summary>
        ''' Backlight level in percent.
        ''' </summary>
        Public backlight As Integer = 100
        Public remotedisp As Integer = 0

        Public Sub New()
            MyBase.New("disp")
        End Sub
    End Class

    Public Class classglp
        Inherits classoptions

        Public instrlocation As String = ""
        Public loguser As glpuser = glpuser.demand

        Public Sub New()
            MyBase.New("glp")
        End Sub
    End Class

    Public Class classread
        Inherits classoptions

        ''' <summary>
        ''' 0 reads once; other values repeat the reading.
        ''' </summary>
        Public recurrence As Integer = 0

        Public Sub New()
            MyBase.New("read")
        End Sub
    End Class

    Public Class classrecord
        Inherits classoptions

        ''' <summary>
        ''' Set while a reading runs; a property, so it is not stored.
        ''' </summary>
        Public Property ignorerecordafterread As Boolean = False
        ''' <summary>
        ''' Bits of the optional LIMS output fields: &amp;H400 batch, &amp;H800 operator,
        ''' &amp;H1000 user type, 131072 the single scans.
        ''' </summary>
        Public limsoutputfields As Integer = &H1C00
        Public logprinter As Integer = 0
        Public logrecordaftersign As Integer = 0

        Public Sub New()
            MyBase.New("record")
        End Sub
    End Class

    Public Class classnetwork
        Inherits classoptions

        ''' <summary>
        ''' Registry key (under HKLM) of the TCP/IP settings of the network adapter.
        ''' </summary>
        Public tcpipregkey As String = "Comm\FEC1\Parms\TcpIp"

        Public Sub New()
            MyBase.New("network")
        End Sub
    End Class

    ''' <summary>
    ''' Holds the filter of the result and system-log exports, counts and deletions.
    ''' </summary>
    Public Class classlogoptions

        Public Class classfilteroptions

            Public Enum sortorder
                oldestfirst = 0
                newestfirst = 1
            End Enum

            ''' <summary>
            ''' A yes/no filter; the stored 0/1 flag it selects is the option less one.
            ''' </summary>
            Public Enum binaryoption
                all = 0
                no = 1
                yes = 2
            End Enum

            Public order As sortorder = sortorder.oldestfirst
            ''' <summary>
            ''' Nothing (or before 1900) leaves that end of the date range open.
            ''' </summary>
            Public startdate As Date
            Public enddate As Date
            Public user As String = ""
            Public batch As String = ""
            Public method As String = ""
            ''' <summary>
            ''' System-log types, bit n for type n+1; 255 takes every type.
            ''' </summary>
            Public type As Long = 255
            Public exported As binaryoption = binaryoption.all
            Public comment As binaryoption = binaryoption.all
            Public signedapprover As binaryoption = binaryoption.all
            Public signedreviewer As binaryoption = binaryoption.all
            Public signedsubmitter As binaryoption = binaryoption.all

        End Class

    End Class

End Class
