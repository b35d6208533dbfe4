<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuSetupMethodItemAdvancedLimit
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
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picMenu0 = New System.Windows.Forms.PictureBox
        Me.picMenu1 = New System.Windows.Forms.PictureBox
        Me.picMenu2 = New System.Windows.Forms.PictureBox
        Me.picMenu3 = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picSeparator
        '
        Me.picSeparator.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator.Name = "picSeparator"
        Me.picSeparator.Size = New System.Drawing.Size(480, 4)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(16, 708)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(216, 76)
        Me.picQuit.Tag = -1
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        Me.picHome.Tag = -2
        '
        'picMenu0
        '
        Me.picMenu0.Location = New System.Drawing.Point(16, 94)
        Me.picMenu0.Name = "picMenu0"
        Me.picMenu0.Size = New System.Drawing.Size(448, 76)
        Me.picMenu0.Tag = 0
        '
        'picMenu1
        '
        Me.picMenu1.Location = New System.Drawing.Point(16, 178)
        Me.picMenu1.Name = "picMenu1"
        Me.picMenu1.Size = New System.Drawing.Size(448, 76)
        Me.picMenu1.Tag = 1
        '
        'picMenu2
        '
        Me.picMenu2.Location = New System.Drawing.Point(16, 262)
        Me.picMenu2.Name = "picMenu2"
        Me.picMenu2.Size = New System.Drawing.Size(448, 76)
        Me.picMenu2.Tag = 2
        '
        'picMenu3
        '
        Me.picMenu3.Location = New System.Drawing.Point(16, 346)
        Me.picMenu3.Name = "picMenu3"
        Me.picMenu3.Size = New System.Drawing.Size(448, 76)
        Me.picMenu3.Tag = 3
        '
        'frmMenuSetupMethodItemAdvancedLimit
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picMenu0)
        Me.Controls.Add(Me.picMenu1)
        Me.Controls.Add(Me.picMenu2)
        Me.Controls.Add(Me.picMenu3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMenuSetupMethodItemAdvancedLimit"
        Me.Text = "Limit"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picMenu0 As System.Windows.Forms.PictureBox
    Friend WithEvents picMenu1 As System.Windows.Forms.PictureBox
    Friend WithEvents picMenu2 As System.Windows.Forms.PictureBox
    Friend WithEvents picMenu3 As System.Windows.Forms.PictureBox
End Class
