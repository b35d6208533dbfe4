Partial Public Class classusers

    ''' <summary>
    ''' Asks for the login PIN or password. PIN selection types use the PIN keypad
    ''' (frm_UIPasswordEntry; any PIN length is taken, the check is the caller's; with PIN only a
    ''' user's tag enters that user's PIN); password types use the keyboard with the text hidden.
    ''' fastchange offers the Change button, which returns CHANGE. password gets what was entered.
    ''' </summary>
    Public Function passwordEntry(ByRef password As String, ByVal title As String, ByVal caption As String, ByVal pinlength As Integer, ByVal fastchange As Boolean) As enumpasswordentryresult
        password = ""
        If selectiontype <= selectiontypes.userpin Then
            frm_UIPasswordEntry.title = title
            frm_UIPasswordEntry.caption = caption
            frm_UIPasswordEntry.pinlen = pinlength
            frm_UIPasswordEntry.allowoverride = True
            frm_UIPasswordEntry.allowrfid = (selectiontype = selectiontypes.pinonly)
            frm_UIPasswordEntry.showchange = fastchange
            frm_UIPasswordEntry.ShowDialog()
            frm_UIPasswordEntry.allowrfid = False
            password = frm_UIPasswordEntry.enteredpin
            Return frm_UIPasswordEntry.result
        End If

        alphain.title = title
        alphain.caption = caption
        alphain.text = ""
        alphain.maxtextlen = 24
        alphain.mintextlen = -1
        alphain.allowcase = True
        alphain.lcase = True
        alphain.allowrfid = False
        alphain.showchange = fastchange
        If protectionlevel = protectionlevels.cfr Then
            alphain.entrytype = classalphain.enumentrytypes.hide
        Else
            alphain.entrytype = classalphain.enumentrytypes.reveallastchr
        End If
        alphain.trimtrailingspaces = False
        alphain.showdialog()
        alphain.trimtrailingspaces = True
        alphain.entrytype = classalphain.enumentrytypes.show
        alphain.showchange = False
        alphain.allowcase = False
        Select Case alphain.action
            Case classalphain.alphainaction.enter
                password = alphain.text
                Return enumpasswordentryresult.ENTER
            Case classalphain.alphainaction.change
                password = alphain.text
                Return enumpasswordentryresult.CHANGE
        End Select
        Return enumpasswordentryresult.QUIT
    End Function

End Class
