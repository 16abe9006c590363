Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Internal
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem
Imports TalsaLix

''' <summary>
''' The ERP update (008) on the shipped example examples/ERP: the workbook Items.xlsx with its
''' mapping ERPServiceConfiguration.xml, and ERPDemo.dwg, whose components carry model codes
''' (V1 DCV-10, P1 PMP-20 with accessory SK-2, M1 PMP-2, and a sub-system S1 holding C1 CHK-6).
''' Each test works on copies, with its own per-user settings file (search by model code).
''' </summary>
<Collection("HyDrawUserSettings")>
Public Class ERPTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HyDrawERPTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly SavedSettings As String = Environment.GetEnvironmentVariable("HYDRAW_SETTINGS")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim shipped As String = Path.Combine(Path.GetDirectoryName(GetType(ERPTests).Assembly.Location), "..", "..", "examples", "ERP")
        For Each file As String In Directory.GetFiles(shipped)
            IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        ' The plug-in finds the mapping beside the workbook by splitting a Windows path.
        UseSettings(Path.Combine(Folder, "Items.xlsx").Replace("/", "\"), False)
        FetchFromERP.SetResourceManager(New VestLocalization.ResManager())
    End Sub

    Private Sub UseSettings(ByVal erpPath As String, ByVal online As Boolean, Optional ByVal byModelCode As Boolean = True)
        Dim file As String = Path.Combine(Folder, "UserSettings" & online & byModelCode & ".xml")
        IO.File.WriteAllText(file, "<HyDrawUserSettings><ERPPath>" & Security.SecurityElement.Escape(erpPath) & "</ERPPath><ERPIsOnline>" & online &
                             "</ERPIsOnline><ERPSearchUsingModelCode>" & byModelCode & "</ERPSearchUsingModelCode></HyDrawUserSettings>")
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", file)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", SavedSettings)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>The ERP window, loaded (offline: from the workbook) for components with these model codes.</summary>
    Private Shared Function LoadedWindow(ParamArray codes As String()) As FetchFromERP
        Dim system As New HyDSystem()
        For Each code As String In codes
            Dim comp As New Component()
            comp.ModelData.AddProperty(New PropertySpec("ModelCode", "Model code", code))
            comp.ModelData.AddProperty(New PropertySpec("Weight", "Weight", "5.0"))
            system.Components.Add(comp)
        Next
        Dim window As New FetchFromERP(system, True, False, False, False, False)
        window.Show()
        Return window
    End Function

    Private Shared Function Grid(ByVal window As Form) As DataGridView
        Return CType(window.Controls.Find("dgvModelERPData", True)(0), DataGridView)
    End Function

    Private Shared Function Rows(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) v.ToString()))).ToArray()
    End Function

    <Fact>
    Public Sub WorkbookValuesForSingleSeveralAndNoMatches()
        Using window As FetchFromERP = LoadedWindow("PMP-20", "PMP-2", "XV-99")
            Dim grid As DataGridView = ERPTests.Grid(window)
            Dim row As Func(Of String, DataGridViewRow) = Function(code) grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = code)
            ' One exact match: filled, to be written, and the changed weight marked.
            Assert.Equal("Gear pump 20 cc", row("PMP-20").Cells("Description").Value)
            Assert.True(CBool(row("PMP-20").Tag))
            Assert.Equal(Drawing.Color.Aqua, row("PMP-20").Cells("Weight").Style.BackColor)
            ' No exact match: a link to choose from the codes that start alike.
            Assert.IsType(Of DataGridViewLinkCell)(row("PMP-2").Cells(1))
            Assert.IsType(Of DataGridViewLinkCell)(row("XV-99").Cells(1))
            Assert.Equal(grid.ColumnCount, row("PMP-2").Cells.Count)
            Dim keyColumn As String = Nothing
            Assert.Equal({"PMP-20", "PMP-25"}, window.GetLocalMatchingModelCodes("PMP-2", keyColumn).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(keyColumn))).ToArray())
            Assert.Equal("Model Code", keyColumn)
            ' Shortened down to "X%" without a match: nothing to offer.
            Assert.Equal(0, window.GetLocalMatchingModelCodes("XV-99", keyColumn).Rows.Count)
            window.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Search by part number: the key column "Part No." is queried as the sheet's columns are named
    ''' ("Part No#"), and a port accessory without a part number is passed over, in the list and in
    ''' the update.
    ''' </summary>
    <Fact>
    Public Sub PartNumberSearchUsesTheDottedKeyColumn()
        UseSettings(Path.Combine(Folder, "Items.xlsx").Replace("/", "\"), False, False)
        Dim system As New HyDSystem()
        Dim comp As New Component()
        comp.ModelData.AddProperty(New PropertySpec("PartNumber", "Part number", "4800-100"))
        comp.ModelData.AddProperty(New PropertySpec("Description", "Description", ""))
        system.Components.Add(comp)
        Dim port As New Port()
        port.Accessories.Add(New Accessory With {.NameID = "SEAL"})
        system.Ports.Add(port)
        Using window As New FetchFromERP(system, True, True, False, False, False), answer As New NetListTests.MessageAnswer()
            window.Show()
            Assert.Equal(0, answer.Count)
            Assert.Equal("Gear pump 20 cc", Grid(window).Rows(0).Cells("Description").Value)
            Dim keyColumn As String = Nothing
            Assert.Equal({"4800-100", "4800-125"}, window.GetLocalMatchingModelCodes("4800-1", keyColumn).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(keyColumn))).ToArray())
            CType(window.Controls.Find("ButtUpdateAll", True)(0), Button).PerformClick()
            Assert.Equal("Gear pump 20 cc", comp.ModelData("Description").Value)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateAllWritesTheValuesIntoTheSavedDrawing()
        Dim file As String = Path.Combine(Folder, "ERPDemo.dwg")
        Dim doc As Document = Application.DocumentManager.Open(file)
        ' As on the host: the objects manager keeps the model that the update refreshes.
        Dim manager As New HyDrawCAD_ObjectsManager.HyDrawObjectsManager()
        manager.Initialize()
        Host.LoadAssembly(GetType(clsERPInterface).Assembly)
        Dim clicker As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler clicker.Tick, Sub()
                                     ' Update All is enabled once the window has loaded its values.
                                     Dim window As Form = Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f Is FetchFromERP)
                                     If window Is Nothing OrElse Not window.Controls.Find("ButtUpdateAll", True)(0).Enabled Then Exit Sub
                                     clicker.Stop()
                                     CType(window.Controls.Find("ButtUpdateAll", True)(0), Button).PerformClick()
                                 End Sub
        clicker.Start()
        HostInput.Enqueue("ALL", "Components")
        Host.Execute("ERPInterface")
        clicker.Dispose()
        manager.Terminate()
        Dim saved As String = Path.Combine(Folder, "saved.dwg")
        doc.Database.SaveAs(saved, DwgVersion.Current)
        doc.CloseAndDiscard()

        Using db As New Database(False, True)
            db.ReadDwgFile(saved, FileShare.Read, True, Nothing)
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                ' P1 (handle 22): PMP-20 matches once and takes the workbook's values.
                Dim pump As New Component()
                Dim props As New SymbolProperty(Nothing)
                props.ReadData(tr.GetObject(db.GetObjectId(False, New Handle(&H22), 0), OpenMode.ForRead), pump)
                Assert.Equal("4800-100|Gear pump 20 cc|5.4|Beta", String.Join("|", {"PartNumber", "Description", "Weight", "Supplier"}.Select(Function(n) pump.ModelData(n).Value)))
                ' Components only: its accessory keeps its empty values.
                Assert.Equal("", pump.Accessories(0).ModelData("Supplier").Value)
                ' M1 (handle 25): PMP-2 has no exact match and nobody chose one, so it is unchanged.
                Dim motor As New Component()
                props.ReadData(tr.GetObject(db.GetObjectId(False, New Handle(&H25), 0), OpenMode.ForRead), motor)
                Assert.Equal("PMP-2|", motor.ModelData("ModelCode").Value & "|" & motor.ModelData("Supplier").Value)
                tr.Commit()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServiceAnswersAsTheWorkbookDoesOffline()
        ' As the host stand-in runs its commands: without the Windows Forms synchronization context.
        WindowsFormsSynchronizationContext.AutoInstall = False
        Dim codes As String() = {"PMP-20", "DCV-10", "SK-2", "XV-99"}
        Dim offlineValues, offlineMatches As DataTable
        Using window As FetchFromERP = LoadedWindow("PMP-20")
            offlineValues = window.GetPropertiesValues(codes)
            offlineMatches = window.GetLocalMatchingModelCodes("PMP-2", Nothing)
            window.Close()
        End Using

        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim host As ServiceModel.ServiceHost = ERPService.ERPServiceHost.Start(port, Path.Combine(Folder, "Items.xlsx"), "s3cret")
        Try
            UseSettings(ERPService.ERPServiceHost.ServiceAddress(port).ToString(), True)
            ' Reach the service once directly, so a failure fails here instead of in a message box.
            Dim probe = HyDrawERPServiceClientConfigurator.GetConfiguredClient()
            Assert.False(probe.isValidUser("erp-demo"))
            probe.Close()

            Dim service As New ERPInterfaceService()
            Assert.True(service.OpenClient(False))
            Assert.True(service.ValidateUser("s3cret"))
            Assert.False(service.ValidateUser("wrong"))
            service.CloseClient()
            Dim values As DataTable = service.GetPropertiesValues(codes)
            Assert.Equal(offlineValues.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName), values.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
            Assert.Equal(Rows(offlineValues), Rows(values))
            Assert.Equal(3, values.Rows.Count)
            Assert.Equal(Rows(offlineMatches), Rows(service.GetMatchingModelCodes("PMP-2")))
            Assert.Equal({"ModelCode", "PartNumber", "Description", "RatedPressure", "Weight", "Supplier"}, service.GetPropertiesList().Select(Function(p) p.InternalName))
        Finally
            host.Close()
        End Try
    End Sub
End Class
