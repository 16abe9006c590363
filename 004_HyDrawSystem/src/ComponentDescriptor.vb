Imports HyDrawSystem.Components
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Shows one Component as a grid row whose value is that component itself. SetValue and ResetValue
''' are empty, so edits reach the component only through its own members.
''' </summary>
Friend Class ComponentDescriptor
    Inherits PropertyDescriptor
    Private varComponent As Component = Nothing
    ''' <summary>
    ''' Zero-based position, used only to build the fallback label in DisplayName.
    ''' </summary>
    Private varIndex As Integer = 0
    ''' <summary>
    ''' Looks up localized text by key for DisplayName and Description.
    ''' </summary>
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Only the reference is stored in the field. The base name is taken from ToString once, here,
    ''' while Name calls ToString again on every read.
    ''' </summary>
    Sub New(ByRef PropComp As Component, Index As Integer, ByVal attrs() As System.Attribute)
        MyBase.New(PropComp.ToString(), attrs)
        varComponent = PropComp
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Same as the constructor above, but passes Nothing as the attribute array.
    ''' </summary>
    Sub New(ByRef PropComp As Component, Index As Integer)
        MyBase.New(PropComp.ToString(), Nothing)
        varComponent = PropComp
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Rebuilds the collection on every read from the attributes given to the constructor.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' The grid's reset command is enabled, but it ends in the empty ResetValue below.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varComponent.GetType
        End Get
    End Property

    ''' <summary>
    ''' Uses the symbol's ItemID when it is not empty. Otherwise it shows the localized "Component"
    ''' text with a one-based number, so varIndex 2 gives "[3]".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            If varComponent.Symbol.ItemID.Value <> String.Empty Then
                Return varComponent.Symbol.ItemID.Value
            Else
                Return oResManager.GetString("Component") & " [" & (varIndex + 1).ToString & "]"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditComponentProperties"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Ignores the component argument and always returns the held object.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varComponent
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varComponent.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varComponent.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' GetValue returns varComponent itself, so other is the same reference. Under reference
    ''' equality this returns False, and it also returns False when both are Nothing.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Dim other = GetValue(component)
        If Me.varComponent Is Nothing And other Is Nothing Then
            Return False
        End If
        Return Not other.Equals(Me.varComponent)
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
