' Stand-in for the host process of the 32-bit data service: starts the WCF ServiceHost on
' 127.0.0.1. Usage: DataService.exe [port]; without a port, the address in the per-user setting
' DataServiceAddress (default http://127.0.0.1:8733/HyDraw32BitDataService/) is used.
Imports System.ServiceModel.Description

Public Module DataServiceHost

    ''' <summary>Opens the service at the address (BasicHttpBinding) and returns its host.</summary>
    Public Function Start(ByVal address As Uri) As ServiceHost
        Dim host As New ServiceHost(New HyDrawDataService(), address)
        Dim binding As New BasicHttpBinding()
        binding.MaxReceivedMessageSize = 16 * 1024 * 1024
        binding.ReaderQuotas.MaxStringContentLength = 16 * 1024 * 1024
        binding.ReaderQuotas.MaxArrayLength = 16 * 1024 * 1024
        host.AddServiceEndpoint(GetType(HyDrawCAD_DataInterface.HyDraw32BitDataService.IHyDrawCAD80032BitDataService), binding, "")
        host.Open()
        Return host
    End Function

    ''' <summary>The service address on 127.0.0.1: the configured address, with the port given.</summary>
    Public Function ServiceAddress(ByVal port As Integer) As Uri
        Dim address As New UriBuilder(HyDrawCAD_DataInterface.MDataInterface.DataServiceAddress)
        address.Host = "127.0.0.1"
        If port > 0 Then address.Port = port
        Return address.Uri
    End Function
End Module

Public Class Program
    Public Shared Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 0
        If args.Length > 0 AndAlso Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("Usage: DataService.exe [port]")
            Return 2
        End If
        Dim host As ServiceHost = DataServiceHost.Start(DataServiceHost.ServiceAddress(port))
        Console.WriteLine("HyDraw data service listening at " & host.BaseAddresses(0).ToString() & " (type quit to stop)")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
            If line.Trim().Equals("quit", StringComparison.OrdinalIgnoreCase) Then Exit Do
        Loop
        host.Close()
        Return 0
    End Function
End Class
