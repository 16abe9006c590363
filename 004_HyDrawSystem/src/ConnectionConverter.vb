Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Type converter that shows a Connection in the property grid as its symbol type text. Typed text
''' is accepted and handed back unchanged.
''' </summary>
Friend Class ConnectionConverter
    Inherits TypeConverter

    ''' <summary>
    ''' Overwritten by each ConvertTo call and read only within that same call.
    ''' </summary>
    Private Cont As Connection


    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        ' Only a Connection going to String takes the custom path. Every other pairing falls
        ' through to the base converter.
        If destType Is GetType(System.String) And TypeOf value Is Connection Then
            Cont = CType(value, Connection)

            ' A symbol type value of, say, Valve shows as "{ Valve }", while an empty value shows
            ' as an empty cell with no braces. Symbol and SymbolType must both be set, or this
            ' access throws.
            If Cont.Symbol.SymbolType.Value <> String.Empty Then
                Return "{ " & Cont.Symbol.SymbolType.Value & " }"
            Else
                Return String.Empty
            End If
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)

        End If
    End Function

    ' Overrides CanConvertFrom to return True for the string-to-type conversion
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' True for any source type, not only String.
        Return True
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        ' A string comes back as the same string rather than as a Connection, and any other input
        ' yields Nothing.
        If TypeOf value Is String Then
            Dim s As String = CStr(value)

            Try
                Return value
            Catch
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function
End Class
