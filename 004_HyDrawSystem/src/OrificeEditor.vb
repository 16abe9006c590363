Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

''' <summary>
''' Drop-down editor for a symbol's Orifices row: drops a small property grid listing one row per
''' orifice, where each size is edited in place. The collection itself is handed back unchanged.
''' </summary>
Friend Class OrificeEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        If provider Is Nothing OrElse Not TypeOf value Is Orifices Then Return value
        Dim service As IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If service Is Nothing Then Return value
        Using grid As New PropertyGrid
            grid.ToolbarVisible = False
            grid.HelpVisible = False
            grid.PropertySort = PropertySort.NoSort
            grid.Size = New Size(250, 150)
            grid.SelectedObject = value
            service.DropDownControl(grid)
        End Using
        Return value
    End Function
End Class
