' Each ReadExcel call matches the statement against SelectPattern, then takes the sheet from
' SheetTable. SheetTable opens the workbook on first use and keeps every sheet it reads, so later
' queries on the same instance read neither the file nor the sheet again. A WHERE is run on a copy
' of the cached sheet, because TranslateWhere adds LIKE helper columns to the table it is given.
' The picked rows are then copied into a new table that holds only the requested columns. Dispose
' closes the workbook and empties the cache, and a later query opens the file again.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel

''' <summary>
''' Runs the SELECT statements of the ERP update over the sheets of an ERP workbook (.xls or
''' .xlsx, read with NPOI), the way the Excel database driver reads a sheet: the first row holds
''' the column names, a "." in a name becomes "#", a column without a name is F1, F2, ...
''' Understood: SELECT * or a list of [column] / column with "as alias", FROM [Sheet$], and a WHERE
''' of =, &lt;&gt;, &lt;, &gt;, IN (...), LIKE with % and _, IS NULL, NOT, AND, OR and parentheses.
''' Text compares without regard to case. The WHERE is evaluated with DataTable.Select.
''' </summary>
Public Class ERPInterfaceData
    Implements IDisposable

    ''' <summary>
    ''' Example: "SELECT [Part#No] as Code FROM [Items$] WHERE Qty &gt; 2;" gives fields "[Part#No]
    ''' as Code", sheet "Items" and where "Qty &gt; 2". The lazy groups leave the trailing semicolon
    ''' and spaces out.
    ''' </summary>
    Private Shared ReadOnly SelectPattern As New Regex("^\s*select\s+(?<fields>.+?)\s+from\s+\[(?<sheet>[^\]]+)\$\]\s*(?:where\s+(?<where>.*?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' A field is either a bracketed name or any text up to an optional " as alias", so "Item No as
    ''' Code" gives column "Item No" and alias "Code".
    ''' </summary>
    Private Shared ReadOnly FieldPattern As New Regex("^\s*(?:\[(?<col>[^\]]+)\]|(?<col>.+?))(?:\s+as\s+(?:\[(?<alias>[^\]]+)\]|(?<alias>\S+)))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' TranslateWhere matches these as whole words, ignoring case, and writes them back in upper
    ''' case.
    ''' </summary>
    Private Shared ReadOnly Keywords As String() = {"AND", "OR", "NOT", "IN", "LIKE", "IS", "NULL"}

    Private ReadOnly WorkbookPath As String
    Private oWorkbook As IWorkbook
    ''' <summary>
    ''' Tables here are shared by every query of this instance, so no query may add columns or rows
    ''' to them.
    ''' </summary>
    Private ReadOnly SheetTables As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal path As String)
        WorkbookPath = path
    End Sub

    ''' <summary>The rows the SELECT picks, with the columns it names under their aliases.</summary>
    Public Function ReadExcel(ByVal sql As String) As DataTable
        Dim query As Match = SelectPattern.Match(sql)
        If Not query.Success Then Throw New ArgumentException("Not a SELECT over a sheet: " & sql)
        Dim sheet As DataTable = SheetTable(query.Groups("sheet").Value)
        Dim work As DataTable = sheet
        Dim rows() As DataRow
        If query.Groups("where").Success AndAlso query.Groups("where").Value.Trim() <> String.Empty Then
            ' Without the copy, the LIKE helper columns would join the cached sheet, and a later
            ' SELECT * would return them.
            work = sheet.Copy()
            rows = work.Select(TranslateWhere(query.Groups("where").Value, work))
        Else
            rows = work.Select()
        End If

        Dim sources As New List(Of String)
        Dim result As New DataTable(sheet.TableName)
        ' The columns come from sheet, not work, so helper columns never reach the result.
        If query.Groups("fields").Value.Trim() = "*" Then
            For Each column As DataColumn In sheet.Columns
                sources.Add(column.ColumnName)
                result.Columns.Add(column.ColumnName, column.DataType)
            Next
        Else
            For Each field As String In SplitFields(query.Groups("fields").Value)
                Dim parts As Match = FieldPattern.Match(field)
                ' ColumnName returns the sheet's own spelling, so "partno" is read from "PartNo".
                ' Naming the same column twice without an alias makes Columns.Add throw.
                Dim source As String = ColumnName(sheet, parts.Groups("col").Value.Trim())
                sources.Add(source)
                result.Columns.Add(If(parts.Groups("alias").Success, parts.Groups("alias").Value, source), sheet.Columns(source).DataType)
            Next
        End If
        For Each row As DataRow In rows
            ' Values are taken by name, in the order of sources, from the rows of work, which has
            ' the same column names as sheet.
            result.Rows.Add(sources.Select(Function(s) row(s)).ToArray())
        Next
        Return result
    End Function

    ''' <summary>The fields of the select list, split at the commas outside brackets.</summary>
    Private Shared Function SplitFields(ByVal fields As String) As List(Of String)
        Dim list As New List(Of String)
        Dim depth As Integer = 0
        Dim start As Integer = 0
        ' Depth counts brackets, so "[A,B], C as D" splits into "[A,B]" and " C as D", keeping the
        ' comma inside the name.
        For i As Integer = 0 To fields.Length - 1
            If fields(i) = "["c Then depth += 1
            If fields(i) = "]"c Then depth -= 1
            If fields(i) = ","c AndAlso depth = 0 Then
                list.Add(fields.Substring(start, i - start))
                start = i + 1
            End If
        Next
        list.Add(fields.Substring(start))
        ' Empty pieces are dropped, such as the one after a trailing comma.
        Return list.Where(Function(f) f.Trim() <> String.Empty).ToList()
    End Function

    Private Function ColumnName(ByVal table As DataTable, ByVal name As String) As String
        If Not table.Columns.Contains(name) Then Throw New ArgumentException("The sheet " & table.TableName & " of " & WorkbookPath & " has no column " & name)
        Return table.Columns(name).ColumnName
    End Function

    ''' <summary>
    ''' Turns the WHERE clause into a DataTable.Select filter. Column names are bracketed (a name
    ''' written without brackets is matched against the sheet's names, longest first). Each
    ''' "column [NOT] LIKE 'pattern'" becomes a test of a helper column of the work table that holds
    ''' whether the row's value matches the pattern.
    ''' </summary>
    Private Function TranslateWhere(ByVal where As String, ByVal table As DataTable) As String
        ' Longest names come first, so with columns "Part" and "Part No" the text "Part No = 3"
        ' matches "Part No".
        Dim names As List(Of String) = table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).OrderByDescending(Function(n) n.Length).ToList()
        ' Tokens: kind C = column, S = text literal, K = keyword, O = anything else.
        Dim tokens As New List(Of KeyValuePair(Of Char, String))
        Dim i As Integer = 0
        While i < where.Length
            Dim ch As Char = where(i)
            If Char.IsWhiteSpace(ch) Then
                i += 1
            ElseIf ch = "'"c Then
                Dim j As Integer = i + 1
                Dim text As New StringBuilder
                While j < where.Length
                    If where(j) = "'"c Then
                        ' A doubled quote inside a literal stands for one quote: 'it''s' gives
                        ' it's.
                        If j + 1 < where.Length AndAlso where(j + 1) = "'"c Then
                            text.Append("'"c)
                            j += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    text.Append(where(j))
                    j += 1
                End While
                ' The scan reached the end without a closing quote.
                If j >= where.Length Then Throw New ArgumentException("Unclosed text in WHERE: " & where)
                tokens.Add(New KeyValuePair(Of Char, String)("S"c, text.ToString()))
                i = j + 1
            ElseIf ch = "["c Then
                Dim j As Integer = where.IndexOf("]"c, i)
                If j < 0 Then Throw New ArgumentException("Unclosed [ in WHERE: " & where)
                tokens.Add(New KeyValuePair(Of Char, String)("C"c, ColumnName(table, where.Substring(i + 1, j - i - 1).Trim())))
                i = j + 1
            ElseIf "=<>(),".IndexOf(ch) >= 0 Then
                Dim j As Integer = i + 1
                ' Only runs of =, < and > join, giving "<>", "<=" or ">="; parentheses and commas
                ' stay single tokens.
                While j < where.Length AndAlso "=<>".IndexOf(ch) >= 0 AndAlso "=<>".IndexOf(where(j)) >= 0
                    j += 1
                End While
                tokens.Add(New KeyValuePair(Of Char, String)("O"c, where.Substring(i, j - i)))
                i = j
            Else
                ' A word runs up to whitespace, an operator character or a quote.
                Dim word As String = Regex.Match(where.Substring(i), "^[^\s=<>(),']+").Value
                Dim keyword As String = Keywords.FirstOrDefault(Function(k) String.Equals(k, word, StringComparison.OrdinalIgnoreCase))
                Dim number As Double
                If keyword IsNot Nothing Then
                    tokens.Add(New KeyValuePair(Of Char, String)("K"c, keyword))
                    i += word.Length
                ElseIf Double.TryParse(word, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                    tokens.Add(New KeyValuePair(Of Char, String)("O"c, word))
                    i += word.Length
                Else
                    Dim rest As String = where.Substring(i)
                    ' An unbracketed name must be followed by the end, whitespace or an operator
                    ' character, so names with spaces work without brackets.
                    Dim name As String = names.FirstOrDefault(Function(n) rest.StartsWith(n, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                  (rest.Length = n.Length OrElse Char.IsWhiteSpace(rest(n.Length)) OrElse "=<>(),".IndexOf(rest(n.Length)) >= 0))
                    If name Is Nothing Then Throw New ArgumentException("The sheet " & table.TableName & " of " & WorkbookPath & " has no column " & word)
                    tokens.Add(New KeyValuePair(Of Char, String)("C"c, name))
                    i += name.Length
                End If
            End If
        End While

        Dim filter As New StringBuilder
        Dim t As Integer = 0
        While t < tokens.Count
            Dim token As KeyValuePair(Of Char, String) = tokens(t)
            If token.Key = "C"c Then
                ' A NOT after a column counts as negation only when LIKE and a text literal
                ' follow. Otherwise it is written out as an ordinary keyword.
                Dim negated As Boolean = t + 1 < tokens.Count AndAlso tokens(t + 1).Value = "NOT" AndAlso tokens(t + 1).Key = "K"c
                Dim at As Integer = If(negated, t + 2, t + 1)
                If at + 1 < tokens.Count AndAlso tokens(at).Key = "K"c AndAlso tokens(at).Value = "LIKE" AndAlso tokens(at + 1).Key = "S"c Then
                    ' Example: "Code NOT LIKE 'A%'" becomes "[LIKE#5] = false ". A row whose value
                    ' is empty holds null there and passes neither the true nor the false test.
                    filter.Append("[" & LikeColumn(table, token.Value, tokens(at + 1).Value) & "] = " & If(negated, "false", "true") & " ")
                    t = at + 2
                    Continue While
                End If
                ' Backslash and "]" are escaped, as the DataColumn expression syntax needs inside
                ' brackets.
                filter.Append("[" & token.Value.Replace("\", "\\").Replace("]", "\]") & "] ")
            ElseIf token.Key = "S"c Then
                ' Quotes are doubled again, since the token holds the unescaped text.
                filter.Append("'" & token.Value.Replace("'", "''") & "' ")
            Else
                ' Keywords, operators and numbers go out unchanged, one space apart.
                filter.Append(token.Value & " ")
            End If
            t += 1
        End While
        Return filter.ToString().Trim()
    End Function

    ''' <summary>
    ''' Adds to the work table a column telling for each row whether the value of column matches
    ''' the LIKE pattern (% any text, _ one character; no value: neither).
    ''' </summary>
    Private Shared Function LikeColumn(ByVal table As DataTable, ByVal column As String, ByVal pattern As String) As String
        ' Only % and _ are wildcards: "AB%" becomes ^AB.*$, and any other character, "." included,
        ' is escaped so it matches itself.
        Dim expression As New StringBuilder("^")
        For Each ch As Char In pattern
            If ch = "%"c Then
                expression.Append(".*")
            ElseIf ch = "_"c Then
                expression.Append(".")
            Else
                expression.Append(Regex.Escape(ch.ToString()))
            End If
        Next
        expression.Append("$")
        ' IgnoreCase keeps LIKE case-insensitive like the other comparisons, and Singleline lets %
        ' span line breaks within a cell.
        Dim matcher As New Regex(expression.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' The column count grows with each helper, so names differ within one query: on a
        ' five-column sheet the first is LIKE#5 and the next LIKE#6.
        Dim name As String = "LIKE#" & table.Columns.Count
        table.Columns.Add(name, GetType(Boolean))
        For Each row As DataRow In table.Rows
            ' A row with no value keeps null in the helper column.
            If Not IsDBNull(row(column)) Then row(name) = matcher.IsMatch(CStr(row(column)))
        Next
        Return name
    End Function

    ''' <summary>A sheet as a table of text columns, read once.</summary>
    Private Function SheetTable(ByVal name As String) As DataTable
        Dim table As DataTable = Nothing
        If SheetTables.TryGetValue(name, table) Then Return table
        ' The workbook opens once per instance, on the first sheet read. FileShare.ReadWrite
        ' allows reading a file another process holds open for writing.
        If oWorkbook Is Nothing Then
            Using stream As New FileStream(WorkbookPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                oWorkbook = WorkbookFactory.Create(stream)
            End Using
        End If
        Dim sheet As ISheet = oWorkbook.GetSheet(name)
        If sheet Is Nothing Then Throw New ArgumentException("The workbook " & WorkbookPath & " has no sheet " & name)
        table = New DataTable(name)
        table.Locale = CultureInfo.InvariantCulture
        ' The header is the first row NPOI has, so blank leading rows are passed over.
        Dim header As IRow = sheet.GetRow(sheet.FirstRowNum)
        If header IsNot Nothing Then
            ' NPOI's LastCellNum is one past the last cell index, so this covers every header
            ' cell.
            For c As Integer = 0 To header.LastCellNum - 1
                Dim columnName As String = CellText(header.GetCell(c))
                ' "Part.No" becomes "Part#No", and a blank header in the third column becomes F3.
                columnName = If(columnName Is Nothing OrElse columnName.Trim() = String.Empty, "F" & (c + 1), columnName.Trim().Replace(".", "#"))
                ' A repeated name gets its column number: a second "Qty" in column 4 becomes
                ' "Qty4". Contains ignores case, so "QTY" also counts as a repeat.
                If table.Columns.Contains(columnName) Then columnName = columnName & (c + 1)
                table.Columns.Add(columnName, GetType(String))
            Next
            ' Cells to the right of the header's last cell are not read.
            For r As Integer = sheet.FirstRowNum + 1 To sheet.LastRowNum
                Dim row As IRow = sheet.GetRow(r)
                If row Is Nothing Then Continue For
                Dim values(table.Columns.Count - 1) As Object
                Dim empty As Boolean = True
                For c As Integer = 0 To table.Columns.Count - 1
                    Dim text As String = CellText(row.GetCell(c))
                    values(c) = If(text Is Nothing, CObj(DBNull.Value), text)
                    If text IsNot Nothing Then empty = False
                Next
                ' Rows with every cell blank are left out, as are rows NPOI does not hold at all.
                If Not empty Then table.Rows.Add(values)
            Next
        End If
        SheetTables(name) = table
        Return table
    End Function

    ''' <summary>The value of a cell as text (a formula gives its last result); Nothing when blank.</summary>
    Private Shared Function CellText(ByVal cell As ICell) As String
        If cell Is Nothing Then Return Nothing
        ' A formula is not evaluated; its cached result type picks the branch.
        Dim type As CellType = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
        Select Case type
            Case CellType.String
                ' Empty text counts as blank, so it becomes DBNull and matches IS NULL.
                Return If(cell.StringCellValue = String.Empty, Nothing, cell.StringCellValue)
            Case CellType.Numeric
                ' Date-formatted numbers become sortable invariant text, and a time of midnight is
                ' dropped, leaving only the date.
                If DateUtil.IsCellDateFormatted(cell) Then Return DateTime.FromOADate(cell.NumericCellValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture).Replace(" 00:00:00", "")
                ' Invariant culture gives "2.5" rather than "2,5", and a whole number such as 3
                ' gives "3".
                Return cell.NumericCellValue.ToString(CultureInfo.InvariantCulture)
            Case CellType.Boolean
                ' Booleans give "True" or "False".
                Return cell.BooleanCellValue.ToString()
            Case Else
                Return Nothing
        End Select
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After Dispose, oWorkbook is Nothing and the cache is empty, so a later ReadExcel reads
        ' the file again.
        If oWorkbook IsNot Nothing Then oWorkbook.Close()
        oWorkbook = Nothing
        SheetTables.Clear()
    End Sub
End Class
