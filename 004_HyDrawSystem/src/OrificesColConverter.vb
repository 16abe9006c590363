Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Shows an Orifices collection as an empty cell. As a plain TypeConverter rather than an
''' expandable one, it offers no child rows.
''' </summary>
Friend Class OrificesColConverter
    Inherits TypeConverter

    ' Instance variable for the object to convert
    Private OrificesCol As Orifices

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Orifices Then
            OrificesCol = CType(value, Orifices)

            Return String.Empty

        Else
            ' Other value types and target types use the base conversion.
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

End Class
