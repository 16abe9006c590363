Imports System.ComponentModel


''' <summary>
''' Keeps PropertySpec entries in a CollectionBase list and acts as its own type descriptor, so a
''' property grid shows each entry as a separate row instead of the members of this class. Change
''' events from each entry are passed on through the two events below.
''' </summary>
Public Class Properties
Inherits CollectionBase
    Implements ICustomTypeDescriptor


    ''' <summary>
    ''' Raised whenever an entry that was subscribed through AddProperty or an Item setter raises
    ''' ValueChanged. The sender becomes this collection, and the event args are passed on
    ''' unchanged.
    ''' </summary>
    Public Event PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
    ''' <summary>
    ''' Passes on an entry's EditValueFromMasterListInvoked in the same way, with this collection as
    ''' the sender.
    ''' </summary>
    Public Event PropertyEditValueFromMasterListInvoked(sender As Object, e As PropertyValueChangedEventArgs)

    Public ReadOnly Property PropertyCount As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' The getter returns Nothing rather than throwing when the list is empty or the index is at or
    ''' past Count. The setter subscribes the new entry and replaces the slot in place, without
    ''' re-sorting by SortKey.
    ''' </summary>
    Default Public Property Item(index As Integer) As PropertySpec
        Get
            If List.Count > 0 And index < List.Count Then
                Return CType(List(index), PropertySpec)
            Else
                Return Nothing
            End If
        End Get
        Set(value As PropertySpec)
            DetachProperty(CType(List(index), PropertySpec))
            AddHandler value.ValueChanged, AddressOf HandleValueChanged
            AddHandler value.EditValueFromMasterListInvoked, AddressOf HandleValueEditorInvoked
            List.Item(index) = value
        End Set
    End Property

    Default Public Property Item(ByVal InternalName As String) As PropertySpec
        Get
            ' Both sides are upper-cased, so "Pump" finds an entry whose InternalName is "PUMP".
            ' List items are Object, so InternalName is read late-bound. The first match wins, and
            ' Nothing means no match.
            InternalName = InternalName.ToUpper
            For Index As Integer = 0 To List.Count - 1
                If List(Index).InternalName.ToUpper = InternalName Then
                    Return List(Index)
                End If
            Next
            Return Nothing
        End Get
        Set(value As PropertySpec)
            ' Every entry whose InternalName matches is replaced. If none matches, the value is
            ' dropped, not appended.
            InternalName = InternalName.ToUpper
            For Index As Integer = 0 To List.Count - 1
                If List(Index).InternalName.ToUpper = InternalName Then
                    DetachProperty(CType(List(Index), PropertySpec))
                    AddHandler value.ValueChanged, AddressOf HandleValueChanged
                    AddHandler value.EditValueFromMasterListInvoked, AddressOf HandleValueEditorInvoked
                    List.Item(Index) = value
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Tests InternalName first and then the display Name, both case-insensitively. A string equal
    ''' to either one counts, so "flow" is True when an entry is named "Flow".
    ''' </summary>
    Public ReadOnly Property PropertyExists(ByVal InternalName As String) As Boolean
        Get
            InternalName = InternalName.ToUpper
            For Index As Integer = 0 To List.Count - 1
                If List(Index).InternalName.ToUpper = InternalName Then
                    Return True
                End If
            Next
            For Index As Integer = 0 To List.Count - 1
                If List(Index).Name.ToUpper = InternalName Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Unlike Item and PropertyExists, this lookup applies no upper-casing. The comparison follows
    ''' the project's string compare setting, and it returns the first match or Nothing.
    ''' </summary>
    Public Function GetPropertyByName(ByVal Name As String) As PropertySpec
        For Index As Integer = 0 To List.Count - 1
            Dim CProperty As PropertySpec = CType(List(Index), PropertySpec)
            If CProperty.Name = Name Then Return CProperty
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same first-match search as GetPropertyByName, but on InternalName and without upper-casing.
    ''' </summary>
    Public Function GetPropertyByInternalName(ByVal InternalName As String) As PropertySpec
        For Index As Integer = 0 To List.Count - 1
            Dim CProperty As PropertySpec = CType(List(Index), PropertySpec)
            If CProperty.InternalName = InternalName Then Return CProperty
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes only the first entry with this InternalName and does nothing if there is none. The
    ''' loop bound is fixed when the loop starts, so Exit Sub keeps it from indexing past the
    ''' shortened list.
    ''' </summary>
    Public Sub RemoveProperty(ByVal InternalName As String)
        For Index As Integer = 0 To List.Count - 1
            If List(Index).InternalName = InternalName Then
                DetachProperty(CType(List(Index), PropertySpec))
                List.Remove(List(Index))
                Exit Sub
            End If
        Next
    End Sub

    Private Sub DetachProperty(ByVal OldProperty As PropertySpec)
        If OldProperty Is Nothing Then Return
        RemoveHandler OldProperty.ValueChanged, AddressOf HandleValueChanged
        RemoveHandler OldProperty.EditValueFromMasterListInvoked, AddressOf HandleValueEditorInvoked
    End Sub

    ''' <summary>
    ''' Does an insertion sort: the entry goes before the first one with a strictly greater SortKey.
    ''' With keys 1,3,3,5, adding 3 inserts it at index 3, giving 1,3,3,3,5. Equal keys therefore
    ''' keep the order they were added in. If no key is greater, indexInsert stays at Count and the
    ''' entry is appended.
    ''' </summary>
    Public Sub AddProperty(ByVal CProperty As PropertySpec)
        AddHandler CProperty.ValueChanged, AddressOf HandleValueChanged
        AddHandler CProperty.EditValueFromMasterListInvoked, AddressOf HandleValueEditorInvoked
        If List.Count > 0 Then
            Dim indexInsert As Integer = List.Count
            For i As Integer = 0 To List.Count - 1
                If List.Item(i).SortKey > CProperty.SortKey Then
                    indexInsert = i
                    Exit For
                End If
            Next
            List.Insert(indexInsert, CProperty)
        Else
            List.Add(CProperty)
        End If
    End Sub


#Region "ICustomTypeDescriptor impl"
    ''' <summary>
    ''' The descriptor members below ask TypeDescriptor with noCustomTypeDesc set to True. That
    ''' returns the plain reflected answer for this class and does not recurse back into this
    ''' descriptor.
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

    Private Overloads Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Overloads Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' The grid passes this collection as the component to every PropertySpecDescriptor built in
    ''' GetProperties.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' Builds one PropertySpecDescriptor per entry, in list order, which is SortKey order. The
    ''' attributes filter argument is not used.
    ''' </summary>
    Private Overloads Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim pdc As New PropertyDescriptorCollection(Nothing)
        For Index As Integer = 0 To List.Count - 1
            ' attrs(1) declares two slots. If VALUE is Nothing, both slots stay Nothing.
            Dim attrs(1) As Attribute
            If List(Index).VALUE IsNot Nothing Then
                ' The description text is the entry's current VALUE, converted to a string by late
                ' binding.
                attrs(0) = New DescriptionAttribute(List(Index).vALUE)
                attrs(1) = New TypeConverterAttribute(GetType(PropertySpecConverter))
            End If
            If List(Index).ValueFromMasterList = True Then
                ' Grows the array to three slots and keeps the first two. The editor is then named
                ' by its assembly-qualified type as a UITypeEditor.
                ReDim Preserve attrs(2)
                attrs(2) = New EditorAttribute(GetType(PropSpecEdiValueFromMasterLstEditor).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            End If

            pdc.Add(New PropertySpecDescriptor(List(Index), attrs))
        Next
        Return pdc
    End Function

    Private Overloads Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' Gives the same result as the filtered overload, because that overload ignores the
        ' one-element array passed here.
        Return CType(Me, ICustomTypeDescriptor).GetProperties(New Attribute(0) {})
    End Function

    ''' <summary>
    ''' Swaps the entry sender for this collection, so listeners subscribe once here rather than to
    ''' every entry.
    ''' </summary>
    Private Sub HandleValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
        RaiseEvent PropertyValueChanged(Me, e)
    End Sub

    Private Sub HandleValueEditorInvoked(sender As Object, e As PropertyValueChangedEventArgs)
        RaiseEvent PropertyEditValueFromMasterListInvoked(Me, e)
    End Sub

#End Region

End Class
