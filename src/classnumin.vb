''' <summary>
''' The number entry driver (globals.numin). showdialog shows frm_UINumberEntry, a keypad under the
''' caption, and returns DialogResult.OK with action entered and the number in value, or Cancel
''' with action quit (value then keeps the number it was given).
''' flags packs the entry format: bits 0-3 the most digits before the point (0 no limit), bits 4-6
''' the most digits after it, bit 7 no limit after the point (the value is then shown as it is).
''' The three Booleans: allowpoint (the "." key), allownegative (the "-" key), refusezero (0 is not
''' accepted). showdialoglimitedrange also refuses numbers outside min..max and, with showrange,
''' shows the range under the caption.
''' </summary>
Public Class classnumin

    Public Enum actionresults As Integer
        quit = 0
        entered = 1
    End Enum

    Public Const FLAG_NODECIMALLIMIT As Integer = 128
    ''' <summary>
    ''' The most characters the display takes, whatever the flags say.
    ''' </summary>
    Public Const MAXCHARS As Integer = 12

    Public action As actionresults = actionresults.quit
    Public value As Double
    ''' <summary>
    ''' A line shown under the caption. A call with a note sets it; a call with "" keeps the
    ''' previous one, so callers clear it after use.
    ''' </summary>
    Public note As String = ""

    ' Read by frm_UINumberEntry.
    Public title As String = ""
    Public caption As String = ""
    Public flags As Integer
    Public allowpoint As Boolean
    Public allownegative As Boolean
    Public refusezero As Boolean
    Public limitrange As Boolean
    Public min As Double
    Public max As Double
    Public showrange As Boolean

    Public Function showdialog(ByVal title As String, ByVal caption As String, ByVal value As Double, ByVal flags As Integer, ByVal note As String, _
                               ByVal allowpoint As Boolean, ByVal allownegative As Boolean, ByVal refusezero As Boolean) As DialogResult
        setup(title, caption, value, flags, note, allowpoint, allownegative, refusezero)
        limitrange = False
        showrange = False
        Return show()
    End Function

    ''' <summary>
    ''' As showdialog, within min..max; value (ByRef) takes the number entered, as the callers that
    ''' keep no copy of numin.value expect.
    ''' </summary>
    Public Function showdialoglimitedrange(ByVal title As String, ByVal caption As String, ByRef value As Double, ByVal flags As Integer, ByVal note As String, _
                                           ByVal allowpoint As Boolean, ByVal allownegative As Boolean, ByVal refusezero As Boolean, _
                                           ByVal min As Double, ByVal max As Double, ByVal showrange As Boolean) As DialogResult
        setup(title, caption, value, flags, note, allowpoint, allownegative, refusezero)
        limitrange = True
        Me.min = min
        Me.max = max
        Me.showrange = showrange
        showdialoglimitedrange = show()
        value = Me.value
    End Function

    Private Sub setup(ByVal title As String, ByVal caption As String, ByVal value As Double, ByVal flags As Integer, ByVal note As String, _
                      ByVal allowpoint As Boolean, ByVal allownegative As Boolean, ByVal refusezero As Boolean)
        Me.title = title
        Me.caption = caption
        Me.value = value
        Me.flags = flags
        If note <> "" Then Me.note = note
        Me.allowpoint = allowpoint
        Me.allownegative = allownegative
        Me.refusezero = refusezero
    End Sub

    Private Function show() As DialogResult
        action = actionresults.quit
        Dim result As DialogResult = frm_UINumberEntry.ShowDialog()
        If result = DialogResult.OK And action = actionresults.entered Then Return DialogResult.OK
        action = actionresults.quit
        Return DialogResult.Cancel
    End Function

    ''' <summary>
    ''' The value as the display first shows it: as it is with bit 7, else with the flags' number
    ''' of decimals when a point is allowed, else whole.
    ''' </summary>
    Public Function formatvalue(ByVal v As Double) As String
        If (flags And FLAG_NODECIMALLIMIT) <> 0 Then Return v.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim decimals As Integer = (flags >> 4) And 7
        If Not allowpoint Then decimals = 0
        Return v.ToString("F" & decimals.ToString, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The text after key (a digit, ".", "-" or back as ChrW(8)) is pressed on text; keys the
    ''' format does not allow leave it as it was. "-" changes the sign.
    ''' </summary>
    Public Function keyentry(ByVal text As String, ByVal key As Char) As String
        Dim negative As Boolean = text.StartsWith("-")
        Dim digits As String = If(negative, text.Substring(1), text)
        Select Case key
            Case ChrW(8)
                If text.Length > 0 Then Return text.Substring(0, text.Length - 1)
                Return text
            Case "-"c
                If Not allownegative Then Return text
                If negative Then Return digits
                If text.Length >= MAXCHARS Then Return text
                Return "-" & digits
            Case "."c
                If Not allowpoint Or digits.Contains(".") Then Return text
                If decimalsallowed() = 0 Then Return text
                If text.Length >= MAXCHARS Then Return text
                If digits = "" Then Return text & "0."
                Return text & "."
            Case "0"c To "9"c
                If text.Length >= MAXCHARS Then Return text
                Dim point As Integer = digits.IndexOf(".")
                If point >= 0 Then
                    If digits.Length - point - 1 >= decimalsallowed() Then Return text
                Else
                    Dim intdigits As Integer = flags And 15
                    ' A leading zero is replaced rather than followed.
                    If digits = "0" Then Return If(negative, "-", "") & key
                    If intdigits > 0 And digits.Length >= intdigits Then Return text
                End If
                Return text & key
        End Select
        Return text
    End Function

    Private Function decimalsallowed() As Integer
        If Not allowpoint Then Return 0
        If (flags And FLAG_NODECIMALLIMIT) <> 0 Then Return MAXCHARS
        Return (flags >> 4) And 7
    End Function

    ''' <summary>
    ''' Checks the typed text: returns "" and the number in v when it may be entered, otherwise
    ''' the message to show.
    ''' </summary>
    Public Function checkentry(ByVal text As String, ByRef v As Double) As String
        If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v) Then
            Return "Enter a number."
        End If
        If refusezero And v = 0 Then Return "The value must not be 0."
        If limitrange AndAlso (v < min Or v > max) Then Return "Out of range: " & rangetext()
        Return ""
    End Function

    Public Function rangetext() As String
        Return min.ToString(Globalization.CultureInfo.InvariantCulture) & " to " & max.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
