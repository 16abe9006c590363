' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.DatabaseServices, the basics
' (handles, object ids, result buffers and extended data, the base object and entity classes).
Imports System.Collections
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    ''' <summary>A drawing handle; written as upper-case hexadecimal.</summary>
    Partial Public Structure Handle
        Private ReadOnly mValue As Long

        Public Sub New(value As Long)
            mValue = value
        End Sub

        Public ReadOnly Property Value As Long
            Get
                Return mValue
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mValue.ToString("X")
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Handle AndAlso CType(obj, Handle).mValue = mValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return mValue.GetHashCode()
        End Function

        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.mValue = b.mValue
        End Operator

        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.mValue <> b.mValue
        End Operator
    End Structure

    ''' <summary>Names one object of one database (the database and the object's handle).</summary>
    Partial Public Structure ObjectId
        Friend ReadOnly Db As Database
        Friend ReadOnly HandleValue As Long

        Friend Sub New(db As Database, handleValue As Long)
            Me.Db = db
            Me.HandleValue = handleValue
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Db IsNot Nothing AndAlso Db.Objects.ContainsKey(HandleValue)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        ''' <summary>The object itself, erased or not; Nothing for a null or unknown id.</summary>
        Friend ReadOnly Property Target As DBObject
            Get
                If Db Is Nothing Then Return Nothing
                Dim o As DBObject = Nothing
                Db.Objects.TryGetValue(HandleValue, o)
                Return o
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Dim o As DBObject = Target
                Return o Is Nothing OrElse o.ErasedFlag
            End Get
        End Property

        ''' <summary>Erased itself or through an erased owner.</summary>
        Public ReadOnly Property IsEffectivelyErased As Boolean
            Get
                Dim o As DBObject = Target
                Dim guard As Integer = 0
                While o IsNot Nothing AndAlso guard < 64
                    If o.ErasedFlag Then Return True
                    o = o.Owner.Target
                    guard += 1
                End While
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Dim o As DBObject = Target
                If o Is Nothing Then Return Nothing
                Return RXClass.GetClass(o.GetType())
            End Get
        End Property

        ''' <summary>Opens the object in the database's top transaction (or directly when there is none).</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return GetObject(mode, False)
        End Function

        Public Function GetObject(mode As OpenMode, openErased As Boolean) As DBObject
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NullObjectId)
            Return Db.OpenObject(Me, mode, openErased, Db.TransactionManager.TopTransaction)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is ObjectId Then Return False
            Dim o As ObjectId = CType(obj, ObjectId)
            Return o.Db Is Db AndAlso o.HandleValue = HandleValue
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HandleValue.GetHashCode()
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a.Equals(b)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & HandleValue.ToString() & ")"
        End Function
    End Structure

    ''' <summary>Run-time class of a database object: Name as "AcDb..." and the DXF name.</summary>
    Partial Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String

        Private Sub New(name As String, dxfName As String)
            Me.Name = name
            Me.DxfName = dxfName
        End Sub

        ''' <summary>
        ''' The names here come from the .NET type name rather than from AutoCAD's registered class,
        ''' so for example Polyline2d gives AcDbPolyline2d and POLYLINE2D here, where AutoCAD gives
        ''' AcDb2dPolyline and POLYLINE.
        ''' </summary>
        Public Shared Function GetClass(type As Type) As RXClass
            Dim dxf As String = type.Name.ToUpperInvariant()
            Select Case type.Name
                Case "BlockReference" : dxf = "INSERT"
                Case "Polyline" : dxf = "LWPOLYLINE"
                Case "DBText" : dxf = "TEXT"
                Case "MText" : dxf = "MTEXT"
                Case "AttributeReference" : dxf = "ATTRIB"
                Case "AttributeDefinition" : dxf = "ATTDEF"
                Case "Table" : dxf = "ACAD_TABLE"
                Case "BlockTableRecord" : dxf = "BLOCK_RECORD"
                Case "DBDictionary" : dxf = "DICTIONARY"
                Case "Xrecord" : dxf = "XRECORD"
                Case "RegAppTableRecord" : dxf = "APPID"
                Case "TextStyleTableRecord" : dxf = "STYLE"
                Case "TableStyle" : dxf = "TABLESTYLE"
            End Select
            Return New RXClass("AcDb" & If(type.Name.StartsWith("DB"), type.Name.Substring(2), type.Name), dxf)
        End Function
    End Class

    Partial Public Class ObjectIdCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly mItems As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(ids As ObjectId())
            mItems.AddRange(ids)
        End Sub

        Public Function Add(id As ObjectId) As Integer
            mItems.Add(id)
            Return mItems.Count - 1
        End Function

        Public Sub Remove(id As ObjectId)
            mItems.Remove(id)
        End Sub

        Public Sub RemoveAt(index As Integer)
            mItems.RemoveAt(index)
        End Sub

        Public Sub Insert(index As Integer, id As ObjectId)
            mItems.Insert(index, id)
        End Sub

        Public Function Contains(id As ObjectId) As Boolean
            Return mItems.Contains(id)
        End Function

        Public Function IndexOf(id As ObjectId) As Integer
            Return mItems.IndexOf(id)
        End Function

        Public Sub Clear()
            mItems.Clear()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As ObjectId
            Get
                Return mItems(index)
            End Get
            Set(value As ObjectId)
                mItems(index) = value
            End Set
        End Property

        Public Sub CopyTo(array As ObjectId(), index As Integer)
            mItems.CopyTo(array, index)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Enum DxfCode
        Invalid = -9999
        [Operator] = -4
        Start = 0
        Text = 1
        BlockName = 2
        AttributeTag = 2
        Handle = 5
        LayerName = 8
        Real = 40
        Int16 = 70
        Int32 = 90
        Color = 62
        XTextString = 300
        BinaryChunk = 310
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataBinaryChunk = 1004
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataWorldXCoordinate = 1011
        ExtendedDataReal = 1040
        ExtendedDataDist = 1041
        ExtendedDataScale = 1042
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
    End Enum

    Partial Public Structure TypedValue
        Private ReadOnly mTypeCode As Short
        Private ReadOnly mValue As Object

        Public Sub New(typeCode As Integer)
            mTypeCode = CShort(typeCode)
        End Sub

        Public Sub New(typeCode As Integer, value As Object)
            mTypeCode = CShort(typeCode)
            mValue = value
        End Sub

        Public ReadOnly Property TypeCode As Short
            Get
                Return mTypeCode
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>A copy that shares no array with this one.</summary>
        Friend Function Copy() As TypedValue
            Dim b As Byte() = TryCast(mValue, Byte())
            If b Is Nothing Then Return Me
            Return New TypedValue(mTypeCode, b.Clone())
        End Function

        Public Overrides Function ToString() As String
            Return "(" & mTypeCode.ToString() & "," & If(mValue Is Nothing, "", mValue.ToString()) & ")"
        End Function
    End Structure

    ''' <summary>A list of typed values; Add keeps a copy, so the caller may reuse its arrays.</summary>
    Partial Public Class ResultBuffer
        Implements IEnumerable, IDisposable

        Friend ReadOnly Items As New List(Of TypedValue)

        Public Sub New()
        End Sub

        Public Sub New(ParamArray values As TypedValue())
            For Each v As TypedValue In values
                Add(v)
            Next
        End Sub

        Public Sub Add(value As TypedValue)
            Items.Add(value.Copy())
        End Sub

        Public Function AsArray() As TypedValue()
            Return Items.Select(Function(v) v.Copy()).ToArray()
        End Function

        Public Function GetEnumerator() As ResultBufferEnumerator
            Return New ResultBufferEnumerator(Items)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' The body is empty in this stub because the values live in a managed list; in AutoCAD,
        ''' Dispose frees the native result buffer chain.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class ResultBufferEnumerator
        Implements IEnumerator

        Private ReadOnly mItems As List(Of TypedValue)
        Private mIndex As Integer = -1

        Friend Sub New(items As List(Of TypedValue))
            mItems = items
        End Sub

        Public ReadOnly Property Current As TypedValue
            Get
                Return mItems(mIndex)
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            mIndex += 1
            Return mIndex < mItems.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            mIndex = -1
        End Sub
    End Class

    Public Delegate Sub ObjectEventHandler(sender As Object, e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(sender As Object, e As ObjectErasedEventArgs)

    Partial Public Class ObjectEventArgs
        Inherits EventArgs

        Public Sub New(obj As DBObject)
            DBObject = obj
        End Sub

        Public ReadOnly Property DBObject As DBObject
    End Class

    Partial Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs

        Public Sub New(obj As DBObject, erased As Boolean)
            MyBase.New(obj)
            Me.Erased = erased
        End Sub

        Public ReadOnly Property Erased As Boolean
    End Class

    ''' <summary>
    ''' A database object. Its state lives in a property bag, so that transactions can roll it back,
    ''' copies can be made and the drawing file can hold it without per-class code.
    ''' </summary>
    Partial Public MustInherit Class DBObject
        Inherits Autodesk.AutoCAD.GraphicsInterface.Drawable
        Implements IDisposable

        Friend Props As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Friend Db As Database
        Friend HandleValue As Long
        Friend Owner As ObjectId
        Friend ErasedFlag As Boolean
        Friend WriteOpen As Boolean
        ''' <summary>The open-close transaction this object was opened in, if any.</summary>
        Friend OpenedIn As Transaction

        Friend Function GetVal(Of T)(key As String, Optional def As T = Nothing) As T
            Dim v As Object = Nothing
            If Props.TryGetValue(key, v) AndAlso v IsNot Nothing Then Return CType(v, T)
            Return def
        End Function

        Friend Sub SetVal(key As String, value As Object)
            AssertWriteEnabled()
            Props(key) = value
        End Sub

        ''' <summary>Throws unless the object may be changed; records it for undo and notification.</summary>
        Friend Sub AssertWriteEnabled()
            If Db Is Nothing Then Return
            If Not WriteOpen Then Throw New Runtime.Exception(ErrorStatus.NotOpenForWrite)
            Db.NoteWrite(Me, True)
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If Db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Db, HandleValue)
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return ErasedFlag
            End Get
        End Property

        Public ReadOnly Property IsNewObject As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return Db Is Nothing OrElse WriteOpen
            End Get
        End Property

        ''' <summary>
        ''' All extended data. Setting it replaces, for each application named in the value, that
        ''' application's data; an application named with nothing after it loses its data.
        ''' </summary>
        Public Property XData As ResultBuffer
            Get
                Dim all As List(Of TypedValue) = GetVal(Of List(Of TypedValue))("XData")
                If all Is Nothing OrElse all.Count = 0 Then Return Nothing
                Dim rb As New ResultBuffer()
                For Each tv As TypedValue In all
                    rb.Add(tv)
                Next
                Return rb
            End Get
            Set(value As ResultBuffer)
                If value Is Nothing Then Return
                Dim groups As List(Of KeyValuePair(Of String, List(Of TypedValue))) = XDataGroups(value.Items)
                For Each g As KeyValuePair(Of String, List(Of TypedValue)) In groups
                    For Each tv As TypedValue In g.Value
                        Dim b As Byte() = TryCast(tv.Value, Byte())
                        If b IsNot Nothing AndAlso b.Length > 127 Then Throw New Runtime.Exception(ErrorStatus.InvalidInput, "eInvalidInput: binary chunk longer than 127 bytes")
                        If tv.TypeCode < 1000 OrElse tv.TypeCode > 1071 Then Throw New Runtime.Exception(ErrorStatus.InvalidDxfCode)
                    Next
                    If Db IsNot Nothing AndAlso Not Db.HasRegApp(g.Key) Then
                        ' AutoCAD reports an unregistered application with
                        ' ErrorStatus.RegappIdNotFound, while this stub throws
                        ' ErrorStatus.KeyNotFound and carries the eRegappIdNotFound text only in
                        ' the message, so code that tests the status value behaves differently.
                        Throw New Runtime.Exception(ErrorStatus.KeyNotFound, "eRegappIdNotFound: " & g.Key)
                    End If
                Next
                Dim current As List(Of KeyValuePair(Of String, List(Of TypedValue))) = XDataGroups(GetVal(Of List(Of TypedValue))("XData", New List(Of TypedValue)))
                For Each g As KeyValuePair(Of String, List(Of TypedValue)) In groups
                    Dim index As Integer = current.FindIndex(Function(c) String.Equals(c.Key, g.Key, StringComparison.OrdinalIgnoreCase))
                    If g.Value.Count = 0 Then
                        If index >= 0 Then current.RemoveAt(index)
                    ElseIf index >= 0 Then
                        current(index) = New KeyValuePair(Of String, List(Of TypedValue))(current(index).Key, g.Value)
                    Else
                        current.Add(g)
                    End If
                Next
                Dim flat As New List(Of TypedValue)
                For Each g As KeyValuePair(Of String, List(Of TypedValue)) In current
                    flat.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, g.Key))
                    For Each tv As TypedValue In g.Value
                        flat.Add(tv.Copy())
                    Next
                Next
                SetVal("XData", flat)
            End Set
        End Property

        ''' <summary>Splits extended data into (application, values after its name).</summary>
        Private Shared Function XDataGroups(items As IEnumerable(Of TypedValue)) As List(Of KeyValuePair(Of String, List(Of TypedValue)))
            Dim result As New List(Of KeyValuePair(Of String, List(Of TypedValue)))
            For Each tv As TypedValue In items
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    result.Add(New KeyValuePair(Of String, List(Of TypedValue))(CStr(tv.Value), New List(Of TypedValue)))
                ElseIf result.Count = 0 Then
                    Throw New Runtime.Exception(ErrorStatus.BadDxfSequence, "eBadDxfSequence: extended data must start with an application name")
                Else
                    result(result.Count - 1).Value.Add(tv)
                End If
            Next
            Return result
        End Function

        ''' <summary>The application's name and data, or Nothing when it has none.</summary>
        Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
            Dim all As List(Of TypedValue) = GetVal(Of List(Of TypedValue))("XData")
            If all Is Nothing Then Return Nothing
            For Each g As KeyValuePair(Of String, List(Of TypedValue)) In XDataGroups(all)
                If String.Equals(g.Key, applicationName, StringComparison.OrdinalIgnoreCase) Then
                    Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, g.Key))
                    For Each tv As TypedValue In g.Value
                        rb.Add(tv)
                    Next
                    Return rb
                End If
            Next
            Return Nothing
        End Function

        Public Sub UpgradeOpen()
            If Db Is Nothing Then Return
            If ErasedFlag Then Throw New Runtime.Exception(ErrorStatus.WasErased)
            WriteOpen = True
            Db.NoteOpen(Me)
        End Sub

        Public Sub DowngradeOpen()
            WriteOpen = False
            If Db IsNot Nothing Then Db.FlushPending()
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Sub [Erase](erasing As Boolean)
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NotInDatabase)
            If ErasedFlag = erasing Then Return
            If Not WriteOpen Then Throw New Runtime.Exception(ErrorStatus.NotOpenForWrite)
            Db.NoteWrite(Me, False)
            ErasedFlag = erasing
            Db.RaiseErased(Me, erasing)
        End Sub

        ''' <summary>A copy outside any database: same properties and extended data, no owner and no attributes.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CType(Activator.CreateInstance(Me.GetType(), True), DBObject)
            For Each kv As KeyValuePair(Of String, Object) In Props
                If kv.Key = "Attributes" Then Continue For
                c.Props(kv.Key) = DwgValues.CloneValue(kv.Value, Nothing)
            Next
            Return c
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Db IsNot Nothing AndAlso OpenedIn Is Nothing AndAlso Db.TransactionManager.TopTransaction Is Nothing Then
                WriteOpen = False
                Db.FlushPending()
            End If
        End Sub
    End Class

    ''' <summary>A drawable database object with the usual display properties.</summary>
    Partial Public MustInherit Class Entity
        Inherits DBObject

        Public Property Layer As String
            Get
                Return GetVal("Layer", "0")
            End Get
            Set(value As String)
                SetVal("Layer", value)
            End Set
        End Property

        Public Property Color As Autodesk.AutoCAD.Colors.Color
            Get
                Return GetVal("Color", Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256))
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                SetVal("Color", value)
            End Set
        End Property

        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return GetVal("LineWeight", LineWeight.ByLayer)
            End Get
            Set(value As LineWeight)
                SetVal("LineWeight", value)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return GetVal("Visible", True)
            End Get
            Set(value As Boolean)
                SetVal("Visible", value)
            End Set
        End Property

        Private mHighlighted As Boolean

        ''' <summary>
        ''' Highlight and Unhighlight only set a flag in this stub and nothing draws it; in AutoCAD
        ''' they change how the entity is shown on screen.
        ''' </summary>
        Public Sub Highlight()
            mHighlighted = True
        End Sub

        Public Sub Unhighlight()
            mHighlighted = False
        End Sub

        ''' <summary>Name of the block table record that owns the entity.</summary>
        Public ReadOnly Property BlockName As String
            Get
                Dim owner As BlockTableRecord = TryCast(Me.Owner.Target, BlockTableRecord)
                If owner Is Nothing Then Return String.Empty
                Return owner.Name
            End Get
        End Property

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return Owner
            End Get
        End Property

        ''' <summary>Takes the database's current layer and style defaults (here: layer 0, colour by layer).</summary>
        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(HostApplicationServices.WorkingDatabase)
        End Sub

        ''' <summary>
        ''' This stub ignores db and always sets layer 0, leaving every other property as it is;
        ''' AutoCAD copies the database's current layer, colour, linetype, lineweight and similar
        ''' defaults.
        ''' </summary>
        Public Overridable Sub SetDatabaseDefaults(db As Database)
            SetVal("Layer", "0")
        End Sub

        ''' <summary>Bounds in world coordinates; eNullExtents when the entity has no geometry.</summary>
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As Extents3d
                If Not AddExtents(ext, Matrix3d.Identity) Then Throw New Runtime.Exception(ErrorStatus.NullExtents)
                Return ext
            End Get
        End Property

        ''' <summary>Adds the entity's bounds, transformed by m, to ext; False when it has none.</summary>
        Friend Overridable Function AddExtents(ByRef ext As Extents3d, m As Matrix3d) As Boolean
            Dim any As Boolean = False
            For Each p As CurvePiece In GetPieces(m)
                any = True
                AddPieceExtents(ext, p)
            Next
            Return any
        End Function

        Friend Shared Sub AddPieceExtents(ByRef ext As Extents3d, p As CurvePiece)
            If Not p.IsArc Then
                ext.AddPoint(p.StartPoint)
                ext.AddPoint(p.EndPoint)
                Return
            End If
            ext.AddPoint(PointOnArc(p, p.StartAngle))
            ext.AddPoint(PointOnArc(p, p.EndAngle))
            For k As Integer = 0 To 7
                Dim a As Double = k * Math.PI / 2
                If a >= p.StartAngle AndAlso a <= p.EndAngle Then ext.AddPoint(PointOnArc(p, a))
            Next
        End Sub

        Friend Shared Function PointOnArc(p As CurvePiece, angle As Double) As Point3d
            Return New Point3d(p.Center.X + p.Radius * Math.Cos(angle), p.Center.Y + p.Radius * Math.Sin(angle), p.Center.Z)
        End Function

        ''' <summary>The entity's outline as segments and arcs in world coordinates, transformed by m.</summary>
        Friend Overridable Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Return New List(Of CurvePiece)
        End Function

        Public Overridable Sub TransformBy(transform As Matrix3d)
            Throw New Runtime.Exception(ErrorStatus.NotApplicable)
        End Sub

        Public Function GetTransformedCopy(transform As Matrix3d) As Entity
            Dim c As Entity = CType(Clone(), Entity)
            c.TransformBy(transform)
            Return c
        End Function

        ''' <summary>Intersection points with another entity, computed in the XY plane.</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Dim extendThis As Boolean = intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth
            Dim extendOther As Boolean = intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth
            For Each a As CurvePiece In GetPieces(Matrix3d.Identity)
                For Each b As CurvePiece In entityPointer.GetPieces(Matrix3d.Identity)
                    For Each p As Point3d In GeometryMath.Intersect(a, b, extendThis, extendOther)
                        If Not points.Any(Function(q) q.IsEqualTo(p)) Then points.Add(p)
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' This stub ignores projectionPlane and intersects in the XY plane as the other overload
        ''' does; AutoCAD projects both entities onto the given plane first. Both overloads here
        ''' also ignore the graphics-system markers.
        ''' </summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, projectionPlane As Plane, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            IntersectWith(entityPointer, intersectType, points, thisGraphicSystemMarker, otherGraphicSystemMarker)
        End Sub
    End Class

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

End Namespace
