Imports System.ComponentModel
Imports System.Xml.Serialization
Imports VestLocalization

''' <summary>
''' Exposes a connection to a property grid through a hand-built property list, so the grid shows
''' grouped child objects instead of the class's reflected public properties.
''' </summary>
Public Class Connection
    Inherits ComponentBase
    Implements ICustomTypeDescriptor

    ' Methods
    Dim oresManager As ResManager = New ResManager
    ''' <summary>
    ''' The constructor replaces any symbol with a new one, so PropSymbol is never Nothing once a
    ''' Connection is built, which lets GetProperties use it without a check.
    ''' </summary>
    Public Sub New()
        ' Mark1
        Me.PropSymbol = New Symbol(("Item ID"))
        Me.PropSymbol.SymbolType = New PropertySpec("ConnectionLineType", ("Connection"), False, ("Pressure"))
        Me.PropSymbol.ConnectionNet = "No Net"
    End Sub
    ''' <summary>
    ''' These delegating members pass True as noCustomTypeDesc, so TypeDescriptor reads the class
    ''' metadata by reflection instead of calling back into this ICustomTypeDescriptor, which would
    ''' recurse without end.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function
    Private Function ICustomTypeDescriptor_GetEditor(editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function
    Private Function ICustomTypeDescriptor_GetEvents(attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function
    Private Function ICustomTypeDescriptor_GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function
    ''' <summary>
    ''' Returns the Connection for every descriptor, so editors and converters always receive this
    ''' object as the owner, even for groups whose values live in PropSymbol, PropDesignData or the
    ''' other child objects.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetPropertyOwner(pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function
    ''' <summary>
    ''' Builds a new collection on every call, so a group appears or disappears as soon as its
    ''' backing object becomes non-null or null. The attributes argument is never read, so no
    ''' filtering takes place. Groups are added in this order: symbol, design data, model data,
    ''' accessories, linked data.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetProperties(attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim properties As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
        ' Mark2
        ' Create Symbol Descriptor
        Dim propsSym As Attribute() = New Attribute(1) {}
        propsSym(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        propsSym(1) = New TypeConverterAttribute(GetType(SymbolConverter))
        ' The symbol group is added without a null check and relies on the constructor having set
        ' PropSymbol.
        Dim SymDesc As SymbolDescriptor = New SymbolDescriptor(PropSymbol, propsSym)
        properties.Add(SymDesc)
        'Create Engineering Data Descriptor
        Dim props As Attribute() = New Attribute(1) {}
        props(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        props(1) = New TypeConverterAttribute(GetType(ModelAndDesignDataConverter))
        If PropDesignData IsNot Nothing Then
            Dim DesignDataDesc As DesignDataDescriptor = New DesignDataDescriptor(PropDesignData, props)
            properties.Add(DesignDataDesc)
        End If
        ' Unlike the other groups, model data is always added, even when PropModelData is Nothing.
        ' Its display label comes from the "ConnectionData" resource string rather than a fixed
        ' name.
        Dim ModelDataDesc As ModelDataDescriptor = New ModelDataDescriptor(PropModelData, oresManager.GetString("ConnectionData"), props)
        properties.Add(ModelDataDesc)
        ' The accessories group uses its own collection converter and is skipped while
        ' PropAccessories is Nothing.
        If PropAccessories IsNot Nothing Then
            Dim propsCol As Attribute() = New Attribute(1) {}
            propsCol(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            propsCol(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim ColDesc As AccessoriesColDescriptor = New AccessoriesColDescriptor(PropAccessories, propsCol)
            properties.Add(ColDesc)
        End If
        ' PropLinkedData itself must be non-null here because its LinkedDocuments member is read
        ' directly. The group is added only when that member holds a value.
        If PropLinkedData.LinkedDocuments IsNot Nothing Or PropLinkedData.LinkedDocuments IsNot Nothing Then
            Dim propsCol As Attribute() = New Attribute(1) {}
            propsCol(0) = New EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            propsCol(1) = New TypeConverterAttribute(GetType(AccessoriesColConverter))
            Dim ColDesc As LinkedDataDescriptor = New LinkedDataDescriptor(PropLinkedData, propsCol)
            properties.Add(ColDesc)
        End If
        Return properties
    End Function
    ''' <summary>
    ''' This overload forwards a one-element array holding Nothing. Because the overload with
    ''' attributes ignores that argument, both overloads return the same groups.
    ''' </summary>
    Private Function ICustomTypeDescriptor_GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return DirectCast(Me, System.ComponentModel.ICustomTypeDescriptor).GetProperties(New Attribute(0) {})
    End Function
End Class
