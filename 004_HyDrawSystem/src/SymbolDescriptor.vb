Imports System.Text
Imports System.ComponentModel

''' <summary>
''' Shows the Symbol as one grid row under a fixed localized label, with the symbol itself as the
''' value. SetValue and ResetValue are empty.
''' </summary>
Friend Class SymbolDescriptor
    Inherits PropertyDescriptor
    Private propSymbol As Symbol = Nothing
    ''' <summary>
    ''' Provides the "Symbol" label and the description text.
    ''' </summary>
    Private oResManager As VestLocalization.ResManager

    ''' <summary>
    ''' Keeps the reference, and the base name comes from ToString at construction.
    ''' </summary>
    Sub New(ByRef PropSymb As Symbol, ByVal attrs() As System.Attribute)
        MyBase.New(PropSymb.ToString, attrs)
        propSymbol = PropSymb
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' Variant that hands Nothing to the base class as attributes.
    ''' </summary>
    Sub New(ByRef PropSymb As Symbol)
        MyBase.New(PropSymb.ToString, Nothing)
        propSymbol = PropSymb
        oResManager = New VestLocalization.ResManager
    End Sub

    ''' <summary>
    ''' A new collection is built from the constructor's attributes on every read.
    ''' </summary>
    Public Overrides ReadOnly Property Attributes As AttributeCollection
        Get
            Return MyBase.CreateAttributeCollection()
        End Get
    End Property

    ''' <summary>
    ''' Reset is offered, but ResetValue does nothing.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return True
    End Function

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return propSymbol.GetType()
        End Get
    End Property

    ''' <summary>
    ''' Unlike the component rows, there is no index or ItemID fallback; the label is always the
    ''' localized "Symbol".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return oResManager.GetString("Symbol")
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Dim strB As New StringBuilder
            strB.Append(oResManager.GetString("EditSymbolProperties"))
            Return strB.ToString
        End Get
    End Property

    ''' <summary>
    ''' Always the held symbol; the component argument is not used.
    ''' </summary>
    Public Overrides Function GetValue(component As Object) As Object
        Return propSymbol
    End Function

    ''' <summary>
    ''' False, yet SetValue below is empty, so an assigned value is not stored.
    ''' </summary>
    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return propSymbol.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return propSymbol.GetType()
        End Get
    End Property

    Public Overrides Sub ResetValue(component As Object)

    End Sub
    ''' <summary>
    ''' Always False, so the grid never marks this row as changed.
    ''' </summary>
    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Sub SetValue(component As Object, value As Object)

    End Sub
End Class
