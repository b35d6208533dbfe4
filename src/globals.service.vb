''' <summary>
''' Service jobs of the packing set-up (frmMenuServiceSettings, preset "packing cond."): the items
''' of the inspection check sheet and the settings backup.
''' </summary>
Partial Module globals

    ''' <summary>
    ''' Folder of the databases (settings, methods, calibrations, users, logs, results).
    ''' </summary>
    Private Const DATABASESFOLDER As String = "\SDMemory\ADP600\Databases\"

    ''' <summary>
    ''' The items of the inspection check sheet, in the order they are asked. Item c is bit c of
    ''' the status that frmMenuServiceSettings.inspchecksheet collects and that the inspection
    ''' reports (PDF and CSV) print; all bits set is a PASS.
    ''' </summary>
    Public inspectioncheckitems() As String = { _
        "Case, labels and serial plate", _
        "Display and touch screen", _
        "Keypad", _
        "Sample chamber and cover", _
        "Temperature control", _
        "Calibration of all filters", _
        "Drift test passed", _
        "Accessories and documents packed"}

    ''' <summary>
    ''' Copies every database file of the databases folder into its subfolder name (made when
    ''' missing; files of the same name are replaced), e.g. backupsettings("factory") keeps the
    ''' settings and calibrations as packed in \SDMemory\ADP600\Databases\factory. The shared
    ''' connection is closed first, so no database is held open while it is copied. Returns the
    ''' number of files copied.
    ''' </summary>
    Public Function backupsettings(ByVal name As String) As Integer
        Dim backupfolder As String = DATABASESFOLDER & name & "\"
        Dim copied As Integer = 0

        SQL.DB_Open(False)
        System.IO.Directory.CreateDirectory(backupfolder)
        For Each file As String In System.IO.Directory.GetFiles(DATABASESFOLDER)
            System.IO.File.Copy(file, backupfolder & System.IO.Path.GetFileName(file), True)
            copied += 1
        Next
        Return copied
    End Function

End Module
