' Stand-in for the 32-bit data service (a Windows service) that HyDrawGenData and ExternalPortData
' use in service mode: it answers the contract IHyDrawCAD80032BitDataService through
' HyDrawDataManagerForApp, keeping one data session per OpenConnection_HyDrawGenData.
Imports HyDrawCAD_DataInterface.HyDraw32BitDataService

''' <summary>
''' The service: each client sends its session ID in the SessionHeader SOAP header;
''' OpenConnection_HyDrawGenData opens the data folder for that session, every other call is
''' answered from it, CloseConnection_HyDrawGenData ends it.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single, IncludeExceptionDetailInFaults:=True)>
Public Class HyDrawDataService
    Implements IHyDrawCAD80032BitDataService

    Private Class Session
        Implements IDisposable

        Public ReadOnly DataPath As String
        Public ReadOnly Units As HyDrawDataManagerForApp.HyDrawGenData
        Private oPorts As HyDrawDataManagerForApp.PortLibrary

        Public Sub New(ByVal DataPath As String)
            Me.DataPath = DataPath
            Units = New HyDrawDataManagerForApp.HyDrawGenData(DataPath, Nothing)
        End Sub

        ''' <summary>The port library, opened on first use.</summary>
        Public ReadOnly Property Ports As HyDrawDataManagerForApp.PortLibrary
            Get
                If oPorts Is Nothing Then oPorts = New HyDrawDataManagerForApp.PortLibrary(DataPath)
                Return oPorts
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Units.Dispose()
            If oPorts IsNot Nothing Then oPorts.Dispose()
        End Sub
    End Class

    Private ReadOnly Sessions As New Dictionary(Of String, Session)

    ''' <summary>Number of open sessions.</summary>
    Public ReadOnly Property SessionCount As Integer
        Get
            Return Sessions.Count
        End Get
    End Property

    Private Shared Function SessionID() As String
        Dim headers As Channels.MessageHeaders = OperationContext.Current.IncomingMessageHeaders
        Dim index As Integer = headers.FindHeader(SessionHeader.Name, SessionHeader.Namespace)
        If index < 0 Then Throw New FaultException("The request carries no " & SessionHeader.Name & " header.")
        Return headers.GetHeader(Of String)(index)
    End Function

    Private Function Current() As Session
        Dim oSession As Session = Nothing
        If Not Sessions.TryGetValue(SessionID(), oSession) Then Throw New FaultException("No open connection: call OpenConnection_HyDrawGenData first.")
        Return oSession
    End Function

    Public Sub OpenConnection_HyDrawGenData(ByVal DataPath As String) Implements IHyDrawCAD80032BitDataService.OpenConnection_HyDrawGenData
        Dim id As String = SessionID()
        Dim oSession As New Session(DataPath)
        Dim previous As Session = Nothing
        If Sessions.TryGetValue(id, previous) Then previous.Dispose()
        Sessions(id) = oSession
    End Sub

    Public Sub CloseConnection_HyDrawGenData() Implements IHyDrawCAD80032BitDataService.CloseConnection_HyDrawGenData
        Dim id As String = SessionID()
        Dim oSession As Session = Nothing
        If Sessions.TryGetValue(id, oSession) Then
            oSession.Dispose()
            Sessions.Remove(id)
        End If
    End Sub

    Public Function GetApplications() As DataTable Implements IHyDrawCAD80032BitDataService.GetApplications
        Return Current().Units.GetApplications()
    End Function

    Public Function GetLibraryDetailsList() As DataTable Implements IHyDrawCAD80032BitDataService.GetLibraryDetailsList
        Return Current().Units.GetLibraryDetailsList()
    End Function

    Public Function GetLibraryDetail(ByVal LibraryID As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetLibraryDetail
        Return Current().Units.GetLibraryDetail(LibraryID)
    End Function

    Public Function GetLibraryName(ByVal libraryID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetLibraryName
        Return Current().Units.GetLibraryName(libraryID)
    End Function

    Public Function GetApplicationList() As String() Implements IHyDrawCAD80032BitDataService.GetApplicationList
        Return Current().Units.GetApplicationList()
    End Function

    Public Function GetParentLibraryID(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetParentLibraryID
        Return Current().Units.GetParentLibraryID(libraryName)
    End Function

    Public Function GetLibraryID(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetLibraryID
        Return Current().Units.GetLibraryID(libraryName)
    End Function

    Public Function GetApplicationID(ByVal application As String) As Integer Implements IHyDrawCAD80032BitDataService.GetApplicationID
        Return Current().Units.GetApplicationID(application)
    End Function

    Public Function GetApplicationName(ByVal applicationID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetApplicationName
        Return Current().Units.GetApplicationName(applicationID)
    End Function

    Public Function IsEvalLibrary(ByVal libraryName As String) As Integer Implements IHyDrawCAD80032BitDataService.IsEvalLibrary
        Return Current().Units.IsEvalLibrary(libraryName)
    End Function

    Public Function GetCategoryIDByInternalName_HydrawData(ByVal InternalName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetCategoryIDByInternalName_HydrawData
        Return Current().Units.GetUnitCategoryIDByInterName(InternalName)
    End Function

    Public Function GetDefaultUnitID_ByCategoryID(ByVal UnitCategoryID As Integer, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnitID_ByCategoryID
        Return Current().Units.GetDefaultUnitID(UnitCategoryID, UnitType)
    End Function

    Public Function GetDefaultUnit_categoryName(ByVal categoryName As String, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnit_categoryName
        Return Current().Units.GetDefaultUnit(categoryName, UnitType)
    End Function

    Public Function GetDefaultUnit_categoryID(ByVal categoryID As Integer, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetDefaultUnit_categoryID
        Return Current().Units.GetDefaultUnit(categoryID, UnitType)
    End Function

    Public Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean Implements IHyDrawCAD80032BitDataService.SetDefaultUnit
        Return Current().Units.SetDefaultUnit(categoryID, ImperialUnitID, MetricUnitID)
    End Function

    Public Function IsUnitCategoryExist_ByCatName(ByVal categoryName As String) As Boolean Implements IHyDrawCAD80032BitDataService.IsUnitCategoryExist_ByCatName
        Return Current().Units.isUnitCategoryExists(categoryName)
    End Function

    Public Function IsUnitCategoryExist_ByCatID(ByVal CategoryID As Integer) As Boolean Implements IHyDrawCAD80032BitDataService.IsUnitCategoryExist_ByCatID
        Return Current().Units.isUnitCategoryExists(CategoryID)
    End Function

    Public Function GetUnitsCategories() As DataTable Implements IHyDrawCAD80032BitDataService.GetUnitsCategories
        Return Current().Units.GetUnitCategories()
    End Function

    Public Function GetUnitDisplayName_ByUnitID(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitDisplayName_ByUnitID
        Return Current().Units.GetUnitStr(UnitID)
    End Function

    Public Function GetUnitDisplayName_ByInternalName(ByVal InternalName As String) As String Implements IHyDrawCAD80032BitDataService.GetUnitDisplayName_ByInternalName
        Return Current().Units.GetUnitDisplayName(InternalName)
    End Function

    Public Function GetUnitsByCategoryID_HydrawData(ByVal CategoryID As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetUnitsByCategoryID_HydrawData
        Return Current().Units.GetUnitsByCategoryID(CategoryID)
    End Function

    Public Function GetCurrentDataUnitType_HyDrawGen() As Integer Implements IHyDrawCAD80032BitDataService.GetCurrentDataUnitType_HyDrawGen
        Return Current().Units.GetCurrentDataUnitType()
    End Function

    Public Function GetUnitConversionFactor_HydrawData(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double Implements IHyDrawCAD80032BitDataService.GetUnitConversionFactor_HydrawData
        Return Current().Units.GetUnitConversionFactor(FromUnitID, ToUnitID)
    End Function

    Public Function GetUnitID_HydrawData(ByVal unitStr As String) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitID_HydrawData
        Return Current().Units.GetUnitID(unitStr)
    End Function

    Public Function GetUnitInternalName_HydrawData(ByVal unitStr As String) As String Implements IHyDrawCAD80032BitDataService.GetUnitInternalName_HydrawData
        Return Current().Units.GetUnitInternalName(unitStr)
    End Function

    Public Function GetUnitInternalName_HydrawDataByID(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitInternalName_HydrawDataByID
        Return Current().Units.GetUnitInternalName(UnitID)
    End Function

    Public Function GetUnitIDByInternalName_HydrawDataByInternalName(ByVal InternalName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitIDByInternalName_HydrawDataByInternalName
        Return Current().Units.GetUnitIDByInternalName(InternalName)
    End Function

    Public Function GetUnitPrecision_HydrawData(ByVal UnitID As Integer) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitPrecision_HydrawData
        Return Current().Units.GetUnitPrecision(UnitID)
    End Function

    Public Function GetUnitCatIDByUnitID(ByVal UnitID As Integer) As Integer Implements IHyDrawCAD80032BitDataService.GetUnitCatIDByUnitID
        Return Current().Units.GetUnitCatIDByUnitID(UnitID)
    End Function

    Public Function GetAllUnits_HydrawData() As DataTable Implements IHyDrawCAD80032BitDataService.GetAllUnits_HydrawData
        Return Current().Units.GetAllPreviousUnits()
    End Function

    Public Function GetUnitCatInternalNameByUnitID_HydrawData(ByVal UnitID As Integer) As String Implements IHyDrawCAD80032BitDataService.GetUnitCatInternalNameByUnitID_HydrawData
        Return Current().Units.GetUnitCatInternalNameByUnitID(UnitID)
    End Function

    Public Function GetPortType_PortData() As DataTable Implements IHyDrawCAD80032BitDataService.GetPortType_PortData
        Return Current().Ports.GetPortType()
    End Function

    Public Function GetPortSizeData_PortData(ByVal PressureLine As Boolean, ByVal PortType As String, ByVal Pressure As String, ByVal Flow As Double, ByVal UnitType As Integer) As DataTable Implements IHyDrawCAD80032BitDataService.GetPortSizeData_PortData
        Return Current().Ports.GetPortSizeData(PressureLine, PortType, Pressure, Flow, UnitType)
    End Function

    Public Function GetPropertyUnits_PortData(ByVal PropertyName As String, ByVal UnitType As Integer) As String Implements IHyDrawCAD80032BitDataService.GetPropertyUnits_PortData
        Return Current().Ports.GetPropertyUnits(PropertyName, UnitType)
    End Function

    Public Function GetPropertyUnitCategoryID_PortData(ByVal PropertyName As String) As Integer Implements IHyDrawCAD80032BitDataService.GetPropertyUnitCategoryID_PortData
        Return Current().Ports.GetPropertyUnitCategoryID(PropertyName)
    End Function
End Class
