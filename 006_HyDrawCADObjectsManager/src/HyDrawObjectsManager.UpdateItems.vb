Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawSystem
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD2020_Utility.Settings
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_Connections

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication
    ''' <summary>
    ''' Rebuilds the in-memory model entries for the given symbols. Each handle's old entry is
    ''' removed first, then re-read from the drawing. A symbol that is no longer recognised
    ''' therefore simply drops out of the model. System accessories are reloaded beforehand when
    ''' requested.
    ''' </summary>
    Public Shared Sub UpdateActiveHyDrawSystem(ByVal SymbolIDCollection As ObjectIdCollection, ByVal IsSystemAccessoriesUpdated As Boolean)
        ' The shared document reference is refreshed on every call, so later reads and the
        ' raised events always target the drawing that is active now.
        ActiveDWGDocument = Core.Application.DocumentManager.MdiActiveDocument
        Dim SymbolProperty As SymbolProperty = New SymbolProperty(ActiveDWGDocument)
        Dim ConnectionProperty As ConnectionProperties
        Dim Entity As Entity
        Dim SymbolID As ObjectId
        Dim ComponentType As String
        ' System accessories are cleared and re-read from the document before any symbol work.
        ' With an empty ID collection, this is the only notification listeners get.
        If IsSystemAccessoriesUpdated Then
            ActiveHydrawSystem.Accessories.RemoveAll()
            SymbolProperty.ReadSystemAccessory(ActiveHydrawSystem)
            RaiseEvent ActiveHyDrawSystemUpdated(Nothing, ActiveDWGDocument)
        End If
        ' When both a non-empty collection and the accessories flag are given, listeners are
        ' notified twice: once here and once after the loop.
        If (SymbolIDCollection.Count = 0) Then Exit Sub
        ConnectionProperty = New ConnectionProperties(ActiveDWGDocument)
        ' One transaction covers the whole batch. If an AutoCAD exception occurs, the
        ' remaining symbols are skipped. Entries already added to ActiveHydrawSystem stay in
        ' place, because that in-memory model is not part of the transaction.
        Using transaction As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
            Try
                For Each SymbolID In SymbolIDCollection

                    If ActiveHydrawSystem Is Nothing Then
                        IntialiseObjectManager()
                    End If
                    ' Removing by handle before re-reading keeps one entry per symbol. A
                    ' symbol listed twice in the collection is read twice but stored once.
                    If Not ActiveHydrawSystem.GetItembyID(SymbolID.Handle.Value) Is Nothing Then
                        ActiveHydrawSystem.RemoveItembyID(SymbolID.Handle.Value)
                    End If
                    Entity = transaction.GetObject(SymbolID, OpenMode.ForRead)
                    ' Reference-edit mode accepts any owner. Outside it, only entities owned
                    ' by model space are processed, compared case-insensitively.
                    If (Entity.BlockName.ToUpper = ("*Model_Space").ToUpper And Not SymbolProperty.IsRefEditMode(ActiveDWGDocument)) Or SymbolProperty.IsRefEditMode(ActiveDWGDocument) Then

                        If SymbolProperty.IsValidSymbol(Entity) Then
                            ' This shared flag is only ever set to True here, never reset, so
                            ' it records that at least one valid symbol was processed.
                            ActiveSystemUpdated = True
                            ComponentType = SymbolProperty.GetComponentType(Entity)
                            ' Symbols marked as non-component pass the validity check but add
                            ' nothing to the model.
                            If SymbolProperty.IsNoneComponentSymbol(Entity) = False Then
                                ' The component type is tested first, so a symbol typed "PORT"
                                ' is stored as a port even if it would also match the envelope
                                ' or connector tests.
                                If ComponentType.ToUpper = "PORT" Then
                                    Dim port As New Port
                                    SymbolProperty.ReadData(Entity, port)
                                    If Not port Is Nothing Then
                                        ActiveHydrawSystem.Ports.Add(port)
                                        UpdateforObjectManager(SymbolID, port)
                                    End If

                                ElseIf SymbolProperty.IsEnvelope(Entity) Then
                                    Dim Envelope As New Envelope
                                    SymbolProperty.ReadData(Entity, Envelope)
                                    If Not Envelope Is Nothing Then
                                        ActiveHydrawSystem.Envelopes.Add(Envelope)
                                        UpdateforObjectManager(SymbolID, Envelope)
                                    End If

                                ElseIf SymbolProperty.IsHyDrawConnector(Entity) Then

                                    ' Connector symbols go into Connections only. They are
                                    ' never passed to UpdateforObjectManager, so their data
                                    ' never reaches the parts list.
                                    Dim oConnection As New HyDrawSystem.Connection
                                    ConnectionProperty.ReadData(Entity, oConnection)
                                    If Not oConnection Is Nothing Then
                                        ActiveHydrawSystem.Connections.Add(oConnection)
                                    End If
                                Else
                                    Dim Component As New Component

                                    SymbolProperty.ReadData(Entity, Component)
                                    If Not Component Is Nothing Then
                                        ActiveHydrawSystem.Components.Add(Component)
                                        UpdateforObjectManager(SymbolID, Component)
                                    End If
                                End If
                            End If
                        ElseIf ConnectionProperty.IsValidConnectionLine(Entity) Then
                            Dim oConnection As New HyDrawSystem.Connection
                            ConnectionProperty.ReadData(Entity, oConnection)
                            If Not oConnection Is Nothing Then
                                ActiveHydrawSystem.Connections.Add(oConnection)
                            End If

                        ElseIf SymbolProperty.IsEnvelope(Entity) Then
                            Dim Envelope As New Envelope
                            SymbolProperty.ReadData(Entity, Envelope)
                            If Not Envelope Is Nothing Then
                                ActiveHydrawSystem.Envelopes.Add(Envelope)
                                UpdateforObjectManager(SymbolID, Envelope)
                            End If
                        End If
                    End If
                Next
                transaction.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                transaction.Abort()
                Throw
            End Try
        End Using
        ConnectionProperty = Nothing
        SymbolProperty = Nothing
        ' This notification is raised after every non-empty batch that completes, whether or
        ' not any symbol was valid.
        RaiseEvent ActiveHyDrawSystemUpdated(Nothing, ActiveDWGDocument)
    End Sub

    ''' <summary>
    ''' Pushes one freshly read item's data into the parts list table, keyed by the symbol's
    ''' handle value. HydrwComp is late-bound, so it must expose ModelData, DesignData and
    ''' Accessories at run time.
    ''' </summary>
    Private Shared Sub UpdateforObjectManager(ByVal SymbolID As ObjectId, ByVal HydrwComp As Object)
        If IspartListTableAvailable() Then
            ' Ports contribute no model or design rows, but their accessories are still
            ' written below.
            If Not TypeOf HydrwComp Is Port Then
                For Each spec As PropertySpec In HydrwComp.ModelData
                    ' Component rows use the category "Comp", while accessory rows use the
                    ' accessory's NameID, so the table can tell them apart.
                    UpdatePartListTable(SymbolID.Handle.Value, spec, "Comp")

                Next
                For Each spec As PropertySpec In HydrwComp.DesignData
                    UpdatePartListTable(SymbolID.Handle.Value, spec, "Comp")

                Next
            End If

            If HydrwComp.Accessories.Count > 0 Then
                For Each Acc As Accessory In HydrwComp.Accessories
                    For Each spec As PropertySpec In Acc.ModelData

                        UpdatePartListTable(SymbolID.Handle.Value, spec, Acc.NameID)

                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves a balloon type string by delegating to CUtility.
    ''' </summary>
    Private Function GetBalloonTypeIndex(ByVal BalloonTypeString As String) As EnumBalloonType
        Return CUtility.GetBalloonTypeIndex(BalloonTypeString)
    End Function
    ''' <summary>
    ''' Rewrites parts-list rows from items already held in ActiveHydrawSystem, without
    ''' re-reading the drawing. The model must already contain these handles, for example from
    ''' UpdateActiveHyDrawSystem. Handles with no entry give Nothing and are skipped.
    ''' </summary>
    Public Shared Sub UpdatePartListTableforActiveSystem(ByVal SymbolIDCollection As ObjectIdCollection, ByVal IsSystemAccessoriesUpdated As Boolean)
        Dim HydraComp As Object
        Dim SymbolID As ObjectId
        If IspartListTableAvailable() = False Then Exit Sub
        For Each SymbolID In SymbolIDCollection
            HydraComp = ActiveHydrawSystem.GetItembyID(SymbolID.Handle.Value)
            ' Only components and envelopes are written. Ports and connections found by handle
            ' are ignored here.
            If TypeOf HydraComp Is Component Or TypeOf HydraComp Is Envelope Then
                ' Rows here are keyed by the symbol's ShapeID, not its handle value, and use
                ' the category "COMP". For each item, the ItemID row is written first,
                ' followed by model data and design data.
                UpdatePartListTable(HydraComp.Symbol.ShapeID, HydraComp.Symbol.ItemID, "COMP")
                For Each spec As PropertySpec In HydraComp.ModelData
                    UpdatePartListTable(HydraComp.Symbol.ShapeID, spec, "COMP")
                Next
                For Each spec As PropertySpec In HydraComp.DesignData
                    UpdatePartListTable(HydraComp.Symbol.ShapeID, spec, "COMP")
                Next
                If HydraComp.Accessories.Count > 0 Then
                    For K As Integer = 0 To HydraComp.Accessories.Count - 1
                        ' Each accessory gets its ItemID row first, then its model-data rows,
                        ' all under its NameID.
                        UpdatePartListTable(HydraComp.Symbol.ShapeID, HydraComp.Accessories(K).itemID, HydraComp.Accessories(K).NameID)
                        For Each spec As PropertySpec In HydraComp.Accessories(K).ModelData
                            UpdatePartListTable(HydraComp.Symbol.ShapeID, spec, HydraComp.Accessories(K).NameID)
                        Next
                    Next
                End If
            End If
        Next
        If IsSystemAccessoriesUpdated Then
            If ActiveHydrawSystem.Accessories.Count > 0 Then
                For K = 0 To ActiveHydrawSystem.Accessories.Count - 1
                    ' System accessories belong to no symbol, so the key is Nothing. The
                    ' category is prefixed with "SYS"; for example, NameID "A1" becomes
                    ' "SYSA1".
                    UpdatePartListTable(Nothing, ActiveHydrawSystem.Accessories(K).ItemID, "SYS" & ActiveHydrawSystem.Accessories(K).NameID)
                    For Each spec As PropertySpec In ActiveHydrawSystem.Accessories(K).ModelData
                        UpdatePartListTable(Nothing, spec, "SYS" & ActiveHydrawSystem.Accessories(K).NameID)
                    Next
                Next
            End If
        End If
    End Sub
End Class
