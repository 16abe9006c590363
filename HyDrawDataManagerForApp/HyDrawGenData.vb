''' <summary>
''' Local back end of HyDrawCAD_DataInterface.HyDrawGenData: answers unit, unit category,
''' application and library questions from the DataSet XML files in the data folder
''' (Units.xml, Libraries.xml, ConnectionLines.xml). Unit types are passed as Integer with the
''' values of HyDrawSystem.Utilities.EnumUnitType: 0 = metric, 1 = imperial.
''' </summary>
Public Class HyDrawGenData
    Implements IDisposable

    Public Const UnitsFile As String = "Units.xml"
    Public Const LibrariesFile As String = "Libraries.xml"
    Public Const ConnectionLinesFile As String = "ConnectionLines.xml"

    Private ReadOnly mDataPath As String
    Private dsUnits As DataSet
    Private dsLibraries As DataSet

    Public Sub New(ByVal DataPath As String, ByVal Util As HyDrawCAD2020_Utility.CUtility)
        ' Util is the caller's settings object; the data folder it names is passed as DataPath.
        mDataPath = DataPath
        dsUnits = ReadDataSet(Path.Combine(DataPath, UnitsFile))
        dsLibraries = ReadDataSet(Path.Combine(DataPath, LibrariesFile))
    End Sub

    Friend Shared Function ReadDataSet(ByVal fileName As String) As DataSet
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("Data file not found", fileName)
        Dim ds As New DataSet()
        ds.Locale = Globalization.CultureInfo.InvariantCulture
        ds.ReadXml(fileName, XmlReadMode.ReadSchema)
        Return ds
    End Function

    Private ReadOnly Property Categories As DataTable
        Get
            Return dsUnits.Tables("UnitCategory")
        End Get
    End Property

    Private ReadOnly Property Libraries As DataTable
        Get
            Return dsLibraries.Tables("Library")
        End Get
    End Property

    Private ReadOnly Property Applications As DataTable
        Get
            Return dsLibraries.Tables("Application")
        End Get
    End Property

    ''' <summary>Rows of a table matching a filter, copied into a table of the same shape.</summary>
    Private Shared Function Filtered(ByVal table As DataTable, ByVal filter As String, Optional ByVal sort As String = "") As DataTable
        Dim result As DataTable = table.Clone()
        For Each row As DataRow In table.Select(filter, sort)
            result.ImportRow(row)
        Next
        Return result
    End Function

    ''' <summary>Quotes a text value for a DataTable.Select filter.</summary>
    Private Shared Function Quote(ByVal value As String) As String
        Return "'" & If(value, "").Replace("'", "''") & "'"
    End Function

    Private Shared Function FirstRow(ByVal table As DataTable, ByVal filter As String) As DataRow
        Dim rows() As DataRow = table.Select(filter)
        If rows.Length = 0 Then Return Nothing
        Return rows(0)
    End Function

    Private Function UnitRow(ByVal UnitID As Integer) As DataRow
        Return FirstRow(Units, "UnitID = " & UnitID)
    End Function

    Private Function CategoryRow(ByVal CategoryID As Integer) As DataRow
        Return FirstRow(Categories, "UnitCategoryID = " & CategoryID)
    End Function

    Private Function CategoryRow(ByVal CategoryName As String) As DataRow
        Return FirstRow(Categories, "InternalName = " & Quote(CategoryName))
    End Function

#Region "Applications and libraries"
    Public Function GetApplications() As DataTable
        Return Applications.Copy()
    End Function

    Public Function GetApplicationList() As String()
        Return Applications.Select("", "ApplicationID").Select(Function(r) CStr(r("ApplicationName"))).ToArray()
    End Function

    Public Function GetApplicationID(ByVal application As String) As Integer
        Dim row As DataRow = FirstRow(Applications, "ApplicationName = " & Quote(application))
        Return If(row Is Nothing, 0, CInt(row("ApplicationID")))
    End Function

    Public Function GetApplicationName(ByVal applicationID As Integer) As String
        Dim row As DataRow = FirstRow(Applications, "ApplicationID = " & applicationID)
        Return If(row Is Nothing, String.Empty, CStr(row("ApplicationName")))
    End Function

    ''' <summary>Every library with the name of its application.</summary>
    Public Function GetLibraryDetailsList() As DataTable
        Dim result As DataTable = Libraries.Copy()
        result.Columns.Add("ApplicationName", GetType(String))
        For Each row As DataRow In result.Rows
            row("ApplicationName") = GetApplicationName(CInt(row("ApplicationID")))
        Next
        Return result
    End Function

    Public Function GetLibraryDetail(ByVal LibraryID As Integer) As DataTable
        Return Filtered(Libraries, "LibraryID = " & LibraryID)
    End Function

    Public Function GetLibraryDetails(ByVal libraryName As String) As DataTable
        Return Filtered(Libraries, "LibraryName = " & Quote(libraryName))
    End Function

    Public Function GetLibraryName(ByVal libraryID As Integer) As String
        Dim row As DataRow = FirstRow(Libraries, "LibraryID = " & libraryID)
        Return If(row Is Nothing, String.Empty, CStr(row("LibraryName")))
    End Function

    Public Function GetLibraryID(ByVal libraryName As String) As Integer
        Dim row As DataRow = FirstRow(Libraries, "LibraryName = " & Quote(libraryName))
        Return If(row Is Nothing, 0, CInt(row("LibraryID")))
    End Function

    Public Function GetParentLibraryID(ByVal libraryName As String) As Integer
        Dim row As DataRow = FirstRow(Libraries, "LibraryName = " & Quote(libraryName))
        Return If(row Is Nothing, 0, CInt(row("ParentLibraryID")))
    End Function

    ''' <summary>1 for an evaluation library, 0 otherwise or when the name is unknown.</summary>
    Public Function IsEvalLibrary(ByVal libraryName As String) As Integer
        Dim row As DataRow = FirstRow(Libraries, "LibraryName = " & Quote(libraryName))
        Return If(row Is Nothing, 0, CInt(row("IsEval")))
    End Function
#End Region

#Region "Unit categories"
    Public Function GetUnitCategories() As DataTable
        Return Categories.Copy()
    End Function

    Public Function GetUnitCategoryIDByInterName(ByVal InternalName As String) As Integer
        Dim row As DataRow = CategoryRow(InternalName)
        Return If(row Is Nothing, 0, CInt(row("UnitCategoryID")))
    End Function

    Public Function isUnitCategoryExists(ByVal categoryName As String) As Boolean
        Return CategoryRow(categoryName) IsNot Nothing
    End Function

    Public Function isUnitCategoryExists(ByVal CategoryID As Integer) As Boolean
        Return CategoryRow(CategoryID) IsNot Nothing
    End Function

    ''' <summary>The category row: CurrentUnitType, UnitIDImperial and UnitIDMetric among its columns.</summary>
    Public Function GetUnitCategoryWithDefaultUnit(ByVal categoryID As Integer) As DataTable
        Return Filtered(Categories, "UnitCategoryID = " & categoryID)
    End Function

    ''' <summary>ID of the category's default unit for the unit type, as text; empty for an unknown category.</summary>
    Public Function GetDefaultUnitID(ByVal UnitCategoryID As Integer, ByVal UnitType As Integer) As String
        Dim row As DataRow = CategoryRow(UnitCategoryID)
        If row Is Nothing Then Return String.Empty
        Return CStr(row(If(UnitType = 1, "UnitIDImperial", "UnitIDMetric")))
    End Function

    ''' <summary>Unit string (display name) of the category's default unit for the unit type.</summary>
    Public Function GetDefaultUnit(ByVal categoryID As Integer, ByVal UnitType As Integer) As String
        Dim id As String = GetDefaultUnitID(categoryID, UnitType)
        If id = String.Empty Then Return String.Empty
        Return GetUnitStr(CInt(id))
    End Function

    Public Function GetDefaultUnit(ByVal categoryName As String, ByVal UnitType As Integer) As String
        Return GetDefaultUnit(GetUnitCategoryIDByInterName(categoryName), UnitType)
    End Function

    ''' <summary>
    ''' Stores both default units of a category and writes the unit file back. Each unit must belong
    ''' to the category; otherwise nothing changes and False is returned.
    ''' </summary>
    Public Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean
        Dim row As DataRow = CategoryRow(categoryID)
        If row Is Nothing Then Return False
        If GetUnitCatIDByUnitID(ImperialUnitID) <> categoryID OrElse GetUnitCatIDByUnitID(MetricUnitID) <> categoryID Then Return False
        row("UnitIDImperial") = ImperialUnitID
        row("UnitIDMetric") = MetricUnitID
        dsUnits.AcceptChanges()
        dsUnits.WriteXml(Path.Combine(mDataPath, UnitsFile), XmlWriteMode.WriteSchema)
        Return True
    End Function

    ''' <summary>Unit type in which the shipped data (library ratings, database values) are kept.</summary>
    Public Function GetCurrentDataUnitType() As Integer
        Dim row As DataRow = FirstRow(dsUnits.Tables("Setting"), "Name = 'CurrentDataUnitType'")
        Return If(row Is Nothing, 0, CInt(row("Value")))
    End Function
#End Region

#Region "Units"
    ''' <summary>The unit table itself: UnitID, UnitCategoryID, InternalName, DisplayName, Precision.</summary>
    Public ReadOnly Property Units As DataTable
        Get
            Return dsUnits.Tables("Unit")
        End Get
    End Property

    ''' <summary>The conversion table: FromUnitID, ToUnitID, Factor (value in To = value in From * Factor).</summary>
    Public Function UnitConversion() As DataTable
        Return dsUnits.Tables("UnitConversion")
    End Function

    Public Function GetAllPreviousUnits() As DataTable
        Return Units.Copy()
    End Function

    Public Function GetUnitsByCategoryID(ByVal CategoryID As Integer) As DataTable
        Return Filtered(Units, "UnitCategoryID = " & CategoryID, "UnitID")
    End Function

    ''' <summary>Units with their category's internal and display names.</summary>
    Public Function GetUnitDetails() As DataTable
        Dim result As DataTable = Units.Copy()
        result.Columns.Add("CategoryInternalName", GetType(String))
        result.Columns.Add("CategoryDisplayName", GetType(String))
        For Each row As DataRow In result.Rows
            Dim cat As DataRow = CategoryRow(CInt(row("UnitCategoryID")))
            If cat IsNot Nothing Then
                row("CategoryInternalName") = cat("InternalName")
                row("CategoryDisplayName") = cat("DisplayName")
            End If
        Next
        Return result
    End Function

    ''' <summary>Unit details of the categories listed (by UnitCategoryID) in the given table.</summary>
    Public Function GetUnitDetailsForProperties(ByVal UnitCategory As DataTable) As DataTable
        Dim ids As New HashSet(Of Integer)
        For Each row As DataRow In UnitCategory.Rows
            If Not IsDBNull(row("UnitCategoryID")) Then ids.Add(CInt(row("UnitCategoryID")))
        Next
        Dim details As DataTable = GetUnitDetails()
        Dim result As DataTable = details.Clone()
        For Each row As DataRow In details.Rows
            If ids.Contains(CInt(row("UnitCategoryID"))) Then result.ImportRow(row)
        Next
        Return result
    End Function

    ''' <summary>Unit string (display name) of a unit ID; empty when unknown.</summary>
    Public Function GetUnitStr(ByVal UnitID As Integer) As String
        Dim row As DataRow = UnitRow(UnitID)
        Return If(row Is Nothing, String.Empty, CStr(row("DisplayName")))
    End Function

    Public Function GetUnitDisplayName(ByVal InternalName As String) As String
        Dim row As DataRow = FirstRow(Units, "InternalName = " & Quote(InternalName))
        Return If(row Is Nothing, String.Empty, CStr(row("DisplayName")))
    End Function

    ''' <summary>ID of the unit whose unit string (display name) is given; 0 when unknown.</summary>
    Public Function GetUnitID(ByVal unitStr As String) As Integer
        Dim row As DataRow = FirstRow(Units, "DisplayName = " & Quote(unitStr))
        Return If(row Is Nothing, 0, CInt(row("UnitID")))
    End Function

    Public Function GetUnitIDByInternalName(ByVal InternalName As String) As Integer
        Dim row As DataRow = FirstRow(Units, "InternalName = " & Quote(InternalName))
        Return If(row Is Nothing, 0, CInt(row("UnitID")))
    End Function

    Public Function GetUnitInternalName(ByVal unitStr As String) As String
        Return GetUnitInternalName(GetUnitID(unitStr))
    End Function

    Public Function GetUnitInternalName(ByVal UnitID As Integer) As String
        Dim row As DataRow = UnitRow(UnitID)
        Return If(row Is Nothing, String.Empty, CStr(row("InternalName")))
    End Function

    Public Function GetUnitPrecision(ByVal UnitID As Integer) As Integer
        Dim row As DataRow = UnitRow(UnitID)
        Return If(row Is Nothing, 0, CInt(row("Precision")))
    End Function

    Public Function GetUnitCatIDByUnitID(ByVal UnitID As Integer) As Integer
        Dim row As DataRow = UnitRow(UnitID)
        Return If(row Is Nothing, 0, CInt(row("UnitCategoryID")))
    End Function

    Public Function GetUnitCatInternalNameByUnitID(ByVal UnitID As Integer) As String
        Dim cat As DataRow = CategoryRow(GetUnitCatIDByUnitID(UnitID))
        Return If(cat Is Nothing, String.Empty, CStr(cat("InternalName")))
    End Function

    ''' <summary>
    ''' Factor from one unit to another: 1 for the same unit, the stored factor, or the inverse of
    ''' the factor stored the other way round; 0 when the two units have no stored factor.
    ''' </summary>
    Public Function GetUnitConversionFactor(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double
        If FromUnitID = ToUnitID AndAlso UnitRow(FromUnitID) IsNot Nothing Then Return 1
        Dim row As DataRow = FirstRow(UnitConversion, "FromUnitID = " & FromUnitID & " AND ToUnitID = " & ToUnitID)
        If row IsNot Nothing Then Return CDbl(row("Factor"))
        row = FirstRow(UnitConversion, "FromUnitID = " & ToUnitID & " AND ToUnitID = " & FromUnitID)
        If row IsNot Nothing AndAlso CDbl(row("Factor")) <> 0 Then Return 1 / CDbl(row("Factor"))
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' Gives every connection line type the line type ISO 1219 draws it with (ISOLineType) and
    ''' writes ConnectionLines.xml in the given data folder back.
    ''' </summary>
    Public Sub UpdateConnectionLineAsperISO(ByVal DataPath As String)
        Dim fileName As String = Path.Combine(DataPath, ConnectionLinesFile)
        Dim ds As DataSet = ReadDataSet(fileName)
        For Each row As DataRow In ds.Tables("ConnectionLineType").Rows
            row("LineType") = row("ISOLineType")
        Next
        ds.AcceptChanges()
        ds.WriteXml(fileName, XmlWriteMode.WriteSchema)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If dsUnits IsNot Nothing Then dsUnits.Dispose()
        If dsLibraries IsNot Nothing Then dsLibraries.Dispose()
        dsUnits = Nothing
        dsLibraries = Nothing
    End Sub
End Class
