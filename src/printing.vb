Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Printing a result on a 24-column printer: a USB printer or a parallel (LPT) printer on the
''' board (its USB_Printer_Print and LPT_Print), or a network printer taking raw text on TCP port
''' 9100. classresult.printresult opens the network printer's connection, prints the header and
''' data blocks, then a form feed. The text goes to the printer as ISO 8859-1; what a printer
''' lacks (the degree sign, as in the exports) is written as "'".
''' </summary>
Partial Module globals

    ''' <summary>
    ''' The printer numbers the settings (config.record.logprinter) and printresult use.
    ''' </summary>
    Public Enum printertypes As Byte
        none = 0
        usb = 1
        parallel = 2
        network = 4
    End Enum

    Public Const NETWORKPRINTERPORT As Integer = 9100
    Private Const PRINTERTIMEOUT As Integer = 3000
    Private Const PRINTCOLUMNS As Integer = 24

    ''' <summary>
    ''' The setting of the network printer's address, in the config table of the default
    ''' database. A new instrument has the loopback address there, where no printer is.
    ''' </summary>
    Public Const PRINTERADDRESSSETTING As String = "record_printeripaddress"

    Private networkprinter As TcpClient

    ''' <summary>
    ''' The network printer's address from its setting.
    ''' </summary>
    Public Function networkprinteraddress() As IPAddress
        Dim address As Object = IPAddress.Loopback
        If SQL.DB_Open() Then
            If Not classconfig.Load_Config_Item(PRINTERADDRESSSETTING, address, IPAddress.Loopback.ToString) Then address = IPAddress.Loopback
        End If
        SQL.DB_Open(False)
        Return CType(address, IPAddress)
    End Function

    ''' <summary>
    ''' Connects to the network printer at ipaddress; the other printers need no connection.
    ''' False when the network printer does not answer.
    ''' </summary>
    Public Function openprinterconnection(ByVal printer As Byte, ByVal ipaddress As IPAddress) As Boolean
        If printer <> printertypes.network Then Return True
        closenetworkprinterconnection()
        If ipaddress Is Nothing Then Return False
        Dim client As New TcpClient(ipaddress.AddressFamily)
        Try
            Dim connecting As IAsyncResult = client.BeginConnect(ipaddress, NETWORKPRINTERPORT, Nothing, Nothing)
            If connecting.AsyncWaitHandle.WaitOne(PRINTERTIMEOUT) Then
                client.EndConnect(connecting)
                client.GetStream.WriteTimeout = PRINTERTIMEOUT
                networkprinter = client
                Return True
            End If
        Catch ex As Exception
        End Try
        client.Close()
        Return False
    End Function

    Public Sub closenetworkprinterconnection()
        If networkprinter IsNot Nothing Then
            networkprinter.Close()
            networkprinter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Prints s. The escapes "\r" and "\n" in s are sent as carriage return and line feed.
    ''' </summary>
    Public Sub sendstringtoprinter(ByVal s As String, ByVal printer As Byte)
        If s Is Nothing Then Return
        sendtoprinter(printerbytes(s.Replace("\r", vbCr).Replace("\n", vbLf)), printer)
    End Sub

    Public Sub sendformfeedtoprinter(ByVal printer As Byte)
        sendtoprinter(New Byte() {12}, printer)
    End Sub

    ''' <summary>
    ''' The instrument block printed above a result: model, serial number, software, location and
    ''' the calibration dates. Printed when printheader.
    ''' </summary>
    Public Sub print24columnheader(ByVal printheader As Boolean, ByVal res As modpolarimeter.classresult, ByVal printer As Byte)
        If printheader Then sendtoprinter(printerbytes(format24columns(headerfields(res))), printer)
    End Sub

    Public Sub print24columndata(ByVal res As modpolarimeter.classresult, ByVal printer As Byte)
        sendtoprinter(printerbytes(format24columns(datafields(res))), printer)
    End Sub

    ''' <summary>
    ''' What a printout of res holds, as {caption, value} pairs (a {"", "-"} pair is a rule), for
    ''' a screen to show: the instrument block when includeheader, then the result.
    ''' </summary>
    Public Function resultfields(ByVal res As modpolarimeter.classresult, ByVal includeheader As Boolean) As List(Of String())
        Dim fields As New List(Of String())
        If includeheader Then fields.AddRange(headerfields(res))
        fields.AddRange(datafields(res))
        Return fields
    End Function

    Private Function headerfields(ByVal res As modpolarimeter.classresult) As List(Of String())
        Dim fields As New List(Of String())
        fields.Add(New String() {"", "-"})
        fields.Add(New String() {"Model", res.model})
        fields.Add(New String() {"Serial no.", res.serialno})
        fields.Add(New String() {"Software", res.software})
        fields.Add(New String() {"Location", res.location})
        fields.Add(New String() {"Last zero", res.lastzero})
        fields.Add(New String() {"Last span", res.lastspan})
        Return fields
    End Function

    Private Function datafields(ByVal res As modpolarimeter.classresult) As List(Of String())
        Dim fields As New List(Of String())
        fields.Add(New String() {"", "-"})
        fields.Add(New String() {"Date", config.datetime.datestrformat(res.average.vdate)})
        fields.Add(New String() {"Time", res.average.time})
        fields.Add(New String() {"Batch", res.batch})
        fields.Add(New String() {"User", res.user})
        If methods.usemethods Then fields.Add(New String() {"Method", res.method.name})
        fields.Add(New String() {"Scale", res.method.scale})
        fields.Add(New String() {"Reading", formatreading(res.average.reading, res.average.numformat)})
        fields.Add(New String() {"Temperature", res.average.temp(0).ToString(res.method.resoltempstring) & " 'C"})
        fields.Add(New String() {"Temp. comp.", res.method.tc})
        fields.Add(New String() {"Wavelength", res.method.wavelength.ToString & " nm"})
        fields.Add(New String() {"Tube length", res.method.tubelength.ToString & " mm"})
        If res.method.limits.items.Count > 0 Then
            ' As in the exports: no limit bit set is a pass.
            If (res.average.limlo + res.average.limhi) = 0 Then
                fields.Add(New String() {"Limits", "pass"})
            Else
                fields.Add(New String() {"Limits", "fail"})
            End If
        End If
        addsignaturefields(fields, "Submitter", res.signaturesubmitter)
        addsignaturefields(fields, "Reviewer", res.signaturereviewer)
        addsignaturefields(fields, "Approver", res.signatureapprover)
        fields.Add(New String() {"", "-"})
        Return fields
    End Function

    Private Sub addsignaturefields(ByVal fields As List(Of String()), ByVal role As String, ByVal signature As modpolarimeter.classresult.classsignature)
        If signature Is Nothing Then Return
        fields.Add(New String() {role, signature.resultstring(False)})
        If signature.result <> modpolarimeter.classresult.classsignature.signresult.notsigned Then
            fields.Add(New String() {"", signature.name})
            fields.Add(New String() {"", signature.datetime.ToString(config.datetime.currentdateformat() & " HH:mm")})
        End If
    End Sub

    ''' <summary>
    ''' The fields as lines of 24 columns: the caption at the left and the value at the right, or
    ''' the value on lines of its own below when both do not fit; a rule is a line of dashes.
    ''' </summary>
    Private Function format24columns(ByVal fields As List(Of String())) As String
        Dim text As New Text.StringBuilder
        For Each field As String() In fields
            Dim caption As String = If(field(0), "")
            Dim value As String = If(field(1), "").Replace("°", "'")
            If caption = "" And value = "-" Then
                text.Append(New String("-"c, PRINTCOLUMNS)).Append(vbCrLf)
                Continue For
            End If
            If caption <> "" Then caption &= ":"
            If caption.Length + 1 + value.Length <= PRINTCOLUMNS Then
                text.Append(caption.PadRight(PRINTCOLUMNS - value.Length)).Append(value).Append(vbCrLf)
            Else
                If caption <> "" Then text.Append(caption).Append(vbCrLf)
                For start As Integer = 0 To value.Length - 1 Step PRINTCOLUMNS
                    text.Append(value.Substring(start, Math.Min(PRINTCOLUMNS, value.Length - start)).PadLeft(PRINTCOLUMNS)).Append(vbCrLf)
                Next
            End If
        Next
        Return text.ToString
    End Function

    Private Function printerbytes(ByVal s As String) As Byte()
        Return Text.Encoding.GetEncoding(28591).GetBytes(s.Replace("°", "'"))
    End Function

    ''' <summary>
    ''' Sends data to the printer; a printer that is not there, or not connected, gets nothing.
    ''' </summary>
    Private Sub sendtoprinter(ByVal data() As Byte, ByVal printer As Byte)
        If data.Length = 0 Then Return
        Try
            Select Case printer
                Case printertypes.usb
                    Declare_RFM340_DLL.USB_Printer_Print(data.Length, data)
                Case printertypes.parallel
                    Declare_RFM340_DLL.LPT_Print(data.Length, data)
                Case printertypes.network
                    If networkprinter IsNot Nothing Then networkprinter.GetStream.Write(data, 0, data.Length)
            End Select
        Catch ex As Exception
            ' A missing board library or a dropped connection loses the printout, not the program.
        End Try
    End Sub

End Module
