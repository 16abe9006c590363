' Stands in for the spreadsheet program's automation API (Microsoft.Office.Interop.Excel): cell
' ranges and their font, written from the export's calls. Cells are kept in memory by their
' worksheet and written through NPOI when the workbook is saved.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>A rectangle of cells on one sheet, rows and columns counted from 1.</summary>
    Public Class Range
        ''' <summary>Above this many cells a format is applied only to cells that already hold something.</summary>
        Private Const MaxCellsToFormat As Long = 65536

        Private ReadOnly mSheet As Worksheet
        Friend ReadOnly FirstRow, FirstColumn, LastRow, LastColumn As Integer
        Private ReadOnly mIsColumns As Boolean

        Friend Sub New(sheet As Worksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, Optional isColumns As Boolean = False)
            mSheet = sheet
            FirstRow = row1
            FirstColumn = col1
            LastRow = row2
            LastColumn = col2
            mIsColumns = isColumns
        End Sub

        ''' <summary>
        ''' The cell at RowIndex, ColumnIndex counted from this range's top-left cell (so on Cells the
        ''' sheet's own row and column). Setting it sets that cell's value.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return CellAt(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                CellAt(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Private Function CellAt(rowIndex As Object, columnIndex As Object) As Range
            Dim r, c As Integer
            If columnIndex Is Nothing Then
                ' One index counts the cells row by row.
                Dim width As Integer = LastColumn - FirstColumn + 1
                Dim n As Long = CLng(rowIndex) - 1
                r = FirstRow + CInt(n \ width)
                c = FirstColumn + CInt(n Mod width)
            Else
                r = FirstRow + CInt(rowIndex) - 1
                c = FirstColumn + CInt(columnIndex) - 1
            End If
            If r < 1 OrElse c < 1 OrElse r > Worksheet.MaxRows OrElse c > Worksheet.MaxColumns Then Throw New ArgumentOutOfRangeException(NameOf(rowIndex))
            Return New Range(mSheet, r, c, r, c)
        End Function

        Private ReadOnly Property IsSingleCell As Boolean
            Get
                Return FirstRow = LastRow AndAlso FirstColumn = LastColumn
            End Get
        End Property

        ''' <summary>
        ''' One cell's value, or for a larger range a 2D array (from 1) of them. Setting it gives every
        ''' cell of the range that value; Nothing or an empty string empties them.
        ''' </summary>
        Public Property Value As Object
            Get
                If IsSingleCell Then
                    Dim info As CellInfo = Nothing
                    Return If(mSheet.CellData.TryGetValue(Worksheet.Key(FirstRow, FirstColumn), info), info.Value, Nothing)
                End If
                Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {LastRow - FirstRow + 1, LastColumn - FirstColumn + 1}, New Integer() {1, 1})
                For Each kv As KeyValuePair(Of Long, CellInfo) In CellsInside()
                    Dim r, c As Integer
                    SplitKey(kv.Key, r, c)
                    a.SetValue(kv.Value.Value, r - FirstRow + 1, c - FirstColumn + 1)
                Next
                Return a
            End Get
            Set(value As Object)
                ForEachCell(Sub(info) info.Value = If(TypeOf value Is String AndAlso CStr(value) = String.Empty, Nothing, value))
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>The same cells, taken as whole columns for AutoFit.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(mSheet, FirstRow, FirstColumn, LastRow, LastColumn, True)
            End Get
        End Property

        ''' <summary>
        ''' Fits each column of a Columns range to the longest text among this range's cells in it
        ''' (bold and larger fonts count wider); a column with nothing in them goes back to the
        ''' standard width.
        ''' </summary>
        Public Sub AutoFit()
            If Not mIsColumns Then Throw New InvalidOperationException("AutoFit needs whole columns (Range.Columns).")
            Dim widths As New Dictionary(Of Integer, Double)
            For Each kv As KeyValuePair(Of Long, CellInfo) In CellsInside()
                If kv.Value.Value Is Nothing Then Continue For
                Dim r, c As Integer
                SplitKey(kv.Key, r, c)
                Dim text As String = Convert.ToString(kv.Value.Value, System.Globalization.CultureInfo.CurrentCulture)
                Dim w As Double = text.Length * If(kv.Value.Size > 0, kv.Value.Size / 11.0, 1.0) * If(kv.Value.Bold, 1.1, 1.0) + 1
                Dim old As Double = 0
                If Not widths.TryGetValue(c, old) OrElse w > old Then widths(c) = w
            Next
            For c As Integer = FirstColumn To LastColumn
                Dim w As Double = 0
                If widths.TryGetValue(c, w) Then
                    mSheet.ColumnWidths(c) = Math.Min(255.0, w)
                Else
                    mSheet.ColumnWidths.Remove(c)
                End If
            Next
        End Sub

        ''' <summary>Empties the cells of values and formats.</summary>
        Public Sub Clear()
            For Each kv As KeyValuePair(Of Long, CellInfo) In CellsInside().ToList()
                mSheet.CellData.Remove(kv.Key)
            Next
        End Sub

        Friend Function CellsInside() As IEnumerable(Of KeyValuePair(Of Long, CellInfo))
            Return mSheet.CellData.Where(Function(kv)
                                             Dim r, c As Integer
                                             SplitKey(kv.Key, r, c)
                                             Return r >= FirstRow AndAlso r <= LastRow AndAlso c >= FirstColumn AndAlso c <= LastColumn
                                         End Function)
        End Function

        ''' <summary>The top-left cell's data, or Nothing when it holds nothing.</summary>
        Friend Function FirstCell() As CellInfo
            Dim info As CellInfo = Nothing
            mSheet.CellData.TryGetValue(Worksheet.Key(FirstRow, FirstColumn), info)
            Return info
        End Function

        ''' <summary>Runs action on every cell of the range, creating entries as needed (only existing ones on a huge range).</summary>
        Friend Sub ForEachCell(action As Action(Of CellInfo))
            Dim count As Long = CLng(LastRow - FirstRow + 1) * (LastColumn - FirstColumn + 1)
            If count > MaxCellsToFormat Then
                For Each kv As KeyValuePair(Of Long, CellInfo) In CellsInside().ToList()
                    action(kv.Value)
                Next
                Return
            End If
            For r As Integer = FirstRow To LastRow
                For c As Integer = FirstColumn To LastColumn
                    Dim k As Long = Worksheet.Key(r, c)
                    Dim info As CellInfo = Nothing
                    If Not mSheet.CellData.TryGetValue(k, info) Then
                        info = New CellInfo()
                        mSheet.CellData(k) = info
                    End If
                    action(info)
                Next
            Next
        End Sub

        Friend Shared Sub SplitKey(key As Long, ByRef row As Integer, ByRef column As Integer)
            row = CInt(key \ (Worksheet.MaxColumns + 1))
            column = CInt(key Mod (Worksheet.MaxColumns + 1))
        End Sub
    End Class

    ''' <summary>The font of a range's cells; reading gives the top-left cell's.</summary>
    Public Class Font
        Private ReadOnly mRange As Range

        Friend Sub New(range As Range)
            mRange = range
        End Sub

        Public Property Bold As Boolean
            Get
                Dim info As CellInfo = mRange.FirstCell()
                Return info IsNot Nothing AndAlso info.Bold
            End Get
            Set(value As Boolean)
                mRange.ForEachCell(Sub(i) i.Bold = value)
            End Set
        End Property

        ''' <summary>"Regular", "Bold", "Italic" or "Bold Italic".</summary>
        Public Property FontStyle As String
            Get
                Dim info As CellInfo = mRange.FirstCell()
                Dim b As Boolean = info IsNot Nothing AndAlso info.Bold, i As Boolean = info IsNot Nothing AndAlso info.Italic
                If b AndAlso i Then Return "Bold Italic"
                If b Then Return "Bold"
                If i Then Return "Italic"
                Return "Regular"
            End Get
            Set(value As String)
                Dim words As String() = If(value, String.Empty).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim b As Boolean = words.Any(Function(w) w.Equals("Bold", StringComparison.OrdinalIgnoreCase))
                Dim i As Boolean = words.Any(Function(w) w.Equals("Italic", StringComparison.OrdinalIgnoreCase))
                mRange.ForEachCell(Sub(info)
                                       info.Bold = b
                                       info.Italic = i
                                   End Sub)
            End Set
        End Property

        ''' <summary>Size in points (11 unless set).</summary>
        Public Property Size As Object
            Get
                Dim info As CellInfo = mRange.FirstCell()
                Return If(info Is Nothing OrElse info.Size = 0, 11.0, info.Size)
            End Get
            Set(value As Object)
                Dim s As Double = CDbl(value)
                If s < 1 OrElse s > 409 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                mRange.ForEachCell(Sub(i) i.Size = s)
            End Set
        End Property
    End Class

End Namespace
