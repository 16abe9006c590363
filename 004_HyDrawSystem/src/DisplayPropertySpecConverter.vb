Imports System.ComponentModel

''' <summary>
''' Converter for one DisplayPropertySpec row. The cell shows the spec's Visible value, and typed
''' text is handed back without any checks.
''' </summary>
Friend Class DisplayPropertySpecConverter
    Inherits TypeConverter

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If (destType Is GetType(System.String) And TypeOf value Is DisplayPropertySpec) Then
            Dim ps As DisplayPropertySpec = CType(value, DisplayPropertySpec)
            ' The cell shows Visible rather than a name or stored value, so the row reads as the
            ' spec's visibility setting.
            Return ps.Visible.ToString()
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Every source type counts as convertible, which keeps the row editable.
        Return True
    End Function
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        ' Strings are returned unchanged rather than turned into a DisplayPropertySpec. Other
        ' input goes to the base converter.
        If TypeOf value Is String Then

            Dim s As String = CStr(value)

            Try
                Return value
            Catch
                Throw New InvalidCastException(CStr(value))
            End Try
        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If

    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' Reports a standard value list and keeps it open to typed values. The values themselves
        ' come from the base GetStandardValues.
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return False
    End Function

End Class
