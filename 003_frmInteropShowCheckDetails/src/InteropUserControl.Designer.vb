Partial Class InteropUserControl
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    Friend WithEvents labC As System.Windows.Forms.Label
    Friend WithEvents cboClassFilter As System.Windows.Forms.ComboBox
    Friend WithEvents DataGridViewer As System.Windows.Forms.DataGridView
    Friend WithEvents cboCategoryFilter As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboDeptFilter As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents labSummary As System.Windows.Forms.Label
    Friend WithEvents butExport As System.Windows.Forms.Button
    Friend WithEvents SFD As System.Windows.Forms.SaveFileDialog

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.labC = New System.Windows.Forms.Label()
        Me.cboClassFilter = New System.Windows.Forms.ComboBox()
        Me.DataGridViewer = New System.Windows.Forms.DataGridView()
        Me.cboCategoryFilter = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboDeptFilter = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.labSummary = New System.Windows.Forms.Label()
        Me.butExport = New System.Windows.Forms.Button()
        Me.SFD = New System.Windows.Forms.SaveFileDialog()
        CType(Me.DataGridViewer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labC
        '
        Me.labC.AutoSize = True
        Me.labC.Location = New System.Drawing.Point(26, 15)
        Me.labC.Name = "labC"
        Me.labC.Size = New System.Drawing.Size(57, 13)
        Me.labC.TabIndex = 0
        Me.labC.Text = "Class Filter"
        '
        'cboClassFilter
        '
        Me.cboClassFilter.FormattingEnabled = True
        Me.cboClassFilter.Location = New System.Drawing.Point(138, 12)
        Me.cboClassFilter.Name = "cboClassFilter"
        Me.cboClassFilter.Size = New System.Drawing.Size(263, 21)
        Me.cboClassFilter.TabIndex = 1
        '
        'DataGridViewer
        '
        Me.DataGridViewer.AllowUserToAddRows = False
        Me.DataGridViewer.AllowUserToDeleteRows = False
        Me.DataGridViewer.AllowUserToOrderColumns = True
        Me.DataGridViewer.AllowUserToResizeRows = False
        Me.DataGridViewer.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewer.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewer.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewer.DefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewer.Location = New System.Drawing.Point(29, 122)
        Me.DataGridViewer.MultiSelect = False
        Me.DataGridViewer.Name = "DataGridViewer"
        Me.DataGridViewer.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridViewer.Size = New System.Drawing.Size(698, 318)
        Me.DataGridViewer.TabIndex = 3
        '
        'cboCategoryFilter
        '
        Me.cboCategoryFilter.FormattingEnabled = True
        Me.cboCategoryFilter.Location = New System.Drawing.Point(138, 40)
        Me.cboCategoryFilter.Name = "cboCategoryFilter"
        Me.cboCategoryFilter.Size = New System.Drawing.Size(263, 21)
        Me.cboCategoryFilter.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(26, 69)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(87, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Department Filter"
        '
        'cboDeptFilter
        '
        Me.cboDeptFilter.FormattingEnabled = True
        Me.cboDeptFilter.Location = New System.Drawing.Point(138, 66)
        Me.cboDeptFilter.Name = "cboDeptFilter"
        Me.cboDeptFilter.Size = New System.Drawing.Size(263, 21)
        Me.cboDeptFilter.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(26, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Category Filter"
        '
        'labSummary
        '
        Me.labSummary.AutoSize = True
        Me.labSummary.Location = New System.Drawing.Point(26, 97)
        Me.labSummary.Name = "labSummary"
        Me.labSummary.Size = New System.Drawing.Size(47, 13)
        Me.labSummary.TabIndex = 8
        Me.labSummary.Text = "Records"
        '
        'butExport
        '
        Me.butExport.Location = New System.Drawing.Point(635, 15)
        Me.butExport.Name = "butExport"
        Me.butExport.Size = New System.Drawing.Size(92, 28)
        Me.butExport.TabIndex = 9
        Me.butExport.Text = "Export"
        Me.butExport.UseVisualStyleBackColor = True
        '
        'InteropUserControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.butExport)
        Me.Controls.Add(Me.labSummary)
        Me.Controls.Add(Me.cboDeptFilter)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboCategoryFilter)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.DataGridViewer)
        Me.Controls.Add(Me.cboClassFilter)
        Me.Controls.Add(Me.labC)
        Me.Name = "InteropUserControl"
        Me.Size = New System.Drawing.Size(746, 460)
        CType(Me.DataGridViewer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
