Imports System

Namespace JalnoVikERPInterfaceWebService
    
    ''' <summary>
    ''' ConfigurationName is the contract name that client endpoints in configuration must
    ''' reference, so changing it breaks endpoint lookup for the generated client.
    ''' </summary>
    <System.ServiceModel.ServiceContractAttribute(ConfigurationName:="JalnoVikERPInterfaceWebService.IJalnoVikERPInterfaceWebService"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Interface IJalnoVikERPInterfaceWebService
        
        ''' <summary>
        ''' Action and ReplyAction must match the service's SOAP action values exactly, since the
        ''' service dispatches on them. The spelling GetProperiesValues is part of that value.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetProperiesValues", ReplyAction:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetProperiesValuesResponse")>  _
        Function GetProperiesValues(ByVal strModelCodes() As String) As System.Data.DataTable
        
        ''' <summary>
        ''' Returns only a Boolean, so the client learns nothing more about why a password was
        ''' rejected.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IJalnoVikERPInterfaceWebService/isValidUser", ReplyAction:="http://tempuri.org/IJalnoVikERPInterfaceWebService/isValidUserResponse")>  _
        Function isValidUser(ByVal password As String) As Boolean
        
        ''' <summary>
        ''' Result elements are deserialized into JalnoVikERPInterfaceWebServiceERPProperty, whose
        ''' data contract name and namespace must match the service's.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetPropertiesList", ReplyAction:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetPropertiesListResponse")>  _
        Function GetPropertiesList() As TalsaLix.JalnoVikERPInterfaceWebService.JalnoVikERPInterfaceWebServiceERPProperty()
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetMatchingModelCodes", ReplyAction:="http://tempuri.org/IJalnoVikERPInterfaceWebService/GetMatchingModelCodesResponse")>  _
        Function GetMatchingModelCodes(ByVal strModelCodes As String) As System.Data.DataTable
    End Interface
End Namespace
