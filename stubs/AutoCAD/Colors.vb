' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.Colors (colours by index or RGB).
Imports System.Globalization

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod As Short
        ByAci = 195
        ByBlock = 193
        ByColor = 194
        ByLayer = 192
        ByPen = 196
        Foreground = 197
        LayerOff = 198
        LayerFrozen = 199
        None = 200
    End Enum

    ''' <summary>An unchangeable colour: an index colour (ACI) or a true colour (RGB).</summary>
    Partial Public NotInheritable Class Color
        Private ReadOnly mMethod As ColorMethod
        Private ReadOnly mIndex As Short
        Private ReadOnly mRgb As System.Drawing.Color

        ' RGB of the index colours 1 to 9.
        Private Shared ReadOnly AciRgb As Integer(,) = {{255, 0, 0}, {255, 255, 0}, {0, 255, 0}, {0, 255, 255}, {0, 0, 255}, {255, 0, 255}, {255, 255, 255}, {128, 128, 128}, {192, 192, 192}}

        Private Sub New(method As ColorMethod, index As Short, rgb As System.Drawing.Color)
            mMethod = method
            mIndex = index
            mRgb = rgb
        End Sub

        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Dim rgb As System.Drawing.Color = System.Drawing.Color.Empty
            ' Only indexes 1 to 9 get an RGB value here, and any other index leaves ColorValue
            ' empty; the host maps every index colour from 1 to 255 to its palette RGB.
            If colorIndex >= 1 AndAlso colorIndex <= 9 Then rgb = System.Drawing.Color.FromArgb(AciRgb(colorIndex - 1, 0), AciRgb(colorIndex - 1, 1), AciRgb(colorIndex - 1, 2))
            Return New Color(colorMethod, colorIndex, rgb)
        End Function

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return FromColor(System.Drawing.Color.FromArgb(red, green, blue))
        End Function

        Public Shared Function FromColor(value As System.Drawing.Color) As Color
            Return New Color(ColorMethod.ByColor, NearestIndex(value), System.Drawing.Color.FromArgb(value.R, value.G, value.B))
        End Function

        ''' <summary>The index colour (1 to 9) nearest to the RGB value.</summary>
        Private Shared Function NearestIndex(value As System.Drawing.Color) As Short
            ' Only the nine index colours 1 to 9 are tried here, so a true colour's ColorIndex is
            ' the nearest of those nine, whereas the host looks for the nearest among all 255
            ' index colours.
            Dim best As Short = 7, bestDistance As Integer = Integer.MaxValue
            For i As Integer = 0 To 8
                Dim d As Integer = (AciRgb(i, 0) - value.R) ^ 2 + (AciRgb(i, 1) - value.G) ^ 2 + (AciRgb(i, 2) - value.B) ^ 2
                If d < bestDistance Then
                    bestDistance = d
                    best = CShort(i + 1)
                End If
            Next
            Return best
        End Function

        Public ReadOnly Property ColorMethod As ColorMethod
            Get
                Return mMethod
            End Get
        End Property

        Public ReadOnly Property ColorIndex As Short
            Get
                Select Case mMethod
                    Case ColorMethod.ByLayer : Return 256
                    Case ColorMethod.ByBlock : Return 0
                End Select
                Return mIndex
            End Get
        End Property

        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return mRgb
            End Get
        End Property

        Public ReadOnly Property IsByLayer As Boolean
            Get
                Return mMethod = ColorMethod.ByLayer
            End Get
        End Property

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return mMethod = ColorMethod.ByBlock
            End Get
        End Property

        Friend Function ToFileText() As String
            Return CInt(mMethod).ToString(CultureInfo.InvariantCulture) & " " & mIndex.ToString(CultureInfo.InvariantCulture) & " " & mRgb.ToArgb().ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FromFileText(s As String) As Color
            Dim parts As String() = s.Split(" "c)
            Dim argb As Integer = Integer.Parse(parts(2), CultureInfo.InvariantCulture)
            Return New Color(CType(Short.Parse(parts(0), CultureInfo.InvariantCulture), ColorMethod), Short.Parse(parts(1), CultureInfo.InvariantCulture), If(argb = 0, System.Drawing.Color.Empty, System.Drawing.Color.FromArgb(argb)))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o As Color = TryCast(obj, Color)
            If o Is Nothing Then Return False
            If mMethod <> o.mMethod Then Return False
            If mMethod = ColorMethod.ByColor Then Return mRgb.ToArgb() = o.mRgb.ToArgb()
            Return ColorIndex = o.ColorIndex
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return CInt(mMethod) * 397 Xor mIndex
        End Function

        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not (a = b)
        End Operator

        Public Overrides Function ToString() As String
            If mMethod = ColorMethod.ByColor Then Return mRgb.R & "," & mRgb.G & "," & mRgb.B
            If mMethod = ColorMethod.ByLayer Then Return "BYLAYER"
            If mMethod = ColorMethod.ByBlock Then Return "BYBLOCK"
            Return mIndex.ToString()
        End Function
    End Class

End Namespace
