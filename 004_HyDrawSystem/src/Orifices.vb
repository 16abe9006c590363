' Holds a symbol's orifices in insertion order and describes itself to TypeDescriptor, so a
' property grid bound to the collection shows one row per orifice instead of the collection's own
' members. Only the property list and the property owner are custom; every other descriptor query
' is passed to TypeDescriptor with its custom-descriptor lookup turned off. Each Orifice keeps an
' id, returned by ToString, and a text size.
Imports System.ComponentModel

''' <summary>
''' The orifices of a symbol. Acts as its own type descriptor, so a property grid lists one row per
''' orifice (OrificeDescriptor) in list order.
''' </summary>
Public Class Orifices
    Inherits CollectionBase
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Add accepts only an Orifice; GetProperties casts every list entry back to Orifice.
    ''' </summary>
    Public Sub Add(ByVal Item As Orifice)
        List.Add(Item)
    End Sub

    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        ' The True argument makes TypeDescriptor skip this class's own ICustomTypeDescriptor,
        ' which would otherwise call straight back into these methods.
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
    ''' Every descriptor gets this collection as its owner, so each orifice row receives the
    ''' collection as its component.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' The attribute filter is ignored and the list is rebuilt on each call, so rows follow the
    ''' collection's current contents and order; an empty collection yields no rows.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim props As New PropertyDescriptorCollection(Nothing)
        For iLoop As Integer = 0 To List.Count - 1
            props.Add(New OrificeDescriptor(DirectCast(List(iLoop), Orifice)))
        Next
        Return props
    End Function

    Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return GetProperties(New Attribute() {})
    End Function
End Class

''' <summary>
''' One orifice of a symbol: its id and its size, edited as text.
''' </summary>
Public Class Orifice
    Public Sub New(ByVal OrificeID As String, ByVal OrificeValue As String)
        ' Assigning through the property means a Nothing size is stored as an empty string.
        Me.OrificeID = OrificeID
        Me.OrificeValue = OrificeValue
    End Sub

    Public Property OrificeID As String

    ''' <summary>
    ''' Never Nothing, because OrificeDescriptor.PropertyType reads its type.
    ''' </summary>
    Public Property OrificeValue As String
        Get
            Return strValue
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            strValue = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as String.Empty, so the getter returns a string even before any set.
    ''' </summary>
    Private strValue As String = String.Empty

    ''' <summary>
    ''' The orifice turns into text as its id, which is Nothing if the constructor received Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return OrificeID
    End Function
End Class
