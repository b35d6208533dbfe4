<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuMaintenanceService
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
        Me.picInspection = New System.Windows.Forms.PictureBox
        Me.picSettings = New System.Windows.Forms.PictureBox
        Me.picProbe = New System.Windows.Forms.PictureBox
        Me.picMeasureTest = New System.Windows.Forms.PictureBox
        Me.picPolPotAlign = New System.Windows.Forms.PictureBox
        Me.picUsage = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picInspection
        '
        Me.picInspection.Location = New System.Drawing.Point(16, 86)
        Me.picInspection.Name = "picInspection"
        Me.picInspection.Size = New System.Drawing.Size(448, 92)
        '
        'picSettings
        '
        Me.picSettings.Location = New System.Drawing.Point(16, 186)
        Me.picSettings.Name = "picSettings"
        Me.picSettings.Size = New System.Drawing.Size(448, 76)
        '
        'picProbe
        '
        Me.picProbe.Location = New System.Drawing.Point(16, 270)
        Me.picProbe.Name = "picProbe"
        Me.picProbe.Size = New System.Drawing.Size(448, 76)
        '
        'picMeasureTest
        '
        Me.picMeasureTest.Location = New System.Drawing.Point(16, 354)
        Me.picMeasureTest.Name = "picMeasureTest"
        Me.picMeasureTest.Size = New System.Drawing.Size(448, 76)
        '
        'picPolPotAlign
        '
        Me.picPolPotAlign.Location = New System.Drawing.Point(16, 438)
        Me.picPolPotAlign.Name = "picPolPotAlign"
        Me.picPolPotAlign.Size = New System.Drawing.Size(448, 76)
        '
        'picUsage
        '
        Me.picUsage.Location = New System.Drawing.Point(16, 522)
        Me.picUsage.Name = "picUsage"
        Me.picUsage.Size = New System.Drawing.Size(448, 76)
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
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'frmMenuMaintenanceService
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picUsage)
        Me.Controls.Add(Me.picPolPotAlign)
        Me.Controls.Add(Me.picMeasureTest)
        Me.Controls.Add(Me.picProbe)
        Me.Controls.Add(Me.picSettings)
        Me.Controls.Add(Me.picInspection)
        Me.Controls.Add(Me.picHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMenuMaintenanceService"
        Me.Text = "frmMenuMaintenanceService"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picInspection As System.Windows.Forms.PictureBox
    Friend WithEvents picSettings As System.Windows.Forms.PictureBox
    Friend WithEvents picProbe As System.Windows.Forms.PictureBox
    Friend WithEvents picMeasureTest As System.Windows.Forms.PictureBox
    Friend WithEvents picPolPotAlign As System.Windows.Forms.PictureBox
    Friend WithEvents picUsage As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
End Class
