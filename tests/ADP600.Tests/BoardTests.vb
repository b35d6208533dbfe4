Imports Microsoft.Win32
Imports Xunit

Public Class BoardTests

    ''' <summary>
    ''' Sets or removes the Name value under HKLM\Platform, which board detection reads.
    ''' CreateSubKey opens the key or creates it, and DeleteValue with False does nothing if the
    ''' value is already gone.
    ''' </summary>
    Private Shared Sub SetPlatform(name As String)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Platform")
        If name Is Nothing Then
            key.DeleteValue("Name", False)
        Else
            key.SetValue("Name", name)
        End If
        key.Close()
    End Sub

    <Fact>
    Public Sub BoardIsDetectedFromThePlatformNameAndPicksItsLibrary()
        SetPlatform("MX53 Platform")
        ' Detection happens in Initialise, so every registry change is followed by a call before
        ' ReturnSOMType is checked.
        ADP600.Declare_RFM340_DLL.Initialise()
        Assert.Equal(ADP600.Declare_RFM340_DLL.SOMTypes.tx53, ADP600.Declare_RFM340_DLL.ReturnSOMType())
        ' An empty file is enough: DLLExists turns True when the detected board's library file is
        ' present and False once it is deleted.
        IO.File.WriteAllText("\SDMemory\ADP600\tx53_rfm340-dll.dll", "")
        Assert.True(ADP600.Declare_RFM340_DLL.DLLExists())
        IO.File.Delete("\SDMemory\ADP600\tx53_rfm340-dll.dll")
        Assert.False(ADP600.Declare_RFM340_DLL.DLLExists())

        SetPlatform("i.mx6 Platform")
        ADP600.Declare_RFM340_DLL.Initialise()
        Assert.Equal(ADP600.Declare_RFM340_DLL.SOMTypes.txul, ADP600.Declare_RFM340_DLL.ReturnSOMType())

        ' An unknown name and a missing name both fall to the TX25 library.
        SetPlatform("mx53 platform")
        ' This name differs from the MX53 one only in letter case, so the platform name match is
        ' case-sensitive.
        ADP600.Declare_RFM340_DLL.Initialise()
        Assert.Equal(ADP600.Declare_RFM340_DLL.SOMTypes.tx25, ADP600.Declare_RFM340_DLL.ReturnSOMType())
        SetPlatform(Nothing)
        ADP600.Declare_RFM340_DLL.Initialise()
        Assert.Equal(ADP600.Declare_RFM340_DLL.SOMTypes.tx25, ADP600.Declare_RFM340_DLL.ReturnSOMType())
    End Sub

    <Fact>
    Public Sub StartUpReadsTheBoardLibraryAndClock()
        Dim major, minor, release As Integer
        SetPlatform("MX53 Platform")
        ADP600.Declare_RFM340_DLL.Initialise()
        ' Version returns 1 and fills the three ByRef parts. The next line accepts 2.1 or later,
        ' so 2.0 fails and 3.0 passes.
        Assert.Equal(1, ADP600.Declare_RFM340_DLL.Version(major, minor, release))
        Assert.True(major > 2 Or (major = 2 And minor >= 1))
        Assert.Equal(1, ADP600.Declare_RFM340_DLL.Hardware_Open())
        Dim st As ADP600.Declare_RFM340_DLL.SYSTEMTIME
        Assert.True(ADP600.Declare_RFM340_DLL.RTC_Read(st))
        Dim rtc As New Date(st.Year, st.Month, st.Day, st.Hour, st.Minute, st.Second, DateTimeKind.Utc)
        Assert.InRange((Date.UtcNow - rtc).TotalSeconds, -2, 2)
        Dim data As Integer = 1234
        ' data is passed ByRef. 1234 is written to the DVR register, then read back into a zeroed
        ' variable, and must come back as 1234.
        Assert.Equal(1, ADP600.Declare_RFM340_DLL.FPGA_Control(ADP600.Declare_RFM340_DLL.FPGA_CONTROL_WRITE, ADP600.Declare_RFM340_DLL.FPGA_CONTROL_REG_DVR, data))
        data = 0
        ADP600.Declare_RFM340_DLL.FPGA_Control(ADP600.Declare_RFM340_DLL.FPGA_CONTROL_READ, ADP600.Declare_RFM340_DLL.FPGA_CONTROL_REG_DVR, data)
        Assert.Equal(1234, data)
    End Sub

End Class
