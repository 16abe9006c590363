' Presents one MiscComponent as a property-grid row bound to the fixed instance given to the
' constructor, not to the object the grid passes in. The caller's zero-based index is used only
' for the fallback caption. The row hands back that instance as its value and drops any
' assignment.
Imports System.ComponentModel

''' <summary>
''' Shows one MiscComponent as a grid row whose value is the component itself, captioned with its
''' item id (or "Component [n]" while it has none). Edits go through the component's own rows.
''' </summary>
Friend Class MiscComponentDescriptor
    Inherits PropertyDescriptor
    Private varMiscComp As MiscComponent
    Private varIndex As Integer
    Private oResManager As New VestLocalization.ResManager

    ''' <summary>
    ''' The base name is the component's ToString at construction time; the grid shows DisplayName
    ''' instead.
    ''' </summary>
    Sub New(ByVal PropMiscComp As MiscComponent, ByVal Index As Integer, ByVal attrs() As System.Attribute)
        MyBase.New(PropMiscComp.ToString, attrs)
        varMiscComp = PropMiscComp
        varIndex = Index
    End Sub

    Public Overrides ReadOnly Property DisplayName As String
        Get
            ' A symbol with a non-empty item id gives the caption; otherwise the index does.
            If varMiscComp.Symbol IsNot Nothing AndAlso varMiscComp.Symbol.ItemID.Value <> String.Empty Then
                Return varMiscComp.Symbol.ItemID.Value
            End If
            ' Rows are numbered from one: index 2 gives the localized "Component" text followed by
            ' " [3]".
            Return oResManager.GetString("Component") & " [" & (varIndex + 1).ToString & "]"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varMiscComp.GetType
        End Get
    End Property

    ''' <summary>
    ''' The runtime type of the component is reported, so the grid picks the converter and editor
    ''' declared on that class.
    ''' </summary>
    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varMiscComp.GetType
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The component argument is ignored; the row always yields the held instance.
    ''' </summary>
    Public Overrides Function GetValue(ByVal component As Object) As Object
        Return varMiscComp
    End Function

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub ResetValue(ByVal component As Object)
    End Sub

    ''' <summary>
    ''' With SetValue and ResetValue empty and CanResetValue False, writing or resetting the row
    ''' leaves the held component as it was.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
    End Sub

    ''' <summary>
    ''' False means the grid never shows the value as changed from a default.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
        Return False
    End Function
End Class
