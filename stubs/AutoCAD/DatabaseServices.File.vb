' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.DatabaseServices, the drawing
' file (the stand-in's own XML format, see README) and the copying of objects between and within
' databases (Wblock, Insert, copies made by the host's commands).
Imports System.Collections
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Copies of property values and their text form in the drawing file.</summary>
    Friend Module DwgValues
        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Public Function CloneProps(props As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Dim c As New Dictionary(Of String, Object)(StringComparer.Ordinal)
            For Each kv As KeyValuePair(Of String, Object) In props
                c(kv.Key) = CloneValue(kv.Value, Nothing)
            Next
            Return c
        End Function

        ''' <summary>A copy sharing no list, dictionary or array; object ids go through map when given.</summary>
        Public Function CloneValue(v As Object, map As Func(Of ObjectId, ObjectId)) As Object
            If v Is Nothing Then Return Nothing
            If TypeOf v Is ObjectId Then Return If(map Is Nothing, v, map(CType(v, ObjectId)))
            If TypeOf v Is Byte() Then Return CType(v, Byte()).Clone()
            If TypeOf v Is TypedValue Then Return CType(v, TypedValue).Copy()
            If TypeOf v Is IDictionary Then
                Dim src As IDictionary = CType(v, IDictionary)
                Dim d As IDictionary
                If TypeOf v Is Dictionary(Of String, ObjectId) Then
                    d = New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
                Else
                    d = CType(Activator.CreateInstance(v.GetType()), IDictionary)
                End If
                For Each k As Object In src.Keys
                    d(k) = CloneValue(src(k), map)
                Next
                Return d
            End If
            If TypeOf v Is IList Then
                Dim src As IList = CType(v, IList)
                Dim l As IList = CType(Activator.CreateInstance(v.GetType()), IList)
                For Each item As Object In src
                    l.Add(CloneValue(item, map))
                Next
                Return l
            End If
            Return v
        End Function

        Private Function D(x As Double) As String
            Return x.ToString("R", Inv)
        End Function

        Private Function P(s As String) As Double
            Return Double.Parse(s, Inv)
        End Function

        ''' <summary>Writes one value as an element: its type in t, its text as content or children.</summary>
        Public Sub WriteValue(w As XmlWriter, element As String, name As String, v As Object)
            w.WriteStartElement(element)
            If name IsNot Nothing Then w.WriteAttributeString("n", name)
            Select Case True
                Case v Is Nothing
                    w.WriteAttributeString("t", "null")
                Case TypeOf v Is String
                    w.WriteAttributeString("t", "s") : w.WriteString(CStr(v))
                Case TypeOf v Is Double
                    w.WriteAttributeString("t", "d") : w.WriteString(D(CDbl(v)))
                Case TypeOf v Is [Enum]
                    w.WriteAttributeString("t", "e:" & v.GetType().FullName) : w.WriteString(Convert.ToInt64(v).ToString(Inv))
                Case TypeOf v Is Integer
                    w.WriteAttributeString("t", "i") : w.WriteString(CInt(v).ToString(Inv))
                Case TypeOf v Is Short
                    w.WriteAttributeString("t", "h") : w.WriteString(CShort(v).ToString(Inv))
                Case TypeOf v Is Long
                    w.WriteAttributeString("t", "l") : w.WriteString(CLng(v).ToString(Inv))
                Case TypeOf v Is Boolean
                    w.WriteAttributeString("t", "b") : w.WriteString(If(CBool(v), "1", "0"))
                Case TypeOf v Is Byte()
                    w.WriteAttributeString("t", "bin") : w.WriteString(Convert.ToBase64String(CType(v, Byte())))
                Case TypeOf v Is Point3d
                    Dim p3 As Point3d = CType(v, Point3d)
                    w.WriteAttributeString("t", "p3") : w.WriteString(D(p3.X) & " " & D(p3.Y) & " " & D(p3.Z))
                Case TypeOf v Is Point2d
                    Dim p2 As Point2d = CType(v, Point2d)
                    w.WriteAttributeString("t", "p2") : w.WriteString(D(p2.X) & " " & D(p2.Y))
                Case TypeOf v Is Vector3d
                    Dim v3 As Vector3d = CType(v, Vector3d)
                    w.WriteAttributeString("t", "v3") : w.WriteString(D(v3.X) & " " & D(v3.Y) & " " & D(v3.Z))
                Case TypeOf v Is Scale3d
                    Dim s3 As Scale3d = CType(v, Scale3d)
                    w.WriteAttributeString("t", "sc") : w.WriteString(D(s3.XFactor) & " " & D(s3.YFactor) & " " & D(s3.ZFactor))
                Case TypeOf v Is ObjectId
                    Dim id As ObjectId = CType(v, ObjectId)
                    w.WriteAttributeString("t", "id") : w.WriteString(If(id.IsNull, "", id.HandleValue.ToString("X")))
                Case TypeOf v Is Autodesk.AutoCAD.Colors.Color
                    Dim c As Autodesk.AutoCAD.Colors.Color = CType(v, Autodesk.AutoCAD.Colors.Color)
                    w.WriteAttributeString("t", "col") : w.WriteString(c.ToFileText())
                Case TypeOf v Is PolyVertex
                    Dim pv As PolyVertex = CType(v, PolyVertex)
                    w.WriteAttributeString("t", "pv") : w.WriteString(D(pv.Point.X) & " " & D(pv.Point.Y) & " " & D(pv.Bulge) & " " & D(pv.StartWidth) & " " & D(pv.EndWidth))
                Case TypeOf v Is TypedValue
                    Dim tv As TypedValue = CType(v, TypedValue)
                    w.WriteAttributeString("t", "tv")
                    w.WriteAttributeString("c", tv.TypeCode.ToString(Inv))
                    WriteValue(w, "V", Nothing, tv.Value)
                Case TypeOf v Is IDictionary
                    w.WriteAttributeString("t", If(TypeOf v Is Dictionary(Of String, ObjectId), "Did", "D"))
                    Dim dict As IDictionary = CType(v, IDictionary)
                    For Each k As Object In dict.Keys
                        WriteValue(w, "E", CStr(k), dict(k))
                    Next
                Case TypeOf v Is IList
                    Dim itemType As Type = v.GetType().GetGenericArguments()(0)
                    w.WriteAttributeString("t", "L:" & itemType.FullName)
                    For Each item As Object In CType(v, IList)
                        WriteValue(w, "I", Nothing, item)
                    Next
                Case Else
                    Throw New Runtime.Exception(ErrorStatus.FilerError, "eFilerError: cannot write a " & v.GetType().Name)
            End Select
            w.WriteEndElement()
        End Sub

        Private Function Nums(s As String) As Double()
            Return s.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) P(x)).ToArray()
        End Function

        ''' <summary>Reads a value written by WriteValue; ids are made ids of db.</summary>
        Public Function ReadValue(e As XmlElement, db As Database) As Object
            Dim t As String = e.GetAttribute("t")
            Dim s As String = e.InnerText
            Select Case t
                Case "null" : Return Nothing
                Case "s" : Return s
                Case "d" : Return P(s)
                Case "i" : Return Integer.Parse(s, Inv)
                Case "h" : Return Short.Parse(s, Inv)
                Case "l" : Return Long.Parse(s, Inv)
                Case "b" : Return s = "1"
                Case "bin" : Return Convert.FromBase64String(s)
                Case "p3" : Dim n As Double() = Nums(s) : Return New Point3d(n(0), n(1), n(2))
                Case "p2" : Dim n As Double() = Nums(s) : Return New Point2d(n(0), n(1))
                Case "v3" : Dim n As Double() = Nums(s) : Return New Vector3d(n(0), n(1), n(2))
                Case "sc" : Dim n As Double() = Nums(s) : Return New Scale3d(n(0), n(1), n(2))
                Case "id" : Return If(s = "", ObjectId.Null, New ObjectId(db, Long.Parse(s, NumberStyles.HexNumber, Inv)))
                Case "col" : Return Autodesk.AutoCAD.Colors.Color.FromFileText(s)
                Case "pv"
                    Dim n As Double() = Nums(s)
                    Return New PolyVertex With {.Point = New Point2d(n(0), n(1)), .Bulge = n(2), .StartWidth = n(3), .EndWidth = n(4)}
                Case "tv"
                    Return New TypedValue(Integer.Parse(e.GetAttribute("c"), Inv), ReadValue(CType(e.SelectSingleNode("V"), XmlElement), db))
                Case "D", "Did"
                    Dim d As IDictionary
                    If t = "Did" Then d = New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase) Else d = New Dictionary(Of String, Object)
                    For Each c As XmlElement In e.SelectNodes("E")
                        d(c.GetAttribute("n")) = ReadValue(c, db)
                    Next
                    Return d
            End Select
            If t.StartsWith("e:") Then
                Dim enumType As Type = GetType(DwgValues).Assembly.GetType(t.Substring(2), True)
                Return [Enum].ToObject(enumType, Long.Parse(s, Inv))
            End If
            If t.StartsWith("L:") Then
                Dim itemType As Type = GetType(DwgValues).Assembly.GetType(t.Substring(2), False)
                If itemType Is Nothing Then itemType = Type.GetType(t.Substring(2), True)
                Dim l As IList = CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(itemType)), IList)
                For Each c As XmlElement In e.SelectNodes("I")
                    l.Add(ReadValue(c, db))
                Next
                Return l
            End If
            Throw New Runtime.Exception(ErrorStatus.FilerError, "eFilerError: unknown value type " & t)
        End Function
    End Module

    ''' <summary>
    ''' Copies entities, with their attributes and the block definitions, regapps, text and table
    ''' styles they use, from one database into another (or the same one), giving new handles.
    ''' </summary>
    Partial Friend Class ObjectCopier
        Private ReadOnly mSource As Database
        Private ReadOnly mTarget As Database
        Private ReadOnly mMap As New Dictionary(Of Long, ObjectId)
        Private ReadOnly mRaise As Boolean

        Public Sub New(source As Database, target As Database, raise As Boolean)
            mSource = source
            mTarget = target
            mRaise = raise
        End Sub

        ''' <summary>The id in the target database that stands for a source id.</summary>
        Private Function MapId(id As ObjectId) As ObjectId
            If id.IsNull Then Return id
            Dim mapped As ObjectId
            If mMap.TryGetValue(id.HandleValue, mapped) Then Return mapped
            If mSource Is mTarget Then Return id
            Dim o As DBObject = id.Target
            If TypeOf o Is BlockTableRecord Then Return CopyBlockDefinition(CType(o, BlockTableRecord), Nothing)
            If TypeOf o Is TextStyleTableRecord Then
                Dim ts As TextStyleTable = CType(mTarget.TextStyleTableId.Target, TextStyleTable)
                Dim name As String = CType(o, TextStyleTableRecord).Name
                If ts.Has(name) Then Return ts(name)
                Dim rec As TextStyleTableRecord = CType(o.Clone(), TextStyleTableRecord)
                ts.AddRecordInternal(rec)
                mMap(id.HandleValue) = rec.ObjectId
                Return rec.ObjectId
            End If
            If TypeOf o Is TableStyle Then
                Dim dict As DBDictionary = CType(mTarget.TableStyleDictionaryId.Target, DBDictionary)
                Dim name As String = CType(o, TableStyle).Name
                If dict.Contains(name) Then Return dict.Entries(name)
                Dim copy As TableStyle = CType(o.Clone(), TableStyle)
                mTarget.AddObject(copy, dict.ObjectId, mRaise)
                dict.Entries(name) = copy.ObjectId
                mMap(id.HandleValue) = copy.ObjectId
                Return copy.ObjectId
            End If
            Return ObjectId.Null
        End Function

        ''' <summary>The target's definition of that name, copied over when the target has none.</summary>
        Public Function CopyBlockDefinition(source As BlockTableRecord, newName As String) As ObjectId
            Dim bt As BlockTable = CType(mTarget.BlockTableId.Target, BlockTable)
            Dim name As String = If(newName, source.Name)
            If newName Is Nothing AndAlso bt.Has(name) AndAlso Not source.IsAnonymous Then
                mMap(source.HandleValue) = bt(name)
                Return bt(name)
            End If
            Dim rec As New BlockTableRecord()
            rec.Props("Name") = UniqueBlockName(bt, name)
            rec.Props("Origin") = source.Origin
            bt.Db.NoteWrite(bt, True)
            bt.Db.AddObject(rec, bt.ObjectId, mRaise)
            bt.RecordIds.Add(rec.ObjectId)
            mMap(source.HandleValue) = rec.ObjectId
            For Each id As ObjectId In source.EntityIds
                CopyEntity(CType(id.Target, Entity), rec)
            Next
            Return rec.ObjectId
        End Function

        Private Shared Function UniqueBlockName(bt As BlockTable, name As String) As String
            If String.IsNullOrEmpty(name) OrElse name.StartsWith("*U", StringComparison.OrdinalIgnoreCase) Then
                Dim n As Integer = 1
                While bt.Has("*U" & n)
                    n += 1
                End While
                Return "*U" & n
            End If
            Return name
        End Function

        ''' <summary>A copy of the entity (and of a block reference's attributes) appended to owner.</summary>
        Public Function CopyEntity(source As Entity, owner As BlockTableRecord) As Entity
            Dim copy As Entity = CType(Activator.CreateInstance(source.GetType(), True), Entity)
            For Each kv As KeyValuePair(Of String, Object) In source.Props
                If kv.Key = "Attributes" Then Continue For
                copy.Props(kv.Key) = DwgValues.CloneValue(kv.Value, AddressOf MapId)
            Next
            EnsureRegApps(copy)
            owner.Db.NoteWrite(owner, True)
            owner.AppendInternal(copy, mRaise)
            mMap(source.HandleValue) = copy.ObjectId
            If TypeOf source Is BlockReference Then
                Dim ids As New List(Of ObjectId)
                For Each aid As ObjectId In CType(source, BlockReference).AttributeCollection.Ids
                    Dim a As DBObject = aid.Target
                    Dim ac As DBObject = CType(Activator.CreateInstance(a.GetType(), True), DBObject)
                    For Each kv As KeyValuePair(Of String, Object) In a.Props
                        ac.Props(kv.Key) = DwgValues.CloneValue(kv.Value, AddressOf MapId)
                    Next
                    EnsureRegApps(ac)
                    mTarget.AddObject(ac, copy.ObjectId, mRaise)
                    ids.Add(ac.ObjectId)
                Next
                copy.Props("Attributes") = ids
            End If
            Return copy
        End Function

        Private Sub EnsureRegApps(o As DBObject)
            If mSource Is mTarget Then Return
            Dim xd As List(Of TypedValue) = o.GetVal(Of List(Of TypedValue))("XData")
            If xd Is Nothing Then Return
            Dim ra As RegAppTable = CType(mTarget.RegAppTableId.Target, RegAppTable)
            For Each tv As TypedValue In xd
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName AndAlso Not ra.Has(CStr(tv.Value)) Then
                    Dim r As New RegAppTableRecord()
                    r.Props("Name") = CStr(tv.Value)
                    mTarget.NoteWrite(ra, True)
                    mTarget.AddObject(r, ra.ObjectId, mRaise)
                    ra.RecordIds.Add(r.ObjectId)
                End If
            Next
        End Sub
    End Class

    Partial Public Class Database
        ''' <summary>Writes the drawing in the stand-in's XML format under exactly that file name.</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            ' The version argument is ignored here. AutoCAD's SaveAs writes the drawing in the
            ' DwgVersion it is given.
            Dim settings As New XmlWriterSettings With {.Indent = True}
            Using w As XmlWriter = XmlWriter.Create(fileName, settings)
                w.WriteStartDocument()
                w.WriteStartElement("Drawing")
                w.WriteAttributeString("format", "1")
                w.WriteAttributeString("nextHandle", NextHandle.ToString("X"))
                w.WriteAttributeString("blockTable", BlockTableHandle.ToString("X"))
                w.WriteAttributeString("textStyleTable", TextStyleTableHandle.ToString("X"))
                w.WriteAttributeString("regAppTable", RegAppTableHandle.ToString("X"))
                w.WriteAttributeString("namedObjects", NamedObjectsHandle.ToString("X"))
                w.WriteAttributeString("tableStyles", TableStyleDictionaryHandle.ToString("X"))
                For Each kv As KeyValuePair(Of Long, DBObject) In Objects.OrderBy(Function(x) x.Key)
                    Dim o As DBObject = kv.Value
                    If o.ErasedFlag Then Continue For
                    w.WriteStartElement("Object")
                    w.WriteAttributeString("handle", o.HandleValue.ToString("X"))
                    w.WriteAttributeString("type", o.GetType().Name)
                    w.WriteAttributeString("owner", If(o.Owner.IsNull, "", o.Owner.HandleValue.ToString("X")))
                    For Each p As KeyValuePair(Of String, Object) In o.Props.OrderBy(Function(x) x.Key, StringComparer.Ordinal)
                        DwgValues.WriteValue(w, "P", p.Key, PruneErased(p.Value))
                    Next
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
            End Using
            mFilename = fileName
        End Sub

        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As Object)
            ' bBakAndRename and security are dropped here. In AutoCAD, a true bBakAndRename keeps
            ' the previous file as a .bak backup, and the security parameters are applied to the
            ' saved drawing.
            SaveAs(fileName, version)
        End Sub

        ''' <summary>Lists of ids lose the ids of erased objects (they are not written).</summary>
        Private Function PruneErased(v As Object) As Object
            Dim ids As List(Of ObjectId) = TryCast(v, List(Of ObjectId))
            If ids Is Nothing Then Return v
            Return ids.Where(Function(i) Not i.IsErased).ToList()
        End Function

        ''' <summary>Replaces the contents of this database by the drawing in the file.</summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As FileShare, allowCPConversion As Boolean, password As String)
            ' fileSharing, allowCPConversion and password are all ignored here. AutoCAD opens the
            ' file with the given sharing mode, may convert code pages when that is allowed, and
            ' uses the password to open an encrypted drawing.
            If Not File.Exists(fileName) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, "eFileNotFound: " & fileName)
            Dim doc As New XmlDocument()
            Try
                doc.Load(fileName)
            Catch ex As XmlException
                Throw New Runtime.Exception(ErrorStatus.FilerError, "eFilerError: " & ex.Message)
            End Try
            Dim root As XmlElement = doc.DocumentElement
            If root Is Nothing OrElse root.Name <> "Drawing" Then Throw New Runtime.Exception(ErrorStatus.FilerError, "eFilerError: not a drawing file")
            Objects.Clear()
            Dim hex As Func(Of String, Long) = Function(s) Long.Parse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture)
            For Each e As XmlElement In root.SelectNodes("Object")
                Dim type As Type = GetType(Database).Assembly.GetType("Autodesk.AutoCAD.DatabaseServices." & e.GetAttribute("type"), True)
                Dim o As DBObject = CType(Activator.CreateInstance(type, True), DBObject)
                o.Props.Clear()
                o.Db = Me
                o.HandleValue = hex(e.GetAttribute("handle"))
                Dim owner As String = e.GetAttribute("owner")
                o.Owner = If(owner = "", ObjectId.Null, New ObjectId(Me, hex(owner)))
                For Each p As XmlElement In e.SelectNodes("P")
                    o.Props(p.GetAttribute("n")) = DwgValues.ReadValue(p, Me)
                Next
                Objects(o.HandleValue) = o
            Next
            NextHandle = hex(root.GetAttribute("nextHandle"))
            BlockTableHandle = hex(root.GetAttribute("blockTable"))
            TextStyleTableHandle = hex(root.GetAttribute("textStyleTable"))
            RegAppTableHandle = hex(root.GetAttribute("regAppTable"))
            NamedObjectsHandle = hex(root.GetAttribute("namedObjects"))
            TableStyleDictionaryHandle = hex(root.GetAttribute("tableStyles"))
            mFilename = fileName
        End Sub

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ' Every FileOpenMode is mapped to FileShare.Read here, so the mode chosen has no
            ' effect. In AutoCAD, the mode decides whether the file is opened for reading only or
            ' for reading and writing, and how it is shared.
            ReadDwgFile(fileName, FileShare.Read, allowCPConversion, password)
        End Sub

        ''' <summary>A new database whose model space holds copies of the block's entities.</summary>
        Public Function Wblock(blockId As ObjectId) As Database
            Dim source As BlockTableRecord = CType(OpenObject(blockId, OpenMode.ForRead, False, Nothing), BlockTableRecord)
            Dim result As New Database(True, True)
            Dim copier As New ObjectCopier(Me, result, False)
            Dim ms As BlockTableRecord = result.ModelSpace
            For Each id As ObjectId In source.EntityIds
                copier.CopyEntity(CType(id.Target, Entity), ms)
            Next
            result.CloseAll()
            Return result
        End Function

        ''' <summary>
        ''' Makes the source's model space a block definition of this database named blockName (an
        ''' anonymous *U name when empty; an existing definition of that name is redefined).
        ''' </summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored: the source's objects are always copied and the
            ' source is left as it was. In AutoCAD, passing false lets the insert alter the source
            ' database.
            Dim bt As BlockTable = CType(BlockTableId.Target, BlockTable)
            Dim copier As New ObjectCopier(dataBase, Me, True)
            If Not String.IsNullOrEmpty(blockName) AndAlso bt.Has(blockName) Then
                Dim existing As BlockTableRecord = CType(bt(blockName).Target, BlockTableRecord)
                NoteWrite(existing, True)
                For Each id As ObjectId In existing.EntityIds
                    Dim e As DBObject = id.Target
                    NoteWrite(e, False)
                    e.ErasedFlag = True
                    RaiseErased(e, True)
                Next
                For Each id As ObjectId In dataBase.ModelSpace.EntityIds
                    copier.CopyEntity(CType(id.Target, Entity), existing)
                Next
                Return existing.ObjectId
            End If
            Return copier.CopyBlockDefinition(dataBase.ModelSpace, If(String.IsNullOrEmpty(blockName), "*U", blockName))
        End Function

        ''' <summary>Copies an entity within this database into the same owner (host commands).</summary>
        Friend Function CopyEntity(source As Entity) As Entity
            Dim owner As BlockTableRecord = CType(source.Owner.Target, BlockTableRecord)
            Return New ObjectCopier(Me, Me, True).CopyEntity(source, owner)
        End Function
    End Class

End Namespace
