Module PublicModule
    ''' <summary>
    ''' Win32 SetParent declared with Integer handles. It re-parents the child window and returns
    ''' the previous parent's handle, or zero on failure.
    ''' </summary>
    Public Declare Function SetParent Lib "user32" Alias "SetParent" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    Public ParentWindow As Object
    Public oApp As Object
    ''' <summary>
    ''' Orders mixed labels by splitting each one into a text part and a number part. When both
    ''' leading parts are numeric they are compared as numbers, then the remainders as uppercased
    ''' text. For example, "10B" against "9A" splits into 10/B and 9/A, and 10 &gt; 9 gives True,
    ''' although "10B" sorts before "9A" as plain text. Equal inputs return False in every branch.
    ''' </summary>
    Public Function IsGreaterInPosition(ByVal StringToComapre As String, ByVal StringComapreWith As String) As Boolean
        ' Checks the first StringToComapre is more greater (Dictionary Wise)
        ' Than the Second
        Dim FirstHalf As String = String.Empty
        Dim SecondHalf As String = String.Empty
        Dim FirstHalf2 As String = String.Empty
        Dim SecondHalf2 As String = String.Empty
        SplitToTextAndNumberPart(StringToComapre, FirstHalf, SecondHalf)
        SplitToTextAndNumberPart(StringComapreWith, FirstHalf2, SecondHalf2)
        If IsNumeric(FirstHalf) And IsNumeric(FirstHalf2) Then
            If CDbl(FirstHalf) > CDbl(FirstHalf2) Then
                Return True
            ElseIf CDbl(FirstHalf) < CDbl(FirstHalf2) Then
                Return False
            ElseIf CDbl(FirstHalf) = CDbl(FirstHalf2) Then
                If UCase(SecondHalf) > UCase(SecondHalf2) Then
                    Return True
                Else
                    Return False
                End If

            End If
        ElseIf Not IsNumeric(FirstHalf) And Not IsNumeric(FirstHalf2) Then
            If UCase(FirstHalf) > UCase(FirstHalf2) Then
                Return True
            ElseIf UCase(FirstHalf) < UCase(FirstHalf2) Then
                Return False
            ElseIf UCase(FirstHalf) = UCase(FirstHalf2) Then
                If IsNumeric(SecondHalf) And IsNumeric(SecondHalf2) Then
                    If Math.Abs(CDbl(SecondHalf)) > Math.Abs(CDbl(SecondHalf2)) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If UCase(SecondHalf) > UCase(SecondHalf2) Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            End If
        Else
            If UCase(StringToComapre) > UCase(StringComapreWith) Then
                Return True
            Else
                Return False
            End If
            'Just return True or False whichever is compare is greater
        End If
    End Function
    ''' <summary>
    ''' Both outputs start empty, so blank or whitespace-only input yields two empty parts. Wholly
    ''' numeric text goes entirely to FirstPart. Otherwise the branch depends on whether the first
    ''' or the last character is a digit, and text with neither goes entirely to FirstPart.
    ''' </summary>
    Public Sub SplitToTextAndNumberPart(ByVal TextToSplit As String, ByRef FirstPart As String, ByRef SecondPart As String)
        Dim iTemp As Long
        Dim iTemp2 As Long
        FirstPart = String.Empty
        SecondPart = String.Empty

        TextToSplit = TextToSplit.Trim
        If TextToSplit = String.Empty Then Exit Sub

        iTemp2 = TextToSplit.Length
        If IsNumeric(TextToSplit) Then
            FirstPart = TextToSplit
        ElseIf IsNumeric(TextToSplit.Substring(0, 1)) Then
            ' Keeps the longest numeric prefix shorter than the whole string. "10B" tries "", "1"
            ' and "10", and ends with FirstPart "10" and SecondPart "B".
            For iTemp = 0 To iTemp2 - 1
                If IsNumeric(TextToSplit.Substring(0, iTemp)) Then
                    FirstPart = TextToSplit.Substring(0, iTemp)
                    SecondPart = TextToSplit.Substring(iTemp, TextToSplit.Length - iTemp)
                End If
            Next
        ElseIf IsNumeric(TextToSplit.Substring(TextToSplit.Length - 1, 1)) Then
            ' Scans from the left and stops at the first position where the rest parses as a
            ' number, so SecondPart receives the longest numeric suffix.
            For iTemp = 0 To iTemp2 - 1
                If IsNumeric(TextToSplit.Substring(iTemp, TextToSplit.Length - iTemp)) Then
                    SecondPart = TextToSplit.Substring(iTemp, TextToSplit.Length - iTemp)
                    FirstPart = TextToSplit.Substring(0, iTemp)
                    Exit For
                End If
            Next
        Else
            FirstPart = TextToSplit
        End If
    End Sub
    ''' <summary>
    ''' Accepts text that parses as Int32 or as Double. Calls to IsNumeric inside this module
    ''' resolve to this string check rather than the Visual Basic runtime one. If an exception is
    ''' caught, the function falls through and returns the default False.
    ''' </summary>
    Public Function IsNumeric(ByVal Val As String) As Boolean
        Try
            Dim Obj As Object = Nothing
            If Int32.TryParse(Val, Obj) Then
                Return True
            ElseIf Double.TryParse(Val, Obj) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
    End Function

End Module
