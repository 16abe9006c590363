Imports VestLocalization
Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' Gathers miscellaneous hydraulic components into one list, relays each change a component reports
''' as an event of the collection, and describes both the list and each component to a property
''' grid. Add and the indexer setter subscribe the collection to nine component events before the
''' item is stored. Each private handler copies the incoming arguments into a new argument object,
''' records which component raised it, and re-raises it under the collection's own event with the
''' collection as sender. Lookup and removal scan the list for the first item whose symbol ShapeID
''' matches. The collection's GetProperties yields one grid entry per stored item, while
''' MiscComponent's yields entries for its symbol, design data, model data, accessories and linked
''' documents, leaving out the optional ones that are absent.
''' </summary>
Public Class MiscComponents
    Inherits CollectionBase
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Collection-level counterparts of the MiscComponent events; listeners receive the collection
    ''' as sender and the component that changed in ObjectChanged, so one subscription here covers
    ''' every stored item.
    ''' </summary>
    Public Event FerruleIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ItemIDChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event BalloonTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event SymbolTypeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event DesignDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    Public Event ModelDataValeChanged(sender As Object, e As ObjectPropertyChangedEventArgs)
    ''' <summary>
    ''' Display-state and accessory changes carry their own argument types, so they are relayed
    ''' through ObjectDiaplayStateChangedEventArgs and ObjectAccesryChangedEventArgs instead of the
    ''' shared property-change type.
    ''' </summary>
    Public Event DisplayStateChanged(sender As Object, e As ObjectDiaplayStateChangedEventArgs)
    Public Event AccesryItemIDChanged(sender As Object, e As ObjectAccesryChangedEventArgs)
    Public Event AccesryModelDataChanged(sender As Object, e As ObjectAccesryChangedEventArgs)

    ''' <summary>
    ''' Subscribes before storing, so any change the item raises once it is listed is already
    ''' relayed; adding the same instance twice attaches every handler twice, and each of its
    ''' changes is then relayed twice.
    ''' </summary>
    Public Sub Add(Item As MiscComponent)
        AddHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        AddHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        AddHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        AddHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        AddHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        AddHandler Item.FerruleIDChanged, AddressOf HandleFerruleIDChanged
        AddHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        AddHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        AddHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged

        ' A Nothing item fails at the first AddHandler above, before anything is stored.
        List.Add(Item)
    End Sub

    ''' <summary>
    ''' Reading casts the stored Object back to MiscComponent; an index outside 0 to Count - 1
    ''' throws from the underlying list.
    ''' </summary>
    Default Public Property Item(index As Integer) As MiscComponent
        Get
            Return DirectCast(List.Item(index), MiscComponent)
        End Get

        Set(value As MiscComponent)
            DetachHandlers(DirectCast(List.Item(index), MiscComponent))
            ' The incoming component gets the same nine subscriptions as in Add, so a replaced
            ' slot keeps relaying changes.
            AddHandler value.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
            AddHandler value.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
            AddHandler value.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
            AddHandler value.DisplayStateChanged, AddressOf HandleDisplayStateChanged
            AddHandler value.ItemIDChanged, AddressOf HandleItemIDChanged
            AddHandler value.FerruleIDChanged, AddressOf HandleFerruleIDChanged
            AddHandler value.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
            AddHandler value.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
            AddHandler value.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged


            List.Item(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Item is typed Object, so Symbol.ShapeID is resolved by late binding at run time; the first
    ''' match in list order wins, and Nothing means no component carries that ID.
    ''' </summary>
    Public ReadOnly Property ItembyNameID(SymbolNameID As String) As MiscComponent
        Get
            For Each Item As Object In List
                If Item.Symbol.ShapeID = SymbolNameID Then
                    Return DirectCast(Item, MiscComponent)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Only the first component whose ShapeID matches is removed; later components with the same ID
    ''' stay, and an unmatched ID leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveItembyNameID(SymbolNameID As String)
        For Each Item As Object In List
            If Item.Symbol.ShapeID = SymbolNameID Then
                ' Leaving right after Remove is needed, because continuing the For Each over the
                ' list it has just changed would make the enumerator throw.
                DetachHandlers(DirectCast(Item, MiscComponent))
                List.Remove(Item)
                Exit Sub
            End If
        Next
        Exit Sub
    End Sub

    Private Sub DetachHandlers(Item As MiscComponent)
        RemoveHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        RemoveHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        RemoveHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        RemoveHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        RemoveHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        RemoveHandler Item.FerruleIDChanged, AddressOf HandleFerruleIDChanged
        RemoveHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        RemoveHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        RemoveHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
    End Sub


    ''' <summary>
    ''' Every property-change relay follows this pattern: copy the property name and old value into
    ''' a fresh argument object, record the raising component as ObjectChanged, then raise with Me
    ''' as sender so listeners see the collection.
    ''' </summary>
    Private Sub HandleBalloonTypeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent BalloonTypeChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub

    Private Sub HandleSymbolTypeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent SymbolTypeChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub

    Private Sub HandleItemIDChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent ItemIDChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub

    Private Sub HandleFerruleIDChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent FerruleIDChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub

    Private Sub HandleDesignDataValeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent DesignDataValeChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' The same relay for display-state changes, copying the property name and previous state into
    ''' the display-state argument type.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(sender As Object, e As DiaplayStateChangedEventArgs)
        Dim ObjectDiaplayStateChangedEventArgs As ObjectDiaplayStateChangedEventArgs = New ObjectDiaplayStateChangedEventArgs
        ObjectDiaplayStateChangedEventArgs.ObjectChanged = sender
        ObjectDiaplayStateChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectDiaplayStateChangedEventArgs.OldValue = e.OldValue
        RaiseEvent DisplayStateChanged(Me, ObjectDiaplayStateChangedEventArgs)
    End Sub


    Private Sub HandleModelDataValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim ObjectPropertyChangedEventArgs As ObjectPropertyChangedEventArgs = New ObjectPropertyChangedEventArgs
        ObjectPropertyChangedEventArgs.ObjectChanged = sender

        ObjectPropertyChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectPropertyChangedEventArgs.OldValue = e.OldValue

        RaiseEvent ModelDataValeChanged(Me, ObjectPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Accessory relays also copy AccessryChanged, so listeners learn which accessory of the
    ''' component changed as well as which property.
    ''' </summary>
    Private Sub HandleAccessoriesItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
        Dim ObjectAccesryChangedEventArgs As ObjectAccesryChangedEventArgs = New ObjectAccesryChangedEventArgs
        ObjectAccesryChangedEventArgs.ObjectChanged = sender

        ObjectAccesryChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectAccesryChangedEventArgs.AccessryChanged = e.AccessryChanged
        ObjectAccesryChangedEventArgs.OldValue = e.OldValue

        RaiseEvent AccesryItemIDChanged(Me, ObjectAccesryChangedEventArgs)
    End Sub

    Private Sub HandleAccessoriesMdoelDataValueChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
        Dim ObjectAccesryChangedEventArgs As ObjectAccesryChangedEventArgs = New ObjectAccesryChangedEventArgs
        ObjectAccesryChangedEventArgs.ObjectChanged = sender

        ObjectAccesryChangedEventArgs.PropertyChanged = e.PropertyChanged
        ObjectAccesryChangedEventArgs.AccessryChanged = e.AccessryChanged
        ObjectAccesryChangedEventArgs.OldValue = e.OldValue

        RaiseEvent AccesryModelDataChanged(Me, ObjectAccesryChangedEventArgs)
    End Sub

#Region "ICustomTypeDescriptor impl"

    ''' <summary>
    ''' Each pass-through calls TypeDescriptor with noCustomTypeDesc set to True, which returns the
    ''' reflected metadata and keeps TypeDescriptor from calling back into this descriptor.
    ''' </summary>
    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents1() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' The grid reads and writes the per-item entries against this collection, so the collection is
    ''' reported as the owner of every descriptor.
    ''' </summary>
    Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' Builds one entry per stored component, in list order, and passes each its index i. With
    ''' three items the grid shows three rows, each with the localized description, the
    ''' BlockEditorButtons editor and MiscComponentConverter. The attributes argument the grid
    ''' passes in is not consulted.
    ''' </summary>
    Private Function GetProperties(attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim pds As PropertyDescriptorCollection = New PropertyDescriptorCollection(Nothing)
        ' A new ResManager looks up the localized description each time properties are requested.
        Dim rm As ResManager = New ResManager()
        Dim i As Integer
        ' With an empty list the loop does not run and the grid shows no entries.
        For i = 0 To Me.List.Count - 1
            Dim attrs(2) As Attribute
            attrs(0) = New DescriptionAttribute(rm.GetString("EditMiscComponentProperties"))
            attrs(1) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            attrs(2) = New TypeConverterAttribute(GetType(MiscComponentConverter))
            Dim pdo As MiscComponentDescriptor
            pdo = New MiscComponentDescriptor(Me.List.Item(i), i, attrs)
            pds.Add(pdo)
        Next
        Return pds
    End Function

    ''' <summary>
    ''' The parameterless overload passes a one-element array holding Nothing, so both overloads
    ''' return the same entries.
    ''' </summary>
    Private Function GetProperties1() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim attributes(0) As Attribute
        Return GetProperties(attributes)
    End Function

#End Region

End Class

''' <summary>
''' A hydraulic component that shows itself in the property grid as a fixed set of expandable
''' entries, built from the PropSymbol, PropDesignData, PropModelData, PropAccessories and
''' PropLinkedData members it uses.
''' </summary>
Public Class MiscComponent
    Inherits ComponentBase
    Implements ICustomTypeDescriptor


    ' 建構函數
    Public Sub New()
        ' The symbol and its SymbolType spec are created here, so PropSymbol is set on every new
        ' instance and the grid's first entry always has an object behind it.
        PropSymbol = New Symbol("Item ID")
        PropSymbol.SymbolType = New PropertySpec("SymbolType", "Symbol Type", False, "Hydraulic")
    End Sub

#Region "ICustomTypeDescriptor impl"

    ''' <summary>
    ''' As in the collection, these forward to TypeDescriptor with noCustomTypeDesc set to True, so
    ''' only the reflected metadata is returned.
    ''' </summary>
    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents1() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' Entries are added in a fixed order: symbol, design data, model data, accessories, then
    ''' linked data. Design data, accessories and linked data are optional, so a component that has
    ''' only a symbol and model data shows exactly two rows.
    ''' </summary>
    Private Function GetProperties(attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim pds As PropertyDescriptorCollection = New PropertyDescriptorCollection(Nothing)
        Dim rm As ResManager = New ResManager()

        Dim attrs0(1) As System.Attribute
        attrs0(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
        attrs0(1) = New TypeConverterAttribute(GetType(SymbolConverter))
        Dim pds0 As SymbolDescriptor
        pds0 = New SymbolDescriptor(Me.PropSymbol, attrs0)

        pds.Add(pds0)


        ' This two-attribute array is shared by the design-data and model-data entries, so both
        ' get the same editor and ModelAndDesignDataConverter.
        Dim attrs(1) As System.Attribute
        attrs(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
        attrs(1) = New TypeConverterAttribute(GetType(ModelAndDesignDataConverter))

        If Not PropDesignData Is Nothing Then
            Dim pds1 As DesignDataDescriptor
            pds1 = New DesignDataDescriptor(Me.PropDesignData, attrs)

            pds.Add(pds1)
        End If

        Dim pds2 As ModelDataDescriptor
        ' Model data is always listed, under the localized "ConnectionData" caption; PropModelData
        ' is passed through without a Nothing check.
        pds2 = New ModelDataDescriptor(Me.PropModelData, rm.GetString("ConnectionData"), attrs)
        pds.Add(pds2)

        ' Accessories
        If Not PropAccessories Is Nothing Then
            ' Accessories get their own attribute array so that they use AccessoriesColConverter
            ' instead of the model and design converter.
            Dim attrs4(1) As System.Attribute
            attrs4(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            attrs4(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim pds4 As AccessoriesColDescriptor
            pds4 = New AccessoriesColDescriptor(Me.PropAccessories, attrs4)
            pds.Add(pds4)
        End If

        ' PropLinkedData itself is read here, so it must be set whenever the grid asks for
        ' properties; the linked-data entry appears only when LinkedDocuments is not Nothing.
        If Not PropLinkedData.LinkedDocuments Is Nothing Or Not PropLinkedData.LinkedDocuments Is Nothing Then
            Dim attrs5(1) As System.Attribute
            attrs5(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            attrs5(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim pds5 As LinkedDataDescriptor
            pds5 = New LinkedDataDescriptor(Me.PropLinkedData, attrs5)
            pds.Add(pds5)
        End If

        Return pds
    End Function

    ''' <summary>
    ''' The parameterless form forwards a one-element array holding Nothing, so both overloads
    ''' return the same entries.
    ''' </summary>
    Private Function GetProperties1() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim attributes(0) As Attribute
        Return GetProperties(attributes)
    End Function

#End Region

End Class


''' <summary>
''' A property set that adds a free-text DesignNote to whatever its Properties base holds.
''' </summary>
Public Class DesignData
    Inherits Properties


    Public Property DesignNote As String

End Class
