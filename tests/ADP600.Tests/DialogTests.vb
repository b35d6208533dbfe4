Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The menu rules of classmenu. The dialogs' rules and forms are in DialogFormTests.vb.
''' </summary>
Public Class DialogTests

    ''' <summary>
    ''' Builds n picture boxes tagged 0 to n-1, each 448 by 76, for drawbuttons, buttonid and
    ''' valuetouched to work on.
    ''' </summary>
    Private Shared Function Rows(ByVal n As Integer) As List(Of PictureBox)
        Dim list As New List(Of PictureBox)
        For i As Integer = 0 To n - 1
            list.Add(New PictureBox With {.Tag = i, .Width = 448, .Height = 76})
        Next
        Return list
    End Function

    <Fact>
    Public Sub MenuCursorStaysInRangeAndScrollsIntoView()
        Dim m As New ADP600.classmenu
        For i As Integer = 0 To 8
            m.item(i).setup("item " & i, 1, "", 0)
        Next
        m.count = 9
        Dim pics As List(Of PictureBox) = Rows(7)
        ' There are nine items but only seven rows, so the list has to scroll to show the last
        ' items.
        m.drawbuttons(Nothing, Nothing, pics, 0)
        ' Twelve downs over nine items stop at the last index, 8. To show row 8 with seven rows
        ' visible, toppos becomes 8 - 7 + 1 = 2.
        For i As Integer = 1 To 12
            m.Menu_Down()
        Next
        Assert.Equal(8, m.curpos)
        Assert.Equal(2, m.toppos)
        ' With the list scrolled by 2, the top row is item 2 and row 6 the last item.
        Assert.Equal(2, m.buttonid(pics(0)))
        Assert.Equal(8, m.buttonid(pics(6)))
        ' Seven ups from 8 reach 1. The cursor then sits above the top row of 2, so toppos follows
        ' it to 1. Two more ups stop at 0 and go no lower.
        For i As Integer = 1 To 7
            m.Menu_Up()
        Next
        Assert.Equal(1, m.curpos)
        Assert.Equal(1, m.toppos)
        m.Menu_Up()
        m.Menu_Up()
        Assert.Equal(0, m.curpos)
        Assert.Equal(0, m.toppos)

        ' Quit keeps its tag; a row past the items or on a disabled item is no item (99).
        m.count = 5
        m.item(3).flags = 4
        ' The rows are laid out again with toppos 0, so each row index equals its item index.
        m.drawbuttons(Nothing, Nothing, pics, 0)
        Assert.Equal(-1, m.buttonid(New PictureBox With {.Tag = -1}))
        ' Row 3 shows item 3, whose flags were set to 4, and row 5 lies past count 5, so both give
        ' 99. Row 4 is an ordinary item and gives its own index.
        Assert.Equal(99, m.buttonid(pics(3)))
        Assert.Equal(99, m.buttonid(pics(5)))
        Assert.Equal(4, m.buttonid(pics(4)))
    End Sub

    <Fact>
    Public Sub ToggleSettingWrapsAtBothEnds()
        Dim m As New ADP600.classmenu
        Dim v As Integer = 6
        ' In the range 0 to 6, a step right from 6 wraps to 0, and a step left from 0 wraps back
        ' to 6.
        m.togglesetting(v, 0, 6, ADP600.classmenu.menuaction.right)
        Assert.Equal(0, v)
        m.togglesetting(v, 0, 6, ADP600.classmenu.menuaction.left)
        Assert.Equal(6, v)
        ' "Not found" (-1) steps right onto the first entry.
        v = -1
        m.togglesetting(v, 0, 3, ADP600.classmenu.menuaction.right)
        Assert.Equal(0, v)
    End Sub

    <Fact>
    Public Sub TouchOnTheValueHalfStepsLeftOrRight()
        Dim m As New ADP600.classmenu
        m.item(0).setup("scale", 3, "angular", 0)
        m.item(1).setup("advanced", 0, "", 0)
        m.count = 2
        Dim pics As List(Of PictureBox) = Rows(7)
        m.drawbuttons(Nothing, Nothing, pics, 0)
        ' On the 448-pixel row, x 100 lies outside the value area. x 260 falls in the left half of
        ' the value area and x 420 in the right half. Item 1 has no value, so it never counts as a
        ' value touch.
        Assert.False(m.valuetouched(100, 30, pics(0), 0))
        Assert.True(m.valuetouched(260, 30, pics(0), 0))
        Assert.Equal(ADP600.classmenu.menuaction.left, m.action)
        Assert.True(m.valuetouched(420, 30, pics(0), 0))
        Assert.Equal(ADP600.classmenu.menuaction.right, m.action)
        Assert.False(m.valuetouched(420, 30, pics(1), 1))
    End Sub

    <Fact>
    Public Sub BackupKeepsItsOwnCopyOfTheItems()
        Dim m As New ADP600.classmenu
        Dim backup As New ADP600.classmenu
        m.title = "Method"
        m.item(0).setup("scale", 3, "angular", 0)
        m.count = 1
        m.curpos = 0
        m.backupto(backup)
        ' clear and the new title and item change only m. The asserts then show that restorefrom
        ' brings back the items held by backup.
        m.clear()
        m.title = "List"
        m.item(0).setup("other", 0, "", 0)
        m.action = ADP600.classmenu.menuaction.quit
        m.restorefrom(backup)
        Assert.Equal("Method", m.title)
        Assert.Equal("scale", m.item(0).name)
        Assert.Equal("angular", m.item(0).value)
        ' The action of what ran in between is kept.
        Assert.Equal(ADP600.classmenu.menuaction.quit, m.action)
    End Sub

End Class
