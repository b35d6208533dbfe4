<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_UIPopupMessage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.picSeparator0 = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picOption0 = New System.Windows.Forms.PictureBox
        Me.picOption1 = New System.Windows.Forms.PictureBox
        Me.picOption2 = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picSeparator0
        '
        Me.picSeparator0.BackColor = System.Drawing.Color.Black
        Me.picSeparator0.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator0.Name = "picSeparator0"
        Me.picSeparator0.Size = New System.Drawing.Size(480, 4)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(16, 708)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(216, 76)
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.Black
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picOption0
        '
        Me.picOption0.Location = New System.Drawing.Point(338, 362)
        Me.picOption0.Name = "picOption0"
        Me.picOption0.Size = New System.Drawing.Size(136, 76)
        Me.picOption0.Tag = "0"
        '
        'picOption1
        '
        Me.picOption1.Location = New System.Drawing.Point(338, 444)
        Me.picOption1.Name = "picOption1"
        Me.picOption1.Size = New System.Drawing.Size(136, 76)
        Me.picOption1.Tag = "1"
        '
        'picOption2
        '
        Me.picOption2.Location = New System.Drawing.Point(338, 526)
        Me.picOption2.Name = "picOption2"
        Me.picOption2.Size = New System.Drawing.Size(136, 76)
        Me.picOption2.Tag = "2"
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'frm_UIPopupMessage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picSeparator0)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picOption0)
        Me.Controls.Add(Me.picOption1)
        Me.Controls.Add(Me.picOption2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frm_UIPopupMessage"
        Me.Text = "frmUIPopupMessage"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator0 As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picOption0 As System.Windows.Forms.PictureBox
    Friend WithEvents picOption2 As System.Windows.Forms.PictureBox
    Friend WithEvents picOption1 As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerTickReady As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

End Class
