Imports Xunit

Public Class LangTests

    <Fact>
    Public Sub LongMessagesJoinWithSpacesAndSoftKeysWithCommas()
        Dim lang As New ADP600.classlang
        lang.loadbasicenglish()
        ' The whole expected text is one sentence, so the parts of message 642 come back joined by
        ' single spaces.
        Assert.Equal("Export the data to a USB memory stick and then delete it to free space.", lang.dialogsnext(642, 2))
        ' keyrefsmuli joins the names of the given soft keys with a comma and no space; the two
        ' pairs checked are Yes/No and Pass/Fail.
        Assert.Equal("Yes,No", lang.keyrefsmuli(New Integer() {18, 19}))
        Assert.Equal("Pass,Fail", lang.keyrefsmuli(New Integer() {50, 51}))
    End Sub

    <Fact>
    Public Sub MenuItemNamesAreDistinctBecauseTheMenusDispatchOnThem()
        Dim lang As New ADP600.classlang
        lang.loadbasicenglish()
        ' The method menu and its advanced menu pick the action by item name (Select Case).
        Dim menunames() As Integer = {50, 51, 329, 52, 234, 235, 176, 170, 54, 27, 53, 175, 177, 179, 180, 183, 181, 182, 184, 310, 61, 391}
        Dim seen As New HashSet(Of String)
        For Each n As Integer In menunames
            ' Each name must be non-empty as well as unique. HashSet.Add returns False on a
            ' repeat, so the failure message names the duplicate.
            Assert.NotEqual("", lang.names(n))
            Assert.True(seen.Add(lang.names(n)), "duplicate menu name " & lang.names(n))
        Next
    End Sub
End Class
