Imports Xunit
Imports ADP600

''' <summary>
''' The service-inspection schedule in instrument.sdf.
''' </summary>
<Collection("database")>
Public Class MaintenanceTests

    ''' <summary>
    ''' The schedule is loaded once so its rows exist. The last inspection date and a 365-day
    ''' interval are then written straight into instrument.sdf, and a new schedule object is
    ''' returned so that it reads them.
    ''' </summary>
    Private Shared Function inspectedago(ByVal days As Integer) As maintenance.classserviceinspection
        Dim schedule As New maintenance.classserviceinspection
        Assert.True(schedule.load())
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\instrument.sdf", "")
        ' The date goes in as a quoted text literal, in the form SQL.FormatDateAsString gives.
        Assert.True(SQL.Set_Text_Generic("value", "information", "lookup='serviceinspectionlast'", "'" & SQL.FormatDateAsString(Today.AddDays(-days)) & "'"))
        Assert.True(SQL.Set_Text_Generic("value", "information", "lookup='serviceinspectioninterval'", "'365'"))
        SQL.DB_Open(False)
        Return New maintenance.classserviceinspection
    End Function

    <Fact>
    Public Sub AnInspectionIsSoonInItsLastTwoWeeksAndOverdueAfterItsDay()
        Dim twoweeks As New TimeSpan(14, 0, 0, 0)
        Dim schedule As maintenance.classserviceinspection = inspectedago(300)
        Assert.False(schedule.overdue())
        Assert.False(schedule.soon(twoweeks))

        schedule = inspectedago(360)
        Assert.False(schedule.overdue())
        ' 360 days after the last inspection with a 365-day interval leaves 5 days. That is inside
        ' the two weeks, so the inspection is soon but not overdue.
        Assert.True(schedule.soon(twoweeks))
        Assert.Equal(5, schedule.daysuntilnextdue(True))
        ' With False, daysuntilnextdue gives 365 here, the length of the whole interval.
        Assert.Equal(365, schedule.daysuntilnextdue(False))

        schedule = inspectedago(400)
        Assert.True(schedule.overdue())
        ' 400 days leaves -35. Once overdue, an inspection no longer counts as soon.
        Assert.False(schedule.soon(twoweeks))
        Assert.Equal(-35, schedule.daysuntilnextdue(True))
    End Sub

End Class
