Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Returns the filled model, an empty model when nothing is tagged, or Nothing when an
    ''' AutoCAD runtime exception aborts the read.
    ''' </summary>
    Public Shared Function GetHyDrawSystemForSubSystemFromModelSpace() As HyDSystem
        Dim oEntitiesSelectionSet As SelectionSet
        Dim oFilter As SelectionFilter
        Dim oTransaction As Transaction
        Dim HyDSys As New HyDSystem
        Dim TV(0) As TypedValue
        ' The transaction starts before Try, so the Finally block always disposes it, and both
        ' selection passes open their entities through it.
        oTransaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
        Try
            Dim sProp As New HyDrawCAD_InsertSymbol.SymbolProperty(ActiveDWGDocument)
            Dim conProp As New HyDrawCAD_Connections.ConnectionProperties(ActiveDWGDocument)
            ' Group code 1001 filters on the extended-data application name, and SelectAll
            ' searches the whole drawing without asking the user, so only entities registered
            ' under this name are returned.
            TV(0) = New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw")
            oFilter = New SelectionFilter(TV)
            Dim SelRes As PromptSelectionResult
            SelRes = ActiveDWGDocument.Editor.SelectAll(oFilter)
            ' A failed or empty selection does not return OK, so the set stays Nothing and the
            ' loop is skipped.
            If SelRes.Status = PromptStatus.OK Then
                oEntitiesSelectionSet = SelRes.Value
            End If
            If Not oEntitiesSelectionSet Is Nothing Then
                Dim s As ObjectId() = oEntitiesSelectionSet.GetObjectIds()
                For Each id As ObjectId In s
                    Dim oEntity As Entity
                    oEntity = oTransaction.GetObject(id, OpenMode.ForRead)
                    If TypeOf (oEntity) Is BlockReference Then
                        Dim sType As String

                        ' The order of checks sets the category: non-component symbols are
                        ' skipped, and a "PORT" type (compared case-insensitively) wins before
                        ' the envelope and connector tests. A block that is both a port and an
                        ' envelope is therefore stored only as a port.
                        If sProp.IsValidSymbol(oEntity) Then
                            sType = sProp.GetComponentType(oEntity)
                            If Not sProp.IsNoneComponentSymbol(oEntity) Then
                                If sType.ToUpper() = "PORT" Then
                                    AddPort(HyDSys, oEntity, sProp)
                                Else
                                    If sProp.IsEnvelope(oEntity) Then
                                        AddEnvelope(HyDSys, oEntity, sProp)
                                    Else
                                        If sProp.IsHyDrawConnector(oEntity) Then
                                            AddConnection(HyDSys, oEntity, conProp)
                                        Else
                                            AddComponent(HyDSys, oEntity, sProp)
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    ElseIf TypeOf (oEntity) Is Polyline Then
                        ' For polylines, a valid connection line takes precedence over an
                        ' envelope, and any other polyline is ignored.
                        If conProp.IsValidConnectionLine(oEntity) Then
                            AddConnection(HyDSys, oEntity, conProp)
                        Else
                            If sProp.IsEnvelope(oEntity) Then
                                AddEnvelope(HyDSys, oEntity, sProp)
                            End If
                        End If
                    End If
                    ' The entity is disposed right after the Add call, so whatever the Add
                    ' routines keep must not depend on the entity staying open.
                    oEntity.Dispose()
                    oEntity = Nothing
                Next
            End If
            ' Add Envelope without Symbols
            ReDim TV(0)
            ' The second pass covers envelope polylines tagged under a separate application
            ' name. A polyline tagged under both names reaches AddEnvelope in both passes.
            TV(0) = New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawEnv")
            oFilter = New SelectionFilter(TV)
            SelRes = ActiveDWGDocument.Editor.SelectAll(oFilter)
            ' The set is reset so that a failed second selection cannot make the loop below
            ' run over the first pass's set again.
            oEntitiesSelectionSet = Nothing
            If SelRes.Status = PromptStatus.OK Then
                oEntitiesSelectionSet = SelRes.Value
            End If
            If Not oEntitiesSelectionSet Is Nothing Then
                Dim s As ObjectId() = oEntitiesSelectionSet.GetObjectIds()
                For Each id As ObjectId In s
                    Dim oEntity As Entity
                    oEntity = oTransaction.GetObject(id, OpenMode.ForRead)
                    If TypeOf (oEntity) Is Polyline Then
                        If sProp.IsEnvelope(oEntity) Then
                            AddEnvelope(HyDSys, oEntity, sProp)
                        End If
                    End If
                    oEntity.Dispose()
                    oEntity = Nothing
                Next
            End If

            oTransaction.Commit()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            oTransaction.Abort()
            Return Nothing
        Finally
            oTransaction.Dispose()

        End Try
        Return HyDSys
    End Function
    ''' <summary>
    ''' Returns the first block reference of the origin block of the document's current long
    ''' transaction, as opened by in-place reference editing. Returns ObjectId.Null when none is
    ''' active or when an AutoCAD error aborts the lookup.
    ''' </summary>
    Public Shared Function GetSubSystemObjId() As ObjectId
        Dim SubSystemObjID As ObjectId
        Dim lockedTransObjId As ObjectId = Core.Application.LongTransactionManager.CurrentLongTransactionFor(ActiveDWGDocument)
        ' The document is locked because the long transaction is opened ForWrite below.
        Using acDocLock As DocumentLock = ActiveDWGDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
            Dim oTransaction As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
            Try
                If lockedTransObjId <> ObjectId.Null Then

                    Dim lt As LongTransaction = lockedTransObjId.GetObject(OpenMode.ForWrite, False)

                    Dim blockIdOfTransaction As ObjectId = lt.OriginBlock

                    Dim bt As BlockTableRecord = blockIdOfTransaction.GetObject(OpenMode.ForRead, False)
                    Dim CloudsObjectIDs As ObjectIdCollection
                    ' With directOnly set to True only direct insertions are collected, and
                    ' only the first one returned is reported, even when the block is inserted
                    ' several times.
                    CloudsObjectIDs = bt.GetBlockReferenceIds(True, False)
                    SubSystemObjID = CloudsObjectIDs(0)
                End If
                oTransaction.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                oTransaction.Abort()

            Finally
                oTransaction.Dispose()
            End Try
        End Using


        Return SubSystemObjID

    End Function
    ''' <summary>
    ''' Reads the component data stored on the symbol and numbers the symbol and its
    ''' accessories. RepalcedItemID goes to the component numbering, and ReplacedSymbolHandle
    ''' names an item to drop from the system model first.
    ''' </summary>
    Public Shared Sub AssignItemID(ByVal SymbolID As ObjectId, Optional ByVal RepalcedItemID As String = "", Optional ByVal ReplacedSymbolHandle As String = "")
        If SymbolID.IsNull Then Exit Sub
        Dim DREGsetting As Settings = CUtility.ReadData(ActiveDWGDocument)
        Dim sPrefix As String = String.Empty
        ' The ISO prefix can later be replaced by the component code when GroupByComponentCode
        ' is on, and that replaced prefix also reaches the accessory numbering.
        If DREGsetting.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then sPrefix = CUtility.GetISOPrefix(ActiveDWGDocument)

        ' One counter serves both the component call and the accessory call for the same
        ' symbol.
        Dim ItemIDNumber As Integer
        Dim sSymbolProperty As New SymbolProperty(ActiveDWGDocument)
        Dim TempSymbol As New ItemIDObjectDetails
        Dim NewItemID As String = String.Empty

        Dim ParentItemID As String = String.Empty
        Dim oTransaction As Transaction
        oTransaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
        Try
            ' The replaced symbol is removed before any numbering, so numbering runs against a
            ' model that no longer holds it.
            If ReplacedSymbolHandle <> String.Empty Then
                ' Remove from System handle Replaced By New Symbol
                If Not ActiveHydrawSystem.GetItembyID(ReplacedSymbolHandle) Is Nothing Then
                    ActiveHydrawSystem.RemoveItembyID(ReplacedSymbolHandle)
                End If
            End If

            Dim oEntity As Entity = oTransaction.GetObject(SymbolID, OpenMode.ForRead)
            Dim ItemIDUtility As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
            ' For an entity that is not a valid symbol nothing is changed, but the transaction
            ' is still committed.
            If sSymbolProperty.IsValidSymbol(oEntity) Then
                Dim CompType As String = sSymbolProperty.GetComponentType(oEntity)

                If Not sSymbolProperty.IsNoneComponentSymbol(oEntity) Then
                    If sSymbolProperty.IsEnvelope(oEntity) Then
                        Dim HydrwEnvelope As New Envelope
                        sSymbolProperty.ReadData(oEntity, HydrwEnvelope)
                        Dim IncludinPartList As Boolean = False
                        ' An envelope gets its own item ID only when it is in the parts list.
                        ' Its accessories are numbered either way, and IncludinPartList tells
                        ' the utility whether the parent is listed.
                        If HydrwEnvelope.InternalProperties("IncludedinPartsList").Value Then
                            If DREGsetting.GroupByComponentCode Then sPrefix = HydrwEnvelope.InternalProperties("ComponentCode").Value
                            ItemIDUtility.AssignNewItemIDToComponent(HydrwEnvelope, True, sPrefix, DREGsetting, SymbolID, ItemIDNumber)
                            IncludinPartList = True
                        End If

                        If HydrwEnvelope.Accessories.Count > 0 Then
                            ' The parent ID is read after numbering, so the accessories are
                            ' numbered from the parent's new ID.
                            ParentItemID = HydrwEnvelope.Symbol.ItemID.Value.ToString().ToString()
                            ItemIDUtility.AssignNewItemIDToAccessories(HydrwEnvelope.Accessories, sPrefix,
                                           IncludinPartList, HydrwEnvelope.ModelData("ModelCode").Value, ItemIDNumber, ParentItemID, DREGsetting, SymbolID, False)
                            ' The accessory IDs are written back to the envelope entity so the
                            ' drawing matches the model.
                            sSymbolProperty.SaveEnvelopeAccessories(oEntity, HydrwEnvelope.Accessories)
                        End If
                    Else
                        Dim HydrwComp As New Component

                        sSymbolProperty.ReadData(oEntity, HydrwComp)
                        Dim IncludinPartList As Boolean = False
                        If HydrwComp.InternalProperties("IncludedinPartsList").Value Then

                            ' The And operator evaluates both sides. Hoses are numbered
                            ' separately unless HoseItemIDSameAsComponent is set, and in that
                            ' case they fall through to the component branch below.
                            If CommonFunctions.IsHoseTypeComponent(HydrwComp) And Not DREGsetting.HoseItemIDSameAsComponent Then
                                ' With manual numbering, the next hose ID from CUtility is
                                ' written straight onto the entity. With automatic numbering,
                                ' ItemIDUtility assigns the ID instead.
                                If Not DREGsetting.AutomaticNumbering Then
                                    Dim HoseID As String = CUtility.GetNewHoseID(ActiveDWGDocument)   ' Get a New Item ID for Hose
                                    sSymbolProperty.UpadateItemID(oEntity, HoseID)
                                Else
                                    ItemIDUtility.AssignNewItemIDToHose(HydrwComp, DREGsetting, SymbolID)
                                End If

                                sSymbolProperty.ChangeItemIDTextHeight(SymbolID, DREGsetting.ItemIDTextSize)
                                sSymbolProperty.DrawBalloon(SymbolID, DREGsetting.HoseBalloonType, False)
                            Else
                                ' The same split between manual and automatic numbering
                                ' applies to ordinary components, and only the automatic path
                                ' uses the component-code prefix and RepalcedItemID.
                                If Not DREGsetting.AutomaticNumbering Then
                                    Dim ItemID As String = CUtility.GetNewItemID(ActiveDWGDocument)
                                    sSymbolProperty.UpadateItemID(oEntity, ItemID)
                                Else
                                    If DREGsetting.GroupByComponentCode Then sPrefix = HydrwComp.InternalProperties("ComponentCode").Value
                                    ItemIDUtility.AssignNewItemIDToComponent(HydrwComp, False, sPrefix, DREGsetting, SymbolID, ItemIDNumber, RepalcedItemID)
                                End If
                                sSymbolProperty.ChangeItemIDTextHeight(SymbolID, DREGsetting.ItemIDTextSize)

                                ' Each symbol gets exactly one balloon style, checked in this
                                ' order: sub-system, then hose (reached only when hoses share
                                ' component numbering), then envelope, then the default
                                ' BalloonType.
                                If sSymbolProperty.IsValidSubSystem(SymbolID) Then
                                    sSymbolProperty.DrawBalloon(SymbolID, DREGsetting.SubSystemBalloonType, False)

                                Else
                                    If CommonFunctions.IsHoseTypeComponent(HydrwComp) Then
                                        sSymbolProperty.DrawBalloon(SymbolID, DREGsetting.HoseBalloonType, False)
                                    Else
                                        If sSymbolProperty.IsEnvelope(SymbolID) Then
                                            sSymbolProperty.DrawEnvelopeBalloon(SymbolID, DREGsetting.BalloonType)
                                        Else
                                            sSymbolProperty.DrawBalloon(SymbolID, DREGsetting.BalloonType, False)
                                        End If

                                    End If
                                End If

                            End If
                            ' Text height and balloons are changed only inside the parts-list
                            ' branch, so an excluded component keeps its current ID display
                            ' and gets no new balloon.
                            IncludinPartList = True
                        End If
                        ' The accessories are numbered even when the parent is excluded. In
                        ' that case IncludinPartList stays False, and the IDs are then saved
                        ' on the component entity.
                        If HydrwComp.Accessories.Count > 0 Then
                            ParentItemID = HydrwComp.Symbol.ItemID.Value.ToString()
                            ItemIDUtility.AssignNewItemIDToAccessories(HydrwComp.Accessories, sPrefix,
                                            IncludinPartList, HydrwComp.ModelData("ModelCode").Value, ItemIDNumber, ParentItemID, DREGsetting, SymbolID, False)
                            sSymbolProperty.SaveAccessories(oEntity, HydrwComp.Accessories)
                        End If


                    End If

                Else
                    ' For a non-component symbol, an envelope is still numbered like a
                    ' component envelope, and any other symbol has its item ID cleared.
                    If sSymbolProperty.IsEnvelope(oEntity) Then  ' Removed equal symbol condition
                        Dim EnvelopeSymbol As New Envelope
                        sSymbolProperty.ReadData(oEntity, EnvelopeSymbol)
                        Dim IncludinPartList As Boolean = False
                        If EnvelopeSymbol.InternalProperties("IncludedinPartsList").Value Then
                            If DREGsetting.GroupByComponentCode Then sPrefix = EnvelopeSymbol.InternalProperties("ComponentCode").Value
                            ItemIDUtility.AssignNewItemIDToComponent(EnvelopeSymbol, True, sPrefix, DREGsetting, SymbolID, ItemIDNumber)
                            IncludinPartList = True
                        End If
                        If EnvelopeSymbol.Accessories.Count > 0 Then
                            ParentItemID = EnvelopeSymbol.Symbol.ItemID.Value.ToString()
                            ' Unlike the component envelope branch, this call always passes
                            ' True for the parent's parts-list flag, whatever
                            ' IncludedinPartsList holds.
                            ItemIDUtility.AssignNewItemIDToAccessories(EnvelopeSymbol.Accessories, sPrefix,
                                           True, EnvelopeSymbol.ModelData("ModelCode").Value, ItemIDNumber, ParentItemID, DREGsetting, SymbolID, False)
                            sSymbolProperty.SaveEnvelopeAccessories(oEntity, EnvelopeSymbol.Accessories)
                        End If
                    Else
                        sSymbolProperty.UpadateItemID(oEntity.ObjectId, String.Empty)
                    End If
                End If
            End If

            oTransaction.Commit()
        Catch
            oTransaction.Abort()
            Throw
        Finally
            oTransaction.Dispose()

        End Try
        sSymbolProperty = Nothing
    End Sub

    ''' <summary>
    ''' Takes component data the caller already holds, so the entity's stored data is not read
    ''' again. Numbering is always automatic here, text height and balloons are left alone,
    ''' accessory IDs are not saved to the entity, and RepalcedItemID also reaches the accessory
    ''' numbering.
    ''' </summary>
    Public Shared Sub AssignItemID(ByVal SymbolID As ObjectId, ByVal HydrwComp As ComponentBase, Optional ByVal RepalcedItemID As String = "", Optional ByVal ReplacedSymbolHandle As String = "")
        If SymbolID.IsNull Or HydrwComp Is Nothing Then Exit Sub
        Dim DREGsetting As Settings = CUtility.ReadData(ActiveDWGDocument)
        Dim sPrefix As String = String.Empty
        If DREGsetting.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then sPrefix = CUtility.GetISOPrefix(ActiveDWGDocument)

        Dim oTransaction As Transaction
        oTransaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
        Try
            If ReplacedSymbolHandle <> String.Empty Then
                ' Remove from System handle Replaced By New Symbol
                If Not ActiveHydrawSystem.GetItembyID(ReplacedSymbolHandle) Is Nothing Then
                    ActiveHydrawSystem.RemoveItembyID(ReplacedSymbolHandle)
                End If
            End If
            Dim oEntity As Entity = oTransaction.GetObject(SymbolID, OpenMode.ForRead)
            Dim ItemIDUtility As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
            Dim CompType As String = HydrwComp.ComponentType
            Dim IncludinPartList As Boolean = False
            Dim ItemIDNumber As Integer
            If HydrwComp.InternalProperties("IncludedinPartsList").Value Then

                ' A hose takes its own numbering unless HoseItemIDSameAsComponent is set, and
                ' only the component branch uses the component-code prefix.
                If CommonFunctions.IsHoseTypeComponent(HydrwComp) And Not DREGsetting.HoseItemIDSameAsComponent Then
                    ItemIDUtility.AssignNewItemIDToHose(HydrwComp, DREGsetting, SymbolID)
                Else
                    If DREGsetting.GroupByComponentCode Then sPrefix = HydrwComp.InternalProperties("ComponentCode").Value
                    ItemIDUtility.AssignNewItemIDToComponent(HydrwComp, False, sPrefix, DREGsetting, SymbolID, ItemIDNumber, RepalcedItemID)
                End If
                IncludinPartList = True
            End If
            ' The accessories are numbered even when the component is excluded from the parts
            ' list, with IncludinPartList passed as False.
            If HydrwComp.Accessories.Count > 0 Then
                Dim ParentItemID As String = HydrwComp.Symbol.ItemID.Value.ToString()
                ItemIDUtility.AssignNewItemIDToAccessories(HydrwComp.Accessories, sPrefix,
                                            IncludinPartList, HydrwComp.ModelData("ModelCode").Value, ItemIDNumber, ParentItemID, DREGsetting, SymbolID, False, RepalcedItemID)

            End If

            oTransaction.Commit()
        Catch
            oTransaction.Abort()

        Finally
            oTransaction.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Either renumbers a component's accessories or clears their IDs, depending on the
    ''' parts-list settings. ItemWithQMarkOnly is passed unchanged to the accessory numbering.
    ''' </summary>
    Public Shared Sub AssignItemIDToCompAccessory(ByVal SymbolID As ObjectId, ByVal HydrwComp As ComponentBase, Optional ByVal ItemWithQMarkOnly As Boolean = True, Optional ByVal FetchFromAcc As Boolean = False, Optional ByVal IsReplaceAccessory As Boolean = False)
        If SymbolID.IsNull Or HydrwComp Is Nothing Then Exit Sub

        Dim DREGsetting As Settings = CUtility.ReadData(ActiveDWGDocument)
        FetchFromAccessory = FetchFromAcc
        Dim CompType As String = HydrwComp.ComponentType
        Dim IncludinPartList As Boolean = False
        ' Ports always keep accessory numbering. Otherwise the condition reduces to "included
        ' Or Not ExcludeAccessories": an excluded component still has its accessories numbered
        ' when ExcludeAccessories is False, and they are cleared when it is True.
        If CompType.ToUpper() = "PORT" Then
            IncludinPartList = True
        Else
            If CBool(HydrwComp.InternalProperties("IncludedinPartsList").Value) Or
                (Not CBool(HydrwComp.InternalProperties("IncludedinPartsList").Value) And Not DREGsetting.ExcludeAccessories) Then
                IncludinPartList = True
            End If
        End If
        If IncludinPartList Then
            Dim sPrefix As String = String.Empty
            If DREGsetting.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then sPrefix = CUtility.GetISOPrefix(ActiveDWGDocument)
            ' No transaction is opened on this path, and any exception is passed on to the caller.
            Try
                Dim ItemIDNumber As Integer
                Dim ItemIDUtility As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
                ItemIDUtility.IsReplaceAccessories = IsReplaceAccessory
                If HydrwComp.Accessories.Count > 0 Then
                    Dim ParentItemID As String = HydrwComp.Symbol.ItemID.Value.ToString()
                    Dim ParentModelCode As String = String.Empty
                    ParentModelCode = HydrwComp.ModelData("ModelCode").Value

                    ' UpdateUplineBom is False only when the accessories are numbered just
                    ' because ExcludeAccessories is off, that is, when the parent component
                    ' itself is excluded.
                    Dim UpdateUplineBom As Boolean = False
                    If CompType.ToUpper() = "PORT" Then
                        UpdateUplineBom = True
                    Else
                        If (HydrwComp.InternalProperties("IncludedinPartsList").Value) Then
                            UpdateUplineBom = True
                        End If
                    End If
                    ItemIDUtility.AssignNewItemIDToAccessories(HydrwComp.Accessories, sPrefix,
                                        UpdateUplineBom, ParentModelCode, ItemIDNumber, ParentItemID, DREGsetting, SymbolID, ItemWithQMarkOnly)
                End If

            Catch
                Throw
            End Try
        Else
            ' Remove Item ID From accessories
            Dim sSymbolProperty As New SymbolProperty(ActiveDWGDocument)
            ' The envelope test decides which update routine and which save routine are used
            ' for every accessory.
            Dim bIsEnvelope As Boolean = sSymbolProperty.IsEnvelope(SymbolID)
            For index As Int32 = 0 To HydrwComp.Accessories.Count - 1 Step 1
                Dim Accessory As Accessory = HydrwComp.Accessories.Item(index)
                ' The model copy is cleared and made read-only, and the call below also clears
                ' the ID shown on the drawing for the accessory at that index.
                HydrwComp.Accessories.Item(index).ItemID.Value = String.Empty
                HydrwComp.Accessories.Item(index).ItemID.IsReadonly = True

                If bIsEnvelope Then
                    sSymbolProperty.UpdateEnvelopeAccessoryID(SymbolID, Accessory.NameID, String.Empty, DREGsetting.ItemIDTextSize, False, index)
                Else
                    sSymbolProperty.UpdateAccessoryItemID(SymbolID, Accessory.NameID, String.Empty, DREGsetting.ItemIDTextSize, False, index)
                End If

            Next
            ' The cleared list is saved back to the entity only when there was at least one
            ' accessory. The entity is opened ForRead, and the saving itself is left to
            ' SymbolProperty.
            If HydrwComp.Accessories.Count > 0 Then
                Dim oTransaction As Transaction
                oTransaction = ActiveDWGDocument.TransactionManager.StartTransaction
                Try
                    Dim oEntity As Entity
                    oEntity = oTransaction.GetObject(SymbolID, OpenMode.ForRead)
                    If bIsEnvelope Then
                        sSymbolProperty.SaveEnvelopeAccessories(oEntity, HydrwComp.Accessories)
                    Else
                        sSymbolProperty.SaveAccessories(oEntity, HydrwComp.Accessories)
                    End If
                    oTransaction.Commit()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    oTransaction.Abort()
                Finally
                    oTransaction.Dispose()
                End Try
            End If
            sSymbolProperty = Nothing
        End If
    End Sub

    ''' <summary>
    ''' When DisplayItemIDAsNo1 is set and the component has accessories, appends the first
    ''' sub-number to the component's item ID. For example, "12" becomes "12-A" with one-digit
    ''' counting and a dash, "12.1" with any other counting and a dot, and "121" with no
    ''' separator.
    ''' </summary>
    Public Shared Sub AddSubItemIDToCompID(ByVal oEntity As Entity, ByVal HydrwComp As ComponentBase, ByVal DRGSetting As Settings, ByVal SymProp As SymbolProperty)
        Dim AccID As String = HydrwComp.Symbol.ItemID.Value
        ' The And operator evaluates both conditions. If either one is False, nothing is
        ' changed and no balloons are redrawn.
        If DRGSetting.DisplayItemIDAsNo1 And HydrwComp.Accessories.Count > 0 Then

            If DRGSetting.AccessoryItemIDCount = Settings.EnumItemIDCount.OneDegit Then
                If DRGSetting.ItemIDSeparator = Settings.EnumItemIDSeparator.Dash Then
                    AccID &= "-" & "A"
                ElseIf DRGSetting.ItemIDSeparator = Settings.EnumItemIDSeparator.Dot Then
                    AccID &= "." & "A"
                Else
                    AccID &= "A"
                End If
            Else
                If DRGSetting.ItemIDSeparator = Settings.EnumItemIDSeparator.Dash Then
                    AccID &= "-" & "1"
                ElseIf DRGSetting.ItemIDSeparator = Settings.EnumItemIDSeparator.Dot Then
                    AccID &= "." & "1"
                Else
                    AccID &= "1"
                End If
            End If
            ' The drawing text changes only for component symbols, and envelopes use their
            ' display-text attribute instead of the item-ID update.
            If Not SymProp.IsNoneComponentSymbol(oEntity) Then
                If SymProp.IsEnvelope(oEntity) Then
                    SymProp.UpdateEnvelopeDisplayText(oEntity.ObjectId, "ItemID", AccID)
                Else
                    SymProp.UpadateItemID(oEntity.ObjectId, AccID)
                End If
            End If
            ' The model value is updated for every symbol, including non-component ones whose
            ' drawing text was left unchanged.
            HydrwComp.Symbol.ItemID.Value = AccID
            ' Balloons are redrawn after the ID change so they show the new value.
            SymProp.ReDrawSymbolsBalloons(oEntity.ObjectId, True, False)


        End If


    End Sub

End Class
