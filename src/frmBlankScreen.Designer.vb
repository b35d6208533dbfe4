<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlankScreen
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
        Me.timerDrawInfoHeader = New System.Windows.Forms.Timer
        Me.timerHeldDown = New System.Windows.Forms.Timer
        Me.picBlackoutCurtain = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'timerDrawInfoHeader
        '
        Me.timerDrawInfoHeader.Interval = 1000
        '
        'timerHeldDown
        '
        Me.timerHeldDown.Interval = 3000
        '
        'picBlackoutCurtain
        '
        Me.picBlackoutCurtain.Location = New System.Drawing.Point(0, 0)
        Me.picBlackoutCurtain.Name = "picBlackoutCurtain"
        Me.picBlackoutCurtain.Size = New System.Drawing.Size(1, 800)
        '
        'frmBlankScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picBlackoutCurtain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmBlankScreen"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents timerDrawInfoHeader As System.Windows.Forms.Timer
    Friend WithEvents timerHeldDown As System.Windows.Forms.Timer
    Friend WithEvents picBlackoutCurtain As System.Windows.Forms.PictureBox
End Class
