' Checks how data stored on drawing entities is written, recognised and linked. The helpers build
' block definitions with optional nested PORT references, symbols carrying a ComponentType
' internal property and an ITEM# attribute, plain polylines, and connection lines whose XData is
' written by hand instead of through library code. The tests round-trip component data through a
' saved and reopened DWG, confirm that the preview jig leaves a definition's text as it was, sort
' entities into kinds by their data, and let Connections work out which symbols and lines meet.
' Each test makes its own drawing, and the file-based test deletes its temp file in Finally.
Imports System.Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem

''' <summary>
''' Symbol and connection data on the drawing (README, "Data formats"): what SymbolProperty writes
''' reads back from the saved drawing, what kind each entity is, and what lines join.
''' </summary>
Public Class SymbolDataTests

    Private Shared Function NewDrawing() As Document
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
    End Function

    ''' <summary>A block definition holding a circle and, per port position, a nested PORT reference.</summary>
    Private Shared Function AddDefinition(ByVal tr As Transaction, ByVal db As Database, ByVal name As String, ParamArray ports As Point3d()) As BlockTableRecord
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
        ' PORT is created once per drawing and reused by later definitions with ports. The Has
        ' check avoids adding a second record with the same name, which the block table does not
        ' allow.
        If ports.Length > 0 AndAlso Not bt.Has("PORT") Then
            Dim portDef As New BlockTableRecord With {.Name = "PORT"}
            bt.Add(portDef)
            tr.AddNewlyCreatedDBObject(portDef, True)
            ' The small circle only gives the port definition some geometry.
            AddEntity(tr, portDef, New Circle(Point3d.Origin, Vector3d.ZAxis, 0.5))
        End If
        Dim def As New BlockTableRecord With {.Name = name}
        bt.Add(def)
        tr.AddNewlyCreatedDBObject(def, True)
        ' The radius 5 circle is the body. Ports are nested references inside the definition, so
        ' they are found by walking the definition, not model space.
        AddEntity(tr, def, New Circle(Point3d.Origin, Vector3d.ZAxis, 5))
        For Each p As Point3d In ports
            ' Port positions are in the definition's own coordinates; each symbol's insertion
            ' point and rotation place them in the drawing.
            AddEntity(tr, def, New BlockReference(p, bt("PORT")))
        Next
        Return def
    End Function

    Private Shared Function AddEntity(ByVal tr As Transaction, ByVal space As BlockTableRecord, ByVal ent As Entity) As Entity
        ' The entity is appended to its owner first and then registered with the transaction, so
        ' it is kept when the transaction commits.
        space.AppendEntity(ent)
        tr.AddNewlyCreatedDBObject(ent, True)
        Return ent
    End Function

    Private Shared Function ModelSpace(ByVal tr As Transaction, ByVal db As Database) As BlockTableRecord
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        ' Model space is opened ForWrite on every call; the callers run inside one transaction and
        ' append to it.
        Return tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
    End Function

    ''' <summary>A block symbol of the given component type, with an ITEM# attribute.</summary>
    Private Shared Function AddSymbol(ByVal doc As Document, ByVal tr As Transaction, ByVal def As BlockTableRecord, ByVal position As Point3d, ByVal rotation As Double, ByVal componentType As String) As BlockReference
        ' Rotation is in radians.
        Dim br As New BlockReference(position, def.ObjectId) With {.Rotation = rotation}
        ' The reference is put in model space before its attribute is appended, since the
        ' attribute is added through a reference that is already in the database.
        AddEntity(tr, ModelSpace(tr, doc.Database), br)
        ' ITEM# starts empty; the round-trip test sets the item ID later through UpadateItemID.
        Dim ar As New AttributeReference With {.Tag = "ITEM#", .TextString = String.Empty, .Position = position, .Height = 2.5}
        br.AttributeCollection.AppendAttribute(ar)
        tr.AddNewlyCreatedDBObject(ar, True)
        Dim internal As New InternalProps
        ' ComponentType is the only internal property written here. The classification test
        ' expects Port to make the symbol a port and any ComponentType to make it a valid symbol.
        internal.AddProperty(New PropertySpec("ComponentType", "Component type", componentType))
        Dim sp As New SymbolProperty(doc)
        sp.SaveSymbolProperties(br, internal, "InternalProperties")
        Return br
    End Function

    Private Shared Function AddLine(ByVal tr As Transaction, ByVal db As Database, ByVal closed As Boolean, ParamArray points As Point2d()) As Polyline
        Dim pl As New Polyline()
        For i As Integer = 0 To points.Length - 1
            ' Inserting at increasing indexes keeps the given order. Bulge and widths are zero,
            ' giving straight segments of no width.
            pl.AddVertexAt(i, points(i), 0, 0, 0)
        Next
        pl.Closed = closed
        AddEntity(tr, ModelSpace(tr, db), pl)
        Return pl
    End Function

    ''' <summary>A connection line made by hand as the README describes it: HyDrawConnection XML in VESTHyDraw 1004 chunks.</summary>
    Private Shared Function AddConnectionLine(ByVal tr As Transaction, ByVal db As Database, ParamArray points As Point2d()) As Polyline
        Dim pl As Polyline = AddLine(tr, db, False, points)
        ' The application name has to be registered in the drawing before XData naming it can be
        ' stored.
        HyDrawXData.RegisterApp(db, "VESTHyDraw")
        ' Group code 1001 names the application and 1004 holds binary data: here the UTF-8 bytes
        ' of a bare HyDrawConnection element with ItemID L1, short enough for a single 1004 chunk.
        pl.XData = New ResultBuffer(New TypedValue(1001, "VESTHyDraw"), New TypedValue(1004, Encoding.UTF8.GetBytes("<HyDrawConnection ItemID=""L1""/>")))
        Return pl
    End Function

    <Fact>
    Public Sub ComponentDataWrittenBySymbolPropertyReadsBackFromTheSavedDrawing()
        ' A GUID in the name keeps runs from colliding; Finally deletes the file even when an
        ' assertion fails.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "SymbolDataTests_" & Guid.NewGuid().ToString("N") & ".dwg")
        Dim doc As Document = NewDrawing()
        Dim sp As New SymbolProperty(doc)
        Dim written As New Component
        ' The component covers a plain property, a numeric one with datatype and unit, a design
        ' property and an accessory with its own model data, so every field checked after
        ' reopening has a source here.
        written.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", "DCV-10"))
        Dim rated As New PropertySpec("RatedPressure", "Rated pressure", "350") With {.Datatype = PropertySpec.EnumDataType.kNumber, .PrimaryUnit = "bar"}
        written.ModelData.AddProperty(rated)
        ' The True argument marks DesignPressure as a design property, which is checked after
        ' reopening.
        written.DesignData.AddProperty(New PropertySpec("DesignPressure", "Design pressure", True, "210"))
        Dim seal As New Accessory With {.NameID = "SEAL", .ComponentCode = "SK"}
        seal.Quantity.Value = "2"
        seal.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", "SK-2"))
        written.Accessories.Add(seal)

        Dim symbolID As ObjectId
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim br As BlockReference = AddSymbol(doc, tr, AddDefinition(tr, doc.Database, "VALVE"), New Point3d(20, 10, 0), 0, "Valve")
            symbolID = br.ObjectId
            ' Model, design and accessory data are saved in the transaction that created the
            ' symbol, before it commits.
            sp.SaveModelProperties(br, written.ModelData)
            sp.SaveDesignProperties(br, written.DesignData)
            sp.SaveAccessories(br, written.Accessories)
            tr.Commit()
        End Using
        ' The item ID is set after Commit, by ObjectId, and V7 is expected back as the symbol's
        ' item ID.
        sp.UpadateItemID(symbolID, "V7")
        ' Saving and reopening makes the checks read from the DWG file rather than from objects
        ' still in memory.
        doc.CloseAndSave(file)

        Try
            Dim reopened As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(file)
            Dim read As New Component
            Using tr As Transaction = reopened.Database.TransactionManager.StartTransaction()
                ' Single requires exactly one block reference in model space, the symbol; the body
                ' circle and any port references live in the definition.
                Dim ent As Entity = ModelSpace(tr, reopened.Database).Cast(Of ObjectId)().Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).OfType(Of BlockReference)().Single()
                Dim sp2 As New SymbolProperty(reopened)
                sp2.ReadData(ent, read)
                ' ShapeID is the entity's handle in the reopened drawing, so it is compared while
                ' the entity is still open.
                Assert.Equal(ent.Handle.Value.ToString(), read.Symbol.ShapeID)
                tr.Commit()
            End Using
            Assert.Equal("V7", read.Symbol.ItemID.Value)
            Assert.Equal("Valve", read.ComponentType)
            ' Model properties come back in the order they were added.
            Assert.Equal({"ModelCode", "RatedPressure"}, read.ModelData.Cast(Of PropertySpec)().Select(Function(p) p.InternalName))
            Dim rb As PropertySpec = read.ModelData("RatedPressure")
            Assert.Equal({"Rated pressure", "350", "bar"}, {rb.Name, rb.Value, rb.PrimaryUnit})
            Assert.Equal(PropertySpec.EnumDataType.kNumber, rb.Datatype)
            Assert.Equal("210", read.DesignData("DesignPressure").Value)
            Assert.True(read.DesignData("DesignPressure").DesignProperty)
            Assert.Equal(1, read.Accessories.Count)
            ' The accessory keeps its name, quantity, code and its own model data.
            Assert.Equal({"SEAL", "2", "SK", "SK-2"}, {read.Accessories(0).NameID, read.Accessories(0).Quantity.Value, read.Accessories(0).ComponentCode, read.Accessories(0).ModelData("ModelCode").Value})
            reopened.CloseAndDiscard()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' PREVIEWSYMBOL's jig: dragging a flipped preview of a symbol whose definition holds solenoid
    ''' text leaves the definition, and so every reference to it, as it was.
    ''' </summary>
    <Fact>
    Public Sub SymbolPreviewLeavesTheDefinitionAsItWas()
        Dim doc As Document = NewDrawing()
        Dim texts As New List(Of ObjectId)
        Dim defID As ObjectId
        ' SOLENOID1ID is registered so the text below can carry XData under that name.
        HyDrawXData.RegisterApp(doc.Database, "SOLENOID1ID")
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim def As BlockTableRecord = AddDefinition(tr, doc.Database, "VALVE")
            defID = def.ObjectId
            ' Two texts in the definition: Y1 carries solenoid XData and P does not, so both kinds
            ' are checked afterwards.
            texts.Add(AddEntity(tr, def, New DBText With {.TextString = "Y1", .Position = New Point3d(2, 0, 0), .Height = 2.5}).ObjectId)
            texts.Add(AddEntity(tr, def, New DBText With {.TextString = "P", .Position = New Point3d(-2, 0, 0), .Height = 2.5}).ObjectId)
            CType(tr.GetObject(texts(0), OpenMode.ForWrite), DBText).XData = New ResultBuffer(New TypedValue(1001, "SOLENOID1ID"), New TypedValue(1000, "Y1"))
            tr.Commit()
        End Using
        ' Queued input answers the jig's prompts in order: the Flip keyword, Horizontal, then the
        ' point 10,10 that ends the drag.
        Autodesk.AutoCAD.Internal.HostInput.Enqueue("Flip", "Horizontal", "10,10")
        Dim preview As New SymbolPreview("VALVE", 1.0)
        ' DoGetPoint returns True once a point is taken, and the preview reports the horizontal
        ' flip that was chosen.
        Assert.True(preview.DoGetPoint(defID))
        Assert.True(CBool(preview.GetFlipHorrizontal))
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' The definition's own texts must still be visible and not mirrored, so nothing
            ' changed for the preview stayed in the definition.
            For Each id As ObjectId In texts
                Dim text As DBText = tr.GetObject(id, OpenMode.ForRead)
                Assert.True(text.Visible)
                Assert.False(text.IsMirroredInX)
            Next
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub EachEntityIsTakenForWhatItsDataMakesIt()
        Dim doc As Document = NewDrawing()
        Dim sp As New SymbolProperty(doc)
        Dim cp As New ConnectionProperties(doc)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim def As BlockTableRecord = AddDefinition(tr, doc.Database, "SYM")
            Dim symbol As Entity = AddSymbol(doc, tr, def, Point3d.Origin, 0, "Valve")
            ' The port uses the same definition as the valve; only its ComponentType differs.
            Dim port As Entity = AddSymbol(doc, tr, def, New Point3d(30, 0, 0), 0, "Port")
            ' A closed rectangle that becomes an envelope only through the envelope model data
            ' saved on it.
            Dim envelope As Entity = AddLine(tr, doc.Database, True, New Point2d(-10, -10), New Point2d(40, -10), New Point2d(40, 10), New Point2d(-10, 10))
            Dim envelopeData As New ModelData
            envelopeData.AddProperty(New PropertySpec("ModelCode", "Model code", "MB-4"))
            sp.SaveEnvelopeModelProperties(envelope, envelopeData)
            ' The hand-made connection line, next to a polyline with no XData at all.
            Dim line As Entity = AddConnectionLine(tr, doc.Database, New Point2d(0, 20), New Point2d(30, 20))
            Dim plain As Entity = AddLine(tr, doc.Database, False, New Point2d(0, 30), New Point2d(30, 30))

            ' Per entity: valid symbol, port, envelope, connector, connection line.
            Dim kinds = Function(e As Entity) New Boolean() {sp.IsValidSymbol(e), sp.IsPortSymbol(e), sp.IsEnvelope(e), sp.IsHyDrawConnector(e), cp.IsValidConnectionLine(e)}
            ' ComponentType Valve makes a valid symbol and nothing else.
            Assert.Equal({True, False, False, False, False}, kinds(symbol))
            ' ComponentType Port makes both a valid symbol and a port.
            Assert.Equal({True, True, False, False, False}, kinds(port))
            ' The envelope also counts as a valid symbol.
            Assert.Equal({True, False, True, False, False}, kinds(envelope))
            ' The hand-made line is both a connector and a valid connection line, but not a
            ' symbol.
            Assert.Equal({False, False, False, True, True}, kinds(line))
            ' A polyline with no XData is none of them.
            Assert.Equal({False, False, False, False, False}, kinds(plain))
            ' The envelope data sits under the VESTHyDrawEnv application.
            Assert.True(envelope.GetXDataForApplication("VESTHyDrawEnv") IsNot Nothing)
            ' An entity with no data gives an empty component type.
            Assert.Equal(String.Empty, sp.GetComponentType(plain))
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub TwoLinesJoinTheFacingPortsOfTwoSymbols()
        Dim doc As Document = NewDrawing()
        Dim ids As New ObjectIdCollection
        Dim a, b As BlockReference
        Dim first, second As Polyline
        Dim portID As ObjectId
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' One port at (10,0) in the definition: A at the origin has it at (10,0); B at (50,0)
            ' turned half round has it at (40,0).
            Dim def As BlockTableRecord = AddDefinition(tr, doc.Database, "PUMP", New Point3d(10, 0, 0))
            ' The one port reference lives in the definition, so both symbols report this same
            ' port ObjectId.
            portID = def.Cast(Of ObjectId)().Single(Function(id) TypeOf tr.GetObject(id, OpenMode.ForRead) Is BlockReference)
            a = AddSymbol(doc, tr, def, Point3d.Origin, 0, "Pump")
            b = AddSymbol(doc, tr, def, New Point3d(50, 0, 0), Math.PI, "Pump")
            ' The lines meet at (25,0); the first starts on A's port at (10,0) and the second ends
            ' on B's port at (40,0).
            first = AddConnectionLine(tr, doc.Database, New Point2d(10, 0), New Point2d(25, 0))
            second = AddConnectionLine(tr, doc.Database, New Point2d(25, 0), New Point2d(40, 0))
            For Each ent As Entity In {a, b, first, second}
                ids.Add(ent.ObjectId)
            Next
            tr.Commit()
        End Using

        Dim conns As New HyDrawCAD_Connections.Connections(doc)
        ' Both symbols and both lines are passed in, so each line end can be matched against ports
        ' and the other line.
        conns.ReadConnections(ids)

        ' Only the two lines become connections; the symbols appear as their end points.
        Assert.Equal(2, conns.Connections.Count)
        Dim c1 As HyDrawCAD_Connections.Connection = conns(first.ObjectId)
        Dim c2 As HyDrawCAD_Connections.Connection = conns(second.ObjectId)
        Assert.True(c1.isStartContsToSymbol)
        ' The first line's start lies on A's port.
        Assert.Equal({a.ObjectId, portID}, {c1.StartConnectedToSymbolID, c1.StartConnectedToPortID})
        Assert.True(c1.isEndContsToConnection)
        ' The first line's end lies on the second line's start.
        Assert.Equal(second.ObjectId, c1.EndConnectedToConnectionID)
        Assert.True(c2.isStartContsToConnection)
        Assert.Equal(first.ObjectId, c2.StartConnectedToConnectionID)
        Assert.True(c2.isEndContsToSymbol)
        ' The second line's end lies on B's port, the same port reference inside the shared
        ' definition.
        Assert.Equal({b.ObjectId, portID}, {c2.EndConnectedToSymbolID, c2.EndConnectedToPortID})
        ' Lines joined end to start are linked through the start and end fields only, and every To
        ' and From list stays empty.
        Assert.Equal(0, c1.ToConnectsId.Count + c1.FromConnectsId.Count + c2.ToConnectsId.Count + c2.FromConnectsId.Count)
    End Sub

End Class
