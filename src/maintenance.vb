''' <summary>
''' The service-inspection schedule of the instrument. The date of the last inspection and the
''' interval in days are rows of instrument.sdf, table information (lookup serviceinspectionlast,
''' serviceinspectioninterval), beside the instrument's identity, so a reset of the settings does
''' not move them. An instrument without them starts its first interval on the day it first looks.
''' </summary>
Public Module maintenance
    Public serviceinspection As New classserviceinspection

    Public Class classserviceinspection
        Private Const DBFILE As String = "\SDMemory\ADP600\Databases\instrument.sdf"
        Private Const DBPASSWORD As String = "<database-password>"
        Public lastinspection As Date
        Public intervaldays As Integer = 365
        Private loaded As Boolean = False

        ''' <summary>
        ''' Reads the schedule, writing the starting one when the rows are missing.
        ''' </summary>
        Public Function load() As Boolean
            Dim value As String = ""
            Dim affected As Integer
            SQL.EnsureDatabase(DBFILE, DBPASSWORD, "CREATE TABLE information (lookup nvarchar(50), value nvarchar(100))")
            If Not SQL.DB_Open(True, DBFILE, DBPASSWORD) Then Return False
            If SQL.Get_Text_Generic("value", "information", "lookup='serviceinspectionlast'", value) Then
                lastinspection = Date.Parse(value, Globalization.CultureInfo.InvariantCulture)
            Else
                lastinspection = Today
                SQL.Run_Statement("INSERT INTO information (lookup, value) VALUES ('serviceinspectionlast', @p0)", affected, SQL.FormatDateAsString(lastinspection))
            End If
            If SQL.Get_Text_Generic("value", "information", "lookup='serviceinspectioninterval'", value) Then
                intervaldays = CInt(value)
            Else
                SQL.Run_Statement("INSERT INTO information (lookup, value) VALUES ('serviceinspectioninterval', @p0)", affected, intervaldays.ToString)
            End If
            SQL.DB_Open(False, "", "")
            loaded = True
            Return True
        End Function

        Public Function nextdue() As Date
            If Not loaded Then load()
            Return lastinspection.Date.AddDays(intervaldays)
        End Function

        ''' <summary>
        ''' True from the day after the inspection fell due.
        ''' </summary>
        Public Function overdue() As Boolean
            Return Today > nextdue()
        End Function

        ''' <summary>
        ''' True when the inspection is not yet due but falls due within the given time.
        ''' </summary>
        Public Function soon(ByVal within As TimeSpan) As Boolean
            Return Not overdue() AndAlso nextdue() <= Today.Add(within)
        End Function

        ''' <summary>
        ''' Days until the inspection is due, negative once overdue; counted from today, or (fromnow
        ''' False) from the last inspection, i.e. the interval.
        ''' </summary>
        Public Function daysuntilnextdue(ByVal fromnow As Boolean) As Integer
            If fromnow Then Return CInt((nextdue() - Today).TotalDays)
            Return CInt((nextdue() - lastinspection.Date).TotalDays)
        End Function
    End Class
End Module
