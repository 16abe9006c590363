''' <summary>
''' The port library for the external port dialog: port types, port sizes with their ratings, and
''' the unit and unit category of each rated property. Like HyDrawGenData it answers through the
''' data service when MDataInterface.UseWCFService is set when it is created, otherwise through
''' the local HyDrawDataManagerForApp.PortLibrary over CUtility.DataPath.
''' </summary>
Public Class ExternalPortData
    Implements IDisposable

    Private oPortLibrary As HyDrawDataManagerForApp.PortLibrary
    Private oClient As HyDraw32BitDataService.HyDrawCAD80032BitDataServiceClient
    Private oResManager As New VestLocalization.ResManager

    Public Sub New()
        Dim Util As New HyDrawCAD2020_Utility.CUtility()
        If MDataInterface.UseWCFService Then
            oClient = HyDrawDataServiceClientConfigurator.GetConfiguredClient32BitService()
            Try
                oClient.Open()
                oClient.OpenConnection_HyDrawGenData(Util.DataPath)
            Catch ex As Exception
                MsgBox(oResManager.GetString("ErrorInConnectingToWindowsServiceHyDraw32BitDataServicePleaseRestartService") & " " & ex.Message, MsgBoxStyle.OkOnly, "HyDraw GenData")
            End Try
        Else
            oPortLibrary = New HyDrawDataManagerForApp.PortLibrary(Util.DataPath)
        End If
    End Sub

    ''' <summary>The port types, the type name in column 0; Nothing after a service error.</summary>
    Public Function GetPortType() As DataTable
        If oClient Is Nothing Then Return oPortLibrary.GetPortType()
        Try
            Return oClient.GetPortType_PortData()
        Catch ex As Exception
            MsgBox(oResManager.GetString("Error") & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sizes of a port type for the unit type: PortSizeID, PortSize, Description, RatedPressure,
    ''' PressureLineMaxFlow, ReturnLineMaxFlow, CavityName, Mounting, NominalID, WithOring and
    ''' WithThroughBoltHoles; only sizes rated for Pressure (when given) and carrying Flow (when
    ''' above 0) on the chosen line, ordered by that line's maximum flow. Nothing after a service error.
    ''' </summary>
    Public Function GetPortSizeData(ByVal PressureLine As Boolean, ByVal PortType As String, ByVal Pressure As String, ByVal Flow As Double, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As DataTable
        If oClient Is Nothing Then Return oPortLibrary.GetPortSizeData(PressureLine, PortType, Pressure, Flow, UnitType)
        Try
            Return oClient.GetPortSizeData_PortData(PressureLine, PortType, Pressure, Flow, UnitType)
        Catch ex As Exception
            MsgBox(oResManager.GetString("Error") & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>Unit string of a rated property for the unit type; empty after a service error.</summary>
    Public Function GetPropertyUnits(ByVal PropertyName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        If oClient Is Nothing Then Return oPortLibrary.GetPropertyUnits(PropertyName, UnitType)
        Try
            Return oClient.GetPropertyUnits_PortData(PropertyName, UnitType)
        Catch ex As Exception
            MsgBox(oResManager.GetString("Error") & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>Unit category ID of a rated property; 0 after a service error.</summary>
    Public Function GetPropertyUnitCategoryID(ByVal PropertyName As String) As Integer
        If oClient Is Nothing Then Return oPortLibrary.GetPropertyUnitCategoryID(PropertyName)
        Try
            Return oClient.GetPropertyUnitCategoryID_PortData(PropertyName)
        Catch ex As Exception
            MsgBox(oResManager.GetString("Error") & ex.Message)
            Return 0
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If oClient IsNot Nothing Then
            Try
                oClient.CloseConnection_HyDrawGenData()
                oClient.Close()
            Catch ex As Exception
                oClient.Abort()
            End Try
            oClient = Nothing
        End If
        If oPortLibrary IsNot Nothing Then
            oPortLibrary.Dispose()
            oPortLibrary = Nothing
        End If
    End Sub
End Class
