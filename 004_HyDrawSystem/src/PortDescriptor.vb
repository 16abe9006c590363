Imports HyDrawSystem.Components
Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Shows one Port in the grid, returning the port itself as the value. SetValue and ResetValue do
''' nothing, so changes happen on the port's own members.
''' </summary>
Friend Class PortDescriptor
    Inherits PropertyDescriptor
    Private varPort As Port = Nothing
    ''' <summary>
    ''' Zero-based; used only for the one-based fallback label.
    ''' </summary>
    Private varIndex As Integer = 0
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' PropComp holds a Port. The base name comes from ToString now, while Name calls ToString anew
    ''' on each read.
    ''' </summary>
    Sub New(ByRef PropComp As Port, Index As Integer, ByVal attrs() As System.Attribute)
        MyBase.New(PropComp.ToString(), attrs)
        varPort = PropComp
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Variant that passes no attributes to the base class.
    ''' </summary>
    Sub New(ByRef PropComp As Port, Index As Integer)
        MyBase.New(PropComp.ToString(), Nothing)
        varPort = PropComp
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Returns a newly built collection from the constructor's attributes on each read.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset shows as available, but ResetValue is empty.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varPort.GetType
        End Get
    End Property

    ''' <summary>
    ''' A non-empty ItemID is shown as is. Otherwise localized "Port" plus a one-based number
    ''' appears, so varIndex 1 gives "[2]".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            If varPort.Symbol.ItemID.Value <> String.Empty Then
                Return varPort.Symbol.ItemID.Value
            Else
                Return oResManager.GetString("Port") & " [" & (varIndex + 1).ToString & "]"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditPortProperties"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Always the held port; the component argument is unused.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varPort
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varPort.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varPort.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' other and varPort are the same reference. Reference equality gives False, and two Nothing
    ''' values also give False.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Dim other = GetValue(component)
        If Me.varPort Is Nothing And other Is Nothing Then
            Return False
        End If
        Return Not other.Equals(Me.varPort)
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
