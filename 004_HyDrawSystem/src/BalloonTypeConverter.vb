Imports System.ComponentModel

''' <summary>
''' Supplies a drop-down of balloon type choices for a Symbol, read from the SelectionList of its
''' BalloonType spec.
''' </summary>
Friend Class BalloonTypeConverter
    Inherits TypeConverter

    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Try
            ' The grid instance must be a Symbol. Otherwise the cast throws and Nothing is
            ' returned, leaving no choices.
            Dim sym As Symbol = CType(context.Instance, Symbol)

            Dim ps As PropertySpec = sym.BalloonType

            Return New StandardValuesCollection(ps.SelectionList)

        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' The list is not exclusive, so users can also type a value outside it.
        Return False
    End Function

End Class
