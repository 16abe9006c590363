''' <summary>
''' The connection lines of a selection and what each one is joined to, worked out from the drawing:
''' a line end that lies on a port's connection point (the insertion point of a block named PORT or
''' PortOutside inside a selected symbol's definition, taken to the drawing by the symbol's block
''' transform) is connected to that symbol and port; otherwise a line end lying on another selected
''' line (at its end or anywhere along it) is connected to that line. Points match within 0.01
''' drawing units.
''' </summary>
Public Class Connections

    Private Const PointTolerance As Double = 0.01

    Private ReadOnly mDocument As Document
    Private ReadOnly mConnections As New List(Of Connection)

    Public Sub New(ByVal oDocument As Document)
        mDocument = oDocument
    End Sub

    ''' <summary>The lines read by the last ReadConnections, in selection order.</summary>
    Public ReadOnly Property Connections As List(Of Connection)
        Get
            Return mConnections
        End Get
    End Property

    ''' <summary>The line with that ObjectId, or Nothing when it is not among the lines read.</summary>
    Default Public ReadOnly Property Item(ByVal LineID As ObjectId) As Connection
        Get
            For Each conn As Connection In mConnections
                If conn.ObjectId = LineID Then Return conn
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads the connection lines among the ids and joins their ends to the ports of the symbols
    ''' and to the other lines among the same ids.
    ''' </summary>
    Public Sub ReadConnections(ByVal SelectedIDs As ObjectIdCollection)
        mConnections.Clear()
        If SelectedIDs Is Nothing Then Exit Sub
        Dim lineProps As New ConnectionProperties(mDocument)
        Dim symbolProps As New SymbolProperty(mDocument)
        Dim lines As New List(Of LineShape)
        Dim ports As New List(Of PortPoint)
        Dim seen As New ObjectIdCollection
        Using tr As Transaction = mDocument.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In SelectedIDs
                If id.IsNull OrElse id.IsErased OrElse seen.Contains(id) Then Continue For
                seen.Add(id)
                Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                If TypeOf ent Is Polyline Then
                    If lineProps.IsValidConnectionLine(ent) Then lines.Add(New LineShape(CType(ent, Polyline)))
                ElseIf TypeOf ent Is BlockReference AndAlso symbolProps.IsValidSymbol(ent) Then
                    Dim symbol As BlockReference = ent
                    Dim definition As BlockTableRecord = tr.GetObject(symbol.BlockTableRecord, OpenMode.ForRead)
                    For Each nestedID As ObjectId In definition
                        Dim nested As BlockReference = TryCast(tr.GetObject(nestedID, OpenMode.ForRead), BlockReference)
                        If nested Is Nothing Then Continue For
                        Dim name As String = nested.Name.ToUpperInvariant()
                        If name = "PORT" OrElse name = "PORTOUTSIDE" Then
                            ports.Add(New PortPoint With {.SymbolID = symbol.ObjectId, .PortID = nested.ObjectId, .Point = nested.Position.TransformBy(symbol.BlockTransform)})
                        End If
                    Next
                End If
            Next
            tr.Commit()
        End Using

        For Each line As LineShape In lines
            mConnections.Add(New Connection(line.Id, line.StartPoint, line.EndPoint))
        Next
        For i As Integer = 0 To lines.Count - 1
            JoinEnd(i, True, lines, ports)
            JoinEnd(i, False, lines, ports)
        Next
    End Sub

    Private Sub JoinEnd(ByVal index As Integer, ByVal atStart As Boolean, ByVal lines As List(Of LineShape), ByVal ports As List(Of PortPoint))
        Dim conn As Connection = mConnections(index)
        Dim point As Point3d = If(atStart, lines(index).StartPoint, lines(index).EndPoint)

        For Each port As PortPoint In ports
            If Distance(port.Point, point) <= PointTolerance Then
                If atStart Then
                    conn.isStartContsToSymbol = True
                    conn.StartConnectedToSymbolID = port.SymbolID
                    conn.StartConnectedToPortID = port.PortID
                Else
                    conn.isEndContsToSymbol = True
                    conn.EndConnectedToSymbolID = port.SymbolID
                    conn.EndConnectedToPortID = port.PortID
                End If
                Exit Sub
            End If
        Next

        ' The other lines this end lies on; one whose end is here comes first.
        Dim touched As New List(Of Integer)
        For j As Integer = 0 To lines.Count - 1
            If j = index OrElse lines(j).DistanceTo(point) > PointTolerance Then Continue For
            If lines(j).IsAtEnd(point, PointTolerance) Then
                touched.Insert(touched.Where(Function(k) lines(k).IsAtEnd(point, PointTolerance)).Count(), j)
            Else
                touched.Add(j)
            End If
        Next
        If touched.Count = 0 Then Exit Sub

        Dim first As ObjectId = lines(touched(0)).Id
        If atStart Then
            conn.isStartContsToConnection = True
            conn.StartConnectedToConnectionID = first
        Else
            conn.isEndContsToConnection = True
            conn.EndConnectedToConnectionID = first
        End If
        For Each j As Integer In touched
            If j <> touched(0) AndAlso Not conn.FromConnectsId.Contains(lines(j).Id) Then conn.FromConnectsId.Add(lines(j).Id)
            ' An end landing part-way along another line taps into it.
            If Not lines(j).IsAtEnd(point, PointTolerance) AndAlso Not mConnections(j).ToConnectsId.Contains(conn.ObjectId) Then
                mConnections(j).ToConnectsId.Add(conn.ObjectId)
            End If
        Next
    End Sub

    Private Shared Function Distance(ByVal a As Point3d, ByVal b As Point3d) As Double
        Return Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2)
    End Function

    Private Class PortPoint
        Public SymbolID As ObjectId
        Public PortID As ObjectId
        Public Point As Point3d
    End Class

    ''' <summary>A line's vertices and bulges, for the distance from a point to it.</summary>
    Private Class LineShape
        Public ReadOnly Id As ObjectId
        Public ReadOnly StartPoint As Point3d
        Public ReadOnly EndPoint As Point3d
        Private ReadOnly Points As New List(Of Point3d)
        Private ReadOnly Bulges As New List(Of Double)
        Private ReadOnly Closed As Boolean

        Public Sub New(ByVal line As Polyline)
            Id = line.ObjectId
            StartPoint = line.StartPoint
            EndPoint = line.EndPoint
            Closed = line.Closed
            For i As Integer = 0 To line.NumberOfVertices - 1
                Points.Add(line.GetPoint3dAt(i))
                Bulges.Add(line.GetBulgeAt(i))
            Next
        End Sub

        Public Function IsAtEnd(ByVal p As Point3d, ByVal tolerance As Double) As Boolean
            Return Distance(p, StartPoint) <= tolerance OrElse Distance(p, EndPoint) <= tolerance
        End Function

        Public Function DistanceTo(ByVal p As Point3d) As Double
            If Points.Count = 0 Then Return Double.MaxValue
            If Points.Count = 1 Then Return Distance(p, Points(0))
            Dim best As Double = Double.MaxValue
            Dim segments As Integer = If(Closed, Points.Count, Points.Count - 1)
            For i As Integer = 0 To segments - 1
                Dim a As Point3d = Points(i)
                Dim b As Point3d = Points((i + 1) Mod Points.Count)
                best = Math.Min(best, SegmentDistance(p, a, b, Bulges(i)))
            Next
            Return best
        End Function

        Private Shared Function SegmentDistance(ByVal p As Point3d, ByVal a As Point3d, ByVal b As Point3d, ByVal bulge As Double) As Double
            Dim dx As Double = b.X - a.X
            Dim dy As Double = b.Y - a.Y
            Dim chord As Double = Math.Sqrt(dx * dx + dy * dy)
            If chord < 0.000000001 Then Return Distance(p, a)
            If Math.Abs(bulge) < 0.000000001 Then
                Dim t As Double = ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / (chord * chord)
                t = Math.Max(0, Math.Min(1, t))
                Return Math.Sqrt((a.X + t * dx - p.X) ^ 2 + (a.Y + t * dy - p.Y) ^ 2)
            End If
            ' Arc from a to b: centre off the chord's middle along its left normal, sweep 4*atan(bulge)
            ' (counter-clockwise when positive).
            Dim offset As Double = chord * (1 - bulge * bulge) / (4 * bulge)
            Dim cx As Double = (a.X + b.X) / 2 - dy / chord * offset
            Dim cy As Double = (a.Y + b.Y) / 2 + dx / chord * offset
            Dim radius As Double = Math.Abs(chord * (1 + bulge * bulge) / (4 * bulge))
            Dim sweep As Double = 4 * Math.Atan(Math.Abs(bulge))
            Dim startAngle As Double = Math.Atan2(a.Y - cy, a.X - cx)
            Dim angle As Double = Math.Atan2(p.Y - cy, p.X - cx)
            Dim delta As Double = If(bulge > 0, angle - startAngle, startAngle - angle)
            delta = delta - 2 * Math.PI * Math.Floor(delta / (2 * Math.PI))
            If delta <= sweep Then Return Math.Abs(Math.Sqrt((p.X - cx) ^ 2 + (p.Y - cy) ^ 2) - radius)
            Return Math.Min(Distance(p, a), Distance(p, b))
        End Function
    End Class

End Class
