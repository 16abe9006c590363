Imports System.Globalization
Imports System.Text

''' <summary>
''' How the program keeps its data on the drawing's entities (README, "Data formats"): one XML
''' document per entity, stored as UTF-8 in binary chunks of at most 127 bytes under one registered
''' application name. Blocks (symbols, ports, sub-systems, connector blocks, envelope blocks) and
''' connection lines use VESTHyDraw; envelope polylines use VESTHyDrawEnv. The root element names the
''' kind: HyDrawSymbol, HyDrawEnvelope or HyDrawConnection. SymbolProperty and ConnectionProperties
''' read and write through these helpers.
''' </summary>
Public NotInheritable Class HyDrawXData

    Public Const SymbolApp As String = "VESTHyDraw"
    Public Const EnvelopeApp As String = "VESTHyDrawEnv"
    Public Const DisplayTextApp As String = "HyDrawEnvText"
    Public Const BalloonApp As String = "HyDrawBalloon"
    Public Const NetInfoApp As String = "HyDrawNetInfo"
    Public Const TerminatorApp As String = "HyDrawTerminator"
    Public Const JumpingReferenceApp As String = "HyDrawJumpingReference"

    Public Const SymbolRoot As String = "HyDrawSymbol"
    Public Const EnvelopeRoot As String = "HyDrawEnvelope"
    Public Const ConnectionRoot As String = "HyDrawConnection"

    ''' <summary>Tag of the attribute that shows a block symbol's item ID.</summary>
    Public Const ItemIDTag As String = "ITEM#"
    ''' <summary>Tags ACCESSORYID1, ACCESSORYID2, ... show the accessories' item IDs (display texts: AccessoryID1, ...).</summary>
    Public Const AccessoryIDTag As String = "ACCESSORYID"
    Public Const AssemblyIDTag As String = "ASSEMBLYID"

    Private Const ChunkSize As Integer = 127

    ''' <summary>The symbol-level property specs kept as elements of the same name under the root.</summary>
    Private Shared ReadOnly SymbolRoles As String() = {"AssemblyID", "FerruleID", "BalloonType", "SymbolType", "PhysicalConnection"}

    Private Sub New()
    End Sub

#Region "Buffers"
    ''' <summary>Joins the binary chunks (1004 in xdata, 310 in an Xrecord) of a buffer and decodes them as UTF-8.</summary>
    Public Shared Function ChunksToString(ByVal rb As ResultBuffer) As String
        If rb Is Nothing Then Return String.Empty
        Dim bytes As New List(Of Byte)
        For Each tv As TypedValue In rb
            If (tv.TypeCode = DxfCode.ExtendedDataBinaryChunk OrElse tv.TypeCode = 310) AndAlso TypeOf tv.Value Is Byte() Then
                bytes.AddRange(CType(tv.Value, Byte()))
            End If
        Next
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    ''' <summary>The string's UTF-8 bytes in chunks of at most 127 bytes with the given group code.</summary>
    Public Shared Function StringToChunks(ByVal text As String, ByVal groupCode As Integer) As List(Of TypedValue)
        Dim values As New List(Of TypedValue)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(text, String.Empty))
        Dim index As Integer = 0
        While index < bytes.Length
            Dim size As Integer = Math.Min(ChunkSize, bytes.Length - index)
            Dim chunk(size - 1) As Byte
            Array.Copy(bytes, index, chunk, 0, size)
            values.Add(New TypedValue(groupCode, chunk))
            index += size
        End While
        Return values
    End Function

    ''' <summary>An xdata buffer: 1001 application name, then the text in 1004 chunks.</summary>
    Public Shared Function StringToBuffer(ByVal text As String, ByVal appName As String) As ResultBuffer
        Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
        For Each tv As TypedValue In StringToChunks(text, 1004)
            rb.Add(tv)
        Next
        Return rb
    End Function

    Public Shared Function HasXData(ByVal obj As DBObject, ByVal appName As String) As Boolean
        If obj Is Nothing Then Return False
        Return obj.GetXDataForApplication(appName) IsNot Nothing
    End Function

    ''' <summary>Adds the application name to the drawing's RegApp table when it is not there yet.</summary>
    Public Shared Sub RegisterApp(ByVal db As Database, ByVal appName As String)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim table As RegAppTable = tr.GetObject(db.RegAppTableId, OpenMode.ForRead)
            If Not table.Has(appName) Then
                table.UpgradeOpen()
                Dim record As New RegAppTableRecord()
                record.Name = appName
                table.Add(record)
                tr.AddNewlyCreatedDBObject(record, True)
            End If
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Replaces the object's xdata of one application (registering it first).</summary>
    Public Shared Sub SetXData(ByVal obj As DBObject, ByVal rb As ResultBuffer)
        Dim appName As String = CStr(rb.AsArray()(0).Value)
        RegisterApp(obj.Database, appName)
        Dim upgraded As Boolean = False
        If Not obj.IsWriteEnabled Then
            obj.UpgradeOpen()
            upgraded = True
        End If
        obj.XData = rb
        If upgraded Then obj.DowngradeOpen()
    End Sub
#End Region

#Region "Entity XML"
    ''' <summary>The application the entity's HyDraw XML is kept under, or Nothing when it has none.</summary>
    Public Shared Function DataApp(ByVal obj As DBObject) As String
        If obj Is Nothing Then Return Nothing
        If HasXData(obj, SymbolApp) Then Return SymbolApp
        If HasXData(obj, EnvelopeApp) Then Return EnvelopeApp
        Return Nothing
    End Function

    ''' <summary>The entity's HyDraw XML root, or Nothing when it carries none or it does not parse.</summary>
    Public Shared Function ReadXml(ByVal obj As DBObject) As XElement
        Dim appName As String = DataApp(obj)
        If appName Is Nothing Then Return Nothing
        Dim text As String = ChunksToString(obj.GetXDataForApplication(appName))
        If text.Trim() = String.Empty Then Return Nothing
        Try
            Return XElement.Parse(text)
        Catch ex As System.Xml.XmlException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The root to edit: the entity's own, or a new one of the given kind for an entity that has
    ''' none yet.
    ''' </summary>
    Public Shared Function ReadOrCreateXml(ByVal obj As DBObject, ByVal newRootName As String) As XElement
        Dim root As XElement = ReadXml(obj)
        If root Is Nothing Then root = New XElement(newRootName)
        Return root
    End Function

    ''' <summary>
    ''' Writes the root back under the entity's application; an entity without one gets VESTHyDrawEnv
    ''' for an envelope polyline and VESTHyDraw otherwise.
    ''' </summary>
    Public Shared Sub WriteXml(ByVal obj As DBObject, ByVal root As XElement)
        Dim appName As String = DataApp(obj)
        If appName Is Nothing Then
            appName = If(TypeOf obj Is Polyline AndAlso root.Name.LocalName = EnvelopeRoot, EnvelopeApp, SymbolApp)
        End If
        SetXData(obj, StringToBuffer(root.ToString(SaveOptions.DisableFormatting), appName))
    End Sub
#End Region

#Region "Values"
    Public Shared Function Attr(ByVal el As XElement, ByVal name As String, Optional ByVal defaultValue As String = "") As String
        If el Is Nothing Then Return defaultValue
        Dim a As XAttribute = el.Attribute(name)
        If a Is Nothing Then Return defaultValue
        Return a.Value
    End Function

    ''' <summary>True for True, Yes or 1 (any case); anything else is False.</summary>
    Public Shared Function IsTrue(ByVal value As String) As Boolean
        If value Is Nothing Then Return False
        Select Case value.Trim().ToUpperInvariant()
            Case "TRUE", "YES", "1" : Return True
            Case Else : Return False
        End Select
    End Function

    Private Shared Function BoolAttr(ByVal el As XElement, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim a As XAttribute = el.Attribute(name)
        If a Is Nothing Then Return defaultValue
        Return IsTrue(a.Value)
    End Function

    Private Shared Function IntAttr(ByVal el As XElement, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim number As Integer
        If Integer.TryParse(Attr(el, name, String.Empty), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then Return number
        Return defaultValue
    End Function

    Private Shared Sub SetAttrIf(ByVal el As XElement, ByVal name As String, ByVal value As String, ByVal defaultValue As String)
        If value IsNot Nothing AndAlso value <> defaultValue Then el.SetAttributeValue(name, value)
    End Sub

    Private Shared Sub SetBoolIf(ByVal el As XElement, ByVal name As String, ByVal value As Boolean, ByVal defaultValue As Boolean)
        If value <> defaultValue Then el.SetAttributeValue(name, If(value, "True", "False"))
    End Sub
#End Region

#Region "Property specs"
    ''' <summary>
    ''' One property as an element: InternalName, Name and Value, plus only the settings that differ
    ''' from a new PropertySpec (Type, Unit, UnitCategory, SortKey, Displayable, Visible, ReadOnly,
    ''' ShowList, ExclusiveList, FromMasterList, Design, InitialValue, List with "|" between items).
    ''' </summary>
    Public Shared Function PropertyToXml(ByVal elementName As String, ByVal spec As HyDrawSystem.PropertySpec) As XElement
        Dim el As New XElement(elementName)
        el.SetAttributeValue("InternalName", spec.InternalName)
        el.SetAttributeValue("Name", spec.Name)
        el.SetAttributeValue("Value", If(spec.Value, String.Empty))
        If spec.Datatype <> HyDrawSystem.PropertySpec.EnumDataType.kText Then el.SetAttributeValue("Type", TypeName(spec.Datatype))
        SetAttrIf(el, "Unit", spec.PrimaryUnit, String.Empty)
        SetAttrIf(el, "UnitCategory", spec.UnitCategory.ToString(CultureInfo.InvariantCulture), "0")
        SetAttrIf(el, "SortKey", spec.SortKey.ToString(CultureInfo.InvariantCulture), "0")
        SetBoolIf(el, "Displayable", spec.Displayable, False)
        SetBoolIf(el, "Visible", spec.Visible, False)
        SetBoolIf(el, "ReadOnly", spec.IsReadonly, False)
        SetBoolIf(el, "ShowList", spec.ShowList, False)
        SetBoolIf(el, "ExclusiveList", spec.ExclusiveList, False)
        SetBoolIf(el, "FromMasterList", spec.ValueFromMasterList, False)
        SetBoolIf(el, "Design", spec.DesignProperty, False)
        If spec.InitalValue IsNot Nothing AndAlso spec.InitalValue <> If(spec.Value, String.Empty) Then el.SetAttributeValue("InitialValue", spec.InitalValue)
        If spec.SelectionList IsNot Nothing AndAlso spec.SelectionList.Length > 0 Then el.SetAttributeValue("List", String.Join("|", spec.SelectionList))
        Return el
    End Function

    ''' <summary>The property an element describes; a missing Name is the InternalName, a missing Value is empty.</summary>
    Public Shared Function XmlToProperty(ByVal el As XElement) As HyDrawSystem.PropertySpec
        Dim internalName As String = Attr(el, "InternalName", el.Name.LocalName)
        Dim spec As New HyDrawSystem.PropertySpec(internalName, Attr(el, "Name", internalName), Attr(el, "Value"))
        spec.InitalValue = Attr(el, "InitialValue", spec.Value)
        spec.PrimaryUnit = Attr(el, "Unit")
        spec.UnitCategory = IntAttr(el, "UnitCategory", 0)
        spec.SortKey = IntAttr(el, "SortKey", 0)
        spec.Displayable = BoolAttr(el, "Displayable", False)
        spec.Visible = BoolAttr(el, "Visible", False)
        spec.IsReadonly = BoolAttr(el, "ReadOnly", False)
        spec.ValueFromMasterList = BoolAttr(el, "FromMasterList", False)
        spec.DesignProperty = BoolAttr(el, "Design", False)
        If el.Attribute("List") IsNot Nothing Then spec.SelectionList = Attr(el, "List").Split("|"c)
        spec.ExclusiveList = BoolAttr(el, "ExclusiveList", False)
        ' The data type goes in after the list settings, since a Boolean type sets its own list;
        ' ShowList and ExclusiveList then get the stored value where it differs.
        spec.Datatype = ParseType(Attr(el, "Type"))
        Dim showList As Boolean = BoolAttr(el, "ShowList", False)
        If spec.ShowList <> showList Then spec.ShowList = showList
        Dim exclusive As Boolean = BoolAttr(el, "ExclusiveList", False)
        If spec.ExclusiveList <> exclusive Then spec.ExclusiveList = exclusive
        Return spec
    End Function

    Private Shared Function TypeName(ByVal dataType As HyDrawSystem.PropertySpec.EnumDataType) As String
        Select Case dataType
            Case HyDrawSystem.PropertySpec.EnumDataType.kNumber : Return "Number"
            Case HyDrawSystem.PropertySpec.EnumDataType.kCurrency : Return "Currency"
            Case HyDrawSystem.PropertySpec.EnumDataType.kBoolean : Return "Boolean"
            Case Else : Return "Text"
        End Select
    End Function

    Private Shared Function ParseType(ByVal text As String) As HyDrawSystem.PropertySpec.EnumDataType
        Select Case text.Trim().ToUpperInvariant()
            Case "NUMBER", "KNUMBER", "2" : Return HyDrawSystem.PropertySpec.EnumDataType.kNumber
            Case "CURRENCY", "KCURRENCY", "3" : Return HyDrawSystem.PropertySpec.EnumDataType.kCurrency
            Case "BOOLEAN", "KBOOLEAN", "4" : Return HyDrawSystem.PropertySpec.EnumDataType.kBoolean
            Case Else : Return HyDrawSystem.PropertySpec.EnumDataType.kText
        End Select
    End Function

    ''' <summary>A property section: one Property element per spec, in collection order.</summary>
    Public Shared Function PropertiesToXml(ByVal sectionName As String, ByVal props As HyDrawSystem.Properties) As XElement
        Dim el As New XElement(sectionName)
        If props Is Nothing Then Return el
        For Each spec As HyDrawSystem.PropertySpec In props
            el.Add(PropertyToXml("Property", spec))
        Next
        If TypeOf props Is HyDrawSystem.DesignData Then
            Dim note As String = CType(props, HyDrawSystem.DesignData).DesignNote
            If Not String.IsNullOrEmpty(note) Then el.SetAttributeValue("Note", note)
        End If
        Return el
    End Function

    ''' <summary>Replaces the collection's properties with those of the section (none when it is missing).</summary>
    Public Shared Sub XmlToProperties(ByVal section As XElement, ByVal props As HyDrawSystem.Properties)
        If props Is Nothing Then Exit Sub
        props.Clear()
        If section Is Nothing Then Exit Sub
        For Each el As XElement In section.Elements("Property")
            props.AddProperty(XmlToProperty(el))
        Next
        If TypeOf props Is HyDrawSystem.DesignData Then CType(props, HyDrawSystem.DesignData).DesignNote = Attr(section, "Note")
    End Sub

    ''' <summary>Replaces (or adds) one section of the root.</summary>
    Public Shared Sub SetSection(ByVal root As XElement, ByVal section As XElement)
        Dim old As XElement = root.Element(section.Name)
        If old Is Nothing Then
            root.Add(section)
        Else
            old.ReplaceWith(section)
        End If
    End Sub

    ''' <summary>The properties of one section as a collection of the given kind.</summary>
    Public Shared Function ReadSection(Of T As {HyDrawSystem.Properties, New})(ByVal root As XElement, ByVal sectionName As String) As T
        Dim props As New T()
        If root IsNot Nothing Then XmlToProperties(root.Element(sectionName), props)
        Return props
    End Function

    ''' <summary>
    ''' The property with that internal name in the InternalProperties, ModelData or DesignData
    ''' section (searched in that order), or Nothing.
    ''' </summary>
    Public Shared Function FindProperty(ByVal root As XElement, ByVal internalName As String) As XElement
        If root Is Nothing Then Return Nothing
        For Each sectionName As String In {"InternalProperties", "ModelData", "DesignData"}
            Dim section As XElement = root.Element(sectionName)
            If section Is Nothing Then Continue For
            For Each el As XElement In section.Elements("Property")
                If String.Equals(Attr(el, "InternalName"), internalName, StringComparison.OrdinalIgnoreCase) Then Return el
            Next
        Next
        Return Nothing
    End Function

    Public Shared Function InternalValue(ByVal root As XElement, ByVal internalName As String) As String
        Dim section As XElement = If(root Is Nothing, Nothing, root.Element("InternalProperties"))
        If section Is Nothing Then Return String.Empty
        For Each el As XElement In section.Elements("Property")
            If String.Equals(Attr(el, "InternalName"), internalName, StringComparison.OrdinalIgnoreCase) Then Return Attr(el, "Value")
        Next
        Return String.Empty
    End Function
#End Region

#Region "Accessories"
    Public Shared Function AccessoriesToXml(ByVal accessories As HyDrawSystem.Accessories) As XElement
        Dim el As New XElement("Accessories")
        If accessories Is Nothing Then Return el
        For i As Integer = 0 To accessories.Count - 1
            el.Add(AccessoryToXml(accessories(i)))
        Next
        Return el
    End Function

    Public Shared Function AccessoryToXml(ByVal acc As HyDrawSystem.Accessory) As XElement
        Dim el As New XElement("Accessory")
        el.SetAttributeValue("NameID", acc.NameID)
        el.SetAttributeValue("ItemID", If(acc.ItemID Is Nothing, String.Empty, acc.ItemID.Value))
        el.SetAttributeValue("Quantity", If(acc.Quantity Is Nothing, "1", acc.Quantity.Value))
        SetBoolIf(el, "ShowItemID", acc.ShowItemID, True)
        SetAttrIf(el, "ComponentType", acc.ComponentType, String.Empty)
        SetAttrIf(el, "Application", acc.Application, "Hydraulic")
        SetAttrIf(el, "ComponentCode", acc.ComponentCode, String.Empty)
        el.Add(PropertiesToXml("ModelData", acc.ModelData))
        Return el
    End Function

    Public Shared Function XmlToAccessory(ByVal el As XElement) As HyDrawSystem.Accessory
        Dim acc As New HyDrawSystem.Accessory()
        acc.NameID = Attr(el, "NameID")
        acc.ItemID.Value = Attr(el, "ItemID")
        acc.Quantity.Value = Attr(el, "Quantity", "1")
        acc.ShowItemID = BoolAttr(el, "ShowItemID", True)
        acc.ComponentType = Attr(el, "ComponentType")
        acc.Application = Attr(el, "Application", "Hydraulic")
        acc.ComponentCode = Attr(el, "ComponentCode")
        XmlToProperties(el.Element("ModelData"), acc.ModelData)
        Return acc
    End Function

    ''' <summary>Adds the accessories of an Accessories element to the collection, which is emptied first.</summary>
    Public Shared Sub XmlToAccessories(ByVal section As XElement, ByVal accessories As HyDrawSystem.Accessories)
        accessories.RemoveAll()
        If section Is Nothing Then Exit Sub
        For Each el As XElement In section.Elements("Accessory")
            accessories.Add(XmlToAccessory(el))
        Next
    End Sub
#End Region

#Region "Component"
    ''' <summary>
    ''' Fills a model object from an entity's root: symbol data, the three property sections,
    ''' accessories and display properties. ShapeID is the entity's handle value in decimal, the
    ''' key the model and the parts list look items up by; the item ID is passed in by the caller.
    ''' </summary>
    Public Shared Sub FillComponent(ByVal root As XElement, ByVal comp As HyDrawSystem.ComponentBase, ByVal entity As Entity, ByVal itemID As String)
        Dim sym As HyDrawSystem.Symbol = comp.Symbol
        sym.ShapeID = entity.Handle.Value.ToString(CultureInfo.InvariantCulture)
        sym.SymbolName = Attr(root, "SymbolName", If(TypeOf entity Is BlockReference, CType(entity, BlockReference).Name, String.Empty))
        If root IsNot Nothing AndAlso root.Attribute("ConnectionNet") IsNot Nothing Then sym.ConnectionNet = Attr(root, "ConnectionNet")
        sym.ItemID.Value = If(itemID, String.Empty)
        If root Is Nothing Then Exit Sub
        For Each role As String In SymbolRoles
            Dim el As XElement = root.Element(role)
            If el Is Nothing Then Continue For
            Dim spec As HyDrawSystem.PropertySpec = XmlToProperty(el)
            Select Case role
                Case "AssemblyID" : sym.AssemblyID = spec
                Case "FerruleID" : sym.FerruleID = spec
                Case "BalloonType" : sym.BalloonType = spec
                Case "SymbolType" : sym.SymbolType = spec
                Case "PhysicalConnection" : sym.PhysicalConnection = spec
            End Select
        Next
        Dim internalProps As New HyDrawSystem.InternalProps()
        XmlToProperties(root.Element("InternalProperties"), internalProps)
        comp.InternalProperties = internalProps
        XmlToProperties(root.Element("ModelData"), comp.ModelData)
        XmlToProperties(root.Element("DesignData"), comp.DesignData)
        XmlToAccessories(root.Element("Accessories"), comp.Accessories)
        Dim display As New HyDrawSystem.DisplayProperties()
        Dim displaySection As XElement = root.Element("DisplayProperties")
        If displaySection IsNot Nothing Then
            For Each el As XElement In displaySection.Elements("DisplayProperty")
                Dim internalName As String = Attr(el, "InternalName")
                Dim dp As New HyDrawSystem.DisplayPropertySpec(internalName, Attr(el, "Name", internalName), IsTrue(Attr(el, "Visible", "True")) OrElse Attr(el, "Visible").Equals("Show", StringComparison.OrdinalIgnoreCase))
                dp.IsDesignProperty = IsTrue(Attr(el, "Design"))
                display.Add(dp)
            Next
        End If
        sym.DisplayProperties = display
    End Sub

    ''' <summary>The symbol-level spec of a role ("AssemblyID", "BalloonType", ...) as its element.</summary>
    Public Shared Sub SetRole(ByVal root As XElement, ByVal role As String, ByVal value As String)
        Dim el As XElement = root.Element(role)
        If el Is Nothing Then
            el = PropertyToXml(role, New HyDrawSystem.PropertySpec(role, role, value))
            root.Add(el)
        Else
            el.SetAttributeValue("Value", value)
        End If
    End Sub
#End Region

#Region "Display texts"
    ''' <summary>The handles (decimal) of the entity's display texts, keyed by internal name.</summary>
    Public Shared Function DisplayTextHandles(ByVal root As XElement) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim el As XElement = If(root Is Nothing, Nothing, root.Element("DisplayText"))
        If el Is Nothing Then Return result
        For Each a As XAttribute In el.Attributes()
            result.Add(New KeyValuePair(Of String, String)(a.Name.LocalName, a.Value))
        Next
        Return result
    End Function

    ''' <summary>The XML a display text carries under HyDrawEnvText: its internal name and its owner's handle.</summary>
    Public Shared Function ReadDisplayTextXml(ByVal text As DBObject) As XElement
        Dim s As String = ChunksToString(text.GetXDataForApplication(DisplayTextApp))
        If s.Trim() = String.Empty Then Return Nothing
        Try
            Return XElement.Parse(s)
        Catch ex As System.Xml.XmlException
            Return Nothing
        End Try
    End Function
#End Region

End Class
