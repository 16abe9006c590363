Imports System.Security
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_Connections
Imports HyDrawSystem
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports VestLocalization
Imports System.Security.Cryptography
Imports HyDrawCAD_InsertSymbol
Imports HyDrawObjectsManagerInit

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

    Public Shared Sub UpdatePartListTableForReplace(ByVal OldSymbolHandle As String, ByVal NewSymbolHandle As String)

        Dim doc As Document = acadApp.DocumentManager.MdiActiveDocument
        Dim sfilter As SelectionFilter
        Dim sset As SelectionSet
        Dim presult As PromptSelectionResult
        Dim values(0) As TypedValue
        ' The filter keeps only entities that carry extended data registered under the parts-list
        ' application name, so only parts-list tables and other tagged entities are selected.
        values.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList"), 0)
        sfilter = New SelectionFilter(values)
        presult = doc.Editor.SelectAll(sfilter)
        sset = presult.Value
        If presult.Status = PromptStatus.OK Then
            sset = presult.Value
            If Not sset Is Nothing Then

                Dim tr As Transaction = doc.Database.TransactionManager.StartTransaction

                ' A protected auto-write lock is taken so the tables can be written even when this
                ' is called from an event handler outside a command's own document lock.
                Dim dl As DocumentLock = doc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                Try

                    Dim Ids As ObjectId()
                    ' Each selected id is opened read-only first; only entities that turn out to
                    ' be tables are upgraded to write.
                    Ids = sset.GetObjectIds()
                    Dim Id As ObjectId
                    For Each Id In Ids
                        Dim ent As Entity
                        ent = tr.GetObject(Id, OpenMode.ForRead)
                        If TypeOf (ent) Is Table Then
                            Dim tbl As Table
                            tbl = ent
                            ' SetCustomData below needs write access, so the table is upgraded
                            ' from the read open before any row is visited.
                            tbl.UpgradeOpen()
                            Dim newParts As Boolean = False
                            Dim result As Boolean
                            Dim exc As Autodesk.AutoCAD.Runtime.Exception

                            Dim Handle As String

                            ' Every row is scanned, header rows included; a row without a "Handle"
                            ' custom value is simply passed over.
                            For i As Integer = 0 To tbl.Rows.Count - 1
                                result = True
                                ' Read it
                                Try
                                    ' GetCustomData throws an AutoCAD exception for a row with no
                                    ' "Handle" key; the catch clears result so that row is skipped
                                    ' instead of aborting the whole update.
                                    Handle = CType(tbl.Rows(i).GetCustomData("Handle"), String)
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    exc = ex
                                    result = False
                                End Try
                                If result Then
                                    ' The match is by whole key handle, so a row holding several
                                    ' keys has just the old one swapped. For example,
                                    ' "KEY673_COMP;KEY1673_SEAL" with old "673" and new "701"
                                    ' becomes "KEY701_COMP;KEY1673_SEAL".
                                    If Handle.Contains("KEY" & OldSymbolHandle & "_") Then

                                        Dim replacedHandle As String = Handle.Replace("KEY" & OldSymbolHandle & "_", "KEY" & NewSymbolHandle & "_")

                                        tbl.Rows(i).SetCustomData("Handle", replacedHandle)
                                    End If
                                End If

                            Next

                        End If
                    Next
                    ' All tables share one transaction, so either every rewritten row is committed
                    ' together or, on an AutoCAD exception, none are.
                    tr.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    tr.Abort()
                Finally
                    ' The transaction is disposed before the document lock is released, in both
                    ' the success and the failure path.
                    tr.Dispose()
                    dl.Dispose()

                End Try

            End If

        End If

    End Sub

    Private Sub CommandCancelledHandler(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        ' Only a cancelled copy or grip-stretch is handled here, because symbols those commands
        ' appended before the cancel stay in the drawing and must still join the active system.
        If e.GlobalCommandName.ToUpper = "COPY" Or e.GlobalCommandName.ToUpper = "_COPY" Or e.GlobalCommandName.ToUpper = "GRIP_STRETCH" Then
            If NewSymbols.Count > 0 Then
                Dim newParts As Boolean = True

                ' The settings are read once and shared by every new symbol; the ISO prefix is
                ' fetched only when the ISO naming style is on, otherwise it stays empty.
                Dim HydrawSettings As HyDrawCAD2020_Utility.Settings = HyDrawCAD2020_Utility.CUtility.ReadData(acadApp.DocumentManager.MdiActiveDocument)

                Dim localizedLevels As New Microsoft.VisualBasic.Collection
                Dim levelValues As New Microsoft.VisualBasic.Collection
                Dim prefix As String = String.Empty

                If HydrawSettings.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then
                    prefix = HyDrawCAD2020_Utility.CUtility.GetISOPrefix(ActiveDWGDocument)
                End If

                Call New SymbolProperty(ActiveDWGDocument).JoinCopiedDisplayTexts(NewSymbols)
                For Each item As ObjectId In NewSymbols
                    ' Symbols appended and then erased within the same command are skipped, so
                    ' nothing erased is added to the system.
                    If Not item.IsErased And Not item.IsEffectivelyErased Then
                        AddNewItemsToActiveHyDrawSystem(item, newParts, prefix, HydrawSettings, localizedLevels, levelValues)
                    End If
                Next
            End If

            ' Both collections are replaced with fresh instances so the next command starts with
            ' nothing pending.
            NewSymbols = New ObjectIdCollection
            ModifiedObjects = New ObjectIdCollection

            ' Listeners are notified at most once per command, and only when some handler has set
            ' the flag; the flag is then cleared for the next command.
            If ActiveSystemUpdated Then
                RaiseEvent ActiveHyDrawSystemUpdated(Nothing, ActiveDWGDocument)

            End If
            ActiveSystemUpdated = False
        End If
        ' A cancelled slow command gets its database handlers back, as CommandEndedHandler does.
        If e.GlobalCommandName <> String.Empty AndAlso CommandsToExcludeForSlowness.Contains(e.GlobalCommandName.ToUpper) Then
            AddHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
            AddHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
            AddHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
            AddHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)
            AddHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)
        End If
    End Sub
    Private Sub CommandWillStartHandler(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)

        ' The event is forwarded before any filtering, so subscribers also see undo and unnamed
        ' commands.
        RaiseEvent CommandWillStart(sender, e)


        ' An unnamed command or undo ("U") leaves the database handlers attached.
        If e.GlobalCommandName = String.Empty Or e.GlobalCommandName.ToUpper = "U" Then
            Exit Sub
        End If

        ' For commands listed as slow, the per-object database handlers are detached for the
        ' length of the command; CommandEndedHandler attaches them again with the same names, so
        ' the two lists must stay in step.
        If CommandsToExcludeForSlowness.Contains(e.GlobalCommandName.ToUpper) Then

            RemoveHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
            RemoveHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
            RemoveHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
            RemoveHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)
            RemoveHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)

        End If

    End Sub
    Private Sub CommandEndedHandler(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        RaiseEvent CommandEnded(sender, e)

        ' This instance may be replaced while new symbols are processed and is released near the
        ' end of the method.
        Dim SymProperty As New SymbolProperty(ActiveDWGDocument)


        ' Block-editing commands take a separate path: they switch the active system and then
        ' return early, skipping new-symbol and modified-item processing.
        If e.GlobalCommandName.ToUpper = "-BEDIT" Or e.GlobalCommandName.ToUpper = "BCLOSE" _
                                        Or e.GlobalCommandName.ToUpper = "REFEDIT" Or e.GlobalCommandName.ToUpper = "REFCLOSE" Or e.GlobalCommandName.ToUpper = "EDITSYMBOL" Then
            ' "-BEDIT", "REFEDIT" and "EDITSYMBOL" contain "EDIT" and select the subsystem system;
            ' "BCLOSE" and "REFCLOSE" fall to the CLOSE branch and restore the document's own
            ' system.
            If e.GlobalCommandName.Contains("EDIT") Then


                ' When model space yields no subsystem system, the system stored for the document
                ' window is used instead.
                ActiveHydrawSystem = GetHyDrawSystemForSubSystemFromModelSpace()

                If ActiveHydrawSystem Is Nothing Then
                    ActiveHydrawSystem = HyDSystemCol.Item(ActiveDWGDocument.Window.Handle)
                End If

            ElseIf e.GlobalCommandName.EndsWith("CLOSE") Then
                ActiveHydrawSystem = HyDSystemCol.Item(ActiveDWGDocument.Window.Handle)

            End If

            RaiseEvent BlockEditingCommandEnded(sender, e)
            ' Pending ids are discarded because objects touched inside a block editor are not
            ' tracked as drawing symbols.
            NewSymbols = New ObjectIdCollection
            ModifiedObjects = New ObjectIdCollection
            ' The handlers are re-attached here because the early exit below skips the shared
            ' re-attach step at the end of the method.
            If e.GlobalCommandName <> String.Empty Then
                If Not e.GlobalCommandName.ToUpper = "U" Then

                    If CommandsToExcludeForSlowness.Contains(e.GlobalCommandName.ToUpper) Then

                        AddHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
                        AddHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
                        AddHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
                        AddHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)
                        AddHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)

                    End If
                End If
            End If
            Exit Sub

        ElseIf e.GlobalCommandName.ToUpper = "QUIT" Or e.GlobalCommandName.ToUpper = "CLOSE" Then
            ' Quit and close return before the collections are reset and before the update event
            ' is raised.
            Exit Sub
        ElseIf Me.CommandstoHandle.Contains(e.GlobalCommandName.ToUpper) Then


            If NewSymbols.Count > 0 Then
                Dim newParts As Boolean = True
                ' Commands in the item-id list already carry item ids on their symbols, so
                ' newParts is cleared and the symbols are not treated as new parts.
                If commandsWithItemID.Contains(e.GlobalCommandName.ToUpper) Then
                    newParts = False
                End If
                Dim HydrawSettings As HyDrawCAD2020_Utility.Settings = HyDrawCAD2020_Utility.CUtility.ReadData(acadApp.DocumentManager.MdiActiveDocument)

                Dim localizedLevels As New Microsoft.VisualBasic.Collection
                Dim levelValues As New Microsoft.VisualBasic.Collection
                Dim prefix As String = String.Empty

                If HydrawSettings.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then
                    prefix = HyDrawCAD2020_Utility.CUtility.GetISOPrefix(ActiveDWGDocument)
                End If
                SymProperty = New SymbolProperty(ActiveDWGDocument)
                ' Copies are joined to the texts copied with them before they are numbered, so
                ' their numbers go to their own texts, not to the original's.
                SymProperty.JoinCopiedDisplayTexts(NewSymbols)
                For Each item As ObjectId In NewSymbols
                    If Not item.IsErased And Not item.IsEffectivelyErased Then
                        ' CommandInProgress is set before each add so
                        ' AddNewItemsToActiveHyDrawSystem can see which command produced the
                        ' symbol.
                        CommandInProgress = e.GlobalCommandName.ToUpper
                        AddNewItemsToActiveHyDrawSystem(item, newParts, prefix, HydrawSettings, localizedLevels, levelValues)

                    End If
                    ' A pasted or copied subsystem is handled even if its symbol was skipped as
                    ' erased above, and the drawing is regenerated once per such subsystem so the
                    ' new child assembly ids are displayed.
                    If e.GlobalCommandName.ToUpper = "PASTECLIP" Or e.GlobalCommandName.ToUpper = "COPY" Then
                        If SymProperty.IsValidSubSystem(item) Then
                            SymProperty.UpadateSubSystemChildAssemblyID(item)
                            ActiveDWGDocument.Editor.Regen()
                        End If

                    End If
                Next
            End If

        End If

        If e.GlobalCommandName.ToUpper = "MIRROR" Then


            ' Mirroring runs after new symbols have been added, so mirrored copies are already in
            ' the active system.
            MirrorSchematics()

        End If
        Dim colset As ObjectIdCollection


        colset = New ObjectIdCollection


        If Not ModifiedObjects Is Nothing Then

            ' Modified ids are processed only for commands in this list, matching the filter
            ' ObjectModifiedHandler uses while it collects them.
            If CommandsToHandleModifiedItems.Contains(e.GlobalCommandName.ToUpper) Then

                Try
                    For Each itemId As ObjectId In ModifiedObjects

                        If Not itemId.IsErased And Not itemId.IsEffectivelyErased Then

                            If e.GlobalCommandName.ToUpper = "_EATTEDIT" Or e.GlobalCommandName.ToUpper = "EATTEDIT" Then
                                ' For attribute edits, the item id is saved first and any
                                ' subsystem child assembly ids are refreshed before the system
                                ' entry is updated.
                                SaveItemIdOnDoubleClick(itemId)

                                If SymProperty Is Nothing Then
                                    SymProperty = New SymbolProperty(ActiveDWGDocument)
                                End If

                                If SymProperty.IsValidSubSystem(itemId) Then
                                    SymProperty.UpadateSubSystemChildAssemblyID(itemId)

                                    ActiveDWGDocument.Editor.Regen()

                                End If
                            End If

                            ' The system entry is refreshed from the drawing object without
                            ' pushing the change to the property manager.
                            UpdateActiveHyDrawSystemWithoutUpdateInPropManager(itemId)

                        Else
                            ' An id that was modified but is now erased is removed from the system
                            ' by its handle value, the same key the erase handler uses.
                            ActiveHydrawSystem.RemoveItembyID(itemId.Handle.Value)
                        End If

                    Next

                Catch ex As Autodesk.AutoCAD.Runtime.Exception

                End Try
            End If
        End If
        SymProperty = Nothing
        ' update the partlist after erasing a entity


        If e.GlobalCommandName.ToUpper = "DELETESYMBOL" Or e.GlobalCommandName.ToUpper = "_DELETESYMBOL" Then
            ' Deleting through the symbol command refreshes the parts list once the command ends,
            ' in addition to any refresh done per erased object.
            UpdatePartListTableForErased()

        End If

        If e.GlobalCommandName <> String.Empty Then
            If Not e.GlobalCommandName.ToUpper = "U" Then
                ' The reverse of the detach in CommandWillStartHandler; each slow command has its
                ' database handlers attached again here.
                If CommandsToExcludeForSlowness.Contains(e.GlobalCommandName.ToUpper) Then

                    AddHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
                    AddHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
                    AddHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
                    AddHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)
                    AddHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)

                End If
            End If

        End If
        ' The pending collections are cleared after every handled command so ids never carry over
        ' into the next one.
        NewSymbols = New ObjectIdCollection
        ModifiedObjects = New ObjectIdCollection

        If ActiveSystemUpdated Then
            RaiseEvent ActiveHyDrawSystemUpdated(Nothing, ActiveDWGDocument)

        End If
        ActiveSystemUpdated = False
    End Sub
    Private Sub ObjectModifiedHandler(sender As Object, e As Autodesk.AutoCAD.DatabaseServices.ObjectEventArgs)
        Try
            ' Ids are collected only while a command that handles modified items is running;
            ' CommandEndedHandler processes them when that command ends.
            If CommandsToHandleModifiedItems.Contains(ActiveDWGDocument.CommandInProgress.ToUpper) Then

                If TypeOf (e.DBObject) Is BlockReference Then
                    If Not e.DBObject.IsErased Then
                        ' Ids already pending, or appended as new symbols in this command, are not
                        ' added twice; new symbols are handled through NewSymbols.
                        If Not ModifiedObjects.Contains(e.DBObject.ObjectId) And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                            ModifiedObjects.Add(e.DBObject.ObjectId)
                        End If
                    End If
                ElseIf TypeOf (e.DBObject) Is Polyline Then
                    If Not e.DBObject.IsErased Then
                        If Not ModifiedObjects.Contains(e.DBObject.ObjectId) And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                            ModifiedObjects.Add(e.DBObject.ObjectId)
                        End If
                    End If
                ElseIf TypeOf (e.DBObject) Is AttributeReference Then
                    ' An edited attribute records its owning block reference, because the system
                    ' stores the symbol, not the attribute.
                    If Not ModifiedObjects.Contains(e.DBObject.OwnerId) And Not NewSymbols.Contains(e.DBObject.OwnerId) Then
                        ModifiedObjects.Add(e.DBObject.OwnerId)
                    End If

                ElseIf TypeOf (e.DBObject) Is DBText Then
                    If Not ModifiedObjects.Contains(e.DBObject.ObjectId) And Not NewSymbols.Contains(e.DBObject.ObjectId) Then
                        ModifiedObjects.Add(e.DBObject.ObjectId)
                    End If

                End If

            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

    End Sub
    Private Sub ObjectErasedHandler(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.DatabaseServices.ObjectErasedEventArgs)
        Try
            ' Erased is true for an erase and false for an unerase, as when an erase is undone.
            If e.Erased Then

                ' Only block references and polylines map to system items; the removal key is the
                ' handle value.
                If ((TypeOf (e.DBObject) Is BlockReference) Or (TypeOf (e.DBObject) Is Polyline)) And Not ActiveHydrawSystem Is Nothing Then
                    ActiveHydrawSystem.RemoveItembyID(e.DBObject.Handle.Value)
                    ActiveSystemUpdated = True


                    ' Parts-list tables are rewritten on each erase unless the running command is
                    ' in the exclusion list.
                    If Not CommandsToExclude.Contains(ActiveDWGDocument.CommandInProgress.ToUpper) Then
                        UpdatePartListTableForErased()

                    End If

                End If
            Else
                If (TypeOf (e.DBObject) Is BlockReference) Or (TypeOf (e.DBObject) Is Polyline) Then
                    ' An unerased symbol is queued as modified so CommandEndedHandler can refresh
                    ' or remove it once the command finishes.
                    If Not ModifiedObjects.Contains(e.DBObject.ObjectId) Then
                        ModifiedObjects.Add(e.DBObject.ObjectId)
                    End If
                End If
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try
    End Sub
    Private Sub oDocsManager_BecameCurrent(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)


        If e.Document Is Nothing Then

            Return
        End If
        ' Only the document that is actually active becomes the tracked document.
        If Not e.Document.IsActive Then

            Exit Sub
        End If

        ActiveDWGDocument = e.Document


        ' Systems are keyed by the document window handle; a document with no stored system has
        ' PopulateObjectManager called for it.
        If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) Then
            ActiveHydrawSystem = Nothing

            ActiveHydrawSystem = HyDSystemCol.Item(ActiveDWGDocument.Window.Handle)

        Else
            PopulateObjectManager()
        End If    ' want to make sure that you always have the correct system

    End Sub
    Private Sub oDocsManager_DocumentToBeDestroyed(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        If e.Document Is Nothing Then Exit Sub
        Try
            ' Handlers are attached only to the tracked document, so a closing document that is
            ' not the tracked one needs no cleanup.
            If Not e.Document Is ActiveDWGDocument Then

                Exit Sub
            End If

            ' Command and database handlers are detached before the system is dropped, so no event
            ' can reach a removed system entry.
            RemoveHandler ActiveDWGDocument.CommandEnded, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandEndedHandler)
            RemoveHandler ActiveDWGDocument.CommandWillStart, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandWillStartHandler)
            RemoveHandler ActiveDWGDocument.CommandCancelled, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandCancelledHandler)


            RemoveHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
            RemoveHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
            RemoveHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
            RemoveHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)
            RemoveHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)


            ' The window handle key is removed so a reused handle cannot pick up the closed
            ' drawing's system.
            If HyDSystemCol.ContainsKey(e.Document.Window.Handle) Then
                HyDSystemCol.Remove(e.Document.Window.Handle)

            End If

        Catch
        End Try
    End Sub

    Private Sub oDocsManager_DocumentToBeDeactivated(sender As Object, e As DocumentCollectionEventArgs)
        If e.Document Is Nothing Then
            Exit Sub
        End If
        Try
            If Not e.Document Is ActiveDWGDocument Then

                Exit Sub

            End If

        Catch
        End Try


    End Sub
    Private Sub oDocsManager_DocumentCreated(sender As Object, e As DocumentCollectionEventArgs)
        If e.Document Is Nothing Then Exit Sub
        ' Handlers are attached only when the new document is active; an inactive new document
        ' gets none here.
        If Not e.Document.IsActive Then Exit Sub

        ActiveDWGDocument = e.Document

        If HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) Then
            ActiveHydrawSystem = Nothing

            ActiveHydrawSystem = HyDSystemCol.Item(ActiveDWGDocument.Window.Handle)

        End If

        ' These are the same handlers the destroy handler detaches, so each one added here needs a
        ' matching RemoveHandler there.
        AddHandler ActiveDWGDocument.Database.ObjectModified, New ObjectEventHandler(AddressOf ObjectModifiedHandler)
        AddHandler ActiveDWGDocument.Database.ObjectErased, New ObjectErasedEventHandler(AddressOf ObjectErasedHandler)
        AddHandler ActiveDWGDocument.Database.ObjectUnappended, New ObjectEventHandler(AddressOf OnObjectUnappended)
        AddHandler ActiveDWGDocument.Database.ObjectAppended, New ObjectEventHandler(AddressOf OnObjectAppended)
        AddHandler ActiveDWGDocument.Database.ObjectReappended, New ObjectEventHandler(AddressOf OnObjectAppended)


        AddHandler ActiveDWGDocument.CommandEnded, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandEndedHandler)
        AddHandler ActiveDWGDocument.CommandWillStart, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandWillStartHandler)
        AddHandler ActiveDWGDocument.CommandCancelled, New Autodesk.AutoCAD.ApplicationServices.CommandEventHandler(AddressOf CommandCancelledHandler)

    End Sub

    Private Sub OnObjectUnappended(sender As Object, e As ObjectEventArgs)
        ' An unappend happens when an append is undone, so the item is dropped by its handle value
        ' and listeners are flagged for an update.
        ActiveHydrawSystem.RemoveItembyID(e.DBObject.Handle.Value)
        ActiveSystemUpdated = True

    End Sub

End Class
