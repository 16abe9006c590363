Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for a DisplayProperties collection. The collapsed row shows nothing, and
''' its members are edited after expanding it.
''' </summary>
Friend Class DisplayPropertiesColConverter
    Inherits ExpandableObjectConverter

    ' Instance variable for the object to convert
    Private DispPropCol As DisplayProperties

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is DisplayProperties Then
            DispPropCol = CType(value, DisplayProperties)

            ' The summary cell is always empty for this collection.
            Return String.Empty

        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' No source type converts, so the collection row itself can't be typed into.
        Return False
    End Function

End Class
