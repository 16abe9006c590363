Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for one envelope row of a collection: the collapsed row shows the envelope's item id
''' (its symbol's ItemID value), and the row opens to the envelope's own rows.
''' </summary>
Friend Class EnvelopeConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Envelope Then
            Dim oEnvelope As Envelope = CType(value, Envelope)
            If oEnvelope.Symbol Is Nothing OrElse oEnvelope.Symbol.ItemID Is Nothing Then Return String.Empty
            Return oEnvelope.Symbol.ItemID.Value
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return False
    End Function
End Class
