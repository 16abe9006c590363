Imports System.ServiceModel
''' <summary>
''' Each request goes either to the 32-bit WCF service client or to the in-process HyDrawGenData
''' manager, chosen by MDataInterface.UseWCFService each time a member runs. On top of those lookups
''' the class converts values between units and rounds them for display. Only one of the two back
''' ends is ever created, so members that use one back end directly work only in that mode.
''' </summary>
Public Class HyDrawGenData
    Implements IDisposable
    ''' <summary>
    ''' Local data manager; the constructor creates it only when UseWCFService is False, otherwise
    ''' it stays Nothing.
    ''' </summary>
    Private oHyDrawData As HyDrawDataManagerForApp.HyDrawGenData
    ''' <summary>
    ''' Set by Dispose(True) so that a second call does no work.
    ''' </summary>
    Private disposed As Boolean = False
    ''' <summary>
    ''' Supplies the localized text for every error message box in this class.
    ''' </summary>
    Private oResManager As VestLocalization.ResManager = New VestLocalization.ResManager
    ''' <summary>
    ''' Service proxy; the constructor creates it only when UseWCFService is True, and
    ''' returnClientHyDraw32BitDataService may replace it with a new instance at any call.
    ''' </summary>
    Private clientHyDraw32BitDataService As HyDraw32BitDataService.HyDrawCAD80032BitDataServiceClient
#Region "Dispose"
    ''' <summary>
    ''' Standard disposable pattern: the service session and proxy are released only on an explicit
    ''' Dispose, while the local manager is released on every call that finds it still set.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Me.disposed Then
            Exit Sub
        End If
        If disposing Then
            ' The service-side session opened by OpenConnection_HyDrawGenData is ended first, and
            ' any error from that call is swallowed so the proxy still gets closed.
            If MDataInterface.UseWCFService Then
                If Not clientHyDraw32BitDataService Is Nothing Then
                    Try
                        clientHyDraw32BitDataService.CloseConnection_HyDrawGenData()
                    Catch ex As Exception
                    Finally
                        ' Close is attempted only in the Created or Opened state, because WCF
                        ' throws when Close is called on a faulted or already closed channel; in
                        ' other states the proxy is just dropped.
                        If clientHyDraw32BitDataService.State = CommunicationState.Created Or clientHyDraw32BitDataService.State = CommunicationState.Opened Then
                            clientHyDraw32BitDataService.Close()
                        End If
                    End Try
                End If
            End If
            clientHyDraw32BitDataService = Nothing
            Me.disposed = True
        End If
        ' Runs whether or not disposing is True, and clearing the field keeps a repeat call from
        ' disposing the manager twice.
        If Not oHyDrawData Is Nothing Then
            oHyDrawData.Dispose()
            oHyDrawData = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Takes a message and returns without doing anything.
    ''' </summary>
    Public Shared Sub Log(ByVal str As String)

    End Sub
#End Region
#Region "New"
    ''' <summary>
    ''' Picks the back end once, at construction: in service mode the proxy is opened and a session
    ''' is started for the data path taken from CUtility, otherwise the local manager is built over
    ''' the same path.
    ''' </summary>
    Public Sub New()
        Dim Util = New HyDrawCAD2020_Utility.CUtility()


        If MDataInterface.UseWCFService Then
            clientHyDraw32BitDataService = HyDrawCAD_DataInterface.HyDrawDataServiceClientConfigurator.GetConfiguredClient32BitService()
            ' A failed open only shows a message box, so the object is still constructed; later
            ' calls go through returnClientHyDraw32BitDataService, which rebuilds the proxy.
            Try
                clientHyDraw32BitDataService.Open()
                clientHyDraw32BitDataService.OpenConnection_HyDrawGenData(Util.DataPath.ToString)
            Catch ex As Exception
                ' Exceptions are matched by type name, so protocol and endpoint-not-found
                ' failures, meaning the service cannot be reached, get the restart-the-service
                ' message, and every other failure shows its own text.
                If ex.GetType.Name = "ProtocolException" Or ex.GetType.Name = "EndpointNotFoundException" Then
                    MsgBox(oResManager.GetString("ErrorInConnectingToWindowsServiceHyDraw32BitDataServicePleaseRestartService"), MsgBoxStyle.OkOnly, "HyDraw GenData")
                Else
                    MsgBox(oResManager.GetString("Error") & ex.Message)
                End If
            End Try
        Else
            oHyDrawData = New HyDrawDataManagerForApp.HyDrawGenData(Util.DataPath, Util)
        End If

        Util = Nothing

    End Sub
    ''' <summary>
    ''' Every service call uses this method to get a usable proxy. An Opened proxy is returned as it
    ''' is, and a Created proxy is opened, gets its session and is returned. A Faulted proxy is
    ''' aborted and a Closed proxy dropped, and both then fall through to a rebuild. Any other
    ''' state, a missing proxy or an exception also ends in the rebuild.
    ''' </summary>
    Public Function returnClientHyDraw32BitDataService() As HyDraw32BitDataService.HyDrawCAD80032BitDataServiceClient
        Try


            If Not clientHyDraw32BitDataService Is Nothing Then
                If clientHyDraw32BitDataService.State = CommunicationState.Opened Then

                    Return clientHyDraw32BitDataService
                ElseIf clientHyDraw32BitDataService.State = CommunicationState.Created Then
                    ' Opening the channel is not enough; the service-side session for the data
                    ' path must be started before any data call.
                    clientHyDraw32BitDataService.Open()
                    Dim util = New HyDrawCAD2020_Utility.CUtility
                    clientHyDraw32BitDataService.OpenConnection_HyDrawGenData(util.DataPath.ToString)
                    util = Nothing
                    Return clientHyDraw32BitDataService
                ElseIf clientHyDraw32BitDataService.State = CommunicationState.Faulted Then
                    ' Abort rather than Close, because a faulted channel cannot be closed cleanly.
                    clientHyDraw32BitDataService.Abort()
                ElseIf clientHyDraw32BitDataService.State = CommunicationState.Closed Then
                    clientHyDraw32BitDataService = Nothing
                End If
            End If
        Catch ex As Exception
            MsgBox(oResManager.GetString("Error") & ex.Message)
        End Try
        ' Rebuild path: a new proxy is made from the configurator, opened and given a session for
        ' the current data path.
        clientHyDraw32BitDataService = Nothing
        clientHyDraw32BitDataService = HyDrawCAD_DataInterface.HyDrawDataServiceClientConfigurator.GetConfiguredClient32BitService()
        Try
            clientHyDraw32BitDataService.Open()
            Dim util = New HyDrawCAD2020_Utility.CUtility()
            clientHyDraw32BitDataService.OpenConnection_HyDrawGenData(util.DataPath.ToString)
            util = Nothing
        Catch ex As Exception
            If ex.GetType.Name = "ProtocolException" Or ex.GetType.Name = "EndpointNotFoundException" Then
                MsgBox(oResManager.GetString("ErrorInConnectingToWindowsServiceHyDraw32BitDataServicePleaseRestartService"), MsgBoxStyle.OkOnly, oResManager.GetString("HyDawGenData"))
            Else
                MsgBox(oResManager.GetString("Error") & ex.Message)
            End If
        End Try
        Return clientHyDraw32BitDataService
    End Function
#End Region

#Region "Interface Functions"

#Region " GetApplications "
    ''' <summary>
    ''' Public entry of the dispose pattern; suppressing finalization is harmless here because the
    ''' class defines no finalizer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Like the lookups below: in service mode, errors show a message and a fallback value is
    ''' returned, while in local mode errors from the manager reach the caller.
    ''' </summary>
    Public Function GetApplications() As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetApplications
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetApplications
        End If
    End Function
#End Region

#Region " GetLibraryDetailsList "
    ''' <summary>
    ''' Returns Nothing after a service error, so callers must check for Nothing before reading
    ''' rows.
    ''' </summary>
    Public Function GetLibraryDetailsList() As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetLibraryDetailsList
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetLibraryDetailsList
        End If
    End Function
#End Region

#Region " GetLibraryDetail "
    ''' <summary>
    ''' Service errors give Nothing, not an empty table.
    ''' </summary>
    Public Function GetLibraryDetail(ByVal LibraryID As Integer) As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetLibraryDetail(LibraryID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetLibraryDetail(LibraryID)
        End If
    End Function
#End Region

#Region " GetLibraryName "
    ''' <summary>
    ''' Service errors give an empty string.
    ''' </summary>
    Public Function GetLibraryName(ByVal libraryID As Integer) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetLibraryName(libraryID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return String.Empty
            End Try
        Else
            Return oHyDrawData.GetLibraryName(libraryID)
        End If
    End Function
#End Region

#Region " GetApplicationList "
    ''' <summary>
    ''' Service errors give Nothing rather than an empty array.
    ''' </summary>
    Public Function GetApplicationList() As String()
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetApplicationList
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetApplicationList
        End If
    End Function
#End Region

#Region " GetParentLibraryID "
    ''' <summary>
    ''' Returns 0 after a service error.
    ''' </summary>
    Public Function GetParentLibraryID(ByVal libraryName As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetParentLibraryID(libraryName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetParentLibraryID(libraryName)
        End If
    End Function

#End Region

#Region " GetLibraryID "
    ''' <summary>
    ''' Returns 0 after a service error.
    ''' </summary>
    Public Function GetLibraryID(ByVal libraryName As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetLibraryID(libraryName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetLibraryID(libraryName)
        End If
    End Function
#End Region

#Region " GetApplicationID "
    ''' <summary>
    ''' Returns 0 after a service error.
    ''' </summary>
    Public Function GetApplicationID(ByVal application As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetApplicationID(application)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetApplicationID(application)
        End If
    End Function
#End Region

#Region " GetApplicationName "
    ''' <summary>
    ''' Returns an empty string after a service error.
    ''' </summary>
    Public Function GetApplicationName(ByVal applicationID As Integer) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetApplicationName(applicationID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return String.Empty
            End Try
        Else
            Return oHyDrawData.GetApplicationName(applicationID)
        End If
    End Function
#End Region

#Region " IsEvalLibrary "
    ''' <summary>
    ''' Returns an Integer rather than a Boolean; 0 comes back after a service error.
    ''' </summary>
    Public Function IsEvalLibrary(ByVal libraryName As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.IsEvalLibrary(libraryName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.IsEvalLibrary(libraryName)
        End If
    End Function
#End Region
#Region "GetCategoryIDByInternalName"
    ''' <summary>
    ''' The two back ends use different method names for the same lookup,
    ''' GetCategoryIDByInternalName_HydrawData on the service and GetUnitCategoryIDByInterName
    ''' locally.
    ''' </summary>
    Public Function GetCategoryIDByInternalName(ByVal Internalname As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetCategoryIDByInternalName_HydrawData(Internalname)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetUnitCategoryIDByInterName(Internalname)
        End If
    End Function
#End Region
#Region "GetConvertedValue From UnitID property string to Property String"
    ''' <summary>
    ''' Overload keyed by unit strings: each string is resolved to a unit ID through GetUnitID and
    ''' the work is passed to the ID-based overload. Empty input returns an empty string without any
    ''' lookup. A name that fails to resolve under the service becomes ID 0.
    ''' </summary>
    Public Function GetConvertedValue(ByVal oValue As String, ByVal FromProp As String, ByVal ToProp As String) As String

        If oValue = "" Then
            Return String.Empty
        Else
            Dim tmpFromUnitID As Integer = GetUnitID(FromProp)
            Dim tmpToUnitID As Integer = GetUnitID(ToProp)
            Return GetConvertedValue(oValue, tmpFromUnitID, tmpToUnitID)
        End If
    End Function

#End Region

#Region "GetConvertedValue"
    ''' <summary>
    ''' Converts between two unit IDs and rounds the result for display. The result is first rounded
    ''' to the target unit's precision, then rounded again by magnitude band. Temperature needs an
    ''' offset, so it uses fixed formulas chosen by unit internal name, and every other category
    ''' multiplies by a stored factor. Any exception, such as text that will not parse, is swallowed
    ''' and gives an empty string.
    ''' </summary>
    Public Function GetConvertedValue(ByVal oValue As String, ByVal FromPropId As Integer, ByVal ToPropID As Integer) As String
        Try
            If Not oValue = "" Then
                Dim precision As Integer = GetUnitPrecision(ToPropID)
                Dim ConversnFactor As Double
                Dim ConvertedValue As Double
                Dim tmpFromUnitCatInternalName As String = GetUnitCatInternalName(FromPropId)
                ' Category and unit internal names are compared exactly, case included, so only
                ' these spellings select a temperature formula.
                If tmpFromUnitCatInternalName = "Temperature" Then
                    Dim FormUnitInternalName As String = GetUnitInternalName(FromPropId)
                    Dim ToUnitInternalName As String = GetUnitInternalName(ToPropID)
                    If FormUnitInternalName = ToUnitInternalName Then
                        ConvertedValue = Math.Round(CDbl(oValue), precision)
                    ElseIf FormUnitInternalName = "degreecelsius" Then
                        If ToUnitInternalName = "degreefahrenheit" Then
                            ' Example: 100 degreecelsius gives 100 * 1.8 + 32 = 212
                            ' degreefahrenheit.
                            ConvertedValue = CDbl(oValue) * 1.8 + 32
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        ElseIf ToUnitInternalName = "kelvin" Then
                            ConvertedValue = CDbl(oValue) + 273.15
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        End If

                    ElseIf FormUnitInternalName = "degreefahrenheit" Then
                        If ToUnitInternalName = "degreecelsius" Then
                            ' Example: 212 degreefahrenheit gives (212 - 32) / 1.8 = 100
                            ' degreecelsius.
                            ConvertedValue = (CDbl(oValue) - 32) / 1.8
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        ElseIf ToUnitInternalName = "kelvin" Then
                            ' Example: 32 degreefahrenheit gives (32 - 32) / 1.8 + 273.15 = 273.15
                            ' kelvin.
                            ConvertedValue = ((CDbl(oValue) - 32) / 1.8) + 273.15
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        End If
                    ElseIf FormUnitInternalName = "kelvin" Then
                        If ToUnitInternalName = "degreecelsius" Then
                            ConvertedValue = (CDbl(oValue) - 273.15)
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        ElseIf ToUnitInternalName = "degreefahrenheit" Then
                            ' Example: 273.15 kelvin gives 0 * 1.8 + 32 = 32 degreefahrenheit.
                            ConvertedValue = ((CDbl(oValue) - 273.15) * 1.8) + 32
                            ConvertedValue = Math.Round(ConvertedValue, precision)
                        End If
                    End If

                Else
                    ' Commas are changed to dots before CDbl only on this factor path; the
                    ' temperature formulas parse oValue exactly as passed in.
                    oValue = oValue.Replace(",", ".")
                    ConversnFactor = GetUnitConversionFactor(FromPropId, ToPropID)
                    ' Example: "2,5" becomes "2.5"; with a factor of 25.4 this gives 63.5, which
                    ' is then rounded to the target precision.
                    ConvertedValue = Math.Round((CDbl(oValue) * ConversnFactor), precision)
                End If

                ' Display rounding by magnitude: 0 decimals from 100 up, 1 from 10, 2 from 1, and
                ' 3 below 1, negatives included. Math.Round rounds halves to even, so 100.5 gives
                ' 100 and 63.45 gives 63.4. The Double is returned through implicit conversion to
                ' String.
                If ConvertedValue >= 100 Then
                    Return Math.Round(ConvertedValue, 0)
                ElseIf (ConvertedValue >= 10 And ConvertedValue < 100) Then
                    Return Math.Round(ConvertedValue, 1)
                ElseIf (ConvertedValue >= 1 And ConvertedValue < 10) Then
                    Return Math.Round(ConvertedValue, 2)
                ElseIf ConvertedValue < 1 Then
                    Return Math.Round(ConvertedValue, 3)
                End If

            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
#End Region

#Region "GetConvertedValueFromDBUnit"
    ''' <summary>
    ''' Converts a value stored in the database unit of a category, which is the category's current
    ''' default unit, into the unit named by PropInternalName. When both IDs match, the text is
    ''' returned as given, without parsing or rounding.
    ''' </summary>
    Public Function GetConvertedValueFromDBUnit(ByVal oValue As String, ByVal PropInternalName As String, ByVal UnitCategoryID As Integer) As String
        If Not oValue = "" Then
            ' This is the Integer overload, which picks the imperial or metric column from the
            ' category's CurrentUnitType.
            Dim tmpFromDBUnitID As Integer = GetDefaultUnitID(UnitCategoryID)
            Dim tmpToUnitID As Integer = GetUnitIDByInternalName(PropInternalName)
            If tmpFromDBUnitID <> tmpToUnitID Then
                Return GetConvertedValue(oValue, tmpFromDBUnitID, tmpToUnitID)
            Else
                Return oValue
            End If
        End If

    End Function
#End Region

#Region "GetConvertedValueToDBUnit"
    ''' <summary>
    ''' Reverse of GetConvertedValueFromDBUnit: the property's unit becomes the source and the
    ''' category's default unit the target, so for example a display value in one unit is stored in
    ''' the database unit.
    ''' </summary>
    Public Function GetConvertedValueToDBUnit(ByVal oValue As String, ByVal PropInternalName As String, ByVal UnitCategoryID As Integer) As String
        If Not oValue = "" Then
            Dim tmpFromDBUnitID As Integer = GetDefaultUnitID(UnitCategoryID)
            Dim tmpToUnitID As Integer = GetUnitIDByInternalName(PropInternalName)
            If tmpToUnitID <> tmpFromDBUnitID Then
                Return GetConvertedValue(oValue, tmpToUnitID, tmpFromDBUnitID)
            Else
                Return oValue
            End If
        End If

    End Function
#End Region

#Region " GetConvertedValueForPipeNTube "
    ''' <summary>
    ''' Same factor-and-band conversion as the non-temperature path of GetConvertedValue, without
    ''' the temperature check, so a stored factor is always used. It also swallows exceptions and
    ''' gives an empty string for them.
    ''' </summary>
    Public Function GetConvertedValueForPipeNTube(ByVal oValue As String, ByVal FromPropId As Integer, ByVal ToPropID As Integer) As String
        Try
            If Not oValue = "" Then
                Dim precision As Integer = GetUnitPrecision(ToPropID)
                Dim ConversnFactor As Double
                Dim ConvertedValue As Double
                oValue = oValue.Replace(",", ".")
                ' The factor comes from GetUnitConversionFactor, which returns 0 after a service
                ' error, so the converted value is then 0.
                ConversnFactor = GetUnitConversionFactor(FromPropId, ToPropID)
                ConvertedValue = Math.Round((CDbl(oValue) * ConversnFactor), precision)
                ' Same display bands as GetConvertedValue: 0, 1, 2 or 3 decimals from 100, 10, 1
                ' and below 1, for example 0.12345 gives 0.123.
                If ConvertedValue >= 100 Then
                    Return Math.Round(ConvertedValue, 0)
                ElseIf (ConvertedValue >= 10 And ConvertedValue < 100) Then
                    Return Math.Round(ConvertedValue, 1)
                ElseIf (ConvertedValue >= 1 And ConvertedValue < 10) Then
                    Return Math.Round(ConvertedValue, 2)
                ElseIf ConvertedValue < 1 Then
                    Return Math.Round(ConvertedValue, 3)
                End If

            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
#End Region

#Region " GetDefaultUnitID "
    ''' <summary>
    ''' Returns the default unit ID as a String for the given unit type, while
    ''' GetDefaultUnitID(Integer) returns an Integer and chooses the unit type from the stored
    ''' category row itself.
    ''' </summary>
    Public Function GetDefaultUnitID(ByVal UnitCategoryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetDefaultUnitID_ByCategoryID(UnitCategoryID, UnitType)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return String.Empty
            End Try
        Else
            Return oHyDrawData.GetDefaultUnitID(UnitCategoryID, UnitType)
        End If
    End Function
#End Region

#Region " GetDefaultUnit "
    ''' <summary>
    ''' Looks up by category name; the Integer overload below looks up by category ID, and both
    ''' return an empty string after a service error.
    ''' </summary>
    Public Function GetDefaultUnit(ByVal categoryName As String, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetDefaultUnit_categoryName(categoryName, UnitType)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return String.Empty
            End Try
        Else
            Return oHyDrawData.GetDefaultUnit(categoryName, UnitType)
        End If
    End Function
#End Region

#Region " SetDefaultUnit "
    ''' <summary>
    ''' Stores both the imperial and the metric default for a category in one call, and returns
    ''' False after a service error.
    ''' </summary>
    Public Function SetDefaultUnit(ByVal categoryID As Integer, ByVal ImperialUnitID As Integer, ByVal MetricUnitID As Integer) As Boolean
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.SetDefaultUnit(categoryID, ImperialUnitID, MetricUnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return False
            End Try
        Else
            Return oHyDrawData.SetDefaultUnit(categoryID, ImperialUnitID, MetricUnitID)
        End If
    End Function
#End Region

#Region " IsUnitCategoryExist "
    ''' <summary>
    ''' Overloaded by name and by ID; the service uses separate method names for the two, and the
    ''' local manager uses isUnitCategoryExists for both.
    ''' </summary>
    Public Function IsUnitCategoryExist(ByVal categoryName As String) As Boolean
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.IsUnitCategoryExist_ByCatName(categoryName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return False
            End Try
        Else
            Return oHyDrawData.isUnitCategoryExists(categoryName)
        End If
    End Function
    ''' <summary>
    ''' Same check as above, keyed by category ID; returns False after a service error.
    ''' </summary>
    Public Function IsUnitCategoryExist(ByVal CategoryID As Integer) As Boolean
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.IsUnitCategoryExist_ByCatID(CategoryID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return False
            End Try
        Else
            Return oHyDrawData.isUnitCategoryExists(CategoryID)
        End If
    End Function
#End Region
#Region " GetUnitDisplayName "

    ''' <summary>
    ''' The local path answers through GetUnitStr, so the display name and the unit string GetUnitID
    ''' accepts come from the same local lookup.
    ''' </summary>
    Public Function GetUnitDisplayName(ByVal UnitID As Integer) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitDisplayName_ByUnitID(UnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return False
            End Try
        Else
            Return oHyDrawData.GetUnitStr(UnitID)
        End If
    End Function
    ''' <summary>
    ''' Looks up by internal name rather than ID; uses the same service error handling as the
    ''' overload above.
    ''' </summary>
    Public Function GetUnitDisplayName(ByVal InternalName As String) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitDisplayName_ByInternalName(InternalName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return False
            End Try
        Else
            Return oHyDrawData.GetUnitDisplayName(InternalName)
        End If
    End Function
#End Region

#Region "GetUnitsByCategoryID"
    ''' <summary>
    ''' Returns Nothing after a service error.
    ''' </summary>
    Public Function GetUnitsByCategoryID(ByVal CategoryID As Integer) As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitsByCategoryID_HydrawData(CategoryID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitsByCategoryID(CategoryID)
        End If
    End Function
#End Region


#Region "GetCurrentDataUnitType"
    ''' <summary>
    ''' After a service error, Return Nothing gives the enum's zero value rather than a null
    ''' reference.
    ''' </summary>
    Public Function GetCurrentDataUnitType() As HyDrawSystem.Utilities.EnumUnitType
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetCurrentDataUnitType_HyDrawGen()
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetCurrentDataUnitType()
        End If

    End Function
#End Region

#Region " GetUnitsCategories "
    ''' <summary>
    ''' The service method is GetUnitsCategories and the local one is GetUnitCategories.
    ''' </summary>
    Public Function GetUnitsCategories() As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitsCategories()
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitCategories()
        End If

    End Function
#End Region

#Region " GetUnitConversionFactor "
    ''' <summary>
    ''' Returns 0 after a service error; the conversion methods multiply by this factor.
    ''' </summary>
    Public Function GetUnitConversionFactor(ByVal FromUnitID As Integer, ByVal ToUnitID As Integer) As Double
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitConversionFactor_HydrawData(FromUnitID, ToUnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetUnitConversionFactor(FromUnitID, ToUnitID)
        End If

    End Function
#End Region

#Region " GetUnitID "
    ''' <summary>
    ''' Maps a unit string to its ID; GetConvertedValue(String, String, String) relies on it, and 0
    ''' comes back after a service error.
    ''' </summary>
    Public Function GetUnitID(ByVal unitStr As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitID_HydrawData(unitStr)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetUnitID(unitStr)
        End If

    End Function
#End Region
#Region "GetUnitInternalName"
    ''' <summary>
    ''' Overloaded by unit string and by unit ID; the temperature path of GetConvertedValue uses the
    ''' ID form.
    ''' </summary>
    Public Function GetUnitInternalName(ByVal unitStr As String) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitInternalName_HydrawData(unitStr)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitInternalName(unitStr)
        End If

    End Function
    ''' <summary>
    ''' ID-keyed form; returns Nothing after a service error, which matches none of the temperature
    ''' names.
    ''' </summary>
    Public Function GetUnitInternalName(ByVal unitid As Integer) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitInternalName_HydrawDataByID(unitid)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitInternalName(unitid)
        End If

    End Function
#End Region
#Region "GetUnitIDByInternalName"
    ''' <summary>
    ''' Used by the database-unit conversions to turn a property's unit internal name into an ID;
    ''' returns 0 after a service error.
    ''' </summary>
    Public Function GetUnitIDByInternalName(ByVal InternalName As String) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitIDByInternalName_HydrawDataByInternalName(InternalName)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetUnitIDByInternalName(InternalName)
        End If

    End Function
#End Region
#Region " GetUnitPrecision "
    ''' <summary>
    ''' Gives the decimal count for the first rounding step of the conversions; 0 after a service
    ''' error means that step rounds to a whole number.
    ''' </summary>
    Public Function GetUnitPrecision(ByVal UnitID As Integer) As Integer
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitPrecision_HydrawData(UnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return 0
            End Try
        Else
            Return oHyDrawData.GetUnitPrecision(UnitID)
        End If

    End Function
#End Region
#End Region

#Region " GetDefaultUnit "
    ''' <summary>
    ''' Category-ID form of GetDefaultUnit, with the same empty-string fallback.
    ''' </summary>
    Public Function GetDefaultUnit(ByVal categoryID As Integer, ByVal UnitType As HyDrawSystem.Utilities.EnumUnitType) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetDefaultUnit_categoryID(categoryID, UnitType)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return String.Empty
            End Try
        Else
            Return oHyDrawData.GetDefaultUnit(categoryID, UnitType)
        End If
    End Function
#End Region
#Region "GetUnitCatIDByUnitDisplayname - GetUnitCatIDByUnitID"
    ''' <summary>
    ''' Two-step lookup: the display name is turned into an ID through GetUnitID, which has its own
    ''' back-end switch, and that ID is then mapped to its category.
    ''' </summary>
    Public Function GetUnitCatIDByUnitDisplayname(ByVal unitDisplayName As String) As Integer
        Dim tmpUnitID As Integer = GetUnitID(unitDisplayName)

        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitCatIDByUnitID(tmpUnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                ' Return Nothing in an Integer function gives 0.
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitCatIDByUnitID(tmpUnitID)
        End If

    End Function
#End Region
#Region "GetAllUnits"
    ''' <summary>
    ''' The local path uses GetAllPreviousUnits while the service path uses GetAllUnits_HydrawData.
    ''' </summary>
    Public Function GetAllUnits() As DataTable
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetAllUnits_HydrawData()
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetAllPreviousUnits()
        End If

    End Function
#End Region
#Region "GetUnitCatInternalNameByUnitID"
    ''' <summary>
    ''' GetConvertedValue compares this result with "Temperature" to choose between offset formulas
    ''' and a plain factor.
    ''' </summary>
    Public Function GetUnitCatInternalName(ByVal UnitID As Integer) As String
        If MDataInterface.UseWCFService Then
            Try
                Return returnClientHyDraw32BitDataService.GetUnitCatInternalNameByUnitID_HydrawData(UnitID)
            Catch ex As Exception
                MsgBox(oResManager.GetString("Error") & ex.Message)
                Return Nothing
            End Try
        Else
            Return oHyDrawData.GetUnitCatInternalNameByUnitID(UnitID)
        End If

    End Function
#End Region
#Region "UpdateConnectionLineAsperISO"
    ''' <summary>
    ''' Calls the local manager with the data path from CUtility and has no service branch, so it
    ''' needs local mode, where oHyDrawData exists.
    ''' </summary>
    Public Sub UpdateConnectionLineAsperISO()
        Dim Util = New HyDrawCAD2020_Utility.CUtility()

        oHyDrawData.UpdateConnectionLineAsperISO(Util.DataPath)

        Util = Nothing

    End Sub
#End Region

#Region "GetUnitsDetails"

    ''' <summary>
    ''' Reads the local manager directly, so, like the three members after it, it needs local mode.
    ''' </summary>
    Public Function GetUnitsDetails() As DataTable
        Return oHyDrawData.GetUnitDetails()

    End Function
#End Region

#Region " GetUnitDetailsForProperties "
    ''' <summary>
    ''' Passes the given category table to the local manager and returns its result.
    ''' </summary>
    Public Function GetUnitDetailsForProperties(ByVal UnitCategory As DataTable) As DataTable
        Return oHyDrawData.GetUnitDetailsForProperties(UnitCategory)
    End Function
#End Region

#Region " GetUnitsTable "
    ''' <summary>
    ''' Returns the manager's Units table without building a new table.
    ''' </summary>
    Public Function GetUnitsTable() As DataTable
        Return oHyDrawData.Units
    End Function
#End Region
#Region "GetUnitConversiontable"
    ''' <summary>
    ''' Returns the local conversion table from the manager.
    ''' </summary>
    Public Function GetUnitConversiontable() As DataTable
        Return oHyDrawData.UnitConversion()
    End Function
#End Region
#Region " GetDefaultUnitID "
    ''' <summary>
    ''' Expects exactly one category row, taken from the service's categories in service mode. Its
    ''' CurrentUnitType picks UnitIDImperial or UnitIDMetric. For zero or several rows, Return
    ''' Nothing gives 0.
    ''' </summary>
    Public Function GetDefaultUnitID(ByVal categoryID As Integer) As Integer
        Dim dtUnits As DataTable
        If MDataInterface.UseWCFService Then
            dtUnits = New DataView(GetUnitsCategories(), "UnitCategoryID = " & categoryID, "", DataViewRowState.CurrentRows).ToTable()
        Else
            dtUnits = oHyDrawData.GetUnitCategoryWithDefaultUnit(categoryID)
        End If
        If dtUnits.Rows.Count = 1 Then
            ' The stored column value is converted implicitly to EnumUnitType; any value other
            ' than Imperial selects the metric unit.
            Dim CurrentUnitType As HyDrawSystem.Utilities.EnumUnitType = dtUnits.Rows(0)("CurrentUnitType")
            If CurrentUnitType = HyDrawSystem.Utilities.EnumUnitType.kImperial Then
                Return dtUnits.Rows(0)("UnitIDImperial")
            Else
                Return dtUnits.Rows(0)("UnitIDMetric")
            End If
        End If
        Return Nothing
    End Function
#End Region

#Region " GetLibraryDetails "
    ''' <summary>
    ''' Reads library details from the local manager by name; it has no service branch.
    ''' </summary>
    Public Function GetLibraryDetails(ByVal libraryName As String) As DataTable
        Return oHyDrawData.GetLibraryDetails(libraryName)
    End Function
#End Region
End Class
