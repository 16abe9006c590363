''' <summary>
''' The service's column mapping in the form FetchFromERP reads offline from
''' ERPServiceConfiguration.xml, so that the online path knows the sheet column of each property
''' (the matching codes come back under the sheet's column names).
''' </summary>
Partial Public Class ERPInterfaceService

    ''' <summary>
    ''' Each property's internal name, display name and sheet column, in the service's order.
    ''' Nothing when the connection fails or the service call throws (the error is reported).
    ''' </summary>
    Public Function GetERPPropertiesList() As FetchFromERP.ERPPropertiesList
        Dim bException As Boolean = False
        If Not OpenClient(bException) Then Return Nothing
        Try
            Dim oList As New FetchFromERP.ERPPropertiesList
            oList.ERPProperties = client.GetPropertiesList().Select(Function(p) New FetchFromERP.ERPProperty With {
                .InternalName = p.internalNameField, .DisplayName = p.displayNameField, .ColumnName = p.ColumnNameField}).ToArray()
            Return oList
        Catch ex As Exception
            ProcessServiceException(ex)
            Return Nothing
        Finally
            CloseClient()
        End Try
    End Function

End Class
