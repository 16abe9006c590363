Imports HyDrawSystem.Components
Imports System.Text
Imports System.ComponentModel


''' <summary>
''' Wraps one Envelope as a grid row, with the envelope itself as the value. SetValue and ResetValue
''' are empty, so nothing is written back through this descriptor.
''' </summary>
Friend Class EnvelopeDescriptor
    Inherits PropertyDescriptor
    Private varEnvelp As Envelope = Nothing
    ''' <summary>
    ''' Zero-based position, shown one-based in the fallback label.
    ''' </summary>
    Private varIndex As Integer = 0
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Keeps the reference. The base name is fixed from ToString here, while Name re-reads ToString
    ''' each time.
    ''' </summary>
    Sub New(ByRef PropEnv As Envelope, Index As Integer, ByVal attrs() As System.Attribute)
        MyBase.New(PropEnv.ToString, attrs)
        varEnvelp = PropEnv
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Variant without attributes; Nothing is handed to the base class.
    ''' </summary>
    Sub New(ByRef PropEnv As Envelope, Index As Integer)
        MyBase.New(PropEnv.ToString, Nothing)
        varEnvelp = PropEnv
        Me.varIndex = Index
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Each read builds a new collection from the constructor's attributes.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset stays enabled in the grid even though ResetValue does nothing.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return varEnvelp.GetType
        End Get
    End Property

    ''' <summary>
    ''' Prefers a non-empty ItemID. Otherwise localized "Envelope" plus varIndex+1 is shown, so
    ''' index 4 gives "[5]".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            If varEnvelp.Symbol.ItemID.Value <> String.Empty Then
                Return varEnvelp.Symbol.ItemID.Value
            Else
                Return oResManager.GetString("Envelope") & " [" & (varIndex + 1).ToString & "]"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditEnvelopeProperties"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns the held envelope whatever component is passed.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return varEnvelp
    End Function

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return varEnvelp.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return varEnvelp.GetType
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' GetValue hands back varEnvelp, so the object is compared with itself. Reference equality
    ''' makes this False, as do two Nothing values.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Dim other = GetValue(component)
        If Me.varEnvelp Is Nothing And other Is Nothing Then
            Return False
        End If
        Return Not other.Equals(Me.varEnvelp)
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
