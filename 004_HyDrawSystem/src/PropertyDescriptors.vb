Imports VEstDBModel
Imports System.ComponentModel
Imports HySettings
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Text
Imports VestLocalization
Imports System.Runtime.InteropServices
#Region "PropertyDescriptorS"


#Region "Balloons"
''' <summary>
''' Drop-down style editor. The grid shows an arrow button for the property, but EditValue is not
''' overridden, so the base UITypeEditor returns the value unchanged when it is used.
''' </summary>
Class BalloonTypeEditor
    Inherits UITypeEditor


    Private service As IWindowsFormsEditorService

    Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

        Return UITypeEditorEditStyle.DropDown

    End Function

End Class

#End Region

#Region "Accessory"

''' <summary>
''' Exposes one accessory of a collection as a grid row. The row's value is the accessory object
''' itself, and accessoryIndex is its zero-based position, which feeds both the internal name and
''' the fallback caption.
''' </summary>
Friend Class AccessoryDescriptor
    Inherits System.ComponentModel.PropertyDescriptor


    Dim varAccessory As Accessory = Nothing
    Dim accessoryIndex As Integer = 0
    Private oResManager As ResManager
    ''' <summary>
    ''' The accessory must not be Nothing, because its ItemID is read while the base descriptor is
    ''' built. The base name "#" plus ItemID is masked by the Name override, which uses the index
    ''' instead.
    ''' </summary>
    Public Sub New(ByRef PropAccessory As Accessory, ByVal Index As Integer, ByVal attrs As System.Attribute())
        MyBase.New("#" & PropAccessory.ItemID.Value, attrs)
        varAccessory = PropAccessory
        accessoryIndex = Index
        oResManager = New ResManager
    End Sub
    Public Sub New(ByRef PropAccessory As Accessory, ByVal Index As Integer)
        MyBase.New("#" & PropAccessory.ItemID.Value, Nothing)
        varAccessory = PropAccessory
        accessoryIndex = Index
        oResManager = New ResManager
    End Sub
    ''' <summary>
    ''' Rebuilt on every read from the attribute array handed to the constructor, so the grid always
    ''' sees the attributes fixed at construction.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property
    ''' <summary>
    ''' Reports True while ResetValue does nothing, so a reset from the grid leaves the accessory as
    ''' it is.
    ''' </summary>
    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function
    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varAccessory.GetType()
        End Get
    End Property
    ''' <summary>
    ''' Example: with an empty ItemID and index 2, the caption is the localized "Accessory" text
    ''' followed by " [3]", because the index is shown one-based. A non-empty ItemID is shown as is.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            If varAccessory.ItemID.Value <> String.Empty Then
                Return varAccessory.ItemID.Value
            Else
                Return oResManager.GetString("Accessory") & " [" & (accessoryIndex + 1).ToString & "]"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oResManager.GetString("EditAccessory"))
            Return strbuilder.ToString
        End Get
    End Property
    ''' <summary>
    ''' Ignores the component, so the grid always gets the accessory captured at construction.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return varAccessory
    End Function
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Zero-based, so index 2 gives "#2" while the caption reads "[3]".
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "#" & accessoryIndex.ToString
        End Get
    End Property
    ''' <summary>
    ''' Runtime type of the accessory, which decides the converter and editor the grid looks up for
    ''' this row.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varAccessory.GetType()
        End Get
    End Property
    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub
    ''' <summary>
    ''' GetValue returns the stored accessory, so both sides of the comparison are that same object
    ''' and the result rests on the accessory's Equals.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Dim value As Object = GetValue(component)
        If varAccessory Is Nothing And value Is Nothing Then
            Return False
        Else
            Return Not value.Equals(varAccessory)
        End If
    End Function
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        If value IsNot Nothing Then
            varAccessory = CType(value, Accessory)
        End If
    End Sub
End Class

#End Region



''' <summary>
''' Presents a whole accessories collection as one grid row under a localized caption. The
''' collection is only shown, never replaced: SetValue does nothing and ShouldSerializeValue is
''' always False.
''' </summary>
Friend Class AccessoriesColDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim propAccessories As Accessories = Nothing
    Private oResManager As ResManager

    ''' <summary>
    ''' The collection must not be Nothing, because its ToString supplies the base descriptor name
    ''' and later the Name.
    ''' </summary>
    Public Sub New(ByRef propAccessoryCol As Accessories, ByVal attrs As System.Attribute())

        MyBase.New(propAccessoryCol.ToString(), attrs)
        propAccessories = propAccessoryCol
        oResManager = New ResManager
    End Sub

    Public Sub New(ByRef propAccessoryCol As Accessories)

        MyBase.New(propAccessoryCol.ToString(), Nothing)
        propAccessories = propAccessoryCol
        oResManager = New ResManager
    End Sub


    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return Me.propAccessories.GetType()
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oResManager.GetString("Accessories") '"Accessories"
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oResManager.GetString("EditAccessories"))
            Return strbuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' Late-bound: reads a member named accessories from whatever component the grid passes, so
    ''' that component's type must expose it. The field captured at construction is not used here.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return component.accessories
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return propAccessories.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Falls back to String when no collection is held, so the grid still has a type to look up a
    ''' converter and editor for.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            If (propAccessories IsNot Nothing) Then
                Return propAccessories.GetType()
            Else
                Return GetType([String])
            End If
        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    ''' <summary>
    ''' Always False, so the grid never marks this row as changed from its default.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
    End Sub
End Class


''' <summary>
''' Binds a DisplayPropertySpec's Visible value to a grid row, so the user chooses how one property
''' is displayed in the drawing. Reads come straight from Visible, and writes are converted to
''' DisplayState.
''' </summary>
Friend Class DisplyPropertySpecDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim PropDisplyPropertySpec As DisplayPropertySpec = Nothing
    Private oresmanager As ResManager


    ''' <summary>
    ''' The spec must not be Nothing, because its ToString names the base descriptor.
    ''' </summary>
    Public Sub New(ByVal DPropSpec As DisplayPropertySpec, ByVal attrs As System.Attribute())

        MyBase.New(DPropSpec.ToString(), attrs)
        PropDisplyPropertySpec = DPropSpec
        oresmanager = New ResManager
    End Sub

    Public Sub New(ByVal DPropSpec As DisplayPropertySpec)

        MyBase.New(DPropSpec.ToString(), Nothing)
        PropDisplyPropertySpec = DPropSpec
        oresmanager = New ResManager
    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' False, so the grid offers no reset for this row even though ShouldSerializeValue can report
    ''' a change.
    ''' </summary>
    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return PropDisplyPropertySpec.GetType()

        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return PropDisplyPropertySpec.DispalyName

        End Get
    End Property

    ''' <summary>
    ''' Example: for a spec whose DispalyName is Length, the text is the localized "SetTheDisplayOf"
    ''' string, a space, Length, a space, then the localized "InTheDrawing" string.
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oresmanager.GetString("SetTheDisplayOf") & " ")
            strbuilder.Append(PropDisplyPropertySpec.DispalyName)
            strbuilder.Append(" " & oresmanager.GetString("InTheDrawing"))
            Return strbuilder.ToString

        End Get
    End Property

    ''' <summary>
    ''' Reads the spec directly; the component argument plays no part.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return PropDisplyPropertySpec.Visible

    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return PropDisplyPropertySpec.ToString()

        End Get
    End Property

    ''' <summary>
    ''' The runtime type of the current Visible value decides the converter and editor the grid
    ''' uses, so Visible must hold a value here.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return PropDisplyPropertySpec.Visible.GetType()

        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    ''' <summary>
    ''' Marks the row as changed when Visible differs from InitalValue. A Nothing spec counts as
    ''' unchanged.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        If PropDisplyPropertySpec Is Nothing Then
            Return False
        Else
            Return Not PropDisplyPropertySpec.Visible.Equals(PropDisplyPropertySpec.InitalValue)

        End If

    End Function

    ''' <summary>
    ''' CType throws if the grid hands back a value that cannot convert to DisplayState.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        PropDisplyPropertySpec.Visible = CType(value, DisplayState)

    End Sub
End Class
''' <summary>
''' Binds one orifice's OrificeValue to a grid row captioned with the orifice id. The grid reads and
''' writes the value as a string.
''' </summary>
Friend Class OrificeDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim PropOrifice As Orifice = Nothing
    Private oresManager As ResManager

    Public Sub New(ByVal Orf As Orifice, ByVal attrs As System.Attribute())

        MyBase.New(Orf.ToString(), attrs)
        PropOrifice = Orf
        oresManager = New ResManager
    End Sub

    Public Sub New(ByVal Orf As Orifice)

        MyBase.New(Orf.ToString(), Nothing)
        PropOrifice = Orf
        oresManager = New ResManager
    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return PropOrifice.GetType()
        End Get
    End Property

    ''' <summary>
    ''' Example: an orifice with id A2 shows as the localized "Orifice" text followed by " : A2".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oresManager.GetString("Orifice") & " : " & PropOrifice.OrificeID

        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder

            strbuilder.Append(oresManager.GetString("SetTheOrificesSize"))
            Return strbuilder.ToString

        End Get
    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return PropOrifice.OrificeValue

    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return PropOrifice.ToString

        End Get
    End Property

    ''' <summary>
    ''' Type of the current OrificeValue, so OrificeValue must hold a value when the grid asks.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return PropOrifice.OrificeValue.GetType()

        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    ''' <summary>
    ''' Always False, so edited orifice sizes are never marked as changed from a default.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False

    End Function

    ''' <summary>
    ''' Writes through to the orifice object captured at construction, so every holder of that
    ''' instance sees the new size.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        PropOrifice.OrificeValue = CType(value, String)
    End Sub
End Class

''' <summary>
''' Shows the display-property collection as one grid row. It hands the collection itself to the
''' grid and ignores writes.
''' </summary>
Friend Class DisplayPropertiesColDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim DispPropCol As DisplayProperties = Nothing
    Private oResManager As ResManager
    Public Sub New(ByVal DispPropCol As DisplayProperties, ByVal attrs As System.Attribute())

        MyBase.New(DispPropCol.ToString(), attrs)
        Me.DispPropCol = DispPropCol
        oResManager = New ResManager
    End Sub
    Public Sub New(ByVal DispPropCol As DisplayProperties)

        MyBase.New(DispPropCol.ToString(), Nothing)
        Me.DispPropCol = DispPropCol
        oResManager = New ResManager
    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reports True while ResetValue does nothing, so a reset leaves the collection unchanged.
    ''' </summary>
    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True

    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return DispPropCol.GetType

        End Get

    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oResManager.GetString("DisplaySetting") '"Display Setting"

        End Get

    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oResManager.GetString("PropertiesDisplayedInTheDrawng")) 'Properties Displayed in the Drawing
            Return strbuilder.ToString
        End Get

    End Property

    ''' <summary>
    ''' The stored collection is returned whatever component the grid passes.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return DispPropCol

    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return Me.DispPropCol.ToString()

        End Get

    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return Me.DispPropCol.GetType()

        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False

    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

    End Sub

End Class
''' <summary>
''' Same pattern for orifices: one row whose value is the collection, writes ignored, never marked
''' as changed. Only the constructor that takes an attribute array exists here.
''' </summary>
Friend Class OrificesColDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim OrificeColl As Orifices = Nothing
    Private oresManager As ResManager
    ''' <summary>
    ''' The collection must not be Nothing, because its ToString names the base descriptor.
    ''' </summary>
    Public Sub New(ByVal OrificeCollection As Orifices, ByVal attrs As System.Attribute())
        MyBase.New(OrificeCollection.ToString, attrs)
        OrificeColl = OrificeCollection
        oresManager = New ResManager
    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True

    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return OrificeColl.GetType

        End Get

    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oresManager.GetString("Orifices") '"Orifices"
        End Get

    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder

            strbuilder.Append(oresManager.GetString("EditOrificesInTheSymbol"))
            Return strbuilder.ToString
        End Get

    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return OrificeColl

    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get

    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return OrificeColl.ToString

        End Get

    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return OrificeColl.GetType

        End Get

    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)

    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False

    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

    End Sub
End Class

''' <summary>
''' Binds a PropertySpec's Value to a grid row. The row's Name is the spec's InternalName while the
''' caption is its Name, and PropSpecEdiValueFromMasterLstEditor finds the spec again through that
''' Name.
''' </summary>
Friend Class PropertySpecDescriptor
    Inherits System.ComponentModel.PropertyDescriptor
    Dim Prop As PropertySpec = Nothing
    Private oResManager As ResManager

    ''' <summary>
    ''' The spec must not be Nothing, because its Name seeds the base descriptor.
    ''' </summary>
    Public Sub New(ByRef Item As PropertySpec, ByVal attrs As System.Attribute())

        MyBase.New(Item.Name, attrs)
        Prop = Item
        oResManager = New ResManager
    End Sub

    Public Sub New(ByRef Item As PropertySpec)

        MyBase.New(Item.Name, Nothing)
        Prop = Item
        oResManager = New ResManager
    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True

    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return Prop.GetType()

        End Get

    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return Prop.Name

        End Get

    End Property

    ''' <summary>
    ''' Example: for a spec named Material, the text is a leading space, the localized "Set",
    ''' Material, then the localized "OfTheSelectedItem".
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
        Get
            Dim P = Prop
            Dim strbuilder As New System.Text.StringBuilder

            strbuilder.Append(" " & oResManager.GetString("Set") & " " & P.Name & " " & oResManager.GetString("OfTheSelectedItem"))
            Return strbuilder.ToString

        End Get

    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return Prop.Value

    End Function

    ''' <summary>
    ''' Follows the spec's own IsReadonly flag, so single item properties can be locked while others
    ''' stay editable.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return Prop.IsReadonly

        End Get

    End Property

    ''' <summary>
    ''' This value, not the caption, is the key the master-list editor uses to look the spec up on
    ''' the grid's selected object.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return Prop.InternalName

        End Get

    End Property

    ''' <summary>
    ''' Returns the PropertySpec type rather than the type of Value, so the grid chooses its
    ''' converter and editor by the spec's class.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return Prop.GetType()

        End Get
    End Property

    ''' <summary>
    ''' Values picked from a master list reset to an empty string; all others go back to
    ''' InitalValue. Example: a free-text spec with InitalValue 10 and Value 12 resets to 10.
    ''' </summary>
    Public Overrides Sub ResetValue(ByVal component As Object)

        If Prop.ValueFromMasterList = False Then
            Prop.Value = Prop.InitalValue
        Else
            Prop.Value = String.Empty
        End If

    End Sub

    ''' <summary>
    ''' A Nothing value counts as unchanged. Otherwise any difference from InitalValue marks the row
    ''' as modified.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        If Prop.Value Is Nothing Then
            Return False
        Else
            Return Not Prop.Value.Equals(Prop.InitalValue)
        End If

    End Function

    ''' <summary>
    ''' Converted with CType to String, so the spec stores text whatever type the grid passes.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        Prop.Value = CType(value, String)
    End Sub
End Class

''' <summary>
''' Shows the linked-data object as a read-only row captioned with the localized LinkedData text.
''' The object itself is the value, and writes are ignored.
''' </summary>
Friend Class LinkedDataDescriptor

    Inherits System.ComponentModel.PropertyDescriptor

    Dim varLinkedData As LinkedData = Nothing
    Private oResManager As ResManager
    Public Sub New(ByRef PropLinkedData As LinkedData, ByVal attrs As System.Attribute())

        MyBase.New(PropLinkedData.ToString(), attrs)
        varLinkedData = PropLinkedData
        oResManager = New ResManager
    End Sub

    Public Sub New(ByRef PropLinkedData As LinkedData)

        MyBase.New(PropLinkedData.ToString(), Nothing)
        varLinkedData = PropLinkedData
        oResManager = New ResManager
    End Sub


    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection()
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type


        Get
            Return varLinkedData.GetType()

        End Get

    End Property

    ''' <summary>
    ''' The trailing space is part of the caption.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oResManager.GetString("LinkedData") & " " '"Linked Data"

        End Get

    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oResManager.GetString("TheDocumentsAndCadModelsLinkedToTheModel"))

            Return strbuilder.ToString
        End Get

    End Property

    ''' <summary>
    ''' The captured object is returned for every component.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return (varLinkedData)

    End Function

    ''' <summary>
    ''' Read-only, so the grid does not let the user type over the linked data.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True

        End Get

    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varLinkedData.ToString

        End Get

    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varLinkedData.GetType()

        End Get

    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)


    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False

    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

    End Sub

End Class


''' <summary>
''' Shows a linked-documents collection as one row. The caption comes from the DocsType string given
''' by the caller, so several collections can appear under different headings.
''' </summary>
Friend Class LinkedDocsColDescriptor
    Inherits System.ComponentModel.PropertyDescriptor

    Dim LinkedDocsCol As LinkedDocuments = Nothing
    ''' <summary>
    ''' Caption text, shown exactly as passed and not looked up in the resources.
    ''' </summary>
    Dim strDocsType As String

    Private oresManager As ResManager

    ''' <summary>
    ''' The collection must not be Nothing, because its ToString names the base descriptor.
    ''' </summary>
    Public Sub New(ByRef LinkedDocs As LinkedDocuments, ByVal DocsType As String, ByVal attrs As System.Attribute())

        MyBase.New(LinkedDocs.ToString(), attrs)
        LinkedDocsCol = LinkedDocs
        strDocsType = DocsType
        oresManager = New ResManager

    End Sub

    Public Sub New(ByRef LinkedDocs As LinkedDocuments, ByVal DocsType As String)

        MyBase.New(LinkedDocs.ToString(), Nothing)
        LinkedDocsCol = LinkedDocs
        strDocsType = DocsType
        oresManager = New ResManager

    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return LinkedDocsCol.GetType()
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return strDocsType
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oresManager.GetString("HelpContents")) '"Help Contents"
            Return strbuilder.ToString
        End Get
    End Property

    ''' <summary>
    ''' The captured collection is returned; SetValue never replaces it.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return LinkedDocsCol
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return LinkedDocsCol.ToString
        End Get
    End Property

    ''' <summary>
    ''' Falls back to String when no collection is held, giving the grid a type to work with.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            If LinkedDocsCol IsNot Nothing Then
                Return LinkedDocsCol.GetType()
            Else
                Return GetType(String)
            End If
        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

    End Sub

End Class

''' <summary>
''' Shows one linked document as a read-only row captioned with its own Description. The document
''' object is the value, and writes are ignored.
''' </summary>
Friend Class LinkedDocumentDescriptor
    Inherits System.ComponentModel.PropertyDescriptor

    Dim LinkedDoc As LinkedDocument = Nothing
    Private oResManager As ResManager

    ''' <summary>
    ''' The document must not be Nothing, because its ToString names the base descriptor.
    ''' </summary>
    Public Sub New(ByRef LinkedDoc As LinkedDocument, ByVal attrs As System.Attribute())

        MyBase.New(LinkedDoc.ToString(), attrs)
        Me.LinkedDoc = LinkedDoc
        oResManager = New ResManager

    End Sub

    Public Sub New(ByRef LinkedDoc As LinkedDocument)

        MyBase.New(LinkedDoc.ToString(), Nothing)
        Me.LinkedDoc = LinkedDoc
        oResManager = New ResManager

    End Sub

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            Return CreateAttributeCollection
        End Get
    End Property

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return LinkedDoc.GetType()
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return LinkedDoc.Description
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strbuilder As New System.Text.StringBuilder
            strbuilder.Append(oResManager.GetString("HelpContents")) '"Help Contents"
            Return strbuilder.ToString

        End Get
    End Property

    ''' <summary>
    ''' The captured document is returned for every component, which is the value LinkedDocEditor
    ''' receives.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return LinkedDoc
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return LinkedDoc.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return LinkedDoc.GetType()
        End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
    End Sub

End Class

#Region "Editors"
''' <summary>
''' Edit style None, so the grid shows no button or drop-down for properties using this editor.
''' </summary>
Friend Class BlockEditorButtons
    Inherits System.Drawing.Design.UITypeEditor
    Private service As IWindowsFormsEditorService

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle

        Return UITypeEditorEditStyle.None

    End Function

End Class
''' <summary>
''' Modal editor for values chosen from a master list. It finds the PropertySpec behind the edited
''' row, asks the spec to raise its master-list event, and returns whatever Value the spec holds
''' afterwards.
''' </summary>
Friend Class PropSpecEdiValueFromMasterLstEditor
    Inherits System.Drawing.Design.UITypeEditor

    Private service As IWindowsFormsEditorService

    Public Overrides Function EditValue(ByVal _
            context As ITypeDescriptorContext, ByVal provider As _
            System.IServiceProvider, ByVal value As Object) As Object

        Dim Prop As PropertySpec

        ' Without a context, a selected object and a provider, the editor falls through to the
        ' final line and returns an empty string, which becomes the property's value.
        If Not context Is Nothing And Not context.Instance Is Nothing And Not provider Is Nothing Then
            service = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), _
                IWindowsFormsEditorService)
            If Not service Is Nothing Then

                ' Late-bound indexer on the selected object, keyed by the descriptor's Name. With
                ' PropertySpecDescriptor that Name is the spec's InternalName, so the selected
                ' object must expose an indexer over those names.
                Prop = CType(context.Instance.Item(context.PropertyDescriptor.Name), PropertySpec)
                If Prop IsNot Nothing Then
                    ' Value is read only after this call returns, so any change the event's
                    ' handlers make to the spec becomes the value given back to the grid.
                    Prop.InvokeEditValueFromMasterListEvent()

                    Return Prop.Value
                End If
                ' No spec was found under that name, so an empty string goes back to the grid as
                ' the new value.
                Return String.Empty
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Modal style makes the grid show an ellipsis button that calls EditValue.
    ''' </summary>
    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

        Return UITypeEditorEditStyle.Modal

    End Function


End Class

''' <summary>
''' Modal editor for a linked document. Clicking its button opens the matching file with the default
''' application and returns the file name, leaving the row's value as it was.
''' </summary>
Friend Class LinkedDocEditor
    Inherits UITypeEditor

    Private service As IWindowsFormsEditorService

    Public Overloads Overrides Function EditValue _
    (ByVal context As ITypeDescriptorContext, _
    ByVal provider As IServiceProvider, ByVal value As Object) As Object

        If Not context Is Nothing And Not context.Instance Is Nothing And Not provider Is Nothing Then
            service = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If Not service Is Nothing Then
                Dim strPath As String = String.Empty
                ' The selected object must be a LinkedDocuments collection, or DirectCast throws.
                Dim LinkedDocs As LinkedDocuments = DirectCast(context.Instance, LinkedDocuments)
                ' Matches by FileName and does not stop at the first hit, so when two entries
                ' share a name the last one's FullFileName is opened.
                For i As Integer = 0 To LinkedDocs.Count - 1
                    ' value is late-bound here: whatever the grid passes must expose FileName.
                    If LinkedDocs(i).FileName = value.FileName Then
                        strPath = LinkedDocs(i).FullFileName
                    End If
                Next
                ' With no matching entry nothing is opened, but the file name is still returned.
                If strPath <> String.Empty Then
                    Try
                        ' Process.Start with a file path opens it with the application Windows
                        ' associates with its type. Failures such as a missing file or no
                        ' association appear in a message box titled HyDraw instead of reaching
                        ' the grid.
                        Process.Start(strPath)
                    Catch ex As Exception
                        MsgBox(ex.Message, , "HyDraw")
                    End Try
                End If
                ' The grid receives the file name as the edited value.
                Return value.FileName
            End If

        End If
        ' Nothing is returned when the context, the selection, the provider or the editor service
        ' is missing.
        Return Nothing

    End Function

    Public Overloads Overrides Function GetEditStyle _
        (ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle

        Return UITypeEditorEditStyle.Modal

    End Function

End Class


#End Region

#End Region
