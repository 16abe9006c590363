Imports System.ComponentModel

''' <summary>
''' Represents one accessory: a NameID, component type and code, an application, an ItemID and a
''' Quantity held as PropertySpec objects, plus ModelData and LinkedData. The ItemID spec and the
''' model data are WithEvents fields. Their change and edit-request events are raised again as this
''' object's own events with the Accessory as sender, and Accessories forwards them further. For the
''' property grid, a custom type descriptor exposes either ItemID or Quantity, always ModelData, and
''' LinkedData only when it has documents or geometries.
''' </summary>
Public Class Accessory
    Implements ICustomTypeDescriptor
    ''' <summary>
    ''' The argument objects are passed through unchanged; only the sender is replaced by this
    ''' Accessory.
    ''' </summary>
    Public Event MdoelDataValueChanged(ByVal Sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event MdoelDataEditValueInvoked(ByVal Sender As Object, ByVal e As PropertyValueChangedEventArgs)
    Public Event ItemIDChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs)
    ''' <summary>
    ''' WithEvents: assigning a new ModelData or ItemID through the setters moves the Handles
    ''' methods below to the new object, so forwarding continues. LinkedData is a plain field and
    ''' raises nothing here.
    ''' </summary>
    Private WithEvents PropColModelData As ModelData
    Private WithEvents PropItemID As PropertySpec
    Private PropLinkedData As LinkedData
    ''' <summary>
    ''' Ordering key used by Accessories and the value rewritten by its AccessoryID renumbering.
    ''' </summary>
    Private strNameID As String = String.Empty
    Private CompType As String = String.Empty
    Private CompCode As String = String.Empty
    ''' <summary>
    ''' Defaults to Hydraulic and is kept when the setter receives an empty value.
    ''' </summary>
    Private strApplication As String = "Hydraulic"
    Private propQty As PropertySpec
    ''' <summary>
    ''' Chooses whether the grid shows ItemID or Quantity; GetProperties never shows both.
    ''' </summary>
    Private bolShowItemID As Boolean = True
    Dim oResManager As New VestLocalization.ResManager
    ''' <summary>
    ''' Creates both PropertySpec objects with localized display names and marks Quantity as
    ''' numeric. ModelData and LinkedData are created here, so GetProperties can read them on a new
    ''' instance.
    ''' </summary>
    Public Sub New()
        PropItemID = New PropertySpec("ItemID", oResManager.GetString("ItemID"))
        propQty = New PropertySpec("Quantity", oResManager.GetString("Quantity"), False, 1)
        propQty.Datatype = PropertySpec.EnumDataType.kNumber
        PropColModelData = New ModelData
        PropLinkedData = New LinkedData
    End Sub

    Public Property LinkedData() As LinkedData
        Get
            Return PropLinkedData
        End Get
        Set(ByVal value As LinkedData)
            PropLinkedData = value
        End Set
    End Property

    Public Property ModelData() As ModelData
        Get
            Return PropColModelData
        End Get
        Set(ByVal value As ModelData)
            PropColModelData = value
        End Set
    End Property

    Public Property NameID() As String
        Get
            Return strNameID
        End Get
        Set(ByVal value As String)
            strNameID = value
        End Set
    End Property

    Public Property Quantity() As PropertySpec
        Get
            Return propQty
        End Get
        Set(ByVal value As PropertySpec)
            propQty = value
        End Set
    End Property

    Public Property ShowItemID() As Boolean
        Get
            Return bolShowItemID
        End Get
        Set(ByVal value As Boolean)
            bolShowItemID = value
        End Set
    End Property

    Public Property ComponentType() As String
        Get
            Return CompType
        End Get
        Set(ByVal value As String)
            CompType = value
        End Set
    End Property

    Public Property Application() As String
        Get
            Return strApplication
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing as equal to String.Empty, so both Nothing and an
            ' empty string leave the previous value in place.
            If value <> String.Empty Then strApplication = value
        End Set
    End Property

    Public Property ItemID() As PropertySpec
        Get
            Return PropItemID
        End Get
        Set(ByVal value As PropertySpec)
            PropItemID = value
        End Set
    End Property

    Public Property ComponentCode() As String
        Get
            Return CompCode
        End Get
        Set(ByVal value As String)
            CompCode = value
        End Set
    End Property

#Region "ICustomTypeDescriptor explicit interface implementation"

    '
    ' See documentation for ICustomTypeDescriptor
    ' Most methods simply call the corresponding method in TypeDescriptor
    '

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        ' Passing True makes TypeDescriptor use the default reflection data instead of calling
        ' back into this descriptor.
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

    ''' <summary>
    ''' Public, unlike the other members here, so it can also be called directly on an Accessory.
    ''' </summary>
    Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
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
        ' The grid treats this accessory as the owner of each of its rows.
        Return Me
    End Function

    ''' <summary>
    ''' Rebuilds the grid rows on each call and ignores the attributes filter. The first row is
    ''' ItemID or Quantity, the second is ModelData under its localized label with the
    ''' BlockEditorButtons editor and ModelAndDesignDataConverter, and the last is LinkedData when
    ''' present.
    ''' </summary>
    Private Overloads Function System_ComponentModel_ICustomTypeDescriptor_GetProperties( _
     ByVal attributes() As Attribute) As PropertyDescriptorCollection _
    Implements ICustomTypeDescriptor.GetProperties
        ' Create a collection object to hold property descriptors
        Dim pds As New PropertyDescriptorCollection(Nothing)
        Dim attr(0) As System.Attribute
        Dim pd As PropertySpecDescriptor
        ' Each branch pairs its spec with its own converter: ItemID uses PropertySpecConverter and
        ' Quantity uses AccessoryQtyPropertySpecConverter.
        If bolShowItemID = True Then
            attr(0) = New System.ComponentModel.TypeConverterAttribute(GetType(PropertySpecConverter))
            pd = New PropertySpecDescriptor(PropItemID, attr)
        Else
            attr(0) = New System.ComponentModel.TypeConverterAttribute(GetType(AccessoryQtyPropertySpecConverter))
            pd = New PropertySpecDescriptor(propQty, attr)
        End If
        pds.Add(pd)

        Dim attEditorButtons(1) As System.Attribute
        attEditorButtons(0) = New System.ComponentModel.EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        attEditorButtons(1) = New System.ComponentModel.TypeConverterAttribute(GetType(ModelAndDesignDataConverter))
        Dim pdModelData As ModelDataDescriptor = New ModelDataDescriptor(Me.ModelData, oResManager.GetString("ModelData"), attEditorButtons)
        pds.Add(pdModelData)


        Dim attLinkedData(1) As System.Attribute
        attLinkedData(0) = New System.ComponentModel.EditorAttribute(GetType(BlockEditorButtons).AssemblyQualifiedName, GetType(System.Drawing.Design.UITypeEditor))
        attLinkedData(1) = New System.ComponentModel.TypeConverterAttribute(GetType(LinkedDataConverter))

        ' Or evaluates both sides. The row appears when either LinkedDocuments or LinkedGeometries
        ' is set, so documents alone are enough.
        If PropLinkedData.LinkedDocuments Is Nothing = False Or PropLinkedData.LinkedGeometries Is Nothing = False Then
            Dim pdLinkedData As LinkedDataDescriptor = New LinkedDataDescriptor(PropLinkedData, attLinkedData)
            pds.Add(pdLinkedData)
        End If

        Return pds
    End Function

    Private Function System_ComponentModel_ICustomTypeDescriptor_GetProperties1() As PropertyDescriptorCollection _
    Implements ICustomTypeDescriptor.GetProperties
        ' New Attribute(0) {} is a one-element array holding Nothing; the overload it calls
        ' ignores the filter.
        Return CType(Me, ICustomTypeDescriptor).GetProperties(New Attribute(0) {})
    End Function

#End Region

    ''' <summary>
    ''' Each handler raises the matching event with Me as sender, so Accessories can record which
    ''' accessory the change belongs to.
    ''' </summary>
    Private Sub PropColModelData_PropertyEditValueFromMasterListInvoked(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropColModelData.PropertyEditValueFromMasterListInvoked
        RaiseEvent MdoelDataEditValueInvoked(Me, e)
    End Sub

    Private Sub PropColModelData_PropertyValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropColModelData.PropertyValueChanged
        RaiseEvent MdoelDataValueChanged(Me, e)
    End Sub

    Private Sub PropItemID_ValueChanged(ByVal sender As Object, ByVal e As PropertyValueChangedEventArgs) Handles PropItemID.ValueChanged
        RaiseEvent ItemIDChanged(Me, e)
    End Sub

End Class
