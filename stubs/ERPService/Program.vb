' Stand-in for the host of the ERP web service: opens the WCF ServiceHost (BasicHttpBinding) at
' http://127.0.0.1:<port>/ERPService for a workbook. Usage:
' ERPService.exe <port> <workbook> [password]; without a password, the mapping file's Password
' attribute is the one accepted. Type quit to stop.
Public Module ERPServiceHost

    Public Const ServicePath As String = "ERPService"

    ''' <summary>The service's address on 127.0.0.1 (what the plug-in's ERPPath names in online mode).</summary>
    Public Function ServiceAddress(ByVal port As Integer) As Uri
        Return New Uri("http://127.0.0.1:" & port.ToString() & "/" & ServicePath)
    End Function

    ''' <summary>Opens the service for the workbook on the port and returns its host.</summary>
    Public Function Start(ByVal port As Integer, ByVal workbook As String, ByVal password As String) As ServiceHost
        Dim host As New ServiceHost(New JalnoVikERPInterfaceWebService(workbook, password), ServiceAddress(port))
        Dim binding As New BasicHttpBinding()
        binding.MaxReceivedMessageSize = Integer.MaxValue
        binding.ReaderQuotas = Xml.XmlDictionaryReaderQuotas.Max
        host.AddServiceEndpoint(GetType(IJalnoVikERPInterfaceWebService), binding, "")
        host.Open()
        Return host
    End Function
End Module

Public Class Program
    Public Shared Function Main(ByVal args() As String) As Integer
        Dim port As Integer
        If args.Length < 2 OrElse Not Integer.TryParse(args(0), port) OrElse Not File.Exists(args(1)) Then
            Console.Error.WriteLine("Usage: ERPService.exe <port> <workbook> [password]")
            Return 2
        End If
        Dim host As ServiceHost = ERPServiceHost.Start(port, args(1), If(args.Length > 2, args(2), Nothing))
        Console.WriteLine("ERP service listening at " & host.BaseAddresses(0).ToString() & " for " & Path.GetFullPath(args(1)) & " (type quit to stop)")
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
            If line.Trim().Equals("quit", StringComparison.OrdinalIgnoreCase) Then Exit Do
        Loop
        host.Close()
        Return 0
    End Function
End Class
