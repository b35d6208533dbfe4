<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMeasurementDisplay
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
        Me.picResult = New System.Windows.Forms.PictureBox
        Me.picScan = New System.Windows.Forms.PictureBox
        Me.picRead = New System.Windows.Forms.PictureBox
        Me.picZero = New System.Windows.Forms.PictureBox
        Me.picSpan = New System.Windows.Forms.PictureBox
        Me.picMethod = New System.Windows.Forms.PictureBox
        Me.picService = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picResults = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picResult
        '
        Me.picResult.Location = New System.Drawing.Point(16, 86)
        Me.picResult.Name = "picResult"
        Me.picResult.Size = New System.Drawing.Size(448, 246)
        '
        'picScan
        '
        Me.picScan.Location = New System.Drawing.Point(16, 340)
        Me.picScan.Name = "picScan"
        Me.picScan.Size = New System.Drawing.Size(448, 184)
        '
        'picRead
        '
        Me.picRead.Location = New System.Drawing.Point(16, 532)
        Me.picRead.Name = "picRead"
        Me.picRead.Size = New System.Drawing.Size(144, 76)
        '
        'picZero
        '
        Me.picZero.Location = New System.Drawing.Point(168, 532)
        Me.picZero.Name = "picZero"
        Me.picZero.Size = New System.Drawing.Size(144, 76)
        '
        'picSpan
        '
        Me.picSpan.Location = New System.Drawing.Point(320, 532)
        Me.picSpan.Name = "picSpan"
        Me.picSpan.Size = New System.Drawing.Size(144, 76)
        '
        'picMethod
        '
        Me.picMethod.Location = New System.Drawing.Point(16, 616)
        Me.picMethod.Name = "picMethod"
        Me.picMethod.Size = New System.Drawing.Size(216, 76)
        '
        'picService
        '
        Me.picService.Location = New System.Drawing.Point(248, 616)
        Me.picService.Name = "picService"
        Me.picService.Size = New System.Drawing.Size(216, 76)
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
        'picResults
        '
        Me.picResults.Location = New System.Drawing.Point(248, 708)
        Me.picResults.Name = "picResults"
        Me.picResults.Size = New System.Drawing.Size(216, 76)
        '
        'frmMeasurementDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picResults)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picService)
        Me.Controls.Add(Me.picMethod)
        Me.Controls.Add(Me.picSpan)
        Me.Controls.Add(Me.picZero)
        Me.Controls.Add(Me.picRead)
        Me.Controls.Add(Me.picScan)
        Me.Controls.Add(Me.picResult)
        Me.Controls.Add(Me.picHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMeasurementDisplay"
        Me.Text = "frmMeasurementDisplay"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picResult As System.Windows.Forms.PictureBox
    Friend WithEvents picScan As System.Windows.Forms.PictureBox
    Friend WithEvents picRead As System.Windows.Forms.PictureBox
    Friend WithEvents picZero As System.Windows.Forms.PictureBox
    Friend WithEvents picSpan As System.Windows.Forms.PictureBox
    Friend WithEvents picMethod As System.Windows.Forms.PictureBox
    Friend WithEvents picService As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picResults As System.Windows.Forms.PictureBox
End Class
