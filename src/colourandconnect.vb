Imports System.IO

''' <summary>
''' The screens' header, and the USB memory sticks plugged into the instrument.
''' </summary>
Partial Public Module colourandconnect

    ''' <summary>
    ''' Draws the 480 x 78 screen header into bm (made when missing or of another size): title in
    ''' white on black at the left, the time and Peltier data of headerinfobitmap at the right, and
    ''' the separator line along the bottom.
    ''' titleonly leaves the time and Peltier data out, giving the title the whole width.
    ''' drawtime draws the time into headerinfobitmap first, for when frmBlankScreen's info timer
    ''' is not running to keep it fresh.
    ''' </summary>
    Public Sub drawHeader(ByRef bm As Bitmap, ByVal title As String, ByVal titleonly As Boolean, ByVal drawtime As Boolean)
        If bm Is Nothing OrElse bm.Width <> screenwidth OrElse bm.Height <> HEADERHEIGHT Then
            bm = New Bitmap(screenwidth, HEADERHEIGHT)
        End If
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(Color.Black)

        Dim titlewidth As Integer = screenwidth - 32
        If Not titleonly Then
            If drawtime Then
                headerinfographic.Clear(Color.Black)
                drawHeaderTime(headerinfographic, headerstatuscolour, False)
            End If
            g.DrawImage(headerinfobitmap, New Rectangle(0, 0, headerinfobitmap.Width, headerinfobitmap.Height))
            titlewidth = HEADERINFOLEFT - 16 - 8
        End If

        ' Up to two lines, vertically centred in the band; what does not fit ends in "...".
        Dim sf As New StringFormat
        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center
        sf.Trimming = StringTrimming.EllipsisCharacter
        g.DrawString(title, ftmenubutton, brushwhite, New RectangleF(16, 4, titlewidth, HEADERBANDHEIGHT - 8), sf)

        g.FillRectangle(New SolidBrush(separatorcolor), 0, HEADERBANDHEIGHT, screenwidth, HEADERHEIGHT - HEADERBANDHEIGHT)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' USB memory sticks. Windows CE mounts a stick as a folder in the root named "Hard Disk" or
    ''' "USB Disk" (a second one "Hard Disk2", ...), so a stick is a root folder whose name starts
    ''' with one of these.
    ''' </summary>
    Public Class usbdisk

        Private Shared disks As New List(Of String)

        Private Shared Sub finddisks()
            disks.Clear()
            Try
                For Each d As String In Directory.GetDirectories("\")
                    Dim name As String = Path.GetFileName(d)
                    If name.StartsWith("Hard Disk", StringComparison.OrdinalIgnoreCase) Or _
                       name.StartsWith("USB Disk", StringComparison.OrdinalIgnoreCase) Then
                        disks.Add("\" & name)
                    End If
                Next
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
            disks.Sort(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' The number of sticks plugged in: looked for again when refresh, else as last found.
        ''' </summary>
        Public Shared Function noofusbdisks(ByVal refresh As Boolean) As Integer
            If refresh Then finddisks()
            Return disks.Count
        End Function

        ''' <summary>
        ''' True, with the stick's folder ("\Hard Disk") in name, when exactly one stick is plugged
        ''' in.
        ''' </summary>
        Public Shared Function singleusbdiskname(ByRef name As String) As Boolean
            finddisks()
            If disks.Count <> 1 Then Return False
            name = disks(0)
            Return True
        End Function

    End Class

End Module
