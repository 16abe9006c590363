<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FetchFromERP
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ButtUpdate = New System.Windows.Forms.Button()
        Me.ButtUpdateAll = New System.Windows.Forms.Button()
        Me.ButtCancel = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.dgvModelERPData = New System.Windows.Forms.DataGridView()
        CType(Me.dgvModelERPData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtUpdate
        '
        Me.ButtUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtUpdate.Enabled = False
        Me.ButtUpdate.Location = New System.Drawing.Point(311, 428)
        Me.ButtUpdate.Name = "ButtUpdate"
        Me.ButtUpdate.Size = New System.Drawing.Size(80, 25)
        Me.ButtUpdate.TabIndex = 3
        Me.ButtUpdate.Text = "Update"
        Me.ButtUpdate.UseVisualStyleBackColor = True
        '
        'ButtUpdateAll
        '
        Me.ButtUpdateAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtUpdateAll.Enabled = False
        Me.ButtUpdateAll.Location = New System.Drawing.Point(397, 428)
        Me.ButtUpdateAll.Name = "ButtUpdateAll"
        Me.ButtUpdateAll.Size = New System.Drawing.Size(95, 25)
        Me.ButtUpdateAll.TabIndex = 4
        Me.ButtUpdateAll.Text = "Update All"
        Me.ButtUpdateAll.UseVisualStyleBackColor = True
        '
        'ButtCancel
        '
        Me.ButtCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtCancel.Location = New System.Drawing.Point(497, 428)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(80, 25)
        Me.ButtCancel.TabIndex = 5
        Me.ButtCancel.Text = "Cancel"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Navy
        Me.lblStatus.Location = New System.Drawing.Point(8, 431)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(255, 30)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "Populating Properties..."
        Me.lblStatus.Visible = False
        '
        'dgvModelERPData
        '
        Me.dgvModelERPData.AllowUserToAddRows = False
        Me.dgvModelERPData.AllowUserToDeleteRows = False
        Me.dgvModelERPData.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Beige
        Me.dgvModelERPData.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.dgvModelERPData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvModelERPData.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvModelERPData.BackgroundColor = System.Drawing.SystemColors.Window
        Me.dgvModelERPData.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dgvModelERPData.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvModelERPData.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.dgvModelERPData.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvModelERPData.DefaultCellStyle = DataGridViewCellStyle6
        Me.dgvModelERPData.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvModelERPData.Location = New System.Drawing.Point(5, 5)
        Me.dgvModelERPData.MultiSelect = False
        Me.dgvModelERPData.Name = "dgvModelERPData"
        Me.dgvModelERPData.ReadOnly = True
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvModelERPData.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.dgvModelERPData.RowHeadersVisible = False
        Me.dgvModelERPData.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvModelERPData.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvModelERPData.ShowCellErrors = False
        Me.dgvModelERPData.ShowEditingIcon = False
        Me.dgvModelERPData.ShowRowErrors = False
        Me.dgvModelERPData.Size = New System.Drawing.Size(574, 416)
        Me.dgvModelERPData.TabIndex = 124
        '
        'ButtUpdate
        '
        Me.ButtUpdate.AccessibleName = "ButtUpdate"
        '
        'ButtUpdateAll
        '
        Me.ButtUpdateAll.AccessibleName = "ButtUpdateAll"
        '
        'ButtCancel
        '
        Me.ButtCancel.AccessibleName = "ButtCancel"
        '
        'lblStatus
        '
        Me.lblStatus.AccessibleName = "lblStatus"
        '
        'dgvModelERPData
        '
        Me.dgvModelERPData.AccessibleName = "dgvModelERPData"
        '
        'FetchFromERP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(584, 462)
        Me.Controls.Add(Me.dgvModelERPData)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.ButtCancel)
        Me.Controls.Add(Me.ButtUpdateAll)
        Me.Controls.Add(Me.ButtUpdate)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FetchFromERP"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update From Excel"
        CType(Me.dgvModelERPData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtUpdate As System.Windows.Forms.Button
    Friend WithEvents ButtUpdateAll As System.Windows.Forms.Button
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents dgvModelERPData As System.Windows.Forms.DataGridView

End Class
