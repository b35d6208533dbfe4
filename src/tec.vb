Imports System.Threading

''' <summary>
''' The Peltier (TEC) temperature controller of the sample chamber. It is reached through the board
''' library: TEC_Send_Command carries a command byte and its data block out and the reading block
''' back, Peltier_Output switches the power stage and TEC_Reset restarts the controller. Commands:
''' 'S' + tecdatablocktx (set point, enable, fan power, adjust, control range), 'R' reads
''' tecdatablockrx (probe resistances, control block, hot side, aim, output volts, fan, PCB
''' temperature, hot-side limit), 'V' reads the controller's version text (PsuVer). Temperatures
''' travel as 1/100 degC and volts as 1/100 V in little-endian Int16, resistances as UInt32
''' milliohm. Once started, teccontrol polls the controller once a second and keeps the history the
''' probe screen charts and the full read's temperature stability checks.
''' </summary>
Public Module tec
    Public teccontrol As New classteccontrol
    Public tempconsts As New classtempconsts
    ''' <summary>
    ''' Callendar-Van Dusen constants of the four probes (Prism, Ext Amb, Spare1, Spare2), PT100
    ''' to IEC 60751.
    ''' </summary>
    Public tecsensorcalib() As classtecsensorcalib = {New classtecsensorcalib, New classtecsensorcalib, New classtecsensorcalib, New classtecsensorcalib}
    Public tecdatablocktx As New classtecdatablocktx
    Public tecdatablockrx As New classtecdatablockrx
    ''' <summary>
    ''' Controller version "XXXXXX.vv.rr" as the controller reports it; "" until it has answered.
    ''' </summary>
    Public PsuVer As String = ""

    Private Const ACK As Byte = 6
    Private ReadOnly commlock As New Object
    Private pollthread As Thread

    ' Declare_TX53_RFM340_DLL only holds what Declare_RFM340_DLL routes, which leaves out the TEC.
    Private Declare Unicode Function TX53_TEC_Send_Command Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "TEC_Send_Command" (ByVal LengthOfCommand As Int16, ByVal TECCommand As Byte(), ByVal LengthofRXBuffer As Int16, ByVal RXBuffer As Byte(), ByVal Reply As Byte()) As Int32
    Private Declare Unicode Function TX53_TEC_Reset Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "TEC_Reset" () As Int32
    Private Declare Unicode Function TX53_Peltier_Output Lib "\SDMemory\ADP600\TX53_RFM340-DLL.DLL" Alias "Peltier_Output" (ByVal Status As Int32) As Int32

    ''' <summary>
    ''' Sets the Peltier to the set temperature of the selected method and switches it on, or off
    ''' when that method has no set temperature (0). The first call also reads the controller
    ''' version and starts the once-a-second polling.
    ''' </summary>
    Public Sub startstoppeltier()
        Dim settemp As Single = 0
        If methods IsNot Nothing AndAlso methods.items.Count > 0 Then
            settemp = methods.items(methods.selected).settemp
        End If
        teccontrol.setpoint = settemp
        teccontrol.enabled = settemp > 0
        peltieroutput(teccontrol.enabled)
        If PsuVer = "" Then readversion()
        teccontrol.update()
        If pollthread Is Nothing Then
            pollthread = New Thread(AddressOf poll)
            pollthread.IsBackground = True
            pollthread.Start()
        End If
    End Sub

    Private Sub poll()
        Do
            Thread.Sleep(1000)
            Try
                teccontrol.update()
            Catch ex As Exception
                teccontrol.communicating = False
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' True while the Peltier is on and the prism probe is within the instrument's Peltier
    ''' accuracy of the set temperature.
    ''' </summary>
    Public Function intick() As Boolean
        Return teccontrol.enabled AndAlso teccontrol.communicating AndAlso _
               Math.Abs(teccontrol.tempdegc(0) - teccontrol.setpoint) <= instrument.peltieraccuracylimit
    End Function

    ''' <summary>
    ''' True when the presser (sample lid) is down.
    ''' </summary>
    Public Function presserposition() As Boolean
        Return Presser_Status() <> 0
    End Function

    ''' <summary>
    ''' Resistance of a platinum probe at degc (Callendar-Van Dusen; the C term only below 0 degC).
    ''' </summary>
    Public Function convertdegctoohm(ByVal degc As Double, ByVal A As Double, ByVal B As Double, ByVal C As Double, ByVal Ro As Double) As Double
        Dim r As Double = 1 + A * degc + B * degc * degc
        If degc < 0 Then r += C * (degc - 100) * degc * degc * degc
        Return Ro * r
    End Function

    ''' <summary>
    ''' The inverse of convertdegctoohm: the quadratic answer, refined by Newton steps for the C
    ''' term below 0 degC.
    ''' </summary>
    Public Function convertohmtodegc(ByVal ohm As Double, ByVal A As Double, ByVal B As Double, ByVal C As Double, ByVal Ro As Double) As Double
        Dim t As Double = (-A + Math.Sqrt(A * A - 4 * B * (1 - ohm / Ro))) / (2 * B)
        If t < 0 Then
            For n As Integer = 1 To 5
                t -= (convertdegctoohm(t, A, B, C, Ro) - ohm) / (Ro * (A + 2 * B * t + C * (4 * t * t * t - 300 * t * t)))
            Next
        End If
        Return t
    End Function

    Private Function readversion() As Boolean
        Dim rx(15) As Byte
        If tecsendcommand(New Byte() {CByte(Asc("V"))}, rx) Then
            Dim version As String = System.Text.Encoding.ASCII.GetString(rx)
            If version.IndexOf(Chr(0)) >= 0 Then version = version.Substring(0, version.IndexOf(Chr(0)))
            PsuVer = version
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends command (command byte and data) and fills rx with the answer. A controller that does
    ''' not acknowledge is reset and asked once more.
    ''' </summary>
    Friend Function tecsendcommand(ByVal command() As Byte, ByVal rx() As Byte) As Boolean
        SyncLock commlock
            For attempt As Integer = 1 To 2
                Dim reply(3) As Byte
                Dim ok As Integer = 0
                Try
                    Select Case ReturnSOMType()
                        Case SOMTypes.tx53
                            ok = TX53_TEC_Send_Command(CShort(command.Length), command, CShort(rx.Length), rx, reply)
                        Case SOMTypes.txul
                            ok = TXUL_TEC_Send_Command(CShort(command.Length), command, CShort(rx.Length), rx, reply)
                        Case Else
                            ok = TX25_TEC_Send_Command(CShort(command.Length), command, CShort(rx.Length), rx, reply)
                    End Select
                Catch ex As Exception
                    Return False
                End Try
                If ok <> 0 AndAlso reply(0) = ACK Then Return True
                Select Case ReturnSOMType()
                    Case SOMTypes.tx53 : TX53_TEC_Reset()
                    Case SOMTypes.txul : TXUL_TEC_Reset()
                    Case Else : TX25_TEC_Reset()
                End Select
            Next
        End SyncLock
        Return False
    End Function

    Private Sub peltieroutput(ByVal poweron As Boolean)
        Try
            Select Case ReturnSOMType()
                Case SOMTypes.tx53 : TX53_Peltier_Output(If(poweron, 1, 0))
                Case SOMTypes.txul : TXUL_Peltier_Output(If(poweron, 1, 0))
                Case Else : TX25_Peltier_Output(If(poweron, 1, 0))
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Private Sub put16(ByVal b() As Byte, ByVal offset As Integer, ByVal value As Double)
        Dim v As Short = CShort(Math.Max(-32768, Math.Min(32767, Math.Round(value))))
        BitConverter.GetBytes(v).CopyTo(b, offset)
    End Sub

    ''' <summary>
    ''' Channels 0-3 are the probes (Prism, Ext Amb, Spare1, Spare2), 4 the controller PCB, 5 the
    ''' control block (TCont), 6 the hot side (THot) and 7 the aim (TAim). previoustemps(channel, n)
    ''' holds one reading a second, n = 0 the newest, up to noofprevioustemps (-1 while empty).
    ''' </summary>
    Public Class classteccontrol
        Public Const MAXPREVIOUSTEMPS As Integer = 240
        Public enabled As Boolean
        Public setpoint As Single
        Public taim As Single
        Public tempdegc(7) As Single
        Public tempdegcunscaled(7) As Single
        Public temprt(7) As Single
        Public vout As Single
        Public voutmon As Single
        Public fanspeed As Integer
        Public thotlimit As Single
        Public noofprevioustemps As Integer = -1
        Public previoustemps(7, MAXPREVIOUSTEMPS - 1) As Single
        Public communicating As Boolean

        ''' <summary>
        ''' Sends the current settings, reads the controller and adds the temperatures to the
        ''' history. The probe temperatures are worked out from the resistances, scaled by the probe
        ''' constants (tempdegc) and not (tempdegcunscaled).
        ''' </summary>
        Public Function update() As Boolean
            SyncLock Me
                Return readcontroller()
            End SyncLock
        End Function

        Private Function readcontroller() As Boolean
            Dim rx(31) As Byte
            tecdatablocktx.fill(Me)
            communicating = tecsendcommand(tecdatablocktx.tobytes(), New Byte(0) {}) AndAlso tecsendcommand(New Byte() {CByte(Asc("R"))}, rx)
            If Not communicating Then Return False
            tecdatablockrx.frombytes(rx)
            For ch As Integer = 0 To 3
                Dim calib As classtecsensorcalib = tecsensorcalib(ch)
                temprt(ch) = CSng(tecdatablockrx.rt(ch) / 1000)
                tempdegcunscaled(ch) = CSng(convertohmtodegc(temprt(ch), calib.A, calib.B, calib.C, calib.Ro))
                tempdegc(ch) = CSng(convertohmtodegc(temprt(ch) * tempconsts.factor(ch), calib.A, calib.B, calib.C, calib.Ro))
            Next
            tempdegc(4) = tecdatablockrx.pcbtemp
            tempdegc(5) = tecdatablockrx.tcont
            tempdegc(6) = tecdatablockrx.thot
            tempdegc(7) = tecdatablockrx.taim
            For ch As Integer = 4 To 7
                tempdegcunscaled(ch) = tempdegc(ch)
            Next
            taim = tecdatablockrx.taim
            vout = tecdatablockrx.vout
            voutmon = tecdatablockrx.voutmon
            fanspeed = tecdatablockrx.fanspeed
            thotlimit = tecdatablockrx.thotlimit

            If noofprevioustemps < MAXPREVIOUSTEMPS - 1 Then noofprevioustemps += 1
            For ch As Integer = 0 To 7
                For n As Integer = noofprevioustemps To 1 Step -1
                    previoustemps(ch, n) = previoustemps(ch, n - 1)
                Next
                previoustemps(ch, 0) = tempdegc(ch)
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The probe constants (0..40000, 20000 = as measured): the measured resistance is multiplied
    ''' by 0.95 + constant x 0.1 / 40000 before it becomes a temperature. Kept in the calibration
    ''' database sensor.sdf, config rows tecprobeconst_0..3.
    ''' </summary>
    Public Class classtempconsts
        Private Const DBFILE As String = "\SDMemory\ADP600\Databases\sensor.sdf"
        Private Const DBPASSWORD As String = "DB_PASSWORD_PLACEHOLDER"
        Public scalefactor() As Integer = {20000, 20000, 20000, 20000}

        Public Function factor(ByVal probe As Integer) As Double
            Return 0.95 + scalefactor(probe) * ((1.05 - 0.95) / 40000)
        End Function

        Public Function load() As Boolean
            SQL.EnsureDatabase(DBFILE, DBPASSWORD, SENSORCONFIGTABLE)
            load = SQL.DB_Open(True, DBFILE, DBPASSWORD)
            For probe As Integer = 0 To scalefactor.Length - 1
                Dim setting As Object = scalefactor(probe)
                If load Then load = classconfig.Load_Config_Item("tecprobeconst_" & probe.ToString, setting, scalefactor(probe).ToString)
                If load Then scalefactor(probe) = CInt(setting)
            Next
            SQL.DB_Open(False, "", "")
        End Function

        Public Function save() As Boolean
            Dim affected As Integer
            SQL.EnsureDatabase(DBFILE, DBPASSWORD, SENSORCONFIGTABLE)
            save = SQL.DB_Open(True, DBFILE, DBPASSWORD)
            For probe As Integer = 0 To scalefactor.Length - 1
                Dim lookup As String = "tecprobeconst_" & probe.ToString
                If save Then
                    save = SQL.Run_Statement("UPDATE config SET value=@p1 WHERE lookup=@p0", affected, lookup, scalefactor(probe).ToString)
                    If save And affected = 0 Then save = SQL.Run_Statement("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", affected, lookup, scalefactor(probe).ToString)
                End If
            Next
            SQL.DB_Open(False, "", "")
        End Function
    End Class

    Public Class classtecsensorcalib
        Public A As Double = 0.0039083
        Public B As Double = -0.0000005775
        Public C As Double = -0.000000000004183
        Public Ro As Double = 100
    End Class

    ''' <summary>
    ''' What the host sends with 'S'. Temperatures in degC, fanpower in % of full speed.
    ''' </summary>
    Public Class classtecdatablocktx
        Public setpoint As Single
        Public enable As Byte
        Public fanpower As Integer
        Public adjust As Single
        Public mincontroltemp As Single
        Public maxcontroltemp As Single

        ''' <summary>
        ''' Takes the set point from the controller state and the rest from the service settings;
        ''' the fan runs at the service maximum while the Peltier is on.
        ''' </summary>
        Public Sub fill(ByVal control As classteccontrol)
            setpoint = control.setpoint
            enable = If(control.enabled, CByte(1), CByte(0))
            fanpower = If(control.enabled, Math.Max(0, Math.Min(100, globals.config.service.fanmaxspeed)), 0)
            adjust = globals.config.service.tecadjust
            mincontroltemp = globals.config.service.mincontroltemp
            maxcontroltemp = globals.config.service.maxcontroltemp
        End Sub

        Public Function tobytes() As Byte()
            Dim b(10) As Byte
            b(0) = CByte(Asc("S"))
            put16(b, 1, setpoint * 100)
            b(3) = enable
            b(4) = CByte(fanpower)
            put16(b, 5, adjust * 100)
            put16(b, 7, mincontroltemp * 100)
            put16(b, 9, maxcontroltemp * 100)
            Return b
        End Function
    End Class

    ''' <summary>
    ''' What the controller answers to 'R': probe resistances in milliohm, temperatures in degC,
    ''' volts, fan rpm and the PCB temperature in whole degC.
    ''' </summary>
    Public Class classtecdatablockrx
        Public rt(3) As Long
        Public tcont As Single
        Public thot As Single
        Public taim As Single
        Public vout As Single
        Public voutmon As Single
        Public fanspeed As Integer
        Public pcbtemp As Integer
        Public thotlimit As Single

        Public Sub frombytes(ByVal b() As Byte)
            For ch As Integer = 0 To 3
                rt(ch) = BitConverter.ToUInt32(b, ch * 4)
            Next
            tcont = BitConverter.ToInt16(b, 16) / 100.0F
            thot = BitConverter.ToInt16(b, 18) / 100.0F
            taim = BitConverter.ToInt16(b, 20) / 100.0F
            vout = BitConverter.ToInt16(b, 22) / 100.0F
            voutmon = BitConverter.ToInt16(b, 24) / 100.0F
            fanspeed = BitConverter.ToInt16(b, 26)
            pcbtemp = BitConverter.ToInt16(b, 28)
            thotlimit = BitConverter.ToInt16(b, 30) / 100.0F
        End Sub
    End Class
End Module
