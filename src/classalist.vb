''' <summary>
''' The list-selection dialog driver (globals.alist). The caller fills title, items and curpos
''' (or uses autolist / autolistfromarray), frm_UIListDialog shows the items as touch rows and
''' sets action and curpos: selected (curpos = the row chosen), optA / optB (the option buttons
''' under the list) or quit (quit, home or idle exit). none means nothing was chosen yet.
''' </summary>
Public Class classalist

    Public Enum actionresult As Integer
        none = 0
        selected = 1
        optA = 2
        optB = 3
        quit = 4
    End Enum

    Public Class classitem
        Public caption As String
        Public colouropt As Integer
        Public icon As Integer

        Public Sub New(ByVal caption As String, ByVal colouropt As Integer, ByVal icon As Integer)
            Me.caption = caption
            Me.colouropt = colouropt
            Me.icon = icon
        End Sub
    End Class

    Public action As actionresult = actionresult.none
    Public title As String = ""
    Public curpos As Integer
    ''' <summary>
    ''' Nonzero would keep a held scroll arrow scrolling; the callers set 0 and the list dialog
    ''' scrolls one row a press.
    ''' </summary>
    Public allowhold As Integer
    ''' <summary>
    ''' The list opens scrolled to curpos with that row marked as the current choice.
    ''' </summary>
    Public showprevcurpos As Boolean
    Public items As New List(Of classitem)

    ' The option buttons shown under the list by showoptdialog. A button with no caption is not
    ' shown; a disabled one is drawn greyed and does nothing. key is the keyboard key that presses
    ' it (e.g. "N").
    Public optAenabled As Boolean
    Public optAcaption As String = ""
    Public optAicon As Integer
    Public optAkey As String = ""
    Public optBenabled As Boolean
    Public optBcaption As String = ""
    Public optBicon As Integer
    Public optBkey As String = ""
    ''' <summary>
    ''' True while the dialog is to show the option buttons; each show* call sets it and it is
    ''' cleared when the dialog returns, so a later plain list shows none.
    ''' </summary>
    Public showoptions As Boolean

    Public Sub optAsetup(ByVal caption As String, ByVal icon As Integer, ByVal key As String, ByVal enabled As Boolean)
        optAcaption = caption
        optAicon = icon
        optAkey = key
        optAenabled = enabled
    End Sub

    Public Sub optBsetup(ByVal caption As String, ByVal icon As Integer, ByVal key As String, ByVal enabled As Boolean)
        optBcaption = caption
        optBicon = icon
        optBkey = key
        optBenabled = enabled
    End Sub

    ''' <summary>
    ''' The list with its option buttons. A title given replaces alist.title. The one caller gives
    ''' no note, no held scrolling and no marked row, so only the title is used.
    ''' </summary>
    Public Function showoptdialog(ByVal title As String, ByVal note As String, ByVal allowhold As Boolean, ByVal showprevcurpos As Boolean) As DialogResult
        If title <> "" Then Me.title = title
        Me.showprevcurpos = showprevcurpos
        Return show(True)
    End Function

    ''' <summary>
    ''' A list of the given texts with the entry selected marked; on a choice, selected becomes its
    ''' index. withoptions also shows the option buttons set up by optAsetup / optBsetup.
    ''' </summary>
    Public Sub autolistfromarray(ByRef selected As Integer, ByVal title As String, ByVal items() As String, _
                                 Optional ByVal allowhold As Boolean = False, _
                                 Optional ByVal showprevcurpos As Boolean = False, _
                                 Optional ByVal withoptions As Boolean = False)
        Me.items.Clear()
        For Each s As String In items
            Me.items.Add(New classitem(s, buttoncolouropt, 0))
        Next
        Me.title = title
        Me.curpos = selected
        Me.showprevcurpos = showprevcurpos
        show(withoptions)
        If action = actionresult.selected Then selected = curpos
    End Sub

    ''' <summary>
    ''' A list of count language value texts starting at lang.values(firstlangvalue), e.g. the
    ''' Off / On pair; value is the index of the text chosen.
    ''' </summary>
    Public Sub autolist(ByRef value As Integer, ByVal title As String, ByVal firstlangvalue As Integer, ByVal count As Integer)
        Dim texts(count - 1) As String
        For i As Integer = 0 To count - 1
            texts(i) = lang.values(firstlangvalue + i)
        Next
        autolistfromarray(value, title, texts, False, True, False)
    End Sub

    Private Function show(ByVal withoptions As Boolean) As DialogResult
        action = actionresult.none
        showoptions = withoptions
        Try
            Return frm_UIListDialog.ShowDialog()
        Finally
            showoptions = False
        End Try
    End Function

End Class
