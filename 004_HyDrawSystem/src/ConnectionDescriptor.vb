Imports HyDrawSystem.Components
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Shows one Connection as a grid row whose value is the connection itself. SetValue and ResetValue
''' do nothing, so changes go through the connection's own members.
''' </summary>
Friend Class ConnectionDescriptor
    Inherits PropertyDescriptor
    Private varCont As Connection = Nothing
    ''' <summary>
    ''' Zero-based position, used only in the fallback DisplayName.
    ''' </summary>
    Private varIndex As Integer = 0
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Stores the reference and takes the base name from ToString at construction. Name calls
    ''' ToString again on each read.
    ''' </summary>
    Sub New(ByRef PropCont As Connection, Index As Integer, ByVal attrs() As System.Attribute)
        MyBase.New(PropCont.ToString, attrs)
        varCont = PropCont
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Same as the constructor above, without attributes.
    ''' </summary>
    Sub New(ByRef PropCont As Connection, Index As Integer)
        MyBase.New(PropCont.ToString, Nothing)
        varCont = PropCont
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Creates a fresh collection from the constructor's attributes on every read.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset is offered, but ResetValue is empty.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varCont.GetType
        End Get
    End Property

    ''' <summary>
    ''' An empty ItemID falls back to localized "Connection" plus a one-based counter: varIndex 0
    ''' shows "[1]".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            If varCont.Symbol.ItemID.Value <> String.Empty Then
                Return varCont.Symbol.ItemID.Value
            Else
                Return oResManager.GetString("Connection") & " [" & (varIndex + 1).ToString & "]"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditConnectionProperties"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' The component argument is not consulted; the held connection is always returned.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varCont
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varCont.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varCont.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' other is always varCont itself. With reference equality the result is False, and it is False
    ''' when both are Nothing.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Dim other = GetValue(component)
        If Me.varCont Is Nothing And other Is Nothing Then
            Return False
        End If
        Return Not other.Equals(Me.varCont)
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
