<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOverlay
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
        Me.chkMyLanduse = New System.Windows.Forms.CheckBox
        Me.lblLanduseFile = New System.Windows.Forms.Label
        Me.cboLanduseFile = New System.Windows.Forms.ComboBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'chkMyLanduse
        '
        Me.chkMyLanduse.AutoSize = True
        Me.chkMyLanduse.Location = New System.Drawing.Point(12, 12)
        Me.chkMyLanduse.Name = "chkMyLanduse"
        Me.chkMyLanduse.Text = "Use my own land-use file instead of the drawn changes"
        '
        'lblLanduseFile
        '
        Me.lblLanduseFile.AutoSize = True
        Me.lblLanduseFile.Location = New System.Drawing.Point(12, 43)
        Me.lblLanduseFile.Name = "lblLanduseFile"
        Me.lblLanduseFile.Text = "Land-use file"
        '
        'cboLanduseFile
        '
        Me.cboLanduseFile.FormattingEnabled = True
        Me.cboLanduseFile.Location = New System.Drawing.Point(100, 40)
        Me.cboLanduseFile.Name = "cboLanduseFile"
        Me.cboLanduseFile.Size = New System.Drawing.Size(200, 21)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(100, 74)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 23)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(180, 74)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 23)
        Me.btnCancel.Text = "Cancel"
        '
        'frmOverlay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(330, 108)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.cboLanduseFile)
        Me.Controls.Add(Me.lblLanduseFile)
        Me.Controls.Add(Me.chkMyLanduse)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Overlay land use"
        Me.TopMost = True
        Me.Name = "frmOverlay"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkMyLanduse As System.Windows.Forms.CheckBox
    Friend WithEvents lblLanduseFile As System.Windows.Forms.Label
    Friend WithEvents cboLanduseFile As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
