' Defines the service contract for the 32-bit data service, a client proxy, and a client-side
' endpoint behavior that adds a per-client ID to each outgoing SOAP message. Every proxy method
' forwards its arguments unchanged to the WCF channel and returns the channel's answer; it catches
' nothing, so service faults and communication errors reach the caller as exceptions. The client
' constructor attaches a new SessionHeaderBehavior, so one client instance sends one ID for its
' whole life. Calls go in a fixed order: open the client, call OpenConnection_HyDrawGenData with a
' data folder, make the queries, then call CloseConnection_HyDrawGenData and close the client, as
' ExternalPortData does.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

Namespace HyDraw32BitDataService

    ''' <summary>
    ''' The 32-bit data service: a session (OpenConnection_HyDrawGenData over a data folder, the
    ''' calls, CloseConnection_HyDrawGenData) answering HyDrawGenData's and ExternalPortData's
    ''' questions. Unit types are Integer: 0 = metric, 1 = imperial (HyDrawSystem.Utilities.EnumUnitType).
    ''' </summary>
    <ServiceContract(Namespace:="http://tempuri.org/", ConfigurationName:="HyDraw32BitDataService.IHyDrawCAD80032BitDataService")>
    Public Interface IHyDrawCAD80032BitDataService
        ''' <summary>
        ''' Must be called before any data query on the same client, because the queries run inside
        ''' the session it opens; ExternalPortData sends CUtility.DataPath here right after Open.
        ''' </summary>
        <OperationContract()>
        Sub OpenConnection_HyDrawGenData(ByVal DataPath As String)
        ''' <summary>
        ''' ExternalPortData's Dispose calls this before Close, and calls Abort if either of the two
        ''' throws.
        ''' </summary>
        <OperationContract()>
        Sub CloseConnection_HyDrawGenData()
        <OperationContract()>
        Function GetApplications() As DataTable
        <OperationContract()>
        Function GetLibraryDetailsList() As DataTable
        <OperationContract()>
        Function GetLibraryDetail(ByVal LibraryID As Integer) As DataTable
        ''' <summary>
        ''' The library name for a numeric ID; GetLibraryID and GetParentLibraryID go the other way,
        ''' from a name to an ID.
        ''' </summary>
        <OperationContract()>
        Function GetLibraryName(ByVal libraryID As Integer) As String
        <OperationContract()>
        Function GetApplicationList() As String()
        <OperationContract()>
        Function GetParentLibraryID(ByVal libraryName As String) As Integer
        <OperationContract()>
        Function GetLibraryID(ByVal libraryName As String) As Integer
        <OperationContract()>
        Function GetApplicationID(ByVal application As String) As Integer
        <OperationContract()>
        Function GetApplicationName(ByVal applicationID As Integer) As String
        ''' <summary>
        ''' Returns an Integer rather than a Boolean, so callers compare the number themselves.
        ''' </summary>
        <OperationContract()>
        Function IsEvalLibrary(ByVal libraryName As String) As Integer
        <OperationContract()>
        Function GetCategoryIDByInternalName_HydrawData(ByVal InternalName As String) As Integer
        ''' <summary>
        ''' Returns a String even though its name says ID, so a numeric unit ID has to be converted
        ''' from the result.
        ''' </summary>
        <OperationContract()>
        Function GetDefaultUnitID_ByCategoryID(ByVal UnitCategoryID As Integer, ByVal UnitType As Integer) As String
        <OperationContract()>
        Function GetDefaultUnit_categoryName(ByVal categoryName As String, ByVal UnitType As Integer) As String
        <OperationContract()>
        Function GetDefaultUnit_categoryID(ByVal categoryID As Integer, ByVal UnitType As Integer) As String
        ''' <summary>
        ''' Sets the imperial and the metric default in a single call, one unit ID for each unit
        ''' type of the category; the Boolean tells whether it succeeded.
        ''' </summary>
        <OperationContract()>
        Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean
        <OperationContract()>
        Function IsUnitCategoryExist_ByCatName(ByVal categoryName As String) As Boolean
        <OperationContract()>
        Function IsUnitCategoryExist_ByCatID(ByVal CategoryID As Integer) As Boolean
        <OperationContract()>
        Function GetUnitsCategories() As DataTable
        <OperationContract()>
        Function GetUnitDisplayName_ByUnitID(ByVal UnitID As Integer) As String
        <OperationContract()>
        Function GetUnitDisplayName_ByInternalName(ByVal InternalName As String) As String
        <OperationContract()>
        Function GetUnitsByCategoryID_HydrawData(ByVal CategoryID As Integer) As DataTable
        ''' <summary>
        ''' The unit type of the opened data as an Integer, using the same 0 and 1 convention as the
        ''' UnitType parameters.
        ''' </summary>
        <OperationContract()>
        Function GetCurrentDataUnitType_HyDrawGen() As Integer
        ''' <summary>
        ''' Takes two unit IDs. The factor is a Double, so the caller multiplies a value in
        ''' FromUnitID by it to express the value in ToUnitID.
        ''' </summary>
        <OperationContract()>
        Function GetUnitConversionFactor_HydrawData(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double
        <OperationContract()>
        Function GetUnitID_HydrawData(ByVal unitStr As String) As Integer
        <OperationContract()>
        Function GetUnitInternalName_HydrawData(ByVal unitStr As String) As String
        <OperationContract()>
        Function GetUnitInternalName_HydrawDataByID(ByVal UnitID As Integer) As String
        <OperationContract()>
        Function GetUnitIDByInternalName_HydrawDataByInternalName(ByVal InternalName As String) As Integer
        <OperationContract()>
        Function GetUnitPrecision_HydrawData(ByVal UnitID As Integer) As Integer
        <OperationContract()>
        Function GetUnitCatIDByUnitID(ByVal UnitID As Integer) As Integer
        <OperationContract()>
        Function GetAllUnits_HydrawData() As DataTable
        <OperationContract()>
        Function GetUnitCatInternalNameByUnitID_HydrawData(ByVal UnitID As Integer) As String
        <OperationContract()>
        Function GetPortType_PortData() As DataTable
        ''' <summary>
        ''' Pressure travels as a String and Flow as a Double. ExternalPortData passes its
        ''' EnumUnitType here, and VB widens the enum to its underlying Integer, so 0 or 1 is what
        ''' goes over the wire.
        ''' </summary>
        <OperationContract()>
        Function GetPortSizeData_PortData(ByVal PressureLine As Boolean, ByVal PortType As String, ByVal Pressure As String, ByVal Flow As Double, ByVal UnitType As Integer) As DataTable
        <OperationContract()>
        Function GetPropertyUnits_PortData(ByVal PropertyName As String, ByVal UnitType As Integer) As String
        ''' <summary>
        ''' ExternalPortData returns 0 from its wrapper when this call throws, so a 0 on that side
        ''' can also mean a failed call.
        ''' </summary>
        <OperationContract()>
        Function GetPropertyUnitCategoryID_PortData(ByVal PropertyName As String) As Integer
    End Interface

    ''' <summary>
    ''' The session of a client travels in this SOAP header (BasicHttpBinding has no sessions of its
    ''' own); each client instance sends its own ID with every call.
    ''' </summary>
    Public NotInheritable Class SessionHeader
        ''' <summary>
        ''' The header's local name. BeforeSendRequest sends this name and Namespace exactly as
        ''' written, so whatever reads the header has to use the same pair.
        ''' </summary>
        Public Const Name As String = "HyDrawSessionID"
        ''' <summary>
        ''' The same namespace string as the service contract, so the header and the operations
        ''' share one XML namespace.
        ''' </summary>
        Public Const [Namespace] As String = "http://tempuri.org/"

        ''' <summary>
        ''' The private constructor allows no instances; the class only holds the two constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>Adds the client's session ID header to every request.</summary>
    Friend Class SessionHeaderBehavior
        Implements IEndpointBehavior, IClientMessageInspector

        ''' <summary>
        ''' Created once, when the behavior is built. Because each client constructor builds its own
        ''' behavior, every call from one client carries the same GUID and different clients carry
        ''' different ones.
        ''' </summary>
        Private ReadOnly SessionID As String = Guid.NewGuid().ToString()

        ''' <summary>
        ''' WCF calls this for each outgoing request, just before it is sent, so the session ID is
        ''' present on every operation, including open and close.
        ''' </summary>
        Public Function BeforeSendRequest(ByRef request As Message, ByVal channel As IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
            ' Adds the header to the message's own header collection; the behavior keeps no state
            ' other than SessionID.
            request.Headers.Add(MessageHeader.CreateHeader(SessionHeader.Name, SessionHeader.Namespace, SessionID))
            ' No correlation state is needed, because AfterReceiveReply does nothing with the
            ' reply.
            Return Nothing
        End Function

        ''' <summary>
        ''' The ID is only sent; replies are neither checked nor changed.
        ''' </summary>
        Public Sub AfterReceiveReply(ByRef reply As Message, ByVal correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply
        End Sub

        ''' <summary>
        ''' Runs when the client's channel factory is built. This is the only place the inspector
        ''' gets registered, so without it BeforeSendRequest would never run.
        ''' </summary>
        Public Sub ApplyClientBehavior(ByVal endpoint As ServiceEndpoint, ByVal clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
            ' The same object serves as both the endpoint behavior and the message inspector, so
            ' the inspector uses the SessionID field of this instance.
            clientRuntime.MessageInspectors.Add(Me)
        End Sub

        ''' <summary>
        ''' A client-side message header needs nothing from the binding, so this is left empty.
        ''' </summary>
        Public Sub AddBindingParameters(ByVal endpoint As ServiceEndpoint, ByVal bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
        End Sub

        ''' <summary>
        ''' This behavior is used only on the client, so there is nothing to set up on the dispatch
        ''' side.
        ''' </summary>
        Public Sub ApplyDispatchBehavior(ByVal endpoint As ServiceEndpoint, ByVal endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
        End Sub

        ''' <summary>
        ''' There is no endpoint configuration to check before use.
        ''' </summary>
        Public Sub Validate(ByVal endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
        End Sub
    End Class

    ''' <summary>Client of the 32-bit data service; one instance is one session.</summary>
    Public Class HyDrawCAD80032BitDataServiceClient
        Inherits ClientBase(Of IHyDrawCAD80032BitDataService)
        Implements IHyDrawCAD80032BitDataService

        ''' <summary>
        ''' The only constructor, taking a binding and an address.
        ''' HyDrawDataServiceClientConfigurator.GetConfiguredClient32BitService is the shown way to
        ''' obtain a client.
        ''' </summary>
        Public Sub New(ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            ' ClientBase keeps the binding and address; the channel factory is not opened here, so
            ' behaviors can still be added.
            MyBase.New(binding, remoteAddress)
            ' Must happen before Open or the first call. WCF applies endpoint behaviors only when
            ' the channel factory opens, so a behavior added later would not insert the header.
            Endpoint.Behaviors.Add(New SessionHeaderBehavior())
        End Sub

        Public Sub OpenConnection_HyDrawGenData(ByVal DataPath As String) Implements IHyDrawCAD80032BitDataService.OpenConnection_HyDrawGenData
            ' Channel is ClientBase's proxy to the contract. A faulted or unreachable service
            ' throws here, and ExternalPortData's constructor catches that and shows a message
            ' box.
            Channel.OpenConnection_HyDrawGenData(DataPath)
        End Sub

        Public Sub CloseConnection_HyDrawGenData() Implements IHyDrawCAD80032BitDataService.CloseConnection_HyDrawGenData
            ' Closing the service-side session is a separate call from closing this client object.
            Channel.CloseConnection_HyDrawGenData()
        End Sub

        Public Function GetApplications() As DataTable Implements IHyDrawCAD80032BitDataService.GetApplications
            ' The DataTable is rebuilt on the client from the serialized reply, so its columns are
            ' whatever the service sent.
            Return Channel.GetApplications()
        End Function

        Public Function GetLibraryDetailsList() As DataTable Implements IHyDrawCAD80032BitDataService.GetLibraryDetailsList
            Return Channel.GetLibraryDetailsList()
        End Function

        Public Function GetLibraryDetail(ByVal LibraryID As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetLibraryDetail
            Return Channel.GetLibraryDetail(LibraryID)
        End Function

        Public Function GetLibraryName(ByVal libraryID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetLibraryName
            Return Channel.GetLibraryName(libraryID)
        End Function

        Public Function GetApplicationList() As String() Implements IHyDrawCAD80032BitDataService.GetApplicationList
            ' A plain string array rather than a DataTable, unlike GetApplications.
            Return Channel.GetApplicationList()
        End Function

        Public Function GetParentLibraryID(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetParentLibraryID
            Return Channel.GetParentLibraryID(libraryName)
        End Function

        Public Function GetLibraryID(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetLibraryID
            Return Channel.GetLibraryID(libraryName)
        End Function

        Public Function GetApplicationID(ByVal application As String) As Integer Implements IHyDrawCAD80032BitDataService.GetApplicationID
            Return Channel.GetApplicationID(application)
        End Function

        Public Function GetApplicationName(ByVal applicationID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetApplicationName
            Return Channel.GetApplicationName(applicationID)
        End Function

        Public Function IsEvalLibrary(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.IsEvalLibrary
            Return Channel.IsEvalLibrary(libraryName)
        End Function

        Public Function GetCategoryIDByInternalName_HydrawData(ByVal InternalName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetCategoryIDByInternalName_HydrawData
            Return Channel.GetCategoryIDByInternalName_HydrawData(InternalName)
        End Function

        Public Function GetDefaultUnitID_ByCategoryID(ByVal UnitCategoryID As Integer, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnitID_ByCategoryID
            ' UnitType passes through unchanged; both the category ID and the unit type go to the
            ' service as plain Integers.
            Return Channel.GetDefaultUnitID_ByCategoryID(UnitCategoryID, UnitType)
        End Function

        Public Function GetDefaultUnit_categoryName(ByVal categoryName As String, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnit_categoryName
            Return Channel.GetDefaultUnit_categoryName(categoryName, UnitType)
        End Function

        Public Function GetDefaultUnit_categoryID(ByVal categoryID As Integer, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnit_categoryID
            Return Channel.GetDefaultUnit_categoryID(categoryID, UnitType)
        End Function

        Public Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean Implements IHyDrawCAD80032BitDataService.SetDefaultUnit
            ' The unit ID arguments are forwarded in the contract's order, imperial before metric.
            Return Channel.SetDefaultUnit(categoryID, ImperialUnitID, MetricUnitID)
        End Function

        Public Function IsUnitCategoryExist_ByCatName(ByVal categoryName As String) As Boolean Implements IHyDrawCAD80032BitDataService.IsUnitCategoryExist_ByCatName
            Return Channel.IsUnitCategoryExist_ByCatName(categoryName)
        End Function

        Public Function IsUnitCategoryExist_ByCatID(ByVal CategoryID As Integer) As Boolean Implements IHyDrawCAD80032BitDataService.IsUnitCategoryExist_ByCatID
            Return Channel.IsUnitCategoryExist_ByCatID(CategoryID)
        End Function

        Public Function GetUnitsCategories() As DataTable Implements IHyDrawCAD80032BitDataService.GetUnitsCategories
            Return Channel.GetUnitsCategories()
        End Function

        Public Function GetUnitDisplayName_ByUnitID(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitDisplayName_ByUnitID
            Return Channel.GetUnitDisplayName_ByUnitID(UnitID)
        End Function

        Public Function GetUnitDisplayName_ByInternalName(ByVal InternalName As String) As String Implements IHyDrawCAD80032BitDataService.GetUnitDisplayName_ByInternalName
            Return Channel.GetUnitDisplayName_ByInternalName(InternalName)
        End Function

        Public Function GetUnitsByCategoryID_HydrawData(ByVal CategoryID As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetUnitsByCategoryID_HydrawData
            Return Channel.GetUnitsByCategoryID_HydrawData(CategoryID)
        End Function

        Public Function GetCurrentDataUnitType_HyDrawGen() As Integer Implements IHyDrawCAD80032BitDataService.GetCurrentDataUnitType_HyDrawGen
            ' Tells callers which unit type the data opened by OpenConnection_HyDrawGenData is in.
            Return Channel.GetCurrentDataUnitType_HyDrawGen()
        End Function

        Public Function GetUnitConversionFactor_HydrawData(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double Implements IHyDrawCAD80032BitDataService.GetUnitConversionFactor_HydrawData
            Return Channel.GetUnitConversionFactor_HydrawData(FromUnitID, ToUnitID)
        End Function

        Public Function GetUnitID_HydrawData(ByVal unitStr As String) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitID_HydrawData
            Return Channel.GetUnitID_HydrawData(unitStr)
        End Function

        Public Function GetUnitInternalName_HydrawData(ByVal unitStr As String) As String Implements IHyDrawCAD80032BitDataService.GetUnitInternalName_HydrawData
            Return Channel.GetUnitInternalName_HydrawData(unitStr)
        End Function

        Public Function GetUnitInternalName_HydrawDataByID(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitInternalName_HydrawDataByID
            Return Channel.GetUnitInternalName_HydrawDataByID(UnitID)
        End Function

        Public Function GetUnitIDByInternalName_HydrawDataByInternalName(ByVal InternalName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitIDByInternalName_HydrawDataByInternalName
            Return Channel.GetUnitIDByInternalName_HydrawDataByInternalName(InternalName)
        End Function

        Public Function GetUnitPrecision_HydrawData(ByVal UnitID As Integer) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitPrecision_HydrawData
            Return Channel.GetUnitPrecision_HydrawData(UnitID)
        End Function

        Public Function GetUnitCatIDByUnitID(ByVal UnitID As Integer) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitCatIDByUnitID
            Return Channel.GetUnitCatIDByUnitID(UnitID)
        End Function

        Public Function GetAllUnits_HydrawData() As DataTable Implements IHyDrawCAD80032BitDataService.GetAllUnits_HydrawData
            Return Channel.GetAllUnits_HydrawData()
        End Function

        Public Function GetUnitCatInternalNameByUnitID_HydrawData(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitCatInternalNameByUnitID_HydrawData
            Return Channel.GetUnitCatInternalNameByUnitID_HydrawData(UnitID)
        End Function

        Public Function GetPortType_PortData() As DataTable Implements IHyDrawCAD80032BitDataService.GetPortType_PortData
            ' ExternalPortData's GetPortType uses this when the service is in use and returns
            ' Nothing from its wrapper if it throws.
            Return Channel.GetPortType_PortData()
        End Function

        Public Function GetPortSizeData_PortData(ByVal PressureLine As Boolean, ByVal PortType As String, ByVal Pressure As String, ByVal Flow As Double, ByVal UnitType As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetPortSizeData_PortData
            ' The five arguments are forwarded in the contract's order; any filtering and ordering
            ' of the port sizes happens on the service side.
            Return Channel.GetPortSizeData_PortData(PressureLine, PortType, Pressure, Flow, UnitType)
        End Function

        Public Function GetPropertyUnits_PortData(ByVal PropertyName As String, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetPropertyUnits_PortData
            ' ExternalPortData turns an exception from this call into an empty string.
            Return Channel.GetPropertyUnits_PortData(PropertyName, UnitType)
        End Function

        Public Function GetPropertyUnitCategoryID_PortData(ByVal PropertyName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetPropertyUnitCategoryID_PortData
            ' The last operation of the contract, and like the others a direct forward to the
            ' channel with no local handling.
            Return Channel.GetPropertyUnitCategoryID_PortData(PropertyName)
        End Function
    End Class
End Namespace
