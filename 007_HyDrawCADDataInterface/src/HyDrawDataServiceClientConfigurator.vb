Imports System.ServiceModel

''' <summary>
''' Builds the data service client in code (the plug-in has no app.config): BasicHttpBinding to
''' the address in the per-user setting DataServiceAddress, with quotas large enough for the
''' unit and port tables.
''' </summary>
Public Class HyDrawDataServiceClientConfigurator

    Public Shared Function GetConfiguredClient32BitService() As HyDraw32BitDataService.HyDrawCAD80032BitDataServiceClient
        Dim binding As New BasicHttpBinding()
        binding.MaxReceivedMessageSize = 16 * 1024 * 1024
        binding.ReaderQuotas.MaxStringContentLength = 16 * 1024 * 1024
        binding.ReaderQuotas.MaxArrayLength = 16 * 1024 * 1024
        binding.OpenTimeout = TimeSpan.FromSeconds(10)
        binding.SendTimeout = TimeSpan.FromSeconds(60)
        Return New HyDraw32BitDataService.HyDrawCAD80032BitDataServiceClient(binding, New EndpointAddress(MDataInterface.DataServiceAddress))
    End Function
End Class
