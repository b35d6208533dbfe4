''' <summary>
''' The message box driver (globals.msgpopup). showdialog fills the fields that frm_UIPopupMessage
''' reads, shows the form modally and returns the code the form wrote to result:
''' 1, 2, 4 the first, second, third option button; 32 quit, home or idle exit; 64 an RFID tag was
''' read; 128 the temperature reached the set point (tec.intick); 256 / 512 no / one RFID adaptor
''' is plugged in; 1024 / 2048 a USB memory stick was plugged in / taken out.
''' </summary>
Public Class classmsgpopup
    Public title As String = ""
    Public message As String = ""
    Public icon As Integer
    Public result As Integer

    ''' <summary>
    ''' Option button captions; an empty caption means no button.
    ''' </summary>
    Public softCaptions() As String = {"", "", "", ""}
    ''' <summary>
    ''' Icon of each option button (0 none), set by showdialogicons.
    ''' </summary>
    Public softIcons() As Integer = {0, 0, 0, 0}

    Public exitontick As Boolean
    Public exitonrfid As Boolean
    Public exitonftdiempty As Boolean
    Public exitonftdisingle As Boolean
    Public exitonUSBMemorystickConnected As Boolean
    Public exitonUSBMemorystickDisconnected As Boolean
    Public exitonidle As Boolean

    ''' <summary>
    ''' captions are comma-separated, e.g. "Yes,No" or "Ignore,Retry,Reset,". highlightfirst shows
    ''' the key cursor on the first option from the start (so Enter answers it). Then come the
    ''' reasons for the popup to close by itself; exitonidle (normally True) closes it with 32 after
    ''' the menus' idle time.
    ''' </summary>
    Public Function showdialog(ByVal title As String, ByVal message As String, ByVal captions As String, ByVal icon As Integer, _
                               Optional ByVal highlightfirst As Boolean = False, _
                               Optional ByVal exitontick As Boolean = False, _
                               Optional ByVal exitonrfid As Boolean = False, _
                               Optional ByVal exitonftdiempty As Boolean = False, _
                               Optional ByVal exitonftdisingle As Boolean = False, _
                               Optional ByVal exitonidle As Boolean = True, _
                               Optional ByVal exitonUSBMemorystickConnected As Boolean = False, _
                               Optional ByVal exitonUSBMemorystickDisconnected As Boolean = False) As Integer
        setup(title, message, captions, icon, highlightfirst)
        Me.exitontick = exitontick
        Me.exitonrfid = exitonrfid
        Me.exitonftdiempty = exitonftdiempty
        Me.exitonftdisingle = exitonftdisingle
        Me.exitonidle = exitonidle
        Me.exitonUSBMemorystickConnected = exitonUSBMemorystickConnected
        Me.exitonUSBMemorystickDisconnected = exitonUSBMemorystickDisconnected
        Return show()
    End Function

    ''' <summary>
    ''' As showdialog, with an icon on each option button (icon0 .. icon3, 0 for none). These
    ''' popups do not close on idle.
    ''' </summary>
    Public Function showdialogicons(ByVal title As String, ByVal message As String, ByVal captions As String, ByVal icon As Integer, _
                                    Optional ByVal highlightfirst As Boolean = False, _
                                    Optional ByVal exitontick As Boolean = False, _
                                    Optional ByVal exitonrfid As Boolean = False, _
                                    Optional ByVal icon0 As Integer = 0, _
                                    Optional ByVal icon1 As Integer = 0, _
                                    Optional ByVal icon2 As Integer = 0, _
                                    Optional ByVal icon3 As Integer = 0, _
                                    Optional ByVal exitonftdiempty As Boolean = False, _
                                    Optional ByVal exitonftdisingle As Boolean = False) As Integer
        setup(title, message, captions, icon, highlightfirst)
        softIcons(0) = icon0
        softIcons(1) = icon1
        softIcons(2) = icon2
        softIcons(3) = icon3
        Me.exitontick = exitontick
        Me.exitonrfid = exitonrfid
        Me.exitonftdiempty = exitonftdiempty
        Me.exitonftdisingle = exitonftdisingle
        Me.exitonidle = False
        Me.exitonUSBMemorystickConnected = False
        Me.exitonUSBMemorystickDisconnected = False
        Return show()
    End Function

    Private Sub setup(ByVal title As String, ByVal message As String, ByVal captions As String, ByVal icon As Integer, ByVal highlightfirst As Boolean)
        Me.title = title
        Me.message = message
        Me.icon = icon
        Dim parts() As String = If(captions, "").Split(","c)
        For i As Integer = 0 To 3
            If i < parts.Length Then
                softCaptions(i) = parts(i).Trim()
            Else
                softCaptions(i) = ""
            End If
            softIcons(i) = 0
        Next
        If highlightfirst Then showcursor = True
    End Sub

    ''' <summary>
    ''' A new form each time, so its Load lays out the buttons for this message.
    ''' </summary>
    Private Function show() As Integer
        result = 0
        Using f As New frm_UIPopupMessage
            f.ShowDialog()
        End Using
        Return result
    End Function

End Class
