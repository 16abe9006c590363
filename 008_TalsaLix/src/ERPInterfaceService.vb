Imports System.ServiceModel
Imports System.Net
Imports System.Windows.Forms

Partial Public Class ERPInterfaceService

    Private Const userName As String = "<service-user-name>"
    Private Const passWord As String = "<service-password>"
    Private Const MsgCaption As String = "CydeVik.com ERP Service"
    Dim oResManager As New VestLocalization.ResManager
    Private client As JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceClient

    ''' <summary>
    ''' Runs ProxyChecking before every connection, so the process-wide default proxy is settled
    ''' before a new client is built. The ByRef flag is cleared first and set only when creating or
    ''' opening the client throws; the error is then reported and False returned.
    ''' </summary>
    Public Function OpenClient(ByRef ExceptionOccured As Boolean) As Boolean
        ProxyChecking()
        ExceptionOccured = False
        Try
            client = HyDrawERPServiceClientConfigurator.GetConfiguredClient()
            client.ClientCredentials.UserName.UserName = userName
            client.ClientCredentials.UserName.Password = passWord
            client.Open()
        Catch ex As Exception
            ExceptionOccured = True
            ProcessServiceException(ex)
            Return False
        End Try
        Return True
    End Function

    Public Function CloseClient() As Boolean
        Try
            ' A client that is already Closing or Closed is skipped, so calling this twice does
            ' nothing the second time; an exception from Close is reported and gives False.
            If client.State = CommunicationState.Opened Or client.State = CommunicationState.Created Or client.State = CommunicationState.Faulted Then
                client.Close()
            End If
        Catch ex As Exception
            ProcessServiceException(ex)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Uses the client field as it stands and opens nothing itself, so OpenClient must have run
    ''' first. Every exception, including one from a client that is still Nothing, gives False, the
    ''' same result as a rejected password.
    ''' </summary>
    Public Function ValidateUser(ByVal Password As String) As Boolean
        Try
            Return client.isValidUser(Password)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when the connection fails. Otherwise it returns one PropertySpec per service
    ''' entry, in the same order.
    ''' </summary>
    Public Function GetPropertiesList() As HyDrawSystem.PropertySpec()

        Dim proplistinBOM() As HyDrawSystem.PropertySpec = Nothing
        Dim bCloseException As Boolean = False

        If OpenClient(bCloseException) Then

            ' This call has no Try, so its exceptions go to the caller and CloseClient below is
            ' not reached.
            Dim proplistinDB As JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceERPProperty() = client.GetPropertiesList()
            Dim lngLen As Integer = proplistinDB.Count

            ' The upper bound is length minus one: three entries give ReDim(2), which holds
            ' indices 0 to 2, and zero entries give an empty array.
            ReDim proplistinBOM(lngLen - 1)

            Dim i As Integer


            For i = 0 To lngLen - 1

                Dim internalName As String = proplistinDB(i).internalNameField
                Dim displayName As String = proplistinDB(i).displayNameField

                proplistinBOM(i) = New HyDrawSystem.PropertySpec(internalName, displayName)

            Next

            CloseClient()

        End If

        Return proplistinBOM

    End Function

    ''' <summary>
    ''' Gives an empty DataTable when the connection fails or the service call throws; service
    ''' errors are reported, and the client is closed in either case once it was opened.
    ''' </summary>
    Public Function GetMatchingModelCodes(ByVal strModelCode As String) As DataTable

        Dim bCloseException As Boolean = False

        Dim dtModelCodes As New DataTable

        If OpenClient(bCloseException) Then

            Try

                dtModelCodes = client.GetMatchingModelCodes(strModelCode)

            Catch ex As Exception

                ProcessServiceException(ex)

            End Try

            CloseClient()

        End If

        Return dtModelCodes

    End Function

    ''' <summary>
    ''' Same flow as GetMatchingModelCodes, but sends the whole array of model codes in a single
    ''' call.
    ''' </summary>
    Public Function GetPropertiesValues(ByVal strModelCodes As String()) As DataTable

        Dim bCloseException As Boolean = False

        Dim dtModelCodes As New DataTable

        If OpenClient(bCloseException) Then

            Try

                dtModelCodes = client.GetProperiesValues(strModelCodes)

            Catch ex As Exception

                ProcessServiceException(ex)

            End Try

            CloseClient()

        End If

        Return dtModelCodes

    End Function

    Private Sub ProcessServiceException(ByVal Ex As Exception)

        Dim resExc As New HyDrawCAD_Exception.HyDrawException
        resExc.ProcessServiceException(Ex, False)
        resExc = Nothing

    End Sub

    Public Sub ProxyChecking()

        Dim proxyAddress As String = ""
        Dim proxyServerAddress As String = ""
        Dim proxyPort As String = ""
        Dim proxyUrl As String = ""
        Dim proxyUsername As String = ""
        Dim proxyEncodedPassword As String = ""
        Dim proxyPassword As String = ""
        Dim isProxyEnabled As Boolean = False
        Dim isUseDefaultCredentials As Boolean = True
        Dim CompanyPassword As String = ""
        Dim ProxyPasswordIsCorrect As Boolean = False
        Dim isProtocolException As Boolean = False

        Try
            Dim ObjCommon As New HyDrawCAD2020_Utility.CUtility
            ' If reading the settings throws, the proxy is treated as disabled; the other values
            ' keep whatever they held when the exception occurred.
            ObjCommon.ReadProxySettings(proxyAddress, proxyPort, proxyUsername, proxyEncodedPassword, isProxyEnabled, isUseDefaultCredentials)
            proxyPassword = proxyEncodedPassword
            ObjCommon = Nothing
        Catch ex As Exception
            isProxyEnabled = False
        End Try

        If Not isProxyEnabled Then
            If isUseDefaultCredentials Then
                Dim cred As NetworkCredential = New NetworkCredential(proxyUsername, proxyPassword)
                WebRequest.DefaultWebProxy.Credentials = cred
            End If
        Else
            ' Builds a trial client only to test whether the service can be reached directly;
            ' OpenClient replaces it with a new one afterwards.
            client = HyDrawERPServiceClientConfigurator.GetConfiguredClient()
            Try
                If client Is Nothing Then
                    Application.Exit()
                    Exit Sub

                End If
            Catch Ex As NullReferenceException
                Application.Exit()
                Exit Sub
            End Try
            Try
                client.ClientCredentials.UserName.UserName = userName
                client.ClientCredentials.UserName.Password = passWord
                client.Open()
                ProxyPasswordIsCorrect = True
            Catch ex As Exception
                ' The match is on the type name only, so any exception type with one of these
                ' names counts. Other failures leave the default proxy unchanged.
                If ex.GetType().Name = "ProtocolException" Or ex.GetType().Name = "EndpointNotFoundException" Then
                    isProtocolException = True
                End If
            Finally
                ' A Faulted client is not closed here.
                If client.State = CommunicationState.Created Or client.State = CommunicationState.Opened Then
                    client.Close()
                End If
            End Try

            If isProtocolException Then
                If Not isUseDefaultCredentials Then
                    proxyUsername = ""
                    proxyPassword = ""
                End If

                If proxyAddress.Contains("http://") Then
                    proxyUrl = proxyAddress + ":" + proxyPort + "/"
                Else
                    proxyUrl = "http://" + proxyAddress + ":" + proxyPort + "/"
                End If
                Dim uri As Uri = New Uri(proxyUrl)
                ' Passing True makes requests to local addresses bypass the proxy. The new proxy
                ' replaces the process-wide default, so it affects every later WebRequest.
                Dim newProxy As New WebProxy(uri, True)
                Dim cred As NetworkCredential = New NetworkCredential(proxyUsername, proxyPassword)
                newProxy.Credentials = cred
                WebRequest.DefaultWebProxy = newProxy
            End If


        End If
        ' This runs on every path. Afterwards, requests send their body straight away instead of
        ' first asking the server for a 100-Continue reply.
        If (System.Net.ServicePointManager.Expect100Continue) Then
            Net.ServicePointManager.Expect100Continue = False
        End If
    End Sub

End Class
