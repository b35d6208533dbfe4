' Shows the submitter, reviewer and approver signatures of the saved result held in
' frmMenuDataSaved.loadeditem, and lets the logged-in user sign every level their approval level
' covers that is still unsigned. Load draws the buttons, starts a one-second header timer and arms
' the idle-exit timer. Paint stacks the three signature blocks using drawSignatureDetails.
' updateSign sets signenabled, and picSign_MouseUp reads it, so the sign button must be redrawn
' before a release is handled. Keys mirror the picture buttons by calling their MouseDown and
' MouseUp handlers, and both quit and home close the form by setting DialogResult.
Imports System.ComponentModel
Imports Microsoft.WindowsCE.Forms

Public Class frmMenuDataSavedResultSignatures 

    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set by updateSign and read by picSign_MouseUp; True when at least one level the logged-in
    ''' user holds is still not signed.
    ''' </summary>
    Private signenabled As Boolean

    Private Sub frmMenuDataSavedResultSignatures_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Both timers are stopped so neither the header redraw nor the idle exit can tick after
        ' the form has closed.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub

    Private Sub frmMenuDataSavedResultSignatures_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        updateQuit(1, picQuit)
        updateHome(1, picHome)
        updateSign(1)
        ' The header is drawn once right away so it is not blank for the first second before the
        ' timer's first tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        ' Arms the idle-exit timer; when it fires, timerIdleExit_Tick leaves the form the same way
        ' the home button does.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub frmMenuDataSavedResultSignatures_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Fonts are created on each paint and disposed at the end, so nothing font-related lives
        ' between paints.
        Dim ybegin, yoffset, xpos1, yfontoffset, xnameadjust As Integer
        Dim ftsmallcaptions, ftsmallvalues, ftsmalltitles As Drawing.Font
        Dim tempstring As String = ""
        ybegin = 94
        yoffset = 24
        yfontoffset = 22
        xnameadjust = 115

        ftsmallcaptions = CreateFont(ftmenuvalue.Name, 12, LogFontWeight.Normal, LogFontQuality.ClearType)
        ftsmallvalues = CreateFont(ftmenuvalue.Name, 12, LogFontWeight.Bold, LogFontQuality.ClearType)
        ftsmalltitles = CreateFont(ftmenuvalue.Name, 12, LogFontWeight.Normal, LogFontQuality.ClearType)

        Dim tempi As modpolarimeter.classresult
        tempi = frmMenuDataSaved.loadeditem
        ' The arguments map by position: ybegin is passed ByRef and advanced, yfontoffset (22)
        ' becomes the line spacing, yoffset (24) the caption column x and xnameadjust (115) the
        ' value column x, and the bold font fills the title slot. Each block adds 8 lines of 22,
        ' so the blocks start at y 94, 270 and 446.
        drawSignatureDetails(e.Graphics, ybegin, tempi.signaturesubmitter, lang.names(381), yfontoffset, yoffset, xnameadjust, ftsmallvalues, ftsmallcaptions, ftsmalltitles)
        drawSignatureDetails(e.Graphics, ybegin, tempi.signaturereviewer, lang.names(382), yfontoffset, yoffset, xnameadjust, ftsmallvalues, ftsmallcaptions, ftsmalltitles)
        drawSignatureDetails(e.Graphics, ybegin, tempi.signatureapprover, lang.names(383), yfontoffset, yoffset, xnameadjust, ftsmallvalues, ftsmallcaptions, ftsmalltitles)
        tempi = Nothing
        ftsmallcaptions.Dispose()
        ftsmallvalues.Dispose()
        ftsmalltitles.Dispose()

    End Sub

    Private Sub frmMenuDataSavedResultSignatures_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The idle timer is paused while a key is held and restarted on release, so holding a key
        ' cannot trigger the idle exit.
        showcursor = True
        timerIdleExit.Enabled = False
        Select Case e.KeyCode
            Case Keys.Escape
                ' Shift+Escape acts as the home button and plain Escape as quit; Space presses the
                ' sign button.
                If e.Shift = True Then
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Space
                picSign_MouseDown(Nothing, Nothing)
        End Select
        ' After a key press that led to a quit action, the idle timer is not restarted.
        If menus.action <> classmenu.menuaction.quit Then
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    Private Sub frmMenuDataSavedResultSignatures_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Space
                picSign_MouseUp(Nothing, Nothing)
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redrawn every second through the shared headerbitmap, which the picture box then shows.
        drawHeader(headerbitmap, lang.names(380), False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' Exits through the home release, so the home-press flag is set just as if the user had
        ' pressed home.
        menus.actionIdleExit(timerIdleExit)
        picHome_MouseUp(picHome, Nothing)
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        ' A new bitmap sized to the picture box is drawn and assigned on each call. Load and
        ' release pass state 1 and MouseDown passes 2.
        Dim tempbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim tempg As Graphics
        tempg = Drawing.Graphics.FromImage(tempbitmap)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(1), classkeyrefs.enumicons.quit, True, buttoncolouropt)
        tempg.Dispose()
        picQuit.Image = tempbitmap
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim tempbitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim tempg As Graphics
        tempg = Drawing.Graphics.FromImage(tempbitmap)
        drawiconbutton(tempbitmap, buttonstate, lang.keyrefs(35), classkeyrefs.enumicons.home, True, buttoncolouropt)
        tempg.Dispose()
        picHome.Image = tempbitmap
    End Sub

    Private Sub updateSign(ByVal buttonstate As Integer)
        Dim tempbitmap As New Bitmap(picSign.Width, picSign.Height)
        Dim tempg As Graphics
        tempg = Drawing.Graphics.FromImage(tempbitmap)

        ' Enabled if any level up to the user's approval level is still unsigned. For example, a
        ' level-2 user whose submitter is signed but reviewer is not gets True; a level-1 user
        ' whose submitter is signed gets False.
        signenabled = False
        If users.member(users.loggedin).returnApprovalLevel >= 1 Then
            If frmMenuDataSaved.loadeditem.signaturesubmitter.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If
        If users.member(users.loggedin).returnApprovalLevel >= 2 Then
            If frmMenuDataSaved.loadeditem.signaturereviewer.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If
        If users.member(users.loggedin).returnApprovalLevel >= 3 Then
            If frmMenuDataSaved.loadeditem.signatureapprover.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                signenabled = True
            End If
        End If

        ' A disabled button is always drawn in state 0, even when MouseDown asks for state 2.
        If signenabled = False Then
            buttonstate = 0
        End If
        drawiconbutton(tempbitmap, buttonstate, lang.names(386), 37, True, buttoncolouropt)
        tempg.Dispose()
        picSign.Image = tempbitmap
    End Sub

    Private Sub picSign_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSign.MouseDown
        menus.kickIdleExit(timerIdleExit)
        updateSign(2)
    End Sub

    Private Sub picSign_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSign.MouseUp
        ' The idle timer stays off for the whole signing dialog sequence and is restarted or
        ' replaced by a home exit at the end.
        timerIdleExit.Enabled = (False)
        Dim confirmanswer As Byte = 0
        Dim passfail As Byte
        Dim logged As Integer
        Dim tempstring As String
        Dim templevel As modpolarimeter.classresult.classsignature.signresult
        Dim setdatetime As DateTime
        Dim tempsignature As modpolarimeter.classresult.classsignature
        Dim templevelstring As String
        If signenabled = True Then
            logged = users.loggedin
            ' The user has to log in again before signing. Remembering the previous login first
            ' lets the code restore it when the login fails or names a different user.
            If users.login(lang.names(384)) = True Then
                If users.loggedin = logged Then
                    tempstring = lang.dialogsnext(698, 1) & " "
                    ' A confirmation is needed only when an approver signs while the submitter or
                    ' reviewer is unsigned, or a reviewer signs while the submitter is unsigned.
                    ' In every other case tempstring is cleared and the confirmation is skipped.
                    If users.loggedinuser.returnApprovalLevel = classusers.enumapprovals.APPROVER And frmMenuDataSaved.loadeditem.signaturesubmitter.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                        tempstring = tempstring & lang.dialogsnext(700, 2)
                    ElseIf users.loggedinuser.returnApprovalLevel = classusers.enumapprovals.APPROVER And frmMenuDataSaved.loadeditem.signaturereviewer.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                        tempstring = tempstring & lang.dialogsnext(703, 2)
                    ElseIf users.loggedinuser.returnApprovalLevel = classusers.enumapprovals.REVIEWER And frmMenuDataSaved.loadeditem.signaturesubmitter.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                        tempstring = tempstring & lang.dialogsnext(706, 2)
                    Else
                        tempstring = ""
                    End If

                    If tempstring <> "" Then
                        confirmanswer = msgpopup.showdialogicons(lang.names(384), tempstring, lang.keyrefsmuli(New Integer() {18, 19}), 7, False, False, False, 25, 26, 0, 0, False, False)
                    Else
                        ' No confirmation is needed, so the flow goes on as if the user had
                        ' confirmed.
                        confirmanswer = 1
                    End If

                    If confirmanswer = 1 Then
                        passfail = msgpopup.showdialogicons(lang.names(384), lang.dialogsnext(613, 1), lang.keyrefsmuli(New Integer() {50, 51}), 4, False, False, False, 25, 26, 0, 0, False, False)
                        ' Only the two pass/fail answers continue; any other return leaves without
                        ' signing.
                        If passfail = 1 Or passfail = 2 Then
                            If passfail = 1 Then
                                templevel = modpolarimeter.classresult.classsignature.signresult.pass
                            ElseIf passfail = 2 Then
                                templevel = modpolarimeter.classresult.classsignature.signresult.fail
                            Else
                                templevel = modpolarimeter.classresult.classsignature.signresult.notsigned
                            End If

                            alphain.title = lang.names(384)
                            alphain.caption = lang.names(379) & ":"
                            ' The comment is preset to "-", which is what gets saved if the user
                            ' accepts it unchanged; it is limited to 24 characters and allows
                            ' lower case.
                            alphain.text = "-"
                            alphain.maxtextlen = 24
                            alphain.allowcase = True
                            alphain.lcase = True
                            alphain.showdialog()
                            If alphain.action = classalphain.alphainaction.enter Then
                                ' set date and time
                                setdatetime = Now
                                Dim lvl As Integer
                                tempsignature = Nothing
                                templevelstring = ""
                                ' Walks levels 1 to 3 and fills each level the user holds that is
                                ' still unsigned. A level-3 user with only the submitter signed
                                ' gets the reviewer and approver signatures written with the same
                                ' result, time, name, type and comment in one press.
                                For lvl = 1 To 3
                                    If users.member(users.loggedin).returnApprovalLevel >= lvl Then
                                        Select Case lvl
                                            Case 1
                                                tempsignature = frmMenuDataSaved.loadeditem.signaturesubmitter
                                                templevelstring = "submitter"
                                            Case 2
                                                tempsignature = frmMenuDataSaved.loadeditem.signaturereviewer
                                                templevelstring = "reviewer"
                                            Case 3
                                                tempsignature = frmMenuDataSaved.loadeditem.signatureapprover
                                                templevelstring = "approver"
                                        End Select
                                        If tempsignature.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
                                            tempsignature.result = templevel
                                            tempsignature.datetime = setdatetime
                                            tempsignature.name = users.member(users.loggedin).actualname
                                            tempsignature.type = users.member(users.loggedin).usertype
                                            tempsignature.comment = alphain.text
                                            ' Each level is saved on its own, under the string key
                                            ' "submitter", "reviewer" or "approver", against the
                                            ' loaded item's i.
                                            tempsignature.save(templevelstring, frmMenuDataSaved.loadeditem.i, True)

                                        End If
                                    End If
                                Next
                                SQL.DB_Open(False, "", "")
                                ' A printout is made only when a log printer is configured,
                                ' printing after signing is enabled and the signer is an approver.
                                If config.record.logprinter <> 0 And config.record.logrecordaftersign = 1 And users.loggedinuser.returnApprovalLevel = classusers.enumapprovals.APPROVER Then
                                    My.Forms.frmMenuDataSavedResult.printsavedresult()
                                End If

                                ' Repaints so the blocks show the new signatures.
                                Me.Refresh()
                            End If
                        End If
                    End If
                Else
                    ' A different user logged in, so the previous user is restored and the signing
                    ' is refused with a message.
                    users.loginuser(logged, "")
                    msgpopup.showdialog(lang.names(384), lang.dialogsnext(615, 3), "", 7, False, False, False, False, False, True, False, False)
                End If
            Else
                ' The login failed, so the previous user is restored.
                users.loginuser(logged, "")
            End If
        End If
        ' Recomputes signenabled and redraws the button released, which disables it once the
        ' user's levels are all signed.
        updateSign(1)
        ' When nothing asked for a return to the measurement display, the idle timer restarts;
        ' otherwise the form exits through home.
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then

            menus.kickIdleExit(timerIdleExit)
        Else
            picHome_MouseUp(Nothing, Nothing)
        End If
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(2, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult closes the modally shown form and returns OK to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(2, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' The home-press bit is ORed in, keeping flags already set, so callers can tell a home
        ' exit from a plain quit.
        menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Draws one signature block from ypos down and leaves ypos, passed ByRef, below the block plus
    ''' one blank line, so the caller can draw the next block straight after it.
    ''' </summary>
    Private Sub drawSignatureDetails(ByRef g As Graphics, ByRef ypos As Integer, ByVal signature As modpolarimeter.classresult.classsignature, ByVal caption As String, ByVal linespacingnormal As Integer, ByVal xposColA As Integer, ByVal xposColB As Integer, ByRef ftsmalltitles As Drawing.Font, ByRef ftsmallcaptions As Drawing.Font, ByRef ftsmallvalues As Drawing.Font)

        drawSignatureStatusIcon(g, xposColA, ypos, signature, caption, ftsmalltitles)
        ypos = ypos + linespacingnormal

        g.DrawString(lang.names(385) & ":", ftsmallcaptions, stdbrushblack, xposColA, ypos)
        g.DrawString(signature.resultstring(False), ftsmallvalues, stdbrushblack, xposColB, ypos)
        ypos = ypos + linespacingnormal

        ' An unsigned signature shows "-" for each field instead of its date, time, name, type and
        ' comment.
        If signature.result = modpolarimeter.classresult.classsignature.signresult.notsigned Then
            g.DrawString(lang.names(136), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(("-"), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(89), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(("-"), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(76), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(("-"), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(199) & ":", ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(("-"), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(379) & ":", ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString("-", ftsmallvalues, stdbrushblack, xposColB, ypos)
        Else

            g.DrawString(lang.names(136), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            ' The date uses the configured date format; the next line shows the time from the same
            ' value as a 24-hour HH:mm:ss.
            g.DrawString(signature.datetime.ToString(config.datetime.currentdateformat()), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(89), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(signature.datetime.ToString("HH:mm:ss"), ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(76), ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(signature.name, ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(199) & ":", ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(signature.type, ftsmallvalues, stdbrushblack, xposColB, ypos)
            ypos = ypos + linespacingnormal

            g.DrawString(lang.names(379) & ":", ftsmallcaptions, stdbrushblack, xposColA, ypos)
            g.DrawString(signature.comment, ftsmallvalues, stdbrushblack, xposColB, ypos)
        End If
        ' The comment line has no spacing of its own, so the first increment moves past it and the
        ' second leaves a gap before the next block.
        ypos = ypos + linespacingnormal
        ypos = ypos + linespacingnormal
    End Sub

    Private Sub drawSignatureStatusIcon(ByRef g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal signature As modpolarimeter.classresult.classsignature, ByVal caption As String, ByVal ft As Drawing.Font)
        Dim xbitmapoffset As Integer = 0
        ' Picks a 15-pixel-wide slice of the indicator strip: offset 0 when not signed, 15 for
        ' fail and 30 for pass.
        If signature.result = modpolarimeter.classresult.classsignature.signresult.fail Then
            xbitmapoffset = 15
        ElseIf signature.result = modpolarimeter.classresult.classsignature.signresult.pass Then
            xbitmapoffset = 30
        End If
        ' The icon is drawn one pixel lower to line up with the caption text, which starts 22
        ' pixels to its right.
        g.DrawImage(My.Resources.bm_signatureindicators, New Rectangle(x, y + 1, 15, 15), New Rectangle(xbitmapoffset, 0, 15, 15), GraphicsUnit.Pixel)
        g.DrawString(caption, ft, sbtextonform, x + 22, y)
    End Sub

End Class
