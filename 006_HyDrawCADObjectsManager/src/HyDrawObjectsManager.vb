Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem
Imports HyDrawCAD2020_Utility
Imports VestLocalization
Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' One HyDSystem model per open drawing, keyed by the drawing window's handle. Initialize
    ''' checks it by that key, and GetUpdatedHyDrwSystemFromObjectsManager reads it by that key.
    ''' </summary>
    Public Shared HyDSystemCol As Dictionary(Of System.IntPtr, HyDSystem)

    ''' <summary>
    ''' Model that every Add* method in this class writes into. It must be set before either
    ''' ReadSymbolProperties overload runs. WithEvents lets this class handle the events the model
    ''' raises.
    ''' </summary>
    Public Shared WithEvents ActiveHydrawSystem As HyDSystem


    ''' <summary>
    ''' Drawing whose database and command events Initialize subscribes to. Handle lookups and the
    ''' ObjectId overload of ReadSymbolProperties all open objects through this document's database.
    ''' </summary>
    Private Shared WithEvents ActiveDWGDocument As Document
    ''' <summary>
    ''' Created empty in Initialize and keyed by IntPtr, the same key type as HyDSystemCol.
    ''' </summary>
    Private Shared ModelSpaceObjectIDs As Dictionary(Of System.IntPtr, ObjectId)

    'List of ACAD commands to handle when executed
    'DOnt add these commands without consulting the author
    'Adding commands will slow down the software
    Const CommandstoHandle As String = "COPY|PASTECLIP|GRIP_STRETCH|OFFSET|MIRROR|UNDO|REDO|INSERTSYMBOL|FINDNINSERTSYMBOL|HYDRAWINSERTORIFICEDISC|ENVELOPE|INSERTGAUGEPORT|INSERTSUBSYS|INSERTEXTPORT|INSERTFROMPARTSLIST|CONVERTTOHYDRAW|EXPLODE"

    'Next lines of code fro all commands handling the modified items
    'Make sure ALL commadns used in this list are LISP native and does not contain ";"
    'DONt add these commands without consulting the author
    'Adding commands will slow down the software

    'List of commadns that corss check item ID
    Const CommandsToHandleModifiedItems As String = "ERASE|COPY|PASTECLIP|EATTEDIT|OFFSET|ASSIGNITEMID|ASSIGNHOSEID|UPDATEBALLOON|PURGEPROPS|PURGEPRICE|EDITPORTNAME|MATCHCONPROP|PARTSLIST|ADDNEWDISPPROPS|ASSIGNHOSEID|ERPINTERFACE|SHOWHIDEPROPS|COPYPROPS|EDITSYMBOL|MIRROR"

    'Next lines of code fro all commands handling the inseted items where item ID is updated
    Const commandsWithItemID As String = "INSERTSYMBOL|FINDNINSERTSYMBOL|HYDRAWINSERTORIFICEDISC|ENVELOPE|INSERTGAUGEPORT|INSERTSUBSYS|INSERTEXTPORT|INSERTFROMPARTSLIST|CONVERTTOHYDRAW|"

    'List of commands to exclude
    'In all these commands, object is not modified and hence no need to check the object data
    'In some of the commadns, object shift or modification might be lost, so add the commad and try checking the commadns
    Const CommandsToExclude As String = "FINDNINSERTSYMBOL|EXPLODE|DELETESYMBOL|ROTATELEFT|ROTATERIGHT|FLIPVERTICAL|FLIPHORIZONTAL|MERGECONNECTIONS|ENVELOPE|PRESLINE|RESERVOIRLINE|SUCTLINE|CONTROLLINE|DRAINLINE|WORKINGLINE|LINE|HYDRAWINSERTJUMPINGREFERENCE|_REFCLOSE|CONVERTTOHYDRAW|INSERTSYMPORT|HYDRAWEDITPORTNAME|QSAVE|INSERTEXTPORT|CUSTOMLINE|PURGEPROPS|_SAVEAS|EXPORTPDF|EXPORTDWF|EXPORTDWT|EXPORTLAYOUT|EXPORT|BATCHPLOT|PUBLISH"

    'List of commands to exclude for updating the Parts list in the table
    Const CommandsToHandleUpdatePartsList As String = "DELETESYMBOL|ERASE"
    ''' <summary>
    ''' Like the other lists above, this holds command names separated by "|".
    ''' </summary>
    Const CommandsToExcludeForSlowness As String = "_REFEDIT|UPDATEPROPS|REFRESHPROPS|ADDNEWDISPPROPS|SHOWHIDEPROPS|_REFCLOSE|PURGEPROPS"
    ''' <summary>
    ''' Shared flag that starts as False.
    ''' </summary>
    Private Shared ActiveSystemUpdated As Boolean = False
    ''' <summary>
    ''' Instance collection that Initialize creates empty.
    ''' </summary>
    Private ModifiedObjects As ObjectIdCollection


    Private Caption As String
    Private Shared resManager As ResManager
    ''' <summary>
    ''' Instance collection that Initialize creates empty, alongside ModifiedObjects.
    ''' </summary>
    Dim NewSymbols As ObjectIdCollection

    ''' <summary>
    ''' Public shared switch that starts as False.
    ''' </summary>
    Public Shared FetchFromAccessory As Boolean = False


    ''' <summary>
    ''' These events are Shared, so handlers attach to the class itself rather than to an instance.
    ''' </summary>
    Public Shared Event ActiveHyDrawSystemUpdated As ActiveHyDrawSystemUpdatedEventHandler
    Public Shared Event CommandEnded As CommandEndedEventHandler
    Public Shared Event CommandWillStart As CommandWillStartEventHandler
    Public Shared Event BlockEditingCommandEnded As BlockEditingCommandEndedEventHandler
    Private Shared drgSettings As HyDrawCAD2020_Utility.Settings
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, as the constructor sets it.
    ''' </summary>
    Public CommandInProgress As String
    Public Sub New()
        CommandInProgress = ""
    End Sub
    ''' <summary>
    ''' Replaces the shared resource manager. Initialize always assigns a new ResManager, so any
    ''' manager set before Initialize runs is overwritten.
    ''' </summary>
    Public Shared Sub SetResourceManager(ByVal oResourceManager As VestLocalization.ResManager)
        resManager = oResourceManager
    End Sub
    ''' <summary>
    ''' Subscribes to document-manager events, creates the shared and instance collections, and then
    ''' hooks the active drawing's database and command events. The active drawing's model is built
    ''' only if none exists yet for its window.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize

        resManager = New ResManager()
        ModelSpaceObjectIDs = New Dictionary(Of System.IntPtr, ObjectId)

        ' MdiActiveDocument is Nothing when no drawing is open at load. In that case only the
        ' document-manager events are hooked here.
        If Not Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then
            ActiveDWGDocument = Core.Application.DocumentManager.MdiActiveDocument
        End If
        AddHandler Core.Application.DocumentManager.DocumentBecameCurrent, AddressOf oDocsManager_BecameCurrent
        AddHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf oDocsManager_DocumentToBeDestroyed
        AddHandler Core.Application.DocumentManager.DocumentCreated, AddressOf oDocsManager_DocumentCreated
        AddHandler Core.Application.DocumentManager.DocumentToBeDeactivated, AddressOf oDocsManager_DocumentToBeDeactivated
        ' The dictionary must exist before the ContainsKey check below, which reads it.
        HyDSystemCol = New Dictionary(Of System.IntPtr, HyDSystem)
        ModifiedObjects = New ObjectIdCollection
        NewSymbols = New ObjectIdCollection
        If Not ActiveDWGDocument Is Nothing Then
            ' ObjectAppended and ObjectReappended share OnObjectAppended, so objects that are
            ' re-added to the database are handled the same way as newly added ones.
            AddHandler ActiveDWGDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
            AddHandler ActiveDWGDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
            AddHandler ActiveDWGDocument.Database.ObjectAppended, AddressOf OnObjectAppended
            AddHandler ActiveDWGDocument.Database.ObjectReappended, AddressOf OnObjectAppended
            AddHandler ActiveDWGDocument.Database.ObjectUnappended, AddressOf OnObjectUnappended
            AddHandler ActiveDWGDocument.CommandEnded, AddressOf CommandEndedHandler
            AddHandler ActiveDWGDocument.CommandWillStart, AddressOf CommandWillStartHandler
            AddHandler ActiveDWGDocument.CommandCancelled, AddressOf CommandCancelledHandler
            ' The window-handle check keeps a second model from being built for a drawing that
            ' already has one.
            If Not HyDSystemCol.ContainsKey(ActiveDWGDocument.Window.Handle) Then
                PopulateObjectManager()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Detaches the three document-manager handlers and the active drawing's command handlers that
    ''' Initialize attached.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate
        RemoveHandler Core.Application.DocumentManager.DocumentBecameCurrent, AddressOf oDocsManager_BecameCurrent
        RemoveHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf oDocsManager_DocumentToBeDestroyed
        RemoveHandler Core.Application.DocumentManager.DocumentCreated, AddressOf oDocsManager_DocumentCreated

        If Not ActiveDWGDocument Is Nothing Then
            RemoveHandler ActiveDWGDocument.CommandEnded, AddressOf CommandEndedHandler
            RemoveHandler ActiveDWGDocument.CommandWillStart, AddressOf CommandWillStartHandler
            RemoveHandler ActiveDWGDocument.CommandCancelled, AddressOf CommandCancelledHandler
        End If

    End Sub
    ''' <summary>
    ''' Reads the item ID stored on the symbol and copies it into the matching Component of the
    ''' active model. It then refreshes the parts list for that one symbol. The model key is the
    ''' handle value as a decimal string; for example, a handle value of 673 gives the key "673".
    ''' </summary>
    Friend Shared Sub SaveItemIdOnDoubleClick(ByVal symbolId As ObjectId)
        Dim oSym As New SymbolProperty(ActiveDWGDocument)
        Dim ItemId As String = oSym.GetItemID(symbolId)

        ' If the lookup returns an item that is not a Component, CType throws. If it returns
        ' Nothing, the assignment on the next line fails.
        Dim compnt = CType(ActiveHydrawSystem.GetItembyID(CStr(symbolId.Handle.Value)), Component)
        compnt.Symbol.ItemID.Value = ItemId

        Dim symList As New ObjectIdCollection
        symList.Add(symbolId)

        UpdatePartListTableforActiveSystem(symList, False)
        oSym = Nothing
    End Sub
    ''' <summary>
    ''' Uses the Dictionary indexer, so a drawing without a model raises KeyNotFoundException
    ''' instead of returning Nothing.
    ''' </summary>
    Public Shared Function GetUpdatedHyDrwSystemFromObjectsManager(ByVal acDoc As Document) As HyDSystem
        Return HyDSystemCol(acDoc.Window.Handle)
    End Function

    Public Shared Sub Test()
        TestMethod()
    End Sub
    ''' <summary>
    ''' Decodes each byte as 7-bit ASCII. Bytes above 127 decode to "?", and an empty array gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function ByteArrayToStr(ByVal dBytes() As Byte) As String
        Dim enc As New ASCIIEncoding
        Return enc.GetString(dBytes)
    End Function

    ''' <summary>
    ''' The handle text is parsed by CLng as a decimal number, not hex; for example, "673" becomes
    ''' Handle(673). On an AutoCAD runtime exception the transaction is aborted and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetEntityFromHandle(ByVal EntityHandleValue As String) As Entity
        With ActiveDWGDocument.Database
            Dim handle1 As New Handle(CLng(EntityHandleValue))
            ' Passing False means no ObjectId is created for a handle that is not in the database.
            Dim objid As ObjectId = .GetObjectId(False, handle1, 0)
            Using oTrns As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
                Try
                    Dim oEnt As Entity = CType(oTrns.GetObject(objid, OpenMode.ForRead), Entity)
                    oTrns.Commit()
                    Return oEnt
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    oTrns.Abort()
                End Try
            End Using
        End With
        Return Nothing
    End Function


    ''' <summary>
    ''' Classifies an entity the caller has already opened. A block reference counts only if it is a
    ''' valid symbol that is not a "none component" symbol. It then becomes a port (component type
    ''' compared case-insensitively, so "Port" matches), an envelope, a connector, or otherwise a
    ''' component, checked in that order. Polylines are checked as connection lines before
    ''' envelopes, and other entity types are ignored.
    ''' </summary>
    Public Shared Sub ReadSymbolProperties(ByVal oEntity As Entity, ByVal SymbolProp As SymbolProperty, ByVal ConnectionPorp As ConnectionProperties)
        Try
            Dim ComponentType As String
            If TypeOf (oEntity) Is BlockReference Then
                If SymbolProp.IsValidSymbol(oEntity) Then
                    ComponentType = SymbolProp.GetComponentType(oEntity)
                    If Not SymbolProp.IsNoneComponentSymbol(oEntity) Then
                        If ComponentType.ToUpper = "PORT" Then
                            AddPort(ActiveHydrawSystem, oEntity, SymbolProp)
                        ElseIf SymbolProp.IsEnvelope(oEntity) Then
                            AddEnvelope(ActiveHydrawSystem, oEntity, SymbolProp)
                        ElseIf SymbolProp.IsHyDrawConnector(oEntity) Then
                            AddConnection(ActiveHydrawSystem, oEntity, ConnectionPorp)
                        Else
                            AddComponent(ActiveHydrawSystem, oEntity, SymbolProp)
                        End If
                    End If
                End If
            ElseIf TypeOf (oEntity) Is Polyline Then
                If ConnectionPorp.IsValidConnectionLine(oEntity) Then
                    AddConnection(ActiveHydrawSystem, oEntity, ConnectionPorp)
                ElseIf SymbolProp.IsEnvelope(oEntity) Then
                    AddEnvelope(ActiveHydrawSystem, oEntity, SymbolProp)
                End If

            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ActiveDWGDocument.Editor.WriteMessage(vbLf & "Could not read entity " & oEntity.Handle.ToString() & ": " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Opens the object by ObjectId in its own transaction, which is committed on success and
    ''' aborted on an AutoCAD exception. Unlike the shared overload, it does not check the entity
    ''' type first. Anything that is not a valid symbol goes straight to the connection-line and
    ''' envelope checks.
    ''' </summary>
    Public Sub ReadSymbolProperties(ByVal symbolId As ObjectId, ByVal SymbolProp As SymbolProperty, ByVal ConnectionPorp As ConnectionProperties)
        Using oTrns As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
            Try
                ' The object is opened ForRead, as in GetEntityFromHandle.
                Dim oEntity As Entity = CType(oTrns.GetObject(symbolId, OpenMode.ForRead), Entity)
                Dim ComponentType As String
                If SymbolProp.IsValidSymbol(oEntity) Then

                    ComponentType = SymbolProp.GetComponentType(oEntity)

                    If Not SymbolProp.IsNoneComponentSymbol(oEntity) Then

                        If ComponentType.ToUpper = "PORT" Then
                            AddPort(ActiveHydrawSystem, oEntity, SymbolProp)
                        ElseIf SymbolProp.IsEnvelope(oEntity) Then
                            AddEnvelope(ActiveHydrawSystem, oEntity, SymbolProp)
                        ElseIf SymbolProp.IsHyDrawConnector(oEntity) Then
                            AddConnection(ActiveHydrawSystem, oEntity, ConnectionPorp)
                        Else
                            AddComponent(ActiveHydrawSystem, oEntity, SymbolProp)
                        End If
                    End If
                Else
                    If ConnectionPorp.IsValidConnectionLine(oEntity) Then
                        AddConnection(ActiveHydrawSystem, oEntity, ConnectionPorp)
                    ElseIf SymbolProp.IsEnvelope(oEntity) Then
                        AddEnvelope(ActiveHydrawSystem, oEntity, SymbolProp)
                    End If
                End If



                oTrns.Commit()


            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                oTrns.Abort()
                Throw
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Fills a new Connection from the entity's polyline data and appends it to the model's
    ''' Connections. The entity is cast to Polyline, so any other entity type makes CType throw.
    ''' </summary>
    Private Shared Sub AddConnection(ByRef HydrawSystem As HyDSystem, ByVal oEntity As Entity, ByVal ConnectionPorp As ConnectionProperties)
        Dim oObj As Object

        Dim iConnection As New HyDrawSystem.Connection
        ConnectionPorp.ReadData(CType(oEntity, Polyline), iConnection)
        oObj = iConnection

        If Not oObj Is Nothing Then
            HydrawSystem.Connections.Add(oObj)

            oObj = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Same read-then-append pattern as AddConnection: SymbolProp fills a new Port, which is added
    ''' to the model's Ports.
    ''' </summary>
    Private Shared Sub AddPort(ByRef HydrawSystem As HyDSystem, ByVal oEntity As Entity, ByVal SymbolProp As SymbolProperty)
        Dim oObj As Object

        Dim iPort As New Port
        SymbolProp.ReadData(oEntity, iPort)
        oObj = iPort

        If Not oObj Is Nothing Then
            HydrawSystem.Ports.Add(oObj)

            oObj = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Fills a new Envelope from the entity through SymbolProp and appends it to the model's
    ''' Envelopes. Both block references and polylines reach this method.
    ''' </summary>
    Private Shared Sub AddEnvelope(ByRef HydrawSystem As HyDSystem, ByVal oEntity As Entity, ByVal SymbolProp As SymbolProperty)
        Dim oObj As Object

        Dim iEnv As New Envelope
        SymbolProp.ReadData(oEntity, iEnv)

        oObj = iEnv

        If Not oObj Is Nothing Then
            HydrawSystem.Envelopes.Add(oObj)

            oObj = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills a new Component through SymbolProp and appends it to the model's Components. Every
    ''' valid symbol that is not a port, envelope or connector ends up here.
    ''' </summary>
    Private Shared Sub AddComponent(ByRef HydrawSystem As HyDSystem, ByVal oEntity As Entity, ByVal SymbolProp As SymbolProperty)
        Dim oObj As Object

        Dim iComp As New Component
        SymbolProp.ReadData(oEntity, iComp)

        oObj = iComp

        If Not oObj Is Nothing Then
            HydrawSystem.Components.Add(oObj)

            oObj = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Uses the same decimal handle-text convention as GetEntityFromHandle. It returns only the
    ''' ObjectId and does not open the object.
    ''' </summary>
    Private Function GetObjectIDFromHandle(ByVal EntityHandleValue As String) As ObjectId
        Return ActiveDWGDocument.Database.GetObjectId(False, New Handle(CLng(EntityHandleValue)), 0)
    End Function
End Class
