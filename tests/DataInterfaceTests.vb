' Tests the unit, port and spreadsheet data classes against copies of the shipped XML data. The
' constructor copies every shipped .xml file into a per-test temporary Data folder and points
' HYDRAW_SETTINGS at a settings file naming that folder. UseSettings can repoint the variable, so
' it has to run before the objects under test are built. Dispose puts back the earlier value and
' deletes the folder. The shared collection keeps these tests from running in parallel with other
' tests that change the same process-wide variable.
Imports HyDrawCAD_DataInterface
Imports NPOI.XSSF.UserModel
Imports UnitType = HyDrawSystem.Utilities.EnumUnitType

''' <summary>
''' HyDrawGenData, ExternalPortData and ERPInterfaceData over the shipped data files, in local mode
''' and through the data service. Each test gets its own per-user settings file (HYDRAW_SETTINGS)
''' naming a copy of the shipped Data folder.
''' </summary>
<Collection("HyDrawUserSettings")>
Public Class DataInterfaceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own fresh folder.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "HyDrawDataTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly DataPath As String = IO.Path.Combine(Folder, "Data")
    ''' <summary>
    ''' Captured before the constructor overwrites it, so Dispose can restore it, even when it was
    ''' unset.
    ''' </summary>
    Private ReadOnly SavedSettings As String = Environment.GetEnvironmentVariable("HYDRAW_SETTINGS")

    Public Sub New()
        IO.Directory.CreateDirectory(DataPath)
        ' The shipped Data folder is located beside the assembly that defines HyDrawGenData.
        Dim shipped As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(HyDrawDataManagerForApp.HyDrawGenData).Assembly.Location), "Data")
        For Each file As String In IO.Directory.GetFiles(shipped, "*.xml")
            IO.File.Copy(file, IO.Path.Combine(DataPath, IO.Path.GetFileName(file)))
        Next
        UseSettings(False, "")
    End Sub

    Private Sub UseSettings(ByVal useService As Boolean, ByVal address As String)
        ' Service mode writes UserSettingsService.xml instead of overwriting UserSettings.xml.
        Dim file As String = IO.Path.Combine(Folder, "UserSettings" & If(useService, "Service", "") & ".xml")
        ' The Boolean concatenates as "True" or "False". The path is escaped so XML-special
        ' characters in it keep the file well formed.
        IO.File.WriteAllText(file, "<HyDrawUserSettings><DataPath>" & Security.SecurityElement.Escape(DataPath) & "</DataPath><UseWCFService>" & useService &
                             "</UseWCFService><DataServiceAddress>" & address & "</DataServiceAddress></HyDrawUserSettings>")
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", SavedSettings)
        ' The recursive delete also removes anything a test wrote, such as the unit file or the
        ' workbook.
        IO.Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ConvertsByFactorRoundedToTargetPrecision()
        Using gen As New HyDrawGenData()
            ' 100 bar = 1450.38 psi, psi has no decimals.
            Assert.Equal("1450", gen.GetConvertedValue("100", gen.GetUnitIDByInternalName("bar"), gen.GetUnitIDByInternalName("psi")))
            ' The factor inch to millimetre is the inverse of the stored millimetre to inch.
            Assert.Equal("63.5", gen.GetConvertedValue("2,5", "in", "mm"))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsTemperatureByFormula()
        Using gen As New HyDrawGenData()
            Dim celsius As Integer = gen.GetUnitIDByInternalName("degreecelsius")
            ' 37 × 9/5 + 32 = 98.6.
            Assert.Equal("98.6", gen.GetConvertedValue("37", celsius, gen.GetUnitIDByInternalName("degreefahrenheit")))
            ' 310.15 − 273.15 = 37.
            Assert.Equal("37", gen.GetConvertedValue("310.15", gen.GetUnitIDByInternalName("kelvin"), celsius))
            ' Even without a unit change, the value is rounded to the unit's precision: 21.54
            ' becomes 21.5.
            Assert.Equal("21.5", gen.GetConvertedValue("21.54", celsius, celsius))
        End Using
    End Sub

    <Fact>
    Public Sub DefaultUnitsFollowUnitType()
        Using gen As New HyDrawGenData()
            Dim pressure As Integer = gen.GetCategoryIDByInternalName("Pressure")
            Assert.Equal("bar", gen.GetDefaultUnit("Pressure", UnitType.kMetric))
            Assert.Equal("psi", gen.GetDefaultUnit(pressure, UnitType.kImperial))
            ' The database unit follows the category's CurrentUnitType (imperial in the shipped data).
            Assert.Equal(gen.GetUnitIDByInternalName("psi"), gen.GetDefaultUnitID(pressure))
            ' 10 bar × 14.5038 ≈ 145.04 psi, which rounds to 145 because psi has no decimals.
            Assert.Equal("145", gen.GetConvertedValueToDBUnit("10", "bar", pressure))
            ' Already in the database unit, so the value passes through unchanged.
            Assert.Equal("5", gen.GetConvertedValueToDBUnit("5", "psi", pressure))
        End Using
    End Sub

    <Fact>
    Public Sub SetDefaultUnitWritesTheUnitFile()
        ' This constructor takes the data path directly instead of reading it from the settings
        ' file.
        Using data As New HyDrawDataManagerForApp.HyDrawGenData(DataPath, Nothing)
            ' Metre is not a pressure unit, so the call is refused. Kilopascal is accepted.
            Assert.False(data.SetDefaultUnit(3, data.GetUnitIDByInternalName("psi"), data.GetUnitIDByInternalName("meter")))
            Assert.True(data.SetDefaultUnit(3, data.GetUnitIDByInternalName("psi"), data.GetUnitIDByInternalName("kilopascal")))
        End Using
        ' A second instance reads from disk, so this checks that the new default reached the XML
        ' file and not only memory.
        Using data As New HyDrawDataManagerForApp.HyDrawGenData(DataPath, Nothing)
            Assert.Equal("kPa", data.GetDefaultUnit("Pressure", UnitType.kMetric))
        End Using
    End Sub

    Private Shared Function PortSizes(ByVal table As DataTable) As String
        Return String.Join(",", table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("PortSize"))))
    End Function

    <Fact>
    Public Sub PortSizesFilteredByPressureOrderedByFlow()
        Using ports As New ExternalPortData()
            Dim portType As String = CStr(ports.GetPortType().Rows(0)(0))
            Assert.Equal("SAE straight thread", portType)
            ' Rated 4500, 4500, 4000, 3500, 3000, 3000 psi; at least 3600 psi.
            Dim sizes As DataTable = ports.GetPortSizeData(True, portType, "3600", 0, UnitType.kImperial)
            ' The 3600 psi floor leaves the three sizes rated 4000 psi and above, listed in flow
            ' order.
            Assert.Equal("SAE -4,SAE -6,SAE -8", PortSizes(sizes))
            ' Rows(1) is SAE -6.
            Assert.Equal(6.9, CDbl(sizes.Rows(1)("PressureLineMaxFlow")))
            ' Given in the library's units, answered in metric: 3600 psi and 1.6 gpm on the return
            ' line (-4 carries 5.7 l/min, 1.5 gpm).
            sizes = ports.GetPortSizeData(False, portType, "3600", 1.6, UnitType.kMetric)
            ' SAE -4 drops out because its 1.5 gpm is below the 1.6 gpm asked for.
            Assert.Equal("SAE -6,SAE -8", PortSizes(sizes))
            ' SAE -8 is rated 4000 psi, which is about 275.8 bar.
            Assert.Equal(275.8, CDbl(sizes.Rows(1)("RatedPressure")))
            Assert.Equal("bar", ports.GetPropertyUnits("RatedPressure", UnitType.kMetric))
        End Using
    End Sub

    <Fact>
    Public Sub ReadExcelRunsSelectWithInLikeAndAliases()
        Dim book As String = IO.Path.Combine(Folder, "ERP.xlsx")
        Using workbook As New XSSFWorkbook()
            Dim sheet = workbook.CreateSheet("Items")
            ' A header row followed by three data rows. Pressure values are written as numbers,
            ' not text.
            Dim rows = {New Object() {"Model No.", "Description", "Pressure"}, New Object() {"A-100", "Valve", 210},
                        New Object() {"A-210", "Pump", 350}, New Object() {"B-200", "Motor", 250}}
            For r As Integer = 0 To rows.Length - 1
                Dim row = sheet.CreateRow(r)
                For c As Integer = 0 To 2
                    If TypeOf rows(r)(c) Is String Then row.CreateCell(c).SetCellValue(CStr(rows(r)(c))) Else row.CreateCell(c).SetCellValue(CDbl(rows(r)(c)))
                Next
            Next
            Using stream As New IO.FileStream(book, IO.FileMode.Create)
                workbook.Write(stream)
            End Using
        End Using
        Using erp As New ERPInterfaceData(book)
            ' The header "Model No." is queried as "Model No#". The IN list matches regardless of
            ' case ('a-100' finds A-100), and the aliases rename the result columns.
            Dim table As DataTable = erp.ReadExcel("Select [Model No#] as ModelCode,[Pressure] as RatedPressure from [Items$] where Model No# IN ('a-100','B-200')")
            Assert.Equal({"ModelCode", "RatedPressure"}, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray())
            Assert.Equal("A-100:210,B-200:250", String.Join(",", table.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & ":" & r(1))))
            ' Both A-100 and A-210 match the pattern, and the NOT condition drops the valve A-100.
            table = erp.ReadExcel("Select * from [Items$] where [Model No#] like 'A%1%' and not Description = 'Valve'")
            Assert.Equal("A-210", CStr(table.Rows.Cast(Of DataRow)().Single()("Model No#")))
        End Using
    End Sub

    <Fact>
    Public Sub ServiceModeAnswersThroughTheDataService()
        ' Port 0 lets the system pick a free port. Stopping the listener frees it for the service
        ' host.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim address As String = "http://127.0.0.1:" & port & "/HyDraw32BitDataService/"
        ' Switched to service mode before any data object is created.
        UseSettings(True, address)
        Dim host As ServiceModel.ServiceHost = DataService.DataServiceHost.Start(New Uri(address))
        Try
            ' Reach the service once directly, so a failure fails here instead of in a message box.
            Dim probe = HyDrawDataServiceClientConfigurator.GetConfiguredClient32BitService()
            probe.OpenConnection_HyDrawGenData(DataPath)
            probe.CloseConnection_HyDrawGenData()
            probe.Close()
            Using gen As New HyDrawGenData()
                Assert.Equal("1450", gen.GetConvertedValue("100", gen.GetUnitIDByInternalName("bar"), gen.GetUnitIDByInternalName("psi")))
                Assert.Equal("145", gen.GetConvertedValueToDBUnit("10", "bar", gen.GetCategoryIDByInternalName("Pressure")))
            End Using
            Using ports As New ExternalPortData()
                Assert.Equal("SAE -4,SAE -6,SAE -8", PortSizes(ports.GetPortSizeData(True, "SAE straight thread", "3600", 0, UnitType.kImperial)))
            End Using
            ' With every object disposed, no session should stay open on the service.
            Assert.Equal(0, CType(host.SingletonInstance, DataService.HyDrawDataService).SessionCount)
        Finally
            ' Closed in Finally so a failing assertion still releases the port.
            host.Close()
        End Try
    End Sub
End Class
