Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Expandable converter, so the grid shows a one-line summary that can be opened to list the
''' collection's individual specs beneath it.
''' </summary>
Friend Class PropertiesConverter
    Inherits ExpandableObjectConverter

    ' Instance variable for the object to convert
    Private PropertySpecCol As Properties

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As Type) As Object
        If (destType Is GetType(System.String) And TypeOf value Is Properties) Then
            PropertySpecCol = CType(value, Properties)

            ' The summary needs specs keyed ModelCode and Description. With ModelCode A1 and
            ' Description Pump, the row reads {A1, Pump}. An empty collection shows an empty cell.
            If PropertySpecCol.Count > 0 Then
                Return "{" & PropertySpecCol.Item("ModelCode").Value & ", " & PropertySpecCol.Item("Description").Value & "}"
            Else
                Return String.Empty
            End If
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    ' Overrides CanConvertFrom to return True for the string-to-type conversion
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        ' String is accepted in addition to whatever the base converter accepts.
        If (sourceType.Equals((GetType(String)))) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            ' Text cannot be rebuilt into a Properties collection, so the base converter rejects it.
            Return MyBase.ConvertFrom(context, culture, value)
        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function
End Class
