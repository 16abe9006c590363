<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HyDrawPropertyGrid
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
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PanelSymbol = New System.Windows.Forms.Panel()
        Me.PanelDesignData = New System.Windows.Forms.Panel()
        Me.PanelModelData = New System.Windows.Forms.Panel()
        Me.PanelAccessories = New System.Windows.Forms.Panel()
        Me.PanelLinkedDocument = New System.Windows.Forms.Panel()
        Me.PanelLinkedCADFiles = New System.Windows.Forms.Panel()
        Me.PanelSystemAccessories = New System.Windows.Forms.Panel()
        Me.PanelNetList = New System.Windows.Forms.Panel()
        Me.PropSysAccessoriesGrid = New HyDrawSystem.Editproperties()
        Me.PropLinkedCADFiles = New HyDrawSystem.Editproperties()
        Me.PropLinkedDocument = New HyDrawSystem.Editproperties()
        Me.PropAccessoriesGrid = New HyDrawSystem.Editproperties()
        Me.PropModelDataGrid = New HyDrawSystem.Editproperties()
        Me.PropDesignReqrmentGrid = New HyDrawSystem.Editproperties()
        Me.PropSymbolGrid = New HyDrawSystem.Editproperties()
        Me.PropNetListGrid = New HyDrawSystem.Editproperties()
        Me.PropSysSubSystemGrid = New HyDrawSystem.Editproperties()
        Me.PanelSubSytem = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(324, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(4, 573)
        Me.Panel1.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(3, 573)
        Me.Panel2.TabIndex = 23
        '
        'PanelSymbol
        '
        Me.PanelSymbol.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelSymbol.Location = New System.Drawing.Point(3, 0)
        Me.PanelSymbol.Name = "PanelSymbol"
        Me.PanelSymbol.Size = New System.Drawing.Size(321, 4)
        Me.PanelSymbol.TabIndex = 24
        '
        'PanelDesignData
        '
        Me.PanelDesignData.BackColor = System.Drawing.SystemColors.Control
        Me.PanelDesignData.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelDesignData.Location = New System.Drawing.Point(3, 54)
        Me.PanelDesignData.Name = "PanelDesignData"
        Me.PanelDesignData.Size = New System.Drawing.Size(321, 10)
        Me.PanelDesignData.TabIndex = 27
        '
        'PanelModelData
        '
        Me.PanelModelData.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelModelData.Location = New System.Drawing.Point(3, 107)
        Me.PanelModelData.Name = "PanelModelData"
        Me.PanelModelData.Size = New System.Drawing.Size(321, 10)
        Me.PanelModelData.TabIndex = 29
        '
        'PanelAccessories
        '
        Me.PanelAccessories.BackColor = System.Drawing.SystemColors.Control
        Me.PanelAccessories.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelAccessories.Location = New System.Drawing.Point(3, 169)
        Me.PanelAccessories.Name = "PanelAccessories"
        Me.PanelAccessories.Size = New System.Drawing.Size(321, 10)
        Me.PanelAccessories.TabIndex = 31
        '
        'PanelLinkedDocument
        '
        Me.PanelLinkedDocument.BackColor = System.Drawing.SystemColors.Control
        Me.PanelLinkedDocument.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelLinkedDocument.Location = New System.Drawing.Point(3, 230)
        Me.PanelLinkedDocument.Name = "PanelLinkedDocument"
        Me.PanelLinkedDocument.Size = New System.Drawing.Size(321, 10)
        Me.PanelLinkedDocument.TabIndex = 33
        '
        'PanelLinkedCADFiles
        '
        Me.PanelLinkedCADFiles.BackColor = System.Drawing.SystemColors.Control
        Me.PanelLinkedCADFiles.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelLinkedCADFiles.Location = New System.Drawing.Point(3, 292)
        Me.PanelLinkedCADFiles.Name = "PanelLinkedCADFiles"
        Me.PanelLinkedCADFiles.Size = New System.Drawing.Size(321, 10)
        Me.PanelLinkedCADFiles.TabIndex = 38
        '
        'PanelSystemAccessories
        '
        Me.PanelSystemAccessories.BackColor = System.Drawing.SystemColors.Control
        Me.PanelSystemAccessories.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelSystemAccessories.Location = New System.Drawing.Point(3, 354)
        Me.PanelSystemAccessories.Name = "PanelSystemAccessories"
        Me.PanelSystemAccessories.Size = New System.Drawing.Size(321, 10)
        Me.PanelSystemAccessories.TabIndex = 40
        '
        'PanelNetList
        '
        Me.PanelNetList.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PanelNetList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelNetList.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelNetList.Location = New System.Drawing.Point(3, 429)
        Me.PanelNetList.Name = "PanelNetList"
        Me.PanelNetList.Size = New System.Drawing.Size(321, 10)
        Me.PanelNetList.TabIndex = 41
        '
        'PropSysAccessoriesGrid
        '
        Me.PropSysAccessoriesGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropSysAccessoriesGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropSysAccessoriesGrid.Caption = "System Accessories"
        Me.PropSysAccessoriesGrid.CaptionFontBold = True
        Me.PropSysAccessoriesGrid.DeleteButtonEnabled = True
        Me.PropSysAccessoriesGrid.DeleteButtonVisible = True
        Me.PropSysAccessoriesGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropSysAccessoriesGrid.ExpandCollapseButtonVisible = True
        Me.PropSysAccessoriesGrid.FetchButtonVisible = True
        Me.PropSysAccessoriesGrid.IncludeinPartListVisible = False
        Me.PropSysAccessoriesGrid.InitialColumnWidth = 150
        Me.PropSysAccessoriesGrid.Location = New System.Drawing.Point(3, 364)
        Me.PropSysAccessoriesGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropSysAccessoriesGrid.Name = "PropSysAccessoriesGrid"
        Me.PropSysAccessoriesGrid.NewButtonVisible = True
        Me.PropSysAccessoriesGrid.NoteButtonVisible = False
        Me.PropSysAccessoriesGrid.PropertyVisible = False
        Me.PropSysAccessoriesGrid.SaveButtonVisible = True
        Me.PropSysAccessoriesGrid.SelectedObject = Nothing
        Me.PropSysAccessoriesGrid.SelectedObjects = New Object(-1) {}
        Me.PropSysAccessoriesGrid.Size = New System.Drawing.Size(321, 65)
        Me.PropSysAccessoriesGrid.TabIndex = 37
        Me.PropSysAccessoriesGrid.Visible = False
        '
        'PropLinkedCADFiles
        '
        Me.PropLinkedCADFiles.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropLinkedCADFiles.BackColor = System.Drawing.SystemColors.Control
        Me.PropLinkedCADFiles.Caption = "CAD Files"
        Me.PropLinkedCADFiles.CaptionFontBold = True
        Me.PropLinkedCADFiles.DeleteButtonEnabled = True
        Me.PropLinkedCADFiles.DeleteButtonVisible = True
        Me.PropLinkedCADFiles.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropLinkedCADFiles.ExpandCollapseButtonVisible = True
        Me.PropLinkedCADFiles.FetchButtonVisible = True
        Me.PropLinkedCADFiles.IncludeinPartListVisible = False
        Me.PropLinkedCADFiles.InitialColumnWidth = 150
        Me.PropLinkedCADFiles.Location = New System.Drawing.Point(3, 302)
        Me.PropLinkedCADFiles.Margin = New System.Windows.Forms.Padding(4)
        Me.PropLinkedCADFiles.Name = "PropLinkedCADFiles"
        Me.PropLinkedCADFiles.NewButtonVisible = False
        Me.PropLinkedCADFiles.NoteButtonVisible = False
        Me.PropLinkedCADFiles.PropertyVisible = False
        Me.PropLinkedCADFiles.SaveButtonVisible = False
        Me.PropLinkedCADFiles.SelectedObject = Nothing
        Me.PropLinkedCADFiles.SelectedObjects = New Object(-1) {}
        Me.PropLinkedCADFiles.Size = New System.Drawing.Size(321, 52)
        Me.PropLinkedCADFiles.TabIndex = 39
        '
        'PropLinkedDocument
        '
        Me.PropLinkedDocument.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropLinkedDocument.BackColor = System.Drawing.SystemColors.Control
        Me.PropLinkedDocument.Caption = "Documents"
        Me.PropLinkedDocument.CaptionFontBold = True
        Me.PropLinkedDocument.DeleteButtonEnabled = True
        Me.PropLinkedDocument.DeleteButtonVisible = True
        Me.PropLinkedDocument.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropLinkedDocument.ExpandCollapseButtonVisible = True
        Me.PropLinkedDocument.FetchButtonVisible = True
        Me.PropLinkedDocument.IncludeinPartListVisible = False
        Me.PropLinkedDocument.InitialColumnWidth = 150
        Me.PropLinkedDocument.Location = New System.Drawing.Point(3, 240)
        Me.PropLinkedDocument.Margin = New System.Windows.Forms.Padding(4)
        Me.PropLinkedDocument.Name = "PropLinkedDocument"
        Me.PropLinkedDocument.NewButtonVisible = False
        Me.PropLinkedDocument.NoteButtonVisible = False
        Me.PropLinkedDocument.PropertyVisible = False
        Me.PropLinkedDocument.SaveButtonVisible = False
        Me.PropLinkedDocument.SelectedObject = Nothing
        Me.PropLinkedDocument.SelectedObjects = New Object(-1) {}
        Me.PropLinkedDocument.Size = New System.Drawing.Size(321, 52)
        Me.PropLinkedDocument.TabIndex = 34
        '
        'PropAccessoriesGrid
        '
        Me.PropAccessoriesGrid.AutoScroll = True
        Me.PropAccessoriesGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropAccessoriesGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropAccessoriesGrid.Caption = "Accessories"
        Me.PropAccessoriesGrid.CaptionFontBold = True
        Me.PropAccessoriesGrid.DeleteButtonEnabled = True
        Me.PropAccessoriesGrid.DeleteButtonVisible = True
        Me.PropAccessoriesGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropAccessoriesGrid.ExpandCollapseButtonVisible = True
        Me.PropAccessoriesGrid.FetchButtonVisible = True
        Me.PropAccessoriesGrid.IncludeinPartListVisible = False
        Me.PropAccessoriesGrid.InitialColumnWidth = 150
        Me.PropAccessoriesGrid.Location = New System.Drawing.Point(3, 179)
        Me.PropAccessoriesGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropAccessoriesGrid.Name = "PropAccessoriesGrid"
        Me.PropAccessoriesGrid.NewButtonVisible = True
        Me.PropAccessoriesGrid.NoteButtonVisible = False
        Me.PropAccessoriesGrid.PropertyVisible = False
        Me.PropAccessoriesGrid.SaveButtonVisible = True
        Me.PropAccessoriesGrid.SelectedObject = Nothing
        Me.PropAccessoriesGrid.SelectedObjects = New Object(-1) {}
        Me.PropAccessoriesGrid.Size = New System.Drawing.Size(321, 51)
        Me.PropAccessoriesGrid.TabIndex = 32
        '
        'PropModelDataGrid
        '
        Me.PropModelDataGrid.AutoScroll = True
        Me.PropModelDataGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropModelDataGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropModelDataGrid.Caption = "Model Data"
        Me.PropModelDataGrid.CaptionFontBold = True
        Me.PropModelDataGrid.DeleteButtonEnabled = True
        Me.PropModelDataGrid.DeleteButtonVisible = False
        Me.PropModelDataGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropModelDataGrid.ExpandCollapseButtonVisible = True
        Me.PropModelDataGrid.FetchButtonVisible = True
        Me.PropModelDataGrid.IncludeinPartListVisible = False
        Me.PropModelDataGrid.InitialColumnWidth = 150
        Me.PropModelDataGrid.Location = New System.Drawing.Point(3, 117)
        Me.PropModelDataGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropModelDataGrid.Name = "PropModelDataGrid"
        Me.PropModelDataGrid.NewButtonVisible = False
        Me.PropModelDataGrid.NoteButtonVisible = False
        Me.PropModelDataGrid.PropertyVisible = False
        Me.PropModelDataGrid.SaveButtonVisible = True
        Me.PropModelDataGrid.SelectedObject = Nothing
        Me.PropModelDataGrid.SelectedObjects = New Object(-1) {}
        Me.PropModelDataGrid.Size = New System.Drawing.Size(321, 52)
        Me.PropModelDataGrid.TabIndex = 30
        '
        'PropDesignReqrmentGrid
        '
        Me.PropDesignReqrmentGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropDesignReqrmentGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropDesignReqrmentGrid.Caption = "Design Requirements"
        Me.PropDesignReqrmentGrid.CaptionFontBold = True
        Me.PropDesignReqrmentGrid.DeleteButtonEnabled = True
        Me.PropDesignReqrmentGrid.DeleteButtonVisible = False
        Me.PropDesignReqrmentGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropDesignReqrmentGrid.ExpandCollapseButtonVisible = True
        Me.PropDesignReqrmentGrid.FetchButtonVisible = False
        Me.PropDesignReqrmentGrid.IncludeinPartListVisible = False
        Me.PropDesignReqrmentGrid.InitialColumnWidth = 150
        Me.PropDesignReqrmentGrid.Location = New System.Drawing.Point(3, 64)
        Me.PropDesignReqrmentGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropDesignReqrmentGrid.Name = "PropDesignReqrmentGrid"
        Me.PropDesignReqrmentGrid.NewButtonVisible = False
        Me.PropDesignReqrmentGrid.NoteButtonVisible = True
        Me.PropDesignReqrmentGrid.PropertyVisible = False
        Me.PropDesignReqrmentGrid.SaveButtonVisible = False
        Me.PropDesignReqrmentGrid.SelectedObject = Nothing
        Me.PropDesignReqrmentGrid.SelectedObjects = New Object(-1) {}
        Me.PropDesignReqrmentGrid.Size = New System.Drawing.Size(321, 43)
        Me.PropDesignReqrmentGrid.TabIndex = 28
        '
        'PropSymbolGrid
        '
        Me.PropSymbolGrid.AutoScroll = True
        Me.PropSymbolGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropSymbolGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropSymbolGrid.Caption = "Symbol "
        Me.PropSymbolGrid.CaptionFontBold = True
        Me.PropSymbolGrid.DeleteButtonEnabled = True
        Me.PropSymbolGrid.DeleteButtonVisible = False
        Me.PropSymbolGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropSymbolGrid.ExpandCollapseButtonVisible = True
        Me.PropSymbolGrid.FetchButtonVisible = False
        Me.PropSymbolGrid.IncludeinPartListVisible = True
        Me.PropSymbolGrid.InitialColumnWidth = 150
        Me.PropSymbolGrid.Location = New System.Drawing.Point(3, 4)
        Me.PropSymbolGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropSymbolGrid.Name = "PropSymbolGrid"
        Me.PropSymbolGrid.NewButtonVisible = False
        Me.PropSymbolGrid.NoteButtonVisible = False
        Me.PropSymbolGrid.PropertyVisible = False
        Me.PropSymbolGrid.SaveButtonVisible = False
        Me.PropSymbolGrid.SelectedObject = Nothing
        Me.PropSymbolGrid.SelectedObjects = New Object(-1) {}
        Me.PropSymbolGrid.Size = New System.Drawing.Size(321, 50)
        Me.PropSymbolGrid.TabIndex = 26
        '
        'PropNetListGrid
        '
        Me.PropNetListGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropNetListGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropNetListGrid.Caption = "Net Information"
        Me.PropNetListGrid.CaptionFontBold = True
        Me.PropNetListGrid.DeleteButtonEnabled = True
        Me.PropNetListGrid.DeleteButtonVisible = False
        Me.PropNetListGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropNetListGrid.ExpandCollapseButtonVisible = True
        Me.PropNetListGrid.FetchButtonVisible = False
        Me.PropNetListGrid.IncludeinPartListVisible = False
        Me.PropNetListGrid.InitialColumnWidth = 150
        Me.PropNetListGrid.Location = New System.Drawing.Point(3, 439)
        Me.PropNetListGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropNetListGrid.Name = "PropNetListGrid"
        Me.PropNetListGrid.NewButtonVisible = False
        Me.PropNetListGrid.NoteButtonVisible = False
        Me.PropNetListGrid.PropertyVisible = False
        Me.PropNetListGrid.SaveButtonVisible = False
        Me.PropNetListGrid.SelectedObject = Nothing
        Me.PropNetListGrid.SelectedObjects = New Object(-1) {}
        Me.PropNetListGrid.Size = New System.Drawing.Size(321, 58)
        Me.PropNetListGrid.TabIndex = 42
        Me.PropNetListGrid.Visible = False
        '
        'PropSysSubSystemGrid
        '
        Me.PropSysSubSystemGrid.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.PropSysSubSystemGrid.BackColor = System.Drawing.SystemColors.Control
        Me.PropSysSubSystemGrid.Caption = "Sub System"
        Me.PropSysSubSystemGrid.CaptionFontBold = True
        Me.PropSysSubSystemGrid.DeleteButtonEnabled = True
        Me.PropSysSubSystemGrid.DeleteButtonVisible = False
        Me.PropSysSubSystemGrid.Dock = System.Windows.Forms.DockStyle.Top
        Me.PropSysSubSystemGrid.ExpandCollapseButtonVisible = True
        Me.PropSysSubSystemGrid.FetchButtonVisible = False
        Me.PropSysSubSystemGrid.IncludeinPartListVisible = False
        Me.PropSysSubSystemGrid.InitialColumnWidth = 150
        Me.PropSysSubSystemGrid.Location = New System.Drawing.Point(3, 507)
        Me.PropSysSubSystemGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.PropSysSubSystemGrid.Name = "PropSysSubSystemGrid"
        Me.PropSysSubSystemGrid.NewButtonVisible = False
        Me.PropSysSubSystemGrid.NoteButtonVisible = False
        Me.PropSysSubSystemGrid.PropertyVisible = False
        Me.PropSysSubSystemGrid.SaveButtonVisible = False
        Me.PropSysSubSystemGrid.SelectedObject = Nothing
        Me.PropSysSubSystemGrid.SelectedObjects = New Object(-1) {}
        Me.PropSysSubSystemGrid.Size = New System.Drawing.Size(321, 58)
        Me.PropSysSubSystemGrid.TabIndex = 44
        Me.PropSysSubSystemGrid.Visible = False
        '
        'PanelSubSytem
        '
        Me.PanelSubSytem.BackColor = System.Drawing.SystemColors.Control
        Me.PanelSubSytem.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelSubSytem.Location = New System.Drawing.Point(3, 497)
        Me.PanelSubSytem.Name = "PanelSubSytem"
        Me.PanelSubSytem.Size = New System.Drawing.Size(321, 10)
        Me.PanelSubSytem.TabIndex = 45
        '
        'Panel1
        '
        Me.Panel1.AccessibleName = "Panel1"
        '
        'Panel2
        '
        Me.Panel2.AccessibleName = "Panel2"
        '
        'PanelSymbol
        '
        Me.PanelSymbol.AccessibleName = "PanelSymbol"
        '
        'PanelDesignData
        '
        Me.PanelDesignData.AccessibleName = "PanelDesignData"
        '
        'PanelModelData
        '
        Me.PanelModelData.AccessibleName = "PanelModelData"
        '
        'PanelAccessories
        '
        Me.PanelAccessories.AccessibleName = "PanelAccessories"
        '
        'PanelLinkedDocument
        '
        Me.PanelLinkedDocument.AccessibleName = "PanelLinkedDocument"
        '
        'PanelLinkedCADFiles
        '
        Me.PanelLinkedCADFiles.AccessibleName = "PanelLinkedCADFiles"
        '
        'PanelSystemAccessories
        '
        Me.PanelSystemAccessories.AccessibleName = "PanelSystemAccessories"
        '
        'PanelNetList
        '
        Me.PanelNetList.AccessibleName = "PanelNetList"
        '
        'PropSysAccessoriesGrid
        '
        Me.PropSysAccessoriesGrid.AccessibleName = "PropSysAccessoriesGrid"
        '
        'PropLinkedCADFiles
        '
        Me.PropLinkedCADFiles.AccessibleName = "PropLinkedCADFiles"
        '
        'PropLinkedDocument
        '
        Me.PropLinkedDocument.AccessibleName = "PropLinkedDocument"
        '
        'PropAccessoriesGrid
        '
        Me.PropAccessoriesGrid.AccessibleName = "PropAccessoriesGrid"
        '
        'PropModelDataGrid
        '
        Me.PropModelDataGrid.AccessibleName = "PropModelDataGrid"
        '
        'PropDesignReqrmentGrid
        '
        Me.PropDesignReqrmentGrid.AccessibleName = "PropDesignReqrmentGrid"
        '
        'PropSymbolGrid
        '
        Me.PropSymbolGrid.AccessibleName = "PropSymbolGrid"
        '
        'PropNetListGrid
        '
        Me.PropNetListGrid.AccessibleName = "PropNetListGrid"
        '
        'PropSysSubSystemGrid
        '
        Me.PropSysSubSystemGrid.AccessibleName = "PropSysSubSystemGrid"
        '
        'PanelSubSytem
        '
        Me.PanelSubSytem.AccessibleName = "PanelSubSytem"
        '
        'HyDrawPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.PropSysSubSystemGrid)
        Me.Controls.Add(Me.PanelSubSytem)
        Me.Controls.Add(Me.PropNetListGrid)
        Me.Controls.Add(Me.PanelNetList)
        Me.Controls.Add(Me.PropSysAccessoriesGrid)
        Me.Controls.Add(Me.PanelSystemAccessories)
        Me.Controls.Add(Me.PropLinkedCADFiles)
        Me.Controls.Add(Me.PanelLinkedCADFiles)
        Me.Controls.Add(Me.PropLinkedDocument)
        Me.Controls.Add(Me.PanelLinkedDocument)
        Me.Controls.Add(Me.PropAccessoriesGrid)
        Me.Controls.Add(Me.PanelAccessories)
        Me.Controls.Add(Me.PropModelDataGrid)
        Me.Controls.Add(Me.PanelModelData)
        Me.Controls.Add(Me.PropDesignReqrmentGrid)
        Me.Controls.Add(Me.PanelDesignData)
        Me.Controls.Add(Me.PropSymbolGrid)
        Me.Controls.Add(Me.PanelSymbol)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "HyDrawPropertyGrid"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(328, 573)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PanelSymbol As System.Windows.Forms.Panel
    Friend WithEvents PropSymbolGrid As HyDrawSystem.Editproperties
    Friend WithEvents PanelDesignData As System.Windows.Forms.Panel
    Friend WithEvents PropDesignReqrmentGrid As HyDrawSystem.Editproperties
    Friend WithEvents PanelModelData As System.Windows.Forms.Panel
    Friend WithEvents PropModelDataGrid As HyDrawSystem.Editproperties
    Friend WithEvents PanelAccessories As System.Windows.Forms.Panel
    Friend WithEvents PropAccessoriesGrid As HyDrawSystem.Editproperties
    Friend WithEvents PanelLinkedDocument As System.Windows.Forms.Panel
    Friend WithEvents PropLinkedDocument As HyDrawSystem.Editproperties
    Friend WithEvents PropSysAccessoriesGrid As HyDrawSystem.Editproperties
    Friend WithEvents PropLinkedCADFiles As HyDrawSystem.Editproperties
    Friend WithEvents PanelLinkedCADFiles As System.Windows.Forms.Panel
    Friend WithEvents PanelSystemAccessories As System.Windows.Forms.Panel
    Friend WithEvents PanelNetList As System.Windows.Forms.Panel
    Friend WithEvents PropNetListGrid As HyDrawSystem.Editproperties
    Friend WithEvents PropSysSubSystemGrid As HyDrawSystem.Editproperties
    Friend WithEvents PanelSubSytem As System.Windows.Forms.Panel

End Class
