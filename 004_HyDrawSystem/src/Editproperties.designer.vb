<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Editproperties
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Editproperties))
        Me.PropSplContainer = New System.Windows.Forms.SplitContainer()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.ChkPlugPort = New System.Windows.Forms.CheckBox()
        Me.BtnEditData = New System.Windows.Forms.Button()
        Me.ChkIncludePartList = New System.Windows.Forms.CheckBox()
        Me.lblCatagory = New System.Windows.Forms.Label()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.NewButton = New System.Windows.Forms.Button()
        Me.NoteButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.FetchButton = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ExColButton = New System.Windows.Forms.Button()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.PropSplContainer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PropSplContainer.Panel1.SuspendLayout()
        Me.PropSplContainer.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'PropSplContainer
        '
        Me.PropSplContainer.AccessibleName = "PropSplContainer"
        Me.PropSplContainer.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.PropSplContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropSplContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.PropSplContainer.IsSplitterFixed = True
        Me.PropSplContainer.Location = New System.Drawing.Point(0, 0)
        Me.PropSplContainer.Margin = New System.Windows.Forms.Padding(0)
        Me.PropSplContainer.Name = "PropSplContainer"
        Me.PropSplContainer.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'PropSplContainer.Panel1
        '
        Me.PropSplContainer.Panel1.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.PropSplContainer.Panel1.Controls.Add(Me.Panel2)
        Me.PropSplContainer.Panel1.Controls.Add(Me.Panel1)
        Me.PropSplContainer.Panel1.Controls.Add(Me.ExColButton)
        Me.PropSplContainer.Panel1MinSize = 20
        '
        'PropSplContainer.Panel2
        '
        Me.PropSplContainer.Panel2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.PropSplContainer.Panel2MinSize = 0
        Me.PropSplContainer.Size = New System.Drawing.Size(512, 75)
        Me.PropSplContainer.SplitterDistance = 25
        Me.PropSplContainer.SplitterWidth = 1
        Me.PropSplContainer.TabIndex = 9
        '
        'Panel2
        '
        Me.Panel2.AccessibleName = "Panel2"
        Me.Panel2.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.Panel2.Controls.Add(Me.ChkPlugPort)
        Me.Panel2.Controls.Add(Me.BtnEditData)
        Me.Panel2.Controls.Add(Me.ChkIncludePartList)
        Me.Panel2.Controls.Add(Me.lblCatagory)
        Me.Panel2.Controls.Add(Me.DeleteButton)
        Me.Panel2.Controls.Add(Me.NewButton)
        Me.Panel2.Controls.Add(Me.NoteButton)
        Me.Panel2.Controls.Add(Me.SaveButton)
        Me.Panel2.Controls.Add(Me.FetchButton)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(485, 25)
        Me.Panel2.TabIndex = 17
        '
        'ChkPlugPort
        '
        Me.ChkPlugPort.AccessibleName = "ChkPlugPort"
        Me.ChkPlugPort.AutoSize = True
        Me.ChkPlugPort.Dock = System.Windows.Forms.DockStyle.Right
        Me.ChkPlugPort.Location = New System.Drawing.Point(138, 0)
        Me.ChkPlugPort.Name = "ChkPlugPort"
        Me.ChkPlugPort.Size = New System.Drawing.Size(69, 25)
        Me.ChkPlugPort.TabIndex = 28
        Me.ChkPlugPort.Text = "Plug Port"
        Me.ChkPlugPort.UseVisualStyleBackColor = True
        Me.ChkPlugPort.Visible = False
        '
        'BtnEditData
        '
        Me.BtnEditData.AccessibleName = "BtnEditData"
        Me.BtnEditData.Dock = System.Windows.Forms.DockStyle.Right
        Me.BtnEditData.FlatAppearance.BorderSize = 0
        Me.BtnEditData.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.BtnEditData.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnEditData.Image = My.Resources.Resources.EditPortParameter
        Me.BtnEditData.Location = New System.Drawing.Point(207, 0)
        Me.BtnEditData.Name = "BtnEditData"
        Me.BtnEditData.Size = New System.Drawing.Size(20, 25)
        Me.BtnEditData.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.BtnEditData, "Edit port operating parameters")
        Me.BtnEditData.UseVisualStyleBackColor = True
        Me.BtnEditData.Visible = False
        '
        'ChkIncludePartList
        '
        Me.ChkIncludePartList.AccessibleName = "ChkIncludePartList"
        Me.ChkIncludePartList.AutoSize = True
        Me.ChkIncludePartList.Dock = System.Windows.Forms.DockStyle.Right
        Me.ChkIncludePartList.Location = New System.Drawing.Point(227, 0)
        Me.ChkIncludePartList.Name = "ChkIncludePartList"
        Me.ChkIncludePartList.Size = New System.Drawing.Size(133, 25)
        Me.ChkIncludePartList.TabIndex = 23
        Me.ChkIncludePartList.Text = "Exclude from Parts List"
        Me.ChkIncludePartList.UseVisualStyleBackColor = True
        Me.ChkIncludePartList.Visible = False
        '
        'lblCatagory
        '
        Me.lblCatagory.AccessibleName = "lblCatagory"
        Me.lblCatagory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCatagory.AutoSize = True
        Me.lblCatagory.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCatagory.Location = New System.Drawing.Point(3, 4)
        Me.lblCatagory.Name = "lblCatagory"
        Me.lblCatagory.Size = New System.Drawing.Size(50, 13)
        Me.lblCatagory.TabIndex = 22
        Me.lblCatagory.Text = "Caption"
        '
        'DeleteButton
        '
        Me.DeleteButton.AccessibleName = "DeleteButton"
        Me.DeleteButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.DeleteButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.DeleteButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.DeleteButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteButton.Image = My.Resources.Resources.DeleteSmall
        Me.DeleteButton.Location = New System.Drawing.Point(360, 0)
        Me.DeleteButton.Name = "DeleteButton"
        Me.DeleteButton.Size = New System.Drawing.Size(25, 25)
        Me.DeleteButton.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.DeleteButton, "Delete selected item")
        Me.DeleteButton.UseVisualStyleBackColor = True
        Me.DeleteButton.Visible = False
        '
        'NewButton
        '
        Me.NewButton.AccessibleName = "NewButton"
        Me.NewButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.NewButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.NewButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.NewButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NewButton.Image = My.Resources.Resources._New
        Me.NewButton.Location = New System.Drawing.Point(385, 0)
        Me.NewButton.Name = "NewButton"
        Me.NewButton.Size = New System.Drawing.Size(25, 25)
        Me.NewButton.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.NewButton, "Add new")
        Me.NewButton.UseVisualStyleBackColor = True
        Me.NewButton.Visible = False
        '
        'NoteButton
        '
        Me.NoteButton.AccessibleName = "NoteButton"
        Me.NoteButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.NoteButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.NoteButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.NoteButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.NoteButton.Image = My.Resources.Resources.Edit_Design_Note_16_n_p
        Me.NoteButton.Location = New System.Drawing.Point(410, 0)
        Me.NoteButton.Name = "NoteButton"
        Me.NoteButton.Size = New System.Drawing.Size(25, 25)
        Me.NoteButton.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.NoteButton, "Edit design note")
        Me.NoteButton.UseVisualStyleBackColor = True
        Me.NoteButton.Visible = False
        '
        'SaveButton
        '
        Me.SaveButton.AccessibleName = "SaveButton"
        Me.SaveButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.SaveButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.SaveButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.SaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SaveButton.Image = My.Resources.Resources.Save
        Me.SaveButton.Location = New System.Drawing.Point(435, 0)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(25, 25)
        Me.SaveButton.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.SaveButton, "Save to library")
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'FetchButton
        '
        Me.FetchButton.AccessibleName = "FetchButton"
        Me.FetchButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.FetchButton.FlatAppearance.BorderColor = System.Drawing.SystemColors.InactiveBorder
        Me.FetchButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.FetchButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FetchButton.Image = My.Resources.Resources.FetchFromLibrary
        Me.FetchButton.Location = New System.Drawing.Point(460, 0)
        Me.FetchButton.Name = "FetchButton"
        Me.FetchButton.Size = New System.Drawing.Size(25, 25)
        Me.FetchButton.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.FetchButton, "Select from library")
        Me.FetchButton.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.AccessibleName = "Panel1"
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(485, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(10, 25)
        Me.Panel1.TabIndex = 16
        '
        'ExColButton
        '
        Me.ExColButton.AccessibleName = "ExColButton"
        Me.ExColButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.ExColButton.FlatAppearance.BorderSize = 0
        Me.ExColButton.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.InactiveBorder
        Me.ExColButton.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.InactiveBorder
        Me.ExColButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ExColButton.ImageIndex = 1
        Me.ExColButton.ImageList = Me.ImageList1
        Me.ExColButton.Location = New System.Drawing.Point(495, 0)
        Me.ExColButton.Name = "ExColButton"
        Me.ExColButton.Size = New System.Drawing.Size(17, 25)
        Me.ExColButton.TabIndex = 14
        Me.ExColButton.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "ExpandN.ico")
        Me.ImageList1.Images.SetKeyName(1, "ColapseN.ico")
        '
        'Editproperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.PropSplContainer)
        Me.Name = "Editproperties"
        Me.Size = New System.Drawing.Size(512, 75)
        Me.PropSplContainer.Panel1.ResumeLayout(False)
        CType(Me.PropSplContainer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PropSplContainer.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PropSplContainer As SplitContainer
    Friend WithEvents ExColButton As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Panel2 As Panel
    Friend WithEvents SaveButton As Button
    Friend WithEvents FetchButton As Button
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents NewButton As Button
    Friend WithEvents DeleteButton As Button
    Friend WithEvents NoteButton As Button
    Friend WithEvents lblCatagory As Label
    Friend WithEvents ChkIncludePartList As CheckBox
    Friend WithEvents BtnEditData As System.Windows.Forms.Button
    Friend WithEvents ChkPlugPort As CheckBox
End Class
