' Stand-in for the ERP web service's contract, as the plug-in's generated client calls it: the
' operations GetProperiesValues, isValidUser, GetPropertiesList and GetMatchingModelCodes under
' http://tempuri.org/, and the data contract of one mapped property.
Imports System.Runtime.Serialization

<ServiceContract(Name:="IJalnoVikERPInterfaceWebService", [Namespace]:="http://tempuri.org/")>
Public Interface IJalnoVikERPInterfaceWebService

    ''' <summary>One row per item found: the key column under the key's internal name, every other mapped column under its internal name.</summary>
    <OperationContract()>
    Function GetProperiesValues(ByVal strModelCodes() As String) As DataTable

    ''' <summary>True when the password is the service's password.</summary>
    <OperationContract()>
    Function isValidUser(ByVal password As String) As Boolean

    ''' <summary>The mapped properties, in the mapping file's order.</summary>
    <OperationContract()>
    Function GetPropertiesList() As ERPProperty()

    ''' <summary>The sheet rows whose key starts like the text (all sheet columns, headers with "." as "#").</summary>
    <OperationContract()>
    Function GetMatchingModelCodes(ByVal strModelCodes As String) As DataTable
End Interface

''' <summary>One mapped property: the sheet column, the name shown and the model's property name.</summary>
<DataContract(Name:="JalnoVikERPInterfaceWebService.ERPProperty", [Namespace]:="http://schemas.datacontract.org/2004/07/JalnoVikERPInterfaceService")>
Public Class ERPProperty
    <DataMember(IsRequired:=True)> Public Property ColumnNameField As String
    <DataMember(IsRequired:=True)> Public Property displayNameField As String
    <DataMember(IsRequired:=True)> Public Property internalNameField As String
End Class
