<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuSetupSystemTimeSet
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
        Me.picDay = New System.Windows.Forms.PictureBox
        Me.picMonth = New System.Windows.Forms.PictureBox
        Me.picYear = New System.Windows.Forms.PictureBox
        Me.picHour = New System.Windows.Forms.PictureBox
        Me.picMinute = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picSet = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picDay
        '
        Me.picDay.Location = New System.Drawing.Point(16, 94)
        Me.picDay.Name = "picDay"
        Me.picDay.Size = New System.Drawing.Size(448, 76)
        '
        'picMonth
        '
        Me.picMonth.Location = New System.Drawing.Point(16, 178)
        Me.picMonth.Name = "picMonth"
        Me.picMonth.Size = New System.Drawing.Size(448, 76)
        '
        'picYear
        '
        Me.picYear.Location = New System.Drawing.Point(16, 262)
        Me.picYear.Name = "picYear"
        Me.picYear.Size = New System.Drawing.Size(448, 76)
        '
        'picHour
        '
        Me.picHour.Location = New System.Drawing.Point(16, 346)
        Me.picHour.Name = "picHour"
        Me.picHour.Size = New System.Drawing.Size(448, 76)
        '
        'picMinute
        '
        Me.picMinute.Location = New System.Drawing.Point(16, 430)
        Me.picMinute.Name = "picMinute"
        Me.picMinute.Size = New System.Drawing.Size(448, 76)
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
        '
        'picSet
        '
        Me.picSet.Location = New System.Drawing.Point(248, 708)
        Me.picSet.Name = "picSet"
        Me.picSet.Size = New System.Drawing.Size(216, 76)
        '
        'frmMenuSetupSystemTimeSet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picSet)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picMinute)
        Me.Controls.Add(Me.picHour)
        Me.Controls.Add(Me.picYear)
        Me.Controls.Add(Me.picMonth)
        Me.Controls.Add(Me.picDay)
        Me.Controls.Add(Me.picHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMenuSetupSystemTimeSet"
        Me.Text = "frmMenuSetupSystemTimeSet"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picDay As System.Windows.Forms.PictureBox
    Friend WithEvents picMonth As System.Windows.Forms.PictureBox
    Friend WithEvents picYear As System.Windows.Forms.PictureBox
    Friend WithEvents picHour As System.Windows.Forms.PictureBox
    Friend WithEvents picMinute As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picSet As System.Windows.Forms.PictureBox
End Class
