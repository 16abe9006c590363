' Stand-in for the CAD host's .NET API: the members the objects manager (006) calls that no other
' part does.
Namespace Autodesk.AutoCAD.Geometry

    Partial Public Structure Scale3d
        ''' <summary>The X scale factor (the same as XFactor).</summary>
        Public ReadOnly Property X As Double
            Get
                Return XFactor
            End Get
        End Property
    End Structure

End Namespace
