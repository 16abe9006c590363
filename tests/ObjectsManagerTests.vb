' Tests for HyDrawObjectsManager and ItemIDUtility on copies of the sample drawing. Start copies
' Sample.dwg to a unique temporary file, opens it and calls Initialize; every test then calls
' Terminate in Finally. Commands run through Host.Execute with answers queued in HostInput
' beforehand, and the model is then read again through Model. RowData reads the parts list table's
' custom row data, keyed by each row's "Handle" value. New parts get the next free item IDs after
' 1 to 4, so copies are numbered "5" and "6".
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Internal
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_ObjectsManager
Imports HyDrawSystem

' The CAD stand-in's document manager (MdiActiveDocument, its events) is one per process, and the
' objects manager keeps its model in shared fields, so tests must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The objects manager on examples/Sample.dwg (a pump "1" with accessory "1-A", a valve "2", an
''' envelope "3", a sub-system "4", a port, two connection lines and a parts list), driven as the
''' host drives it: Initialize on the open drawing, then the host's commands with their events.
''' </summary>
Public Class ObjectsManagerTests

    ''' <summary>Opens a copy of the sample drawing and starts the objects manager on it.</summary>
    Private Shared Function Start(ByRef manager As HyDrawObjectsManager) As Document
        Dim here As String = Path.GetDirectoryName(GetType(ObjectsManagerTests).Assembly.Location)
        ' The sample is copied to a unique temporary file, so commands never change it and every
        ' test starts from the same drawing.
        Dim file As String = Path.Combine(Path.GetTempPath(), "om_" & Guid.NewGuid().ToString("N") & ".dwg")
        IO.File.Copy(Path.Combine(here, "..", "..", "examples", "Sample.dwg"), file)
        Dim doc As Document = Application.DocumentManager.Open(file)
        manager = New HyDrawObjectsManager()
        ' Initialize is called after Open, so the manager builds its model from the drawing that
        ' was just opened.
        manager.Initialize()
        Return doc
    End Function

    Private Shared Function Model(ByVal doc As Document) As HyDSystem
        ' Each call returns the manager's current model for the document, so tests call it again
        ' after a command instead of reusing an older result.
        Return HyDrawObjectsManager.GetUpdatedHyDrwSystemFromObjectsManager(doc)
    End Function

    Private Shared Function Hex(ByVal part As ComponentBase) As String
        ' ShapeID holds the handle as decimal text, and host input takes handles in hex. Example:
        ' "58" becomes "3a".
        Return Convert.ToString(CLng(part.Symbol.ShapeID), 16)
    End Function

    Private Shared Function ComponentWithID(ByVal doc As Document, ByVal itemID As String) As Component
        ' First throws if no component has the item ID.
        Return Model(doc).Components.Cast(Of Component)().First(Function(c) c.Symbol.ItemID.Value = itemID)
    End Function

    ''' <summary>The parts list's row data: key(s) of each row and the named custom data.</summary>
    Private Shared Function RowData(ByVal doc As Document, ByVal key As String) As Dictionary(Of String, String)
        Dim rows As New Dictionary(Of String, String)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim tbl As Table = TryCast(tr.GetObject(id, OpenMode.ForRead), Table)
                If tbl Is Nothing Then Continue For
                ' Row 0 is skipped, and every other row is keyed by its "Handle" custom data (such
                ' as "KEY<shape ID>_COMP").
                For r As Integer = 1 To tbl.Rows.Count - 1
                    Dim value As String = Nothing
                    Try
                        value = CStr(tbl.Rows(r).GetCustomData(key))
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    End Try
                    rows(CStr(tbl.Rows(r).GetCustomData("Handle"))) = value
                Next
            Next
            tr.Commit()
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub InitializeBuildsTheModelOfTheSavedDrawing()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            Dim m As HyDSystem = Model(doc)
            Assert.Equal({"1", "2", "4"}, m.Components.Cast(Of Component)().Select(Function(c) c.Symbol.ItemID.Value).OrderBy(Function(s) s).ToArray())
            Assert.Equal("1-A", ComponentWithID(doc, "1").Accessories(0).ItemID.Value)
            Assert.Equal("3", m.Envelopes(0).Symbol.ItemID.Value)
            Assert.Equal(1, m.Ports.Count)
            Assert.Equal(2, m.Connections.Count)
        Finally
            manager.Terminate()
        End Try
    End Sub

    <Fact>
    Public Sub CopyGivesTheCopyTheNextItemIDAndAPartsListRow()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            ' The queued answers are the object to copy (its hex handle), base point 0,0, second
            ' point 0,-30, and an empty answer that ends the command.
            HostInput.Enqueue(Hex(ComponentWithID(doc, "1")), "0,0", "0,-30", "")
            Host.Execute("COPY")
            ' The copy gets the next ID after 1 to 4, which is "5", and its accessory follows as
            ' "5-A".
            Dim copy As Component = ComponentWithID(doc, "5")
            Assert.Equal("5-A", copy.Accessories(0).ItemID.Value)
            ' The new item ID is written on the copied entity itself as well as in the model.
            Assert.Equal("5", New HyDrawCAD_InsertSymbol.SymbolProperty(doc).GetItemID(doc.Database.GetObjectId(False, New Handle(CLng(copy.Symbol.ShapeID)), 0)))
            ' The copy's parts list row is flagged IsChanged.
            Assert.Equal("True", RowData(doc, "IsChanged")("KEY" & copy.Symbol.ShapeID & "_COMP"))
        Finally
            manager.Terminate()
        End Try
    End Sub

    ''' <summary>The text an envelope names as its item ID's; that text must name the envelope as its owner.</summary>
    Private Shared Function ItemIDText(ByVal doc As Document, ByVal envelope As Envelope) As DBText
        Dim symbols As New HyDrawCAD_InsertSymbol.SymbolProperty(doc)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim ent As Entity = tr.GetObject(doc.Database.GetObjectId(False, New Handle(CLng(envelope.Symbol.ShapeID)), 0), OpenMode.ForRead)
            ' Index 1 of the envelope's display text handles is its item ID text. The handle is
            ' decimal text, just like ShapeID.
            Dim text As DBText = tr.GetObject(doc.Database.GetObjectId(False, New Handle(CLng(symbols.GetEnvDisplayTextHandles(ent)(1))), 0), OpenMode.ForRead)
            ' The helper also checks that the text points back at this envelope, so each call
            ' verifies the link in both directions.
            Assert.Equal(envelope.Symbol.ShapeID, symbols.GetEnvHandleOfDisplayText(text))
            tr.Commit()
            Return text
        End Using
    End Function

    <Fact>
    Public Sub CopyOfAnEnvelopeWithItsTextShowsTheNewNumberOnTheCopiedText()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            Dim original As Envelope = Model(doc).Envelopes(0)
            ' The envelope and its text are selected together, separated by a space.
            ' Handle.ToString gives the hex form the prompt takes.
            HostInput.Enqueue(Hex(original) & " " & ItemIDText(doc, original).Handle.ToString(), "0,0", "0,-40", "")
            Host.Execute("COPY")
            Assert.Equal("3", ItemIDText(doc, original).TextString)
            ' The original's text still reads "3", while the copied text reads "5" and points back
            ' at the new envelope.
            Assert.Equal("5", ItemIDText(doc, Model(doc).Envelopes.Cast(Of Envelope)().Single(Function(e) e.Symbol.ItemID.Value = "5")).TextString)
        Finally
            manager.Terminate()
        End Try
    End Sub

    ''' <summary>The assembly IDs of the symbols inside a sub-system's definition, as the program reads them.</summary>
    Private Shared Function ChildAssemblyIDs(ByVal doc As Document, ByVal subSystem As Component) As String()
        Dim ids As New List(Of String)
        Dim symbols As New HyDrawCAD_InsertSymbol.SymbolProperty(doc)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' A sub-system is a block reference, so its child symbols are the entities in its
            ' block definition.
            Dim ref As BlockReference = tr.GetObject(doc.Database.GetObjectId(False, New Handle(CLng(subSystem.Symbol.ShapeID)), 0), OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(ref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                Dim child As Entity = tr.GetObject(id, OpenMode.ForRead)
                If Not symbols.IsValidSymbol(child) Then Continue For
                Dim part As New Component
                symbols.ReadData(child, part)
                ' A missing assembly ID is recorded as "", so an empty entry means the child has
                ' no assembly ID.
                ids.Add(If(part.Symbol.AssemblyID Is Nothing, "", part.Symbol.AssemblyID.Value))
            Next
            tr.Commit()
        End Using
        Return ids.ToArray()
    End Function

    <Fact>
    Public Sub CopyOfASubSystemLeavesTheOriginalsChildrenAsTheyWere()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            Dim original As Component = ComponentWithID(doc, "4")
            HostInput.Enqueue(Hex(original), "0,0", "0,40", "")
            Host.Execute("COPY")
            ' The original's two children keep no assembly ID, while the copy's children read "5".
            ' The copy must therefore get a definition of its own; a shared one would read the
            ' same for both.
            Assert.Equal({"", ""}, ChildAssemblyIDs(doc, original))
            Assert.Equal({"5", "5"}, ChildAssemblyIDs(doc, ComponentWithID(doc, "5")))
        Finally
            manager.Terminate()
        End Try
    End Sub

    <Fact>
    Public Sub NewItemIDsFollowTheNamingStyleAndEquivalentParts()
        Dim model As New HyDSystem
        ' Each entry gives a shape ID, an item ID and a model code. The item IDs use different
        ' naming styles: "1.4", "V2" and "7-A".
        For Each entry As String() In {({"10", "1.4", "A-1"}), ({"11", "V2", "B-1"}), ({"12", "7-A", "C-1"})}
            Dim c As New Component
            c.Symbol.ShapeID = entry(0)
            c.Symbol.ItemID.Value = entry(1)
            c.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", entry(2)))
            model.Components.Add(c)
        Next
        Dim ids As New ItemIDUtility(Nothing, model)
        Dim newPart As New Component
        newPart.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", "B-1"))
        Dim n As Integer
        ' With default settings and no prefix the answer is "8". With ISO style and prefix "1" it
        ' is "1.5", after "1.4". Grouped by code with prefix "V" it is "V3", after "V2".
        Assert.Equal("8", ids.GetNewItemIDForComponent(newPart, False, False, "", New Settings, ObjectId.Null, n))
        ' n is passed ByRef, so it is reset to 0 before the next case.
        n = 0
        Assert.Equal("1.5", ids.GetNewItemIDForComponent(newPart, False, False, "1", New Settings With {.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle}, ObjectId.Null, n))
        n = 0
        Assert.Equal("V3", ids.GetNewItemIDForComponent(newPart, False, False, "V", New Settings With {.GroupByComponentCode = True}, ObjectId.Null, n))
        ' With the third argument True, the new part's model code B-1 matches the part "V2", and
        ' that part's ID is returned instead of a new one.
        Assert.Equal("V2", ids.GetNewItemIDForComponent(newPart, False, True, "", New Settings, ObjectId.Null, n))
        ' An accessory ID "12-A" gives back its component's ID "12".
        Assert.Equal("12", ItemIDUtility.GetCompIDforAccessoryFromCompITemID(New Settings, "12-A"))
    End Sub

    <Fact>
    Public Sub EraseDropsTheItemAndFlagsItsRows()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            Dim pump As Component = ComponentWithID(doc, "1")
            HostInput.Enqueue(Hex(pump))
            Host.Execute("ERASE")
            ' After ERASE, the pump's shape ID no longer finds anything in the model.
            Assert.Null(Model(doc).GetItembyID(pump.Symbol.ShapeID))
            Dim erased As Dictionary(Of String, String) = RowData(doc, "IsErased")
            Assert.Equal("True", erased("KEY" & pump.Symbol.ShapeID & "_COMP"))
            ' Both of the pump's rows, the component row and its accessory row, are flagged
            ' IsErased. The valve's row has no such data and reads Nothing.
            Assert.Equal("True", erased("KEY" & pump.Symbol.ShapeID & "_ACCESSORYID1"))
            Assert.Null(erased("KEY" & ComponentWithID(doc, "2").Symbol.ShapeID & "_COMP"))
        Finally
            manager.Terminate()
        End Try
    End Sub

    <Fact>
    Public Sub ReplacingASymbolHandleRewritesOnlyItsOwnPartsListKeys()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            Dim pump As String = ComponentWithID(doc, "1").Symbol.ShapeID
            Dim keys As String() = RowData(doc, "Handle").Keys.ToArray()
            ' "4" is part of other handles (e.g. 45, 54) but the handle of no symbol.
            HyDrawObjectsManager.UpdatePartListTableForReplace("4", "7")
            Assert.Equal(keys, RowData(doc, "Handle").Keys.ToArray())
            HyDrawObjectsManager.UpdatePartListTableForReplace(pump, "999")
            ' Only keys beginning "KEY<pump>_" are rewritten to "KEY999_", and the row order stays
            ' the same.
            Assert.Equal(keys.Select(Function(k) k.Replace("KEY" & pump & "_", "KEY999_")), RowData(doc, "Handle").Keys.ToArray())
        Finally
            manager.Terminate()
        End Try
    End Sub

    ''' <summary>
    ''' Mirrored copies get definitions of their own (the originals stay as they were) whose texts
    ''' are flagged against the mirroring, so they do not read backwards; the sub-system's copy,
    ''' whose definition holds a plain polyline, is handled too.
    ''' </summary>
    <Fact>
    Public Sub MirrorGivesTheCopiesTextsThatDoNotReadBackwards()
        Dim manager As HyDrawObjectsManager = Nothing
        Dim doc As Document = Start(manager)
        Try
            ' The pump and the sub-system are mirrored about the vertical line through 50,0 and
            ' 50,10. The empty answer keeps the source objects.
            HostInput.Enqueue(Hex(ComponentWithID(doc, "1")) & " " & Hex(ComponentWithID(doc, "4")), "50,0", "50,10", "")
            Host.Execute("MIRROR")
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                ' The two mirrored copies take the next item IDs, "5" and "6".
                For Each itemID As String In {"5", "6"}
                    Dim copy As BlockReference = tr.GetObject(doc.Database.GetObjectId(False, New Handle(CLng(ComponentWithID(doc, itemID).Symbol.ShapeID)), 0), OpenMode.ForRead)
                    Dim definition As BlockTableRecord = tr.GetObject(copy.BlockTableRecord, OpenMode.ForRead)
                    ' The copies must use new definitions rather than PUMP or SUBSYS, which the
                    ' originals keep.
                    Assert.DoesNotContain(definition.Name, {"PUMP", "SUBSYS"})
                    For Each id As ObjectId In definition
                        Dim text As DBText = TryCast(tr.GetObject(id, OpenMode.ForRead), DBText)
                        ' Attribute definitions are DBText objects too, and they are skipped.
                        If text Is Nothing OrElse TypeOf text Is AttributeDefinition Then Continue For
                        ' Exactly one mirror flag must be set. One flip undoes the mirroring so
                        ' the text reads forwards; none or both would leave it reading backwards.
                        Dim flips As Integer = If(text.IsMirroredInX, 1, 0) + If(text.IsMirroredInY, 1, 0)
                        Assert.Equal(1, flips)
                    Next
                Next
                tr.Commit()
            End Using
        Finally
            manager.Terminate()
        End Try
    End Sub

End Class
