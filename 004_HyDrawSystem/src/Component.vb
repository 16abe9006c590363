Imports System.ComponentModel
Imports System.Drawing.Design
Imports VestLocalization

''' <summary>
''' 组件类
''' </summary>
Public Class Component
    Inherits ComponentBase
    Implements ICustomTypeDescriptor

#Region "私有变量"
    ''' <summary>
    ''' Supplies localized text: the "ItemID" string for the initial symbol and the "ModelData"
    ''' display name for the model data row in the property grid.
    ''' </summary>
    Private oresManager As New ResManager  '资源管理器
#End Region

#Region "构造函数"
    ''' <summary>
    ''' 无具体参数的构造函数
    ''' </summary>

    Public Sub New()
        ' Every new component starts with a symbol built from the localized "ItemID" text, so
        ' GetPropertyCollection always has a symbol to describe without a null check.
        PropSymbol = New Symbol(oresManager.GetString("ItemID"))
    End Sub
#End Region

#Region "属性浏览器"
    ''' <summary>
    ''' 设置属性浏览器
    ''' </summary>
    Private Function GetPropertyCollection(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' Builds the grid rows in a fixed order: symbol, design data, model data, accessories,
        ' then linked data. The attributes argument is ignored, so every caller gets the same
        ' rows. Passing Nothing gives an empty collection that can still be added to.
        Dim pdc As New PropertyDescriptorCollection(Nothing)
        '先处理图形数据（编辑器，描述，具体是变量，类型转换器，别名）
        Dim SymbolAttributes(1) As System.Attribute
        ' The editor is named by its assembly-qualified type name with UITypeEditor as its
        ' base, so the grid loads BlockEditorButtons by name when the row's button is used.
        SymbolAttributes(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
        SymbolAttributes(1) = New TypeConverterAttribute(GetType(SymbolConverter))
        ' The symbol row is always added, relying on the constructor having set PropSymbol.
        Dim pd As New SymbolDescriptor(MyBase.PropSymbol, SymbolAttributes)
        pdc.Add(pd)
        '再处理设计数据
        Dim DesignDataAttributes(1) As System.Attribute
        DesignDataAttributes(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
        DesignDataAttributes(1) = New TypeConverterAttribute(GetType(ModelAndDesignDataConverter))
        ' Design data gets a row only when it exists; with PropDesignData Nothing the grid
        ' simply shows no design data row.
        If Not PropDesignData Is Nothing Then
            Dim DesignDatas As New DesignDataDescriptor(PropDesignData, DesignDataAttributes)
            pdc.Add(DesignDatas)
        End If
        '再处理模型数据
        Dim ModelDatas As New ModelDataDescriptor(PropModelData, oresManager.GetString("ModelData"), DesignDataAttributes)
        ' Model data is added unconditionally and reuses the design data attributes, so it
        ' gets the same editor button and ModelAndDesignDataConverter, labelled with the
        ' localized "ModelData" text.
        pdc.Add(ModelDatas)
        '再处理附件
        If Not PropAccessories Is Nothing Then
            ' A fresh attribute array is built only when accessories exist, so no attributes
            ' are allocated for components without them.
            Dim AccessoriesAttributes(1) As System.Attribute
            AccessoriesAttributes(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            AccessoriesAttributes(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim AccessoriesCol As New AccessoriesColDescriptor(PropAccessories, AccessoriesAttributes)
            pdc.Add(AccessoriesCol)
        End If
        '再处理链接数据
        If Not PropLinkedData.LinkedDocuments Is Nothing Or Not PropLinkedData.LinkedGeometries Is Nothing Then
            ' The row appears when either linked documents or linked geometries is set. VB's
            ' Or evaluates both tests, so both lists are read even when the first is already
            ' non-null.
            Dim LinkedDataAttributes(1) As System.Attribute
            LinkedDataAttributes(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            LinkedDataAttributes(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim LinkedDatas As New LinkedDataDescriptor(PropLinkedData, LinkedDataAttributes)
            pdc.Add(LinkedDatas)
        End If
        ' The order of Add calls above is the order the rows are stored in the collection; for
        ' example, with only symbol and model data present the collection holds two
        ' descriptors.
        Return pdc
    End Function

    ''' <summary>
    ''' These descriptor members pass True for noCustomTypeDesc, so TypeDescriptor uses plain
    ''' reflection instead of calling back into this class, which would otherwise recurse
    ''' endlessly.
    ''' </summary>
    Private Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Private Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Private Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Private Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Private Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Private Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Private Function GetEvents1() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    ''' <summary>
    ''' The parameterless overload forwards a one-element array holding Nothing; since
    ''' GetPropertyCollection ignores its argument, the result matches the filtered call.
    ''' </summary>
    Private Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim attributes(0) As System.Attribute
        Return GetPropertyCollection(attributes)
    End Function
    ''' <summary>
    ''' Returning Me makes every row's get and set act on this component.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
#End Region

End Class

''' <summary>
''' Typed list of Connection objects over CollectionBase that subscribes to each item's change
''' events and re-raises them as its own, so listeners attach once to the collection instead of
''' to every line.
''' </summary>
Public Class Connections
    Inherits System.Collections.CollectionBase
    Implements ICustomTypeDescriptor

#Region "内部变量"
    ''' <summary>
    ''' Supplies the localized description text shown for each connection row in the grid.
    ''' </summary>
    Private oResManager As New ResManager
#End Region

#Region "ICollection"

    ''' <summary>
    ''' Hooks all nine change events before storing the item, so its changes are relayed from
    ''' the moment it is in the list. A Nothing item fails at the first AddHandler, and adding
    ''' the same connection twice subscribes twice, so each of its changes is then re-raised
    ''' twice.
    ''' </summary>
    Public Sub Add(ByVal Item As Connection)
        '绑定事件
        AddHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        AddHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        AddHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        AddHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        AddHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        AddHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        AddHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        AddHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
        AddHandler Item.PhysicalConnectionChanged, AddressOf HandlePhysicalConnectionChanged

        ' Goes through CollectionBase's inner IList, so the base class's insert and validate
        ' hooks run.
        List.Add(Item)
    End Sub

    ''' <summary>
    ''' An index outside 0 to Count - 1 makes the underlying list throw
    ''' ArgumentOutOfRangeException on both get and set.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Connection
        Get
            Return CType(List(index), Connection)
        End Get
        Set(ByVal value As Connection)
            DetachHandlers(CType(List(index), Connection))
            '重新绑定事件
            AddHandler value.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
            ' The replacing value gets the same nine subscriptions as in Add, so its changes
            ' are relayed like those of any added item.
            AddHandler value.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
            AddHandler value.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
            AddHandler value.DisplayStateChanged, AddressOf HandleDisplayStateChanged
            AddHandler value.ItemIDChanged, AddressOf HandleItemIDChanged
            AddHandler value.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
            AddHandler value.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
            AddHandler value.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
            AddHandler value.PhysicalConnectionChanged, AddressOf HandlePhysicalConnectionChanged

            ' Replaces the entry in place, keeping the position used by the grid row for that
            ' index.
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' 获取识别码的相应图形对象
    ''' </summary>
    ''' <param name="SymbolNameID">图形识别码</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ItembyNameID(ByVal SymbolNameID As String) As Connection
        Get
            ' Linear scan in list order that returns the first connection whose symbol ShapeID
            ' matches, or Nothing if none does. The loop variable is Object, so Symbol and
            ' ShapeID are resolved late-bound at run time.
            For Each obj In List
                'obj 为实例图像
                If obj.Symbol.ShapeID = SymbolNameID Then
                    Return obj
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Removes only the first matching connection. The immediate Exit Sub also keeps the For
    ''' Each from advancing after the list has changed, which would make the enumerator throw.
    ''' With no match the list is left unchanged.
    ''' </summary>
    Public Sub RemoveItembyNameID(ByVal SymbolNameID As String)
        For Each obj In List
            'obj 为实例图像
            If obj.Symbol.ShapeID = SymbolNameID Then
                DetachHandlers(CType(obj, Connection))
                List.Remove(obj)
                Exit Sub
            End If
        Next
    End Sub

    Private Sub DetachHandlers(ByVal Item As Connection)
        RemoveHandler Item.BalloonTypeChanged, AddressOf HandleBalloonTypeChanged
        RemoveHandler Item.SymbolTypeChanged, AddressOf HandleSymbolTypeChanged
        RemoveHandler Item.DesignDataValeChanged, AddressOf HandleDesignDataValeChanged
        RemoveHandler Item.DisplayStateChanged, AddressOf HandleDisplayStateChanged
        RemoveHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        RemoveHandler Item.ModelDataValeChanged, AddressOf HandleModelDataValueChanged
        RemoveHandler Item.AccesryModelDataChanged, AddressOf HandleAccessoriesMdoelDataValueChanged
        RemoveHandler Item.AccesryItemIDChanged, AddressOf HandleAccessoriesItemIDChanged
        RemoveHandler Item.PhysicalConnectionChanged, AddressOf HandlePhysicalConnectionChanged
    End Sub

#End Region

#Region "事件"
    ''' <summary>
    ''' Each relayed event is raised with the collection as sender; the connection that actually
    ''' changed travels in the event args' ObjectChanged.
    ''' </summary>
    Public Event BalloonTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event SymbolTypeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event DesignDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event ModelDataValeChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)
    Public Event DisplayStateChanged(ByVal sender As Object, ByVal e As ObjectDiaplayStateChangedEventArgs)
    Public Event AccesryItemIDChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)
    Public Event AccesryModelDataChanged(ByVal sender As Object, ByVal e As ObjectAccesryChangedEventArgs)
    Public Event PhysicalConnectionChanged(ByVal sender As Object, ByVal e As ObjectPropertyChangedEventArgs)

    '事件处理部分
    Private Sub HandleBalloonTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        ' Wraps the connection's notice: the original sender becomes ObjectChanged, and the
        ' property name and old value are copied across unchanged.
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent BalloonTypeChanged(Me, NewE)
    End Sub
    ''' <summary>
    ''' Same relay pattern as the balloon handler, raised as PhysicalConnectionChanged.
    ''' </summary>
    Private Sub HandlePhysicalConnectionChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent PhysicalConnectionChanged(Me, NewE)
    End Sub
    ''' <summary>
    ''' Same relay pattern, raised as SymbolTypeChanged.
    ''' </summary>
    Private Sub HandleSymbolTypeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent SymbolTypeChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Same relay pattern, raised as ItemIDChanged.
    ''' </summary>
    Private Sub HandleItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent ItemIDChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Same relay pattern, raised as DesignDataValeChanged.
    ''' </summary>
    Private Sub HandleDesignDataValeChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent DesignDataValeChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Display state changes arrive with DiaplayStateChangedEventArgs and leave as
    ''' ObjectDiaplayStateChangedEventArgs, but copy the same three fields as the other
    ''' handlers.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)
        Dim NewE As New ObjectDiaplayStateChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent DisplayStateChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Same relay pattern, raised as ModelDataValeChanged.
    ''' </summary>
    Private Sub HandleModelDataValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim NewE As New ObjectPropertyChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.OldValue = e.OldValue
        RaiseEvent ModelDataValeChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Accessory notices additionally carry AccessryChanged, copied so listeners know which
    ''' accessory of the connection changed.
    ''' </summary>
    Private Sub HandleAccessoriesItemIDChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim NewE As New ObjectAccesryChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.AccessryChanged = e.AccessryChanged
        NewE.OldValue = e.OldValue
        RaiseEvent AccesryItemIDChanged(Me, NewE)

    End Sub
    ''' <summary>
    ''' Same accessory relay as the item ID handler, raised as AccesryModelDataChanged.
    ''' </summary>
    Private Sub HandleAccessoriesMdoelDataValueChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
        Dim NewE As New ObjectAccesryChangedEventArgs
        NewE.ObjectChanged = sender
        NewE.PropertyChanged = e.PropertyChanged
        NewE.AccessryChanged = e.AccessryChanged
        NewE.OldValue = e.OldValue
        RaiseEvent AccesryModelDataChanged(Me, NewE)

    End Sub
#End Region

#Region "属性浏览器"

    ''' <summary>
    ''' As in Component, these members pass True so TypeDescriptor uses reflection and does not
    ''' recurse into this descriptor.
    ''' </summary>
    Private Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Private Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Private Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Private Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Private Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Private Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Private Function GetEvents1() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    ''' <summary>
    ''' Returning Me makes the collection the owner of every connection row.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    Private Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' Builds one grid row per stored connection; the attributes argument is ignored. An
        ' empty list yields an empty collection, so the grid shows no rows.
        Dim pdc As New PropertyDescriptorCollection(Nothing)
        Dim Index As Integer
        For Index = 0 To List.Count - 1
            '连接线的浏览器属性
            Dim ConsAttributes(2) As System.Attribute
            ' A new attribute array is made on each pass, so every row gets its own instances,
            ' with the localized "EditConnectionProperties" text as its description.
            ConsAttributes(0) = New DescriptionAttribute(oResManager.GetString("EditConnectionProperties"))
            ConsAttributes(1) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(UITypeEditor))
            ConsAttributes(2) = New TypeConverterAttribute(GetType(ConnectionConverter))
            ' The descriptor gets both the connection and its index; for example, three
            ' connections give rows with indexes 0, 1 and 2, in list order.
            Dim pd As New ConnectionDescriptor(List(Index), Index, ConsAttributes)
            pdc.Add(pd)
        Next
        Return pdc
    End Function
    ''' <summary>
    ''' The parameterless overload forwards a one-element array holding Nothing, producing the
    ''' same rows as the filtered call.
    ''' </summary>
    Private Function GetProperties1() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim attributes(0) As System.Attribute
        Return GetProperties(attributes)
    End Function
#End Region

End Class
