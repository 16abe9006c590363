Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter for a part's Symbol row: the collapsed row shows the item id, and the row
''' opens to the symbol's own rows (ItemID, SymbolType, Balloon, ...).
''' </summary>
Friend Class SymbolConverter
    Inherits ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is Symbol Then
            Dim oSymbol As Symbol = CType(value, Symbol)
            If oSymbol.ItemID Is Nothing Then Return String.Empty
            Return oSymbol.ItemID.Value
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' The row itself can't be typed into; its child rows are edited.
        Return False
    End Function
End Class
