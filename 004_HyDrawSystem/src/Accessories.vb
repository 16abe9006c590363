Imports System.ComponentModel


''' <summary>
''' Holds a sorted list of Accessory objects and shows them in a property grid, one row each. Add
''' places every item at its sorted position, by ItemID or by NameID. It also wires the item's three
''' events to private handlers, which raise them again with the collection as sender and the item in
''' the event arguments. RemoveItem takes an item out and then lowers the numeric suffix of the
''' NameIDs from its former position onwards. The grid reaches the items through the custom type
''' descriptor, which builds one AccessoryDescriptor per list position on every request.
''' </summary>
Public Class Accessories
    Inherits CollectionBase
    Implements ICustomTypeDescriptor
    ''' <summary>
    ''' These three events are raised with this collection as sender, and AccessryChanged in the
    ''' arguments carries the Accessory whose model data, item ID or edit request caused them.
    ''' </summary>
    Public Event MdoelDataValueChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
    Public Event MdoelDataEditValueInvoked(ByVal sender As Object, ByVal e As AccesryPropertyChangedEventArgs)
    ''' <summary>
    ''' Resource lookup that supplies the localized description put on every accessory row in the
    ''' grid.
    ''' </summary>
    Dim oResManager As New VestLocalization.ResManager
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shadows the base Count with the same value taken from List; GetIndex, GetIndexByNameID and
    ''' both sorts read it to bound their loops.
    ''' </summary>
    Public Shadows ReadOnly Property Count() As Integer
        Get
            Return List.Count
        End Get
    End Property

    ''' <summary>
    ''' Indexer by list position. The setter subscribes to the new item's events before storing it,
    ''' so its changes are forwarded like those of items added through Add.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Accessory
        Get
            Return CType(List(index), Accessory)
        End Get
        Set(ByVal value As Accessory)
            DetachItem(CType(List(index), Accessory))
            AddHandler value.MdoelDataValueChanged, AddressOf HandleModelDataValueChanged
            AddHandler value.MdoelDataEditValueInvoked, AddressOf HandleModelDataEditValueInvoked
            AddHandler value.ItemIDChanged, AddressOf HandleItemIDChanged
            List(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Indexer by NameID. Both accessors find the slot with GetIndexByNameID, which returns the
    ''' sorted position for the key rather than searching for an equal NameID, so the slot reached
    ''' depends on IsGreaterInPosition and on the list being in NameID order.
    ''' </summary>
    Default Public Property Item(ByVal NameID As String) As Accessory
        Get
            Return CType(List(GetIndexByNameID(NameID)), Accessory)
        End Get
        Set(ByVal value As Accessory)
            DetachItem(CType(List(GetIndexByNameID(NameID)), Accessory))
            AddHandler value.MdoelDataValueChanged, AddressOf HandleModelDataValueChanged
            AddHandler value.MdoelDataEditValueInvoked, AddressOf HandleModelDataEditValueInvoked
            AddHandler value.ItemIDChanged, AddressOf HandleItemIDChanged
            List(GetIndexByNameID(NameID)) = value
        End Set
    End Property

    ''' <summary>
    ''' Subscribes first, so the item forwards events as soon as it is in the list, then inserts it
    ''' at its sorted position. IsItemIDSort selects ItemID ordering only when the ItemID value is
    ''' not blank; otherwise the item is placed by NameID.
    ''' </summary>
    Public Sub Add(ByVal Item As Accessory, Optional ByVal IsItemIDSort As Boolean = False)
        AddHandler Item.MdoelDataValueChanged, AddressOf HandleModelDataValueChanged
        AddHandler Item.MdoelDataEditValueInvoked, AddressOf HandleModelDataEditValueInvoked
        AddHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
        Dim s As String = Item.ItemID.Value
        ' And does not short-circuit, so Trim runs even when IsItemIDSort is False. An item whose
        ' ItemID is all spaces goes through the NameID branch even with IsItemIDSort True.
        If s.Trim <> String.Empty And IsItemIDSort = True Then
            List.Insert(GetIndex(s), Item)
        Else
            Dim _NameID As String = Item.NameID
            List.Insert(GetIndexByNameID(_NameID), Item)
        End If
    End Sub

    ''' <summary>
    ''' Linear scan returning the first position whose ItemID the given key is not greater than
    ''' according to IsGreaterInPosition, or Count when the key is greater than all of them, so
    ''' inserting there keeps ascending order. List holds Object, so the ItemID member access is
    ''' late-bound.
    ''' </summary>
    Private Function GetIndex(ByVal ItemID As String) As Integer
        Dim intCount As Integer = Count
        ' An empty list gives position 0, the only valid insertion point.
        If intCount = 0 Then Return intCount

        For i As Integer = 0 To intCount - 1
            Dim strTmp As String = List(i).ItemID.Value
            If IsGreaterInPosition(ItemID, strTmp) = False Then
                Return i
            End If
        Next
        Return intCount
    End Function

    ''' <summary>
    ''' Same scan as GetIndex keyed on NameID; it serves insertion, the string indexer and the start
    ''' of renumbering.
    ''' </summary>
    Private Function GetIndexByNameID(ByVal NameID As String) As Integer
        Dim intCount As Integer = Count
        If intCount = 0 Then Return intCount

        For i As Integer = 0 To intCount - 1
            Dim strTmp As String = List(i).NameID
            If IsGreaterInPosition(NameID, strTmp) = False Then
                Return i
            End If
        Next
        Return intCount
    End Function

    ''' <summary>
    ''' Reorders in place. The key chosen should match the one later passed to Add, so that new
    ''' items are inserted into an ordered list.
    ''' </summary>
    Public Sub Sort(Optional ByVal ItemIDSort As Boolean = False)
        If ItemIDSort = True Then
            SortItemIDAscending()
        Else
            SortNameIDAscending()
        End If
    End Sub

    ''' <summary>
    ''' Compares position i with every later position and swaps when IsGreaterInPosition reports the
    ''' earlier key greater, an exchange sort of quadratic cost on the ItemID values.
    ''' </summary>
    Private Sub SortItemIDAscending()
        Dim intCount As Integer = Count
        Dim strItemID As String
        Dim strTmp As String
        Dim j As Integer
        Dim oTmp As Accessory

        For i As Integer = 0 To intCount - 1
            strItemID = List(i).ItemID.Value
            For j = i + 1 To intCount - 1
                strTmp = List(j).ItemID.Value
                If IsGreaterInPosition(strItemID, strTmp) = True Then
                    oTmp = List(i)
                    List(i) = List(j)
                    List(j) = oTmp
                    strItemID = strTmp
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same exchange sort as SortItemIDAscending, keyed on NameID.
    ''' </summary>
    Private Sub SortNameIDAscending()
        Dim intCount As Integer = Count
        Dim strNameID As String
        Dim strTmp As String
        Dim j As Integer
        Dim oTmp As Accessory

        For i As Integer = 0 To intCount - 1
            strNameID = List(i).NameID
            For j = i + 1 To intCount - 1
                strTmp = List(j).NameID
                If IsGreaterInPosition(strNameID, strTmp) = True Then
                    oTmp = List(i)
                    List(i) = List(j)
                    List(j) = oTmp
                    strNameID = strTmp
                End If
            Next
        Next
    End Sub

    Public Sub RemoveAll()
        For Each oAcc As Accessory In List
            DetachItem(oAcc)
        Next
        List.Clear()
    End Sub

    Private Sub DetachItem(ByVal Item As Accessory)
        RemoveHandler Item.MdoelDataValueChanged, AddressOf HandleModelDataValueChanged
        RemoveHandler Item.MdoelDataEditValueInvoked, AddressOf HandleModelDataEditValueInvoked
        RemoveHandler Item.ItemIDChanged, AddressOf HandleItemIDChanged
    End Sub

    ''' <summary>
    ''' Removal and renumbering share one Try with an empty Catch, so any exception ends the
    ''' operation without a signal to the caller and may leave the renumbering partly done.
    ''' </summary>
    Public Sub RemoveItem(ByVal Item As Accessory)
        Try
            List.Remove(Item)
            DetachItem(Item)
            ' Must run after the removal, so the removed item's NameID then points at the position
            ' where the following items now begin.
            UpdateAccessoryIndex(Item)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdateAccessoryIndex(ByVal Item As Accessory)
        ' The removed item's NameID gives the sorted slot it occupied, which is the first position
        ' to renumber.
        Dim Intindex As Integer = GetIndexByNameID(Item.NameID)
        Dim i As Integer
        Dim strAccID As String
        For i = Intindex To List.Count - 1
            Dim strTmp As String = List(i).NameID
            ' Strips the AccessoryID prefix and lowers the number by one. For example, removing
            ' AccessoryID3 from AccessoryID1 to AccessoryID5 turns AccessoryID4 into AccessoryID3
            ' and AccessoryID5 into AccessoryID4, closing the gap.
            strAccID = strTmp.Replace("AccessoryID", "")
            ' CDbl throws on a remainder that is not numeric, and RemoveItem swallows the
            ' exception.
            Dim intNewIndex As Integer = CDbl(strAccID) - 1
            List(i).NameID = "AccessoryID" & intNewIndex
        Next
    End Sub

#Region "ICustomTypeDescriptor explicit interface implementation"

    '
    ' See documentation for ICustomTypeDescriptor
    ' Most methods simply call the corresponding method in TypeDescriptor
    '

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        ' Apart from GetProperties and GetPropertyOwner, each member passes True for
        ' noCustomTypeDescriptor, so TypeDescriptor uses the default reflection data and does not
        ' call back into this implementation.
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        Return TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function


    Private Function System_ComponentModel_ICustomTypeDescriptor_GetEvents1() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        ' The grid treats this collection as the owner of every row descriptor.
        Return Me
    End Function

    ''' <summary>
    ''' Rebuilds the rows on every call, so they follow the current list order. Each row carries its
    ''' list index, a localized description, the BlockEditorButtons editor and AccessoryConverter.
    ''' The attributes filter is not applied.
    ''' </summary>
    Private Overloads Function System_ComponentModel_ICustomTypeDescriptor_GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Dim props As New PropertyDescriptorCollection(CType(Nothing, PropertyDescriptor()))
        Dim j As Integer
        For j = 0 To List.Count - 1
            ' attr(2) declares indices 0 to 2. A fresh array is made for each row, so no two rows
            ' share one.
            Dim attr(2) As System.Attribute
            attr(0) = New System.ComponentModel.DescriptionAttribute(oResManager.GetString("EditAccessory"))
            attr(1) = New System.ComponentModel.EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
            attr(2) = New System.ComponentModel.TypeConverterAttribute(GetType(AccessoryConverter))

            Dim oDx As AccessoryDescriptor = New AccessoryDescriptor(List.Item(j), j, attr)
            props.Add(oDx)
        Next
        Return props
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetProperties1() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' New Attribute(0) {} is a one-element array holding Nothing; the overload ignores it
        ' anyway.
        Return (CType(Me, ICustomTypeDescriptor)).GetProperties(New Attribute(0) {})
    End Function

    ''' <summary>
    ''' Each handler copies the property and old value from the Accessory's arguments and adds the
    ''' Accessory itself as AccessryChanged. It raises the event again with the collection as
    ''' sender, so listeners on the collection learn which item changed.
    ''' </summary>
    Private Sub HandleModelDataValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim PropChangeArgs As New AccesryPropertyChangedEventArgs
        PropChangeArgs.AccessryChanged = sender
        PropChangeArgs.PropertyChanged = e.PropertyChanged
        PropChangeArgs.OldValue = e.OldValue
        RaiseEvent MdoelDataValueChanged(Me, PropChangeArgs)
    End Sub

    ''' <summary>
    ''' Forwards an accessory's model-data edit request in the same way.
    ''' </summary>
    Private Sub HandleModelDataEditValueInvoked(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim PropChangeArgs As New AccesryPropertyChangedEventArgs
        PropChangeArgs.AccessryChanged = sender
        PropChangeArgs.PropertyChanged = e.PropertyChanged
        PropChangeArgs.OldValue = e.OldValue
        RaiseEvent MdoelDataEditValueInvoked(Me, PropChangeArgs)
    End Sub


    ''' <summary>
    ''' Forwards a change of an accessory's ItemID in the same way.
    ''' </summary>
    Private Sub HandleItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
        Dim PropChangeArgs As New AccesryPropertyChangedEventArgs
        PropChangeArgs.AccessryChanged = sender
        PropChangeArgs.PropertyChanged = e.PropertyChanged
        PropChangeArgs.OldValue = e.OldValue
        RaiseEvent ItemIDChanged(Me, PropChangeArgs)
    End Sub

#End Region
End Class
