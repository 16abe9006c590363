Imports System.ComponentModel

''' <summary>
''' Holds Port objects ordered by their symbol ItemID and re-raises each port's change events with
''' the collection as sender. It also acts as its own type descriptor, so a property grid shows one
''' expandable entry per port.
''' </summary>
Public Class Ports
    Inherits CollectionBase
    Implements ICustomTypeDescriptor
    ''' <summary>
    ''' Each of these events is raised only by the matching private handler below. The handler fires
    ''' it after a contained port reports the change, with the port placed in the event args.
    ''' </summary>
    Public Event ItemIDChanged As ItemIDChangedEventHandler
    Public Event BalloonTypeChanged As BalloonTypeChangedEventHandler
    Public Event SymbolTypeChanged As SymbolTypeChangedEventHandler
    Public Event DesignDataValeChanged As DesignDataValeChangedEventHandler
    Public Event ModelDataValeChanged As ModelDataValeChangedEventHandler
    Public Event DisplayStateChanged As DisplayStateChangedEventHandler
    Public Event AccesryItemIDChanged As AccesryItemIDChangedEventHandler
    Public Event AccesryModelDataChanged As AccesryModelDataChangedEventHandler
    ''' <summary>
    ''' Subscribes to all eight port events before inserting. The insert position is worked out from
    ''' the port's current ItemID, so a later change to that ID does not move the port within the
    ''' list.
    ''' </summary>
    Public Sub Add(ByVal Item As Port)
        AddHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        AddHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        AddHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        AddHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        AddHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        AddHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        AddHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        AddHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
        Dim ItemID As String
        ' Item.Symbol must already be set, because the sort key is read from it here. The Port
        ' constructor always creates a Symbol, so a freshly built Port meets this.
        ItemID = Item.Symbol.ItemID.Value

        ' Insert at GetIndex's result keeps the list ordered: the new port goes in front of the
        ' first existing port for which IsGreaterInPosition reports False.
        List.Insert(GetIndex(ItemID), Item)
    End Sub
    ''' <summary>
    ''' Scans from the start and returns the first index i where IsGreaterInPosition(ItemID,
    ''' existing ID) is False. If that never happens it returns Count, which means append. Example:
    ''' with three ports, if the test is True for index 0 and False for index 1, the result is 1 and
    ''' the new port lands between the first two.
    ''' </summary>
    Private Function GetIndex(ByVal ItemID As String) As Integer
        Dim Count As Integer = Me.Count
        ' With an empty list the scan is skipped and 0 is returned, so the first port always goes
        ' at position 0.
        If Count = 0 Then
            Return Count
        End If
        Dim i As Integer
        Dim sID As String
        For i = 0 To Count - 1
            ' List.Item returns Object, so reaching Symbol.ItemID here depends on late binding.
            sID = List.Item(i).Symbol.ItemID.Value
            If IsGreaterInPosition(ItemID, sID) = False Then
                Return i
            End If
        Next
        Return Count
    End Function
    ''' <summary>
    ''' The getter casts the stored object back to Port. The setter hooks the new port's events the
    ''' same way Add does, but it writes straight to the given index. Sorted order by ItemID
    ''' therefore holds only if the caller supplies the index that fits.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Port
        Get
            Return CType(List.Item(index), Port)
        End Get
        Set(ByVal Value As Port)
            UnhookPort(CType(List.Item(index), Port))
            AddHandler Value.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
            AddHandler Value.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
            AddHandler Value.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
            AddHandler Value.DisplayStateChanged, AddressOf HandleDisplayStateChanged
            AddHandler Value.ItemIDChanged, AddressOf HandleItemIDChanged
            AddHandler Value.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
            AddHandler Value.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
            AddHandler Value.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
            List.Item(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Matches on Symbol.ShapeID, not on ItemID. It returns the first port whose ShapeID equals
    ''' SymbolNameID, or Nothing when none does.
    ''' </summary>
    Public ReadOnly Property ItembyNameID(ByVal SymbolNameID As String) As Port
        Get
            ' Item is declared without a type, so the ShapeID comparison is late bound on each
            ' element.
            Dim Item
            For Each Item In List
                If Item.Symbol.ShapeID = SymbolNameID Then
                    Return Item
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Removes only the first port whose Symbol.ShapeID matches, and does nothing if none matches.
    ''' Exit For leaves the loop straight after List.Remove, before the enumerator moves on over the
    ''' changed list.
    ''' </summary>
    Public Sub RemoveItembyNameID(ByVal SymbolNameID As String)
        Dim Item
        For Each Item In List
            If Item.Symbol.ShapeID = SymbolNameID Then
                UnhookPort(CType(Item, Port))
                List.Remove(Item)
                Exit For
            End If
        Next
    End Sub
    Private Sub UnhookPort(ByVal Item As Port)
        RemoveHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        RemoveHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        RemoveHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        RemoveHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        RemoveHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        RemoveHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        RemoveHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        RemoveHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
    End Sub
    ''' <summary>
    ''' Each of these handlers turns a port-level notification into a collection-level one. The
    ''' sending port goes into ObjectChanged, the property name and old value are copied across, and
    ''' the event is raised with Me as sender, so listeners on the collection can tell which port
    ''' changed.
    ''' </summary>
    Private Sub HandleBalloonTypeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent BalloonTypeChanged(Me, NewEvent)
    End Sub
    Private Sub HandleSymbolTypeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent SymbolTypeChanged(Me, NewEvent)
    End Sub
    Private Sub HandleItemIDChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent ItemIDChanged(Me, NewEvent)
    End Sub
    Private Sub HandleDesignDataValeChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent DesignDataValeChanged(Me, NewEvent)
    End Sub
    ''' <summary>
    ''' Same forwarding pattern, but it uses the display-state args types instead of the
    ''' property-value ones.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(sender As Object, e As DiaplayStateChangedEventArgs)
        Dim NewEvent As New ObjectDiaplayStateChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent DisplayStateChanged(Me, NewEvent)
    End Sub
    Private Sub HandleModelDataValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent ModelDataValeChanged(Me, NewEvent)
    End Sub
    ''' <summary>
    ''' The accessory handlers also copy AccessryChanged, so subscribers learn which accessory of
    ''' which port changed.
    ''' </summary>
    Private Sub HandleAccessoriesItemIDChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
        Dim NewEvent As New ObjectAccesryChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.AccessryChanged = e.AccessryChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent AccesryItemIDChanged(Me, NewEvent)
    End Sub
    Private Sub HandleAccessoriesMdoelDataValueChanged(sender As Object, e As AccesryPropertyChangedEventArgs)
        Dim NewEvent As New ObjectAccesryChangedEventArgs
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.AccessryChanged = e.AccessryChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent AccesryModelDataChanged(Me, NewEvent)
    End Sub

    ''' <summary>
    ''' The descriptor members from here to GetPropertyOwner pass True for noCustomTypeDesc. That
    ''' makes TypeDescriptor use the default reflection-based answer instead of calling back into
    ''' this ICustomTypeDescriptor implementation, which would otherwise recurse.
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

    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' Returning the collection makes it the component that each PortDescriptor is invoked on.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' Builds one PortDescriptor per port, in list order, and passes the port's index i. The
    ''' attributes filter is ignored, and an empty list yields an empty collection. Each port gets
    ''' its own attribute array carrying a localized description, the BlockEditorButtons editor and
    ''' PortConverter, so the grid can expand and edit each port.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim Properties As New PropertyDescriptorCollection(Nothing)
        Dim i As Integer
        Dim ResManager1 As New VestLocalization.ResManager
        For i = 0 To List.Count - 1
            Dim attrs(2) As Attribute
            attrs(0) = New System.ComponentModel.DescriptionAttribute(ResManager1.GetString("EditPortProperties"))
            attrs(1) = New System.ComponentModel.EditorAttribute(GetType(HyDrawSystem.BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            attrs(2) = New System.ComponentModel.TypeConverterAttribute(GetType(HyDrawSystem.PortConverter))

            Properties.Add(New PortDescriptor(List.Item(i), i, attrs))
        Next
        Return Properties
    End Function

    ''' <summary>
    ''' The array passed has one slot holding Nothing. Since GetProperties ignores its argument,
    ''' this overload returns the same set as the filtered one.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetProperties(New Attribute(0) {})
    End Function
    ''' <summary>
    ''' The sender passed through these delegates is the Ports collection. The changed port travels
    ''' in the args' ObjectChanged.
    ''' </summary>
    Public Delegate Sub ItemIDChangedEventHandler(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Delegate Sub BalloonTypeChangedEventHandler(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Delegate Sub SymbolTypeChangedEventHandler(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Delegate Sub DesignDataValeChangedEventHandler(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Delegate Sub ModelDataValeChangedEventHandler(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Delegate Sub DisplayStateChangedEventHandler(ByVal sender As Object, ByVal e As ObjectDiaplayStateChangedEventArgs)
    Public Delegate Sub AccesryItemIDChangedEventHandler(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)
    Public Delegate Sub AccesryModelDataChangedEventHandler(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)

End Class
''' <summary>
''' Presents a single port to the property editor as a fixed group of sub-entries: symbol, optional
''' design data, model data, optional accessories and optional linked documents.
''' </summary>
Public Class Port
    Inherits ComponentBase
    Implements System.ComponentModel.ICustomTypeDescriptor

    ''' <summary>
    ''' Every new port starts with a Symbol named from the localized PortName string, which is why
    ''' Ports.Add can read Symbol.ItemID without a null check.
    ''' </summary>
    Public Sub New()
        Dim ResManager1 As New VestLocalization.ResManager
        PropSymbol = New Symbol(ResManager1.GetString("PortName"))
        ResManager1 = Nothing
    End Sub
    ''' <summary>
    ''' As in Ports, these members pass True for noCustomTypeDesc so TypeDescriptor returns default
    ''' metadata instead of recursing into this implementation.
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

    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' The port itself is the owner passed to its symbol, data and accessory descriptors.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' The entries are added in a fixed order, which sets the order the grid lists them in. The
    ''' symbol and model data entries are always present. Design data and accessories appear only
    ''' when their fields are not Nothing, and the attributes filter is ignored.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim Properties As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
        Dim ResManager1 As New VestLocalization.ResManager
        Dim attrs(1) As Attribute
        attrs(0) = New System.ComponentModel.EditorAttribute(GetType(HyDrawSystem.BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        attrs(1) = New System.ComponentModel.TypeConverterAttribute(GetType(HyDrawSystem.SymbolConverter))
        Properties.Add(New SymbolDescriptor(PropSymbol, attrs))
        ' attrs1 is built once and shared by the design data and model data descriptors, so both
        ' use ModelAndDesignDataConverter with the BlockEditorButtons editor.
        Dim attrs1(1) As Attribute
        attrs1(0) = New System.ComponentModel.EditorAttribute(GetType(HyDrawSystem.BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        attrs1(1) = New System.ComponentModel.TypeConverterAttribute(GetType(HyDrawSystem.ModelAndDesignDataConverter))
        If PropDesignData Is Nothing = False Then
            Properties.Add(New DesignDataDescriptor(PropDesignData, attrs1))
        End If

        ' Model data is added even when PropModelData is Nothing, under the localized PortData
        ' display name. Its descriptor therefore has to handle a Nothing value.
        Properties.Add(New ModelDataDescriptor(PropModelData, ResManager1.GetString("PortData"), attrs1))
        If PropAccessories Is Nothing = False Then
            Dim attrs2(1) As Attribute
            attrs2(0) = New System.ComponentModel.EditorAttribute(GetType(HyDrawSystem.BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            attrs2(1) = New System.ComponentModel.TypeConverterAttribute(GetType(HyDrawSystem.AccessoriesColConverter))
            Properties.Add(New AccessoriesColDescriptor(PropAccessories, attrs2))
        End If
        ' Reading LinkedDocuments requires PropLinkedData to be non-Nothing. The linked-data entry
        ' is added only when LinkedDocuments is set.
        If PropLinkedData.LinkedDocuments Is Nothing = False Or PropLinkedData.LinkedDocuments Is Nothing = False Then
            Dim attrs3(1) As Attribute
            attrs3(0) = New System.ComponentModel.EditorAttribute(GetType(HyDrawSystem.BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            attrs3(1) = New System.ComponentModel.TypeConverterAttribute(GetType(HyDrawSystem.AccessoriesColConverter))
            Properties.Add(New LinkedDataDescriptor(PropLinkedData, attrs3))
        End If
        Return Properties
    End Function
    ''' <summary>
    ''' Same one-Nothing-slot array as in Ports. The filter has no effect on the result.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetProperties(New Attribute(0) {})
    End Function


End Class
