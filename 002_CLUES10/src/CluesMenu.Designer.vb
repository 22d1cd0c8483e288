<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CluesMenu
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpScenario = New System.Windows.Forms.GroupBox
        Me.lblNewScenario = New System.Windows.Forms.Label
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.btnCreate = New System.Windows.Forms.Button
        Me.btnErase = New System.Windows.Forms.Button
        Me.lblScenario = New System.Windows.Forms.Label
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.btnOverlay = New System.Windows.Forms.Button
        Me.chkMask = New System.Windows.Forms.CheckBox
        Me.lblLandUse = New System.Windows.Forms.Label
        Me.cboLandUse = New System.Windows.Forms.ComboBox
        Me.grpModel = New System.Windows.Forms.GroupBox
        Me.chkOverseer = New System.Windows.Forms.CheckBox
        Me.btnStock = New System.Windows.Forms.Button
        Me.btnRun = New System.Windows.Forms.Button
        Me.grpDisplay = New System.Windows.Forms.GroupBox
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.btnResults = New System.Windows.Forms.Button
        Me.cboPlot = New System.Windows.Forms.ComboBox
        Me.btnPlot = New System.Windows.Forms.Button
        Me.cboChart = New System.Windows.Forms.ComboBox
        Me.btnChart = New System.Windows.Forms.Button
        Me.grpEstuary = New System.Windows.Forms.GroupBox
        Me.cboEstuary = New System.Windows.Forms.ComboBox
        Me.btnEstuary = New System.Windows.Forms.Button
        Me.lblQflw = New System.Windows.Forms.Label
        Me.txtQflw = New System.Windows.Forms.TextBox
        Me.lblLo = New System.Windows.Forms.Label
        Me.txtLo = New System.Windows.Forms.TextBox
        Me.lblPrism = New System.Windows.Forms.Label
        Me.txtPrism = New System.Windows.Forms.TextBox
        Me.lblFrac = New System.Windows.Forms.Label
        Me.txtFrac = New System.Windows.Forms.TextBox
        Me.grpImages = New System.Windows.Forms.GroupBox
        Me.lblImage = New System.Windows.Forms.Label
        Me.txtImage = New System.Windows.Forms.TextBox
        Me.cboFormat = New System.Windows.Forms.ComboBox
        Me.btnSaveImage = New System.Windows.Forms.Button
        Me.btnExportImage = New System.Windows.Forms.Button
        Me.btnLoadImage = New System.Windows.Forms.Button
        Me.btnCalibration = New System.Windows.Forms.Button
        Me.grpScenario.SuspendLayout()
        Me.grpModel.SuspendLayout()
        Me.grpDisplay.SuspendLayout()
        Me.grpEstuary.SuspendLayout()
        Me.grpImages.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpScenario
        '
        Me.grpScenario.Controls.Add(Me.lblNewScenario)
        Me.grpScenario.Controls.Add(Me.TextBox2)
        Me.grpScenario.Controls.Add(Me.btnCreate)
        Me.grpScenario.Controls.Add(Me.btnErase)
        Me.grpScenario.Controls.Add(Me.lblScenario)
        Me.grpScenario.Controls.Add(Me.ComboBox1)
        Me.grpScenario.Controls.Add(Me.btnOverlay)
        Me.grpScenario.Controls.Add(Me.chkMask)
        Me.grpScenario.Controls.Add(Me.lblLandUse)
        Me.grpScenario.Controls.Add(Me.cboLandUse)
        Me.grpScenario.Location = New System.Drawing.Point(8, 8)
        Me.grpScenario.Name = "grpScenario"
        Me.grpScenario.Size = New System.Drawing.Size(440, 106)
        Me.grpScenario.Text = "Scenario"
        '
        'lblNewScenario
        '
        Me.lblNewScenario.AutoSize = True
        Me.lblNewScenario.Location = New System.Drawing.Point(10, 23)
        Me.lblNewScenario.Name = "lblNewScenario"
        Me.lblNewScenario.Text = "New scenario"
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(100, 20)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(150, 20)
        '
        'btnCreate
        '
        Me.btnCreate.Location = New System.Drawing.Point(260, 18)
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(80, 23)
        Me.btnCreate.Text = "Create"
        '
        'btnErase
        '
        Me.btnErase.Location = New System.Drawing.Point(346, 18)
        Me.btnErase.Name = "btnErase"
        Me.btnErase.Size = New System.Drawing.Size(86, 23)
        Me.btnErase.Text = "Erase changes"
        '
        'lblScenario
        '
        Me.lblScenario.AutoSize = True
        Me.lblScenario.Location = New System.Drawing.Point(10, 50)
        Me.lblScenario.Name = "lblScenario"
        Me.lblScenario.Text = "Scenario"
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(100, 47)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(150, 21)
        '
        'btnOverlay
        '
        Me.btnOverlay.Location = New System.Drawing.Point(260, 46)
        Me.btnOverlay.Name = "btnOverlay"
        Me.btnOverlay.Size = New System.Drawing.Size(80, 23)
        Me.btnOverlay.Text = "Overlay"
        '
        'chkMask
        '
        Me.chkMask.AutoSize = True
        Me.chkMask.Location = New System.Drawing.Point(346, 50)
        Me.chkMask.Name = "chkMask"
        Me.chkMask.Text = "Show mask"
        '
        'lblLandUse
        '
        Me.lblLandUse.AutoSize = True
        Me.lblLandUse.Location = New System.Drawing.Point(10, 77)
        Me.lblLandUse.Name = "lblLandUse"
        Me.lblLandUse.Text = "Land use to draw"
        '
        'cboLandUse
        '
        Me.cboLandUse.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLandUse.FormattingEnabled = True
        Me.cboLandUse.Items.AddRange(New Object() {"DAIRY", "SBINTEN", "SBHILL", "SBHIGH", "DEER", "OTHER_ANIM", "MAIZE", "ONIONS", "POTATOES", "KIWIFRUIT", "APPLES", "GRAPES", "PLANT_FOR", "NAT_FOR", "SCRUB", "URBAN", "OTHER"})
        Me.cboLandUse.Location = New System.Drawing.Point(100, 74)
        Me.cboLandUse.Name = "cboLandUse"
        Me.cboLandUse.Size = New System.Drawing.Size(150, 21)
        '
        'grpModel
        '
        Me.grpModel.Controls.Add(Me.chkOverseer)
        Me.grpModel.Controls.Add(Me.btnStock)
        Me.grpModel.Controls.Add(Me.btnRun)
        Me.grpModel.Location = New System.Drawing.Point(8, 120)
        Me.grpModel.Name = "grpModel"
        Me.grpModel.Size = New System.Drawing.Size(440, 50)
        Me.grpModel.Text = "Model"
        '
        'chkOverseer
        '
        Me.chkOverseer.AutoSize = True
        Me.chkOverseer.Location = New System.Drawing.Point(10, 22)
        Me.chkOverseer.Name = "chkOverseer"
        Me.chkOverseer.Text = "Overseer"
        '
        'btnStock
        '
        Me.btnStock.Location = New System.Drawing.Point(150, 17)
        Me.btnStock.Name = "btnStock"
        Me.btnStock.Size = New System.Drawing.Size(104, 23)
        Me.btnStock.Text = "Stocking rates"
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(260, 17)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(172, 23)
        Me.btnRun.Text = "Run model"
        '
        'grpDisplay
        '
        Me.grpDisplay.Controls.Add(Me.RadioButton1)
        Me.grpDisplay.Controls.Add(Me.RadioButton2)
        Me.grpDisplay.Controls.Add(Me.btnResults)
        Me.grpDisplay.Controls.Add(Me.cboPlot)
        Me.grpDisplay.Controls.Add(Me.btnPlot)
        Me.grpDisplay.Controls.Add(Me.cboChart)
        Me.grpDisplay.Controls.Add(Me.btnChart)
        Me.grpDisplay.Location = New System.Drawing.Point(8, 176)
        Me.grpDisplay.Name = "grpDisplay"
        Me.grpDisplay.Size = New System.Drawing.Size(440, 106)
        Me.grpDisplay.Text = "Display"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(10, 20)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Text = "Streams"
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(125, 20)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Text = "Catchments"
        '
        'btnResults
        '
        Me.btnResults.Location = New System.Drawing.Point(260, 16)
        Me.btnResults.Name = "btnResults"
        Me.btnResults.Size = New System.Drawing.Size(172, 23)
        Me.btnResults.Text = "Results table"
        '
        'cboPlot
        '
        Me.cboPlot.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlot.FormattingEnabled = True
        Me.cboPlot.Items.AddRange(New Object() {"nload", "pload", "nconc", "pconc", "sedload", "ecoli", "ecoliyld", "nyield", "pyield", "genNyield", "genPyield", "genSedyield", "nrisk"})
        Me.cboPlot.Location = New System.Drawing.Point(10, 47)
        Me.cboPlot.Name = "cboPlot"
        Me.cboPlot.Size = New System.Drawing.Size(240, 21)
        '
        'btnPlot
        '
        Me.btnPlot.Location = New System.Drawing.Point(260, 45)
        Me.btnPlot.Name = "btnPlot"
        Me.btnPlot.Size = New System.Drawing.Size(172, 23)
        Me.btnPlot.Text = "Plot"
        '
        'cboChart
        '
        Me.cboChart.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboChart.FormattingEnabled = True
        Me.cboChart.Items.AddRange(New Object() {"N load", "P load", "N concentration", "P concentration", "Sediment load", "generated N yield", "generated P yield", "generated Sed. yield", "Ecoli load", "generated Ecoli yield", "GDP", "FTE", "CFS"})
        Me.cboChart.Location = New System.Drawing.Point(10, 76)
        Me.cboChart.Name = "cboChart"
        Me.cboChart.Size = New System.Drawing.Size(240, 21)
        '
        'btnChart
        '
        Me.btnChart.Location = New System.Drawing.Point(260, 74)
        Me.btnChart.Name = "btnChart"
        Me.btnChart.Size = New System.Drawing.Size(172, 23)
        Me.btnChart.Text = "Chart against default"
        '
        'grpEstuary
        '
        Me.grpEstuary.Controls.Add(Me.cboEstuary)
        Me.grpEstuary.Controls.Add(Me.btnEstuary)
        Me.grpEstuary.Controls.Add(Me.lblQflw)
        Me.grpEstuary.Controls.Add(Me.txtQflw)
        Me.grpEstuary.Controls.Add(Me.lblLo)
        Me.grpEstuary.Controls.Add(Me.txtLo)
        Me.grpEstuary.Controls.Add(Me.lblPrism)
        Me.grpEstuary.Controls.Add(Me.txtPrism)
        Me.grpEstuary.Controls.Add(Me.lblFrac)
        Me.grpEstuary.Controls.Add(Me.txtFrac)
        Me.grpEstuary.Location = New System.Drawing.Point(8, 288)
        Me.grpEstuary.Name = "grpEstuary"
        Me.grpEstuary.Size = New System.Drawing.Size(440, 104)
        Me.grpEstuary.Text = "Estuary"
        '
        'cboEstuary
        '
        Me.cboEstuary.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEstuary.FormattingEnabled = True
        Me.cboEstuary.Location = New System.Drawing.Point(10, 19)
        Me.cboEstuary.Name = "cboEstuary"
        Me.cboEstuary.Size = New System.Drawing.Size(240, 21)
        '
        'btnEstuary
        '
        Me.btnEstuary.Location = New System.Drawing.Point(260, 17)
        Me.btnEstuary.Name = "btnEstuary"
        Me.btnEstuary.Size = New System.Drawing.Size(172, 23)
        Me.btnEstuary.Text = "Estuary concentrations"
        '
        'lblQflw
        '
        Me.lblQflw.AutoSize = True
        Me.lblQflw.Location = New System.Drawing.Point(10, 51)
        Me.lblQflw.Name = "lblQflw"
        Me.lblQflw.Text = "Flow (Qflw)"
        '
        'txtQflw
        '
        Me.txtQflw.Location = New System.Drawing.Point(100, 48)
        Me.txtQflw.Name = "txtQflw"
        Me.txtQflw.Size = New System.Drawing.Size(60, 20)
        Me.txtQflw.Text = "0"
        '
        'lblLo
        '
        Me.lblLo.AutoSize = True
        Me.lblLo.Location = New System.Drawing.Point(200, 51)
        Me.lblLo.Name = "lblLo"
        Me.lblLo.Text = "Volume (Lo)"
        '
        'txtLo
        '
        Me.txtLo.Location = New System.Drawing.Point(290, 48)
        Me.txtLo.Name = "txtLo"
        Me.txtLo.Size = New System.Drawing.Size(60, 20)
        Me.txtLo.Text = "0"
        '
        'lblPrism
        '
        Me.lblPrism.AutoSize = True
        Me.lblPrism.Location = New System.Drawing.Point(10, 77)
        Me.lblPrism.Name = "lblPrism"
        Me.lblPrism.Text = "Tidal prism"
        '
        'txtPrism
        '
        Me.txtPrism.Location = New System.Drawing.Point(100, 74)
        Me.txtPrism.Name = "txtPrism"
        Me.txtPrism.Size = New System.Drawing.Size(60, 20)
        Me.txtPrism.Text = "0"
        '
        'lblFrac
        '
        Me.lblFrac.AutoSize = True
        Me.lblFrac.Location = New System.Drawing.Point(200, 77)
        Me.lblFrac.Name = "lblFrac"
        Me.lblFrac.Text = "Fraction (frac)"
        '
        'txtFrac
        '
        Me.txtFrac.Location = New System.Drawing.Point(290, 74)
        Me.txtFrac.Name = "txtFrac"
        Me.txtFrac.Size = New System.Drawing.Size(60, 20)
        Me.txtFrac.Text = "0"
        '
        'grpImages
        '
        Me.grpImages.Controls.Add(Me.lblImage)
        Me.grpImages.Controls.Add(Me.txtImage)
        Me.grpImages.Controls.Add(Me.cboFormat)
        Me.grpImages.Controls.Add(Me.btnSaveImage)
        Me.grpImages.Controls.Add(Me.btnExportImage)
        Me.grpImages.Controls.Add(Me.btnLoadImage)
        Me.grpImages.Location = New System.Drawing.Point(8, 398)
        Me.grpImages.Name = "grpImages"
        Me.grpImages.Size = New System.Drawing.Size(440, 78)
        Me.grpImages.Text = "Images (data folder)"
        '
        'lblImage
        '
        Me.lblImage.AutoSize = True
        Me.lblImage.Location = New System.Drawing.Point(10, 23)
        Me.lblImage.Name = "lblImage"
        Me.lblImage.Text = "File name"
        '
        'txtImage
        '
        Me.txtImage.Location = New System.Drawing.Point(100, 20)
        Me.txtImage.Name = "txtImage"
        Me.txtImage.Size = New System.Drawing.Size(150, 20)
        '
        'cboFormat
        '
        Me.cboFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFormat.FormattingEnabled = True
        Me.cboFormat.Items.AddRange(New Object() {"PDF", "EMF", "BMP", "EPS", "SVG", "GIF", "TIF", "JPEG", "PNG", "AI"})
        Me.cboFormat.Location = New System.Drawing.Point(260, 19)
        Me.cboFormat.Name = "cboFormat"
        Me.cboFormat.Size = New System.Drawing.Size(80, 21)
        '
        'btnSaveImage
        '
        Me.btnSaveImage.Location = New System.Drawing.Point(10, 46)
        Me.btnSaveImage.Name = "btnSaveImage"
        Me.btnSaveImage.Size = New System.Drawing.Size(120, 23)
        Me.btnSaveImage.Text = "Save GeoTIFF"
        '
        'btnExportImage
        '
        Me.btnExportImage.Location = New System.Drawing.Point(136, 46)
        Me.btnExportImage.Name = "btnExportImage"
        Me.btnExportImage.Size = New System.Drawing.Size(120, 23)
        Me.btnExportImage.Text = "Export as format"
        '
        'btnLoadImage
        '
        Me.btnLoadImage.Location = New System.Drawing.Point(262, 46)
        Me.btnLoadImage.Name = "btnLoadImage"
        Me.btnLoadImage.Size = New System.Drawing.Size(120, 23)
        Me.btnLoadImage.Text = "Load image"
        '
        'btnCalibration
        '
        Me.btnCalibration.Location = New System.Drawing.Point(8, 484)
        Me.btnCalibration.Name = "btnCalibration"
        Me.btnCalibration.Size = New System.Drawing.Size(172, 23)
        Me.btnCalibration.Text = "Fetch calibration records"
        '
        'CluesMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 516)
        Me.Controls.Add(Me.btnCalibration)
        Me.Controls.Add(Me.grpImages)
        Me.Controls.Add(Me.grpEstuary)
        Me.Controls.Add(Me.grpDisplay)
        Me.Controls.Add(Me.grpModel)
        Me.Controls.Add(Me.grpScenario)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "CLUES"
        Me.Name = "CluesMenu"
        Me.grpScenario.ResumeLayout(False)
        Me.grpScenario.PerformLayout()
        Me.grpModel.ResumeLayout(False)
        Me.grpModel.PerformLayout()
        Me.grpDisplay.ResumeLayout(False)
        Me.grpDisplay.PerformLayout()
        Me.grpEstuary.ResumeLayout(False)
        Me.grpEstuary.PerformLayout()
        Me.grpImages.ResumeLayout(False)
        Me.grpImages.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpScenario As System.Windows.Forms.GroupBox
    Friend WithEvents lblNewScenario As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents btnCreate As System.Windows.Forms.Button
    Friend WithEvents btnErase As System.Windows.Forms.Button
    Friend WithEvents lblScenario As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents btnOverlay As System.Windows.Forms.Button
    Friend WithEvents chkMask As System.Windows.Forms.CheckBox
    Friend WithEvents lblLandUse As System.Windows.Forms.Label
    Friend WithEvents cboLandUse As System.Windows.Forms.ComboBox
    Friend WithEvents grpModel As System.Windows.Forms.GroupBox
    Friend WithEvents chkOverseer As System.Windows.Forms.CheckBox
    Friend WithEvents btnStock As System.Windows.Forms.Button
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents grpDisplay As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents btnResults As System.Windows.Forms.Button
    Friend WithEvents cboPlot As System.Windows.Forms.ComboBox
    Friend WithEvents btnPlot As System.Windows.Forms.Button
    Friend WithEvents cboChart As System.Windows.Forms.ComboBox
    Friend WithEvents btnChart As System.Windows.Forms.Button
    Friend WithEvents grpEstuary As System.Windows.Forms.GroupBox
    Friend WithEvents cboEstuary As System.Windows.Forms.ComboBox
    Friend WithEvents btnEstuary As System.Windows.Forms.Button
    Friend WithEvents lblQflw As System.Windows.Forms.Label
    Friend WithEvents txtQflw As System.Windows.Forms.TextBox
    Friend WithEvents lblLo As System.Windows.Forms.Label
    Friend WithEvents txtLo As System.Windows.Forms.TextBox
    Friend WithEvents lblPrism As System.Windows.Forms.Label
    Friend WithEvents txtPrism As System.Windows.Forms.TextBox
    Friend WithEvents lblFrac As System.Windows.Forms.Label
    Friend WithEvents txtFrac As System.Windows.Forms.TextBox
    Friend WithEvents grpImages As System.Windows.Forms.GroupBox
    Friend WithEvents lblImage As System.Windows.Forms.Label
    Friend WithEvents txtImage As System.Windows.Forms.TextBox
    Friend WithEvents cboFormat As System.Windows.Forms.ComboBox
    Friend WithEvents btnSaveImage As System.Windows.Forms.Button
    Friend WithEvents btnExportImage As System.Windows.Forms.Button
    Friend WithEvents btnLoadImage As System.Windows.Forms.Button
    Friend WithEvents btnCalibration As System.Windows.Forms.Button
End Class
