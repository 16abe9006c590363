<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FetchPortFromLibrary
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.RadReturnLine = New System.Windows.Forms.RadioButton()
        Me.RadPressureLine = New System.Windows.Forms.RadioButton()
        Me.lblPressure = New System.Windows.Forms.Label()
        Me.txtPressure = New System.Windows.Forms.TextBox()
        Me.lblFlow = New System.Windows.Forms.Label()
        Me.TxtFlow = New System.Windows.Forms.TextBox()
        Me.ComboPortType = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboPortSize = New System.Windows.Forms.ComboBox()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblItemID = New System.Windows.Forms.Label()
        Me.txtItemID = New System.Windows.Forms.TextBox()
        Me.chkShowDialog = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.AccessibleName = "OK_Button"
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(135, 283)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 25)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.AccessibleName = "Cancel_Button"
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(218, 283)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 25)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'RadReturnLine
        '
        Me.RadReturnLine.AccessibleName = "RadReturnLine"
        Me.RadReturnLine.AutoSize = True
        Me.RadReturnLine.Location = New System.Drawing.Point(10, 32)
        Me.RadReturnLine.Name = "RadReturnLine"
        Me.RadReturnLine.Size = New System.Drawing.Size(97, 17)
        Me.RadReturnLine.TabIndex = 3
        Me.RadReturnLine.Text = "Return line port"
        Me.RadReturnLine.UseVisualStyleBackColor = True
        '
        'RadPressureLine
        '
        Me.RadPressureLine.AccessibleName = "RadPressureLine"
        Me.RadPressureLine.AutoSize = True
        Me.RadPressureLine.Checked = True
        Me.RadPressureLine.Location = New System.Drawing.Point(10, 9)
        Me.RadPressureLine.Name = "RadPressureLine"
        Me.RadPressureLine.Size = New System.Drawing.Size(106, 17)
        Me.RadPressureLine.TabIndex = 2
        Me.RadPressureLine.TabStop = True
        Me.RadPressureLine.Text = "Pressure line port"
        Me.RadPressureLine.UseVisualStyleBackColor = True
        '
        'lblPressure
        '
        Me.lblPressure.AccessibleName = "lblPressure"
        Me.lblPressure.AutoSize = True
        Me.lblPressure.Location = New System.Drawing.Point(6, 58)
        Me.lblPressure.Name = "lblPressure"
        Me.lblPressure.Size = New System.Drawing.Size(48, 13)
        Me.lblPressure.TabIndex = 9
        Me.lblPressure.Text = "Pressure"
        '
        'txtPressure
        '
        Me.txtPressure.AccessibleName = "txtPressure"
        Me.txtPressure.Location = New System.Drawing.Point(10, 75)
        Me.txtPressure.Name = "txtPressure"
        Me.txtPressure.Size = New System.Drawing.Size(120, 20)
        Me.txtPressure.TabIndex = 4
        '
        'lblFlow
        '
        Me.lblFlow.AccessibleName = "lblFlow"
        Me.lblFlow.AutoSize = True
        Me.lblFlow.Location = New System.Drawing.Point(160, 58)
        Me.lblFlow.Name = "lblFlow"
        Me.lblFlow.Size = New System.Drawing.Size(29, 13)
        Me.lblFlow.TabIndex = 10
        Me.lblFlow.Text = "Flow"
        '
        'TxtFlow
        '
        Me.TxtFlow.AccessibleName = "TxtFlow"
        Me.TxtFlow.Location = New System.Drawing.Point(163, 75)
        Me.TxtFlow.Name = "TxtFlow"
        Me.TxtFlow.Size = New System.Drawing.Size(120, 20)
        Me.TxtFlow.TabIndex = 5
        '
        'ComboPortType
        '
        Me.ComboPortType.AccessibleName = "ComboPortType"
        Me.ComboPortType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPortType.FormattingEnabled = true
        Me.ComboPortType.Location = New System.Drawing.Point(9, 118)
        Me.ComboPortType.Name = "ComboPortType"
        Me.ComboPortType.Size = New System.Drawing.Size(274, 21)
        Me.ComboPortType.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AccessibleName = "Label3"
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 101)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Port type"
        '
        'ComboPortSize
        '
        Me.ComboPortSize.AccessibleName = "ComboPortSize"
        Me.ComboPortSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPortSize.FormattingEnabled = true
        Me.ComboPortSize.Location = New System.Drawing.Point(9, 162)
        Me.ComboPortSize.Name = "ComboPortSize"
        Me.ComboPortSize.Size = New System.Drawing.Size(274, 21)
        Me.ComboPortSize.TabIndex = 7
        '
        'txtDescription
        '
        Me.txtDescription.AccessibleName = "txtDescription"
        Me.txtDescription.Enabled = false
        Me.txtDescription.Location = New System.Drawing.Point(9, 205)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(274, 20)
        Me.txtDescription.TabIndex = 8
        '
        'Label4
        '
        Me.Label4.AccessibleName = "Label4"
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 145)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Port size"
        '
        'Label5
        '
        Me.Label5.AccessibleName = "Label5"
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 188)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Description"
        '
        'lblItemID
        '
        Me.lblItemID.AccessibleName = "lblItemID"
        Me.lblItemID.AutoSize = True
        Me.lblItemID.Location = New System.Drawing.Point(6, 228)
        Me.lblItemID.Name = "lblItemID"
        Me.lblItemID.Size = New System.Drawing.Size(41, 13)
        Me.lblItemID.TabIndex = 14
        Me.lblItemID.Text = "Item ID"
        '
        'txtItemID
        '
        Me.txtItemID.AccessibleName = "txtItemID"
        Me.txtItemID.Location = New System.Drawing.Point(9, 245)
        Me.txtItemID.Name = "txtItemID"
        Me.txtItemID.Size = New System.Drawing.Size(121, 20)
        Me.txtItemID.TabIndex = 15
        '
        'chkShowDialog
        '
        Me.chkShowDialog.AccessibleName = "chkShowDialog"
        Me.chkShowDialog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkShowDialog.Location = New System.Drawing.Point(136, 240)
        Me.chkShowDialog.Name = "chkShowDialog"
        Me.chkShowDialog.Size = New System.Drawing.Size(156, 30)
        Me.chkShowDialog.TabIndex = 16
        Me.chkShowDialog.Text = "Don't show again"
        Me.chkShowDialog.UseVisualStyleBackColor = True
        '
        'FetchPortFromLibrary
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96!, 96!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(300, 312)
        Me.Controls.Add(Me.chkShowDialog)
        Me.Controls.Add(Me.txtItemID)
        Me.Controls.Add(Me.lblItemID)
        Me.Controls.Add(Me.ComboPortSize)
        Me.Controls.Add(Me.ComboPortType)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.TxtFlow)
        Me.Controls.Add(Me.txtPressure)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblFlow)
        Me.Controls.Add(Me.lblPressure)
        Me.Controls.Add(Me.RadReturnLine)
        Me.Controls.Add(Me.RadPressureLine)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Cancel_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.Name = "FetchPortFromLibrary"
        Me.ShowIcon = false
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Fetch Port from Library"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents RadReturnLine As System.Windows.Forms.RadioButton
    Friend WithEvents RadPressureLine As System.Windows.Forms.RadioButton
    Friend WithEvents lblPressure As System.Windows.Forms.Label
    Friend WithEvents txtPressure As System.Windows.Forms.TextBox
    Friend WithEvents lblFlow As System.Windows.Forms.Label
    Friend WithEvents TxtFlow As System.Windows.Forms.TextBox
    Friend WithEvents ComboPortType As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ComboPortSize As System.Windows.Forms.ComboBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblItemID As System.Windows.Forms.Label
    Friend WithEvents txtItemID As System.Windows.Forms.TextBox
    Friend WithEvents chkShowDialog As System.Windows.Forms.CheckBox

End Class
