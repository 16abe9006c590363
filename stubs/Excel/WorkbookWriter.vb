' Stands in for the spreadsheet program's automation API (Microsoft.Office.Interop.Excel): the file
' writing behind SaveAs. It writes the in-memory workbook through NPOI, as HSSFWorkbook for .xls and
' XSSFWorkbook for .xlsx and .xlsm.

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' Turns the in-memory workbook into a file: FormatFor picks one of three formats, and Write
    ''' builds an NPOI workbook sheet by sheet with shared font styles before writing it over the
    ''' path.
    ''' </summary>
    Friend Module WorkbookWriter

        ''' <summary>The format SaveAs writes: the FileFormat given, else the file name's extension.</summary>
        Public Function FormatFor(path As String, fileFormat As Object) As XlFileFormat
            If fileFormat IsNot Nothing AndAlso Not TypeOf fileFormat Is System.Reflection.Missing Then
                Dim f As XlFileFormat = CType(CInt(fileFormat), XlFileFormat)
                ' Only the three formats in XlFileFormat are accepted, so a value such as xlCSV
                ' throws here, although Excel itself saves in those other formats.
                If Not [Enum].IsDefined(GetType(XlFileFormat), f) Then Throw New ArgumentException("Unsupported file format " & CInt(fileFormat) & ".")
                Return f
            End If
            Select Case System.IO.Path.GetExtension(path).ToLowerInvariant()
                Case ".xls"
                    Return XlFileFormat.xlWorkbookNormal
                Case ".xlsm"
                    Return XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                Case Else
                    Return XlFileFormat.xlOpenXMLWorkbook
            End Select
        End Function

        ''' <summary>Writes every sheet with its cell values, fonts and column widths, replacing the file.</summary>
        Public Sub Write(book As Workbook, path As String, format As XlFileFormat)
            Dim wb As IWorkbook
            Select Case format
                Case XlFileFormat.xlWorkbookNormal
                    wb = New NPOI.HSSF.UserModel.HSSFWorkbook()
                Case XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                    wb = New NPOI.XSSF.UserModel.XSSFWorkbook(NPOI.XSSF.UserModel.XSSFWorkbookType.XLSM)
                Case Else
                    wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
            End Select
            Try
                Dim styles As New Dictionary(Of String, ICellStyle)
                For Each ws As Worksheet In book.Sheets.List
                    Dim sheet As ISheet = wb.CreateSheet(ws.Name)
                    For Each kv As KeyValuePair(Of Long, CellInfo) In ws.CellData.OrderBy(Function(p) p.Key)
                        Dim r, c As Integer
                        Range.SplitKey(kv.Key, r, c)
                        Dim row As IRow = If(sheet.GetRow(r - 1), sheet.CreateRow(r - 1))
                        Dim cell As ICell = row.CreateCell(c - 1)
                        SetCellValue(cell, kv.Value.Value)
                        Dim style As ICellStyle = StyleFor(wb, styles, kv.Value)
                        If style IsNot Nothing Then cell.CellStyle = style
                    Next
                    For Each w As KeyValuePair(Of Integer, Double) In ws.ColumnWidths
                        sheet.SetColumnWidth(w.Key - 1, CInt(Math.Round(w.Value * 256)))
                    Next
                Next
                Using fs As New System.IO.FileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    wb.Write(fs)
                End Using
            Finally
                wb.Close()
            End Try
        End Sub

        ''' <summary>Numbers and dates stay numbers, True/False stay logical, the rest is text.</summary>
        Private Sub SetCellValue(cell As ICell, value As Object)
            If value Is Nothing Then Return
            If TypeOf value Is Boolean Then
                cell.SetCellValue(CBool(value))
            ElseIf TypeOf value Is Date Then
                cell.SetCellValue(CDate(value))
            ElseIf TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
                   TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                cell.SetCellValue(Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture))
            Else
                ' Any other value, such as a string, is stored as plain text, so a string starting
                ' with "=" stays text here, whereas Excel turns it into a formula when it is
                ' assigned.
                cell.SetCellValue(Convert.ToString(value, System.Globalization.CultureInfo.CurrentCulture))
            End If
        End Sub

        ''' <summary>One shared style per font look; Nothing for the default font.</summary>
        Private Function StyleFor(wb As IWorkbook, styles As Dictionary(Of String, ICellStyle), info As CellInfo) As ICellStyle
            If Not info.Bold AndAlso Not info.Italic AndAlso info.Size = 0 Then Return Nothing
            Dim key As String = info.Bold & "|" & info.Italic & "|" & info.Size
            Dim style As ICellStyle = Nothing
            If styles.TryGetValue(key, style) Then Return style
            Dim font As IFont = wb.CreateFont()
            font.IsBold = info.Bold
            font.IsItalic = info.Italic
            If info.Size > 0 Then font.FontHeightInPoints = info.Size
            style = wb.CreateCellStyle()
            style.SetFont(font)
            styles(key) = style
            Return style
        End Function
    End Module

End Namespace
