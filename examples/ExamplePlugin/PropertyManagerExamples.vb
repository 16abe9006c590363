Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD_PropertyManager
Imports HyDrawCAD2020_Utility
Imports HyDrawSystem

''' <summary>
''' Commands for the dialogs of the property manager (005) that nothing in the code opens: the port
''' library dialog on a port symbol the user picks, or on a port shown in a property grid, and the
''' exclude-accessories dialog on the drawing's settings.
''' </summary>
Public Class PropertyManagerExamples

    ''' <summary>
    ''' CONFIGUREPORT: the port library dialog on a picked port symbol; OK writes the port's data to
    ''' the symbol and brings the model up to date. Prints the port's model data afterwards.
    ''' </summary>
    <CommandMethod("CONFIGUREPORT")>
    Public Sub ConfigurePort()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim portId As ObjectId = PickPort(doc)
        If portId.IsNull Then Exit Sub
        Dim result As DialogResult
        Using docLock As DocumentLock = doc.LockDocument()
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                Dim ent As Entity = tr.GetObject(portId, OpenMode.ForWrite)
                Dim oPort As New Port()
                Dim symbolProps As New SymbolProperty(doc)
                symbolProps.ReadData(ent, oPort)
                FetchPortFromLibrary.SetResourceManager(New VestLocalization.ResManager())
                Using dialog As New FetchPortFromLibrary(oPort, ent, CUtility.ReadData(doc).DrawingUnit)
                    result = dialog.ShowDialog()
                End Using
                If result = DialogResult.OK Then tr.Commit()
            End Using
        End Using
        If result <> DialogResult.OK Then
            doc.Editor.WriteMessage(vbLf & "Port not changed.")
            Exit Sub
        End If
        HyDrawPropertyManager.UpdateSymbolProperty(portId)
        WritePort(doc.Editor, HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(portId.Handle.Value.ToString()))
    End Sub

    ''' <summary>
    ''' PORTFROMGRID: the picked port of the active model shown in a property grid (a modeless
    ''' form), and the port library dialog on that grid; OK changes the port in the grid, then the
    ''' port's data are written to its symbol and the model brought up to date.
    ''' </summary>
    <CommandMethod("PORTFROMGRID")>
    Public Sub PortFromGrid()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim portId As ObjectId = PickPort(doc)
        If portId.IsNull Then Exit Sub
        If HyDrawObjectsManager.ActiveHydrawSystem Is Nothing Then HyDrawObjectsManager.IntialiseObjectManager()
        Dim oPort As Port = TryCast(HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(portId.Handle.Value.ToString()), Port)
        If oPort Is Nothing Then
            doc.Editor.WriteMessage(vbLf & "The port is not in the model.")
            Exit Sub
        End If
        Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill}
        Dim gridForm As New Form With {.Text = "HyDraw properties", .Width = 420, .Height = 640}
        gridForm.Controls.Add(grid)
        grid.SelectedObject = oPort
        gridForm.Show()
        FetchPortFromLibrary.SetResourceManager(New VestLocalization.ResManager())
        Dim result As DialogResult
        Using dialog As New FetchPortFromLibrary(oPort, grid, CUtility.ReadData(doc).DrawingUnit)
            result = dialog.ShowDialog(gridForm)
        End Using
        If result <> DialogResult.OK Then
            doc.Editor.WriteMessage(vbLf & "Port not changed.")
            Exit Sub
        End If
        Using docLock As DocumentLock = doc.LockDocument()
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                Dim ent As Entity = tr.GetObject(portId, OpenMode.ForWrite)
                Dim symbolProps As New SymbolProperty(doc)
                symbolProps.SaveSymbolProperties(ent, oPort.ModelData, "ModelData")
                symbolProps.SaveSymbolProperties(ent, oPort.DesignData, "DesignData")
                tr.Commit()
            End Using
        End Using
        HyDrawPropertyManager.UpdateSymbolProperty(portId)
        Dim updated As Object = HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(portId.Handle.Value.ToString())
        grid.SelectedObject = updated
        WritePort(doc.Editor, updated)
    End Sub

    ''' <summary>
    ''' EXCLUDEACCESSORIES: the exclude-accessories dialog on the drawing's settings, saved after.
    ''' The accessories of the model's components that are outside the parts list are then numbered
    ''' again or cleared as the setting says, and each component's accessory IDs are printed.
    ''' </summary>
    <CommandMethod("EXCLUDEACCESSORIES")>
    Public Sub ExcludeAccessories()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim settings As Settings = CUtility.ReadData(doc)
        FExcludeAccessories.SetResourceManager(New VestLocalization.ResManager())
        Dim result As DialogResult
        Using dialog As New FExcludeAccessories(settings)
            result = dialog.ShowDialog()
        End Using
        CUtility.SaveData(settings, doc)
        doc.Editor.WriteMessage(vbLf & String.Format("{0}: ExcludeAccessories={1} ShowExcludeAccDialog={2}", result, settings.ExcludeAccessories, settings.ShowExcludeAccDialog))
        If HyDrawObjectsManager.ActiveHydrawSystem Is Nothing Then HyDrawObjectsManager.IntialiseObjectManager()
        Dim outside As New List(Of Component)
        For Each comp As Component In HyDrawObjectsManager.ActiveHydrawSystem.Components
            If comp.Accessories.Count = 0 OrElse Not comp.InternalProperties.PropertyExists("IncludedinPartsList") Then Continue For
            If Not CBool(comp.InternalProperties("IncludedinPartsList").Value) Then outside.Add(comp)
        Next
        For Each comp As Component In outside
            Dim compId As ObjectId = doc.Database.GetObjectId(False, New Handle(CLng(comp.Symbol.ShapeID)), Nothing)
            Using docLock As DocumentLock = doc.LockDocument()
                HyDrawObjectsManager.AssignItemIDToCompAccessory(compId, comp, False)
            End Using
            HyDrawPropertyManager.UpdateSymbolProperty(compId)
            Dim ids As New List(Of String)
            For Each acc As Accessory In comp.Accessories
                ids.Add(acc.NameID & "=" & acc.ItemID.Value)
            Next
            doc.Editor.WriteMessage(vbLf & "Outside the parts list: " & comp.Symbol.ItemID.Value & " accessories " & String.Join(" ", ids) & vbLf)
        Next
    End Sub

    ''' <summary>Asks for a port symbol; Null when the answer is no port symbol.</summary>
    Private Shared Function PickPort(ByVal doc As Document) As ObjectId
        Dim res As PromptEntityResult = doc.Editor.GetEntity(vbLf & "Select a port symbol: ")
        If res.Status <> PromptStatus.OK Then Return ObjectId.Null
        Dim isPort As Boolean
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            isPort = New SymbolProperty(doc).IsPortSymbol(tr.GetObject(res.ObjectId, OpenMode.ForRead))
            tr.Commit()
        End Using
        If isPort Then Return res.ObjectId
        doc.Editor.WriteMessage(vbLf & "Not a port symbol.")
        Return ObjectId.Null
    End Function

    ''' <summary>Prints the model data and design data of a port of the model.</summary>
    Private Shared Sub WritePort(ByVal ed As Editor, ByVal part As Object)
        Dim oPort As Port = TryCast(part, Port)
        If oPort Is Nothing Then
            ed.WriteMessage(vbLf & "The port is not in the model.")
            Exit Sub
        End If
        Dim values As New List(Of String)
        For Each spec As PropertySpec In oPort.ModelData
            values.Add(spec.InternalName & "=" & CStr(spec.Value))
        Next
        For Each spec As PropertySpec In oPort.DesignData
            values.Add(spec.InternalName & "=" & CStr(spec.Value))
        Next
        ed.WriteMessage(vbLf & "Port " & oPort.Symbol.ItemID.Value & " in the model: " & String.Join("; ", values))
    End Sub

End Class
