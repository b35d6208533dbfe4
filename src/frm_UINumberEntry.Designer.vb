<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_UINumberEntry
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
        Me.labCaption = New System.Windows.Forms.Label
        Me.labDisplay = New System.Windows.Forms.Label
        Me.labNote = New System.Windows.Forms.Label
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
        'labCaption
        '
        Me.labCaption.ForeColor = System.Drawing.Color.Black
        Me.labCaption.Location = New System.Drawing.Point(16, 86)
        Me.labCaption.Name = "labCaption"
        Me.labCaption.Size = New System.Drawing.Size(448, 36)
        Me.labCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'labDisplay
        '
        Me.labDisplay.BackColor = System.Drawing.Color.White
        Me.labDisplay.ForeColor = System.Drawing.Color.Black
        Me.labDisplay.Location = New System.Drawing.Point(16, 126)
        Me.labDisplay.Name = "labDisplay"
        Me.labDisplay.Size = New System.Drawing.Size(448, 76)
        Me.labDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'labNote
        '
        Me.labNote.ForeColor = System.Drawing.Color.Black
        Me.labNote.Location = New System.Drawing.Point(16, 206)
        Me.labNote.Name = "labNote"
        Me.labNote.Size = New System.Drawing.Size(448, 56)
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
        'frm_UINumberEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.labCaption)
        Me.Controls.Add(Me.labDisplay)
        Me.Controls.Add(Me.labNote)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHome)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(0, 0)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Name = "frm_UINumberEntry"
        Me.Text = "frm_UINumberEntry"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents labCaption As System.Windows.Forms.Label
    Friend WithEvents labDisplay As System.Windows.Forms.Label
    Friend WithEvents labNote As System.Windows.Forms.Label
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

End Class
