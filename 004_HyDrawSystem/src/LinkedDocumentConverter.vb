Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Shows one linked document row as its file name. The row's "..." (LinkedDocEditor) opens the file.
''' </summary>
Friend Class LinkedDocumentConverter
    Inherits TypeConverter

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is LinkedDocument Then
            Dim oDocument As LinkedDocument = CType(value, LinkedDocument)
            If oDocument.FileName Is Nothing Then Return String.Empty
            Return oDocument.FileName
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function
End Class
