Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD_PropertyManager
Imports HyDrawSystem

''' <summary>
''' Commands for what nothing in the code opens, each on what the user picks: the symbol preview
''' jig (003) and the property grid (004) on parts of the active model; and a listing of the active
''' model (the one HyDrawObjectsManager keeps for the current drawing or block being edited).
''' </summary>
Public Class ObjectsManagerExamples

    ''' <summary>
    ''' PREVIEWSYMBOL: asks for a block name, drags its preview (Rotate/Flip keywords), and prints
    ''' the point picked, the angle and the flips.
    ''' </summary>
    <CommandMethod("PREVIEWSYMBOL")>
    Public Sub PreviewSymbol()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim res As PromptResult = ed.GetString(New PromptStringOptions(vbLf & "Block name: "))
        If res.Status <> PromptStatus.OK Then Exit Sub
        Dim blockId As ObjectId = ObjectId.Null
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            If bt.Has(res.StringResult) Then blockId = bt(res.StringResult)
            tr.Commit()
        End Using
        If blockId.IsNull Then
            ed.WriteMessage(vbLf & "No block named " & res.StringResult & "." & vbLf)
            Exit Sub
        End If
        Dim preview As New SymbolPreview(res.StringResult, 1.0)
        If preview.DoGetPoint(blockId) Then
            ed.WriteMessage(vbLf & String.Format("Point: {0}  Angle: {1}  Flip vertical: {2}  Flip horizontal: {3}",
                                                 preview.InSertionPoint, preview.GetAngle, preview.GetFlipVertical, CBool(preview.GetFlipHorrizontal)) & vbLf)
        Else
            ed.WriteMessage(vbLf & "No point picked." & vbLf)
        End If
    End Sub

    ''' <summary>
    ''' SHOWPROPERTYGRID: the parts of the active model among the selected objects, shown in a
    ''' property grid on a modeless form. As the host, it writes the grid's edits to the symbols:
    ''' the model data on the model data Save button, and the part-list state of the components when
    ''' "Exclude from Parts List" is ticked or cleared.
    ''' </summary>
    <CommandMethod("SHOWPROPERTYGRID")>
    Public Sub ShowPropertyGrid()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim model As HyDSystem = HyDrawObjectsManager.ActiveHydrawSystem
        Dim sel As PromptSelectionResult = ed.GetSelection()
        If model Is Nothing OrElse sel.Status <> PromptStatus.OK Then Exit Sub
        Dim parts As New List(Of Object)
        model.ClearSelection()
        For Each id As ObjectId In sel.Value.GetObjectIds()
            Dim part As Object = model.GetItembyID(id.Handle.Value.ToString())
            If part Is Nothing Then Continue For
            model.AddToSelection(id.Handle.Value.ToString())
            parts.Add(part)
        Next
        Dim grid As New HyDrawPropertyGrid With {.Dock = DockStyle.Fill}
        Dim form As New Form With {.Text = "HyDraw properties", .Width = 420, .Height = 640}
        form.Controls.Add(grid)
        grid.SelectedObjects = parts.ToArray()
        AddHandler grid.ModelDataSaveButtonClick,
            Sub(s, e) SaveParts(grid, grid.SelectedObjects, Sub(props, ent, part) props.SaveSymbolProperties(ent, part.ModelData, "ModelData"))
        AddHandler grid.IncludeInPartListClick,
            Sub(excluded) SaveParts(grid, grid.SelectedObjects.OfType(Of Component),
                                    Sub(props, ent, part)
                                        part.InternalProperties("IncludedinPartsList").Value = (Not excluded).ToString()
                                        props.SaveSymbolProperties(ent, part.InternalProperties, "InternalProperties")
                                    End Sub)
        form.Show()
        ed.WriteMessage(vbLf & parts.Count & " part(s) shown." & vbLf)
    End Sub

    ''' <summary>
    ''' Writes each of the parts to its symbol with write, brings the model up to date, and shows the
    ''' model's new parts in the grid again.
    ''' </summary>
    Private Shared Sub SaveParts(ByVal grid As HyDrawPropertyGrid, ByVal parts As IEnumerable(Of Object), ByVal write As Action(Of SymbolProperty, Entity, ComponentBase))
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim ids As New List(Of ObjectId)
        Using docLock As DocumentLock = doc.LockDocument()
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                For Each part As ComponentBase In parts
                    Dim id As ObjectId = doc.Database.GetObjectId(False, New Handle(CLng(part.Symbol.ShapeID)), Nothing)
                    write(New SymbolProperty(doc), tr.GetObject(id, OpenMode.ForWrite), part)
                    ids.Add(id)
                Next
                tr.Commit()
            End Using
        End Using
        For Each id As ObjectId In ids
            HyDrawPropertyManager.UpdateSymbolProperty(id)
        Next
        grid.SelectedObjects = grid.SelectedObjects.Select(Function(part) HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(part.Symbol.ShapeID)).ToArray()
    End Sub

    ''' <summary>
    ''' LISTMODEL: one line per part of the active model: kind, handle and item ID, then its
    ''' accessories' IDs.
    ''' </summary>
    <CommandMethod("LISTMODEL")>
    Public Sub ListModel()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim model As HyDSystem = HyDrawObjectsManager.ActiveHydrawSystem
        If model Is Nothing Then
            ed.WriteMessage(vbLf & "No model." & vbLf)
            Exit Sub
        End If
        Dim lines As New List(Of String)
        For Each comp As Component In model.Components
            lines.Add(Describe("Component", comp))
        Next
        For Each env As Envelope In model.Envelopes
            lines.Add(Describe("Envelope", env))
        Next
        For Each prt As Port In model.Ports
            lines.Add(Describe("Port", prt))
        Next
        For Each conn As Connection In model.Connections
            lines.Add(Describe("Connection", conn))
        Next
        For Each acc As Accessory In model.Accessories
            lines.Add("System accessory " & acc.NameID & " " & acc.ItemID.Value)
        Next
        ed.WriteMessage(vbLf & "Model: " & lines.Count & " part(s)" & vbLf & String.Join(vbLf, lines) & vbLf)
    End Sub

    Private Shared Function Describe(ByVal kind As String, ByVal part As ComponentBase) As String
        Dim text As String = kind & " " & part.Symbol.ShapeID & " " & part.Symbol.ItemID.Value
        For Each acc As Accessory In part.Accessories
            text &= " [" & acc.NameID & " " & acc.ItemID.Value & "]"
        Next
        Return text
    End Function

End Class
