Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' An ordered list of LinkedDocument entries that a property grid shows as one child row per entry,
''' using the custom property list built in GetProperties.
''' </summary>
Public Class LinkedDocuments
    Inherits System.Collections.CollectionBase
    Implements System.ComponentModel.ICustomTypeDescriptor

    ''' <summary>
    ''' Hides the base Count and returns the same value, read from the inner list.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property
    ''' <summary>
    ''' When the list is empty, the getter returns Nothing for any index instead of failing. When
    ''' the list has entries, an out-of-range index raises the inner list's exception. The setter
    ''' has no such guard.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As LinkedDocument
        Get
            If List.Count > 0 Then
                Return CType(List(index), LinkedDocument)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As LinkedDocument)
            List(index) = Value
        End Set
    End Property
    ''' <summary>
    ''' Entries are appended in call order. That order is also the order of the child rows in the
    ''' grid and of the descriptions in the collection summary.
    ''' </summary>
    Public Sub Add(ByVal Item As LinkedDocument)
        List.Add(Item)
    End Sub
    ''' <summary>
    ''' CollectionBase raises an exception when the entry is not in the list; it is caught and
    ''' dropped here, so removing an absent entry does nothing. Only the first occurrence is
    ''' removed, matched by reference because LinkedDocument does not override Equals.
    ''' </summary>
    Public Sub RemoveItem(ByVal Item As LinkedDocument)
        Try
            List.Remove(Item)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' As in LinkedData, the True argument reads reflection metadata directly so these calls do not
    ''' loop back into this class.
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

    Private Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' Returning the collection makes it the target that the grid hands to each entry descriptor.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' Builds one LinkedDocumentDescriptor per entry, in list order, and ignores the attributes
    ''' filter; an empty list yields no child rows. Each entry gets its own attribute array naming
    ''' the LinkedDocEditor editor and the LinkedDocumentConverter converter.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim oDescriptorCol As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
        For n As Integer = 0 To List.Count - 1
            Dim oPropAttributes(1) As System.Attribute
            oPropAttributes(0) = New System.ComponentModel.EditorAttribute(GetType(LinkedDocEditor).AssemblyQualifiedName, GetType(UITypeEditor))
            oPropAttributes(1) = New System.ComponentModel.TypeConverterAttribute(GetType(LinkedDocumentConverter))
            Dim oNodeDescriptor As New LinkedDocumentDescriptor(List(n), oPropAttributes)
            oDescriptorCol.Add(oNodeDescriptor)
        Next
        Return oDescriptorCol
    End Function

    ''' <summary>
    ''' Forwards with an empty filter so both overloads describe the same entries.
    ''' </summary>
    Private Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return CType(Me, System.ComponentModel.ICustomTypeDescriptor).GetProperties(New System.Attribute(0) {})
    End Function

End Class
