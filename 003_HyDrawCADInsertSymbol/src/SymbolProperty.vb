Imports System.Globalization

''' <summary>
''' Reads and writes the program's data on the symbols of a drawing: what kind of symbol an entity
''' is, its item ID, its component, port or envelope data, its accessories, the texts that show its
''' values and the balloon around its item ID. The data format is HyDrawXData's (README, "Data
''' formats"). Members taking an ObjectId open the object in a transaction of their own (nested in
''' the caller's); members taking an entity work on it as the caller opened it and upgrade it for a
''' write when needed.
''' </summary>
Public Class SymbolProperty

    Private ReadOnly mDocument As Document
    Private Const SystemAccessoriesKey As String = "VESTHYDRAW_SYSTEM_ACCESSORIES"

    Public Sub New(ByVal oDocument As Document)
        mDocument = oDocument
    End Sub

    Private ReadOnly Property Db As Database
        Get
            Return mDocument.Database
        End Get
    End Property

    Private Function LockDocument() As DocumentLock
        If mDocument Is Nothing Then Return Nothing
        Return mDocument.LockDocument()
    End Function

#Region "Kinds"
    ''' <summary>
    ''' A symbol is a block reference carrying HyDraw data (component, port, sub-system, connector or
    ''' envelope block) or an envelope polyline. Connection lines are not symbols.
    ''' </summary>
    Public Function IsValidSymbol(ByVal oEntity As Entity) As Boolean
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        If root Is Nothing Then Return False
        If TypeOf oEntity Is BlockReference Then Return True
        Return TypeOf oEntity Is Polyline AndAlso root.Name.LocalName = HyDrawXData.EnvelopeRoot
    End Function

    ''' <summary>A symbol whose component type is Port (any case).</summary>
    Public Function IsPortSymbol(ByVal oEntity As Entity) As Boolean
        Return IsValidSymbol(oEntity) AndAlso GetComponentType(oEntity).Trim().ToUpperInvariant() = "PORT"
    End Function

    Public Function IsEnvelope(ByVal oEntity As Entity) As Boolean
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        Return root IsNot Nothing AndAlso root.Name.LocalName = HyDrawXData.EnvelopeRoot
    End Function

    Public Function IsEnvelope(ByVal SymbolID As ObjectId) As Boolean
        Return WithEntity(SymbolID, Function(tr, ent) IsEnvelope(ent))
    End Function

    ''' <summary>An entity holding connection data: a connection line, or a connector block.</summary>
    Public Function IsHyDrawConnector(ByVal oEntity As Entity) As Boolean
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        Return root IsNot Nothing AndAlso root.Name.LocalName = HyDrawXData.ConnectionRoot
    End Function

    Public Function IsHyDrawTerminator(ByVal oEntity As Entity) As Boolean
        Return HyDrawXData.HasXData(oEntity, HyDrawXData.TerminatorApp)
    End Function

    Public Function IsHyDrawJumpingReference(ByVal oEntity As Entity) As Boolean
        Return HyDrawXData.HasXData(oEntity, HyDrawXData.JumpingReferenceApp)
    End Function

    ''' <summary>A symbol marked NoneComponent="True": it is drawn but is no part of the system.</summary>
    Public Function IsNoneComponentSymbol(ByVal oEntity As Entity) As Boolean
        Return HyDrawXData.IsTrue(HyDrawXData.Attr(HyDrawXData.ReadXml(oEntity), "NoneComponent"))
    End Function

    ''' <summary>A block symbol whose internal property IsSubSystem is true.</summary>
    Public Function IsValidSubSystem(ByVal oEntity As Entity) As Boolean
        If Not TypeOf oEntity Is BlockReference Then Return False
        Return HyDrawXData.IsTrue(HyDrawXData.InternalValue(HyDrawXData.ReadXml(oEntity), "IsSubSystem"))
    End Function

    Public Function IsValidSubSystem(ByVal SymbolID As ObjectId) As Boolean
        Return WithEntity(SymbolID, Function(tr, ent) IsValidSubSystem(ent))
    End Function

    ''' <summary>True while a reference is being edited in place (a long transaction is open on the drawing).</summary>
    Public Function IsRefEditMode(ByVal oDocument As Document) As Boolean
        If oDocument Is Nothing Then Return False
        Return Not Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(oDocument).IsNull
    End Function

    ''' <summary>
    ''' The internal property ComponentType; without one, field 1 of Free10
    ''' ("Application;ComponentType;SymbolName;Library"). Empty, never Nothing, for other entities.
    ''' </summary>
    Public Function GetComponentType(ByVal oEntity As Entity) As String
        Dim root As XElement = HyDrawXData.ReadXml(oEntity)
        Dim value As String = HyDrawXData.InternalValue(root, "ComponentType")
        If value <> String.Empty Then Return value
        Dim fields As String() = HyDrawXData.InternalValue(root, "Free10").Split(";"c)
        If fields.Length > 1 Then Return fields(1)
        Return String.Empty
    End Function

    Public Function GetComponentType(ByVal acTrans As Transaction, ByVal SymbolID As ObjectId) As String
        Return GetComponentType(CType(acTrans.GetObject(SymbolID, OpenMode.ForRead), Entity))
    End Function

    ''' <summary>The internal property ComponentTypeGroup (for example SlipinCartridgeInsert), or empty.</summary>
    Public Function GetComponentTypeGroup(ByVal oEntity As Entity) As String
        Return HyDrawXData.InternalValue(HyDrawXData.ReadXml(oEntity), "ComponentTypeGroup")
    End Function

    Public Function GetComponentTypeGroup(ByVal acTrans As Transaction, ByVal SymbolID As ObjectId) As String
        Return GetComponentTypeGroup(CType(acTrans.GetObject(SymbolID, OpenMode.ForRead), Entity))
    End Function
#End Region

#Region "Item ID"
    ''' <summary>
    ''' The item ID: the text of a block's ITEM# attribute when it has one (what the user sees and
    ''' edits), otherwise the root's ItemID attribute. Empty when there is none.
    ''' </summary>
    Public Function GetItemID(ByVal SymbolID As ObjectId) As String
        Return If(WithEntity(SymbolID, Function(tr, ent) GetItemID(ent, tr)), String.Empty)
    End Function

    Public Function GetItemID(ByVal oEntity As Entity, ByVal acTrans As Transaction) As String
        If oEntity Is Nothing Then Return String.Empty
        Dim attRef As AttributeReference = FindAttribute(acTrans, oEntity, HyDrawXData.ItemIDTag, OpenMode.ForRead)
        If attRef IsNot Nothing Then Return attRef.TextString.Trim()
        Return HyDrawXData.Attr(HyDrawXData.ReadXml(oEntity), "ItemID").Trim()
    End Function

    ''' <summary>Writes the item ID into the symbol's data, its ITEM# attribute and its ItemID display text.</summary>
    Public Sub UpadateItemID(ByVal SymbolID As ObjectId, ByVal ItemID As String)
        EditEntity(SymbolID, Sub(tr, ent) SetItemID(tr, ent, ItemID))
    End Sub

    Public Sub UpadateItemID(ByVal oEntity As Entity, ByVal ItemID As String)
        Using docLock As DocumentLock = LockDocument()
            Using tr As Transaction = oEntity.Database.TransactionManager.StartTransaction()
                SetItemID(tr, oEntity, ItemID)
                tr.Commit()
            End Using
        End Using
    End Sub

    Private Sub SetItemID(ByVal tr As Transaction, ByVal ent As Entity, ByVal ItemID As String)
        ItemID = If(ItemID, String.Empty)
        Dim root As XElement = HyDrawXData.ReadXml(ent)
        If root IsNot Nothing Then
            root.SetAttributeValue("ItemID", ItemID)
            HyDrawXData.WriteXml(ent, root)
        End If
        Dim attRef As AttributeReference = FindAttribute(tr, ent, HyDrawXData.ItemIDTag, OpenMode.ForWrite)
        If attRef IsNot Nothing Then attRef.TextString = ItemID
        Dim text As DBText = DisplayText(tr, root, "ItemID", OpenMode.ForWrite)
        If text IsNot Nothing Then text.TextString = ItemID
    End Sub

    ''' <summary>Sets the height of the text that shows the item ID and fits its balloon to it.</summary>
    Public Sub ChangeItemIDTextHeight(ByVal SymbolID As ObjectId, ByVal TextHeight As Double)
        If TextHeight <= 0 Then Exit Sub
        EditEntity(SymbolID, Sub(tr, ent)
                                 Dim text As Entity = ItemIDText(tr, ent, OpenMode.ForWrite)
                                 If TypeOf text Is DBText Then CType(text, DBText).Height = TextHeight
                             End Sub)
        ReDrawSymbolsBalloons(SymbolID, True, False)
    End Sub

    ''' <summary>
    ''' Sets the AssemblyID of every symbol inside a sub-system's definition (and their ASSEMBLYID
    ''' attributes) to the sub-system's item ID. A definition that other references share (as a
    ''' copy's does) is first copied for this one, so theirs keep their children's IDs.
    ''' </summary>
    Public Sub UpadateSubSystemChildAssemblyID(ByVal SubSystemID As ObjectId)
        EditEntity(SubSystemID, Sub(tr, ent)
                                    Dim parentID As String = GetItemID(ent, tr)
                                    Dim definition As BlockTableRecord = tr.GetObject(CType(ent, BlockReference).BlockTableRecord, OpenMode.ForRead)
                                    If definition.GetBlockReferenceIds(True, False).Count > 1 Then
                                        Using copy As Database = Db.Wblock(definition.ObjectId)
                                            ent.UpgradeOpen()
                                            CType(ent, BlockReference).BlockTableRecord = Db.Insert(String.Empty, copy, True)
                                        End Using
                                        definition = tr.GetObject(CType(ent, BlockReference).BlockTableRecord, OpenMode.ForWrite)
                                        definition.Name = Guid.NewGuid().ToString()
                                    End If
                                    For Each childID As ObjectId In definition
                                        Dim child As Entity = TryCast(tr.GetObject(childID, OpenMode.ForRead), Entity)
                                        If child Is Nothing OrElse Not IsValidSymbol(child) Then Continue For
                                        Dim root As XElement = HyDrawXData.ReadXml(child)
                                        HyDrawXData.SetRole(root, "AssemblyID", parentID)
                                        HyDrawXData.WriteXml(child, root)
                                        Dim attRef As AttributeReference = FindAttribute(tr, child, HyDrawXData.AssemblyIDTag, OpenMode.ForWrite)
                                        If attRef IsNot Nothing Then attRef.TextString = parentID
                                    Next
                                End Sub)
    End Sub
#End Region

#Region "Reading"
    Public Sub ReadData(ByVal oEntity As Entity, ByVal oPort As HyDrawSystem.Port)
        FillModel(oEntity, oPort)
    End Sub

    Public Sub ReadData(ByVal oEntity As Entity, ByVal oEnvelope As HyDrawSystem.Envelope)
        FillModel(oEntity, oEnvelope)
    End Sub

    Public Sub ReadData(ByVal oEntity As Entity, ByVal oComponent As HyDrawSystem.Component)
        FillModel(oEntity, oComponent)
    End Sub

    Private Sub FillModel(ByVal oEntity As Entity, ByVal comp As HyDrawSystem.ComponentBase)
        If oEntity Is Nothing OrElse comp Is Nothing Then Exit Sub
        Dim itemID As String
        Using tr As Transaction = oEntity.Database.TransactionManager.StartTransaction()
            itemID = GetItemID(oEntity, tr)
            tr.Commit()
        End Using
        HyDrawXData.FillComponent(HyDrawXData.ReadXml(oEntity), comp, oEntity, itemID)
    End Sub

    Public Function ReadModelProperties(ByVal oEntity As Entity) As HyDrawSystem.Properties
        Return HyDrawXData.ReadSection(Of HyDrawSystem.ModelData)(HyDrawXData.ReadXml(oEntity), "ModelData")
    End Function

    Public Function ReadDesignProperties(ByVal oEntity As Entity) As HyDrawSystem.Properties
        Return HyDrawXData.ReadSection(Of HyDrawSystem.DesignData)(HyDrawXData.ReadXml(oEntity), "DesignData")
    End Function

    ''' <summary>Adds the drawing's system accessories (named objects dictionary) to the system.</summary>
    Public Sub ReadSystemAccessory(ByVal oSystem As HyDrawSystem.HyDSystem)
        If oSystem Is Nothing Then Exit Sub
        Using tr As Transaction = Db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary = tr.GetObject(Db.NamedObjectsDictionaryId, OpenMode.ForRead)
            If nod.Contains(SystemAccessoriesKey) Then
                Dim xr As Xrecord = tr.GetObject(nod.GetAt(SystemAccessoriesKey), OpenMode.ForRead)
                Dim text As String = HyDrawXData.ChunksToString(xr.Data)
                If text.Trim() <> String.Empty Then
                    Try
                        For Each el As XElement In XElement.Parse(text).Elements("Accessory")
                            oSystem.Accessories.Add(HyDrawXData.XmlToAccessory(el))
                        Next
                    Catch ex As System.Xml.XmlException
                        ' Unreadable data holds no accessories.
                    End Try
                End If
            End If
            tr.Commit()
        End Using
    End Sub
#End Region

#Region "Writing"
    ''' <summary>Replaces one property section (ModelData, DesignData or InternalProperties) of the entity's data.</summary>
    Public Sub SaveSymbolProperties(ByVal oEntity As Entity, ByVal oProperties As HyDrawSystem.Properties, ByVal SectionName As String)
        Dim root As XElement = HyDrawXData.ReadOrCreateXml(oEntity, DefaultRoot(oEntity))
        HyDrawXData.SetSection(root, HyDrawXData.PropertiesToXml(SectionName, oProperties))
        HyDrawXData.WriteXml(oEntity, root)
    End Sub

    Public Sub SaveModelProperties(ByVal oEntity As Entity, ByVal oProperties As HyDrawSystem.Properties)
        SaveSymbolProperties(oEntity, oProperties, "ModelData")
    End Sub

    Public Sub SaveDesignProperties(ByVal oEntity As Entity, ByVal oProperties As HyDrawSystem.Properties)
        SaveSymbolProperties(oEntity, oProperties, "DesignData")
    End Sub

    Public Sub SaveEnvelopeModelProperties(ByVal oEntity As Entity, ByVal oProperties As HyDrawSystem.Properties)
        SaveSymbolProperties(oEntity, oProperties, "ModelData")
    End Sub

    Public Sub SaveAccessories(ByVal oEntity As Entity, ByVal oAccessories As HyDrawSystem.Accessories)
        Dim root As XElement = HyDrawXData.ReadOrCreateXml(oEntity, DefaultRoot(oEntity))
        HyDrawXData.SetSection(root, HyDrawXData.AccessoriesToXml(oAccessories))
        HyDrawXData.WriteXml(oEntity, root)
    End Sub

    Public Sub SaveEnvelopeAccessories(ByVal oEntity As Entity, ByVal oAccessories As HyDrawSystem.Accessories)
        SaveAccessories(oEntity, oAccessories)
    End Sub

    ''' <summary>Replaces the drawing's system accessories (an Xrecord in the named objects dictionary).</summary>
    Public Sub SaveSystemAccessory(ByVal oAccessories As HyDrawSystem.Accessories)
        Dim data As New ResultBuffer()
        For Each tv As TypedValue In HyDrawXData.StringToChunks(HyDrawXData.AccessoriesToXml(oAccessories).ToString(SaveOptions.DisableFormatting), 310)
            data.Add(tv)
        Next
        Using docLock As DocumentLock = LockDocument()
            Using tr As Transaction = Db.TransactionManager.StartTransaction()
                Dim nod As DBDictionary = tr.GetObject(Db.NamedObjectsDictionaryId, OpenMode.ForRead)
                If nod.Contains(SystemAccessoriesKey) Then
                    Dim xr As Xrecord = tr.GetObject(nod.GetAt(SystemAccessoriesKey), OpenMode.ForWrite)
                    xr.Data = data
                Else
                    Dim xr As New Xrecord()
                    xr.Data = data
                    nod.UpgradeOpen()
                    nod.SetAt(SystemAccessoriesKey, xr)
                    tr.AddNewlyCreatedDBObject(xr, True)
                End If
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Sets one design property's value in the entity's data (adding it when missing) and the text showing it.</summary>
    Public Sub UpadateDesignPropertyValue(ByVal oEntity As Entity, ByVal oProperty As HyDrawSystem.PropertySpec)
        Dim root As XElement = HyDrawXData.ReadOrCreateXml(oEntity, DefaultRoot(oEntity))
        Dim section As XElement = root.Element("DesignData")
        If section Is Nothing Then
            section = New XElement("DesignData")
            root.Add(section)
        End If
        Dim el As XElement = section.Elements("Property").FirstOrDefault(Function(p) String.Equals(HyDrawXData.Attr(p, "InternalName"), oProperty.InternalName, StringComparison.OrdinalIgnoreCase))
        If el Is Nothing Then
            section.Add(HyDrawXData.PropertyToXml("Property", oProperty))
        Else
            el.SetAttributeValue("Value", oProperty.Value)
        End If
        HyDrawXData.WriteXml(oEntity, root)
        Using tr As Transaction = oEntity.Database.TransactionManager.StartTransaction()
            ShowValue(tr, oEntity, root, oProperty.InternalName)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Writes every shown value again from the data: a block's attributes whose tag is a property's
    ''' internal name, and the display texts of an envelope or connection line.
    ''' </summary>
    Public Sub UpdateAllDisplayPropertyValue(ByVal SymbolID As ObjectId)
        EditEntity(SymbolID, Sub(tr, ent)
                                 Dim root As XElement = HyDrawXData.ReadXml(ent)
                                 If root Is Nothing Then Exit Sub
                                 If TypeOf ent Is BlockReference Then
                                     For Each attID As ObjectId In CType(ent, BlockReference).AttributeCollection
                                         Dim attRef As AttributeReference = tr.GetObject(attID, OpenMode.ForRead)
                                         If attRef.Tag.Trim().ToUpperInvariant() = HyDrawXData.ItemIDTag Then Continue For
                                         Dim value As String = ValueOf(root, attRef.Tag.Trim())
                                         If value IsNot Nothing AndAlso attRef.TextString <> value Then
                                             attRef.UpgradeOpen()
                                             attRef.TextString = value
                                         End If
                                     Next
                                 End If
                                 For Each entry As KeyValuePair(Of String, String) In HyDrawXData.DisplayTextHandles(root)
                                     ShowValue(tr, ent, root, System.Xml.XmlConvert.DecodeName(entry.Key))
                                 Next
                             End Sub)
    End Sub

    ''' <summary>
    ''' Sets the value an envelope's display text shows (ItemID, AccessoryIDn or a property's internal
    ''' name) in its data and in the text.
    ''' </summary>
    Public Sub UpdateEnvelopeDisplayText(ByVal SymbolID As ObjectId, ByVal InternalName As String, ByVal Value As String)
        EditEntity(SymbolID, Sub(tr, ent)
                                 Dim root As XElement = HyDrawXData.ReadXml(ent)
                                 If root Is Nothing Then Exit Sub
                                 SetValue(root, InternalName, Value)
                                 HyDrawXData.WriteXml(ent, root)
                                 ShowValue(tr, ent, root, InternalName)
                             End Sub)
    End Sub

    ''' <summary>
    ''' Sets the item ID of the accessory at Index (NameID checks it is the one meant) and shows it
    ''' in the symbol's ACCESSORYID(Index+1) attribute, or hides it when ShowItemID is False.
    ''' </summary>
    Public Sub UpdateAccessoryItemID(ByVal SymbolID As ObjectId, ByVal NameID As String, ByVal ItemID As String, ByVal TextHeight As Double, ByVal ShowItemID As Boolean, ByVal Index As Integer)
        SetAccessoryItemID(SymbolID, NameID, ItemID, TextHeight, ShowItemID, Index)
    End Sub

    ''' <summary>The same for an envelope, whose accessory IDs are display texts AccessoryID1, AccessoryID2, ...</summary>
    Public Sub UpdateEnvelopeAccessoryID(ByVal SymbolID As ObjectId, ByVal NameID As String, ByVal ItemID As String, ByVal TextHeight As Double, ByVal ShowItemID As Boolean, ByVal Index As Integer)
        SetAccessoryItemID(SymbolID, NameID, ItemID, TextHeight, ShowItemID, Index)
    End Sub

    Private Sub SetAccessoryItemID(ByVal SymbolID As ObjectId, ByVal NameID As String, ByVal ItemID As String, ByVal TextHeight As Double, ByVal ShowItemID As Boolean, ByVal Index As Integer)
        ItemID = If(ItemID, String.Empty)
        EditEntity(SymbolID, Sub(tr, ent)
                                 Dim root As XElement = HyDrawXData.ReadXml(ent)
                                 If root Is Nothing Then Exit Sub
                                 Dim section As XElement = root.Element("Accessories")
                                 If section Is Nothing Then Exit Sub
                                 Dim accessories As List(Of XElement) = section.Elements("Accessory").ToList()
                                 Dim el As XElement = Nothing
                                 If Index >= 0 AndAlso Index < accessories.Count AndAlso HyDrawXData.Attr(accessories(Index), "NameID") = NameID Then
                                     el = accessories(Index)
                                 Else
                                     el = accessories.FirstOrDefault(Function(a) HyDrawXData.Attr(a, "NameID") = NameID)
                                     If el IsNot Nothing Then Index = accessories.IndexOf(el)
                                 End If
                                 If el Is Nothing Then Exit Sub
                                 el.SetAttributeValue("ItemID", ItemID)
                                 el.SetAttributeValue("ShowItemID", If(ShowItemID, Nothing, "False"))
                                 HyDrawXData.WriteXml(ent, root)
                                 Dim shown As String = If(ShowItemID, ItemID, String.Empty)
                                 Dim number As String = (Index + 1).ToString(CultureInfo.InvariantCulture)
                                 Dim attRef As AttributeReference = FindAttribute(tr, ent, HyDrawXData.AccessoryIDTag & number, OpenMode.ForWrite)
                                 If attRef IsNot Nothing Then
                                     attRef.TextString = shown
                                     If TextHeight > 0 Then attRef.Height = TextHeight
                                 End If
                                 Dim text As DBText = DisplayText(tr, root, "AccessoryID" & number, OpenMode.ForWrite)
                                 If text IsNot Nothing Then
                                     text.TextString = shown
                                     If TextHeight > 0 Then text.Height = TextHeight
                                 End If
                             End Sub)
    End Sub
#End Region

#Region "Display texts"
    ''' <summary>The handles (decimal handle values) of the display texts of an envelope or connection line.</summary>
    Public Function GetEnvDisplayTextHandles(ByVal oEntity As Entity) As Microsoft.VisualBasic.Collection
        Dim textHandles As New Microsoft.VisualBasic.Collection
        For Each entry As KeyValuePair(Of String, String) In HyDrawXData.DisplayTextHandles(HyDrawXData.ReadXml(oEntity))
            If entry.Value.Trim() <> String.Empty Then textHandles.Add(entry.Value.Trim())
        Next
        Return textHandles
    End Function

    ''' <summary>The handle of the envelope or line a display text belongs to (its HyDrawEnvText Owner), or empty.</summary>
    Public Function GetEnvHandleOfDisplayText(ByVal oText As DBText) As String
        Dim el As XElement = HyDrawXData.ReadDisplayTextXml(oText)
        If el Is Nothing OrElse el.Element("Owner") Is Nothing Then Return String.Empty
        Return el.Element("Owner").Value.Trim()
    End Function

    ''' <summary>Makes the text a display text of the owner with that handle, keeping its internal name.</summary>
    Public Sub AddXdataToDisplayText(ByVal oDocument As Document, ByVal acTrans As Transaction, ByVal oText As DBText, ByVal OwnerHandle As String)
        Dim el As XElement = HyDrawXData.ReadDisplayTextXml(oText)
        If el Is Nothing Then el = New XElement("DisplayText", New XElement("IntName", String.Empty))
        If el.Element("Owner") Is Nothing Then el.Add(New XElement("Owner"))
        el.Element("Owner").Value = If(OwnerHandle, String.Empty)
        HyDrawXData.SetXData(oText, HyDrawXData.StringToBuffer(el.ToString(SaveOptions.DisableFormatting), HyDrawXData.DisplayTextApp))
    End Sub

    ''' <summary>Records the handle of the display text showing InternalName in the owner's data.</summary>
    Public Sub AddEnvelopeDisplayTextHandle(ByVal oEntity As Entity, ByVal InternalName As String, ByVal TextHandle As String)
        If String.IsNullOrEmpty(InternalName) Then Exit Sub
        Dim root As XElement = HyDrawXData.ReadOrCreateXml(oEntity, DefaultRoot(oEntity))
        Dim el As XElement = root.Element("DisplayText")
        If el Is Nothing Then
            el = New XElement("DisplayText")
            root.Add(el)
        End If
        el.SetAttributeValue(System.Xml.XmlConvert.EncodeLocalName(InternalName), TextHandle)
        HyDrawXData.WriteXml(oEntity, root)
    End Sub

    ''' <summary>
    ''' Joins the envelopes and lines among the objects one command made (NewIDs) to the display
    ''' texts made with them. A copy's data still names its original's texts, and a copied text still
    ''' names the original as its owner: the copy takes the new text that carries the same data as
    ''' the text it names, and that text names the copy as its owner.
    ''' </summary>
    Public Sub JoinCopiedDisplayTexts(ByVal NewIDs As ObjectIdCollection)
        Using docLock As DocumentLock = LockDocument()
            Using tr As Transaction = Db.TransactionManager.StartTransaction()
                For Each id As ObjectId In NewIDs
                    Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead, True), Entity)
                    For Each entry As KeyValuePair(Of String, String) In HyDrawXData.DisplayTextHandles(HyDrawXData.ReadXml(ent))
                        Dim namedID As ObjectId = IdOfHandle(entry.Value)
                        Dim data As XElement = If(namedID.IsNull OrElse NewIDs.Contains(namedID), Nothing, HyDrawXData.ReadDisplayTextXml(tr.GetObject(namedID, OpenMode.ForRead, True)))
                        If data Is Nothing Then Continue For
                        For Each textID As ObjectId In NewIDs
                            Dim text As DBText = TryCast(tr.GetObject(textID, OpenMode.ForRead, True), DBText)
                            If text Is Nothing OrElse Not XNode.DeepEquals(HyDrawXData.ReadDisplayTextXml(text), data) Then Continue For
                            AddXdataToDisplayText(mDocument, tr, text, ent.Handle.Value.ToString(CultureInfo.InvariantCulture))
                            AddEnvelopeDisplayTextHandle(ent, System.Xml.XmlConvert.DecodeName(entry.Key), text.Handle.Value.ToString(CultureInfo.InvariantCulture))
                            Exit For
                        Next
                    Next
                Next
                tr.Commit()
            End Using
        End Using
    End Sub
#End Region

#Region "Balloons"
    ''' <summary>
    ''' Draws the balloon (circle or square) around the symbol's item ID, replacing the one it had,
    ''' and records the type in the symbol's BalloonType. None, or an empty item ID, leaves no
    ''' balloon. With OnlyIfDrawn a symbol that has no balloon yet is left alone.
    ''' </summary>
    Public Sub DrawBalloon(ByVal SymbolID As ObjectId, ByVal BalloonType As HyDrawCAD2020_Utility.Settings.EnumBalloonType, ByVal OnlyIfDrawn As Boolean)
        EditEntity(SymbolID, Sub(tr, ent)
                                 Dim old As List(Of Entity) = Balloons(tr, ent)
                                 If OnlyIfDrawn AndAlso old.Count = 0 Then Exit Sub
                                 For Each balloon As Entity In old
                                     balloon.UpgradeOpen()
                                     balloon.Erase()
                                 Next
                                 Dim root As XElement = HyDrawXData.ReadXml(ent)
                                 If root IsNot Nothing Then
                                     HyDrawXData.SetRole(root, "BalloonType", BalloonType.ToString())
                                     HyDrawXData.WriteXml(ent, root)
                                 End If
                                 If BalloonType = HyDrawCAD2020_Utility.Settings.EnumBalloonType.None Then Exit Sub
                                 Dim text As Entity = ItemIDText(tr, ent, OpenMode.ForRead)
                                 If text Is Nothing OrElse GetItemID(ent, tr) = String.Empty Then Exit Sub
                                 Dim ext As Extents3d = text.GeometricExtents
                                 Dim centre As New Point3d((ext.MinPoint.X + ext.MaxPoint.X) / 2, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2, 0)
                                 Dim width As Double = ext.MaxPoint.X - ext.MinPoint.X
                                 Dim height As Double = ext.MaxPoint.Y - ext.MinPoint.Y
                                 Dim margin As Double = Math.Max(height, 0.001) * 0.3
                                 Dim shape As Entity
                                 If BalloonType = HyDrawCAD2020_Utility.Settings.EnumBalloonType.Square Then
                                     Dim half As Double = Math.Max(width, height) / 2 + margin
                                     Dim square As New Polyline()
                                     square.AddVertexAt(0, New Point2d(centre.X - half, centre.Y - half), 0, 0, 0)
                                     square.AddVertexAt(1, New Point2d(centre.X + half, centre.Y - half), 0, 0, 0)
                                     square.AddVertexAt(2, New Point2d(centre.X + half, centre.Y + half), 0, 0, 0)
                                     square.AddVertexAt(3, New Point2d(centre.X - half, centre.Y + half), 0, 0, 0)
                                     square.Closed = True
                                     shape = square
                                 Else
                                     shape = New Circle(centre, Vector3d.ZAxis, Math.Sqrt(width * width + height * height) / 2 + margin)
                                 End If
                                 Dim space As BlockTableRecord = tr.GetObject(ent.OwnerId, OpenMode.ForWrite)
                                 space.AppendEntity(shape)
                                 tr.AddNewlyCreatedDBObject(shape, True)
                                 Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, HyDrawXData.BalloonApp))
                                 rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, ent.Handle.Value.ToString(CultureInfo.InvariantCulture)))
                                 HyDrawXData.SetXData(shape, rb)
                             End Sub)
    End Sub

    Public Sub DrawEnvelopeBalloon(ByVal SymbolID As ObjectId, ByVal BalloonType As HyDrawCAD2020_Utility.Settings.EnumBalloonType)
        DrawBalloon(SymbolID, BalloonType, False)
    End Sub

    ''' <summary>
    ''' Draws the symbol's balloon again with its recorded type, so it fits the item ID as it is now
    ''' (OnlyIfDrawn: only where one is drawn); EraseOnly removes it.
    ''' </summary>
    Public Sub ReDrawSymbolsBalloons(ByVal SymbolID As ObjectId, ByVal OnlyIfDrawn As Boolean, ByVal EraseOnly As Boolean)
        Dim balloonType As HyDrawCAD2020_Utility.Settings.EnumBalloonType = HyDrawCAD2020_Utility.Settings.EnumBalloonType.None
        If Not EraseOnly Then
            Dim root As XElement = WithEntity(SymbolID, Function(tr, ent) HyDrawXData.ReadXml(ent))
            Dim roleEl As XElement = If(root Is Nothing, Nothing, root.Element("BalloonType"))
            balloonType = HyDrawCAD2020_Utility.CUtility.GetBalloonTypeIndex(HyDrawXData.Attr(roleEl, "Value"))
        End If
        DrawBalloon(SymbolID, balloonType, OnlyIfDrawn)
    End Sub

    ''' <summary>The balloons drawn for the entity: entities of its space whose HyDrawBalloon xdata names its handle.</summary>
    Private Function Balloons(ByVal tr As Transaction, ByVal ent As Entity) As List(Of Entity)
        Dim result As New List(Of Entity)
        Dim owner As String = ent.Handle.Value.ToString(CultureInfo.InvariantCulture)
        Dim space As BlockTableRecord = tr.GetObject(ent.OwnerId, OpenMode.ForRead)
        For Each id As ObjectId In space
            If id.IsErased Then Continue For
            Dim candidate As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
            If candidate Is Nothing Then Continue For
            Dim rb As ResultBuffer = candidate.GetXDataForApplication(HyDrawXData.BalloonApp)
            If rb Is Nothing Then Continue For
            For Each tv As TypedValue In rb
                If tv.TypeCode = DxfCode.ExtendedDataAsciiString AndAlso CStr(tv.Value) = owner Then
                    result.Add(candidate)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function
#End Region

#Region "Helpers"
    Private Function WithEntity(Of T)(ByVal id As ObjectId, ByVal work As Func(Of Transaction, Entity, T)) As T
        If id.IsNull OrElse id.IsErased Then Return Nothing
        Using tr As Transaction = Db.TransactionManager.StartTransaction()
            Dim result As T = work(tr, CType(tr.GetObject(id, OpenMode.ForRead), Entity))
            tr.Commit()
            Return result
        End Using
    End Function

    Private Sub EditEntity(ByVal id As ObjectId, ByVal work As Action(Of Transaction, Entity))
        If id.IsNull OrElse id.IsErased Then Exit Sub
        Using docLock As DocumentLock = LockDocument()
            Using tr As Transaction = Db.TransactionManager.StartTransaction()
                work(tr, CType(tr.GetObject(id, OpenMode.ForRead), Entity))
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>The root kind an entity without data gets when something is saved on it.</summary>
    Private Function DefaultRoot(ByVal oEntity As Entity) As String
        If TypeOf oEntity Is Polyline Then Return HyDrawXData.EnvelopeRoot
        Return HyDrawXData.SymbolRoot
    End Function

    Private Function FindAttribute(ByVal tr As Transaction, ByVal ent As Entity, ByVal tag As String, ByVal mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As AttributeReference
        Dim br As BlockReference = TryCast(ent, BlockReference)
        If br Is Nothing Then Return Nothing
        For Each attID As ObjectId In br.AttributeCollection
            Dim attRef As AttributeReference = tr.GetObject(attID, OpenMode.ForRead)
            If String.Equals(attRef.Tag.Trim(), tag, StringComparison.OrdinalIgnoreCase) Then
                If mode = OpenMode.ForWrite Then attRef.UpgradeOpen()
                Return attRef
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The object of a decimal handle value as the data records it; Null when there is none.</summary>
    Private Function IdOfHandle(ByVal value As String) As ObjectId
        Dim handleValue As Long
        If Not Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, handleValue) Then Return ObjectId.Null
        Try
            Return Db.GetObjectId(False, New Handle(handleValue), 0)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Return ObjectId.Null
        End Try
    End Function

    ''' <summary>The display text recorded for an internal name, or Nothing.</summary>
    Private Function DisplayText(ByVal tr As Transaction, ByVal root As XElement, ByVal internalName As String, ByVal mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As DBText
        For Each entry As KeyValuePair(Of String, String) In HyDrawXData.DisplayTextHandles(root)
            If Not String.Equals(System.Xml.XmlConvert.DecodeName(entry.Key), internalName, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim id As ObjectId = IdOfHandle(entry.Value)
            If id.IsNull OrElse id.IsErased Then Return Nothing
            Dim text As DBText = TryCast(tr.GetObject(id, OpenMode.ForRead), DBText)
            If text IsNot Nothing AndAlso mode = OpenMode.ForWrite Then text.UpgradeOpen()
            Return text
        Next
        Return Nothing
    End Function

    ''' <summary>The text showing the item ID: a block's ITEM# attribute, or the ItemID display text.</summary>
    Private Function ItemIDText(ByVal tr As Transaction, ByVal ent As Entity, ByVal mode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As Entity
        Dim attRef As AttributeReference = FindAttribute(tr, ent, HyDrawXData.ItemIDTag, mode)
        If attRef IsNot Nothing Then Return attRef
        Return DisplayText(tr, HyDrawXData.ReadXml(ent), "ItemID", mode)
    End Function

    ''' <summary>The value shown under a name: ItemID, AccessoryIDn (the n-th accessory's ID) or a property's value; Nothing when there is none.</summary>
    Private Function ValueOf(ByVal root As XElement, ByVal name As String) As String
        If String.Equals(name, "ItemID", StringComparison.OrdinalIgnoreCase) Then Return HyDrawXData.Attr(root, "ItemID")
        Dim index As Integer = AccessoryIndex(name)
        If index >= 0 Then
            Dim section As XElement = root.Element("Accessories")
            If section Is Nothing Then Return String.Empty
            Dim el As XElement = section.Elements("Accessory").ElementAtOrDefault(index)
            If el Is Nothing OrElse Not HyDrawXData.IsTrue(HyDrawXData.Attr(el, "ShowItemID", "True")) Then Return String.Empty
            Return HyDrawXData.Attr(el, "ItemID")
        End If
        Dim prop As XElement = HyDrawXData.FindProperty(root, name)
        If prop Is Nothing Then Return Nothing
        Return HyDrawXData.Attr(prop, "Value")
    End Function

    Private Sub SetValue(ByVal root As XElement, ByVal name As String, ByVal value As String)
        If String.Equals(name, "ItemID", StringComparison.OrdinalIgnoreCase) Then
            root.SetAttributeValue("ItemID", value)
            Exit Sub
        End If
        Dim index As Integer = AccessoryIndex(name)
        If index >= 0 Then
            Dim section As XElement = root.Element("Accessories")
            Dim el As XElement = If(section Is Nothing, Nothing, section.Elements("Accessory").ElementAtOrDefault(index))
            If el IsNot Nothing Then el.SetAttributeValue("ItemID", value)
            Exit Sub
        End If
        Dim prop As XElement = HyDrawXData.FindProperty(root, name)
        If prop IsNot Nothing Then prop.SetAttributeValue("Value", value)
    End Sub

    ''' <summary>0 for AccessoryID1, 1 for AccessoryID2, ...; -1 for other names.</summary>
    Private Function AccessoryIndex(ByVal name As String) As Integer
        If Not name.StartsWith("ACCESSORYID", StringComparison.OrdinalIgnoreCase) Then Return -1
        Dim number As Integer
        If Integer.TryParse(name.Substring(11), NumberStyles.Integer, CultureInfo.InvariantCulture, number) AndAlso number > 0 Then Return number - 1
        Return -1
    End Function

    ''' <summary>Writes the value for the name into the display text recorded for it, if any.</summary>
    Private Sub ShowValue(ByVal tr As Transaction, ByVal ent As Entity, ByVal root As XElement, ByVal name As String)
        Dim value As String = ValueOf(root, name)
        If value Is Nothing Then Exit Sub
        Dim text As DBText = DisplayText(tr, root, name, OpenMode.ForWrite)
        If text IsNot Nothing AndAlso text.TextString <> value Then text.TextString = value
    End Sub
#End Region

End Class
