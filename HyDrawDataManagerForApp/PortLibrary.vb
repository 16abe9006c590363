''' <summary>
''' Local back end of HyDrawCAD_DataInterface.ExternalPortData: the port library in
''' PortLibrary.xml (tables PortTypes, PortSizes and PortProperties). The ratings in PortSizes are
''' stored in the imperial unit PortProperties names for each rated column (UnitImperial) and are
''' converted to the metric unit (UnitMetric) when metric values are asked for.
''' </summary>
Public Class PortLibrary
    Implements IDisposable

    Public Const PortLibraryFile As String = "PortLibrary.xml"
    Private Const StoredUnitType As Integer = 1

    Private dsPorts As DataSet
    Private oUnits As HyDrawGenData

    Public Sub New(ByVal DataPath As String)
        dsPorts = HyDrawGenData.ReadDataSet(Path.Combine(DataPath, PortLibraryFile))
        oUnits = New HyDrawGenData(DataPath, Nothing)
    End Sub

    ''' <summary>The port types, the type name in column 0.</summary>
    Public Function GetPortType() As DataTable
        Dim view As New DataView(dsPorts.Tables("PortTypes"), "", "PortTypeID", DataViewRowState.CurrentRows)
        Return view.ToTable("PortTypes", False, "PortType", "PortTypeID")
    End Function

    ''' <summary>
    ''' Sizes of one port type in the units of UnitType: only those rated for at least Pressure (when
    ''' a number is given) and, when Flow is above 0, carrying at least Flow on the chosen line, both
    ''' in the library's own units (the caller converts to them); ordered by the chosen line's
    ''' maximum flow, smallest first.
    ''' </summary>
    Public Function GetPortSizeData(ByVal PressureLine As Boolean, ByVal PortType As String, ByVal Pressure As String, ByVal Flow As Double, ByVal UnitType As Integer) As DataTable
        Dim sizes As DataTable = dsPorts.Tables("PortSizes")
        Dim result As DataTable = sizes.Clone()
        result.TableName = "PortSizes"
        result.Columns.Add("PortType", GetType(String))
        Dim typeRows() As DataRow = dsPorts.Tables("PortTypes").Select("PortType = '" & If(PortType, "").Replace("'", "''") & "'")
        If typeRows.Length = 0 Then Return result
        For Each row As DataRow In sizes.Select("PortTypeID = " & CInt(typeRows(0)("PortTypeID")))
            Dim newRow As DataRow = result.Rows.Add(row.ItemArray)
            newRow("PortType") = PortType
        Next
        Dim flowColumn As String = If(PressureLine, "PressureLineMaxFlow", "ReturnLineMaxFlow")
        Dim filter As New List(Of String)
        Dim minPressure As Double
        If Double.TryParse(If(Pressure, "").Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, minPressure) Then
            filter.Add("RatedPressure >= " & minPressure.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        If Flow > 0 Then filter.Add(flowColumn & " >= " & Flow.ToString(Globalization.CultureInfo.InvariantCulture))
        Dim view As New DataView(result, String.Join(" AND ", filter), flowColumn & ", PortSizeID", DataViewRowState.CurrentRows)
        result = view.ToTable("PortSizes")
        If UnitType <> StoredUnitType Then
            For Each prop As DataRow In dsPorts.Tables("PortProperties").Rows
                Dim column As String = CStr(prop("PropertyName"))
                If Not result.Columns.Contains(column) Then Continue For
                Dim fromID As Integer = oUnits.GetUnitIDByInternalName(CStr(prop("UnitImperial")))
                Dim toID As Integer = oUnits.GetUnitIDByInternalName(CStr(prop("UnitMetric")))
                Dim factor As Double = oUnits.GetUnitConversionFactor(fromID, toID)
                Dim precision As Integer = oUnits.GetUnitPrecision(toID)
                For Each row As DataRow In result.Rows
                    If Not IsDBNull(row(column)) Then row(column) = Math.Round(CDbl(row(column)) * factor, precision)
                Next
            Next
        End If
        Return result
    End Function

    ''' <summary>Unit string (display name) in which GetPortSizeData reports a rated column for UnitType.</summary>
    Public Function GetPropertyUnits(ByVal PropertyName As String, ByVal UnitType As Integer) As String
        Dim prop As DataRow = PropertyRow(PropertyName)
        If prop Is Nothing Then Return String.Empty
        Return oUnits.GetUnitDisplayName(CStr(prop(If(UnitType = 1, "UnitImperial", "UnitMetric"))))
    End Function

    Public Function GetPropertyUnitCategoryID(ByVal PropertyName As String) As Integer
        Dim prop As DataRow = PropertyRow(PropertyName)
        If prop Is Nothing Then Return 0
        Return oUnits.GetUnitCategoryIDByInterName(CStr(prop("UnitCategory")))
    End Function

    Private Function PropertyRow(ByVal PropertyName As String) As DataRow
        Dim rows() As DataRow = dsPorts.Tables("PortProperties").Select("PropertyName = '" & If(PropertyName, "").Replace("'", "''") & "'")
        Return If(rows.Length = 0, Nothing, rows(0))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If oUnits IsNot Nothing Then oUnits.Dispose()
        If dsPorts IsNot Nothing Then dsPorts.Dispose()
        oUnits = Nothing
        dsPorts = Nothing
    End Sub
End Class
