Option Strict On
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' Lets a LinkedData value appear in a property grid as an expandable row with blank text of its
''' own; its child rows come from the custom property list in LinkedData.
''' </summary>
Friend Class LinkedDataConverter
    Inherits ExpandableObjectConverter
    Dim propLinkedData As LinkedData

    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
           ByVal culture As System.Globalization.CultureInfo, _
           ByVal value As Object, ByVal destType As System.Type) As Object

        ' Only LinkedData to string is handled here, and every other value or target type falls
        ' through to the base converter.
        If destType Is GetType(System.String) And TypeOf value Is LinkedData Then

            propLinkedData = CType(value, LinkedData)

            Return String.Empty
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                             ByVal sourceType As System.Type) As Boolean

        ' Reports LinkedData as an accepted source type, and the base class decides for any other
        ' source.
        If sourceType.Equals(GetType(LinkedData)) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function

End Class
