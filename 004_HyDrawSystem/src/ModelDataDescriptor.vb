Imports HyDrawSystem.ModelData
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Exposes one ModelData object as a read-only grid row. The caller supplies the label, so several
''' model-data rows can carry different names.
''' </summary>
Friend Class ModelDataDescriptor
    Inherits PropertyDescriptor
    Private varModelData As ModelData = Nothing
    ''' <summary>
    ''' The caller's label, returned as is by DisplayName and used in Description.
    ''' </summary>
    Private strDiaplayName As String = String.Empty
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' The base name comes from ToString, and DisplayName is stored exactly as given.
    ''' </summary>
    Sub New(ByRef PropModelData As ModelData, DisplayName As String, ByVal attrs() As System.Attribute)
        MyBase.New(PropModelData.ToString, attrs)
        varModelData = PropModelData
        strDiaplayName = DisplayName
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Variant without attributes.
    ''' </summary>
    Sub New(ByRef PropModelData As ModelData, DisplayName As String)
        MyBase.New(PropModelData.ToString, Nothing)
        varModelData = PropModelData
        strDiaplayName = DisplayName
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Rebuilt from the constructor's attributes on every read.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset is enabled, but it reaches the empty ResetValue.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varModelData.GetType()
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return strDiaplayName
        End Get
    End Property

    ''' <summary>
    ''' Localized "Edit" text, a space, then the label. A label of "Pump curve" gives "&lt;Edit&gt;
    ''' Pump curve".
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("Edit") + " ")
            strB.Append(strDiaplayName)
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns the held object whatever component is passed.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varModelData
    End Function

    ''' <summary>
    ''' True, so the row's value cannot be replaced from the grid.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varModelData.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varModelData.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' Always False, so the row is never shown as modified.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
