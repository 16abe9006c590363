' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.GraphicsInterface (what a jig
' draws while the user drags).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.GraphicsInterface

    ''' <summary>Anything the display can draw; every database object is one.</summary>
    Partial Public MustInherit Class Drawable
    End Class

    ''' <summary>Collects what is drawn in one frame.</summary>
    Partial Public Class WorldGeometry
        Friend ReadOnly Drawn As New List(Of Drawable)

        Public Function Draw(value As Drawable) As Boolean
            Drawn.Add(value)
            Return True
        End Function
    End Class

    Partial Public Class WorldDraw
        Private ReadOnly mGeometry As New WorldGeometry()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Geometry As WorldGeometry
            Get
                Return mGeometry
            End Get
        End Property

        Public ReadOnly Property RegenAbort As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>The view the pointer is in; the host's view shows one drawing unit per pixel.</summary>
    Partial Public Class Viewport
        Friend Sub New()
        End Sub

        Public Function GetNumPixelsInUnitSquare(point As Point3d) As Point2d
            Return New Point2d(1, 1)
        End Function
    End Class

    Partial Public Class ViewportDraw
        Private ReadOnly mViewport As New Viewport()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Viewport As Viewport
            Get
                Return mViewport
            End Get
        End Property
    End Class

End Namespace
