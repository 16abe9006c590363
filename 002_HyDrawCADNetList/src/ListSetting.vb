Partial Public Class Lists

    ''' <summary>
    ''' The list of that name ("NetsList"), ignoring case; Nothing when the settings hold none.
    ''' </summary>
    Public ReadOnly Property Item(ByVal ListName As String) As ListFormats
        Get
            If itemsLists Is Nothing Then Return Nothing
            For Each oList As ListFormats In itemsLists
                If oList.ListName IsNot Nothing AndAlso String.Equals(oList.ListName, ListName, StringComparison.OrdinalIgnoreCase) Then
                    Return oList
                End If
            Next
            Return Nothing
        End Get
    End Property

End Class
