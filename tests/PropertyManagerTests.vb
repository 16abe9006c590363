' Exercises the port library from three sides: CPortSizeList ordering and lookup on its own, the
' FetchPortFromLibrary dialog writing a chosen size into a port symbol, and
' HyDrawPropertyManager.UpdateSymbolProperty copying a symbol's stored data into the active
' drawing's model. AddPortSymbol builds each drawing's port symbol from XML stored through
' HyDrawXData, and ModelValue reads single model properties back through SymbolProperty. The
' dialog tests read the symbol into a HyDrawSystem.Port and set the resource manager before
' building the dialog. The collection attribute makes xUnit run these tests one after another with
' the other HyDrawUserSettings tests, since the last-used port size is shared user-settings state.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD_PropertyManager

''' <summary>
''' The port size list behind the port library dialog, the dialog's OK on a port symbol, and
''' HyDrawPropertyManager bringing a changed symbol into the model of the active drawing.
''' </summary>
<Collection("HyDrawUserSettings")>
Public Class PropertyManagerTests

    ''' <summary>
    ''' Internal names of the port's model properties, in the order the OK test expects their
    ''' written values. AddPortSymbol creates each one with no Value, so any value read back
    ''' afterwards came from the dialog.
    ''' </summary>
    Private Shared ReadOnly PortModelData As String() = {"Description", "RatedPressure", "PressureLineMaxFlow", "ReturnLineMaxFlow", "CavityName",
                                                         "PortSize", "PortType", "Mounting", "NominalID", "WithOring", "WithThroughBoltHoles"}

    ''' <summary>A port symbol in model space of a new drawing: every port property, and the given design data.</summary>
    Private Shared Function AddPortSymbol(ByVal doc As Document, ByVal pressure As String, ByVal flow As String) As ObjectId
        ' ComponentType Port is what marks the symbol as a port. Design pressure and flow are the
        ' inputs the dialog tests vary; the update test passes empty strings.
        Dim root As New XElement("HyDrawSymbol", New XAttribute("ItemID", "P1"),
                                 New XElement("InternalProperties", New XElement("Property", New XAttribute("InternalName", "ComponentType"), New XAttribute("Value", "Port"))),
                                 New XElement("ModelData", PortModelData.Select(Function(n) New XElement("Property", New XAttribute("InternalName", n)))),
                                 New XElement("DesignData", New XElement("Property", New XAttribute("InternalName", "DesignPressure"), New XAttribute("Value", pressure)),
                                              New XElement("Property", New XAttribute("InternalName", "DesignFlow"), New XAttribute("Value", flow))))
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            ' The definition stays empty; only the reference and its XData matter to these tests.
            Dim def As New BlockTableRecord With {.Name = "EXTPORT"}
            bt.Add(def)
            tr.AddNewlyCreatedDBObject(def, True)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim br As New BlockReference(Point3d.Origin, def.ObjectId)
            ms.AppendEntity(br)
            tr.AddNewlyCreatedDBObject(br, True)
            HyDrawXData.WriteXml(br, root)
            tr.Commit()
            ' The ObjectId outlives the transaction and is how later transactions reopen the
            ' entity.
            Return br.ObjectId
        End Using
    End Function

    Private Shared Function ModelValue(ByVal doc As Document, ByVal id As ObjectId, ByVal name As String) As String
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' Each call opens its own transaction and re-reads the whole model data just to pick
            ' one value. The transaction is disposed without Commit, which is enough for a read.
            Return New SymbolProperty(doc).ReadModelProperties(tr.GetObject(id, OpenMode.ForRead)).Item(name).Value
        End Using
    End Function

    <Fact>
    Public Sub SizeListSortsWholeRowsByFlowAndPicksTheFirstSizeCarryingTheFlow()
        Dim list As New CPortSizeList
        ' Pressure-line flows are 10, 4, 7 and return flows 5, 9, 1. WithThroughBoltHoles is
        ' always the inverse of WithOring, so a sort that moved only some fields of a row would
        ' show in the joined strings below.
        For Each row In {({"A", "10", "5", "M-A", True}), ({"B", "4", "9", "M-B", False}), ({"C", "7", "1", "M-C", True})}
            ' AddItem starts a new row, and the setters that follow fill that row.
            list.AddItem()
            list.PortSize = row(0) : list.PressureMaxFlowGPM = row(1) : list.ReturnMaxFlowGPM = row(2)
            list.Mounting = row(3) : list.NominalID = "N-" & row(0) : list.WithOring = row(4) : list.WithThroughBoltHoles = Not row(4)
        Next
        ' Sorting by pressure-line flow gives B (4), C (7), A (10). The return flows 9, 1, 5 would
        ' give another order, so the expected order proves which flow is the key.
        list.SortAscOnFlow()

        Dim sizes As New List(Of String)
        ' Rows are addressed from 1 to Count through Index.
        For i As Integer = 1 To list.Count
            list.Index = i
            sizes.Add(list.PortSize & list.PressureMaxFlowGPM & list.Mounting & list.NominalID & list.WithOring & list.WithThroughBoltHoles)
        Next
        Assert.Equal({"B4M-BN-BFalseTrue", "C7M-CN-CTrueFalse", "A10M-AN-ATrueFalse"}, sizes)
        ' With True the pressure flows of the sorted rows (4, 7, 10) are searched for the first
        ' that reaches the flow: 6 gives C at 2, exactly 10 gives A at 3, and 12 exceeds every
        ' row, giving 0.
        Assert.Equal(2, list(True, 6.0))
        Assert.Equal(3, list(True, 10.0))
        Assert.Equal(0, list(True, 12.0))
        ' With False the return flows in sorted order are 9, 1, 5, so 6 is already met by the
        ' first row, B.
        Assert.Equal(1, list(False, 6.0))
    End Sub

    <Fact>
    Public Sub OkWritesEveryFieldOfTheChosenSizeToThePortSymbol()
        ' Each drawing test opens its own new document and discards it at the end.
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
        Dim portId As ObjectId = AddPortSymbol(doc, "3000", "30")
        FetchPortFromLibrary.SetResourceManager(New VestLocalization.ResManager())
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' Opened ForWrite because OK writes into this entity inside the test's transaction;
            ' the writes are kept only through the Commit below.
            Dim ent As Entity = tr.GetObject(portId, OpenMode.ForWrite)
            Dim oPort As New HyDrawSystem.Port()
            ' ReadData fills oPort from the symbol's XData, giving the dialog the design pressure
            ' 3000 and flow 30.
            Call New SymbolProperty(doc).ReadData(ent, oPort)
            Using dialog As New FetchPortFromLibrary(oPort, ent, HyDrawCAD2020_Utility.Settings.EnumUnitType.Imperial)
                ' Show makes the form's controls live so the combos can be driven directly.
                dialog.Show()
                ' Choosing the port type fills the size list and preselects a size for the design
                ' flow.
                dialog.ComboPortType.Text = "SAE flange code 61"
                Assert.Equal("1""", dialog.ComboPortSize.Text)
                ' Index 2 is a different size from the preselected 1"; the assertions expect
                ' 1-1/4", so OK writes the user's choice.
                dialog.ComboPortSize.SelectedIndex = 2
                dialog.OK_Button.PerformClick()
            End Using
            tr.Commit()
        End Using

        ' Reads back all eleven model properties in PortModelData order, after the dialog's
        ' transaction has committed.
        Dim written = PortModelData.Select(Function(n) ModelValue(doc, portId, n))
        Assert.Equal({"4-bolt flange code 61, 1-1/4 in", "4000", "76.5", "38.3", "FL61-20", "1-1/4""", "SAE flange code 61", "Flange", "1.25", "Yes", "Yes"}, written)
        ' OK also keeps the chosen size as a user setting, which persists beyond this drawing.
        Assert.Equal("1-1/4""", HyDrawCAD_PropertyManager.My.MySettings.Default.LastUsedPortSize)
        doc.CloseAndDiscard()
    End Sub

    <Fact>
    Public Sub MetricDialogPreselectsTheSmallestSizeCarryingTheFlowInLitresPerMinute()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
        Dim portId As ObjectId = AddPortSymbol(doc, "200", "60")
        FetchPortFromLibrary.SetResourceManager(New VestLocalization.ResManager())
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' ForRead is enough here: the test never presses OK and never commits.
            Dim ent As Entity = tr.GetObject(portId, OpenMode.ForRead)
            Dim oPort As New HyDrawSystem.Port()
            Call New SymbolProperty(doc).ReadData(ent, oPort)
            ' With Metric the design flow of 60 is taken as litres per minute.
            Using dialog As New FetchPortFromLibrary(oPort, ent, HyDrawCAD2020_Utility.Settings.EnumUnitType.Metric)
                dialog.Show()
                dialog.ComboPortType.Text = "SAE straight thread"
                ' SAE -10 carries 72.3 l/min; SAE -6 (26.1 l/min) would be picked for 60 l/min taken as 15.9 gpm.
                Assert.Equal("SAE -10", dialog.ComboPortSize.Text)
            End Using
        End Using
        doc.CloseAndDiscard()
    End Sub

    <Fact>
    Public Sub UpdateSymbolPropertyBringsTheChangedSymbolIntoTheModel()
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
        Dim portId As ObjectId = AddPortSymbol(doc, "", "")
        ' The model looks items up by the handle's numeric value as a decimal string, not by the
        ' ItemID P1 in the XML.
        Dim key As String = portId.Handle.Value.ToString()
        ' As on the host: the objects manager keeps the model of the active drawing.
        Dim manager As New HyDrawObjectsManager()
        ' Initialize builds ActiveHydrawSystem from the active drawing, which now holds the port
        ' with an empty PortSize.
        manager.Initialize()
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim ent As Entity = tr.GetObject(portId, OpenMode.ForWrite)
            Dim data As HyDrawSystem.Properties = New SymbolProperty(doc).ReadModelProperties(ent)
            data.Item("PortSize").Value = "SAE -8"
            ' The change goes straight into the entity's ModelData XData, bypassing the model.
            Call New SymbolProperty(doc).SaveSymbolProperties(ent, data, "ModelData")
            tr.Commit()
        End Using
        ' Saving the XData alone leaves the model's copy unchanged.
        Assert.Equal("", CType(HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(key), HyDrawSystem.Port).ModelData.Item("PortSize").Value)

        ' UpdateSymbolProperty re-reads the entity into the model item with the same key.
        HyDrawPropertyManager.UpdateSymbolProperty(portId)

        manager.Terminate()
        ' Still one port after the update, so the item was replaced rather than added again.
        Assert.Equal(1, HyDrawObjectsManager.ActiveHydrawSystem.Ports.Count)
        Assert.Equal("SAE -8", CType(HyDrawObjectsManager.ActiveHydrawSystem.GetItembyID(key), HyDrawSystem.Port).ModelData.Item("PortSize").Value)
        doc.CloseAndDiscard()
    End Sub

End Class
