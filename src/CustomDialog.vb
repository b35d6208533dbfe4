' A full-screen borderless confirmation form whose constructor lays out a title, a message, an
' icon cropped from a resource bitmap, OK and Cancel buttons and a grey caption built from the
' executing assembly's name. Either button stores its value in Result and closes the form, so
' callers read Result after the form closes; closing any other way leaves the initial Cancel.
Imports Microsoft.WindowsCE.Forms

Public Class CustomDialog
    Inherits Form
    '******************************************************************************************************************
    '************************************ VARIABLE DECLARATIONS *******************************************************
    '******************************************************************************************************************
    Private _result As DialogResult = DialogResult.Cancel

    Public Property Result() As DialogResult
        Get
            Return _result
        End Get
        Set(ByVal value As DialogResult)
            _result = value
        End Set
    End Property
    Public Sub New(ByVal title As String, ByVal message As String)
        MyBase.New()

        Text = "Custom Dialog"
        BackColor = globals.mainbackcolour
        ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.None

        Me.Location = New Point(0, 0)
        ' Fills the primary screen's working area from the origin, and with no border or control
        ' box the buttons are the only built-in way out.
        Me.Size = Screen.PrimaryScreen.WorkingArea.Size

        Dim titleLbl As Label = New Label
        titleLbl.Left = 30
        titleLbl.Top = 30
        ' On a 480-pixel-wide form the title is 480 - 46 - 73 = 361 pixels wide.
        titleLbl.Width = Me.Width - 46 - 73
        titleLbl.Height = 30
        titleLbl.Text = title
        titleLbl.Font = globals.CreateFont(globals.stdwestfontface, globals.stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
        Me.Controls.Add(titleLbl)

        Dim MsgLbl As Label = New Label
        ' Starts right of the 73-pixel icon at x=30, leaving a 16-pixel gap (30 + 73 + 16 = 119).
        MsgLbl.Left = 119
        MsgLbl.Top = 70
        MsgLbl.Width = Me.Width - 62 - 73
        MsgLbl.Height = 140
        MsgLbl.Text = message
        MsgLbl.Font = globals.CreateFont(globals.stdwestfontface, globals.stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
        Me.Controls.Add(MsgLbl)

        'LOAD UP COMMON BUTTONS
        Dim OK As Button = New Button
        OK.BackColor = Me.BackColor
        OK.Text = "OK"
        OK.Left = 253
        OK.Top = 227
        OK.Width = 100
        ' Doubles whatever default height the new button has.
        OK.Height = OK.Height * 2
        OK.Font = globals.CreateFont(globals.stdwestfontface, globals.stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
        AddHandler OK.Click, AddressOf OkButton_Click
        Me.Controls.Add(OK)

        Dim Cancel As Button = New Button
        Cancel.BackColor = Me.BackColor
        Cancel.Text = "Cancel"
        ' Places Cancel 8 pixels right of OK: 253 + 100 + 8 = 361.
        Cancel.Left = OK.Left + OK.Width + 8
        Cancel.Top = OK.Top
        Cancel.Width = 100
        Cancel.Height = Cancel.Height * 2
        Cancel.Font = globals.CreateFont(globals.stdwestfontface, globals.stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
        AddHandler Cancel.Click, AddressOf CancelButton_Click
        Me.Controls.Add(Cancel)

        Dim pic As PictureBox = New PictureBox
        pic.Size = New Size(73, 73)
        pic.Location = New Point(30, 70)
        Me.Controls.Add(pic)

        Dim bmp As New Bitmap(73, 73)
        Dim gr As Graphics = Graphics.FromImage(bmp)
        ' Copies the 73x73 tile at y=584 of the resource bitmap into a new bitmap; the Graphics is
        ' disposed before the bitmap is handed to the picture box.
        gr.DrawImage(My.Resources.bm_msgboxicons, New Rectangle(0, 0, 73, 73), New Rectangle(0, 584, 73, 73), GraphicsUnit.Pixel)
        gr.Dispose()
        pic.Image = bmp

        Dim verLbl As Label = New Label
        verLbl.Left = 30
        verLbl.Top = OK.Top + 6
        ' Stops 16 pixels short of OK: 253 - 30 - 16 = 207.
        verLbl.Width = OK.Left - 30 - 16
        verLbl.Height = 30
        Dim asminfo As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName
        ' FullName is comma-separated, so bits(0) is the assembly name and bits(1) is the version
        ' part with a leading space.
        Dim bits() As String = asminfo.Split(New Char() {","c})
        verLbl.Text = "Application=" & bits(0) & vbCrLf & bits(1).TrimStart(New Char() {" "c})
        ' CInt rounds the scaled size, e.g. 12 * 0.66 = 7.92 becomes 8.
        verLbl.Font = globals.CreateFont(globals.stdwestfontface, CInt(globals.stdfontsize * 0.66), LogFontWeight.Normal, LogFontQuality.ClearType)
        verLbl.ForeColor = Color.FromArgb(128, 128, 128)
        Me.Controls.Add(verLbl)

    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Result = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Result = DialogResult.Cancel
        Close()
    End Sub
End Class
