Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for a part's collection rows (Accessories, and the Linked Data rows that
''' name it too). The collapsed row shows nothing; the row opens to one row per item.
''' </summary>
Friend Class AccessoriesColConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) Then
            Return String.Empty
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return False
    End Function
End Class
