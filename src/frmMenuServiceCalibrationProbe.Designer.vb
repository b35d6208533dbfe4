<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuServiceCalibrationProbe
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
        Me.components = New System.ComponentModel.Container
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.labExtAmb = New System.Windows.Forms.Label
        Me.labProbe = New System.Windows.Forms.Label
        Me.labTAim = New System.Windows.Forms.Label
        Me.timerUpdateData = New System.Windows.Forms.Timer
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.picChartProbe = New System.Windows.Forms.PictureBox
        Me.butZoomIn = New System.Windows.Forms.Button
        Me.butZoomOut = New System.Windows.Forms.Button
        Me.butMoveUp = New System.Windows.Forms.Button
        Me.butMoveDown = New System.Windows.Forms.Button
        Me.butProbe = New System.Windows.Forms.Button
        Me.butExtAmb = New System.Windows.Forms.Button
        Me.butTAim = New System.Windows.Forms.Button
        Me.butProbeConst = New System.Windows.Forms.Button
        Me.butExtAmbConst = New System.Windows.Forms.Button
        Me.labPresserPos = New System.Windows.Forms.Label
        Me.labPCBTemp = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.labTHotLimit = New System.Windows.Forms.Label
        Me.labFanSpeed = New System.Windows.Forms.Label
        Me.labVOut = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.labExtAmbOhms = New System.Windows.Forms.Label
        Me.labPrismOhms = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.butTHot = New System.Windows.Forms.Button
        Me.butTCont = New System.Windows.Forms.Button
        Me.labTHot = New System.Windows.Forms.Label
        Me.labTCont = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.butPeltierSettings = New System.Windows.Forms.Button
        Me.labPeltierSettings = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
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
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'labExtAmb
        '
        Me.labExtAmb.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labExtAmb.ForeColor = System.Drawing.Color.Brown
        Me.labExtAmb.Location = New System.Drawing.Point(131, 447)
        Me.labExtAmb.Name = "labExtAmb"
        Me.labExtAmb.Size = New System.Drawing.Size(101, 20)
        Me.labExtAmb.Text = "-"
        Me.labExtAmb.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labProbe
        '
        Me.labProbe.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labProbe.ForeColor = System.Drawing.Color.Black
        Me.labProbe.Location = New System.Drawing.Point(132, 401)
        Me.labProbe.Name = "labProbe"
        Me.labProbe.Size = New System.Drawing.Size(100, 20)
        Me.labProbe.Text = "-"
        Me.labProbe.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labTAim
        '
        Me.labTAim.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labTAim.ForeColor = System.Drawing.Color.Green
        Me.labTAim.Location = New System.Drawing.Point(131, 496)
        Me.labTAim.Name = "labTAim"
        Me.labTAim.Size = New System.Drawing.Size(101, 20)
        Me.labTAim.Text = "-"
        Me.labTAim.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'timerUpdateData
        '
        Me.timerUpdateData.Interval = 1000
        '
        'picChartProbe
        '
        Me.picChartProbe.Location = New System.Drawing.Point(0, 84)
        Me.picChartProbe.Name = "picChartProbe"
        Me.picChartProbe.Size = New System.Drawing.Size(480, 215)
        '
        'butZoomIn
        '
        Me.butZoomIn.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butZoomIn.Location = New System.Drawing.Point(16, 305)
        Me.butZoomIn.Name = "butZoomIn"
        Me.butZoomIn.Size = New System.Drawing.Size(102, 40)
        Me.butZoomIn.TabIndex = 70
        Me.butZoomIn.Text = "Zoom In"
        '
        'butZoomOut
        '
        Me.butZoomOut.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butZoomOut.Location = New System.Drawing.Point(130, 305)
        Me.butZoomOut.Name = "butZoomOut"
        Me.butZoomOut.Size = New System.Drawing.Size(102, 40)
        Me.butZoomOut.TabIndex = 72
        Me.butZoomOut.Text = "Zoom Out"
        '
        'butMoveUp
        '
        Me.butMoveUp.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butMoveUp.Location = New System.Drawing.Point(248, 305)
        Me.butMoveUp.Name = "butMoveUp"
        Me.butMoveUp.Size = New System.Drawing.Size(102, 40)
        Me.butMoveUp.TabIndex = 73
        Me.butMoveUp.Text = "Move Up"
        '
        'butMoveDown
        '
        Me.butMoveDown.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butMoveDown.Location = New System.Drawing.Point(362, 305)
        Me.butMoveDown.Name = "butMoveDown"
        Me.butMoveDown.Size = New System.Drawing.Size(102, 40)
        Me.butMoveDown.TabIndex = 74
        Me.butMoveDown.Text = "Move Down"
        '
        'butProbe
        '
        Me.butProbe.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butProbe.Location = New System.Drawing.Point(16, 391)
        Me.butProbe.Name = "butProbe"
        Me.butProbe.Size = New System.Drawing.Size(102, 40)
        Me.butProbe.TabIndex = 91
        Me.butProbe.Text = "Probe"
        '
        'butExtAmb
        '
        Me.butExtAmb.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butExtAmb.Location = New System.Drawing.Point(16, 437)
        Me.butExtAmb.Name = "butExtAmb"
        Me.butExtAmb.Size = New System.Drawing.Size(102, 40)
        Me.butExtAmb.TabIndex = 92
        Me.butExtAmb.Text = "Ext Amb"
        '
        'butTAim
        '
        Me.butTAim.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butTAim.Location = New System.Drawing.Point(16, 483)
        Me.butTAim.Name = "butTAim"
        Me.butTAim.Size = New System.Drawing.Size(102, 40)
        Me.butTAim.TabIndex = 93
        Me.butTAim.Text = "TAim"
        '
        'butProbeConst
        '
        Me.butProbeConst.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butProbeConst.Location = New System.Drawing.Point(362, 391)
        Me.butProbeConst.Name = "butProbeConst"
        Me.butProbeConst.Size = New System.Drawing.Size(102, 40)
        Me.butProbeConst.TabIndex = 107
        Me.butProbeConst.Text = "Chamber"
        '
        'butExtAmbConst
        '
        Me.butExtAmbConst.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butExtAmbConst.Location = New System.Drawing.Point(362, 437)
        Me.butExtAmbConst.Name = "butExtAmbConst"
        Me.butExtAmbConst.Size = New System.Drawing.Size(102, 40)
        Me.butExtAmbConst.TabIndex = 108
        Me.butExtAmbConst.Text = "Chamber"
        '
        'labPresserPos
        '
        Me.labPresserPos.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labPresserPos.ForeColor = System.Drawing.Color.Black
        Me.labPresserPos.Location = New System.Drawing.Point(362, 586)
        Me.labPresserPos.Name = "labPresserPos"
        Me.labPresserPos.Size = New System.Drawing.Size(102, 20)
        Me.labPresserPos.Text = "-"
        Me.labPresserPos.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labPCBTemp
        '
        Me.labPCBTemp.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labPCBTemp.ForeColor = System.Drawing.Color.Black
        Me.labPCBTemp.Location = New System.Drawing.Point(362, 540)
        Me.labPCBTemp.Name = "labPCBTemp"
        Me.labPCBTemp.Size = New System.Drawing.Size(102, 20)
        Me.labPCBTemp.Text = "-"
        Me.labPCBTemp.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(248, 540)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(102, 20)
        Me.Label8.Text = "PCB Temp:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labTHotLimit
        '
        Me.labTHotLimit.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labTHotLimit.ForeColor = System.Drawing.Color.Black
        Me.labTHotLimit.Location = New System.Drawing.Point(362, 563)
        Me.labTHotLimit.Name = "labTHotLimit"
        Me.labTHotLimit.Size = New System.Drawing.Size(102, 20)
        Me.labTHotLimit.Text = "-"
        Me.labTHotLimit.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labFanSpeed
        '
        Me.labFanSpeed.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labFanSpeed.ForeColor = System.Drawing.Color.Black
        Me.labFanSpeed.Location = New System.Drawing.Point(362, 517)
        Me.labFanSpeed.Name = "labFanSpeed"
        Me.labFanSpeed.Size = New System.Drawing.Size(102, 20)
        Me.labFanSpeed.Text = "-"
        Me.labFanSpeed.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labVOut
        '
        Me.labVOut.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labVOut.ForeColor = System.Drawing.Color.Black
        Me.labVOut.Location = New System.Drawing.Point(362, 494)
        Me.labVOut.Name = "labVOut"
        Me.labVOut.Size = New System.Drawing.Size(102, 20)
        Me.labVOut.Text = "-"
        Me.labVOut.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label6
        '
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(248, 563)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(102, 20)
        Me.Label6.Text = "THotLimit:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(248, 517)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(102, 20)
        Me.Label1.Text = "Fan Speed:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(248, 494)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(102, 20)
        Me.Label3.Text = "VOut / Mon:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labExtAmbOhms
        '
        Me.labExtAmbOhms.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.labExtAmbOhms.ForeColor = System.Drawing.Color.Brown
        Me.labExtAmbOhms.Location = New System.Drawing.Point(248, 447)
        Me.labExtAmbOhms.Name = "labExtAmbOhms"
        Me.labExtAmbOhms.Size = New System.Drawing.Size(102, 20)
        Me.labExtAmbOhms.Text = "-"
        Me.labExtAmbOhms.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labPrismOhms
        '
        Me.labPrismOhms.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.labPrismOhms.ForeColor = System.Drawing.Color.Black
        Me.labPrismOhms.Location = New System.Drawing.Point(248, 401)
        Me.labPrismOhms.Name = "labPrismOhms"
        Me.labPrismOhms.Size = New System.Drawing.Size(102, 20)
        Me.labPrismOhms.Text = "-"
        Me.labPrismOhms.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(248, 359)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(102, 20)
        Me.Label5.Text = "Ohms"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(362, 359)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(102, 20)
        Me.Label4.Text = "Constant"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label7
        '
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(130, 359)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(102, 20)
        Me.Label7.Text = "Temp °C"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'butTHot
        '
        Me.butTHot.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butTHot.Location = New System.Drawing.Point(16, 575)
        Me.butTHot.Name = "butTHot"
        Me.butTHot.Size = New System.Drawing.Size(102, 40)
        Me.butTHot.TabIndex = 163
        Me.butTHot.Text = "THot"
        '
        'butTCont
        '
        Me.butTCont.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.butTCont.Location = New System.Drawing.Point(16, 529)
        Me.butTCont.Name = "butTCont"
        Me.butTCont.Size = New System.Drawing.Size(102, 40)
        Me.butTCont.TabIndex = 162
        Me.butTCont.Text = "TCont"
        '
        'labTHot
        '
        Me.labTHot.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labTHot.ForeColor = System.Drawing.Color.Red
        Me.labTHot.Location = New System.Drawing.Point(130, 586)
        Me.labTHot.Name = "labTHot"
        Me.labTHot.Size = New System.Drawing.Size(102, 20)
        Me.labTHot.Text = "-"
        Me.labTHot.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labTCont
        '
        Me.labTCont.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.labTCont.ForeColor = System.Drawing.Color.Blue
        Me.labTCont.Location = New System.Drawing.Point(130, 540)
        Me.labTCont.Name = "labTCont"
        Me.labTCont.Size = New System.Drawing.Size(102, 20)
        Me.labTCont.Text = "-"
        Me.labTCont.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(248, 586)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(102, 20)
        Me.Label9.Text = "Presser Inpt:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'butPeltierSettings
        '
        Me.butPeltierSettings.Location = New System.Drawing.Point(16, 621)
        Me.butPeltierSettings.Name = "butPeltierSettings"
        Me.butPeltierSettings.Size = New System.Drawing.Size(102, 40)
        Me.butPeltierSettings.TabIndex = 170
        Me.butPeltierSettings.Text = "Peltier Settings"
        '
        'labPeltierSettings
        '
        Me.labPeltierSettings.Location = New System.Drawing.Point(130, 624)
        Me.labPeltierSettings.Name = "labPeltierSettings"
        Me.labPeltierSettings.Size = New System.Drawing.Size(334, 34)
        Me.labPeltierSettings.Text = "Label8"
        '
        'frmMenuServiceCalibrationProbe
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.butPeltierSettings)
        Me.Controls.Add(Me.labPeltierSettings)
        Me.Controls.Add(Me.labTHot)
        Me.Controls.Add(Me.labTCont)
        Me.Controls.Add(Me.butTHot)
        Me.Controls.Add(Me.butTCont)
        Me.Controls.Add(Me.labPresserPos)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.labPCBTemp)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.labTHotLimit)
        Me.Controls.Add(Me.labFanSpeed)
        Me.Controls.Add(Me.labVOut)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.labExtAmbOhms)
        Me.Controls.Add(Me.labPrismOhms)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.butExtAmbConst)
        Me.Controls.Add(Me.butProbeConst)
        Me.Controls.Add(Me.butTAim)
        Me.Controls.Add(Me.butExtAmb)
        Me.Controls.Add(Me.butProbe)
        Me.Controls.Add(Me.butMoveDown)
        Me.Controls.Add(Me.butMoveUp)
        Me.Controls.Add(Me.butZoomOut)
        Me.Controls.Add(Me.butZoomIn)
        Me.Controls.Add(Me.picChartProbe)
        Me.Controls.Add(Me.labTAim)
        Me.Controls.Add(Me.labExtAmb)
        Me.Controls.Add(Me.labProbe)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHeader)
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMenuServiceCalibrationProbe"
        Me.Text = "frmMenuServiceToolsTEC"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents labExtAmb As System.Windows.Forms.Label
    Friend WithEvents labProbe As System.Windows.Forms.Label
    Friend WithEvents labTAim As System.Windows.Forms.Label
    Friend WithEvents timerUpdateData As System.Windows.Forms.Timer
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents picChartProbe As System.Windows.Forms.PictureBox
    Friend WithEvents butZoomIn As System.Windows.Forms.Button
    Friend WithEvents butZoomOut As System.Windows.Forms.Button
    Friend WithEvents butMoveUp As System.Windows.Forms.Button
    Friend WithEvents butMoveDown As System.Windows.Forms.Button
    Friend WithEvents butProbe As System.Windows.Forms.Button
    Friend WithEvents butExtAmb As System.Windows.Forms.Button
    Friend WithEvents butTAim As System.Windows.Forms.Button
    Friend WithEvents butProbeConst As System.Windows.Forms.Button
    Friend WithEvents butExtAmbConst As System.Windows.Forms.Button
    Friend WithEvents labPresserPos As System.Windows.Forms.Label
    Friend WithEvents labPCBTemp As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents labTHotLimit As System.Windows.Forms.Label
    Friend WithEvents labFanSpeed As System.Windows.Forms.Label
    Friend WithEvents labVOut As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents labExtAmbOhms As System.Windows.Forms.Label
    Friend WithEvents labPrismOhms As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents butTHot As System.Windows.Forms.Button
    Friend WithEvents butTCont As System.Windows.Forms.Button
    Friend WithEvents labTHot As System.Windows.Forms.Label
    Friend WithEvents labTCont As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents butPeltierSettings As System.Windows.Forms.Button
    Friend WithEvents labPeltierSettings As System.Windows.Forms.Label

End Class
