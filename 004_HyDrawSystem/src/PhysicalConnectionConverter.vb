Imports System.ComponentModel

''' <summary>
''' Lists the physical connection choices of a Symbol from the SelectionList of its
''' PhysicalConnection spec.
''' </summary>
Friend Class PhysicalConnectionConverter
    Inherits TypeConverter

    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Try
            ' context.Instance must be the Symbol itself. Any failure here or below returns
            ' Nothing instead of raising an error to the grid.
            Dim sym As Symbol = CType(context.Instance, Symbol)

            Dim ps As PropertySpec = sym.PhysicalConnection

            Return New StandardValuesCollection(ps.SelectionList)

        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' Values that are not in the list can still be typed.
        Return False
    End Function

End Class
