''' <summary>
''' The unit categories and units of the unit data file Units.xml in CUtility.DataPath (the file
''' HyDrawDataManagerForApp reads): each category with its imperial and metric primary (default)
''' unit, each unit with its display name. The file is read once and shared; pass Reload True to
''' read it again (after the default units were changed).
''' </summary>
Public Class HyDrawUnits

    Private Shared Cached As UnitCategories
    Private Shared CachedFile As String
    Private Shared ReadOnly CacheLock As New Object

    Private ReadOnly mCategories As UnitCategories

    ''' <summary>Units for the drawing oDocument (the units are the same for every drawing).</summary>
    Public Sub New(ByVal oDocument As Document, ByVal Reload As Boolean)
        Dim file As String = Path.Combine(New CUtility().DataPath, "Units.xml")
        SyncLock CacheLock
            If Reload OrElse Cached Is Nothing OrElse CachedFile <> file Then
                Dim ds As New System.Data.DataSet()
                ds.ReadXml(file, System.Data.XmlReadMode.ReadSchema)
                Cached = New UnitCategories(ds)
                CachedFile = file
            End If
            mCategories = Cached
        End SyncLock
    End Sub

    Public ReadOnly Property Categories As UnitCategories
        Get
            Return mCategories
        End Get
    End Property

    Public Class UnitCategories
        Private ReadOnly ByID As New Dictionary(Of Integer, UnitCategory)
        Private ReadOnly ByName As New Dictionary(Of String, UnitCategory)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal ds As System.Data.DataSet)
            Dim units As New Dictionary(Of Integer, System.Data.DataRow)
            For Each row As System.Data.DataRow In ds.Tables("Unit").Rows
                units(CInt(row("UnitID"))) = row
            Next
            For Each row As System.Data.DataRow In ds.Tables("UnitCategory").Rows
                Dim category As New UnitCategory(CStr(row("InternalName")),
                                                 CStr(units(CInt(row("UnitIDImperial")))("InternalName")),
                                                 CStr(units(CInt(row("UnitIDMetric")))("InternalName")))
                For Each unit As System.Data.DataRow In units.Values.Where(Function(u) CInt(u("UnitCategoryID")) = CInt(row("UnitCategoryID")))
                    category.Add(New Unit(CStr(unit("InternalName")), CStr(unit("DisplayName"))))
                Next
                ByID(CInt(row("UnitCategoryID"))) = category
                ByName(category.InternalName) = category
            Next
        End Sub

        ''' <summary>The category with this internal name (e.g. "Pressure"); Nothing when unknown.</summary>
        Public Function UnitByInternalName(ByVal InternalName As String) As UnitCategory
            Dim category As UnitCategory = Nothing
            ByName.TryGetValue(InternalName, category)
            Return category
        End Function

        ''' <summary>The category with this unit category ID; Nothing when unknown.</summary>
        Public Function UnitCategory(ByVal CategoryID As Integer) As UnitCategory
            Dim category As UnitCategory = Nothing
            ByID.TryGetValue(CategoryID, category)
            Return category
        End Function
    End Class

    Public Class UnitCategory
        Private ReadOnly Units As New Dictionary(Of String, Unit)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal InternalName As String, ByVal PrimaryUnitImperial As String, ByVal PrimaryUnitMetric As String)
            Me.InternalName = InternalName
            Me.PrimaryUnitImperial = PrimaryUnitImperial
            Me.PrimaryUnitMetric = PrimaryUnitMetric
        End Sub

        Public ReadOnly Property InternalName As String
        ''' <summary>Internal name of the category's imperial default unit.</summary>
        Public ReadOnly Property PrimaryUnitImperial As String
        ''' <summary>Internal name of the category's metric default unit.</summary>
        Public ReadOnly Property PrimaryUnitMetric As String

        Friend Sub Add(ByVal oUnit As Unit)
            Units(oUnit.InternalName) = oUnit
        End Sub

        ''' <summary>The unit of this category with this internal name; Nothing when unknown.</summary>
        Public Function UnitByInternalName(ByVal InternalName As String) As Unit
            Dim oUnit As Unit = Nothing
            If InternalName IsNot Nothing Then Units.TryGetValue(InternalName, oUnit)
            Return oUnit
        End Function
    End Class

    Public Class Unit
        Friend Sub New(ByVal InternalName As String, ByVal DisplayName As String)
            Me.InternalName = InternalName
            Me.DisplayName = DisplayName
        End Sub

        Public ReadOnly Property InternalName As String
        Public ReadOnly Property DisplayName As String
    End Class
End Class
