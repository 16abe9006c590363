#Region " Imports "
Imports System
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Design
Imports System.Text
Imports VestLocalization
#End Region

''' <summary>
''' Holds envelopes ordered by their symbol ItemID and acts as a single event source for them:
''' every envelope added or assigned gets its change events routed to the private handlers,
''' which raise the matching collection event with the collection as sender and the changed
''' envelope in ObjectChanged.
''' </summary>
Public Class Envelopes
    Inherits CollectionBase
    Implements ICustomTypeDescriptor
    '******************************************************************
    ' The EnvelopesTypeDescriptor class handles custom property 
    '  browsing for Collection of Envelopes by returning a custom 
    '  property Descriptor for each Envelope in the list
    '******************************************************************
    Public Event AssemblyIDChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event BalloonTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event SymbolTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event DesignDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ModelDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    ''' <summary>
    ''' Unlike the other relayed events, display state changes carry their own argument type, so
    ''' subscribers receive ObjectDiaplayStateChangedEventArgs rather than
    ''' ObjectPropertyChangedEventArgs.
    ''' </summary>
    Public Event DisplayStateChanged(ByVal sender As Object, ByVal e As ObjectDiaplayStateChangedEventArgs)
    ''' <summary>
    ''' Both accessory events also report which accessory changed, copied from
    ''' AccesryPropertyChangedEventArgs by the accessory handlers.
    ''' </summary>
    Public Event AccesryItemIDChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)
    Public Event AccesryModelDataChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)

    ''' <summary>
    ''' Subscribes to all nine envelope events before inserting, so changes made later to the
    ''' envelope reach listeners of this collection. The item must have a Symbol with an ItemID,
    ''' because its value picks the insert position.
    ''' </summary>
    Public Sub Add(ByVal Item As Envelope)
        AddHandler Item.BalloonTypeChanged, New ComponentBase.BalloonTypeChangedEventHandler(AddressOf HandleBalloonTypeChanged)
        AddHandler Item.SymbolTypeChanged, New ComponentBase.SymbolTypeChangedEventHandler(AddressOf HandleSymbolTypeChanged)
        AddHandler Item.DesignDataValeChanged, New ComponentBase.DesignDataValeChangedEventHandler(AddressOf HandleDesignDataValeChanged)
        AddHandler Item.DisplayStateChanged, New ComponentBase.DisplayStateChangedEventHandler(AddressOf HandleDisplayStateChanged)
        AddHandler Item.ItemIDChanged, New ComponentBase.ItemIDChangedEventHandler(AddressOf HandleItemIDChanged)
        AddHandler Item.AssemblyIDChanged, New ComponentBase.AssemblyIDChangedEventHandler(AddressOf HandleAssemblyIDChanged)
        AddHandler Item.ModelDataValeChanged, New ComponentBase.ModelDataValeChangedEventHandler(AddressOf HandleModelDataValueChanged)
        AddHandler Item.AccesryModelDataChanged, New ComponentBase.AccesryModelDataChangedEventHandler(AddressOf HandleAccessoriesMdoelDataValueChanged)
        AddHandler Item.AccesryItemIDChanged, New ComponentBase.AccesryItemIDChangedEventHandler(AddressOf HandleAccessoriesItemIDChanged)
        Dim ItemID As String = Item.Symbol.ItemID.Value
        ' Inserting at the position GetIndex returns keeps the list ordered; the relative
        ' order of two ItemIDs is decided entirely by IsGreaterInPosition.
        List.Insert(GetIndex(ItemID), Item)
    End Sub
    ''' <summary>
    ''' Linear scan that returns the index of the first stored envelope for which
    ''' IsGreaterInPosition(new ID, stored ID) is False, or Count when every comparison is True.
    ''' For example, if the answers for three stored items are True, True, False, the result is
    ''' 2 and the new envelope goes in before the third item. An empty list gives 0.
    ''' </summary>
    Private Function GetIndex(ByVal ItemID As String) As Integer
        Dim k As Integer
        Dim CompareItemID As String
        Dim Count As Integer = List.Count

        If (Count = 0) Then
            Return Count
        End If
        For k = 0 To Count - 1
            ' List holds Object, so this member access is late bound and fails at run time if
            ' a stored item has no Symbol.ItemID.Value.
            CompareItemID = List.Item(k).Symbol.ItemID.Value
            If IsGreaterInPosition(ItemID, CompareItemID) = False Then
                Return k
            End If
        Next
        Return Count
    End Function
    ''' <summary>
    ''' The getter casts the stored object back to Envelope; an index outside 0 to Count - 1
    ''' raises the list's out-of-range exception.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Envelope
        Get
            Return CType(List.Item(index), Envelope)
        End Get

        Set(ByVal Value As Envelope)
            DetachHandlers(CType(List.Item(index), Envelope))
            ' The same nine subscriptions as Add, so a replacing envelope also has its changes
            ' relayed.
            AddHandler Value.BalloonTypeChanged, New ComponentBase.BalloonTypeChangedEventHandler(AddressOf HandleBalloonTypeChanged)
            AddHandler Value.SymbolTypeChanged, New ComponentBase.SymbolTypeChangedEventHandler(AddressOf HandleSymbolTypeChanged)
            AddHandler Value.DesignDataValeChanged, New ComponentBase.DesignDataValeChangedEventHandler(AddressOf HandleDesignDataValeChanged)
            AddHandler Value.DisplayStateChanged, New ComponentBase.DisplayStateChangedEventHandler(AddressOf HandleDisplayStateChanged)
            AddHandler Value.ItemIDChanged, New ComponentBase.ItemIDChangedEventHandler(AddressOf HandleItemIDChanged)
            AddHandler Value.ModelDataValeChanged, New ComponentBase.ModelDataValeChangedEventHandler(AddressOf HandleModelDataValueChanged)
            AddHandler Value.AccesryModelDataChanged, New ComponentBase.AccesryModelDataChangedEventHandler(AddressOf HandleAccessoriesMdoelDataValueChanged)
            AddHandler Value.AccesryItemIDChanged, New ComponentBase.AccesryItemIDChangedEventHandler(AddressOf HandleAccessoriesItemIDChanged)
            AddHandler Value.AssemblyIDChanged, New ComponentBase.AssemblyIDChangedEventHandler(AddressOf HandleAssemblyIDChanged)
            ' The value is written straight into the slot without GetIndex, so ItemID ordering
            ' after a replacement depends on the caller choosing the right index.
            List.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first envelope whose Symbol.ShapeID equals the given ID, or Nothing when
    ''' none matches; later envelopes with the same ShapeID cannot be reached through this
    ''' property.
    ''' </summary>
    Public ReadOnly Property ItembyNameID(ByVal SymbolNameID As String) As Envelope
        Get
            Dim objItem As Object

            For Each objItem In Me.List
                If objItem.Symbol.ShapeID = SymbolNameID Then
                    Return CType(objItem, Envelope)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Removes only the first envelope whose Symbol.ShapeID matches and does nothing when there
    ''' is no match.
    ''' </summary>
    Public Sub RemoveItembyNameID(ByVal SymbolNameID As String)
        Dim Obj As Object

        For Each Obj In Me.List
            If Obj.Symbol.ShapeID = SymbolNameID Then
                ' Removing from the list during a For Each invalidates the enumerator, so the
                ' loop must exit right after the removal instead of moving on to the next
                ' item.
                DetachHandlers(CType(Obj, Envelope))
                List.Remove(Obj)
                Return
            End If
        Next
    End Sub
    Private Sub DetachHandlers(ByVal Item As Envelope)
        RemoveHandler Item.BalloonTypeChanged, New ComponentBase.BalloonTypeChangedEventHandler(AddressOf HandleBalloonTypeChanged)
        RemoveHandler Item.SymbolTypeChanged, New ComponentBase.SymbolTypeChangedEventHandler(AddressOf HandleSymbolTypeChanged)
        RemoveHandler Item.DesignDataValeChanged, New ComponentBase.DesignDataValeChangedEventHandler(AddressOf HandleDesignDataValeChanged)
        RemoveHandler Item.DisplayStateChanged, New ComponentBase.DisplayStateChangedEventHandler(AddressOf HandleDisplayStateChanged)
        RemoveHandler Item.ItemIDChanged, New ComponentBase.ItemIDChangedEventHandler(AddressOf HandleItemIDChanged)
        RemoveHandler Item.AssemblyIDChanged, New ComponentBase.AssemblyIDChangedEventHandler(AddressOf HandleAssemblyIDChanged)
        RemoveHandler Item.ModelDataValeChanged, New ComponentBase.ModelDataValeChangedEventHandler(AddressOf HandleModelDataValueChanged)
        RemoveHandler Item.AccesryModelDataChanged, New ComponentBase.AccesryModelDataChangedEventHandler(AddressOf HandleAccessoriesMdoelDataValueChanged)
        RemoveHandler Item.AccesryItemIDChanged, New ComponentBase.AccesryItemIDChangedEventHandler(AddressOf HandleAccessoriesItemIDChanged)
    End Sub
    ''' <summary>
    ''' Repackages the envelope's event: the envelope that raised it becomes ObjectChanged, the
    ''' changed PropertySpec and old value are copied, and the event is raised again with this
    ''' collection as sender. The handlers below follow the same pattern for their own events.
    ''' </summary>
    Private Sub HandleBalloonTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent BalloonTypeChanged(Me, objArgs)
    End Sub
    Private Sub HandleSymbolTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent SymbolTypeChanged(Me, objArgs)
    End Sub
    Private Sub HandleAssemblyIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent AssemblyIDChanged(Me, objArgs)
    End Sub
    Private Sub HandleItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent ItemIDChanged(Me, objArgs)
    End Sub
    Private Sub HandleDesignDataValeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent DesignDataValeChanged(Me, objArgs)
    End Sub

    ''' <summary>
    ''' Builds the display state argument type that the DisplayStateChanged event expects,
    ''' copying the same three values.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)
        Dim objArgs As New ObjectDiaplayStateChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent DisplayStateChanged(Me, objArgs)
    End Sub
    Private Sub HandleModelDataValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim objArgs As New ObjectPropertyChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent ModelDataValeChanged(Me, objArgs)
    End Sub
    ''' <summary>
    ''' Along with sender, property and old value, copies the accessory that changed, so
    ''' listeners can tell which accessory of the envelope was affected.
    ''' </summary>
    Private Sub HandleAccessoriesItemIDChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim objArgs As New ObjectAccesryChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.AccessryChanged = e.AccessryChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent AccesryItemIDChanged(Me, objArgs)
    End Sub
    ''' <summary>
    ''' Same copy as the accessory ItemID handler, but raises AccesryModelDataChanged.
    ''' </summary>
    Private Sub HandleAccessoriesMdoelDataValueChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim objArgs As New ObjectAccesryChangedEventArgs
        objArgs.ObjectChanged = sender
        objArgs.PropertyChanged = e.PropertyChanged
        objArgs.AccessryChanged = e.AccessryChanged
        objArgs.OldValue = e.OldValue
        RaiseEvent AccesryModelDataChanged(Me, objArgs)
    End Sub
    ''' <summary>
    ''' Members that this class does not customise hand off to TypeDescriptor with
    ''' noCustomTypeDesc set to True. That returns the default reflected information and does
    ''' not call back into this implementation, which would otherwise recurse.
    ''' </summary>
    Private Function GetClassName() As String _
        Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Private Function GetAttributes() As System.ComponentModel.AttributeCollection _
        Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Private Function GetComponentName() As String _
        Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Private Function GetConverter() As System.ComponentModel.TypeConverter _
        Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor _
        Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Private Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor _
        Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object _
        Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Private Overloads Function GetEvents(ByVal attributes() As System.Attribute) _
        As System.ComponentModel.EventDescriptorCollection _
        Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Private Overloads Function GetEvents() _
        As System.ComponentModel.EventDescriptorCollection _
        Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    ''' <summary>
    ''' Every descriptor this collection returns is resolved against the collection itself, so
    ''' the grid passes this instance to the descriptors when it reads values.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object _
        Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' Ignores the attribute filter and builds one EnvelopeDescriptor per stored envelope,
    ''' passing its index, so the property grid shows each envelope as a row. An empty
    ''' collection yields an empty descriptor collection.
    ''' </summary>
    Private Overloads Function GetProperties(ByVal attributes() As System.Attribute) _
        As System.ComponentModel.PropertyDescriptorCollection _
        Implements ICustomTypeDescriptor.GetProperties
        ' Create a collection object to hold property descriptors
        Dim Index As Integer
        Dim moProps As New PropertyDescriptorCollection(Nothing)
        Dim oresManager As New ResManager

        ' Iterate the count of the collection
        For Index = 0 To List.Count - 1
            ' Create a property descriptor for the 
            ' Envelope item and add to the property descriptor collection
            Dim oAtrr(2) As System.Attribute
            oAtrr(0) = New System.ComponentModel.DescriptionAttribute(oresManager.GetString("EditEnvelopeProperties"))
            ' The editor type is given by its assembly-qualified name, and the grid resolves
            ' that name when it needs the editor.
            oAtrr(1) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(Drawing.Design.UITypeEditor))
            oAtrr(2) = New TypeConverterAttribute(GetType(EnvelopeConverter))
            Dim d As New EnvelopeDescriptor(List.Item(Index), Index, oAtrr)
            moProps.Add(d)
        Next

        ' Return the property descriptor collection
        Return moProps
    End Function
    ''' <summary>
    ''' Passes a one-element array whose element is Nothing; the overload it calls never reads
    ''' the filter, so this returns the same rows.
    ''' </summary>
    Private Overloads Function GetProperties() As PropertyDescriptorCollection _
        Implements ICustomTypeDescriptor.GetProperties
        Dim Attrs(0) As Attribute
        Return GetProperties(Attrs)
    End Function
End Class

''' <summary>
''' Envelope part that presents its symbol, design data, model data, accessories and linked data
''' as separate rows in the property grid, each with a block editor and a converter suited to
''' that data.
''' </summary>
Public Class Envelope
    Inherits ComponentBase
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Used only in the constructor to localize the symbol's label; GetProperties declares its
    ''' own local ResManager.
    ''' </summary>
    Private oresManager As ResManager

    Public Sub New()
        oresManager = New ResManager()
        ' Creating the symbol here gives every new envelope a PropSymbol, and GetProperties
        ' always builds a row from it.
        PropSymbol = New Symbol(oresManager.GetString("ItemID"))
    End Sub
    Private Function GetClassName() As String _
        Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Private Function GetAttributes() As System.ComponentModel.AttributeCollection _
        Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Private Function GetComponentName() As String _
        Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Private Function GetConverter() As System.ComponentModel.TypeConverter _
        Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor _
        Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Private Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor _
        Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object _
        Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Private Overloads Function GetEvents(ByVal attributes() As System.Attribute) _
        As System.ComponentModel.EventDescriptorCollection _
        Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Private Overloads Function GetEvents() _
        As System.ComponentModel.EventDescriptorCollection _
        Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object _
        Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' Ignores the attribute filter. Rows appear in a fixed order: symbol always, then design
    ''' data if present, model data always, accessories if present, and linked data when it has
    ''' linked documents.
    ''' </summary>
    Private Overloads Function GetProperties(ByVal attributes() As System.Attribute) _
        As System.ComponentModel.PropertyDescriptorCollection _
        Implements ICustomTypeDescriptor.GetProperties
        ' Create a collection object to hold property descriptors
        Dim moProps As New PropertyDescriptorCollection(Nothing)
        Dim oDescriptor As PropertyDescriptor
        Dim oresManager As New ResManager
        Dim Attrs() As Attribute
        Dim linattrs() As Attribute
        ReDim Attrs(1)
        Attrs(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(Drawing.Design.UITypeEditor))
        Attrs(1) = New TypeConverterAttribute(GetType(SymbolConverter))
        oDescriptor = New SymbolDescriptor(MyBase.PropSymbol, Attrs)
        moProps.Add(oDescriptor)
        Dim attr() As Attribute

        ' Design data and model data share this one attribute array, so both rows get the same
        ' editor and ModelAndDesignDataConverter.
        ReDim attr(1)
        attr(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(Drawing.Design.UITypeEditor))
        attr(1) = New TypeConverterAttribute(GetType(ModelAndDesignDataConverter))
        If Not (PropDesignData Is Nothing) Then
            oDescriptor = New DesignDataDescriptor(PropDesignData, attr)
            moProps.Add(oDescriptor)
        End If
        ' The model data row is added even when PropModelData is Nothing, and its label comes
        ' from the localized "EnvelopeData" string.
        oDescriptor = New ModelDataDescriptor(PropModelData, oresManager.GetString("EnvelopeData"), attr)
        moProps.Add(oDescriptor)
        If Not (PropAccessories Is Nothing) Then
            ReDim linattrs(1)
            linattrs(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(Drawing.Design.UITypeEditor))
            linattrs(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            oDescriptor = New AccessoriesColDescriptor(PropAccessories, linattrs)
            moProps.Add(oDescriptor)
        End If
        ' Reading LinkedDocuments requires PropLinkedData itself to be set; if it is Nothing,
        ' this check throws instead of skipping the row.
        If Not (PropLinkedData.LinkedDocuments Is Nothing) Or Not (PropLinkedData.LinkedDocuments Is Nothing) Then
            ReDim linattrs(1)
            linattrs(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(Drawing.Design.UITypeEditor))
            linattrs(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            oDescriptor = New LinkedDataDescriptor(PropLinkedData, linattrs)
            moProps.Add(oDescriptor)
        End If
        ' Return the property descriptor collection
        Return moProps
    End Function
    Private Overloads Function GetProperties() As PropertyDescriptorCollection _
        Implements ICustomTypeDescriptor.GetProperties
        Dim Attrs(0) As Attribute
        Return GetProperties(Attrs)
    End Function
End Class
''' <summary>
''' Argument object for property changes inside an envelope; it does not derive from EventArgs.
''' It records which PropertySpec changed and the value before the change, as a string.
''' </summary>
Public Class PropertyValueChangedEventArgs
    Private stroldValue As String
    Private PropSpec As PropertySpec
    ''' <summary>
    ''' Defaults are an empty old value and no PropertySpec, so a handler may receive these if
    ''' the raiser sets nothing.
    ''' </summary>
    Sub New()
        stroldValue = String.Empty
        PropSpec = Nothing
    End Sub
    Public Property PropertyChanged() As PropertySpec
        Get
            Return PropSpec
        End Get
        Set(ByVal Value As PropertySpec)
            PropSpec = Value
        End Set
    End Property
    Public Property OldValue() As String
        Get
            Return stroldValue
        End Get
        Set(ByVal Value As String)
            stroldValue = Value
        End Set
    End Property
End Class
''' <summary>
''' Adds the accessory whose property changed, which the collection copies into
''' ObjectAccesryChangedEventArgs when it relays accessory events.
''' </summary>
Public Class AccesryPropertyChangedEventArgs
    Inherits PropertyValueChangedEventArgs
    Private Accesry As Accessory
    ''' <summary>
    ''' Starts with no accessory; only a raiser that sets AccessryChanged gives listeners an
    ''' accessory to inspect.
    ''' </summary>
    Sub New()
        MyBase.New()
        Accesry = Nothing
    End Sub
    Public Property AccessryChanged() As Accessory
        Get
            Return Accesry
        End Get
        Set(ByVal Value As Accessory)
            Accesry = Value
        End Set
    End Property
End Class
