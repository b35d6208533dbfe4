Partial Public Module modpolarimeter

    ''' <summary>
    ''' Closes the chosen FTDI ports and zeroes their handles, so they count as missing until they
    ''' are opened again.
    ''' </summary>
    Public Sub ftdi_closeserialports(ByVal pol As Boolean, ByVal rfid As Boolean)
        If pol And ftdi_pol_handle <> 0 Then
            D2XX_mod.FT_Close(ftdi_pol_handle)
            ftdi_pol_handle = 0
        End If
        If rfid And ftdi_rfid_handle <> 0 Then
            D2XX_mod.FT_Close(ftdi_rfid_handle)
            ftdi_rfid_handle = 0
        End If
    End Sub

    ''' <summary>
    ''' Used when the RFID reader has no stored serial number ("-"): opens the reader found by its
    ''' USB description as the RFID port, at 9600 baud, 8N1, no flow control and 3000 ms timeouts
    ''' like initialiseports. An RFID port already open is kept.
    ''' </summary>
    Public Sub ftdi_setrfid()
        Dim devs() As Integer

        If ftdi_rfid_handle <> 0 Then Exit Sub
        devs = ftdi.finddevices(New String() {"61-A56,RFID Reader"})
        If devs.Length = 0 Then Exit Sub
        If D2XX_mod.FT_Open(devs(0), ftdi_rfid_handle) <> D2XX_mod.FT_STATUS.FT_OK Then
            ftdi_rfid_handle = 0
            Exit Sub
        End If
        D2XX_mod.FT_SetBaudRate(ftdi_rfid_handle, 9600)
        D2XX_mod.FT_SetDataCharacteristics(ftdi_rfid_handle, D2XX_mod.FT_BITS.FT_BITS_8, D2XX_mod.FT_STOP.FT_STOP_BITS_1, D2XX_mod.FT_PARITY.FT_PARITY_NONE)
        D2XX_mod.FT_SetFlowControl(ftdi_rfid_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)
        D2XX_mod.FT_Purge(ftdi_rfid_handle, D2XX_mod.FT_PURGE_RX Or D2XX_mod.FT_PURGE_TX)
        D2XX_mod.FT_SetTimeouts(ftdi_rfid_handle, 3000, 3000)
    End Sub

End Module
