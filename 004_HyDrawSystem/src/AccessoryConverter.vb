Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for one accessory row: the collapsed row shows the component code, and the
''' row opens to the accessory's ItemID or Quantity, model data and linked data.
''' </summary>
Friend Class AccessoryConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Accessory Then
            Dim oAccessory As Accessory = CType(value, Accessory)
            If oAccessory.ComponentCode Is Nothing Then Return String.Empty
            Return oAccessory.ComponentCode
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return False
    End Function
End Class
