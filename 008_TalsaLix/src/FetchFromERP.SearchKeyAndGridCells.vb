Imports System.ComponentModel

Partial Class FetchFromERP

    ''' <summary>
    ''' The sheet column that holds the search key (the ModelCode property's column when searching
    ''' by model code, else the PartNumber property's), named as the service names the columns of
    ''' the matching codes it returns: a "." in the header becomes "#". Empty when PropList maps no
    ''' such property.
    ''' </summary>
    Private Function SearchKeyColumnName() As String
        Dim keyName As String = If(oUtility.ERPSearchUsingModelCode, "MODELCODE", "PARTNUMBER")
        For Each oProperty As ERPProperty In PropList.ERPProperties
            If oProperty.InternalName.ToUpper() = keyName Then Return oProperty.ColumnName.Replace(".", "#")
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' The grid swaps cells (Cells(1) = a link cell, and back to a text cell). The Mono runtime's
    ''' Windows Forms inserts the new cell in front of the old one instead of replacing it, which
    ''' shifts the rest of the row one column to the right; each row's cell collection is watched
    ''' so that such an old cell is taken out again. Elsewhere no such Add happens and this does
    ''' nothing.
    ''' </summary>
    Private Sub dgvModelERPData_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvModelERPData.RowsAdded
        For rowIndex As Integer = e.RowIndex To e.RowIndex + e.RowCount - 1
            AddHandler dgvModelERPData.Rows(rowIndex).Cells.CollectionChanged, AddressOf RowCells_CollectionChanged
        Next
    End Sub

    Private Sub RowCells_CollectionChanged(sender As Object, e As CollectionChangeEventArgs)
        Dim cells As DataGridViewCellCollection = TryCast(sender, DataGridViewCellCollection)
        If cells Is Nothing OrElse e.Action <> CollectionChangeAction.Add OrElse cells.Count <= dgvModelERPData.ColumnCount Then Exit Sub
        Dim index As Integer = cells.IndexOf(CType(e.Element, DataGridViewCell))
        If index >= 0 AndAlso index + 1 < cells.Count Then cells.RemoveAt(index + 1)
    End Sub

End Class
