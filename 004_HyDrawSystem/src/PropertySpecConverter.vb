Imports System.ComponentModel

''' <summary>
''' Converter for a PropertySpec row inside a Properties collection. Each override finds its spec by
''' the grid row's display name, so that name must match what GetPropertyByName looks up.
''' </summary>
Friend Class PropertySpecConverter
    Inherits TypeConverter

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destType As System.Type) As Object
        If (destType Is GetType(System.String) And TypeOf value Is PropertySpec) Then
            Dim ps As PropertySpec = CType(value, PropertySpec)
            ' The cell text is the spec's Value.
            Return ps.Value
        Else
            Return MyBase.ConvertTo(context, culture, value, destType)
        End If
    End Function
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Try
            ' The context and its instance must be a Properties collection. A missing context, a
            ' different instance type, or a name with no matching spec all throw and land in the
            ' Catch.
            Dim props As Properties = CType(context.Instance, Properties)

            Dim propspec As PropertySpec = props.GetPropertyByName(context.PropertyDescriptor.DisplayName)

            ' Specs whose value comes from the master list report no string conversion, which the
            ' property grid treats as a read-only text box. Users can then only pick from the
            ' drop-down, if one is shown.
            If propspec.ValueFromMasterList = False Then

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' When the spec can't be resolved, the row stays editable.
            Return True
        End Try

    End Function
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then

            Dim props As Properties = Nothing
            Dim propspec As PropertySpec = Nothing

            ' If the spec lookup fails, the text passes through unvalidated.
            Try
                props = CType(context.Instance, Properties)
                propspec = props.GetPropertyByName(context.PropertyDescriptor.DisplayName)
            Catch ex As Exception
                Return value
            End Try

            If propspec Is Nothing Then Return value

            ' Empty text is always accepted, clearing the value whatever the data type.
            If value = String.Empty Then Return value

            ' For number specs, "2.5" parses and is returned as typed, while "-1" parses but is
            ' rejected. "abc" fails to parse and gets the plain numeric message. Zero passes the
            ' val >= 0 test. Parsing uses the current culture, not the culture argument.
            If propspec.Datatype = PropertySpec.EnumDataType.kNumber Then

                Dim val As Double

                If Double.TryParse(value, val) Then

                    If val >= 0 Then
                        Return value
                    Else
                        ' An ArgumentException thrown here is reported by the property grid, and
                        ' the typed value is not applied.
                        Throw New ArgumentException("Invalid value. Enter a numeric value greater than zero for " + propspec.Name & ".")
                    End If
                Else
                    Throw New ArgumentException("Invalid value. Enter a numeric value for " & propspec.Name & ".")
                End If

            ElseIf propspec.Datatype = PropertySpec.EnumDataType.kCurrency Then

                Try
                    ' FormatCurrency only serves as a check. "12.50" formats fine and the original
                    ' text, not the formatted string, is returned. Text that isn't numeric throws
                    ' and becomes the numeric-value error.
                    FormatCurrency(value)
                    Return value
                Catch ex As Exception
                    Throw New ArgumentException("Invalid value. Enter a numeric value for " & propspec.Name & ".")
                End Try

            Else
                ' Other data types accept any text.
                Return value
            End If

        Else
            ' Non-string input goes to the base converter.
            Return MyBase.ConvertFrom(context, culture, value)
        End If

    End Function
    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        Try
            Dim props As Properties = CType(context.Instance, Properties)

            Dim propspec As PropertySpec = props.GetPropertyByName(context.PropertyDescriptor.DisplayName)

            ' Offers the spec's SelectionList as the drop-down choices. Any failure yields
            ' Nothing, so no list appears.
            Return New StandardValuesCollection(propspec.SelectionList)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Try
            Dim props As Properties = CType(context.Instance, Properties)

            Dim propspec As PropertySpec = props.GetPropertyByName(context.PropertyDescriptor.DisplayName)

            ' ShowList decides whether the drop-down is shown, and it is False when the spec can't
            ' be found.
            Return propspec.ShowList

        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Try
            Dim props As Properties = CType(context.Instance, Properties)

            Dim propspec As PropertySpec = props.GetPropertyByName(context.PropertyDescriptor.DisplayName)

            ' True makes the list exclusive, so only listed values can be chosen. False also lets
            ' users type free text.
            Return propspec.ExclusiveList

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
