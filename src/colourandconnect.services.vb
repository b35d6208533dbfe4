Imports Microsoft.Win32

''' <summary>
''' The instrument's network services, set through their Windows CE registry keys.
''' </summary>
Partial Module colourandconnect

    ''' <summary>
    ''' The folder the FTP server shows as its root.
    ''' </summary>
    Public Sub setftproot(ByVal path As String)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("COMM\FTPD")
        key.SetValue("DefaultDir", path)
        key.Close()
    End Sub

    ''' <summary>
    ''' Turns the telnet server off.
    ''' </summary>
    Public Sub telnetservicestop()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Services\TELNETD")
        key.SetValue("IsEnabled", 0)
        key.Close()
    End Sub

End Module
