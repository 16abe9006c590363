''' <summary>
''' Imported by the net list's form (Imports HyDrawCAD_CommonFunction.CLicense), which uses none of
''' its members; the licence check itself is CalreLia's. It holds nothing, so it can pass no check.
''' </summary>
Public NotInheritable Class CLicense

    Private Sub New()
    End Sub

End Class
