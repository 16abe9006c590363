Imports System.ComponentModel
Imports VestLocalization
''' <summary>
''' Collection of DisplayPropertySpec items that also acts as its own type descriptor, so a
''' property grid lists one row per item instead of the collection's real members. The
''' class-level converter is the one the grid uses for the collection as a whole.
''' </summary>
<TypeConverterAttribute(GetType(DisplayPropertiesColConverter))> _
Public Class DisplayProperties
    Inherits CollectionBase
    Implements ICustomTypeDescriptor
    ''' <summary>
    ''' Used only to look up the localised description attached to every grid row.
    ''' </summary>
    Private oresManager As New ResManager
    ''' <summary>
    ''' Raised once for every Visible assignment on any spec added through this class. The
    ''' sender is this collection, and the spec's own event args are passed through unchanged.
    ''' </summary>
    Public Event PropertyDisplayStateChanged(ByVal Sender As Object, ByVal e As DiaplayStateChangedEventArgs)
    Public ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property
    ''' <summary>
    ''' Linear search by InternalName that returns the first match, or Nothing when none
    ''' matches. The setter replaces every matching entry and hooks the new spec's event; it
    ''' does nothing if no entry has that name.
    ''' </summary>
    Default Public Property Item(ByVal InternalName As String) As DisplayPropertySpec
        Get
            For iLoop As Integer = 0 To List.Count - 1
                If List(iLoop).InternalName = InternalName Then
                    Return DirectCast(List(iLoop), DisplayPropertySpec)
                End If
            Next
            Return Nothing
        End Get
        Set(ByVal value As DisplayPropertySpec)
            For iLoop As Integer = 0 To List.Count - 1
                If List(iLoop).InternalName = InternalName Then
                    RemoveHandler DirectCast(List(iLoop), DisplayPropertySpec).DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
                    AddHandler value.DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
                    List(iLoop) = value
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' An empty collection yields Nothing. Otherwise the index goes straight to the underlying
    ''' list, so an out-of-range index raises that list's exception; for example, with two items
    ''' Item(1) returns the second and Item(2) throws.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As DisplayPropertySpec
        Get
            If Count > 0 Then
                Return DirectCast(List(index), DisplayPropertySpec)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As DisplayPropertySpec)
            RemoveHandler DirectCast(List(index), DisplayPropertySpec).DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
            AddHandler value.DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the matching spec's DisplayState to Boolean. When no entry matches, the getter
    ''' finishes without a Return and so yields False, the same as for an empty collection.
    ''' </summary>
    Public ReadOnly Property PropertyVisible(ByVal InternalName As String) As Boolean
        Get
            If Me.Count > 0 Then
                For iLoop As Integer = 0 To List.Count - 1
                    If List(iLoop).InternalName = InternalName Then
                        Return List(iLoop).Visible
                    End If
                Next
            Else
                Return False
            End If
        End Get

    End Property
    ''' <summary>
    ''' CBool turns any nonzero DisplayState into True, which the spec constructor then maps
    ''' back to Show or Hide.
    ''' </summary>
    Public Sub Add(ByVal InternalName As String, ByVal DisplayNAme As String, ByVal Visible As DisplayState)
        Dim oItem As New DisplayPropertySpec(InternalName, DisplayNAme, CBool(Visible))
        ' Each added spec must be hooked here so that its visibility changes surface through
        ' PropertyDisplayStateChanged.
        AddHandler oItem.DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
        MyBase.List.Add(oItem)
        ' Only clears the local reference; the list keeps the item.
        oItem = Nothing
    End Sub
    Public Sub Add(ByVal DispPropSpec As DisplayPropertySpec)
        AddHandler DispPropSpec.DisplayStateChanged, AddressOf Me.HandleDisplayStateChanged
        MyBase.List.Add(DispPropSpec)
    End Sub
    '-------------------------------------------- ICustomTypeDescriptor impl --------------------------

    ''' <summary>
    ''' Get Class Name
    ''' </summary>
    ''' <returns>String</returns>
    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        ' Passing True makes TypeDescriptor skip this class's custom descriptor, which avoids
        ' calling back into these methods. The other pass-through members below rely on the
        ' same flag.
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetAttributes() As System.ComponentModel.AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function


    Private Function GetConverter() As System.ComponentModel.TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' Every descriptor reports the collection itself as its owner.
        Return Me
    End Function

    ''' <summary>
    ''' [ICustomTypeDescriptor interface implementation] Returns props
    ''' </summary>
    ''' <param name="attributes">Array of attributes</param>
    ''' <returns>PropertyDescriptorCollection</returns>
    ''' <remarks>used to set filter on properties</remarks>
    Private Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        ' The incoming attribute filter is not used. Each spec becomes one descriptor carrying
        ' a single localised description, and the descriptors follow list order.
        Dim props As New PropertyDescriptorCollection(Nothing)
        For iloop As Integer = 0 To List.Count - 1
            ' ReDim allocates a fresh one-element array on each pass, so no two descriptors
            ' share the same array.
            ReDim attributes(0)
            attributes(0) = New System.ComponentModel.DescriptionAttribute(oresManager.GetString("EditDisplayProperties"))
            Dim propdesc As New DisplyPropertySpecDescriptor(DirectCast(List(iloop), DisplayPropertySpec), attributes)
            props.Add(propdesc)
        Next
        Return props
    End Function

    ''' <summary>
    ''' [ICustomTypeDescriptor interface implementation] Returns props
    ''' </summary>
    ''' <returns>PropertyDescriptorCollection</returns>
    Private Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' The private implementation is reached through an interface cast. The one-element
        ' array passed here is replaced inside the other overload anyway.
        Return DirectCast(Me, ICustomTypeDescriptor).GetProperties(New System.Attribute(0) {})
    End Function

    ''' <summary>
    ''' Forwards a spec's change with the collection as sender; e.PropertyChanged still
    ''' identifies which spec changed.
    ''' </summary>
    Private Sub HandleDisplayStateChanged(ByVal sender As Object, ByVal e As DiaplayStateChangedEventArgs)
        RaiseEvent PropertyDisplayStateChanged(Me, e)
    End Sub
End Class


Public NotInheritable Class EnumExtensions
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Reads the DescriptionAttribute on the enum member matching ovalue and uses its text as a
    ''' resource key, returning the localised string. It returns Nothing when the value is not a
    ''' defined member or the member has no DescriptionAttribute.
    ''' </summary>
    Public Shared Function GetDescription(ByVal ovalue As DisplayState) As String
        Dim oresManager As New ResManager
        Dim fi As System.Reflection.FieldInfo
        Dim t As Type = ovalue.GetType
        ' Enum.GetName returns Nothing for a value that matches no member, such as a cast
        ' integer outside the enum.
        Dim name As String = [Enum].GetName(t, ovalue)

        If Not name Is Nothing Then
            fi = t.GetField(name)
            If Not fi Is Nothing Then
                Dim da As System.ComponentModel.DescriptionAttribute = _
                  DirectCast(Attribute.GetCustomAttribute( _
                    fi, GetType(System.ComponentModel.DescriptionAttribute)), System.ComponentModel.DescriptionAttribute)
                If Not da Is Nothing Then
                    Return oresManager.GetString(da.Description)
                End If
            End If
        End If
        Return Nothing
    End Function
End Class
