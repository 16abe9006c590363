' Stand-in for the CAD host's .NET API: namespace Autodesk.AutoCAD.DatabaseServices, the symbol
' tables (blocks, regapps, text styles), dictionaries and extended records, table styles and the
' Table entity with its cells and custom data.
Imports System.Collections
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Partial Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String
            Get
                Return GetVal("Name", String.Empty)
            End Get
            Set(value As String)
                Dim table As SymbolTable = TryCast(Owner.Target, SymbolTable)
                If table IsNot Nothing AndAlso Not String.Equals(value, Name, StringComparison.OrdinalIgnoreCase) AndAlso table.Has(value) Then
                    Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName)
                End If
                SetVal("Name", value)
            End Set
        End Property
    End Class

    ''' <summary>A table of named records; enumerating gives the ids of the records not erased.</summary>
    Partial Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Property RecordIds As List(Of ObjectId)
            Get
                Dim list As List(Of ObjectId) = GetVal(Of List(Of ObjectId))("Records")
                If list Is Nothing Then
                    list = New List(Of ObjectId)
                    Props("Records") = list
                End If
                Return list
            End Get
        End Property

        Private Function Find(name As String) As ObjectId
            For Each id As ObjectId In RecordIds
                Dim r As SymbolTableRecord = TryCast(id.Target, SymbolTableRecord)
                If r IsNot Nothing AndAlso Not r.ErasedFlag AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function

        Public Function Has(id As ObjectId) As Boolean
            Return RecordIds.Contains(id) AndAlso Not id.IsErased
        End Function

        ''' <summary>The record's id; eKeyNotFound when there is none of that name.</summary>
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound)
                Return id
            End Get
        End Property

        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            If String.IsNullOrEmpty(value.Name) Then Throw New Runtime.Exception(ErrorStatus.InvalidInput)
            If Has(value.Name) Then Throw New Runtime.Exception(ErrorStatus.DuplicateRecordName)
            AssertWriteEnabled()
            Dim id As ObjectId = Db.AddObject(value, ObjectId, True)
            RecordIds.Add(id)
            Return id
        End Function

        Friend Sub AddRecordInternal(value As SymbolTableRecord)
            Db.AddObject(value, ObjectId, False)
            RecordIds.Add(value.ObjectId)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return RecordIds.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockTable
        Inherits SymbolTable
    End Class

    Partial Public Class RegAppTable
        Inherits SymbolTable
    End Class

    Partial Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Partial Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        Public Property TextSize As Double
            Get
                Return GetVal(Of Double)("TextSize")
            End Get
            Set(value As Double)
                SetVal("TextSize", value)
            End Set
        End Property

        Public Property FileName As String
            Get
                Return GetVal("FileName", "txt")
            End Get
            Set(value As String)
                SetVal("FileName", value)
            End Set
        End Property
    End Class

    ''' <summary>A block definition (or model space): an ordered list of entities.</summary>
    Partial Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend ReadOnly Property EntityIdList As List(Of ObjectId)
            Get
                Dim list As List(Of ObjectId) = GetVal(Of List(Of ObjectId))("Entities")
                If list Is Nothing Then
                    list = New List(Of ObjectId)
                    Props("Entities") = list
                End If
                Return list
            End Get
        End Property

        ''' <summary>The ids of the entities not erased.</summary>
        Friend ReadOnly Property EntityIds As List(Of ObjectId)
            Get
                Return EntityIdList.Where(Function(i) Not i.IsErased).ToList()
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            AssertWriteEnabled()
            Dim id As ObjectId = Db.AddObject(entity, ObjectId, True)
            EntityIdList.Add(id)
            Return id
        End Function

        Friend Sub AppendInternal(entity As Entity, raise As Boolean)
            Db.AddObject(entity, ObjectId, raise)
            EntityIdList.Add(entity.ObjectId)
        End Sub

        Public Property Origin As Point3d
            Get
                Return GetVal(Of Point3d)("Origin")
            End Get
            Set(value As Point3d)
                SetVal("Origin", value)
            End Set
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return EntityIds.Any(Function(i) TypeOf i.Target Is AttributeDefinition)
            End Get
        End Property

        ''' <summary>The block references (not erased) that use this definition.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' directOnly and forceValidity are ignored. Only references whose own BlockTableRecord
            ' is this one are returned, so references to other blocks that contain this one are
            ' never included, unlike AutoCAD when directOnly is false.
            Dim result As New ObjectIdCollection()
            If Db Is Nothing Then Return result
            For Each o As DBObject In Db.Objects.Values.ToList()
                Dim br As BlockReference = TryCast(o, BlockReference)
                If br IsNot Nothing AndAlso Not br.ErasedFlag AndAlso br.BlockTableRecord = ObjectId Then result.Add(br.ObjectId)
            Next
            Return result
        End Function

        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(EntityIds)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockTableRecordEnumerator
        Implements IEnumerator

        Private ReadOnly mIds As List(Of ObjectId)
        Private mIndex As Integer = -1

        Friend Sub New(ids As List(Of ObjectId))
            mIds = ids
        End Sub

        Public ReadOnly Property Current As ObjectId
            Get
                Return mIds(mIndex)
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            mIndex += 1
            Return mIndex < mIds.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            mIndex = -1
        End Sub
    End Class

    Partial Public Structure DBDictionaryEntry
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
    End Structure

    ''' <summary>Objects by name (names compared without case).</summary>
    Partial Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend ReadOnly Property Entries As Dictionary(Of String, ObjectId)
            Get
                Dim d As Dictionary(Of String, ObjectId) = GetVal(Of Dictionary(Of String, ObjectId))("Entries")
                If d Is Nothing Then
                    d = New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
                    Props("Entries") = d
                End If
                Return d
            End Get
        End Property

        Public Function Contains(searchKey As String) As Boolean
            Dim id As ObjectId
            Return Entries.TryGetValue(searchKey, id) AndAlso Not id.IsErased
        End Function

        ''' <summary>The entry's object id; eKeyNotFound when there is none.</summary>
        Public Function GetAt(entryName As String) As ObjectId
            If Not Contains(entryName) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound)
            Return Entries(entryName)
        End Function

        ''' <summary>Adds (or replaces) the entry; a new object joins the database owned by the dictionary.</summary>
        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            If Db Is Nothing Then Throw New Runtime.Exception(ErrorStatus.NoDatabase)
            AssertWriteEnabled()
            If newValue.Db Is Nothing Then Db.AddObject(newValue, ObjectId, True)
            ' When the key already exists, its entry is simply pointed at the new object here.
            ' AutoCAD's SetAt erases the object it replaces.
            Entries(searchKey) = newValue.ObjectId
            Return newValue.ObjectId
        End Function

        Public Function Remove(key As String) As ObjectId
            If Not Entries.ContainsKey(key) Then Throw New Runtime.Exception(ErrorStatus.KeyNotFound)
            AssertWriteEnabled()
            Dim id As ObjectId = Entries(key)
            Entries.Remove(key)
            Return id
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Where(Function(kv) Not kv.Value.IsErased).Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.Where(Function(kv) Not kv.Value.IsErased).Select(Function(kv) New DBDictionaryEntry(kv.Key, kv.Value)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A record of typed values kept in a dictionary.</summary>
    Partial Public Class Xrecord
        Inherits DBObject

        Public Sub New()
        End Sub

        Public Property Data As ResultBuffer
            Get
                Dim list As List(Of TypedValue) = GetVal(Of List(Of TypedValue))("Data")
                If list Is Nothing Then Return Nothing
                Dim rb As New ResultBuffer()
                For Each tv As TypedValue In list
                    rb.Add(tv)
                Next
                Return rb
            End Get
            Set(value As ResultBuffer)
                SetVal("Data", If(value Is Nothing, Nothing, value.Items.Select(Function(tv) tv.Copy()).ToList()))
            End Set
        End Property
    End Class

    <Flags>
    Public Enum RowType
        Unknown = 0
        DataRow = 1
        TitleRow = 2
        HeaderRow = 4
    End Enum

    <Flags>
    Public Enum CellMargins
        Top = 1
        Left = 2
        Bottom = 4
        Right = 8
        HorizontalSpacing = 16
        VerticalSpacing = 32
    End Enum

    Public Enum CellAlignment
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    ''' <summary>Text heights, text styles and margins per cell style (_TITLE, _HEADER, _DATA).</summary>
    Partial Public Class TableStyle
        Inherits DBObject

        Public Sub New()
        End Sub

        Friend Shared Function StyleNames(rowTypes As RowType) As List(Of String)
            Dim names As New List(Of String)
            If (rowTypes And RowType.DataRow) <> 0 Then names.Add("_DATA")
            If (rowTypes And RowType.TitleRow) <> 0 Then names.Add("_TITLE")
            If (rowTypes And RowType.HeaderRow) <> 0 Then names.Add("_HEADER")
            Return names
        End Function

        Public Property Name As String
            Get
                Return GetVal("Name", String.Empty)
            End Get
            Set(value As String)
                SetVal("Name", value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return GetVal("Description", String.Empty)
            End Get
            Set(value As String)
                SetVal("Description", value)
            End Set
        End Property

        Public Property IsTitleSuppressed As Boolean
            Get
                Return GetVal(Of Boolean)("IsTitleSuppressed")
            End Get
            Set(value As Boolean)
                SetVal("IsTitleSuppressed", value)
            End Set
        End Property

        Public Property IsHeaderSuppressed As Boolean
            Get
                Return GetVal(Of Boolean)("IsHeaderSuppressed")
            End Get
            Set(value As Boolean)
                SetVal("IsHeaderSuppressed", value)
            End Set
        End Property

        Public Sub SetTextHeight(height As Double, rowTypes As Integer)
            For Each s As String In StyleNames(CType(rowTypes, RowType))
                SetVal("TextHeight:" & s, height)
            Next
        End Sub

        Public Function TextHeight(rowType As RowType) As Double
            Return CellTextHeight(StyleNames(rowType).FirstOrDefault())
        End Function

        Friend Function CellTextHeight(cellStyle As String) As Double
            Return GetVal("TextHeight:" & If(cellStyle, "_DATA").ToUpperInvariant(), 0.18)
        End Function

        Public Sub SetTextStyle(stringTextStyleId As ObjectId, cellStyle As String)
            SetVal("TextStyle:" & cellStyle.ToUpperInvariant(), stringTextStyleId)
        End Sub

        Public Sub SetTextStyle(stringTextStyleId As ObjectId, rowTypes As Integer)
            For Each s As String In StyleNames(CType(rowTypes, RowType))
                SetVal("TextStyle:" & s, stringTextStyleId)
            Next
        End Sub

        Public Sub SetMargin(nMargins As CellMargins, fMargin As Double, cellStyle As String)
            For Each m As CellMargins In [Enum].GetValues(GetType(CellMargins))
                If (nMargins And m) <> 0 Then SetVal("Margin:" & cellStyle.ToUpperInvariant() & ":" & m.ToString(), fMargin)
            Next
        End Sub

        Public Function Margin(nMargin As CellMargins, cellStyle As String) As Double
            Return GetVal("Margin:" & If(cellStyle, "_DATA").ToUpperInvariant() & ":" & nMargin.ToString(), 0.06)
        End Function
    End Class

    ''' <summary>
    ''' A rectangle of cells of a table. Row -1 or column -1 stands for a whole column or row; a
    ''' cell's property falls back to its row's, then its column's.
    ''' </summary>
    Partial Public Class CellRange
        Friend ReadOnly Tbl As Table
        Friend ReadOnly TopRow As Integer
        Friend ReadOnly LeftColumn As Integer
        Friend ReadOnly BottomRow As Integer
        Friend ReadOnly RightColumn As Integer

        Friend Sub New(table As Table, topRow As Integer, leftColumn As Integer, bottomRow As Integer, rightColumn As Integer)
            Tbl = table
            Me.TopRow = topRow
            Me.LeftColumn = leftColumn
            Me.BottomRow = bottomRow
            Me.RightColumn = rightColumn
        End Sub

        Public Shared Function Create(table As Table, topRow As Integer, leftColumn As Integer, bottomRow As Integer, rightColumn As Integer) As CellRange
            Return New CellRange(table, topRow, leftColumn, bottomRow, rightColumn)
        End Function

        Private Iterator Function Keys() As IEnumerable(Of String)
            For r As Integer = TopRow To BottomRow
                For c As Integer = LeftColumn To RightColumn
                    Yield r & "," & c
                Next
            Next
        End Function

        Friend Function GetProp(name As String) As Object
            Dim cells As Dictionary(Of String, Object) = Tbl.CellData
            Dim v As Object = Nothing
            For Each key As String In {TopRow & "," & LeftColumn, TopRow & ",-1", "-1," & LeftColumn}
                If cells.TryGetValue(key & "|" & name, v) Then Return v
            Next
            Return Nothing
        End Function

        Friend Sub SetProp(name As String, value As Object)
            Tbl.AssertWriteEnabled()
            For Each key As String In Keys()
                Tbl.CellData(key & "|" & name) = value
            Next
        End Sub

        ''' <summary>The stored value; a Runtime.Exception (eKeyNotFound) when the key was never set.</summary>
        Public Function GetCustomData(key As String) As Object
            Dim v As Object = Nothing
            If Tbl.CellData.TryGetValue(TopRow & "," & LeftColumn & "|CD:" & key, v) Then Return v
            Throw New Runtime.Exception(ErrorStatus.KeyNotFound)
        End Function

        Public Sub SetCustomData(key As String, value As Object)
            SetProp("CD:" & key, value)
        End Sub

        Public Property Style As String
            Get
                Dim s As Object = GetProp("Style")
                If s IsNot Nothing Then Return CStr(s)
                Return If(TopRow = 0 AndAlso LeftColumn >= -1, Tbl.DefaultRowStyle(0), "_DATA")
            End Get
            Set(value As String)
                SetProp("Style", value)
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Dim h As Object = GetProp("TextHeight")
                If h IsNot Nothing Then Return CDbl(h)
                Return Tbl.StyleTextHeight(Style)
            End Get
            Set(value As Double)
                SetProp("TextHeight", value)
            End Set
        End Property

        Public Property Alignment As CellAlignment
            Get
                Dim a As Object = GetProp("Alignment")
                If a IsNot Nothing Then Return CType(a, CellAlignment)
                Return CellAlignment.TopLeft
            End Get
            Set(value As CellAlignment)
                SetProp("Alignment", value)
            End Set
        End Property

        Public Property ContentColor As Autodesk.AutoCAD.Colors.Color
            Get
                Dim c As Object = GetProp("ContentColor")
                If c IsNot Nothing Then Return CType(c, Autodesk.AutoCAD.Colors.Color)
                Return Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByBlock, 0)
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                SetProp("ContentColor", value)
            End Set
        End Property

        Public Property TextStyleId As ObjectId
            Get
                Dim v As Object = GetProp("TextStyleId")
                If v IsNot Nothing Then Return CType(v, ObjectId)
                Return ObjectId.Null
            End Get
            Set(value As ObjectId)
                SetProp("TextStyleId", value)
            End Set
        End Property
    End Class

    Partial Public Class Cell
        Inherits CellRange

        Friend Sub New(table As Table, row As Integer, column As Integer)
            MyBase.New(table, row, column, row, column)
        End Sub

        ''' <summary>The cell's value; Nothing for a cell never given one.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                Tbl.CellData.TryGetValue(TopRow & "," & LeftColumn & "|Value", v)
                Return v
            End Get
            Set(value As Object)
                SetProp("Value", value)
            End Set
        End Property

        Public Property TextString As String
            Get
                Dim v As Object = Value
                Return If(v Is Nothing, String.Empty, v.ToString())
            End Get
            Set(value As String)
                SetProp("Value", value)
            End Set
        End Property

        Public ReadOnly Property Contents As CellContentsCollection
            Get
                Return New CellContentsCollection(Me)
            End Get
        End Property
    End Class

    Partial Public Class CellContentsCollection
        Implements IEnumerable

        Private ReadOnly mCell As Cell

        Friend Sub New(cell As Cell)
            mCell = cell
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                ' Every cell has exactly one content here. In AutoCAD a cell can hold several
                ' contents, such as text and blocks, so Count may be other than 1.
                Return 1
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As CellContent
            Get
                If index <> 0 Then Throw New Runtime.Exception(ErrorStatus.InvalidIndex)
                Return New CellContent(mCell)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New CellContent() {New CellContent(mCell)}.GetEnumerator()
        End Function
    End Class

    ''' <summary>The (single) content of a cell: its text and its colour.</summary>
    Partial Public Class CellContent
        Private ReadOnly mCell As Cell

        Friend Sub New(cell As Cell)
            mCell = cell
        End Sub

        Public Property ContentColor As Autodesk.AutoCAD.Colors.Color
            Get
                Return mCell.ContentColor
            End Get
            Set(value As Autodesk.AutoCAD.Colors.Color)
                mCell.ContentColor = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return mCell.TextString
            End Get
            Set(value As String)
                mCell.TextString = value
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Return mCell.TextHeight
            End Get
            Set(value As Double)
                mCell.TextHeight = value
            End Set
        End Property
    End Class

    Partial Public Class Row
        Inherits CellRange

        Friend Sub New(table As Table, row As Integer)
            MyBase.New(table, row, -1, row, -1)
        End Sub

        Public Property Height As Double
            Get
                Return Tbl.RowHeights(TopRow)
            End Get
            Set(value As Double)
                Tbl.AssertWriteEnabled()
                Tbl.RowHeights(TopRow) = value
            End Set
        End Property
    End Class

    Partial Public Class Column
        Inherits CellRange

        Friend Sub New(table As Table, column As Integer)
            MyBase.New(table, -1, column, -1, column)
        End Sub

        Public Property Width As Double
            Get
                Return Tbl.ColumnWidths(LeftColumn)
            End Get
            Set(value As Double)
                Tbl.AssertWriteEnabled()
                Tbl.ColumnWidths(LeftColumn) = value
            End Set
        End Property
    End Class

    Partial Public Class RowsCollection
        Implements IEnumerable

        Private ReadOnly mTable As Table

        Friend Sub New(table As Table)
            mTable = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mTable.RowHeights.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Row
            Get
                If index < 0 OrElse index >= Count Then Throw New Runtime.Exception(ErrorStatus.InvalidIndex)
                Return New Row(mTable, index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Row(mTable, i)).GetEnumerator()
        End Function
    End Class

    Partial Public Class ColumnsCollection
        Implements IEnumerable

        Private ReadOnly mTable As Table

        Friend Sub New(table As Table)
            mTable = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mTable.ColumnWidths.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Column
            Get
                If index < 0 OrElse index >= Count Then Throw New Runtime.Exception(ErrorStatus.InvalidIndex)
                Return New Column(mTable, index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New Column(mTable, i)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A table entity: Position is its top-left corner; rows go down, columns right.</summary>
    Partial Public Class Table
        Inherits Entity

        Public Sub New()
            Props("RowHeights") = New List(Of Double) From {0.0}
            Props("ColumnWidths") = New List(Of Double) From {2.5}
            Props("Cells") = New Dictionary(Of String, Object)
        End Sub

        Friend ReadOnly Property RowHeights As List(Of Double)
            Get
                Return GetVal(Of List(Of Double))("RowHeights")
            End Get
        End Property

        Friend ReadOnly Property ColumnWidths As List(Of Double)
            Get
                Return GetVal(Of List(Of Double))("ColumnWidths")
            End Get
        End Property

        Friend ReadOnly Property CellData As Dictionary(Of String, Object)
            Get
                Return GetVal(Of Dictionary(Of String, Object))("Cells")
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return GetVal(Of Point3d)("Position")
            End Get
            Set(value As Point3d)
                SetVal("Position", value)
            End Set
        End Property

        Public Property TableStyle As ObjectId
            Get
                Return GetVal(Of ObjectId)("TableStyle")
            End Get
            Set(value As ObjectId)
                SetVal("TableStyle", value)
            End Set
        End Property

        Friend Function StyleObject() As TableStyle
            Dim ts As TableStyle = TryCast(TableStyle.Target, TableStyle)
            Return ts
        End Function

        Friend Function StyleTextHeight(cellStyle As String) As Double
            Dim ts As TableStyle = StyleObject()
            If ts Is Nothing Then Return 0.18
            Return ts.CellTextHeight(cellStyle)
        End Function

        ''' <summary>Row 0 is a title (or header, when titles are suppressed) unless styled otherwise.</summary>
        Friend Function DefaultRowStyle(row As Integer) As String
            Dim ts As TableStyle = StyleObject()
            If ts IsNot Nothing AndAlso ts.IsTitleSuppressed Then Return If(ts.IsHeaderSuppressed, "_DATA", "_HEADER")
            Return "_TITLE"
        End Function

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Cell
            Get
                If row >= RowHeights.Count OrElse column >= ColumnWidths.Count OrElse row < -1 OrElse column < -1 Then Throw New Runtime.Exception(ErrorStatus.InvalidIndex)
                Return New Cell(Me, row, column)
            End Get
        End Property

        Public ReadOnly Property Rows As RowsCollection
            Get
                Return New RowsCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As ColumnsCollection
            Get
                Return New ColumnsCollection(Me)
            End Get
        End Property

        Public Sub SetSize(rows As Integer, columns As Integer)
            AssertWriteEnabled()
            While RowHeights.Count < rows : RowHeights.Add(RowHeights.LastOrDefault()) : End While
            While RowHeights.Count > rows : RowHeights.RemoveAt(RowHeights.Count - 1) : End While
            While ColumnWidths.Count < columns : ColumnWidths.Add(ColumnWidths.LastOrDefault()) : End While
            While ColumnWidths.Count > columns : ColumnWidths.RemoveAt(ColumnWidths.Count - 1) : End While
        End Sub

        ''' <summary>Renumbers cell keys: rows (or columns) from index on move by delta.</summary>
        Private Sub Shift(isRow As Boolean, index As Integer, delta As Integer)
            Dim moved As New Dictionary(Of String, Object)
            For Each kv As KeyValuePair(Of String, Object) In CellData
                Dim bar As Integer = kv.Key.IndexOf("|"c)
                Dim rc As String() = kv.Key.Substring(0, bar).Split(","c)
                Dim r As Integer = CInt(rc(0)), c As Integer = CInt(rc(1))
                Dim n As Integer = If(isRow, r, c)
                If n >= index Then
                    If delta < 0 AndAlso n < index - delta Then Continue For
                    n += delta
                End If
                moved(If(isRow, n & "," & c, r & "," & n) & kv.Key.Substring(bar)) = kv.Value
            Next
            CellData.Clear()
            For Each kv As KeyValuePair(Of String, Object) In moved
                CellData(kv.Key) = kv.Value
            Next
        End Sub

        Public Sub InsertRows(row As Integer, height As Double, rows As Integer)
            AssertWriteEnabled()
            Shift(True, row, rows)
            For i As Integer = 1 To rows
                RowHeights.Insert(row, height)
            Next
        End Sub

        Public Sub InsertColumns(col As Integer, width As Double, columns As Integer)
            AssertWriteEnabled()
            Shift(False, col, columns)
            For i As Integer = 1 To columns
                ColumnWidths.Insert(col, width)
            Next
        End Sub

        Public Sub DeleteRows(row As Integer, rows As Integer)
            AssertWriteEnabled()
            Shift(True, row, -rows)
            RowHeights.RemoveRange(row, rows)
        End Sub

        Public Sub DeleteColumns(col As Integer, columns As Integer)
            AssertWriteEnabled()
            Shift(False, col, -columns)
            ColumnWidths.RemoveRange(col, columns)
        End Sub

        ''' <summary>Grows each row to fit its text: lines times text height plus the style's margins.</summary>
        Public Sub GenerateLayout()
            AssertWriteEnabled()
            Dim ts As TableStyle = StyleObject()
            For r As Integer = 0 To RowHeights.Count - 1
                Dim need As Double = 0
                For c As Integer = 0 To ColumnWidths.Count - 1
                    Dim cell As New Cell(Me, r, c)
                    ' Lines are counted only at line feeds, and text wider than its column is not
                    ' wrapped here. AutoCAD wraps cell text to the column width when it lays out
                    ' the table.
                    Dim lines As Integer = Math.Max(1, cell.TextString.Split(ControlChars.Lf).Length)
                    Dim style As String = cell.Style
                    Dim top As Double = If(ts Is Nothing, 0.06, ts.Margin(CellMargins.Top, style))
                    Dim bottom As Double = If(ts Is Nothing, 0.06, ts.Margin(CellMargins.Bottom, style))
                    need = Math.Max(need, lines * cell.TextHeight + (lines - 1) * 0.667 * cell.TextHeight + top + bottom)
                Next
                If RowHeights(r) < need Then RowHeights(r) = need
            Next
        End Sub

        Public ReadOnly Property Height As Double
            Get
                Return RowHeights.Sum()
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return ColumnWidths.Sum()
            End Get
        End Property

        Friend Overrides Function GetPieces(m As Matrix3d) As List(Of CurvePiece)
            Dim p As Point3d = Position
            Dim corners As Point3d() = {p, New Point3d(p.X + Width, p.Y, p.Z), New Point3d(p.X + Width, p.Y - Height, p.Z), New Point3d(p.X, p.Y - Height, p.Z)}
            Dim result As New List(Of CurvePiece)
            For i As Integer = 0 To 3
                result.Add(CurvePiece.Segment(corners(i).TransformBy(m), corners((i + 1) Mod 4).TransformBy(m)))
            Next
            Return result
        End Function

        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Only the position is transformed. AutoCAD's TransformBy also turns the table's
            ' direction and, under scaling, changes its row heights, column widths and text.
            SetVal("Position", Position.TransformBy(transform))
        End Sub
    End Class

End Namespace
