<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuDataSaved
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
        Me.picProgressIcon = New System.Windows.Forms.PictureBox
        Me.picProgress = New System.Windows.Forms.PictureBox
        Me.picList = New System.Windows.Forms.PictureBox
        Me.picPrevious = New System.Windows.Forms.PictureBox
        Me.picNext = New System.Windows.Forms.PictureBox
        Me.picOptions = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picProgressIcon
        '
        Me.picProgressIcon.Location = New System.Drawing.Point(392, 266)
        Me.picProgressIcon.Name = "picProgressIcon"
        Me.picProgressIcon.Size = New System.Drawing.Size(56, 56)
        Me.picProgressIcon.Visible = False
        '
        'picProgress
        '
        Me.picProgress.Location = New System.Drawing.Point(16, 250)
        Me.picProgress.Name = "picProgress"
        Me.picProgress.Size = New System.Drawing.Size(448, 200)
        Me.picProgress.Visible = False
        '
        'picList
        '
        Me.picList.Location = New System.Drawing.Point(0, 86)
        Me.picList.Name = "picList"
        Me.picList.Size = New System.Drawing.Size(480, 512)
        '
        'picPrevious
        '
        Me.picPrevious.Location = New System.Drawing.Point(16, 611)
        Me.picPrevious.Name = "picPrevious"
        Me.picPrevious.Size = New System.Drawing.Size(144, 76)
        Me.picPrevious.Tag = "-1"
        '
        'picNext
        '
        Me.picNext.Location = New System.Drawing.Point(168, 611)
        Me.picNext.Name = "picNext"
        Me.picNext.Size = New System.Drawing.Size(144, 76)
        Me.picNext.Tag = "-1"
        '
        'picOptions
        '
        Me.picOptions.Location = New System.Drawing.Point(320, 611)
        Me.picOptions.Name = "picOptions"
        Me.picOptions.Size = New System.Drawing.Size(144, 76)
        Me.picOptions.Tag = "-1"
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picSeparator
        '
        Me.picSeparator.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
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
        'frmMenuDataSaved
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        ' The progress icon is added first so it lies over the progress panel.
        Me.Controls.Add(Me.picProgressIcon)
        Me.Controls.Add(Me.picProgress)
        Me.Controls.Add(Me.picList)
        Me.Controls.Add(Me.picPrevious)
        Me.Controls.Add(Me.picNext)
        Me.Controls.Add(Me.picOptions)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMenuDataSaved"
        Me.Text = "Saved Results"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picProgressIcon As System.Windows.Forms.PictureBox
    Friend WithEvents picProgress As System.Windows.Forms.PictureBox
    Friend WithEvents picList As System.Windows.Forms.PictureBox
    Friend WithEvents picPrevious As System.Windows.Forms.PictureBox
    Friend WithEvents picNext As System.Windows.Forms.PictureBox
    Friend WithEvents picOptions As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
End Class
