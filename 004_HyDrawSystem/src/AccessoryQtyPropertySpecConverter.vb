Imports System.ComponentModel

''' <summary>
''' Same display and numeric checks as PropertySpecConverter, with two differences. The spec is
''' always the edited object's Quantity, and empty text is rejected instead of accepted.
''' </summary>
Friend Class AccessoryQtyPropertySpecConverter
    Inherits TypeConverter

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If (destType Is GetType(System.String) And TypeOf value Is PropertySpec) Then
            Dim ps As PropertySpec = CType(value, PropertySpec)
            Return ps.Value
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        ' Every source type is reported as convertible, so the row always stays editable.
        Return True
    End Function
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then

            Dim propspec As PropertySpec = Nothing

            Try
                ' Late-bound member access: the instance needs a Quantity member returning a
                ' PropertySpec, whichever row is being edited. If it has none, the call throws and
                ' the text is returned unchecked.
                propspec = context.Instance.Quantity

            Catch ex As Exception
                Return value
            End Try

            If propspec Is Nothing Then Return value

            ' Unlike PropertySpecConverter, clearing the quantity is refused with the
            ' greater-than-zero message.
            If value = String.Empty Then
                Throw New ArgumentException("Invalid value. Enter a numeric value greater than zero for " + propspec.Name & ".")
            End If

            If propspec.Datatype = PropertySpec.EnumDataType.kNumber Then

                Dim val As Double

                ' "4" is accepted and returned as typed, and "-4" parses but fails val > 0.
                ' "four" fails to parse and gets the plain numeric message. Zero is refused.
                If Double.TryParse(value, val) Then

                    If val > 0 Then
                        Return value
                    Else
                        Throw New ArgumentException("Invalid value. Enter a numeric value greater than zero for " + propspec.Name & ".")
                    End If
                Else
                    Throw New ArgumentException("Invalid value. Enter a numeric value for " & propspec.Name & ".")
                End If

            ElseIf propspec.Datatype = PropertySpec.EnumDataType.kCurrency Then

                Try
                    ' Only checks that the text is numeric; the unformatted text is what comes
                    ' back.
                    FormatCurrency(value)
                    Return value
                Catch ex As Exception
                    Throw New ArgumentException("Invalid value. Enter a numeric value for " & propspec.Name & ".")
                End Try

            Else
                ' Specs that are neither number nor currency take any non-empty text.
                Return value
            End If

        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If

    End Function

End Class
