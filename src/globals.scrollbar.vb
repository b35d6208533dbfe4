''' <summary>
''' The scroll controls of the menu screens that show seven rows of a longer menu.
''' </summary>
Partial Module globals

    ''' <summary>
    ''' Draws the scroll bar of a seven-row menu into pic: the handle's top and height follow
    ''' toppos and 7 of count rows, as the screens' touch handlers work them out. buttonstate 2
    ''' draws the handle held.
    ''' </summary>
    Public Sub drawmenuscrollbar(ByVal pic As PictureBox, ByVal bm As Bitmap, ByVal toppos As Integer, ByVal count As Integer, ByVal buttonstate As Integer)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(mainbackcolour)
        g.FillRectangle(New SolidBrush(Color.FromArgb(200, 200, 200)), 0, 0, bm.Width, bm.Height)
        If count > 7 Then
            Dim handletop As Integer = toppos / count * (bm.Height - 4) + 2
            Dim handleheight As Integer = 7 / count * (bm.Height - 4)
            Dim handlecolour As Color = If(buttonstate = 2, Color.FromArgb(40, 40, 40), Color.FromArgb(100, 100, 100))
            g.FillRectangle(New SolidBrush(handlecolour), 2, handletop, bm.Width - 4, handleheight)
        End If
        g.Dispose()
        pic.Image = bm
        pic.Refresh()
    End Sub

    ''' <summary>
    ''' Draws a scroll arrow button (up or down) in buttonstate 1 released or 2 pressed.
    ''' </summary>
    Public Sub drawmenuarrow(ByVal pic As PictureBox, ByVal up As Boolean, ByVal buttonstate As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        drawiconbutton(bm, buttonstate, If(up, "▲", "▼"), 0, True, buttoncolouropt)
        pic.Image = bm
    End Sub

End Module
