Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Converter that shows a MiscComponent in the grid as its bare symbol type text, without the
''' braces used for connections.
''' </summary>
Friend Class MiscComponentConverter
    Inherits TypeConverter

    ''' <summary>
    ''' Replaced on every ConvertTo call and not read anywhere else here.
    ''' </summary>
    Private MiscComp As MiscComponent

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If destType Is GetType(System.String) And TypeOf value Is MiscComponent Then
            MiscComp = CType(value, MiscComponent)

            ' For a symbol type of Filter the cell shows Filter, and an empty value shows an empty
            ' cell. Symbol and SymbolType must both be set, or the access throws.
            If MiscComp.Symbol.SymbolType.Value <> String.Empty Then
                Return MiscComp.Symbol.SymbolType.Value
            Else
                Return String.Empty
            End If
        Else
            ' Non-string targets, and values that are not a MiscComponent, go to the base
            ' converter.
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    ' Overrides CanConvertFrom to return True for the string-to-type conversion
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Every source type is reported as convertible.
        Return True
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        ' Typed strings are returned as the same string, not turned into a MiscComponent.
        ' Non-strings give Nothing.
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
