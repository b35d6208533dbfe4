''' <summary>
''' The shared menu state (globals.menus) behind the menu forms. A form sets up the items
''' (name, value, flags), then draws them into its row PictureBoxes with drawbuttons; touches and
''' keys come back through buttonid, valuetouched, Menu_Up/Menu_Down and the action field, which
''' the form's MenuActions reads. Forms that open sub-menus keep a backupto/restorefrom copy,
''' because every menu uses this one object.
''' Item flags: 1 shows the value on the right, 2 lets Left/Right (or a touch on the value) change
''' it, 4 disables the item (drawn greyed, no action).
''' </summary>
Public Class classmenu

    ''' <summary>
    ''' Separate bits, because the forms test "action And menuaction.left".
    ''' </summary>
    Public Enum menuaction As Integer
        none = 0
        selected = 1
        left = 2
        right = 4
        quit = 8
    End Enum

    ''' <summary>
    ''' Why the menus are being left for the measurement display. Bits are combined with Or, and
    ''' any nonzero value makes every open menu quit.
    ''' </summary>
    Public Enum enumquittomeasdisplay As Integer
        none = 0
        no = 0
        homepress = 1
        idleexit = 2
        allmenus = 4
        forcenomeasdisplay = 8
        noquit = 16
    End Enum

    Public Const FLAG_SHOWVALUE As Integer = 1
    Public Const FLAG_LEFTRIGHT As Integer = 2
    Public Const FLAG_DISABLED As Integer = 4

    ''' <summary>
    ''' Idle time after which a form's idle-exit timer fires when setupIdleExit is given 0.
    ''' </summary>
    Public Const DEFAULTIDLEEXITSECS As Integer = 300

    ''' <summary>
    ''' buttonid returns this for a row that shows no item or a disabled one.
    ''' </summary>
    Public Const NOITEM As Integer = 99

    Public Class classmenuitem
        Public name As String = ""
        Public value As String = ""
        Public flags As Integer
        Public icon As Integer

        Public Sub setup(ByVal name As String, ByVal flags As Integer, ByVal value As String, ByVal icon As Integer)
            Me.name = name
            Me.flags = flags
            Me.value = value
            Me.icon = icon
        End Sub

        Public Sub copyto(ByVal dest As classmenuitem)
            dest.setup(name, flags, value, icon)
        End Sub
    End Class

    Public action As menuaction = menuaction.none
    Public quittomeasurementdisplay As enumquittomeasdisplay = enumquittomeasdisplay.none
    Public title As String = ""
    Public count As Integer
    Public curpos As Integer
    Public toppos As Integer

    Private items As New List(Of classmenuitem)
    ''' <summary>
    ''' Number of rows the form showed at the last drawbuttons; Menu_Up/Menu_Down keep curpos
    ''' within them.
    ''' </summary>
    Private rows As Integer = 7

    ''' <summary>
    ''' Items are made on first use, so a form can set up item(n) without sizing the menu first.
    ''' </summary>
    Public Function item(ByVal index As Integer) As classmenuitem
        Do While items.Count <= index
            items.Add(New classmenuitem)
        Loop
        Return items(index)
    End Function

    Public Sub clear()
        items.Clear()
        title = ""
        count = 0
        curpos = 0
        toppos = 0
        action = menuaction.none
    End Sub

    ''' <summary>
    ''' Copies title, items and positions. action and quittomeasurementdisplay are not copied: they
    ''' carry the result of what ran in between.
    ''' </summary>
    Public Sub backupto(ByRef dest As classmenu)
        If dest Is Nothing Then dest = New classmenu
        copymenu(Me, dest)
    End Sub

    Public Sub restorefrom(ByRef source As classmenu)
        If source Is Nothing Then Exit Sub
        copymenu(source, Me)
    End Sub

    Private Shared Sub copymenu(ByVal source As classmenu, ByVal dest As classmenu)
        dest.title = source.title
        dest.count = source.count
        dest.curpos = source.curpos
        dest.toppos = source.toppos
        dest.rows = source.rows
        dest.items.Clear()
        For Each it As classmenuitem In source.items
            Dim copy As New classmenuitem
            it.copyto(copy)
            dest.items.Add(copy)
        Next
    End Sub

    ''' <summary>
    ''' Draws quit and home, and the items from toppos on into the rows; rows past count are
    ''' cleared. The cursor row (curpos) gets the pressed look once the keys have been used.
    ''' </summary>
    Public Sub drawbuttons(ByVal picQuit As PictureBox, ByVal picHome As PictureBox, ByVal picMenuItems As List(Of PictureBox), ByVal toppos As Integer)
        Me.toppos = toppos
        If picQuit IsNot Nothing Then drawsoftbutton(picQuit, lang.keyrefs(1), classkeyrefs.enumicons.quit)
        If picHome IsNot Nothing Then drawsoftbutton(picHome, lang.keyrefs(35), classkeyrefs.enumicons.home)
        If picMenuItems Is Nothing Then Exit Sub
        rows = picMenuItems.Count
        For r As Integer = 0 To picMenuItems.Count - 1
            Dim index As Integer = toppos + r
            If index < count Then
                drawitem(picMenuItems(r), index, If(showcursor And index = curpos, 2, 1))
            Else
                picMenuItems(r).Image = Nothing
            End If
        Next
    End Sub

    Private Sub drawsoftbutton(ByVal pic As PictureBox, ByVal caption As String, ByVal icon As Integer)
        Dim bm As New Bitmap(pic.Width, pic.Height)
        drawiconbutton(bm, 1, caption, icon, True, buttoncolouropt)
        pic.Image = bm
    End Sub

    ''' <summary>
    ''' One row: the button face, the name on the left and, with flag 1, the value on the right.
    ''' With flag 2 the value sits between "&lt;" and "&gt;", the two halves valuetouched answers to.
    ''' A disabled item is drawn in state 0.
    ''' </summary>
    Private Sub drawitem(ByVal pic As PictureBox, ByVal index As Integer, ByVal buttonstate As Integer)
        Dim it As classmenuitem = item(index)
        Dim enabled As Boolean = (it.flags And FLAG_DISABLED) = 0
        Dim bm As New Bitmap(pic.Width, pic.Height)
        If Not enabled Then buttonstate = 0
        drawiconbutton(bm, buttonstate, "", it.icon, enabled, buttoncolouropt)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim textbrush As Brush = If(enabled, brushwhite, New SolidBrush(Color.FromArgb(230, 230, 230)))
        Dim namerect As New RectangleF(12, 0, bm.Width - 24, bm.Height)
        Dim valuerect As New RectangleF(bm.Width \ 2, 0, bm.Width \ 2 - 12, bm.Height)
        Dim leftformat As New StringFormat
        leftformat.LineAlignment = StringAlignment.Center
        leftformat.Alignment = StringAlignment.Near
        leftformat.FormatFlags = StringFormatFlags.NoWrap
        If (it.flags And FLAG_SHOWVALUE) <> 0 And it.value <> "" Then namerect.Width = bm.Width \ 2 - 12
        g.DrawString(it.name, ftmenubutton, textbrush, namerect, leftformat)
        If (it.flags And FLAG_SHOWVALUE) <> 0 Or (it.flags And FLAG_LEFTRIGHT) <> 0 Then
            Dim rightformat As New StringFormat
            rightformat.LineAlignment = StringAlignment.Center
            rightformat.Alignment = StringAlignment.Far
            rightformat.FormatFlags = StringFormatFlags.NoWrap
            If (it.flags And FLAG_LEFTRIGHT) <> 0 Then
                Dim centreformat As New StringFormat
                centreformat.LineAlignment = StringAlignment.Center
                centreformat.Alignment = StringAlignment.Center
                centreformat.FormatFlags = StringFormatFlags.NoWrap
                g.DrawString("<", ftmenubutton, textbrush, valuerect, leftformat)
                g.DrawString(">", ftmenubutton, textbrush, valuerect, rightformat)
                g.DrawString(it.value, ftmenuvalue, textbrush, New RectangleF(valuerect.X + 20, 0, valuerect.Width - 40, bm.Height), centreformat)
            Else
                g.DrawString(it.value, ftmenuvalue, textbrush, valuerect, rightformat)
            End If
        End If
        g.Dispose()
        pic.Image = bm
    End Sub

    ''' <summary>
    ''' The item a touched control stands for: quit and home keep their negative tags, a row gives
    ''' toppos + its tag, and a row with no item or a disabled item gives 99.
    ''' </summary>
    Public Function buttonid(ByVal sender As Object) As Integer
        Dim pic As Control = TryCast(sender, Control)
        If pic Is Nothing OrElse pic.Tag Is Nothing Then Return NOITEM
        Dim tag As Integer = CInt(pic.Tag)
        If tag < 0 Then Return tag
        Dim index As Integer = toppos + tag
        If index >= count Then Return NOITEM
        If (item(index).flags And FLAG_DISABLED) <> 0 Then Return NOITEM
        Return index
    End Function

    ''' <summary>
    ''' A touch on the value half of a Left/Right item: its left quarter is Left, its right quarter
    ''' Right. Sets curpos and action and returns True; anything else returns False.
    ''' </summary>
    Public Function valuetouched(ByVal x As Integer, ByVal y As Integer, ByVal sender As Object, ByVal id As Integer) As Boolean
        If id < 0 Or id >= count Then Return False
        Dim it As classmenuitem = item(id)
        If (it.flags And FLAG_LEFTRIGHT) = 0 Or (it.flags And FLAG_DISABLED) <> 0 Then Return False
        Dim pic As Control = TryCast(sender, Control)
        If pic Is Nothing Then Return False
        Dim half As Integer = pic.Width \ 2
        If x < half Or y < 0 Or y >= pic.Height Then Return False
        curpos = id
        If x < half + (pic.Width - half) \ 2 Then
            action = menuaction.left
        Else
            action = menuaction.right
        End If
        Return True
    End Function

    ''' <summary>
    ''' Redraws a touched row pressed (2) or released (1).
    ''' </summary>
    Public Sub picMenuUpDown(ByVal sender As Object, ByVal buttonstate As Integer)
        Dim pic As PictureBox = TryCast(sender, PictureBox)
        If pic Is Nothing Then Exit Sub
        Dim id As Integer = buttonid(sender)
        If id < 0 Or id = NOITEM Then Exit Sub
        drawitem(pic, id, buttonstate)
    End Sub

    ''' <summary>
    ''' Cursor down one item, stopping at the last; toppos follows so the cursor stays in view.
    ''' </summary>
    Public Sub Menu_Down()
        If curpos < count - 1 Then curpos += 1
        If curpos >= toppos + rows Then toppos = curpos - rows + 1
        If curpos < toppos Then toppos = curpos
    End Sub

    ''' <summary>
    ''' Cursor up one item, stopping at the first; toppos follows so the cursor stays in view.
    ''' </summary>
    Public Sub Menu_Up()
        If curpos > 0 Then curpos -= 1
        If curpos > count - 1 Then curpos = Math.Max(count - 1, 0)
        If curpos < toppos Then toppos = curpos
        If curpos >= toppos + rows Then toppos = curpos - rows + 1
    End Sub

    ''' <summary>
    ''' Steps a setting index down (left) or up (right) within min..max, wrapping round at the
    ''' ends. An index outside the range (e.g. -1 for "not found") wraps in the same way.
    ''' </summary>
    Public Sub togglesetting(ByRef value As Integer, ByVal min As Integer, ByVal max As Integer, ByVal action As menuaction)
        If (action And menuaction.left) <> 0 Then
            value -= 1
        ElseIf (action And menuaction.right) <> 0 Then
            value += 1
        End If
        If value > max Then
            value = min
        ElseIf value < min Then
            value = max
        End If
    End Sub

    ''' <summary>
    ''' Starts a form's idle-exit timer: seconds, or DEFAULTIDLEEXITSECS for 0.
    ''' </summary>
    Public Sub setupIdleExit(ByVal t As Timer, ByVal seconds As Integer)
        If seconds <= 0 Then seconds = DEFAULTIDLEEXITSECS
        t.Enabled = False
        t.Interval = seconds * 1000
        t.Enabled = True
    End Sub

    ''' <summary>
    ''' Any activity starts the idle time again.
    ''' </summary>
    Public Sub kickIdleExit(ByVal t As Timer)
        t.Enabled = False
        t.Enabled = True
    End Sub

    ''' <summary>
    ''' The idle time ran out: the timer stops and the quit flag idleexit is set, so every open menu
    ''' closes back to the measurement display (the form then acts as if home was pressed).
    ''' </summary>
    Public Sub actionIdleExit(ByVal t As Timer)
        t.Enabled = False
        quittomeasurementdisplay = quittomeasurementdisplay Or enumquittomeasdisplay.idleexit
    End Sub

End Class
