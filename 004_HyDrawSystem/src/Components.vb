Imports System.ComponentModel

''' <summary>
''' Keeps Component objects in a list ordered by each one's symbol item ID, and re-raises every
''' change a component reports as an event of this collection. Add and the indexer setter both
''' subscribe this collection's private handlers to the component's events before storing it.
''' Each handler copies the component's event data into an Object-prefixed argument, puts the
''' component in ObjectChanged, and raises with the collection as sender, so a listener
''' subscribes once here instead of to every component. The ICustomTypeDescriptor members expose
''' each list entry as its own property, so a property grid shows one editable row per
''' component.
''' </summary>
Public Class Components
    Inherits CollectionBase
    Implements ICustomTypeDescriptor
    ''' <summary>
    ''' Used only in GetProperties, to fetch the localized description text shown for every
    ''' component row.
    ''' </summary>
    Private oResManager As New VestLocalization.ResManager

    ''' <summary>
    ''' The collection re-raises this and the events below with itself as sender. The component
    ''' that changed arrives in e.ObjectChanged.
    ''' </summary>
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event AssemblyIDChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event BalloonTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)

    Public Event SymbolTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ModelDataEditValeInvoked(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event DesignDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ModelDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    ''' <summary>
    ''' Uses its own argument type because the component reports display changes with
    ''' DiaplayStateChangedEventArgs rather than PropertyValueChangedEventArgs.
    ''' </summary>
    Public Event DisplayStateChanged(ByVal sender As Object, ByVal e As ObjectDiaplayStateChangedEventArgs)

    ''' <summary>
    ''' Accessory events also carry AccessryChanged, which tells listeners which accessory of
    ''' the component changed.
    ''' </summary>
    Public Event AccesryItemIDChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)
    Public Event AccesryModelDataChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)

    ''' <summary>
    ''' All ten handlers are attached before the insert, so the component's events reach
    ''' listeners from the moment it is in the list. The position comes from the item ID at the
    ''' time of adding. HandleItemIDChanged only forwards a later ID change, so nothing in this
    ''' class moves the item afterwards.
    ''' </summary>
    Public Sub Add(ByVal Item As Component)
        AddHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        AddHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        AddHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        AddHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        AddHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        AddHandler Item.AssemblyIDChanged, AddressOf HandleAssemblyIDChanged

        AddHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        AddHandler Item.ModelDataEditValeInvoked, AddressOf HandleModelDataEditValueInvoked
        AddHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        AddHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged

        Dim Itemno As String = Item.Symbol.ItemID.Value
        Me.List.Insert(GetIndex(Itemno), Item)
    End Sub
    ''' <summary>
    ''' Scans from the front and returns the first index whose existing item makes
    ''' IsGreaterInPosition(ItemID, existing) False. The new item is then inserted before that
    ''' item. For example, with three items, if the test is True for 0 and 1 and False for 2,
    ''' the result is 2. If the test is True for every item, the result is Count and the item
    ''' goes last.
    ''' </summary>
    Private Function GetIndex(ByVal ItemID As String) As Integer
        Dim Count As Integer = Me.Count
        ' An empty list gives 0, the only valid insert position.
        If Count = 0 Then
            Return Count
        End If
        For i As Integer = 0 To Count - 1
            ' Me.List(i) is typed Object, so .Symbol is resolved by late binding at run time.
            Dim StrID As String = Me.List(i).Symbol.ItemID.Value
            If IsGreaterInPosition(ItemID, StrID) = False Then
                Return i
            End If
        Next
        Return Count
    End Function
    ''' <summary>
    ''' The setter attaches the same handlers as Add. It then stores the value at the caller's
    ''' index without consulting GetIndex, so the item-ID order holds only if the caller picks a
    ''' matching index.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Component
        Get
            Return DirectCast(Me.List(index), Component)
        End Get
        Set(value As Component)
            DetachHandlers(DirectCast(Me.List(index), Component))

            AddHandler value.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
            AddHandler value.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
            AddHandler value.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
            AddHandler value.DisplayStateChanged, AddressOf HandleDisplayStateChanged
            AddHandler value.ItemIDChanged, AddressOf HandleItemIDChanged
            AddHandler value.AssemblyIDChanged, AddressOf HandleAssemblyIDChanged

            AddHandler value.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
            AddHandler value.ModelDataEditValeInvoked, AddressOf HandleModelDataEditValueInvoked
            AddHandler value.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
            AddHandler value.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged


            Me.List(index) = value

        End Set
    End Property

    ''' <summary>
    ''' Matches on Symbol.ShapeID, not on the item ID used for ordering. Returns the first match
    ''' in list order, or Nothing when no component matches.
    ''' </summary>
    Public ReadOnly Property ItembyNameID(ByVal SymbolNameID As String) As Component
        Get
            For Each comp In Me.List
                If comp.Symbol.ShapeID = SymbolNameID Then
                    Return comp
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returning right after the removal ends the For Each before the enumerator advances over
    ''' the list it has just changed. Only the first matching component is removed, and a
    ''' missing ID leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveItembyNameID(ByVal SymbolNameID As String)
        For Each comp In Me.List
            If comp.Symbol.ShapeID = SymbolNameID Then
                Me.List.Remove(comp)
                DetachHandlers(DirectCast(comp, Component))
                Return
            End If
        Next
    End Sub
    Private Sub DetachHandlers(ByVal Item As Component)
        If Item Is Nothing Then Return
        RemoveHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        RemoveHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        RemoveHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        RemoveHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        RemoveHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        RemoveHandler Item.AssemblyIDChanged, AddressOf HandleAssemblyIDChanged
        RemoveHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        RemoveHandler Item.ModelDataEditValeInvoked, AddressOf HandleModelDataEditValueInvoked
        RemoveHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        RemoveHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
    End Sub
    ''' <summary>
    ''' Every forwarding handler below follows this pattern: a fresh argument object per event,
    ''' the sender component in ObjectChanged, and PropertyChanged and OldValue copied
    ''' unchanged.
    ''' </summary>
    Private Sub HandleBalloonTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent BalloonTypeChanged(Me, NewEvent)
    End Sub
    Private Sub HandleSymbolTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent SymbolTypeChanged(Me, NewEvent)
    End Sub
    Private Sub HandleAssemblyIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent AssemblyIDChanged(Me, NewEvent)
    End Sub
    Private Sub HandleItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent ItemIDChanged(Me, NewEvent)
    End Sub
    Private Sub HandleDesignDataValeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent DesignDataValeChanged(Me, NewEvent)
    End Sub
    ''' <summary>
    ''' Same copying as the other handlers, into the display-state argument type.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)
        Dim NewEvent As New ObjectDiaplayStateChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent DisplayStateChanged(Me, NewEvent)
    End Sub

    Private Sub HandleModelDataValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent ModelDataValeChanged(Me, NewEvent)
    End Sub
    ''' <summary>
    ''' Forwards an edit request from the component's model data under the collection's
    ''' ModelDataEditValeInvoked event.
    ''' </summary>
    Private Sub HandleModelDataEditValueInvoked(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewEvent As New ObjectPropertyChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent ModelDataEditValeInvoked(Me, NewEvent)
    End Sub
    ''' <summary>
    ''' Besides the usual three fields, AccessryChanged is copied so the accessory identity
    ''' survives the re-raise.
    ''' </summary>
    Private Sub HandleAccessoriesItemIDChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim NewEvent As New ObjectAccesryChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.AccessryChanged = e.AccessryChanged
        NewEvent.OldValue = e.OldValue

        RaiseEvent AccesryItemIDChanged(Me, NewEvent)
    End Sub

    ''' <summary>
    ''' Same as the item-ID accessory handler, but raises AccesryModelDataChanged.
    ''' </summary>
    Private Sub HandleAccessoriesMdoelDataValueChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim NewEvent As New ObjectAccesryChangedEventArgs()
        NewEvent.ObjectChanged = sender
        NewEvent.PropertyChanged = e.PropertyChanged
        NewEvent.AccessryChanged = e.AccessryChanged
        NewEvent.OldValue = e.OldValue
        RaiseEvent AccesryModelDataChanged(Me, NewEvent)
    End Sub

#Region "ICustomTypeDescriptor"
    ''' <summary>
    ''' Passing True as noCustomTypeDesc makes TypeDescriptor answer from the class's own
    ''' metadata instead of calling back into these members, which would recurse.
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

    Private Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' Every descriptor returned by GetProperties reports the collection itself as the owning
    ''' object.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' The attributes filter is never read. The result has one ComponentDescriptor per list
    ''' position, each given that position's element and its index. An empty list gives count =
    ''' -1, so the loop does not run and an empty collection is returned.
    ''' </summary>
    Private Overloads Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim i As Integer
        Dim count As Integer = Me.List.Count - 1

        Dim props As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
        'add properties
        For i = 0 To count Step i + 1
            ' A new three-element array (upper bound 2) is built for each component.
            Dim oCustomAttributes(2) As System.Attribute
            oCustomAttributes(0) = New DescriptionAttribute(oResManager.GetString("EditComponentProperties"))
            ' Sets BlockEditorButtons as the UITypeEditor for each row.
            oCustomAttributes(1) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            ' ComponentConverter controls how each row's value is converted for display in the
            ' grid.
            oCustomAttributes(2) = New TypeConverterAttribute(GetType(ComponentConverter))

            Dim itemdes As New ComponentDescriptor(Me.List(i), i, oCustomAttributes)

            props.Add(itemdes)
        Next
        Return props
    End Function
    ''' <summary>
    ''' Goes through the interface to the attribute-taking overload. The one-element array it
    ''' passes is not read there.
    ''' </summary>
    Private Overloads Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return CType(Me, ICustomTypeDescriptor).GetProperties(New Attribute(0) {})
    End Function
#End Region


End Class
