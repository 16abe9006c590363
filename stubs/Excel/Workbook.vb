' Stands in for the spreadsheet program's automation API (Microsoft.Office.Interop.Excel): workbook,
' sheet list, worksheet and file formats, written from the export's calls. A workbook is saved
' through NPOI (WorkbookWriter) as .xls, .xlsx or .xlsm.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>File formats SaveAs takes.</summary>
    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
        xlOpenXMLWorkbook = 51
        xlOpenXMLWorkbookMacroEnabled = 52
    End Enum

    Public Class Workbook
        Private ReadOnly mApp As Application
        Private ReadOnly mSheets As Sheets

        Friend Sub New(app As Application)
            mApp = app
            mSheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return mSheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return mSheets
            End Get
        End Property

        ''' <summary>The file it was last saved to; empty before the first save.</summary>
        Public Property FullName As String = String.Empty

        ''' <summary>
        ''' Writes every sheet to Filename. FileFormat, when given, picks the format; otherwise the
        ''' extension does (.xls the legacy format, .xlsm macro-enabled, anything else .xlsx).
        ''' </summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing)
            Dim path As String = CStr(Filename)
            WorkbookWriter.Write(Me, path, WorkbookWriter.FormatFor(path, FileFormat))
            FullName = path
        End Sub

        ''' <summary>Closes the workbook, saving it first to Filename (or where it was saved) when SaveChanges is True.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                Dim target As String = If(Filename Is Nothing, FullName, CStr(Filename))
                If target = String.Empty Then Throw New InvalidOperationException("The workbook has never been saved and no file name was given.")
                SaveAs(target)
            End If
            mApp.Workbooks.Remove(Me)
        End Sub
    End Class

    ''' <summary>The worksheets of one workbook, numbered from 1.</summary>
    Public Class Sheets
        Private ReadOnly mBook As Workbook
        Private ReadOnly mList As New List(Of Worksheet)
        Private mNextNumber As Integer = 1

        Friend Sub New(book As Workbook)
            mBook = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        ''' <summary>A new sheet "SheetN", put first.</summary>
        Public Function Add() As Object
            Dim name As String
            Do
                name = "Sheet" & mNextNumber
                mNextNumber += 1
            Loop While mList.Exists(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            Dim ws As New Worksheet(mBook, name)
            mList.Insert(0, ws)
            Return ws
        End Function

        ''' <summary>A sheet by number (from 1) or by name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim found As Worksheet = mList.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No sheet is named " & CStr(Index) & ".")
                    Return found
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > mList.Count Then Throw New ArgumentOutOfRangeException(NameOf(Index))
                Return mList(i - 1)
            End Get
        End Property

        Friend ReadOnly Property List As List(Of Worksheet)
            Get
                Return mList
            End Get
        End Property
    End Class

    ''' <summary>One sheet: cells with values and fonts, and column widths.</summary>
    Public Class Worksheet
        Friend Const MaxRows As Integer = 1048576
        Friend Const MaxColumns As Integer = 16384

        Private ReadOnly mBook As Workbook
        Friend ReadOnly CellData As New Dictionary(Of Long, CellInfo)
        ''' <summary>Column (from 1) to width in characters, for columns given one.</summary>
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)

        Friend Sub New(book As Workbook, sheetName As String)
            mBook = book
            Name = sheetName
        End Sub

        Public Property Name As String

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        ''' <summary>A range by A1 address ("B2", "A1:Z1000") or by its two corner cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = ToRange(Cell1)
                If Cell2 Is Nothing Then Return first
                Dim second As Range = ToRange(Cell2)
                Return New Range(Me, Math.Min(first.FirstRow, second.FirstRow), Math.Min(first.FirstColumn, second.FirstColumn),
                                 Math.Max(first.LastRow, second.LastRow), Math.Max(first.LastColumn, second.LastColumn))
            End Get
        End Property

        ''' <summary>Saves the whole workbook, as Workbook.SaveAs.</summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing)
            mBook.SaveAs(Filename, FileFormat)
        End Sub

        Private Function ToRange(cell As Object) As Range
            If TypeOf cell Is Range Then Return DirectCast(cell, Range)
            Dim parts As String() = CStr(cell).Replace("$", "").Split(":"c)
            If parts.Length > 2 Then Throw New ArgumentException("Not a range address: " & CStr(cell))
            Dim r1, c1 As Integer
            ParseA1(parts(0), r1, c1)
            Dim r2 As Integer = r1, c2 As Integer = c1
            If parts.Length = 2 Then ParseA1(parts(1), r2, c2)
            Return New Range(Me, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2))
        End Function

        ''' <summary>"AB12" gives row 12, column 28.</summary>
        Private Shared Sub ParseA1(address As String, ByRef row As Integer, ByRef column As Integer)
            Dim a As String = address.Trim().ToUpperInvariant()
            Dim i As Integer = 0
            column = 0
            While i < a.Length AndAlso a(i) >= "A"c AndAlso a(i) <= "Z"c
                column = column * 26 + (AscW(a(i)) - AscW("A"c) + 1)
                i += 1
            End While
            If i = 0 OrElse i = a.Length OrElse Not Integer.TryParse(a.Substring(i), row) OrElse row < 1 OrElse row > MaxRows OrElse column > MaxColumns Then
                Throw New ArgumentException("Not a cell address: " & address)
            End If
        End Sub

        Friend Shared Function Key(row As Integer, column As Integer) As Long
            Return CLng(row) * (MaxColumns + 1) + column
        End Function
    End Class

    ''' <summary>What one cell holds.</summary>
    Friend Class CellInfo
        Public Value As Object
        Public Bold As Boolean
        Public Italic As Boolean
        ''' <summary>Font size in points; 0 for the default.</summary>
        Public Size As Double
    End Class

End Namespace
