Imports Xunit

''' <summary>
''' The settings in the config table of the default database. Same collection as SqlTests: both
''' use SQL's one shared connection.
''' </summary>
<Collection("database")>
Public Class ConfigTests

    <Fact>
    Public Sub SavedSettingsLoadBackAndUnsavedOnesKeepTheirDefaults()
        Dim config As New ADP600.classconfig
        Assert.True(config.load())
        config.service.usagemaxqty = 1234
        config.service.tecadjust = 1.5
        config.glp.loguser = ADP600.classconfig.glpuser.always
        Assert.True(config.service.save())

        Dim reloaded As New ADP600.classconfig
        Assert.True(reloaded.load())
        Assert.Equal(1234, reloaded.service.usagemaxqty)
        Assert.Equal(1.5F, reloaded.service.tecadjust)
        ' glp was not saved.
        Assert.Equal(ADP600.classconfig.glpuser.demand, reloaded.glp.loguser)

        ' initialiseconfig puts back what a new instrument has, in the database too.
        reloaded.initialiseconfig()
        Dim fresh As New ADP600.classconfig
        Assert.True(fresh.load())
        Assert.Equal(New ADP600.classconfig().service.usagemaxqty, fresh.service.usagemaxqty)
        Assert.Equal(0.0F, fresh.service.tecadjust)
    End Sub

    <Fact>
    Public Sub ConfigItemsAreReadAsTheTypeOfTheTargetAndMissingOnesAddedWithTheDefault()
        Dim pinlength As Byte = 3
        Dim serverip As New Net.IPAddress(New Byte() {192, 168, 1, 192})
        Dim text As String = ""
        Assert.True(ADP600.SQL.DB_Open())
        ADP600.SQL.Delete("config", "lookup LIKE 'test_%'")

        ' Missing: the default is taken and stored.
        Assert.True(ADP600.classconfig.Load_Config_Item("test_pinlength", pinlength, "4"))
        Assert.Equal(CByte(4), pinlength)
        Assert.True(ADP600.SQL.Get_Text_Generic("value", "config", "lookup='test_pinlength'", text))
        Assert.Equal("4", text)
        ' Stored: the stored text wins over the default, written the way classusers saves it.
        Assert.True(ADP600.SQL.Set_Text_Generic("value", "config", "lookup='test_pinlength'", "8"))
        Assert.True(ADP600.classconfig.Load_Config_Item("test_pinlength", pinlength, "4"))
        Assert.Equal(CByte(8), pinlength)
        ADP600.SQL.Add_To_Table("config", "lookup,value", "'test_serverip','10.0.0.2'")
        Assert.True(ADP600.classconfig.Load_Config_Item("test_serverip", serverip, serverip.ToString))
        Assert.Equal(Net.IPAddress.Parse("10.0.0.2"), serverip)
        ' Text that does not fit the type: False, and the target keeps its value.
        ADP600.SQL.Add_To_Table("config", "lookup,value", "'test_bad','abc'")
        Assert.False(ADP600.classconfig.Load_Config_Item("test_bad", pinlength, "4"))
        Assert.Equal(CByte(8), pinlength)

        ' Without a config table (no database open) nothing can be read.
        ADP600.SQL.DB_Open(False)
        Assert.False(ADP600.classconfig.Load_Config_Item("test_pinlength", pinlength, "4"))
    End Sub

    <Fact>
    Public Sub StoredDatesAreShownInTheChosenFormat()
        Dim datetime As New ADP600.classconfig.classdatetime
        Dim stored As String = New Date(2024, 3, 5).ToString(datetime.dateformatstring(0), Globalization.CultureInfo.InvariantCulture)
        Assert.Equal(8, stored.Length)
        datetime.dateformat = 2
        Assert.Equal(New Date(2024, 3, 5).ToString("MM/dd/yyyy"), datetime.datestrformat(stored))
        Assert.Equal("not a date", datetime.datestrformat("not a date"))
    End Sub

    <Fact>
    Public Sub ActiveSyncSettingIsWrittenToTheRegistryAndReadBack()
        Dim service As New ADP600.classconfig.classservice
        service.activesyncenabled = 1
        service.activesyncenableupdateregistry()
        Assert.True(service.activesyncenabledinregistry())
        service.activesyncenabled = 0
        service.activesyncenableupdateregistry()
        Assert.False(service.activesyncenabledinregistry())
    End Sub

End Class
