Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.ApplicationServices.DocumentExtension


Imports HyDrawSystem

Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_Connections

Imports VestLocalization


Partial Public Class HyDrawObjectsManager

    Implements IExtensionApplication
    'Document Classes

    ''' <summary>
    ''' Rebuilds the system model for ActiveDWGDocument from scratch and stores it in HyDSystemCol,
    ''' replacing any earlier model for that window. It locks the document and reads objects through
    ''' an open/close transaction, and otherwise repeats IntialiseObjectManager step for step.
    ''' </summary>
    Friend Sub PopulateObjectManager()


        ' The MDI active document is used only when ActiveDWGDocument is still unset. If it
        ' already points at another document, that document is the one scanned and keyed.
        If ActiveDWGDocument Is Nothing Then ActiveDWGDocument = Core.Application.DocumentManager.MdiActiveDocument

        Dim oSymbolProps As New HyDrawCAD_InsertSymbol.SymbolProperty(ActiveDWGDocument)
        Dim oConnectionProps As New ConnectionProperties(ActiveDWGDocument)

        ' The protected auto-write lock lets the scan run even when the caller does not already
        ' hold a lock on the document.
        Using DwgLock = ActiveDWGDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

            Using tr As OpenCloseTransaction = ActiveDWGDocument.Database.TransactionManager.StartOpenCloseTransaction
                Try

                    Dim SymbolFilterValues(0) As TypedValue
                    Dim ents As ObjectId()
                    Dim oHYDItem As Entity

                    Dim oDwgDataBase As Database = ActiveDWGDocument.Database
                    Dim oEditor As Editor = ActiveDWGDocument.Editor
                    SymbolFilterValues.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw"), 0)
                    Dim oHYDSymbolFilter As New SelectionFilter(SymbolFilterValues)
                    ' A fresh system is assigned before any entity is read, so
                    ' ReadSymbolProperties fills an empty model. Event handling also switches to
                    ' this instance at this point.
                    ActiveHydrawSystem = New HyDSystem

                    Dim oBlockTable As BlockTable
                    Dim oBlockTableRecord As BlockTableRecord

                    ' Open the Block table record Model space for read

                    oBlockTable = tr.GetObject(oDwgDataBase.BlockTableId, OpenMode.ForRead)
                    oBlockTableRecord = tr.GetObject(oBlockTable(BlockTableRecord.ModelSpace), OpenMode.ForRead)

                    ' Keyed by the window handle, the same key used for HyDSystemCol at the end of
                    ' the method.
                    If ModelSpaceObjectIDs.ContainsKey(ActiveDWGDocument.Window.Handle) = False Then
                        ModelSpaceObjectIDs.Add(ActiveDWGDocument.Window.Handle, oBlockTableRecord.ObjectId)
                    End If


                    ' SelectAll applies the filter to the whole drawing without prompting the
                    ' user. Group code 1001 matches entities whose extended data is registered
                    ' under the symbol application name.
                    Dim oHYDSymbolSelectionRes As PromptSelectionResult = oEditor.SelectAll(oHYDSymbolFilter)
                    Dim oHYDSymbolSSet As SelectionSet = oHYDSymbolSelectionRes.Value
                    If oHYDSymbolSelectionRes.Status = PromptStatus.OK Then oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                    If Not oHYDSymbolSSet Is Nothing Then
                        ents = oHYDSymbolSSet.GetObjectIds
                        ' Each tagged entity is opened read-only and passed to
                        ' ReadSymbolProperties together with the shared property readers. The
                        ' order of entities follows the selection set.
                        For Each item As ObjectId In ents
                            oHYDItem = tr.GetObject(item, OpenMode.ForRead)


                            ReadSymbolProperties(oHYDItem, oSymbolProps, oConnectionProps)
                        Next
                    End If

                    Dim EnvelopeFilterValues(0) As TypedValue
                    EnvelopeFilterValues.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawEnv"), 0)
                    Dim oHYDSymbolEnvFilter As New SelectionFilter(EnvelopeFilterValues)

                    ' Envelope entities are read only after every symbol entity has been read.
                    ' They are filtered by a second extended data application name and added to
                    ' the same system.
                    oHYDSymbolSelectionRes = oEditor.SelectAll(oHYDSymbolEnvFilter)
                    oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                    If oHYDSymbolSelectionRes.Status = PromptStatus.OK Then oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                    Dim oTime = Now.TimeOfDay

                    If Not oHYDSymbolSSet Is Nothing Then
                        ents = oHYDSymbolSSet.GetObjectIds
                        For Each item As ObjectId In ents
                            oHYDItem = tr.GetObject(item, OpenMode.ForRead)


                            ReadSymbolProperties(oHYDItem, oSymbolProps, oConnectionProps)
                        Next
                    End If

                    ' System-level accessories are read last, once every symbol and envelope
                    ' entity is in the model.
                    oSymbolProps.ReadSystemAccessory(ActiveHydrawSystem)

                    tr.Commit()
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Only AutoCAD runtime exceptions are caught. After an abort, the message is
                    ' written to the command line and the previous model for the window is kept; a
                    ' window without one gets the partly filled system below.
                    ' Other exception types leave the method before HyDSystemCol is updated.
                    tr.Abort()
                    ActiveDWGDocument.Editor.WriteMessage(vbLf & ex.Message)
                    If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) Then ActiveHydrawSystem = HyDSystemCol(ActiveDWGDocument.Window.Handle) : Exit Sub
                End Try
            End Using
        End Using

        oConnectionProps = Nothing

        ' The existing entry is removed first because Dictionary.Add throws on a duplicate key.
        ' This way each window handle always maps to the most recent scan.
        If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) = True Then HyDSystemCol.Remove(ActiveDWGDocument.Window.Handle)
        HyDSystemCol.Add(ActiveDWGDocument.Window.Handle, ActiveHydrawSystem)


    End Sub

    ''' <summary>
    ''' Shared version of the same scan. It does not lock the document and reads through a regular
    ''' transaction, so it needs no instance of the class. The results go into the same shared
    ''' collections as PopulateObjectManager.
    ''' </summary>
    Public Shared Sub IntialiseObjectManager()


        If ActiveDWGDocument Is Nothing Then ActiveDWGDocument = Core.Application.DocumentManager.MdiActiveDocument

        Dim oSymbolProps As New HyDrawCAD_InsertSymbol.SymbolProperty(ActiveDWGDocument)
        Dim oConnectionProps As New ConnectionProperties(ActiveDWGDocument)

        ' A standard transaction is used here, and no document lock is taken in this method.
        Using tr As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
            Try

                Dim SymbolFilterValues(0) As TypedValue
                Dim ents As ObjectId()
                Dim oHYDItem As Entity

                Dim oDwgDataBase As Database = ActiveDWGDocument.Database
                Dim oEditor As Editor = ActiveDWGDocument.Editor
                SymbolFilterValues.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw"), 0)
                Dim oHYDSymbolFilter As New SelectionFilter(SymbolFilterValues)
                ActiveHydrawSystem = New HyDSystem

                Dim oBlockTable As BlockTable
                Dim oBlockTableRecord As BlockTableRecord

                ' Open the Block table record Model space for read

                oBlockTable = tr.GetObject(oDwgDataBase.BlockTableId, OpenMode.ForRead)
                oBlockTableRecord = tr.GetObject(oBlockTable(BlockTableRecord.ModelSpace), OpenMode.ForRead)

                ' The first scan of a window records its model space id, and later scans leave
                ' that id unchanged.
                If ModelSpaceObjectIDs.ContainsKey(ActiveDWGDocument.Window.Handle) = False Then
                    ModelSpaceObjectIDs.Add(ActiveDWGDocument.Window.Handle, oBlockTableRecord.ObjectId)
                End If


                Dim oHYDSymbolSelectionRes As PromptSelectionResult = oEditor.SelectAll(oHYDSymbolFilter)
                Dim oHYDSymbolSSet As SelectionSet = oHYDSymbolSelectionRes.Value
                If oHYDSymbolSelectionRes.Status = PromptStatus.OK Then oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                If Not oHYDSymbolSSet Is Nothing Then
                    ents = oHYDSymbolSSet.GetObjectIds
                    For Each item As ObjectId In ents
                        oHYDItem = tr.GetObject(item, OpenMode.ForRead)


                        ReadSymbolProperties(oHYDItem, oSymbolProps, oConnectionProps)
                    Next
                End If

                Dim EnvelopeFilterValues(0) As TypedValue
                EnvelopeFilterValues.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawEnv"), 0)
                Dim oHYDSymbolEnvFilter As New SelectionFilter(EnvelopeFilterValues)

                ' This is the second pass, over entities tagged with the envelope application
                ' name, after all symbols have been read.
                oHYDSymbolSelectionRes = oEditor.SelectAll(oHYDSymbolEnvFilter)
                oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                If oHYDSymbolSelectionRes.Status = PromptStatus.OK Then oHYDSymbolSSet = oHYDSymbolSelectionRes.Value
                Dim oTime = Now.TimeOfDay

                If Not oHYDSymbolSSet Is Nothing Then
                    ents = oHYDSymbolSSet.GetObjectIds
                    For Each item As ObjectId In ents
                        oHYDItem = tr.GetObject(item, OpenMode.ForRead)


                        ReadSymbolProperties(oHYDItem, oSymbolProps, oConnectionProps)
                    Next
                End If

                ' Accessories of the whole system are read after all entities, matching the order
                ' used in PopulateObjectManager.
                oSymbolProps.ReadSystemAccessory(ActiveHydrawSystem)

                tr.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                tr.Abort()
                ActiveDWGDocument.Editor.WriteMessage(vbLf & ex.Message)
                If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) Then ActiveHydrawSystem = HyDSystemCol(ActiveDWGDocument.Window.Handle) : Exit Sub
            End Try
        End Using

        oConnectionProps = Nothing

        ' Replaces any earlier model for this window, so HyDSystemCol holds one system per open
        ' document window.
        If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) = True Then HyDSystemCol.Remove(ActiveDWGDocument.Window.Handle)
        HyDSystemCol.Add(ActiveDWGDocument.Window.Handle, ActiveHydrawSystem)


    End Sub


    Sub Log(ByVal str As String)
    End Sub

    ''' <summary>
    ''' Part list refreshes for a changed object accessory pass the object's ShapeID, the changed
    ''' property and the accessory's NameID as the key. This lets the table locate the accessory row
    ''' under that object.
    ''' </summary>
    Private Shared Sub oHydrwSystem_ObjectAccesryItemIDChanged(sender As Object, e As ObjectAccesryChangedEventArgs) Handles ActiveHydrawSystem.ObjectAccesryItemIDChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, e.AccessryChanged.NameID)
    End Sub

    Private Shared Sub oHydrwSystem_ObjectAccesryModelDataChanged(sender As Object, e As ObjectAccesryChangedEventArgs) Handles ActiveHydrawSystem.ObjectAccesryModelDataChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, e.AccessryChanged.NameID)
    End Sub

    ''' <summary>
    ''' Changes to the object itself pass "Comp" as the key instead of an accessory name, so the
    ''' component row of that ShapeID is the one refreshed.
    ''' </summary>
    Private Shared Sub oHydrwSystem_ObjectAssemblyIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectAssemblyIDChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, "Comp")
    End Sub

    ''' <summary>
    ''' A change of balloon type does not touch the part list.
    ''' </summary>
    Private Shared Sub oHydrwSystem_ObjectBalloonTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectBalloonTypeChanged

    End Sub

    Private Shared Sub oHydrwSystem_ObjectDesignDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectDesignDataValeChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, "Comp")
    End Sub

    ''' <summary>
    ''' Display state, physical connection and symbol type changes likewise leave the part list as
    ''' it is.
    ''' </summary>
    Private Shared Sub oHydrwSystem_ObjectDisplayStateChanged(sender As Object, e As ObjectDiaplayStateChangedEventArgs) Handles ActiveHydrawSystem.ObjectDisplayStateChanged
    End Sub

    Private Shared Sub oHydrwSystem_ObjectItemIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectItemIDChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, "Comp")
    End Sub

    Private Shared Sub oHydrwSystem_ObjectModelDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectModelDataValeChanged

        Call UpdatePartListTable(e.ObjectChanged.Symbol.ShapeID, e.PropertyChanged, "Comp")
    End Sub

    Private Shared Sub oHydrwSystem_ObjectPhysicalConnectionChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectPhysicalConnectionChanged
    End Sub

    Private Shared Sub oHydrwSystem_ObjectSymbolTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs) Handles ActiveHydrawSystem.ObjectSymbolTypeChanged
    End Sub

    ''' <summary>
    ''' System accessories belong to no object, so the ShapeID is Nothing and the key is "SYS"
    ''' joined to the accessory NameID. For example, a NameID of Tank gives the key SYSTank.
    ''' </summary>
    Private Shared Sub oHydrwSystem_SystemAccesryItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles ActiveHydrawSystem.SystemAccesryItemIDChanged

        Call UpdatePartListTable(Nothing, e.PropertyChanged, "SYS" & e.AccessryChanged.NameID)
    End Sub

    ''' <summary>
    ''' Model data changes on a system accessory use the same Nothing ShapeID and the same "SYS"
    ''' prefixed key as item ID changes.
    ''' </summary>
    Private Shared Sub oHydrwSystem_SystemAccesryModelDataChanged(sender As Object, e As AccesryPropertyChangedEventArgs) Handles ActiveHydrawSystem.SystemAccesryModelDataChanged

        Call UpdatePartListTable(Nothing, e.PropertyChanged, "SYS" & e.AccessryChanged.NameID)
    End Sub
End Class
