''' <summary>
''' Holds the public settings for a text-entry prompt, such as text length limits, case, null and
''' RFID options, the network icon and how typed characters are displayed, and shows
''' frm_UIAlphaEntry modally to get its DialogResult.
''' </summary>
Public Class classalphain

    Public Enum alphainaction As Byte
        quit
        enter
        change


    End Enum

    Public Enum enumentrytypes As Byte
        show
        hide
        reveallastchr
    End Enum

    Public Enum enumnetworkicon As Byte
        none
        white
        ''' <summary>
        ''' Values are explicit and not consecutive: none is 0, white is 1, grey is 3, whiteslashed
        ''' is 5 and greyslashed is 7.
        ''' </summary>
        whiteslashed = 5
        grey = 3
        greyslashed = 7

    End Enum


    Public title As String
    Public caption As String
    Public text As String
    Public mintextlen As Integer
    Public maxtextlen As Integer
    Public action As alphainaction
    Public allowcase As Boolean
    Public lcase As Boolean
    Public note As String
    Public allowrfid As Boolean
    Public allownull As Boolean
    Public allowfilerestricted As Boolean = True
    Public trimtrailingspaces As Boolean = True
    Public showchange As Boolean
    Public loggedinrfid As Boolean
    Public shownetworkicon As enumnetworkicon
    Public entrytype As enumentrytypes = enumentrytypes.show

    Public Sub New()
        allownull = False
        showchange = False

    End Sub

    Public Function showdialog() As DialogResult
        ' Blocks until frm_UIAlphaEntry closes; assigning to the function name sets the return
        ' value.
        showdialog = frm_UIAlphaEntry.ShowDialog

    End Function


End Class
