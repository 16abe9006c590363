Option Strict On
Option Explicit On

Imports VestLocalization

''' <summary>
''' Presents an item's linked documents and CAD model files to a property grid as exactly two custom
''' rows, by supplying its own property list instead of the one reflection would build from its
''' public properties.
''' </summary>
Public Class LinkedData
    Implements ComponentModel.ICustomTypeDescriptor
    ''' <summary>
    ''' Supplies the localized row captions "Documents" and "CadModel" used in GetProperties.
    ''' </summary>
    Dim oResManager As VestLocalization.ResManager = New VestLocalization.ResManager
    Private PropLinkedGeometries As LinkedDocuments
    ''' <summary>
    ''' Either collection may stay Nothing, and GetProperties then leaves its row out of the grid.
    ''' </summary>
    Public Property LinkedGeometries As LinkedDocuments
        Get
            Return PropLinkedGeometries
        End Get
        Set(value As LinkedDocuments)
            PropLinkedGeometries = value
        End Set
    End Property
    Private PropLinkedDocs As LinkedDocuments

    Public Property LinkedDocuments As LinkedDocuments
        Get
            Return PropLinkedDocs
        End Get
        Set(value As LinkedDocuments)
            PropLinkedDocs = value
        End Set
    End Property

    ''' <summary>
    ''' The True argument in these TypeDescriptor calls skips this ICustomTypeDescriptor
    ''' implementation and reads the default reflection-based metadata; without it each call would
    ''' come back into this class and recurse without end.
    ''' </summary>
    Private Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
        Return ComponentModel.TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
        Return ComponentModel.TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
        Return ComponentModel.TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
        Return ComponentModel.TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
        Return ComponentModel.TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
        Return ComponentModel.TypeDescriptor.GetDefaultProperty(Me, True)
    End Function

    Private Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
        Return ComponentModel.TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return ComponentModel.TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
        Return ComponentModel.TypeDescriptor.GetEvents(Me, True)
    End Function

    ''' <summary>
    ''' The grid uses the returned object as the target when it reads or writes values through the
    ''' descriptors built below, so every row is bound to this instance.
    ''' </summary>
    Private Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' The attributes filter is ignored, so the same rows come back whatever is passed. Documents
    ''' are added before CAD models, and that is the row order in the grid.
    ''' </summary>
    Private Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Dim oSeqDescrip As LinkedDocsColDescriptor
        ' One array is shared by both rows. It gives each row the BlockEditorButtons editor and
        ' the LinkedDocumentsColConverter converter, which renders the collection summary and
        ' makes the row expandable.
        Dim oPropAttributes(1) As System.Attribute
        Dim oDocDescrip As LinkedDocsColDescriptor

        Dim oDescriptorCol As New System.ComponentModel.PropertyDescriptorCollection(Nothing)
        ' The editor is named by its assembly-qualified string, which the component model resolves
        ' to a type when the grid asks for an editor.
        oPropAttributes(0) = New System.ComponentModel.EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        oPropAttributes(1) = New System.ComponentModel.TypeConverterAttribute(GetType(LinkedDocumentsColConverter))
        If Not LinkedDocuments Is Nothing Then
            oSeqDescrip = New LinkedDocsColDescriptor(LinkedDocuments, oResManager.GetString("Documents"), oPropAttributes)
            oDescriptorCol.Add(oSeqDescrip)
        End If
        If Not LinkedGeometries Is Nothing Then
            oDocDescrip = New LinkedDocsColDescriptor(LinkedGeometries, oResManager.GetString("CadModel"), oPropAttributes)

            oDescriptorCol.Add(oDocDescrip)
        End If
        Return oDescriptorCol
    End Function

    ''' <summary>
    ''' Forwards with an empty filter so both overloads return the same two rows.
    ''' </summary>
    Private Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
        Return CType(Me, System.ComponentModel.ICustomTypeDescriptor).GetProperties(New System.Attribute(0) {})
    End Function
End Class
