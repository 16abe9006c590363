Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager
Imports HyDrawSystem
Imports TalsaLix

''' <summary>
''' Commands for the ERP update (008): the dialog that picks the kinds of items to include, which
''' nothing in the code opens, and a listing of the model data the ERP update writes, as the
''' drawing holds it and as the model holds it.
''' </summary>
Public Class ERPExamples

    ''' <summary>
    ''' SELECTITEMSTOINCLUDE: shows the dialog (OK is enabled while a box is ticked) and prints the
    ''' kinds ticked when OK is clicked.
    ''' </summary>
    <CommandMethod("SELECTITEMSTOINCLUDE")>
    Public Sub SelectItems()
        Dim ed As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        SelectItemsToInclude.SetResourceManager(New VestLocalization.ResManager())
        Using form As New SelectItemsToInclude()
            ' The dialog's OK button has no action of its own; here it closes the dialog with OK.
            Dim ok As Control = form.Controls.Find("ButOK", True)(0)
            AddHandler ok.Click, Sub()
                                     form.DialogResult = DialogResult.OK
                                     form.Close()
                                 End Sub
            If form.ShowDialog() <> DialogResult.OK Then
                ed.WriteMessage(vbLf & "Cancelled.")
                Exit Sub
            End If
            Dim ticked As New List(Of String)
            For Each name As String In {"chkComponents", "chkCompAccessories", "chkSystemAccessories"}
                Dim box As CheckBox = CType(form.Controls.Find(name, True)(0), CheckBox)
                If box.Checked Then ticked.Add(box.Text)
            Next
            ed.WriteMessage(vbLf & "Items to include: " & String.Join(", ", ticked) & vbLf)
        End Using
    End Sub

    ''' <summary>
    ''' ERPMODELDATA: the model data of every symbol in the drawing (block references in model
    ''' space, the symbols inside sub-system definitions, their accessories and the system
    ''' accessories), then the same items as the active model holds them.
    ''' </summary>
    <CommandMethod("ERPMODELDATA")>
    Public Sub ListModelData()
        Dim doc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim props As New SymbolProperty(doc)
        Dim lines As New List(Of String) From {"Drawing:"}
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each id As ObjectId In ms
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                If Not props.IsValidSymbol(ent) Then Continue For
                Dim comp As New Component()
                props.ReadData(ent, comp)
                lines.Add(Describe(comp))
                If props.IsValidSubSystem(ent) Then
                    Dim def As BlockTableRecord = tr.GetObject(CType(ent, BlockReference).BlockTableRecord, OpenMode.ForRead)
                    For Each childId As ObjectId In def
                        Dim child As Entity = tr.GetObject(childId, OpenMode.ForRead)
                        If Not props.IsValidSymbol(child) Then Continue For
                        Dim childComp As New Component()
                        props.ReadData(child, childComp)
                        lines.Add("  child " & Describe(childComp))
                    Next
                End If
            Next
            tr.Commit()
        End Using
        Dim drawingSystem As New HyDSystem()
        props.ReadSystemAccessory(drawingSystem)
        For Each acc As Accessory In drawingSystem.Accessories
            lines.Add("System accessory " & acc.ItemID.Value & Values(acc.ModelData))
        Next
        Dim model As HyDSystem = HyDrawObjectsManager.ActiveHydrawSystem
        If model IsNot Nothing Then
            lines.Add("Model:")
            For Each comp As Component In model.Components
                lines.Add(Describe(comp))
            Next
            For Each acc As Accessory In model.Accessories
                lines.Add("System accessory " & acc.ItemID.Value & Values(acc.ModelData))
            Next
        End If
        ed.WriteMessage(vbLf & String.Join(vbLf, lines) & vbLf)
    End Sub

    Private Shared Function Describe(ByVal comp As ComponentBase) As String
        Dim text As String = comp.Symbol.ItemID.Value & " (" & comp.Symbol.ShapeID & ")" & Values(comp.ModelData)
        For Each acc As Accessory In comp.Accessories
            text &= vbLf & "  accessory " & acc.ItemID.Value & Values(acc.ModelData)
        Next
        Return text
    End Function

    Private Shared Function Values(ByVal data As Properties) As String
        Dim text As String = String.Empty
        For i As Integer = 0 To data.PropertyCount - 1
            text &= " " & data(i).InternalName & "=" & CStr(data(i).Value)
        Next
        Return text
    End Function

End Class
