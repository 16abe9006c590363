' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.DatabaseServices, the drawing
' entities (lines, arcs, circles, polylines, texts, attributes, block references, hatches) with
' their geometry computed for real.
Imports System.Collections
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class DBObject
        ''' <summary>Changes a property as part of a change to another object (no open check).</summary>
        Friend Sub SetValInternal(key As String, value As Object)
            If Db IsNot Nothing Then Db.NoteWrite(Me, True)
            Props(key) = value
        End Sub
    End Class

    Partial Public Class Line
        Inherits Entity

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            Props("StartPoint") = pointer1
            Props("EndPoint") = pointer2
        End Sub

        Public Property StartPoint As Point3d
            Get
                Return GetVal(Of Point3d)("StartPoint")
            End Get
            Set(value As Point3d)
                SetVal("StartPoint", value)
            End Set
        End Property

        Public Property EndPoint As Point3d
            Get
                Return GetVal(Of Point3d)("EndPoint")
            End Get
            Set(value As Point3d)
                SetVal("EndPoint", value)
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return StartPoint.DistanceTo(EndPoint)
            End Get
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Return New List(Of CurvePiece) From {CurvePiece.Segment(StartPoint.TransformBy(m), EndPoint.TransformBy(m))}
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            SetVal("StartPoint", StartPoint.TransformBy(transform))
            SetVal("EndPoint", EndPoint.TransformBy(transform))
        End Sub
    End Class

    Partial Public Class Circle
        Inherits Entity

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Props("Center") = center
            Props("Normal") = normal
            Props("Radius") = radius
        End Sub

        Public Property Center As Point3d
            Get
                Return GetVal(Of Point3d)("Center")
            End Get
            Set(value As Point3d)
                SetVal("Center", value)
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return GetVal(Of Double)("Radius")
            End Get
            Set(value As Double)
                SetVal("Radius", value)
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return GetVal("Normal", Vector3d.ZAxis)
            End Get
            Set(value As Vector3d)
                SetVal("Normal", value)
            End Set
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim c As Point3d = Center.TransformBy(m)
            Dim r As Double = c.DistanceTo(New Point3d(Center.X + Radius, Center.Y, Center.Z).TransformBy(m))
            Return New List(Of CurvePiece) From {CurvePiece.Circle(c, r)}
        End Function

        ''' <summary>
        ''' Only the X direction sets the new radius and Normal is left as it was. For example, a
        ''' scale of 2 in X and 1 in Y doubles the radius here. The host turns the normal with the
        ''' transform and rejects a non-uniform scale with eCannotScaleNonUniformly.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim c As Point3d = Center.TransformBy(transform)
            SetVal("Radius", c.DistanceTo(New Point3d(Center.X + Radius, Center.Y, Center.Z).TransformBy(transform)))
            SetVal("Center", c)
        End Sub
    End Class

    ''' <summary>A counter-clockwise arc from StartAngle to EndAngle (radians).</summary>
    Partial Public Class Arc
        Inherits Entity

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Props("Center") = center
            Props("Radius") = radius
            Props("StartAngle") = startAngle
            Props("EndAngle") = endAngle
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.New(center, radius, startAngle, endAngle)
            Props("Normal") = normal
        End Sub

        Public Property Center As Point3d
            Get
                Return GetVal(Of Point3d)("Center")
            End Get
            Set(value As Point3d)
                SetVal("Center", value)
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return GetVal(Of Double)("Radius")
            End Get
            Set(value As Double)
                SetVal("Radius", value)
            End Set
        End Property

        Public Property StartAngle As Double
            Get
                Return GetVal(Of Double)("StartAngle")
            End Get
            Set(value As Double)
                SetVal("StartAngle", value)
            End Set
        End Property

        Public Property EndAngle As Double
            Get
                Return GetVal(Of Double)("EndAngle")
            End Get
            Set(value As Double)
                SetVal("EndAngle", value)
            End Set
        End Property

        Public ReadOnly Property StartPoint As Point3d
            Get
                ' Normal is ignored and the point is taken in the world XY plane. The host
                ' measures the angle in the arc's own plane about its Normal.
                Return New Point3d(Center.X + Radius * Math.Cos(StartAngle), Center.Y + Radius * Math.Sin(StartAngle), Center.Z)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return New Point3d(Center.X + Radius * Math.Cos(EndAngle), Center.Y + Radius * Math.Sin(EndAngle), Center.Z)
            End Get
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim c As Point3d = Center.TransformBy(m)
            Dim sp As Point3d = StartPoint.TransformBy(m), ep As Point3d = EndPoint.TransformBy(m)
            If m.Determinant < 0 Then
                Dim t As Point3d = sp : sp = ep : ep = t
            End If
            Return New List(Of CurvePiece) From {CurvePiece.Arc(c, c.DistanceTo(sp), Math.Atan2(sp.Y - c.Y, sp.X - c.X), Math.Atan2(ep.Y - c.Y, ep.X - c.X))}
        End Function

        ''' <summary>
        ''' Normal stays unchanged here, while the host transforms it with the arc.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim p As CurvePiece = GetPieces(transform)(0)
            SetVal("Center", p.Center)
            SetVal("Radius", p.Radius)
            SetVal("StartAngle", GeometryMath.NormalizeAngle(p.StartAngle))
            SetVal("EndAngle", GeometryMath.NormalizeAngle(p.EndAngle))
        End Sub
    End Class

    ''' <summary>One vertex of a light-weight polyline.</summary>
    Partial Friend Structure PolyVertex
        Public Point As Point2d
        Public Bulge As Double
        Public StartWidth As Double
        Public EndWidth As Double
    End Structure

    Partial Public Class Polyline
        Inherits Entity

        Public Sub New()
        End Sub

        Public Sub New(vertices As Integer)
        End Sub

        Private ReadOnly Property Vertices As List(Of PolyVertex)
            Get
                Return GetVal("Vertices", New List(Of PolyVertex))
            End Get
        End Property

        Private Sub ChangeVertices(change As Action(Of List(Of PolyVertex)))
            Dim list As New List(Of PolyVertex)(Vertices)
            change(list)
            SetVal("Vertices", list)
        End Sub

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            ChangeVertices(Sub(l) l.Insert(index, New PolyVertex With {.Point = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth}))
        End Sub

        Public Sub RemoveVertexAt(index As Integer)
            ChangeVertices(Sub(l) l.RemoveAt(index))
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            CheckIndex(index)
            Return Vertices(index).Point
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            CheckIndex(index)
            Dim p As Point2d = Vertices(index).Point
            Return New Point3d(p.X, p.Y, Elevation)
        End Function

        Public Sub SetPointAt(index As Integer, pt As Point2d)
            CheckIndex(index)
            ChangeVertices(Sub(l)
                               Dim v As PolyVertex = l(index)
                               v.Point = pt
                               l(index) = v
                           End Sub)
        End Sub

        Public Function GetBulgeAt(index As Integer) As Double
            CheckIndex(index)
            Return Vertices(index).Bulge
        End Function

        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            CheckIndex(index)
            ChangeVertices(Sub(l)
                               Dim v As PolyVertex = l(index)
                               v.Bulge = bulge
                               l(index) = v
                           End Sub)
        End Sub

        Private Sub CheckIndex(index As Integer)
            If index < 0 OrElse index >= Vertices.Count Then Throw New Runtime.Exception(ErrorStatus.InvalidIndex)
        End Sub

        Public Property Closed As Boolean
            Get
                Return GetVal(Of Boolean)("Closed")
            End Get
            Set(value As Boolean)
                SetVal("Closed", value)
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return GetVal(Of Double)("Elevation")
            End Get
            Set(value As Double)
                SetVal("Elevation", value)
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return GetVal("Normal", Vector3d.ZAxis)
            End Get
            Set(value As Vector3d)
                SetVal("Normal", value)
            End Set
        End Property

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
        End Property

        ''' <summary>The last vertex; for a closed polyline the first one.</summary>
        Public ReadOnly Property EndPoint As Point3d
            Get
                If Closed Then Return GetPoint3dAt(0)
                Return GetPoint3dAt(Vertices.Count - 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Dim total As Double = 0
                For Each p As CurvePiece In GetPieces(Matrix3d.Identity)
                    If p.IsArc Then
                        total += p.Radius * (p.EndAngle - p.StartAngle)
                    Else
                        total += p.StartPoint.DistanceTo(p.EndPoint)
                    End If
                Next
                Return total
            End Get
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim result As New List(Of CurvePiece)
            Dim vs As List(Of PolyVertex) = Vertices
            Dim n As Integer = vs.Count
            Dim last As Integer = If(Closed, n - 1, n - 2)
            Dim mirrored As Boolean = m.Determinant < 0
            For i As Integer = 0 To last
                Dim a As PolyVertex = vs(i), b As PolyVertex = vs((i + 1) Mod n)
                Dim p1 As Point3d = New Point3d(a.Point.X, a.Point.Y, Elevation).TransformBy(m)
                Dim p2 As Point3d = New Point3d(b.Point.X, b.Point.Y, Elevation).TransformBy(m)
                result.Add(CurvePiece.FromBulge(p1, p2, If(mirrored, -a.Bulge, a.Bulge)))
            Next
            If n = 1 Then
                Dim p As Point3d = GetPoint3dAt(0).TransformBy(m)
                result.Add(CurvePiece.Segment(p, p))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Normal stays unchanged here, while the host transforms it with the polyline.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim mirrored As Boolean = transform.Determinant < 0
            Dim list As New List(Of PolyVertex)
            Dim elev As Double = Elevation
            For Each v As PolyVertex In Vertices
                Dim p As Point3d = New Point3d(v.Point.X, v.Point.Y, Elevation).TransformBy(transform)
                If list.Count = 0 Then elev = p.Z
                list.Add(New PolyVertex With {.Point = New Point2d(p.X, p.Y), .Bulge = If(mirrored, -v.Bulge, v.Bulge), .StartWidth = v.StartWidth, .EndWidth = v.EndWidth})
            Next
            SetVal("Vertices", list)
            SetVal("Elevation", elev)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
    End Enum

    ''' <summary>Single-line text. Its box is estimated: 0.6 of the height per character.</summary>
    Partial Public Class DBText
        Inherits Entity

        Public Sub New()
        End Sub

        Public Property TextString As String
            Get
                Return GetVal("TextString", String.Empty)
            End Get
            Set(value As String)
                SetVal("TextString", If(value, String.Empty))
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return GetVal(Of Point3d)("Position")
            End Get
            Set(value As Point3d)
                Dim delta As Vector3d = Position.GetVectorTo(value)
                SetVal("Position", value)
                SetVal("AlignmentPoint", AlignmentPoint + delta)
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return GetVal(Of Point3d)("AlignmentPoint")
            End Get
            Set(value As Point3d)
                SetVal("AlignmentPoint", value)
            End Set
        End Property

        Public Property Height As Double
            Get
                Return GetVal("Height", 2.5)
            End Get
            Set(value As Double)
                SetVal("Height", value)
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return GetVal(Of Double)("Rotation")
            End Get
            Set(value As Double)
                SetVal("Rotation", value)
            End Set
        End Property

        Public Property WidthFactor As Double
            Get
                Return GetVal("WidthFactor", 1.0)
            End Get
            Set(value As Double)
                SetVal("WidthFactor", value)
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Return GetVal(Of ObjectId)("TextStyleId")
            End Get
            Set(value As ObjectId)
                SetVal("TextStyleId", value)
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return GetVal("HorizontalMode", TextHorizontalMode.TextLeft)
            End Get
            Set(value As TextHorizontalMode)
                SetVal("HorizontalMode", value)
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return GetVal("VerticalMode", TextVerticalMode.TextBase)
            End Get
            Set(value As TextVerticalMode)
                SetVal("VerticalMode", value)
            End Set
        End Property

        Public Property Justify As AttachmentPoint
            Get
                Dim row As Integer = If(VerticalMode = TextVerticalMode.TextTop, 0, If(VerticalMode = TextVerticalMode.TextVerticalMid, 1, If(VerticalMode = TextVerticalMode.TextBottom, 2, 3)))
                Dim col As Integer = If(HorizontalMode = TextHorizontalMode.TextRight, 2, If(HorizontalMode = TextHorizontalMode.TextLeft, 0, 1))
                Return CType(row * 3 + col + 1, AttachmentPoint)
            End Get
            Set(value As AttachmentPoint)
                Dim i As Integer = CInt(value) - 1
                SetVal("HorizontalMode", CType(If(i Mod 3 = 0, 0, If(i Mod 3 = 1, 1, 2)), TextHorizontalMode))
                SetVal("VerticalMode", CType(If(i \ 3 = 0, 3, If(i \ 3 = 1, 2, If(i \ 3 = 2, 1, 0))), TextVerticalMode))
            End Set
        End Property

        Public Property IsMirroredInX As Boolean
            Get
                Return GetVal(Of Boolean)("IsMirroredInX")
            End Get
            Set(value As Boolean)
                SetVal("IsMirroredInX", value)
            End Set
        End Property

        Public Property IsMirroredInY As Boolean
            Get
                Return GetVal(Of Boolean)("IsMirroredInY")
            End Get
            Set(value As Boolean)
                SetVal("IsMirroredInY", value)
            End Set
        End Property

        Public Overrides Sub SetDatabaseDefaults(db As Database)
            MyBase.SetDatabaseDefaults(db)
            If db IsNot Nothing Then
                Dim ts As TextStyleTable = TryCast(db.TextStyleTableId.Target, TextStyleTable)
                ' The style is always Standard here, while the host uses the database's current
                ' text style.
                If ts IsNot Nothing AndAlso ts.Has("Standard") Then SetVal("TextStyleId", ts("Standard"))
            End If
        End Sub

        ''' <summary>The text box corners (in the text's own frame placed in the world).</summary>
        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim result As New List(Of CurvePiece)
            Dim text As String = TextString
            If text.Trim().Length = 0 Then Return result
            ' The host measures the glyphs of the style's font, so its box differs from this
            ' estimate. For example, height 2.5, width factor 1 and a 4-character string give a
            ' box 0.6 × 2.5 × 1 × 4 = 6 wide here.
            Dim w As Double = 0.6 * Height * WidthFactor * text.Length, h As Double = Height
            Dim anchor As Point3d = If(HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase, Position, AlignmentPoint)
            Dim x0 As Double = 0, y0 As Double = 0
            Select Case HorizontalMode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid, TextHorizontalMode.TextAlign, TextHorizontalMode.TextFit : x0 = -w / 2
                Case TextHorizontalMode.TextRight : x0 = -w
            End Select
            If HorizontalMode = TextHorizontalMode.TextMid Then y0 = -h / 2
            Select Case VerticalMode
                Case TextVerticalMode.TextTop : y0 = -h
                Case TextVerticalMode.TextVerticalMid : y0 = -h / 2
            End Select
            Dim sx As Double = If(IsMirroredInX, -1, 1), sy As Double = If(IsMirroredInY, -1, 1)
            Dim frame As Matrix3d = m * Matrix3d.Displacement(anchor.GetAsVector()) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin)
            Dim corners As Point3d() = {New Point3d(sx * x0, sy * y0, 0), New Point3d(sx * (x0 + w), sy * y0, 0), New Point3d(sx * (x0 + w), sy * (y0 + h), 0), New Point3d(sx * x0, sy * (y0 + h), 0)}
            For i As Integer = 0 To 3
                result.Add(CurvePiece.Segment(corners(i).TransformBy(frame), corners((i + 1) Mod 4).TransformBy(frame)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Moves the text with the transform; a mirroring shows as IsMirroredInX. A mirroring is told
        ''' by the in-plane turn of the text's axes, as a half turn about a line in the plane
        ''' (Matrix3d.Mirroring(Line3d)) turns the text over with a positive determinant.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim xdir As Vector3d = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Dim ydir As Vector3d = New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0).TransformBy(transform)
            Dim mirrored As Boolean = xdir.X * ydir.Y - xdir.Y * ydir.X < 0
            If mirrored Then xdir = xdir.Negate()
            SetValInternal("Position", Position.TransformBy(transform))
            SetValInternal("AlignmentPoint", AlignmentPoint.TransformBy(transform))
            AssertWriteEnabled()
            Props("Rotation") = GeometryMath.NormalizeAngle(Math.Atan2(xdir.Y, xdir.X))
            If ydir.Length > 0 Then
                Props("WidthFactor") = WidthFactor * xdir.Length / ydir.Length
                Props("Height") = Height * ydir.Length
            End If
            If mirrored Then Props("IsMirroredInX") = Not IsMirroredInX
        End Sub
    End Class

    Partial Public Class MText
        Inherits Entity

        Public Sub New()
        End Sub

        Public Property Contents As String
            Get
                Return GetVal("Contents", String.Empty)
            End Get
            Set(value As String)
                SetVal("Contents", If(value, String.Empty))
            End Set
        End Property

        ''' <summary>The contents without format codes; paragraphs separated by CR LF.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim s As String = Contents
                s = System.Text.RegularExpressions.Regex.Replace(s, "\\[PpNn]", vbCrLf)
                s = System.Text.RegularExpressions.Regex.Replace(s, "\\[A-Za-z][^;\\{}]*;", "")
                s = System.Text.RegularExpressions.Regex.Replace(s, "\\([\\{}])", "$1")
                s = s.Replace("{", "").Replace("}", "")
                Return s
            End Get
        End Property

        Public Property Location As Point3d
            Get
                Return GetVal(Of Point3d)("Location")
            End Get
            Set(value As Point3d)
                SetVal("Location", value)
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Return GetVal("TextHeight", 2.5)
            End Get
            Set(value As Double)
                SetVal("TextHeight", value)
            End Set
        End Property

        Public Property Width As Double
            Get
                Return GetVal(Of Double)("Width")
            End Get
            Set(value As Double)
                SetVal("Width", value)
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return GetVal(Of Double)("Rotation")
            End Get
            Set(value As Double)
                SetVal("Rotation", value)
            End Set
        End Property

        Public Property Attachment As AttachmentPoint
            Get
                Return GetVal("Attachment", AttachmentPoint.TopLeft)
            End Get
            Set(value As AttachmentPoint)
                SetVal("Attachment", value)
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Return GetVal(Of ObjectId)("TextStyleId")
            End Get
            Set(value As ObjectId)
                SetVal("TextStyleId", value)
            End Set
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim result As New List(Of CurvePiece)
            Dim lines As String() = Text.Split(New String() {vbCrLf}, StringSplitOptions.None)
            If Text.Trim().Length = 0 Then Return result
            Dim h As Double = TextHeight
            Dim w As Double = If(Width > 0, Width, 0.6 * h * lines.Max(Function(l) l.Length))
            Dim ht As Double = lines.Length * h + (lines.Length - 1) * 0.667 * h
            Dim i As Integer = CInt(Attachment) - 1
            Dim x0 As Double = If(i Mod 3 = 0, 0, If(i Mod 3 = 1, -w / 2, -w))
            Dim y0 As Double = If(i \ 3 = 0, -ht, If(i \ 3 = 1, -ht / 2, 0))
            Dim frame As Matrix3d = m * Matrix3d.Displacement(Location.GetAsVector()) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin)
            Dim corners As Point3d() = {New Point3d(x0, y0, 0), New Point3d(x0 + w, y0, 0), New Point3d(x0 + w, y0 + ht, 0), New Point3d(x0, y0 + ht, 0)}
            For k As Integer = 0 To 3
                result.Add(CurvePiece.Segment(corners(k).TransformBy(frame), corners((k + 1) Mod 4).TransformBy(frame)))
            Next
            Return result
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim xdir As Vector3d = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Dim ydir As Vector3d = New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0).TransformBy(transform)
            If xdir.X * ydir.Y - xdir.Y * ydir.X < 0 Then xdir = xdir.Negate()
            SetVal("Location", Location.TransformBy(transform))
            SetVal("Rotation", GeometryMath.NormalizeAngle(Math.Atan2(xdir.Y, xdir.X)))
            SetVal("TextHeight", TextHeight * ydir.Length)
            SetVal("Width", Width * xdir.Length)
        End Sub
    End Class

    Partial Public Class AttributeDefinition
        Inherits DBText

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Props("Position") = position
            Props("AlignmentPoint") = position
            Props("TextString") = If(text, String.Empty)
            Props("Tag") = If(tag, String.Empty).ToUpperInvariant()
            Props("Prompt") = If(prompt, String.Empty)
            Props("TextStyleId") = style
        End Sub

        Public Property Tag As String
            Get
                Return GetVal("Tag", String.Empty)
            End Get
            Set(value As String)
                SetVal("Tag", If(value, String.Empty).ToUpperInvariant())
            End Set
        End Property

        Public Property Prompt As String
            Get
                Return GetVal("Prompt", String.Empty)
            End Get
            Set(value As String)
                SetVal("Prompt", value)
            End Set
        End Property

        Public Property Constant As Boolean
            Get
                Return GetVal(Of Boolean)("Constant")
            End Get
            Set(value As Boolean)
                SetVal("Constant", value)
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return GetVal(Of Boolean)("Invisible")
            End Get
            Set(value As Boolean)
                SetVal("Invisible", value)
            End Set
        End Property
    End Class

    Partial Public Class AttributeReference
        Inherits DBText

        Public Sub New()
        End Sub

        Public Property Tag As String
            Get
                Return GetVal("Tag", String.Empty)
            End Get
            Set(value As String)
                SetVal("Tag", If(value, String.Empty).ToUpperInvariant())
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return GetVal(Of Boolean)("Invisible")
            End Get
            Set(value As Boolean)
                SetVal("Invisible", value)
            End Set
        End Property

        ''' <summary>Takes the definition's tag, text and text properties, placed by the block transform.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            For Each key As String In {"Tag", "TextString", "Height", "Rotation", "WidthFactor", "TextStyleId", "HorizontalMode", "VerticalMode", "Invisible", "Position", "AlignmentPoint", "IsMirroredInX", "IsMirroredInY", "Layer", "Color"}
                If attDef.Props.ContainsKey(key) Then SetVal(key, DwgValues.CloneValue(attDef.Props(key), Nothing))
            Next
            TransformBy(blockTransform)
        End Sub

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            If Invisible Then Return New List(Of CurvePiece)
            Return MyBase.GetPieces(m)
        End Function
    End Class

    ''' <summary>The attribute references of a block reference, as object ids.</summary>
    Partial Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly mOwner As BlockReference

        Friend Sub New(owner As BlockReference)
            mOwner = owner
        End Sub

        Friend ReadOnly Property Ids As List(Of ObjectId)
            Get
                Return mOwner.GetVal("Attributes", New List(Of ObjectId)).Where(Function(i) Not i.IsErased).ToList()
            End Get
        End Property

        ''' <summary>Adds the attribute to the database, owned by the block reference.</summary>
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            If mOwner.Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            mOwner.AssertWriteEnabled()
            Dim id As ObjectId = mOwner.Db.AddObject(attribute, mOwner.ObjectId, True)
            Dim list As New List(Of ObjectId)(mOwner.GetVal("Attributes", New List(Of ObjectId)))
            list.Add(id)
            mOwner.SetVal("Attributes", list)
            Return id
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Ids(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ids.GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockReference
        Inherits Entity

        Friend Sub New()
        End Sub

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Props("Position") = position
            Props("BlockTableRecord") = blockTableRecord
        End Sub

        Public Property Position As Point3d
            Get
                Return GetVal(Of Point3d)("Position")
            End Get
            Set(value As Point3d)
                ' As on the host, the attribute references stay where they are.
                SetVal("Position", value)
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return GetVal(Of Double)("Rotation")
            End Get
            Set(value As Double)
                SetVal("Rotation", value)
            End Set
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return GetVal("ScaleFactors", New Scale3d(1))
            End Get
            Set(value As Scale3d)
                SetVal("ScaleFactors", value)
            End Set
        End Property

        Public Property Normal As Vector3d
            Get
                Return GetVal("Normal", Vector3d.ZAxis)
            End Get
            Set(value As Vector3d)
                SetVal("Normal", value)
            End Set
        End Property

        Public Property BlockTableRecord As ObjectId
            Get
                Return GetVal(Of ObjectId)("BlockTableRecord")
            End Get
            Set(value As ObjectId)
                SetVal("BlockTableRecord", value)
            End Set
        End Property

        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                ' This is always the referenced record here. For an anonymous reference to a
                ' dynamic block, the host returns the dynamic block's own definition instead.
                Return BlockTableRecord
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                ' This is always False because the stub has no dynamic blocks. The host returns
                ' True for a reference to a dynamic block definition.
                Return False
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Dim btr As BlockTableRecord = TryCast(BlockTableRecord.Target, BlockTableRecord)
                If btr Is Nothing Then Return String.Empty
                Return btr.Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Block coordinates to world: move by -origin, scale, rotate, move to Position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim origin As Point3d = Point3d.Origin
                Dim btr As BlockTableRecord = TryCast(BlockTableRecord.Target, BlockTableRecord)
                If btr IsNot Nothing Then origin = btr.Origin
                Return GeometryMath.InsertionTransform(Position, Rotation, ScaleFactors, Normal) * Matrix3d.Displacement(Point3d.Origin.GetVectorTo(origin).Negate())
            End Get
        End Property

        Public Function GeometryExtentsBestFit() As Extents3d
            Return GeometricExtents
        End Function

        Public Function GeometryExtentsBestFit(parentXform As Matrix3d) As Extents3d
            Dim ext As Extents3d
            If Not AddExtents(ext, parentXform) Then Throw New Runtime.Exception(ErrorStatus.NullExtents)
            Return ext
        End Function

        ''' <summary>The definition's entities (attribute definitions left out) and the visible attributes.</summary>
        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim result As New List(Of CurvePiece)
            Dim btr As BlockTableRecord = TryCast(BlockTableRecord.Target, BlockTableRecord)
            If btr IsNot Nothing Then
                Dim inner As Matrix3d = m * BlockTransform
                For Each id As ObjectId In btr.EntityIds
                    Dim e As Entity = TryCast(id.Target, Entity)
                    If e Is Nothing OrElse TypeOf e Is AttributeDefinition OrElse e Is Me Then Continue For
                    result.AddRange(e.GetPieces(inner))
                Next
            End If
            For Each id As ObjectId In AttributeCollection.Ids
                Dim a As AttributeReference = TryCast(id.Target, AttributeReference)
                If a IsNot Nothing Then result.AddRange(a.GetPieces(m))
            Next
            Return result
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim rotation As Double, xf As Double, yf As Double, zf As Double
            GeometryMath.DecomposeXY(transform * GeometryMath.InsertionTransform(Position, Me.Rotation, ScaleFactors, Normal), rotation, xf, yf, zf)
            SetVal("Position", Position.TransformBy(transform))
            SetVal("Rotation", rotation)
            SetVal("ScaleFactors", New Scale3d(xf, yf, zf))
            For Each id As ObjectId In AttributeCollection.Ids
                Dim a As AttributeReference = TryCast(id.Target, AttributeReference)
                If a Is Nothing Then Continue For
                Dim wasOpen As Boolean = a.WriteOpen
                a.WriteOpen = True
                a.TransformBy(transform)
                a.WriteOpen = wasOpen
            Next
        End Sub
    End Class

    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Derived = 4
        Textbox = 8
        Outermost = 16
    End Enum

    ''' <summary>A hatch: pattern name and boundary loops (kept as polyline vertices).</summary>
    Partial Public Class Hatch
        Inherits Entity

        Public Sub New()
        End Sub

        Public ReadOnly Property PatternName As String
            Get
                Return GetVal("PatternName", String.Empty)
            End Get
        End Property

        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            ' patternType is ignored and not kept, while the host stores it as the hatch's
            ' PatternType.
            SetVal("PatternName", patternName)
        End Sub

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return GetVal("Loops", New List(Of PolyVertex)).Where(Function(v) Double.IsNaN(v.StartWidth)).Count()
            End Get
        End Property

        ''' <summary>Adds a loop taken from closed polylines and circles.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            ' loopType is ignored and not kept, while the host records it as the type of the new
            ' loop.
            Dim loops As New List(Of PolyVertex)(GetVal("Loops", New List(Of PolyVertex)))
            For Each id As ObjectId In dbObjIds
                Dim e As Entity = TryCast(id.Target, Entity)
                If TypeOf e Is Circle Then
                    Dim c As Circle = CType(e, Circle)
                    loops.Add(New PolyVertex With {.Point = New Point2d(c.Center.X - c.Radius, c.Center.Y), .Bulge = 1, .StartWidth = Double.NaN})
                    loops.Add(New PolyVertex With {.Point = New Point2d(c.Center.X + c.Radius, c.Center.Y), .Bulge = 1})
                ElseIf TypeOf e Is Polyline Then
                    Dim pl As Polyline = CType(e, Polyline)
                    For i As Integer = 0 To pl.NumberOfVertices - 1
                        loops.Add(New PolyVertex With {.Point = pl.GetPoint2dAt(i), .Bulge = pl.GetBulgeAt(i), .StartWidth = If(i = 0, Double.NaN, 0)})
                    Next
                Else
                    ' Any entity other than a circle or polyline is refused here with
                    ' eInvalidInput. The host also builds a loop from other closed curves, or from
                    ' lines and arcs that join into a closed boundary.
                    Throw New Runtime.Exception(ErrorStatus.InvalidInput)
                End If
            Next
            SetVal("Loops", loops)
        End Sub

        ''' <summary>
        ''' This does nothing here. The host computes the hatch pattern lines or fill from the
        ''' boundary loops.
        ''' </summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim result As New List(Of CurvePiece)
            Dim all As List(Of PolyVertex) = GetVal("Loops", New List(Of PolyVertex))
            Dim start As Integer = 0
            For i As Integer = 0 To all.Count - 1
                Dim last As Boolean = i = all.Count - 1 OrElse Double.IsNaN(all(i + 1).StartWidth)
                Dim nextIndex As Integer = If(last, start, i + 1)
                Dim p1 As Point3d = New Point3d(all(i).Point.X, all(i).Point.Y, 0).TransformBy(m)
                Dim p2 As Point3d = New Point3d(all(nextIndex).Point.X, all(nextIndex).Point.Y, 0).TransformBy(m)
                result.Add(CurvePiece.FromBulge(p1, p2, If(m.Determinant < 0, -all(i).Bulge, all(i).Bulge)))
                If last Then start = i + 1
            Next
            Return result
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim list As New List(Of PolyVertex)
            For Each v As PolyVertex In GetVal("Loops", New List(Of PolyVertex))
                Dim p As Point3d = New Point3d(v.Point.X, v.Point.Y, 0).TransformBy(transform)
                list.Add(New PolyVertex With {.Point = New Point2d(p.X, p.Y), .Bulge = If(transform.Determinant < 0, -v.Bulge, v.Bulge), .StartWidth = v.StartWidth})
            Next
            SetVal("Loops", list)
        End Sub
    End Class

End Namespace
