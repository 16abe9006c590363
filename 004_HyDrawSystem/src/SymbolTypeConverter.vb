Imports System.ComponentModel

''' <summary>
''' Drop-down source for a Symbol's symbol type row, drawn from the SelectionList of its SymbolType
''' spec.
''' </summary>
Friend Class SymbolTypeConverter
    Inherits TypeConverter

    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Try
            ' A non-Symbol instance, or a SymbolType that is Nothing, lands in the Catch and
            ' yields no list.
            Dim sym As Symbol = CType(context.Instance, Symbol)

            Dim ps As PropertySpec = sym.SymbolType

            Return New StandardValuesCollection(ps.SelectionList)

        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' The list is always offered but never exclusive, so free text remains allowed.
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return False
    End Function

End Class
