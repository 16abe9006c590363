Option Strict On
Option Explicit On

Imports System.Text
Imports VestLocalization

''' <summary>
''' Turns a LinkedDocuments collection into the one-line summary shown on its grid row. The
''' ExpandableObjectConverter base lets the row open to show its entries.
''' </summary>
Friend Class LinkedDocumentsColConverter
    Inherits ComponentModel.ExpandableObjectConverter
    Dim LinkedDocsCol As LinkedDocuments
    Dim oResManager As ResManager = New ResManager

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
           ByVal culture As System.Globalization.CultureInfo, _
           ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is LinkedDocuments Then
            LinkedDocsCol = CType(value, LinkedDocuments)
            Dim oStringBuilder As New StringBuilder
            'set the messsage when collection return nothing.
            If LinkedDocsCol Is Nothing Then
                oStringBuilder.Append("{" & oResManager.GetString("None") & "}")
            Else
                ' Descriptions are joined in list order with commas and no spaces, inside braces;
                ' for example, entries described "Spec" and "Layout" give "{Spec,Layout}". An
                ' empty collection produces an empty string rather than "{}", and an entry whose
                ' Description is Nothing adds nothing between its commas.
                If LinkedDocsCol.Count > 0 Then
                    oStringBuilder.Append("{")
                    For n As Integer = 0 To LinkedDocsCol.Count - 1
                        If n > 0 Then
                            oStringBuilder.Append(",")
                        End If
                        oStringBuilder.Append(LinkedDocsCol(n).Description)
                    Next
                    oStringBuilder.Append("}")
                End If
            End If

            Return oStringBuilder.ToString()
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                             ByVal sourceType As System.Type) As Boolean
        ' Reports LinkedDocument as an accepted source type, and the base class decides for any
        ' other source.
        If sourceType.Equals(GetType(LinkedDocument)) Then
            Return True
        Else
            Return MyBase.CanConvertFrom(context, sourceType)
        End If
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                              ByVal culture As System.Globalization.CultureInfo, _
                              ByVal value As Object) As Object

        ' A string is handed back unchanged rather than parsed into a collection, and any other
        ' value goes to the base converter.
        If TypeOf value Is String Then
            Dim str As String = CType(value, String)

            Try
                Return value
            Catch
                Throw New System.InvalidCastException(CType(value, String))
            End Try
        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function
End Class
