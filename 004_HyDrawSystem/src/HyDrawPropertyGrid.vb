Imports System.ComponentModel
Imports VestLocalization
''' <summary>
''' Hosts the property grids laid out in the designer file and sits between them and the host
''' application. Selections come in through SelectedObjects, which sets the part-list or
''' plugged-port checkbox on the symbol grid; one part is shown across the grids, more than one
''' collapses every grid. Button, focus and selection events from the child grids are raised again
''' as this control's own events, with this control as the sender. Clipboard, highlight and
''' column-width calls are passed on to several child grids in turn.
''' </summary>
Public Class HyDrawPropertyGrid

    ''' <summary>
    ''' Cleared by every SelectedObjects assignment. When a non-empty array is assigned, it is left
    ''' holding the last item the scan loop visited, which for one item is that item; otherwise it
    ''' stays Nothing.
    ''' </summary>
    Private varSelectedObject As Object
    ''' <summary>
    ''' Keeps the array most recently given to SelectedObjects. Assigning Nothing leaves the earlier
    ''' array in place.
    ''' </summary>
    Private varSelectedObjects() As Object
    ''' <summary>
    ''' This field and the flags below only store values for their matching public properties.
    ''' Setting them changes no child grid.
    ''' </summary>
    Private VarModelDataSaveVisible As Boolean = True
    Private VarModelFetchDataVisible As Boolean = True
    Private VarAcessGridVisible As Boolean = True
    Private VarEnvGridVisible As Boolean = True
    Private VarCompleteCardgInfoVisible As Boolean = False
    Private VarConfCardgVisible As Boolean = False
    Private VarConfCardgeEnabled As Boolean = True
    ''' <summary>
    ''' Written by SelectedObjects when the symbol grid shows its part-list checkbox.
    ''' </summary>
    Private VarIncludeinPartListVisible As Boolean = True
    Private SymbolLibraryPath As String = String.Empty
    ''' <summary>
    ''' Provides localized strings for captions and the en culture used for case-insensitive
    ''' comparisons of property values.
    ''' </summary>
    Private resManager As New ResManager

    ''' <summary>
    ''' Read-only. It returns Nothing after a Nothing or empty assignment, and the last array
    ''' element otherwise: the part itself after a single-item assignment.
    ''' </summary>
    Public ReadOnly Property SelectedObject As Object
        Get
            Return varSelectedObject
        End Get

    End Property
    ''' <summary>
    ''' Expands the result pane of eight grids: every grid except the system accessories grid. Image
    ''' index 1 is the expanded icon and index 0 the collapsed one, as the collapse code in
    ''' SelectedObjects also uses. SetGridMinHeight then sizes each grid from its contents, where
    ''' the collapse code uses a fixed height.
    ''' </summary>
    Private Sub SetForSingleSelect()
        PropSymbolGrid.PropSplContainer.Panel2Collapsed = False
        PropSymbolGrid.ExColButton.Image = PropSymbolGrid.ImageList1.Images.Item(1)
        PropSymbolGrid.SetGridMinHeight()
        PropDesignReqrmentGrid.PropSplContainer.Panel2Collapsed = False
        PropDesignReqrmentGrid.ExColButton.Image = PropDesignReqrmentGrid.ImageList1.Images.Item(1)
        PropDesignReqrmentGrid.SetGridMinHeight()
        PropModelDataGrid.PropSplContainer.Panel2Collapsed = False
        PropModelDataGrid.ExColButton.Image = PropModelDataGrid.ImageList1.Images.Item(1)
        PropModelDataGrid.SetGridMinHeight()
        PropAccessoriesGrid.PropSplContainer.Panel2Collapsed = False
        PropAccessoriesGrid.ExColButton.Image = PropAccessoriesGrid.ImageList1.Images.Item(1)
        PropAccessoriesGrid.SetGridMinHeight()
        PropSysSubSystemGrid.PropSplContainer.Panel2Collapsed = False
        PropSysSubSystemGrid.ExColButton.Image = PropSysSubSystemGrid.ImageList1.Images.Item(1)
        PropSysSubSystemGrid.SetGridMinHeight()
        PropLinkedDocument.PropSplContainer.Panel2Collapsed = False
        PropLinkedDocument.ExColButton.Image = PropLinkedDocument.ImageList1.Images.Item(1)
        PropLinkedDocument.SetGridMinHeight()
        PropLinkedCADFiles.PropSplContainer.Panel2Collapsed = False
        PropLinkedCADFiles.ExColButton.Image = PropLinkedCADFiles.ImageList1.Images.Item(1)
        PropLinkedCADFiles.SetGridMinHeight()
        PropNetListGrid.PropSplContainer.Panel2Collapsed = False
        PropNetListGrid.ExColButton.Image = PropNetListGrid.ImageList1.Images.Item(1)
        PropNetListGrid.SetGridMinHeight()

    End Sub
    ''' <summary>
    ''' A single-item array shows that part: its symbol, design data, model data, accessories and
    ''' linked documents and CAD files each in their own grid, expanded. An array with more than one
    ''' item clears and collapses the grids. An empty array is only stored, and Nothing only clears
    ''' SelectedObject.
    ''' </summary>
    Public Property SelectedObjects() As Object()
        Get
            Return varSelectedObjects
        End Get
        Set(ByVal value() As Object)
            ' Reset before anything else, so a Nothing or empty assignment always leaves
            ' SelectedObject empty.
            varSelectedObject = Nothing
            If Not value Is Nothing Then
                varSelectedObjects = value
                If value.Length > 0 Then
                    ' The part-number and port states start empty, take the text "True" or "False"
                    ' from the first item that has data, and become "Intermediate" when a later
                    ' item disagrees.
                    Dim varPartNumBool As Boolean = False
                    Dim varPartNumState As String = String.Empty
                    Dim varSymbolCount As Integer = 0
                    Dim varPortCount As Integer = 0
                    Dim varConnectionCount As Integer = 0
                    Dim varPortBool As Boolean = False
                    Dim varPortState As String = String.Empty
                    ' One flag is shared by components and ports. The first disagreement of either
                    ' kind stops both checks for the rest of the loop, though counting goes on.
                    Dim varIsMultiplepartNumState As Boolean = False
                    For i As Integer = 0 To varSelectedObjects.Length - 1
                        varSelectedObject = varSelectedObjects(i)
                        ' Members are reached through late binding on an Object, so any item in
                        ' the array must expose internalproperties with an item lookup, or the
                        ' call fails at run time.
                        If TypeOf (varSelectedObject) Is Component Then
                            varSymbolCount = varSymbolCount + 1
                            If varIsMultiplepartNumState = False Then
                                Dim varPartNumBool1 As Boolean = True
                                If Not varSelectedObject.internalproperties.item("IncludedinPartsList") Is Nothing Then
                                    ' The stored text is upper-cased with the en culture before
                                    ' CBool, so values such as "true" and "TRUE" both parse. Text
                                    ' that is not a Boolean makes CBool throw.
                                    varPartNumBool1 = CBool(varSelectedObject.internalproperties.item("IncludedinPartsList").value.toupper(resManager.GetEnCurrentCulture))
                                    If varPartNumState <> String.Empty Then
                                        If varPartNumBool1 <> varPartNumBool Then
                                            varPartNumState = "Intermediate"
                                            varIsMultiplepartNumState = True
                                        End If
                                    Else
                                        varPartNumBool = varPartNumBool1
                                        ' The Boolean is turned into the text "True" or "False".
                                        ' The checks after the loop rely on this, since they
                                        ' compare the upper-cased state with "TRUE" and "FALSE".
                                        varPartNumState = varPartNumBool
                                    End If
                                End If
                            End If
                        ElseIf TypeOf (varSelectedObject) Is Port Then
                            varPortCount = varPortCount + 1
                            If varIsMultiplepartNumState = False Then
                                Dim varPortbool1 As Boolean = False
                                ' Ports with no SymbolName property are counted but add nothing to
                                ' the port state.
                                If Not varSelectedObject.internalproperties.item("SymbolName") Is Nothing Then
                                    Dim varSymbolName As String = varSelectedObject.internalproperties.item("SymbolName").value.toupper
                                    ' A port counts as False when its upper-cased symbol name
                                    ' matches one of the listed names exactly or contains OPEN
                                    ' anywhere. Every other name counts as True.
                                    If varSymbolName.Equals("00148CIRCLE") Or varSymbolName.Equals("00148D LINE") Or varSymbolName.Equals("00148ELIPSE") Or varSymbolName.Equals("00148RECTANGLE") Or varSymbolName.Equals("00148SQUARE") Or varSymbolName.Contains("OPEN") Then
                                        varPortbool1 = False
                                    Else
                                        varPortbool1 = True
                                    End If
                                    If varPortState <> String.Empty Then
                                        If varPortbool1 <> varPortBool Then
                                            varPortState = "Intermediate"
                                            varIsMultiplepartNumState = True
                                        End If
                                    Else
                                        varPortBool = varPortbool1
                                        ' Stored as "True" or "False" text for the same reason as
                                        ' the part-number state.
                                        varPortState = varPortBool
                                    End If
                                End If
                            End If
                        ElseIf TypeOf (varSelectedObject) Is Connection Then
                            varConnectionCount = varConnectionCount + 1
                        End If
                    Next i

                    ' Clearing the symbol grid comes first; the checkbox setup below then runs
                    ' against an empty grid.
                    PropSymbolGrid.SelectedObjects = Nothing

                    ' Matches when every item is a component, or when there is at least one
                    ' component and the rest are connections. Example: 2 components and 1
                    ' connection out of 3 items gives 2 + 1 = 3, which matches; 2 components and 1
                    ' port does not.
                    If varSymbolCount = varSelectedObjects.Length OrElse (varSymbolCount >= 1 And (varSymbolCount + varConnectionCount) = varSelectedObjects.Length) Then
                        PropSymbolGrid.ChkIncludePartList.Visible = True
                        PropSymbolGrid.ChkIncludePartList.Enabled = True
                        PropSymbolGrid.ChkPlugPort.Visible = False
                        IncludeinPartListVisible = True
                        PropSymbolGrid.Caption = resManager.GetString("Symbol")
                        ' A state of "True" unchecks the box and "False" checks it.
                        ' "Intermediate", or an empty state when no component had the property,
                        ' shows the indeterminate mark.
                        If varPartNumState.ToUpper = "TRUE" Then
                            PropSymbolGrid.ChkIncludePartList.Checked = False
                            PropSymbolGrid.ChkIncludePartList.CheckState = System.Windows.Forms.CheckState.Unchecked

                        ElseIf varPartNumState.ToUpper = "FALSE" Then
                            PropSymbolGrid.ChkIncludePartList.Checked = True
                            PropSymbolGrid.ChkIncludePartList.CheckState = System.Windows.Forms.CheckState.Checked
                        Else
                            PropSymbolGrid.ChkIncludePartList.CheckState = System.Windows.Forms.CheckState.Indeterminate
                        End If

                    ElseIf varPortCount = varSelectedObjects.Length Then
                        PropSymbolGrid.ChkIncludePartList.Visible = False
                        PropSymbolGrid.ChkPlugPort.Visible = True
                        PropSymbolGrid.ChkPlugPort.Enabled = True
                        PropSymbolGrid.Caption = resManager.GetString("Port")
                        ' Same three-way mapping as the part-list box, but here "True" checks the
                        ' box and "False" unchecks it. Mixed or empty states give the
                        ' indeterminate mark.
                        If varPortState.ToUpper = "FALSE" Then
                            PropSymbolGrid.ChkPlugPort.Checked = False
                            PropSymbolGrid.ChkPlugPort.CheckState = System.Windows.Forms.CheckState.Unchecked
                        ElseIf varPortState.ToUpper = "TRUE" Then
                            PropSymbolGrid.ChkPlugPort.Checked = True
                            PropSymbolGrid.ChkPlugPort.CheckState = System.Windows.Forms.CheckState.Checked
                        Else
                            PropSymbolGrid.ChkPlugPort.CheckState = System.Windows.Forms.CheckState.Indeterminate
                        End If

                    Else
                        PropSymbolGrid.ChkIncludePartList.Visible = False
                        PropSymbolGrid.ChkIncludePartList.Enabled = False
                        PropSymbolGrid.ChkPlugPort.Visible = False
                        PropSymbolGrid.ChkPlugPort.Enabled = False
                    End If

                    ' One part: each grid gets its share of the part's data and is expanded. A part
                    ' holds no sub-system contents or nets, so those grids stay empty.
                    If varSelectedObjects.Length = 1 Then
                        PropSymbolGrid.SelectedObject = varSelectedObject.Symbol
                        PropDesignReqrmentGrid.SelectedObject = varSelectedObject.DesignData
                        PropModelDataGrid.SelectedObject = varSelectedObject.ModelData
                        PropAccessoriesGrid.SelectedObject = varSelectedObject.Accessories
                        PropLinkedDocument.SelectedObject = varSelectedObject.LinkedData.LinkedDocuments
                        PropLinkedCADFiles.SelectedObject = varSelectedObject.LinkedData.LinkedGeometries
                        SetForSingleSelect()
                        Exit Property
                    End If

                    ' None of the other grids show data for a multi-selection, so they are all
                    ' cleared. The design requirements edit button is disabled because there is no
                    ' single item to edit.
                    PropDesignReqrmentGrid.SelectedObjects = Nothing
                    PropModelDataGrid.SelectedObjects = Nothing
                    PropAccessoriesGrid.SelectedObjects = Nothing
                    PropSysSubSystemGrid.SelectedObjects = Nothing
                    PropLinkedDocument.SelectedObjects = Nothing
                    PropLinkedCADFiles.SelectedObjects = Nothing
                    PropNetListGrid.SelectedObjects = Nothing
                    PropDesignReqrmentGrid.BtnEditData.Enabled = False

                    ' Collapsing hides the grid pane, switches to the collapsed icon and shrinks
                    ' the control to 24 pixels, leaving only the caption bar.
                    PropSymbolGrid.PropSplContainer.Panel2Collapsed = True
                    PropSymbolGrid.ExColButton.Image = PropSymbolGrid.ImageList1.Images.Item(0)
                    PropSymbolGrid.Height = 24

                    PropDesignReqrmentGrid.PropSplContainer.Panel2Collapsed = True
                    PropDesignReqrmentGrid.ExColButton.Image = PropDesignReqrmentGrid.ImageList1.Images.Item(0)
                    PropDesignReqrmentGrid.Height = 24

                    PropModelDataGrid.PropSplContainer.Panel2Collapsed = True
                    PropModelDataGrid.ExColButton.Image = PropModelDataGrid.ImageList1.Images.Item(0)
                    PropModelDataGrid.Height = 24

                    PropAccessoriesGrid.PropSplContainer.Panel2Collapsed = True
                    PropAccessoriesGrid.ExColButton.Image = PropAccessoriesGrid.ImageList1.Images.Item(0)
                    PropAccessoriesGrid.Height = 24

                    PropSysSubSystemGrid.PropSplContainer.Panel2Collapsed = True
                    PropSysSubSystemGrid.ExColButton.Image = PropSysSubSystemGrid.ImageList1.Images.Item(0)
                    PropSysSubSystemGrid.Height = 24

                    PropSysSubSystemGrid.PropSplContainer.Panel2Collapsed = True
                    PropSysSubSystemGrid.ExColButton.Image = PropSysSubSystemGrid.ImageList1.Images.Item(0)
                    PropSysSubSystemGrid.Height = 24

                    PropLinkedDocument.PropSplContainer.Panel2Collapsed = True
                    PropLinkedDocument.ExColButton.Image = PropLinkedDocument.ImageList1.Images.Item(0)
                    PropLinkedDocument.Height = 24

                    PropLinkedCADFiles.PropSplContainer.Panel2Collapsed = True
                    PropLinkedCADFiles.ExColButton.Image = PropLinkedCADFiles.ImageList1.Images.Item(0)
                    PropLinkedCADFiles.Height = 24

                    PropNetListGrid.PropSplContainer.Panel2Collapsed = True
                    PropNetListGrid.ExColButton.Image = PropNetListGrid.ImageList1.Images.Item(0)
                    PropNetListGrid.Height = 24

                End If

            End If
        End Set
    End Property

    Public Property SymbolLibraryPathString() As String
        Get
            Return SymbolLibraryPath
        End Get
        Set(ByVal value As String)
            SymbolLibraryPath = value
        End Set
    End Property
    ''' <summary>
    ''' Sorts the components of oMainComp into two caller-supplied collections, which must already
    ''' exist because Add is called on them. Components whose IsSubSystem property reads TRUE in any
    ''' letter case go to oSystemSubSystem. Components that lack the property or hold any other
    ''' value go to oSystemComp. Example: values "true", "False" and a missing property send one
    ''' component to sub-systems and two to components.
    ''' </summary>
    Private Sub CheckSubSystem(ByVal oMainComp As HyDrawSystem.Components, ByRef oSystemComp As HyDrawSystem.Components, ByRef oSystemSubSystem As HyDrawSystem.Components)
        For Each ocomp As Component In oMainComp
            If ocomp.InternalProperties.PropertyExists("IsSubSystem") Then
                If ocomp.InternalProperties.Item("IsSubSystem").Value.ToUpper(resManager.GetEnCurrentCulture) = "TRUE" Then
                    oSystemSubSystem.Add(ocomp)
                Else
                    oSystemComp.Add(ocomp)
                End If
            Else
                oSystemComp.Add(ocomp)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Ensures the component carries the IncludedAccessoriesinPartsList property. It is added
    ''' read-only with a value of True only when missing, so calling this again, or on a component
    ''' that already has a value, changes nothing.
    ''' </summary>
    Public Sub CheckIncludeAccessoryInpartsListAndAdd(ByVal ocomp As HyDrawSystem.Component)


        If ocomp.InternalProperties.PropertyExists("IncludedAccessoriesinPartsList") = False Then 'NOT ALLREADY EXISTE IS MANDETORY SO ADDED THE NEW PROPERTY
            Dim oNewProperty As New HyDrawSystem.PropertySpec
            oNewProperty.Name = "IncludedAccessoriesinPartsList"
            oNewProperty.InternalName = "IncludedAccessoriesinPartsList"
            oNewProperty.Value = True
            oNewProperty.IsReadonly = True
            ocomp.InternalProperties.AddProperty(oNewProperty)

        End If


    End Sub
    ''' <summary>
    ''' Events this control exposes to the host. The handlers below raise them with this control as
    ''' the sender in place of the child grid. Some drop the SelectedItem argument that the child
    ''' grid passed.
    ''' </summary>
    Public Event NoteButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ModelDataFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ModelDataSaveButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event AccessoryFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SystemAccessoryFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event AccessoryNewButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SystemAccessoryNewFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event SystemAccessorySaveButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event SystemAccessoryDeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event ModelDataConfigureCartridge(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ModelDataCompleteConfigureInfo(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ConnectionLineSize(ByVal sender As Object, ByVal e As EventArgs)
    Public Event EditPortConnectionData(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Carries only the checkbox state from the symbol grid. The host must work out which items it
    ''' applies to.
    ''' </summary>
    Public Event IncludeInPartListClick(ByVal checkedstatus As Boolean)
    Public Event AccessoryDeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event AccessorySaveButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event PropGridKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.GridItem)
    Public Event PropGridEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.GridItem)
    Public Event PropGridMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.GridItem)
    Public Event SelectedGridItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.SelectedGridItemChangedEventArgs)
    Public Event DocumentDeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event DocumentFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CADFilesFetchButtonClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CADFilesDeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object)
    Public Event PluggedPortClick(ByVal checkedstatus As Boolean)


    ''' <summary>
    ''' Runs when the model data grid raises CompleteCartridgeInfo. The grid's SelectedItem is not
    ''' passed on.
    ''' </summary>
    Private Sub PropGrid3_CompleteCartridgeInfo(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropModelDataGrid.CompleteCartridgeInfo
        RaiseEvent ModelDataCompleteConfigureInfo(Me, e)
    End Sub

    ''' <summary>
    ''' The model data grid's ConfigureCartridge is forwarded without the SelectedItem.
    ''' </summary>
    Private Sub PropGrid3_ConfigureCartridge(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropModelDataGrid.ConfigureCartridge
        RaiseEvent ModelDataConfigureCartridge(Me, e)
    End Sub

    ''' <summary>
    ''' Forwards the model data fetch request.
    ''' </summary>
    Private Sub PropGrid3_FetchButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropModelDataGrid.FetchButtonClick
        RaiseEvent ModelDataFetchButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' Accessory deletion keeps the SelectedItem so the host knows which accessory to remove.
    ''' </summary>
    Private Sub PropGrid4_DeleteButtonClick(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropAccessoriesGrid.DeleteButtonClick
        RaiseEvent AccessoryDeleteButtonClick(Me, e, SelectedItem)

    End Sub

    ''' <summary>
    ''' Forwards the accessory grid's fetch request.
    ''' </summary>
    Private Sub PropGrid4_FetchButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropAccessoriesGrid.FetchButtonClick
        RaiseEvent AccessoryFetchButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' Forwards system accessory deletion together with the selected item.
    ''' </summary>
    Private Sub PropSysAccessoriesGrid_DeleteButtonClick(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropSysAccessoriesGrid.DeleteButtonClick
        RaiseEvent SystemAccessoryDeleteButtonClick(Me, e, SelectedItem)

    End Sub

    ''' <summary>
    ''' Forwards the system accessory grid's fetch request.
    ''' </summary>
    Private Sub PropSysAccessoriesGrid_FetchButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropSysAccessoriesGrid.FetchButtonClick
        RaiseEvent SystemAccessoryFetchButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' Raised from the design requirements grid, not from the model data grid.
    ''' </summary>
    Private Sub PropGrid2_EditPortConnectionData(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropDesignReqrmentGrid.EditPortConnectionData
        RaiseEvent EditPortConnectionData(Me, e)
    End Sub


    ''' <summary>
    ''' One handler serves every grid except the net list grid, so the host cannot tell from the
    ''' sender which grid was entered; only the GridItem says what was focused.
    ''' </summary>
    Private Sub PropGrid1_GridGotFocus(ByVal sender As Object, ByVal e As System.Windows.Forms.GridItem) Handles PropSymbolGrid.GridEnter, PropModelDataGrid.GridEnter, PropAccessoriesGrid.GridEnter, PropLinkedDocument.GridEnter, PropLinkedCADFiles.GridEnter, PropSysAccessoriesGrid.GridEnter, PropDesignReqrmentGrid.GridEnter, PropSysSubSystemGrid.GridEnter
        RaiseEvent PropGridEnter(Me, e)
    End Sub

    ''' <summary>
    ''' The selected item is dropped here, while the accessory save below passes it on.
    ''' </summary>
    Private Sub PropModelDataGrid_SaveButtonClick(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropModelDataGrid.SaveButtonClick
        RaiseEvent ModelDataSaveButtonClick(Me, e)

    End Sub

    ''' <summary>
    ''' Forwards the accessory save together with the selected item.
    ''' </summary>
    Private Sub PropAccessoriesGrid_SaveButtonClick(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropAccessoriesGrid.SaveButtonClick
        RaiseEvent AccessorySaveButtonClick(Me, e, SelectedItem)
    End Sub

    ''' <summary>
    ''' Covers the same grids as the focus handler, with the net list grid left out.
    ''' </summary>
    Private Sub PropGrid1_GridMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.GridItem) Handles PropSymbolGrid.GridMouseClick, PropModelDataGrid.GridMouseClick, PropAccessoriesGrid.GridMouseClick, PropLinkedDocument.GridMouseClick, PropLinkedCADFiles.GridMouseClick, PropSysAccessoriesGrid.GridMouseClick, PropDesignReqrmentGrid.GridMouseClick, PropSysSubSystemGrid.GridMouseClick
        RaiseEvent PropGridMouseClick(Me, e)
    End Sub

    ''' <summary>
    ''' Raised on the system accessories New button, under the name
    ''' SystemAccessoryNewFetchButtonClick.
    ''' </summary>
    Private Sub PropSysAccessoriesGrid_NewButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropSysAccessoriesGrid.NewButtonClick
        RaiseEvent SystemAccessoryNewFetchButtonClick(Me, e)

    End Sub

    ''' <summary>
    ''' Forwards the system accessory save together with the selected item.
    ''' </summary>
    Private Sub PropSysAccessoriesGrid_SaveButtonClick(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropSysAccessoriesGrid.SaveButtonClick
        RaiseEvent SystemAccessorySaveButtonClick(Me, e, SelectedItem)
    End Sub

    ''' <summary>
    ''' Forwards the Note button on the design requirements grid.
    ''' </summary>
    Private Sub PropDesignReqrmentGrid_NoteButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropDesignReqrmentGrid.NoteButtonClick
        RaiseEvent NoteButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' Passes on the new checkbox state from the symbol grid's part-list box.
    ''' </summary>
    Private Sub PropSymbolGrid_IncludeInPartListClick(ByVal SelectedItem As Boolean) Handles PropSymbolGrid.IncludeInPartListClick
        RaiseEvent IncludeInPartListClick(SelectedItem)
    End Sub

    ''' <summary>
    ''' The symbol grid's PortPluggedClick event is raised again under the name PluggedPortClick.
    ''' </summary>
    Private Sub PropSymbolGrid_PluggedPortClick(ByVal SelectedItem As Boolean) Handles PropSymbolGrid.PortPluggedClick
        RaiseEvent PluggedPortClick(SelectedItem)
    End Sub

    ''' <summary>
    ''' Forwards selection changes from the grids that need no button-state update. The accessory
    ''' grids update their buttons in their own handlers before forwarding.
    ''' </summary>
    Private Sub PropSymbolGrid_SelectedGridItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.SelectedGridItemChangedEventArgs) Handles PropSymbolGrid.SelectedGridItemChanged, PropModelDataGrid.SelectedGridItemChanged, PropDesignReqrmentGrid.SelectedGridItemChanged, PropSysSubSystemGrid.SelectedGridItemChanged

        RaiseEvent SelectedGridItemChanged(Me, e)
    End Sub

    Private Sub PropSysAccessoriesGrid_SelectedGridItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.SelectedGridItemChangedEventArgs) Handles PropSysAccessoriesGrid.SelectedGridItemChanged
        ' Delete is enabled only when the newly selected row holds an Accessory object; category
        ' and property rows disable it.
        If TypeOf (e.NewSelection.Value) Is Accessory Then
            PropSysAccessoriesGrid.DeleteButton.Enabled = True
        Else
            PropSysAccessoriesGrid.DeleteButton.Enabled = False
        End If
        ' Save follows Delete, so both buttons are available only on an accessory row.
        PropSysAccessoriesGrid.SaveButton.Enabled = PropSysAccessoriesGrid.DeleteButton.Enabled
        RaiseEvent SelectedGridItemChanged(Me, e)
    End Sub
    ''' <summary>
    ''' Enables Delete only for rows holding a LinkedDocument or LinkedData. Unlike the accessory
    ''' handlers, it raises no SelectedGridItemChanged to the host.
    ''' </summary>
    Private Sub PropLinkedDataGrid_SelectedGridItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.SelectedGridItemChangedEventArgs) Handles PropLinkedDocument.SelectedGridItemChanged
        If TypeOf (e.NewSelection.Value) Is LinkedDocument Or TypeOf (e.NewSelection.Value) Is LinkedData Then
            PropLinkedDocument.DeleteButton.Enabled = True
        Else
            PropLinkedDocument.DeleteButton.Enabled = False
        End If
    End Sub

    Private Sub PropAccessoriesGrid_SelectedGridItemChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.SelectedGridItemChangedEventArgs) Handles PropAccessoriesGrid.SelectedGridItemChanged
        ' Same rule as the system accessories grid: only an Accessory row enables Delete, and Save
        ' follows it.
        If TypeOf (e.NewSelection.Value) Is Accessory Then
            PropAccessoriesGrid.DeleteButton.Enabled = True
        Else
            PropAccessoriesGrid.DeleteButton.Enabled = False
        End If
        PropAccessoriesGrid.SaveButton.Enabled = PropAccessoriesGrid.DeleteButton.Enabled
        RaiseEvent SelectedGridItemChanged(Me, e)
    End Sub

    Private Sub HyDrawPropertyGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This is a shared setting. It turns off cross-thread call checks for every control in the
        ' process, not only for this panel.
        Control.CheckForIllegalCrossThreadCalls = False
        ' Overrides the designer's value of 150 for the first column width of every grid that
        ' SetSpliterDistance reaches.
        SetSpliterDistance(100)
    End Sub

    Private Sub PropGrid4_NewButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PropAccessoriesGrid.NewButtonClick
        RaiseEvent AccessoryNewButtonClick(Me, e)
    End Sub
    ''' <summary>
    ''' Passes the handle to eight grids in a fixed order; the net list grid is not included.
    ''' CopyText, CutText and DeleteText below reach the same set of grids.
    ''' </summary>
    Public Sub PasteText(ByVal Hndle As String)
        PropSymbolGrid.PasteText(Hndle)
        PropDesignReqrmentGrid.PasteText(Hndle)
        PropModelDataGrid.PasteText(Hndle)
        PropAccessoriesGrid.PasteText(Hndle)
        PropLinkedDocument.PasteText(Hndle)
        PropLinkedCADFiles.PasteText(Hndle)
        PropSysAccessoriesGrid.PasteText(Hndle)
        PropSysSubSystemGrid.PasteText(Hndle)
    End Sub
    ''' <summary>
    ''' Copies through the same eight grids that PasteText reaches.
    ''' </summary>
    Public Sub CopyText(ByVal Hndle As String)
        PropSymbolGrid.CopyText(Hndle)
        PropDesignReqrmentGrid.CopyText(Hndle)
        PropModelDataGrid.CopyText(Hndle)
        PropAccessoriesGrid.CopyText(Hndle)
        PropLinkedDocument.CopyText(Hndle)
        PropLinkedCADFiles.CopyText(Hndle)
        PropSysAccessoriesGrid.CopyText(Hndle)
        PropSysSubSystemGrid.CopyText(Hndle)

    End Sub
    ''' <summary>
    ''' Cuts through the same eight grids that PasteText reaches.
    ''' </summary>
    Public Sub CutText(ByVal Hndle As String)
        PropSymbolGrid.CutText(Hndle)
        PropDesignReqrmentGrid.CutText(Hndle)
        PropModelDataGrid.CutText(Hndle)
        PropAccessoriesGrid.CutText(Hndle)
        PropLinkedDocument.CutText(Hndle)
        PropLinkedCADFiles.CutText(Hndle)
        PropSysAccessoriesGrid.CutText(Hndle)
        PropSysSubSystemGrid.CutText(Hndle)
    End Sub
    ''' <summary>
    ''' Deletes through the same eight grids that PasteText reaches.
    ''' </summary>
    Public Sub DeleteText(ByVal Hndle As String)
        PropSymbolGrid.DeleteText(Hndle)
        PropDesignReqrmentGrid.DeleteText(Hndle)
        PropModelDataGrid.DeleteText(Hndle)
        PropAccessoriesGrid.DeleteText(Hndle)
        PropLinkedDocument.DeleteText(Hndle)
        PropLinkedCADFiles.DeleteText(Hndle)
        PropSysAccessoriesGrid.DeleteText(Hndle)
        PropSysSubSystemGrid.DeleteText(Hndle)
    End Sub

    ''' <summary>
    ''' Reaches only the symbol, design requirements, model data and sub-system grids. The
    ''' accessory, document, CAD file and net list grids are not searched.
    ''' </summary>
    Public Sub HighLightItem(ByVal ItemLabel As String)
        PropSymbolGrid.HighligtItem(ItemLabel)
        PropDesignReqrmentGrid.HighligtItem(ItemLabel)
        PropModelDataGrid.HighligtItem(ItemLabel)
        PropSysSubSystemGrid.HighligtItem(ItemLabel)
    End Sub

    ''' <summary>
    ''' Sets the first column width on eight grids, all except the net list grid. Load calls this
    ''' with 100.
    ''' </summary>
    Public Sub SetSpliterDistance(ByVal Distance As Integer)
        PropSymbolGrid.InitialColumnWidth = Distance
        PropDesignReqrmentGrid.InitialColumnWidth = Distance
        PropModelDataGrid.InitialColumnWidth = Distance
        PropAccessoriesGrid.InitialColumnWidth = Distance
        PropLinkedDocument.InitialColumnWidth = Distance
        PropLinkedCADFiles.InitialColumnWidth = Distance
        PropSysAccessoriesGrid.InitialColumnWidth = Distance
        PropSysSubSystemGrid.InitialColumnWidth = Distance
    End Sub
    ''' <summary>
    ''' Expects an array of at least ten strings, indexed by role rather than by order of use. Index
    ''' 0 is fetch, 1 save, 2 the design requirements note button, 3 new, 4 delete, 5 the part-list
    ''' checkbox and 9 the model data edit button. A shorter array throws IndexOutOfRangeException
    ''' before any tooltip is set.
    ''' </summary>
    Public Sub SetToolTips(ByVal ToolTipText() As String)

        Dim GridFetchButtonToolTip As String = ToolTipText(0)
        Dim GridSaveButtonToolTip As String = ToolTipText(1)
        Dim GridDeleteButtonToolTip As String = ToolTipText(4)
        Dim GridNewButtonToolTip As String = ToolTipText(3)
        Dim GridPartListChkToolTip As String = ToolTipText(5)
        Dim GridPortChkToolTip As String = ToolTipText(7)
        Dim GridConnLineSizeToolTip As String = ToolTipText(6)
        Dim GridDesignReqBtnNoteToolTip As String = ToolTipText(2)
        Dim GridNoteButtonToolTip As String = ToolTipText(8)
        Dim GridModelBtnConnectionLineSizeToolTip As String = ToolTipText(9)
        ' The part-list tooltip goes on both the symbol grid and the sub-system grid checkboxes.
        PropSymbolGrid.ToolTip1.SetToolTip(PropSymbolGrid.ChkIncludePartList, GridPartListChkToolTip)
        PropSysSubSystemGrid.ToolTip1.SetToolTip(PropSysSubSystemGrid.ChkIncludePartList, GridPartListChkToolTip)
        PropDesignReqrmentGrid.ToolTip1.SetToolTip(PropDesignReqrmentGrid.NoteButton, GridDesignReqBtnNoteToolTip)
        PropDesignReqrmentGrid.ToolTip1.SetToolTip(PropModelDataGrid.BtnEditData, GridModelBtnConnectionLineSizeToolTip)
        PropModelDataGrid.ToolTip1.SetToolTip(PropModelDataGrid.SaveButton, GridSaveButtonToolTip)
        PropModelDataGrid.ToolTip1.SetToolTip(PropModelDataGrid.FetchButton, GridFetchButtonToolTip)
        PropAccessoriesGrid.ToolTip1.SetToolTip(PropAccessoriesGrid.FetchButton, GridFetchButtonToolTip)
        PropAccessoriesGrid.ToolTip1.SetToolTip(PropAccessoriesGrid.SaveButton, GridSaveButtonToolTip)
        PropAccessoriesGrid.ToolTip1.SetToolTip(PropAccessoriesGrid.NewButton, GridNewButtonToolTip)
        PropAccessoriesGrid.ToolTip1.SetToolTip(PropAccessoriesGrid.DeleteButton, GridDeleteButtonToolTip)
        PropLinkedDocument.ToolTip1.SetToolTip(PropLinkedDocument.FetchButton, GridFetchButtonToolTip)
        PropLinkedDocument.ToolTip1.SetToolTip(PropLinkedDocument.SaveButton, GridSaveButtonToolTip)
        PropLinkedDocument.ToolTip1.SetToolTip(PropLinkedDocument.NewButton, GridNewButtonToolTip)
        PropLinkedDocument.ToolTip1.SetToolTip(PropLinkedDocument.DeleteButton, GridDeleteButtonToolTip)
        PropLinkedCADFiles.ToolTip1.SetToolTip(PropLinkedCADFiles.FetchButton, GridFetchButtonToolTip)
        PropLinkedCADFiles.ToolTip1.SetToolTip(PropLinkedCADFiles.SaveButton, GridSaveButtonToolTip)
        PropLinkedCADFiles.ToolTip1.SetToolTip(PropLinkedCADFiles.NewButton, GridNewButtonToolTip)
        PropLinkedCADFiles.ToolTip1.SetToolTip(PropLinkedCADFiles.DeleteButton, GridDeleteButtonToolTip)
        PropSysAccessoriesGrid.ToolTip1.SetToolTip(PropSysAccessoriesGrid.FetchButton, GridFetchButtonToolTip)
        PropSysAccessoriesGrid.ToolTip1.SetToolTip(PropSysAccessoriesGrid.SaveButton, GridSaveButtonToolTip)
        PropSysAccessoriesGrid.ToolTip1.SetToolTip(PropSysAccessoriesGrid.NewButton, GridNewButtonToolTip)
        PropSysAccessoriesGrid.ToolTip1.SetToolTip(PropSysAccessoriesGrid.DeleteButton, GridDeleteButtonToolTip)
    End Sub

    ''' <summary>
    ''' Reads and writes the model data grid's Save button directly, so a change takes effect at
    ''' once, unlike the stored flags below.
    ''' </summary>
    Public Property ModelSaveButtonEnabled() As Boolean
        Get
            Return PropModelDataGrid.SaveButton.Enabled
        End Get
        Set(ByVal value As Boolean)
            PropModelDataGrid.SaveButton.Enabled = value
        End Set
    End Property
    ''' <summary>
    ''' Changes no control directly; the value is only kept in VarModelDataSaveVisible.
    ''' </summary>
    Public Property ModelSaveButtonVisible() As Boolean
        Get
            Return VarModelDataSaveVisible
        End Get
        Set(ByVal value As Boolean)
            VarModelDataSaveVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in VarModelFetchDataVisible only; no fetch button is changed from here.
    ''' </summary>
    Public Property ModelFetchButtonVisible() As Boolean
        Get
            Return VarModelFetchDataVisible
        End Get
        Set(ByVal value As Boolean)
            VarModelFetchDataVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in VarAcessGridVisible only; the accessory grid's Visible is not changed from here.
    ''' </summary>
    Public Property AcessoryGridVisible() As Boolean
        Get
            Return VarAcessGridVisible
        End Get
        Set(ByVal value As Boolean)
            VarAcessGridVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Kept in VarEnvGridVisible only; no grid in this control is changed from here.
    ''' </summary>
    Public Property EnvelopeGridVisible() As Boolean
        Get
            Return VarEnvGridVisible
        End Get
        Set(ByVal value As Boolean)
            VarEnvGridVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Kept in VarCompleteCardgInfoVisible only; the model data grid is not changed from here.
    ''' </summary>
    Public Property CompleteCartrigeInfoVisible() As Boolean
        Get
            Return VarCompleteCardgInfoVisible
        End Get
        Set(ByVal value As Boolean)
            VarCompleteCardgInfoVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Also set to True by SelectedObjects when a selection shows the part-list checkbox. The
    ''' setter itself changes no control.
    ''' </summary>
    Public Property IncludeinPartListVisible() As Boolean
        Get
            Return VarIncludeinPartListVisible
        End Get
        Set(ByVal value As Boolean)
            VarIncludeinPartListVisible = value
        End Set
    End Property
    ''' <summary>
    ''' Forwards the model data grid's ConnectionLineSize request without the selected item.
    ''' </summary>
    Private Sub PropGrid3_ConnectionLineSize(ByVal sender As Object, ByVal e As System.EventArgs, ByVal SelectedItem As Object) Handles PropModelDataGrid.ConnectionLineSize
        RaiseEvent ConnectionLineSize(Me, e)
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first, so that the child controls exist when the resource
    ''' manager localizes them.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
    End Sub

    ''' <summary>
    ''' Forwards CAD file deletion together with the selected item.
    ''' </summary>
    Private Sub PropLinkedCADFiles_DeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object) Handles PropLinkedCADFiles.DeleteButtonClick
        RaiseEvent CADFilesDeleteButtonClick(Me, e, SelectedItem)
    End Sub

    ''' <summary>
    ''' Forwards the CAD file grid's fetch request.
    ''' </summary>
    Private Sub PropLinkedCADFiles_FetchButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles PropLinkedCADFiles.FetchButtonClick
        RaiseEvent CADFilesFetchButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' Forwards the document grid's fetch request.
    ''' </summary>
    Private Sub PropLinkedDocument_FetchButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles PropLinkedDocument.FetchButtonClick
        RaiseEvent DocumentFetchButtonClick(Me, e)
    End Sub
    ''' <summary>
    ''' Forwards document deletion together with the selected item.
    ''' </summary>
    Private Sub PropLinkedDataGrid_DeleteButtonClick(ByVal sender As Object, ByVal e As EventArgs, ByVal SelectedItem As Object) Handles PropLinkedDocument.DeleteButtonClick
        RaiseEvent DocumentDeleteButtonClick(Me, e, SelectedItem)
    End Sub

    ''' <summary>
    ''' Uses the same rule as the document grid: Delete is enabled only for LinkedDocument or
    ''' LinkedData rows, and no event is raised to the host.
    ''' </summary>
    Private Sub PropLinkedCADFiles_SelectedGridItemChanged(ByVal sender As Object, ByVal e As SelectedGridItemChangedEventArgs) Handles PropLinkedCADFiles.SelectedGridItemChanged
        If TypeOf (e.NewSelection.Value) Is LinkedDocument Or TypeOf (e.NewSelection.Value) Is LinkedData Then
            PropLinkedCADFiles.DeleteButton.Enabled = True
        Else
            PropLinkedCADFiles.DeleteButton.Enabled = False
        End If
    End Sub
End Class
