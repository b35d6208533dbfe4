<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_UIListDialog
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
        Me.picItem0 = New System.Windows.Forms.PictureBox
        Me.picItem1 = New System.Windows.Forms.PictureBox
        Me.picItem2 = New System.Windows.Forms.PictureBox
        Me.picItem3 = New System.Windows.Forms.PictureBox
        Me.picItem4 = New System.Windows.Forms.PictureBox
        Me.picItem5 = New System.Windows.Forms.PictureBox
        Me.picItem6 = New System.Windows.Forms.PictureBox
        Me.picUp = New System.Windows.Forms.PictureBox
        Me.picDown = New System.Windows.Forms.PictureBox
        Me.picOptA = New System.Windows.Forms.PictureBox
        Me.picOptB = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.Black
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picItem0
        '
        Me.picItem0.Location = New System.Drawing.Point(16, 94)
        Me.picItem0.Name = "picItem0"
        Me.picItem0.Size = New System.Drawing.Size(448, 76)
        Me.picItem0.Tag = "0"
        '
        'picItem1
        '
        Me.picItem1.Location = New System.Drawing.Point(16, 178)
        Me.picItem1.Name = "picItem1"
        Me.picItem1.Size = New System.Drawing.Size(448, 76)
        Me.picItem1.Tag = "1"
        '
        'picItem2
        '
        Me.picItem2.Location = New System.Drawing.Point(16, 262)
        Me.picItem2.Name = "picItem2"
        Me.picItem2.Size = New System.Drawing.Size(448, 76)
        Me.picItem2.Tag = "2"
        '
        'picItem3
        '
        Me.picItem3.Location = New System.Drawing.Point(16, 346)
        Me.picItem3.Name = "picItem3"
        Me.picItem3.Size = New System.Drawing.Size(448, 76)
        Me.picItem3.Tag = "3"
        '
        'picItem4
        '
        Me.picItem4.Location = New System.Drawing.Point(16, 430)
        Me.picItem4.Name = "picItem4"
        Me.picItem4.Size = New System.Drawing.Size(448, 76)
        Me.picItem4.Tag = "4"
        '
        'picItem5
        '
        Me.picItem5.Location = New System.Drawing.Point(16, 514)
        Me.picItem5.Name = "picItem5"
        Me.picItem5.Size = New System.Drawing.Size(448, 76)
        Me.picItem5.Tag = "5"
        '
        'picItem6
        '
        Me.picItem6.Location = New System.Drawing.Point(16, 598)
        Me.picItem6.Name = "picItem6"
        Me.picItem6.Size = New System.Drawing.Size(448, 76)
        Me.picItem6.Tag = "6"
        '
        'picUp
        '
        Me.picUp.Location = New System.Drawing.Point(388, 94)
        Me.picUp.Name = "picUp"
        Me.picUp.Size = New System.Drawing.Size(76, 76)
        '
        'picDown
        '
        Me.picDown.Location = New System.Drawing.Point(388, 598)
        Me.picDown.Name = "picDown"
        Me.picDown.Size = New System.Drawing.Size(76, 76)
        '
        'picOptA
        '
        Me.picOptA.Location = New System.Drawing.Point(16, 598)
        Me.picOptA.Name = "picOptA"
        Me.picOptA.Size = New System.Drawing.Size(216, 76)
        '
        'picOptB
        '
        Me.picOptB.Location = New System.Drawing.Point(248, 598)
        Me.picOptB.Name = "picOptB"
        Me.picOptB.Size = New System.Drawing.Size(216, 76)
        '
        'picSeparator
        '
        Me.picSeparator.BackColor = System.Drawing.Color.Black
        Me.picSeparator.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator.Name = "picSeparator"
        Me.picSeparator.Size = New System.Drawing.Size(480, 4)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(16, 708)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(216, 76)
        Me.picQuit.Tag = "-1"
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        Me.picHome.Tag = "-2"
        '
        'frm_UIListDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picItem0)
        Me.Controls.Add(Me.picItem1)
        Me.Controls.Add(Me.picItem2)
        Me.Controls.Add(Me.picItem3)
        Me.Controls.Add(Me.picItem4)
        Me.Controls.Add(Me.picItem5)
        Me.Controls.Add(Me.picItem6)
        Me.Controls.Add(Me.picUp)
        Me.Controls.Add(Me.picDown)
        Me.Controls.Add(Me.picOptA)
        Me.Controls.Add(Me.picOptB)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHome)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Name = "frm_UIListDialog"
        Me.Text = "frm_UIListDialog"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picItem0 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem1 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem2 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem3 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem4 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem5 As System.Windows.Forms.PictureBox
    Friend WithEvents picItem6 As System.Windows.Forms.PictureBox
    Friend WithEvents picUp As System.Windows.Forms.PictureBox
    Friend WithEvents picDown As System.Windows.Forms.PictureBox
    Friend WithEvents picOptA As System.Windows.Forms.PictureBox
    Friend WithEvents picOptB As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

End Class
