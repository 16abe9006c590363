Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for one port row of a collection: the collapsed row shows the port's item id
''' (its symbol's ItemID value), and the row opens to the port's own rows.
''' </summary>
Friend Class PortConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Port Then
            Dim oPort As Port = CType(value, Port)
            If oPort.Symbol Is Nothing OrElse oPort.Symbol.ItemID Is Nothing Then Return String.Empty
            Return oPort.Symbol.ItemID.Value
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return False
    End Function
End Class
