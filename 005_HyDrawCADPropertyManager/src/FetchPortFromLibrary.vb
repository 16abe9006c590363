Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices  
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System
Imports System.Text
Public Class FetchPortFromLibrary
    ''' <summary>
    ''' True when the entity constructor is used: OK then saves ModelData and DesignData onto
    ''' mvrEntity through SymbolProperty. False when the property-grid constructor is used: OK then
    ''' rebinds OpropGrid to oPort.
    ''' </summary>
    Private SaveDataToShape As Boolean = False
    Private oPort As HyDrawSystem.Port
    ''' <summary>
    ''' Declared as Object, so the SelectedObject assignment in OK_Button_Click is resolved late, at
    ''' run time, on whatever grid the caller passed in.
    ''' </summary>
    Private OpropGrid As Object
    Private oDocument As Document
    Private mvrEntity As Entity
    Private CurntUnitType As HyDrawSystem.Utilities.EnumUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial
    ''' <summary>
    ''' Shared across all instances. SetResourceManager must run before either constructor, because
    ''' both call resManager while building the form.
    ''' </summary>
    Private Shared resManager As VestLocalization.ResManager

    ''' <summary>
    ''' Stores the localisation manager that every instance uses for control captions, the title,
    ''' the yes/no values and the message-box text.
    ''' </summary>
    Public Shared Sub SetResourceManager(ByVal oResourceManager As VestLocalization.ResManager)
        resManager = oResourceManager
    End Sub

    ''' <summary>
    ''' Constructor for an inserted drawing symbol. It keeps the entity and the active document,
    ''' which OK and the "don't show again" box use later. It also shows the Item ID and checkbox
    ''' controls that the grid variant hides.
    ''' </summary>
    Public Sub New(ByRef Port As HyDrawSystem.Port, ByVal oEntity As Entity, UnitType As HyDrawCAD2020_Utility.Settings.EnumUnitType)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        CurntUnitType = UnitType
        oPort = Port
        mvrEntity = oEntity
        SaveDataToShape = True
        ' Overrides the height set by the designer. The lower controls anchored to the bottom move
        ' with it.
        Me.Height = 280
        lblItemID.Visible = True
        txtItemID.Visible = True
        chkShowDialog.Visible = True
        oDocument = Application.DocumentManager.MdiActiveDocument
        Dim tempText As String = Me.Text
        resManager.UpdateFromResourceFile(Me.Controls, tempText)
        Me.Text = tempText
        ' The title from the resource file is replaced here, so the dialog caption always comes
        ' from the "ConfigureExternalPort" string.
        Me.Text = resManager.GetString("ConfigureExternalPort")
        IsIntialize = True
    End Sub

    ''' <summary>
    ''' Constructor used from a property grid. Nothing is written to a drawing entity, and oDocument
    ''' stays unset, so the checkbox handler that needs it is kept out of reach by hiding the
    ''' checkbox.
    ''' </summary>
    Public Sub New(ByRef Port As HyDrawSystem.Port, ByRef PropertyGrid As Object, UnitType As HyDrawCAD2020_Utility.Settings.EnumUnitType)

        ' This call is required by the designer.
        InitializeComponent()
        CurntUnitType = UnitType
        oPort = Port
        OpropGrid = PropertyGrid
        SaveDataToShape = False
        ' Chooses a taller form at 120 DPI than at other settings. Any DPI other than 120 gets
        ' 300.
        Dim gfx As Graphics = Me.CreateGraphics()
        If (gfx.DpiX = 120) Then
            Me.Height = 380
        Else
            Me.Height = 300
        End If
        lblItemID.Visible = False
        txtItemID.Visible = False
        chkShowDialog.Visible = False
        Dim tempText As String = Me.Text
        resManager.UpdateFromResourceFile(Me.Controls, tempText)
        Me.Text = tempText
        Me.Text = resManager.GetString("ConfigureExternalPort")
        ' Until IsIntialize is True, PortDataRefresh returns at once.
        IsIntialize = True
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Refresh gate read by PortDataRefresh.
    ''' </summary>
    Dim IsIntialize As Boolean = False
    ''' <summary>
    ''' Stays False for the whole of Load. Setting ComboPortType.Text inside PopulatePortTypeList
    ''' can raise SelectedIndexChanged, and this flag stops that handler from running a second
    ''' refresh before loading finishes.
    ''' </summary>
    Dim IsLoad As Boolean = False
    ''' <summary>
    ''' Rebuilt on every refresh. Its 1-based Index is the cursor that Description and the other
    ''' rating properties read from. Entry i matches ComboPortSize item i-1.
    ''' </summary>
    Private oPortSizeList As CPortSizeList = Nothing
    ''' <summary>
    ''' Order matters here. The type list and first refresh run before the design pressure and flow
    ''' are copied into the text boxes, so a second refresh at the end re-filters sizes using those
    ''' values.
    ''' </summary>
    Private Sub FetchPortFromLibrary_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PopulatePortTypeList()

        Try
            If ComboPortType.Text <> String.Empty Then
                ' Falls back to the last size saved by OK only when a type is chosen but no size
                ' got selected. Errors from the assignment are swallowed.
                If ComboPortSize.Text = String.Empty Then ComboPortSize.Text = My.Settings.LastUsedPortSize
            End If
        Catch ex As Exception
        End Try

        If oPort.DesignData.PropertyExists("DesignFlow") Then
            TxtFlow.Text = oPort.DesignData.Item("DesignFlow").Value
        End If
        If oPort.DesignData.PropertyExists("DesignPressure") Then
            txtPressure.Text = oPort.DesignData.Item("DesignPressure").Value
        End If

        Dim oUnits As HyDrawCAD2020_Utility.HyDrawUnits
        oUnits = New HyDrawCAD2020_Utility.HyDrawUnits(Application.DocumentManager.MdiActiveDocument, False)

        Dim StrLenUnitName As String
        Dim StrVelUnitName As String
        Dim StrPressureUnit As String
        Dim StrFlowUnit As String

        ' Picks the imperial or metric primary unit for each category, based on the unit type
        ' given to the constructor.
        If CurntUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial Then
            StrPressureUnit = oUnits.Categories.UnitByInternalName("Pressure").PrimaryUnitImperial
            StrFlowUnit = oUnits.Categories.UnitByInternalName("Flow").PrimaryUnitImperial
        Else
            StrPressureUnit = oUnits.Categories.UnitByInternalName("Pressure").PrimaryUnitMetric
            StrFlowUnit = oUnits.Categories.UnitByInternalName("Flow").PrimaryUnitMetric
        End If
        ' If a unit lookup throws, the names stay unassigned and the labels get empty braces.
        Try
            StrLenUnitName = oUnits.Categories.UnitByInternalName("Pressure").UnitByInternalName(StrPressureUnit).DisplayName
            StrVelUnitName = oUnits.Categories.UnitByInternalName("Flow").UnitByInternalName(StrFlowUnit).DisplayName
        Catch ex As Exception

        End Try
        ' Appends the unit display name in braces. For example "Pressure" becomes "Pressure {X}",
        ' where X is the name looked up above.
        lblPressure.Text = lblPressure.Text & " {" & StrLenUnitName & "}"
        lblFlow.Text = lblFlow.Text & " {" & StrVelUnitName & "}"

        ' Runs only when design data put a value in at least one box. This repeats the refresh
        ' from PopulatePortTypeList with the real inputs.
        If txtPressure.Text.Trim <> String.Empty Or TxtFlow.Text.Trim <> String.Empty Then PortDataRefresh()
        IsLoad = True
    End Sub

    ''' <summary>
    ''' The designer gives this button DialogResult.OK, so the form closes whether or not anything
    ''' is saved. Nothing is written when no size is selected.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If ComboPortSize.Text <> String.Empty Then
            ' Each property is written only if it already exists on the port. The ratings come
            ' from the oPortSizeList entry at the current Index.
            If oPort.ModelData.PropertyExists("Description") Then
                oPort.ModelData.Item("Description").Value = txtDescription.Text
            End If
            If oPort.DesignData.PropertyExists("DesignFlow") Then
                oPort.DesignData.Item("DesignFlow").Value = TxtFlow.Text
            End If
            If oPort.DesignData.PropertyExists("DesignPressure") Then
                oPort.DesignData.Item("DesignPressure").Value = txtPressure.Text
            End If
            If oPort.ModelData.PropertyExists("RatedPressure") Then
                oPort.ModelData.Item("RatedPressure").Value = oPortSizeList.MaxPressurePSI
            End If
            If oPort.ModelData.PropertyExists("PressureLineMaxFlow") Then
                oPort.ModelData.Item("PressureLineMaxFlow").Value = oPortSizeList.PressureMaxFlowGPM
            End If
            If oPort.ModelData.PropertyExists("ReturnLineMaxFlow") Then
                oPort.ModelData.Item("ReturnLineMaxFlow").Value = oPortSizeList.ReturnMaxFlowGPM
            End If
            If oPort.ModelData.PropertyExists("CavityName") Then
                oPort.ModelData.Item("CavityName").Value = oPortSizeList.CavityFootprintName
            End If
            If oPort.ModelData.PropertyExists("PortSize") Then
                oPort.ModelData.Item("PortSize").Value = oPortSizeList.PortSize
                ' The last size and type are remembered for the next dialog, which uses them when
                ' the port has no type or the size text is empty. They persist at the
                ' My.Settings.Save call below.
                My.Settings.LastUsedPortSize = oPortSizeList.PortSize
            End If
            If oPort.ModelData.PropertyExists("PortType") Then
                oPort.ModelData.Item("PortType").Value = oPortSizeList.PortType
                My.Settings.LastUsedPortType = oPortSizeList.PortType
            End If
            If oPort.ModelData.PropertyExists("Mounting") Then
                oPort.ModelData.Item("Mounting").Value = oPortSizeList.Mounting
            End If
            If oPort.ModelData.PropertyExists("NominalID") Then
                oPort.ModelData.Item("NominalID").Value = oPortSizeList.NominalID
            End If
            If oPort.ModelData.PropertyExists("WithOring") Then
                ' Boolean library flags are stored as localised yes/no text, not as True/False.
                If (oPortSizeList.WithOring) Then
                    oPort.ModelData.Item("WithOring").Value = resManager.GetString("PromptDoptionYes")
                Else
                    oPort.ModelData.Item("WithOring").Value = resManager.GetString("PromptDoptionNo")
                End If

            End If
            If oPort.ModelData.PropertyExists("WithThroughBoltHoles") Then
                If (oPortSizeList.WithThroughBoltHoles) Then
                    oPort.ModelData.Item("WithThroughBoltHoles").Value = resManager.GetString("PromptDoptionYes")
                Else
                    oPort.ModelData.Item("WithThroughBoltHoles").Value = resManager.GetString("PromptDoptionNo")
                End If

            End If
            ' The destination depends on which constructor built the form. See SaveDataToShape.
            If SaveDataToShape Then
                Dim SProp As HyDrawCAD_InsertSymbol.SymbolProperty
                SProp = New HyDrawCAD_InsertSymbol.SymbolProperty(oDocument)
                SProp.SaveSymbolProperties(mvrEntity, oPort.ModelData, "ModelData")
                SProp.SaveSymbolProperties(mvrEntity, oPort.DesignData, "DesignData")
                SProp = Nothing
            Else
                OpropGrid.SelectedObject = oPort
            End If
            My.Settings.Save()
        End If


    End Sub

    ''' <summary>
    ''' Fills the type combo from the first column of each row in the library table. It then
    ''' preselects the port's own type, falling back to the last used type, and refreshes the sizes.
    ''' </summary>
    Private Sub PopulatePortTypeList()
        Dim oPortData As HyDrawCAD_DataInterface.ExternalPortData
        oPortData = New HyDrawCAD_DataInterface.ExternalPortData
        Dim DtPortType As DataTable = oPortData.GetPortType
        ' The data object is disposed as soon as the table is fetched. Only the returned DataTable
        ' is used after this.
        If Not oPortData Is Nothing Then
            oPortData.Dispose()
            oPortData = Nothing
        End If
        If Not DtPortType Is Nothing Then
            For intRow As Integer = 0 To DtPortType.Rows.Count - 1
                ComboPortType.Items.Add(DtPortType.Rows(intRow).Item(0))
            Next
        End If
        Try
            ' Assigning Text on a DropDownList combo selects a matching item. A value not in the
            ' list leaves the text empty, which then triggers the fallback.
            If oPort.ModelData.PropertyExists("PortType") Then ComboPortType.Text = oPort.ModelData.Item("PortType").Value
            If ComboPortType.Text = String.Empty Then
                ComboPortType.Text = My.Settings.LastUsedPortType
            End If
        Catch ex As Exception
        End Try
        PortDataRefresh()
    End Sub

    ''' <summary>
    ''' Rebuilds the size list for the chosen type and line kind, filtered by the entered pressure.
    ''' It then preselects the size for the entered flow and shows its description. Empty input is
    ''' passed through without conversion.
    ''' </summary>
    Private Sub PortDataRefresh()
        If IsIntialize = False Then Exit Sub
        Dim LSPortType As String = ComboPortType.Text
        Dim LBPressurelinePort As Boolean = RadPressureLine.Checked
        Dim StrPressure As String = txtPressure.Text
        Dim StrFlow As String = TxtFlow.Text
        Dim oPortData As HyDrawCAD_DataInterface.ExternalPortData = New HyDrawCAD_DataInterface.ExternalPortData
        ' Pressure and flow are converted with the units of the library's RatedPressure and
        ' PressureLineMaxFlow properties. The third slot is empty, so it is skipped.
        GetConvertedValue(oPortData, StrPressure, StrFlow, "", "RatedPressure", "PressureLineMaxFlow", "")
        Dim DtPortType As DataTable = oPortData.GetPortSizeData(LBPressurelinePort, LSPortType, StrPressure,0, CurntUnitType)
        If Not oPortData Is Nothing Then
            oPortData.Dispose()
            oPortData = Nothing
        End If
        If Not oPortSizeList Is Nothing Then oPortSizeList = Nothing
        ComboPortSize.Items.Clear()
        ' Clearing the items and text first means the combo is empty whenever the query returns no
        ' rows or no type is chosen.
        ComboPortSize.Text = String.Empty
        oPortSizeList = New CPortSizeList
        If Not DtPortType Is Nothing Then
            For intRow As Integer = 0 To DtPortType.Rows.Count - 1
                ' AddItem appends an entry, and the property sets that follow fill in that entry.
                ' CavityFootprintName is first blanked, then overwritten from the row.
                oPortSizeList.AddItem()
                oPortSizeList.ID = DtPortType.Rows(intRow).Item("PortSizeID")
                oPortSizeList.CavityFootprintName = ""
                oPortSizeList.Description = DtPortType.Rows(intRow).Item("Description")
                oPortSizeList.MaxPressurePSI = DtPortType.Rows(intRow).Item("RatedPressure")
                oPortSizeList.PortSize = DtPortType.Rows(intRow).Item("PortSize")
                oPortSizeList.PortType = LSPortType
                oPortSizeList.PressureMaxFlowGPM = DtPortType.Rows(intRow).Item("PressureLineMaxFlow")
                oPortSizeList.ReturnMaxFlowGPM = DtPortType.Rows(intRow).Item("ReturnLineMaxFlow")
                oPortSizeList.CavityFootprintName = DtPortType.Rows(intRow).Item("CavityName")
                oPortSizeList.Mounting = DtPortType.Rows(intRow).Item("Mounting").ToString
                oPortSizeList.NominalID = DtPortType.Rows(intRow).Item("NominalID").ToString
                oPortSizeList.WithOring = DtPortType.Rows(intRow).Item("WithOring")
                oPortSizeList.WithThroughBoltHoles = DtPortType.Rows(intRow).Item("WithThroughBoltHoles")
            Next
        End If
        ' Sorting before the combo is filled keeps the combo order and the list index order
        ' identical. This is why the code can use SelectedIndex + 1 and Items(I1 - 1).
        oPortSizeList.SortAscOnFlow()
        For i As Integer = 1 To oPortSizeList.Count
            oPortSizeList.Index = i
            ComboPortSize.Items.Add(oPortSizeList.PortSize)
        Next

        If ComboPortType.Text <> String.Empty Then
            Dim I1 As Integer = 1
            If StrFlow <> String.Empty Then
                ' Gets the 1-based list position for the given flow on the chosen line kind. An
                ' empty flow is looked up as "0". The list is in the drawing's units, so the flow
                ' is taken as entered, not as converted above.
                I1 = oPortSizeList(LBPressurelinePort, TxtFlow.Text)
            Else
                I1 = oPortSizeList(LBPressurelinePort, "0")
            End If

            oPortSizeList.Index = I1

            If ComboPortSize.Items.Count > 0 Then
                ' Converts from 1-based to 0-based: I1 = 3 selects Items(2). If I1 is 0, no size
                ' text is set.
                If I1 > 0 Then ComboPortSize.Text = ComboPortSize.Items(I1 - 1).ToString
            End If
            If oPortSizeList.Count > 0 Then
                ' Reads Description at the Index set just above. An empty list blanks the box
                ' instead.
                txtDescription.Text = oPortSizeList.Description
            Else
                txtDescription.Text = String.Empty
            End If
        End If


    End Sub

    ''' <summary>
    ''' Converts up to three values, each through ByRef. Each value is treated as being in the
    ''' primary unit of its property's category for CurntUnitType, and is passed with the property's
    ''' data-unit ID for the current data unit type. An empty value is left as it is and its
    ''' property is never looked up.
    ''' </summary>
    Private Sub GetConvertedValue(ByVal DataObject As Object, ByRef Ovalue1 As String, ByRef Ovalue2 As String, ByRef Ovalue3 As String, ByVal Prop1 As String, ByVal Prop2 As String, ByVal Prop3 As String)
        Dim oDataMan = New HyDrawCAD_DataInterface.HyDrawGenData
        Dim oUnits As HyDrawCAD2020_Utility.HyDrawUnits
        oUnits = New HyDrawCAD2020_Utility.HyDrawUnits(Application.DocumentManager.MdiActiveDocument, False)
        Dim Ovalue1UnitID As Integer
        Dim Out1Value1 As String
        Dim Ovalue2UnitID As Integer
        Dim Out1Value2 As String
        Dim Ovalue3UnitID As Integer
        Dim Out1Value3 As String

        If Ovalue1 <> "" Then
            Dim LvrDataUnitType1 As HyDrawSystem.Utilities.EnumUnitType
            LvrDataUnitType1 = oDataMan.GetCurrentDataUnitType
            ' DataObject is late bound. GetPropertyUnits and GetPropertyUnitCategoryID are
            ' resolved on whatever object is passed, here ExternalPortData.
            Dim LvrValueUnitID1 As String = DataObject.GetPropertyUnits(Prop1, LvrDataUnitType1)
            Dim dataUnitCategoryID1 As Integer = DataObject.GetPropertyUnitCategoryID(Prop1)
            Dim primaryValueUnit1 As String

            If CurntUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial Then primaryValueUnit1 = oUnits.Categories.UnitCategory(dataUnitCategoryID1).PrimaryUnitImperial Else primaryValueUnit1 = oUnits.Categories.UnitCategory(dataUnitCategoryID1).PrimaryUnitMetric
            Ovalue1UnitID = oDataMan.GetUnitIDByInternalName(primaryValueUnit1)
            Dim Ivalue1UnitID1 As Integer
            Ivalue1UnitID1 = oDataMan.GetUnitID(LvrValueUnitID1)
            ' The result replaces the caller's string, so PortDataRefresh goes on using the
            ' converted text.
            Out1Value1 = oDataMan.GetConvertedValue(Ovalue1, Ovalue1UnitID, Ivalue1UnitID1)
            Ovalue1 = Out1Value1
        End If
        If Ovalue2 <> "" Then
            Dim LvrDataUnitType2 As HyDrawSystem.Utilities.EnumUnitType
            LvrDataUnitType2 = oDataMan.GetCurrentDataUnitType
            Dim LvrValueUnitID2 As String = DataObject.GetPropertyUnits(Prop2, LvrDataUnitType2)
            Dim dataUnitCategoryID2 As Integer = DataObject.GetPropertyUnitCategoryID(Prop2)
            Dim primaryValueUnit2 As String

            If CurntUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial Then primaryValueUnit2 = oUnits.Categories.UnitCategory(dataUnitCategoryID2).PrimaryUnitImperial Else primaryValueUnit2 = oUnits.Categories.UnitCategory(dataUnitCategoryID2).PrimaryUnitMetric
            Ovalue2UnitID = oDataMan.GetUnitIDByInternalName(primaryValueUnit2)
            Dim Ivalue1UnitID1 As Integer
            Ivalue1UnitID1 = oDataMan.GetUnitID(LvrValueUnitID2)
            Out1Value2 = oDataMan.GetConvertedValue(Ovalue2, Ovalue2UnitID, Ivalue1UnitID1)
            Ovalue2 = Out1Value2
        End If

        If Ovalue3 <> "" Then
            Dim LvrDataUnitType3 As HyDrawSystem.Utilities.EnumUnitType
            LvrDataUnitType3 = oDataMan.GetCurrentDataUnitType
            Dim LvrValueUnitID3 As String = DataObject.GetPropertyUnits(Prop3, LvrDataUnitType3)
            Dim dataUnitCategoryID3 As Integer = DataObject.GetPropertyUnitCategoryID(Prop3)
            Dim primaryValueUnit3 As String

            If CurntUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial Then primaryValueUnit3 = oUnits.Categories.UnitCategory(dataUnitCategoryID3).PrimaryUnitImperial Else primaryValueUnit3 = oUnits.Categories.UnitCategory(dataUnitCategoryID3).PrimaryUnitMetric
            Ovalue3UnitID = oDataMan.GetUnitIDByInternalName(primaryValueUnit3)
            Dim Ivalue1UnitID1 As Integer
            Ivalue1UnitID1 = oDataMan.GetUnitID(LvrValueUnitID3)
            Out1Value3 = oDataMan.GetConvertedValue(Ovalue3, Ovalue3UnitID, Ivalue1UnitID1)
            Ovalue3 = Out1Value3
        End If

        ' Disposes the data manager on every path that reaches the end. An exception from a
        ' conversion skips this.
        If Not oDataMan Is Nothing Then
            oDataMan.Dispose()
            oDataMan = Nothing
        End If
        oUnits = Nothing
    End Sub

    ''' <summary>
    ''' Switching line kind raises CheckedChanged on both radio buttons, so the list is rebuilt
    ''' twice for one click.
    ''' </summary>
    Private Sub RadPressureLine_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadPressureLine.CheckedChanged
        PortDataRefresh()

    End Sub

    Private Sub RadReturnLine_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadReturnLine.CheckedChanged
        PortDataRefresh()

    End Sub

    Private Sub ComboPortType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboPortType.SelectedIndexChanged
        ' Ignores selection changes raised while Load is still filling the combo.
        If IsLoad = False Then Exit Sub
        PortDataRefresh()
        If ComboPortType.Tag <> ComboPortType.Text Then Err.Clear()

    End Sub

    Private Sub ComboPortSize_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboPortSize.SelectedIndexChanged
        ' A cleared combo reports -1. Without this check Index would become 0.
        If ComboPortSize.SelectedIndex < 0 Then Exit Sub
        ' Maps the 0-based combo position to the 1-based list cursor. The OK handler reads the
        ' ratings from this entry.
        oPortSizeList.Index = ComboPortSize.SelectedIndex + 1
        txtDescription.Text = oPortSizeList.Description
    End Sub

    ''' <summary>
    ''' A non-numeric entry shows a message and skips the refresh. e.Cancel is not set, so focus can
    ''' still leave the box. Empty text refreshes as "no flow".
    ''' </summary>
    Private Sub TxtFlow_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TxtFlow.Validating
        If TxtFlow.Text = "" Then
        Else
            If Not IsNumeric(TxtFlow.Text) Then
                MsgBox(resManager.GetString("EnterNumericValueForFlow"), , Me.Text)
                Exit Sub
            End If
        End If
        PortDataRefresh()
    End Sub

    Private Sub txtPressure_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPressure.Validating
        If txtPressure.Text = "" Then
        Else
            If Not IsNumeric(txtPressure.Text) Then
                ' The same resource string as the flow check is shown for pressure.
                MsgBox(resManager.GetString("EnterNumericValueForFlow"), , Me.Text)
                Exit Sub
            End If
        End If
        PortDataRefresh()
    End Sub


    ''' <summary>
    ''' Writes the inverse of the box to the document's settings at once, so the choice stands even
    ''' if the dialog is then cancelled.
    ''' </summary>
    Private Sub chkShowDialog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowDialog.CheckedChanged
        Dim setting As HyDrawCAD2020_Utility.Settings
        setting = HyDrawCAD2020_Utility.CUtility.ReadData(oDocument)
        If chkShowDialog.Checked Then
            setting.ShowPortConfigDialouge = False
        Else
            setting.ShowPortConfigDialouge = True
        End If
        HyDrawCAD2020_Utility.CUtility.SaveData(setting, oDocument)
        setting = Nothing
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the form after it appears, replacing the CenterParent start position set by the
    ''' designer.
    ''' </summary>
    Private Sub FetchPortFromLibrary_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        HyDrawCAD2020_Utility.CUtility.GetFormLocationAsPerScreen(Me)
    End Sub
End Class
