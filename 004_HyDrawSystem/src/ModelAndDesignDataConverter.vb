Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for the Design Data and Model Data rows. The collapsed row shows nothing;
''' its specs are edited after expanding it.
''' </summary>
Friend Class ModelAndDesignDataConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Properties Then
            Return String.Empty
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return False
    End Function
End Class
