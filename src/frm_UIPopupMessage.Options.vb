Partial Class frm_UIPopupMessage

    ''' <summary>
    ''' The option buttons are drawn into the bitmaps Load made for them (state 1 released, 2
    ''' pressed or under the key cursor), with msgpopup's caption and icon. An option Load made no
    ''' bitmap for is not in use and is left alone.
    ''' </summary>
    Private Sub drawOption0(ByVal buttonstate As Integer)
        drawOption(bmoption0, picOption0, 0, buttonstate)
    End Sub

    Private Sub drawOption1(ByVal buttonstate As Integer)
        drawOption(bmoption1, picOption1, 1, buttonstate)
    End Sub

    Private Sub drawOption2(ByVal buttonstate As Integer)
        drawOption(bmoption2, picOption2, 2, buttonstate)
    End Sub

    Private Sub drawOption(ByVal bm As Bitmap, ByVal pic As PictureBox, ByVal index As Integer, ByVal buttonstate As Integer)
        If bm Is Nothing Then Exit Sub
        drawiconbutton(bm, buttonstate, msgpopup.softCaptions(index), msgpopup.softIcons(index), True, buttoncolouropt)
        pic.Image = bm
        pic.Invalidate()
    End Sub

End Class
