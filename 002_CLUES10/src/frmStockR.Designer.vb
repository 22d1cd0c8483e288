<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStockR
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
        Me.lblStocking = New System.Windows.Forms.Label
        Me.lblDairy = New System.Windows.Forms.Label
        Me.txtDairy = New System.Windows.Forms.TextBox
        Me.lblSheep = New System.Windows.Forms.Label
        Me.txtSheep = New System.Windows.Forms.TextBox
        Me.lblBeef = New System.Windows.Forms.Label
        Me.txtBeef = New System.Windows.Forms.TextBox
        Me.lblDeer = New System.Windows.Forms.Label
        Me.txtDeer = New System.Windows.Forms.TextBox
        Me.grdFactors = New System.Windows.Forms.DataGridView
        Me.colD = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colI = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colH = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colHi = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colDe = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colFr = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.chkUseCSV = New System.Windows.Forms.CheckBox
        Me.txtImportFile = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnReset = New System.Windows.Forms.Button
        CType(Me.grdFactors, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblStocking
        '
        Me.lblStocking.AutoSize = True
        Me.lblStocking.Location = New System.Drawing.Point(12, 10)
        Me.lblStocking.Name = "lblStocking"
        Me.lblStocking.Text = "Stocking rates, % (100 = unchanged):"
        '
        'lblDairy
        '
        Me.lblDairy.AutoSize = True
        Me.lblDairy.Location = New System.Drawing.Point(12, 35)
        Me.lblDairy.Name = "lblDairy"
        Me.lblDairy.Text = "Dairy"
        '
        'txtDairy
        '
        Me.txtDairy.Location = New System.Drawing.Point(200, 32)
        Me.txtDairy.Name = "txtDairy"
        Me.txtDairy.Size = New System.Drawing.Size(60, 20)
        Me.txtDairy.Text = "100"
        '
        'lblSheep
        '
        Me.lblSheep.AutoSize = True
        Me.lblSheep.Location = New System.Drawing.Point(12, 61)
        Me.lblSheep.Name = "lblSheep"
        Me.lblSheep.Text = "Sheep"
        '
        'txtSheep
        '
        Me.txtSheep.Location = New System.Drawing.Point(200, 58)
        Me.txtSheep.Name = "txtSheep"
        Me.txtSheep.Size = New System.Drawing.Size(60, 20)
        Me.txtSheep.Text = "100"
        '
        'lblBeef
        '
        Me.lblBeef.AutoSize = True
        Me.lblBeef.Location = New System.Drawing.Point(12, 87)
        Me.lblBeef.Name = "lblBeef"
        Me.lblBeef.Text = "Beef"
        '
        'txtBeef
        '
        Me.txtBeef.Location = New System.Drawing.Point(200, 84)
        Me.txtBeef.Name = "txtBeef"
        Me.txtBeef.Size = New System.Drawing.Size(60, 20)
        Me.txtBeef.Text = "100"
        '
        'lblDeer
        '
        Me.lblDeer.AutoSize = True
        Me.lblDeer.Location = New System.Drawing.Point(12, 113)
        Me.lblDeer.Name = "lblDeer"
        Me.lblDeer.Text = "Deer"
        '
        'txtDeer
        '
        Me.txtDeer.Location = New System.Drawing.Point(200, 110)
        Me.txtDeer.Name = "txtDeer"
        Me.txtDeer.Size = New System.Drawing.Size(60, 20)
        Me.txtDeer.Text = "100"
        '
        'grdFactors
        '
        Me.grdFactors.AllowUserToAddRows = False
        Me.grdFactors.AllowUserToDeleteRows = False
        Me.grdFactors.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colD, Me.colI, Me.colH, Me.colHi, Me.colDe, Me.colFr})
        Me.grdFactors.Location = New System.Drawing.Point(12, 146)
        Me.grdFactors.Name = "grdFactors"
        Me.grdFactors.RowHeadersWidth = 70
        Me.grdFactors.Size = New System.Drawing.Size(380, 120)
        '
        'colD
        '
        Me.colD.HeaderText = "Dairy"
        Me.colD.Name = "colD"
        Me.colD.Width = 50
        '
        'colI
        '
        Me.colI.HeaderText = "Intensive"
        Me.colI.Name = "colI"
        Me.colI.Width = 50
        '
        'colH
        '
        Me.colH.HeaderText = "Hill"
        Me.colH.Name = "colH"
        Me.colH.Width = 50
        '
        'colHi
        '
        Me.colHi.HeaderText = "High"
        Me.colHi.Name = "colHi"
        Me.colHi.Width = 50
        '
        'colDe
        '
        Me.colDe.HeaderText = "Deer"
        Me.colDe.Name = "colDe"
        Me.colDe.Width = 50
        '
        'colFr
        '
        Me.colFr.HeaderText = "Forest"
        Me.colFr.Name = "colFr"
        Me.colFr.Width = 50
        '
        'chkUseCSV
        '
        Me.chkUseCSV.AutoSize = True
        Me.chkUseCSV.Location = New System.Drawing.Point(12, 276)
        Me.chkUseCSV.Name = "chkUseCSV"
        Me.chkUseCSV.Text = "Import per-reach factors from CSV file"
        '
        'txtImportFile
        '
        Me.txtImportFile.Location = New System.Drawing.Point(12, 298)
        Me.txtImportFile.Name = "txtImportFile"
        Me.txtImportFile.Size = New System.Drawing.Size(380, 20)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(12, 330)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 23)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(90, 330)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 23)
        Me.btnCancel.Text = "Cancel"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(264, 330)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(128, 23)
        Me.btnReset.Text = "Reset all reaches"
        '
        'frmStockR
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(404, 364)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtImportFile)
        Me.Controls.Add(Me.chkUseCSV)
        Me.Controls.Add(Me.grdFactors)
        Me.Controls.Add(Me.txtDeer)
        Me.Controls.Add(Me.lblDeer)
        Me.Controls.Add(Me.txtBeef)
        Me.Controls.Add(Me.lblBeef)
        Me.Controls.Add(Me.txtSheep)
        Me.Controls.Add(Me.lblSheep)
        Me.Controls.Add(Me.txtDairy)
        Me.Controls.Add(Me.lblDairy)
        Me.Controls.Add(Me.lblStocking)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Stocking rates and mitigation factors"
        Me.TopMost = True
        Me.Name = "frmStockR"
        CType(Me.grdFactors, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStocking As System.Windows.Forms.Label
    Friend WithEvents lblDairy As System.Windows.Forms.Label
    Friend WithEvents txtDairy As System.Windows.Forms.TextBox
    Friend WithEvents lblSheep As System.Windows.Forms.Label
    Friend WithEvents txtSheep As System.Windows.Forms.TextBox
    Friend WithEvents lblBeef As System.Windows.Forms.Label
    Friend WithEvents txtBeef As System.Windows.Forms.TextBox
    Friend WithEvents lblDeer As System.Windows.Forms.Label
    Friend WithEvents txtDeer As System.Windows.Forms.TextBox
    Friend WithEvents grdFactors As System.Windows.Forms.DataGridView
    Friend WithEvents colD As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colI As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colH As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colHi As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDe As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFr As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkUseCSV As System.Windows.Forms.CheckBox
    Friend WithEvents txtImportFile As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
End Class
