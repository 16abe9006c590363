Imports HyDrawSystem.DocumentView
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Exposes the drawing's DesignData as one read-only grid row whose value is the held object. There
''' is no index, because a single design-data entry is expected per row.
''' </summary>
Friend Class DesignDataDescriptor
    Inherits PropertyDescriptor
    Private varDesignData As DesignData = Nothing
    ''' <summary>
    ''' Supplies the localized label and description.
    ''' </summary>
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Stores the reference, and the base name is taken from ToString at this point.
    ''' </summary>
    Sub New(ByRef PropDesignData As DesignData, ByVal attrs() As System.Attribute)
        MyBase.New(PropDesignData.ToString, attrs)
        varDesignData = PropDesignData
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Variant that passes Nothing as the attribute array.
    ''' </summary>
    Sub New(ByRef PropDesignData As DesignData)
        MyBase.New(PropDesignData.ToString, Nothing)
        varDesignData = PropDesignData
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Built afresh on each read from the constructor's attributes.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset is reported as possible, but ResetValue is empty.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varDesignData.GetType()
        End Get
    End Property

    ''' <summary>
    ''' The localized "DesignData" text, followed by a trailing space.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oResManager.GetString("DesignData") & " "
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditDesignData"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Ignores the component argument.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varDesignData
    End Function

    ''' <summary>
    ''' True, so the grid does not let the row's value be replaced at this level.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varDesignData.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varDesignData.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' Always False, so the grid never shows this row as changed from its default.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
