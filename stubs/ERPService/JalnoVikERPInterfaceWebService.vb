' Stand-in for the ERP web service itself: it answers from an ERP workbook and the mapping file
' ERPServiceConfiguration.xml beside it (the same files the plug-in's offline mode reads), the
' workbook read through HyDrawCAD_DataInterface.ERPInterfaceData. The password it accepts is the
' one it was started with, else the mapping file's Password attribute.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports HyDrawCAD_DataInterface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class JalnoVikERPInterfaceWebService
    Implements IJalnoVikERPInterfaceWebService

    Public Const MappingFileName As String = "ERPServiceConfiguration.xml"

    Private ReadOnly WorkbookPath As String
    Private ReadOnly StartPassword As String

    ''' <summary>Serves the workbook; password Nothing or empty: the mapping file's Password.</summary>
    Public Sub New(ByVal workbook As String, ByVal password As String)
        WorkbookPath = Path.GetFullPath(workbook)
        StartPassword = password
    End Sub

    ''' <summary>The mapping file: the sheet, the password, the search key and the mapped columns.</summary>
    Private Class Mapping
        Public SheetName As String
        Public Password As String
        ''' <summary>True (the default): items are looked up by part number; False: by model code.</summary>
        Public SearchUsingPartNumber As Boolean = True
        Public Properties As New List(Of ERPProperty)

        ''' <summary>The internal name of the search key property.</summary>
        Public ReadOnly Property KeyName As String
            Get
                Return If(SearchUsingPartNumber, "PartNumber", "ModelCode")
            End Get
        End Property

        ''' <summary>The mapped column of the search key; Nothing when the key is not mapped.</summary>
        Public Function KeyProperty() As ERPProperty
            Return Properties.FirstOrDefault(Function(p) String.Equals(p.internalNameField, KeyName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>Read at each call, so changes to the files are served at once.</summary>
    Private Function ReadMapping() As Mapping
        Dim root As XElement = XDocument.Load(Path.Combine(Path.GetDirectoryName(WorkbookPath), MappingFileName)).Root
        Dim m As New Mapping With {.SheetName = CStr(root.Attribute("DataSheetName")), .Password = CStr(root.Attribute("Password"))}
        Dim partNumber As Boolean
        If Boolean.TryParse(CStr(root.Attribute("SearchUsingPartnumber")), partNumber) Then m.SearchUsingPartNumber = partNumber
        For Each el As XElement In root.Elements("ERPProperties").Elements("ERPProperty")
            m.Properties.Add(New ERPProperty With {.ColumnNameField = CStr(el.Attribute("ColumnName")),
                                                   .displayNameField = CStr(el.Attribute("DisplayName")),
                                                   .internalNameField = CStr(el.Attribute("InternalName"))})
        Next
        Return m
    End Function

    ''' <summary>
    ''' A header as the sheet reader names it in a SELECT: "." becomes "#", and characters a header
    ''' in the statement may not hold become "#" as well.
    ''' </summary>
    Private Shared Function SheetColumn(ByVal header As String) As String
        Return Regex.Replace(header.Replace(".", "#"), "[^ A-Za-z0-9\-/_()$~@%^*':?+-=;!]", "#")
    End Function

    ''' <summary>The whole sheet (SELECT without WHERE; the rows are picked here, not in the statement).</summary>
    Private Function ReadSheet(ByVal fields As String, ByVal m As Mapping) As DataTable
        Using data As New ERPInterfaceData(WorkbookPath)
            Return data.ReadExcel("Select " & fields & " from [" & m.SheetName & "$]")
        End Using
    End Function

    Public Function isValidUser(ByVal password As String) As Boolean Implements IJalnoVikERPInterfaceWebService.isValidUser
        Dim expected As String = If(String.IsNullOrEmpty(StartPassword), ReadMapping().Password, StartPassword)
        Return Not String.IsNullOrEmpty(expected) AndAlso password = expected
    End Function

    Public Function GetPropertiesList() As ERPProperty() Implements IJalnoVikERPInterfaceWebService.GetPropertiesList
        Return ReadMapping().Properties.ToArray()
    End Function

    ''' <summary>
    ''' The rows whose key is one of the codes (text compared without regard to case), the key
    ''' column named by the key's internal name and every other mapped column by its internal name.
    ''' </summary>
    Public Function GetProperiesValues(ByVal strModelCodes() As String) As DataTable Implements IJalnoVikERPInterfaceWebService.GetProperiesValues
        Dim m As Mapping = ReadMapping()
        Dim key As ERPProperty = m.KeyProperty()
        If key Is Nothing Then Throw New FaultException("The mapping has no column for " & m.KeyName & ".")
        Dim fields As New List(Of String) From {"[" & SheetColumn(key.ColumnNameField) & "] as " & m.KeyName}
        For Each p As ERPProperty In m.Properties
            If Not String.Equals(p.internalNameField, m.KeyName, StringComparison.OrdinalIgnoreCase) Then
                fields.Add("[" & SheetColumn(p.ColumnNameField) & "] as " & p.internalNameField)
            End If
        Next
        Dim table As DataTable = ReadSheet(String.Join(",", fields), m)
        Dim wanted As New HashSet(Of String)(If(strModelCodes, New String() {}), StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In table.Select()
            If IsDBNull(row(m.KeyName)) OrElse Not wanted.Contains(CStr(row(m.KeyName))) Then table.Rows.Remove(row)
        Next
        table.TableName = "ModelCodeDetails"
        Return table
    End Function

    ''' <summary>
    ''' The rows whose key matches the text as a prefix ("*" and "%" any text, "_" one character).
    ''' When none does, the text is shortened from its end, one character at a time, until some row
    ''' matches or nothing is left (then the table is empty).
    ''' </summary>
    Public Function GetMatchingModelCodes(ByVal strModelCodes As String) As DataTable Implements IJalnoVikERPInterfaceWebService.GetMatchingModelCodes
        Dim m As Mapping = ReadMapping()
        Dim key As ERPProperty = m.KeyProperty()
        If key Is Nothing Then Throw New FaultException("The mapping has no column for " & m.KeyName & ".")
        Dim sheet As DataTable = ReadSheet("*", m)
        Dim keyColumn As String = key.ColumnNameField.Replace(".", "#")
        Dim pattern As String = If(strModelCodes, String.Empty).Replace("*", "%")
        If Not pattern.EndsWith("%") Then pattern &= "%"
        Dim found As DataTable = Matching(sheet, keyColumn, pattern)
        Dim shorter As String = pattern
        While found.Rows.Count = 0 AndAlso shorter.Length > 1
            shorter = shorter.Substring(0, shorter.Length - 1)
            found = Matching(sheet, keyColumn, shorter & "%")
        End While
        found.TableName = "ModelProperties"
        Return found
    End Function

    ''' <summary>The rows of the sheet whose column matches the LIKE pattern, case ignored.</summary>
    Private Shared Function Matching(ByVal sheet As DataTable, ByVal column As String, ByVal pattern As String) As DataTable
        Dim expression As New Text.StringBuilder("^")
        For Each ch As Char In pattern
            expression.Append(If(ch = "%"c, ".*", If(ch = "_"c, ".", Regex.Escape(ch.ToString()))))
        Next
        Dim matcher As New Regex(expression.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim result As DataTable = sheet.Clone()
        For Each row As DataRow In sheet.Rows
            If Not IsDBNull(row(column)) AndAlso matcher.IsMatch(CStr(row(column))) Then result.ImportRow(row)
        Next
        Return result
    End Function

End Class
