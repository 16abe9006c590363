Imports System.ServiceModel
Imports HyDrawCAD2020_Utility

''' <summary>
''' Builds the client of the ERP web service. The service's address is the per-user setting
''' ERPPath (CUtility), which in online mode holds the service URL, e.g.
''' http://127.0.0.1:8085/ERPService; the binding is a plain BasicHttpBinding (SOAP 1.1 over HTTP).
''' </summary>
Public Class HyDrawERPServiceClientConfigurator

    ''' <summary>
    ''' A new, unopened client for the address in ERPPath. Throws UriFormatException when ERPPath is
    ''' not an absolute address.
    ''' </summary>
    Public Shared Function GetConfiguredClient() As JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceClient
        Dim address As New EndpointAddress(New CUtility().ERPPath)
        ' Value tables of a whole drawing can be large, so the message and reader limits are lifted.
        Dim binding As New BasicHttpBinding()
        binding.MaxReceivedMessageSize = Integer.MaxValue
        binding.MaxBufferSize = Integer.MaxValue
        binding.ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max
        binding.SendTimeout = TimeSpan.FromMinutes(2)
        binding.ReceiveTimeout = TimeSpan.FromMinutes(2)
        Return New JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceClient(binding, address)
    End Function

End Class
