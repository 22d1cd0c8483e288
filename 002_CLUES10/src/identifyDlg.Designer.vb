<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class identifyDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private listView1 As Windows.Forms.ListView
    Private columnField As Windows.Forms.ColumnHeader
    Private columnValue As Windows.Forms.ColumnHeader

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.listView1 = New System.Windows.Forms.ListView()
        Me.columnField = New System.Windows.Forms.ColumnHeader()
        Me.columnValue = New System.Windows.Forms.ColumnHeader()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'listView1
        '
        Me.listView1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.listView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.columnField, Me.columnValue})
        Me.listView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.listView1.GridLines = True
        Me.listView1.Location = New System.Drawing.Point(0, 0)
        Me.listView1.Name = "listView1"
        Me.listView1.Size = New System.Drawing.Size(284, 360)
        Me.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.listView1.TabIndex = 0
        Me.listView1.UseCompatibleStateImageBehavior = False
        Me.listView1.View = System.Windows.Forms.View.Details
        '
        'columnField
        '
        Me.columnField.Text = "Attribute"
        Me.columnField.Width = 80
        '
        'columnValue
        '
        Me.columnValue.Text = "Value"
        Me.columnValue.Width = 160
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Button1.Location = New System.Drawing.Point(4, 333)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(81, 24)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Nutrients"
        Me.ToolTip1.SetToolTip(Me.Button1, "Now click on map")
        Me.Button1.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(92, 333)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(82, 24)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Economics"
        Me.ToolTip1.SetToolTip(Me.Button2, "Now click on map")
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.AutomaticDelay = 200
        Me.ToolTip1.AutoPopDelay = 2000
        Me.ToolTip1.InitialDelay = 100
        Me.ToolTip1.ReshowDelay = 40
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(181, 333)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(82, 24)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Estuary"
        Me.ToolTip1.SetToolTip(Me.Button3, "Now click on map")
        Me.Button3.UseVisualStyleBackColor = True
        '
        'identifyDlg
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.ClientSize = New System.Drawing.Size(284, 390)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.listView1)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "identifyDlg"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 30)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Identify Model output"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
End Class
