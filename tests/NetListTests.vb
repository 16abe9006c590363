' Tests for CNetList and the FShowNetList form on the example drawing. They cover tracing nets,
' marking free ports with error dots, rejecting bad drawings, storing nets in a saved drawing and
' reading them back, exporting to a workbook, grid highlighting, and how a failed rebuild or
' missing settings are handled. Selection collects model-space entities by handle. Most tests
' leave out 3E (L5), because its second connection on C1-A makes CreateNetList throw. NetTexts and
' ErrorDots turn the results into comparable strings. Each test instance gets its own temporary
' folder, which Dispose deletes.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Internal
Imports HyDrawCAD_NetList

''' <summary>
''' The net list on examples/NetList.dwg: pump P1, gauge G1, valve V1, cylinder C1 and tank T1;
''' lines L1 (P1-P to V1-P, handle 3A), L2 (V1-A to C1-A), L3 (V1-T to T1-T), L4 (G1-G tapping L1,
''' handle 3D) and L5 (a second line on C1-A, handle 3E). V1-B and C1-B are free.
''' </summary>
Public Class NetListTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID makes the folder unique to each test instance, so saved drawings and workbooks never
    ''' collide.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "NetListTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The True flag deletes the folder together with the files the test wrote into it.
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Shared ReadOnly Property ExampleDrawing As String
        Get
            ' The path climbs two levels from the test assembly's folder into examples, so it
            ' depends on where the build puts the assembly.
            Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(NetListTests).Assembly.Location), "..", "..", "examples", "NetList.dwg"))
        End Get
    End Property

    ''' <summary>Opens the drawing as the current document.</summary>
    Private Shared Function Open(ByVal file As String) As Document
        ' The name is written out in full because Application is also the Windows Forms class that
        ' this file uses.
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(file)
    End Function

    ''' <summary>The model-space entities of the drawing, leaving out the given handles.</summary>
    Private Shared Function Selection(ByVal doc As Document, ParamArray leaveOut As Long()) As ObjectIdCollection
        Dim ids As New ObjectIdCollection
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                ' Handles are compared by their numeric Value. With no handles to leave out, every
                ' model-space entity is kept.
                If Not leaveOut.Contains(id.Handle.Value) Then ids.Add(id)
            Next
            tr.Commit()
        End Using
        Return ids
    End Function

    Private Shared Function NetTexts(ByVal nets As NetLists) As String()
        ' Each net becomes "name: list" in the collection's order, so the assertions also check
        ' the order of nets and ports.
        Return nets.Cast(Of NetList)().Select(Function(n) n.NetName & ": " & n.NetListString).ToArray()
    End Function

    Private Shared Function ErrorDots(ByVal doc As Document) As String()
        ' Error dots are found by their extended-data application name. A status other than OK
        ' means none were found, and an empty array is returned.
        Dim res As PromptSelectionResult = doc.Editor.SelectAll(New SelectionFilter({New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetListErrorDot")}))
        If res.Status <> PromptStatus.OK Then Return New String() {}
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' Each dot's insertion point becomes "X,Y". Callers sort the result, because the
            ' selection order is not fixed.
            Return res.Value.GetObjectIds().Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), BlockReference).Position).Select(Function(p) p.X & "," & p.Y).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub CreateNetList_TracesNetsAndFlagsFreePorts()
        Dim doc As Document = Open(ExampleDrawing)
        Dim ids As ObjectIdCollection = Selection(doc, &H3E)
        Dim nets As NetLists = New CNetList().CreateNetList(ids)
        ' G1-G belongs to NET-1 because L4 taps L1: a line tapping another line joins the same
        ' net. Nets are named NET-1, NET-2 and so on.
        Assert.Equal({"NET-1: P1-P, V1-P, G1-G", "NET-2: V1-A, C1-A", "NET-3: V1-T, T1-T"}, NetTexts(nets))
        ' Two dots are expected, one for each free port (V1-B and C1-B). The positions are sorted
        ' as strings before comparing.
        Assert.Equal({"45,-2", "75,-2"}, ErrorDots(doc).OrderBy(Function(s) s).ToArray())
        ' Building again, as Recreate does, replaces the dots of the first build.
        Call New CNetList().CreateNetList(ids)
        Assert.Equal({"45,-2", "75,-2"}, ErrorDots(doc).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub CreateNetList_RejectsPortWithTwoLines()
        Dim doc As Document = Open(ExampleDrawing)
        ' Without leaving out L5, port C1-A has two lines. The message lists each such port after
        ' a line break.
        Dim ex As CreateNetException = Assert.Throws(Of CreateNetException)(Function() New CNetList().CreateNetList(Selection(doc)))
        Assert.Equal("Multiple connections found for the following ports in the drawing:" & vbNewLine & "C1-A", ex.Message)
    End Sub

    <Fact>
    Public Sub CreateNetList_RejectsDuplicateItemID()
        Dim doc As Document = Open(ExampleDrawing)
        Dim cylinder As ObjectId = doc.Database.GetObjectId(False, New Handle(&H36), 0)
        Using doc.LockDocument()
            ' The item ID is written into the drawing, so the document is locked around the write.
            Call New HyDrawCAD_InsertSymbol.SymbolProperty(doc).UpadateItemID(cylinder, "V1")
        End Using
        Dim ex As CreateNetException = Assert.Throws(Of CreateNetException)(Function() New CNetList().CreateNetList(Selection(doc, &H3E)))
        Assert.Equal("Item ID V1 is used for multiple symbols.", ex.Message)
        Assert.Equal(CNetList.NetListErrorID.MissingItemID, ex.ErrorID)
    End Sub

    ''' <summary>Builds the nets, names the first (SUPPLY) at 210 bar as OK does, and saves the drawing.</summary>
    Private Function SaveNamedNets(Optional ByVal FirstName As String = "SUPPLY") As String
        Dim doc As Document = Open(ExampleDrawing)
        Dim builder As New CNetList()
        ' Order matters: build, name the first net, then SaveNetInfoInDrawing and
        ' AssignNetPressureToEntities. The name and pressure are set on the builder's own NetLists
        ' objects, and those are what it then stores.
        Dim nets As NetLists = builder.CreateNetList(Selection(doc, &H3E))
        nets(0).NetName = FirstName
        nets(0).NetPressure = "210"
        nets(0).NetUnit = "bar"
        builder.SaveNetInfoInDrawing()
        builder.AssignNetPressureToEntities()
        Dim file As String = IO.Path.Combine(Folder, "saved.dwg")
        ' The drawing is saved as a new file in the test folder, and the caller reopens it from
        ' the returned path.
        doc.Database.SaveAs(file, DwgVersion.Current)
        Return file
    End Function

    <Fact>
    Public Sub NetsSavedByOk_AreReadBack()
        Dim doc As Document = Open(SaveNamedNets())
        ' ReadNetList reads the stored nets. Note the read-back order of SUPPLY's ports (P1-P,
        ' G1-G, V1-P) differs from the order of a fresh build.
        Dim nets As NetLists = New CNetList().ReadNetList(Selection(doc, &H3E))
        Assert.Equal({"SUPPLY: P1-P, G1-G, V1-P", "NET-2: V1-A, C1-A", "NET-3: V1-T, T1-T"}, NetTexts(nets))
        Assert.Equal("210", nets("SUPPLY").NetPressure)
        Assert.Equal("bar", nets("SUPPLY").NetUnit)
        Assert.DoesNotContain(nets.Cast(Of NetList)(), Function(n) n.ErrorInNet)
    End Sub

    <Fact>
    Public Sub NetNameWithMarkupCharacters_IsReadBack()
        ' A name containing &, < and > must come back exactly as it was stored.
        Dim nets As NetLists = New CNetList().ReadNetList(Selection(Open(SaveNamedNets("P&T <1>")), &H3E))
        Assert.Equal("P&T <1>: P1-P, G1-G, V1-P", NetTexts(nets)(0))
    End Sub

    <Fact>
    Public Sub StoredNet_WhoseLineIsGone_IsFlagged()
        Dim doc As Document = Open(SaveNamedNets())
        ' L4 (3D) is also left out this time. SUPPLY was stored holding G1-G through that line, so
        ' it is flagged, while NET-2 does not depend on L4.
        Dim nets As NetLists = New CNetList().ReadNetList(Selection(doc, &H3E, &H3D))
        Assert.True(nets("SUPPLY").ErrorInNet)
        Assert.False(nets("NET-2").ErrorInNet)
    End Sub

    <Fact>
    Public Sub Export_WritesGridToWorkbook()
        Dim doc As Document = Open(ExampleDrawing)
        Dim file As String = IO.Path.Combine(Folder, "nets.xlsx")
        FShowNetList.SetResourceManager(New VestLocalization.ResManager())
        ' SaveDialogAnswer fills in and confirms the save dialog that ExporttoExcelFile opens.
        Using form As New FShowNetList(), saver As New SaveDialogAnswer(file)
            ' Host input is queued before PrepareNetInfo, which must return True for the form to
            ' have nets to show.
            HostInput.Enqueue("2F 32 34 36 38 3A 3B 3C 3D")
            Assert.True(form.PrepareNetInfo())
            form.Show()
            form.ExporttoExcelFile()
            form.Close()
        End Using
        Using fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
            ' Rows 0 to 3 of the first sheet are joined cell by cell. The net rows have only two
            ' cells, so no pressure cell is written for nets without a pressure.
            Dim rows As String() = Enumerable.Range(0, 4).Select(Function(r) String.Join("|", sheet.GetRow(r).Cells.Select(Function(c) c.StringCellValue))).ToArray()
            Assert.Equal({"Net Name|Net List|Pressure (bar)", "NET-1|P1-P, V1-P, G1-G", "NET-2|V1-A, C1-A", "NET-3|V1-T, T1-T"}, rows)
        End Using
    End Sub

    <Fact>
    Public Sub RenamedNet_LosesItsHighlightWhenAnotherRowIsSelected()
        Dim doc As Document = Open(ExampleDrawing)
        FShowNetList.SetResourceManager(New VestLocalization.ResManager())
        Using form As New FShowNetList()
            HostInput.Enqueue("2F 32 34 36 38 3A 3B 3C 3D")
            Assert.True(form.PrepareNetInfo())
            form.Show()
            Dim grid As DataGridView = form.Controls.Find("NetListDataGridView", True)(0)
            ' The current cell moves to row 1 and back to row 0 before the edit, so the rename
            ' happens on a row that was selected through the grid.
            grid.CurrentCell = grid.Rows(1).Cells("NetName")
            grid.CurrentCell = grid.Rows(0).Cells("NetName")
            grid.Rows(0).Cells("NetName").Value = "SUPPLY"
            ' Moving to row 1 after the rename must clear the highlight from 3A, the line of the
            ' renamed net. 3B is expected to carry LineWeight030 afterwards.
            grid.CurrentCell = grid.Rows(1).Cells("NetName")
            Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                ' A small helper that reads an entity's line weight by its handle inside the open
                ' transaction.
                Dim weight = Function(h As Long) CType(tr.GetObject(doc.Database.GetObjectId(False, New Handle(h), 0), OpenMode.ForRead), Entity).LineWeight
                Assert.NotEqual(LineWeight.LineWeight030, weight(&H3A))
                Assert.Equal(LineWeight.LineWeight030, weight(&H3B))
            End Using
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub FailedRecreate_KeepsTheNetsThatOkSaves()
        Dim doc As Document = Open(ExampleDrawing)
        Dim cylinder As ObjectId = doc.Database.GetObjectId(False, New Handle(&H36), 0)
        FShowNetList.SetResourceManager(New VestLocalization.ResManager())
        Using form As New FShowNetList(), answer As New MessageAnswer()
            HostInput.Enqueue("2F 32 34 36 38 3A 3B 3C 3D")
            Assert.True(form.PrepareNetInfo())
            form.Show()
            ' A duplicate item ID makes the rebuild throw; it is told and the nets shown stay.
            Using doc.LockDocument()
                Call New HyDrawCAD_InsertSymbol.SymbolProperty(doc).UpadateItemID(cylinder, "V1")
            End Using
            ' With the duplicate ID in place, Recreate throws inside the form. That shows exactly
            ' one message, and the grid keeps its nets.
            CType(form.Controls.Find("BtnRecreate", True)(0), Button).PerformClick()
            Assert.Equal(1, answer.Count)
            Using doc.LockDocument()
                ' The item ID is put back before OK, so the drawing is valid again when OK stores
                ' the nets the grid still shows.
                Call New HyDrawCAD_InsertSymbol.SymbolProperty(doc).UpadateItemID(cylinder, "C1")
            End Using
            CType(form.Controls.Find("cmdOK", True)(0), Button).PerformClick()
        End Using
        ' The stored nets keep the names of the first build, so the failed rebuild replaced
        ' nothing.
        Assert.Equal({"NET-1: P1-P, G1-G, V1-P", "NET-2: V1-A, C1-A", "NET-3: V1-T, T1-T"}, NetTexts(New CNetList().ReadNetList(Selection(doc, &H3E))))
    End Sub

    <Fact>
    Public Sub MissingListFormats_AreToldAndTheListOpensEmpty()
        ' The variable is saved first and restored in Finally, so later tests see the original
        ' settings even if an assertion fails.
        Dim saved As String = Environment.GetEnvironmentVariable("HYDRAW_SETTINGS")
        Dim settings As String = IO.Path.Combine(Folder, "UserSettings.xml")
        ' The settings point ListsSettingsFile at none.xml, which is never created.
        IO.File.WriteAllText(settings, "<HyDrawUserSettings><ListsSettingsFile>" & IO.Path.Combine(Folder, "none.xml") & "</ListsSettingsFile></HyDrawUserSettings>")
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", settings)
        Try
            Open(ExampleDrawing)
            FShowNetList.SetResourceManager(New VestLocalization.ResManager())
            Using form As New FShowNetList(), answer As New MessageAnswer()
                HostInput.Enqueue("2F 32 34 36 38 3A 3B 3C 3D")
                Assert.True(form.PrepareNetInfo())
                form.Show()
                ' A missing list-format file gives exactly one message. PrepareNetInfo still
                ' returns True, and the grid opens with no rows.
                Assert.Equal(1, answer.Count)
                Assert.Equal(0, CType(form.Controls.Find("NetListDataGridView", True)(0), DataGridView).Rows.Count)
                form.Close()
            End Using
        Finally
            Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", saved)
        End Try
    End Sub

    ''' <summary>Closes each message box shown during the test, as the user pressing OK, and counts them.</summary>
    Friend NotInheritable Class MessageAnswer
        Implements IDisposable

        Public Count As Integer
        ''' <summary>
        ''' This timer ticks through the thread's message loop, so it can close boxes while they are
        ''' modal.
        ''' </summary>
        Private WithEvents Ticker As New System.Windows.Forms.Timer With {.Interval = 50}

        Public Sub New()
            Ticker.Start()
        End Sub

        Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
            Dim top As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
            If top Is Nothing Then Return
            Count += 1
            ' Closing a modal form ends its ShowDialog call, which is what lets the code under
            ' test go on.
            top.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Dispose()
        End Sub
    End Class

    ''' <summary>Answers the save dialog shown during the test: types the file name and presses Save.</summary>
    Private NotInheritable Class SaveDialogAnswer
        Implements IDisposable

        Private ReadOnly FileName As String
        Private WithEvents Ticker As New System.Windows.Forms.Timer With {.Interval = 50}

        Public Sub New(ByVal file As String)
            FileName = file
            Ticker.Start()
        End Sub

        Private Sub Ticker_Tick(sender As Object, e As EventArgs) Handles Ticker.Tick
            Dim top As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
            If top Is Nothing Then Return
            ' The file-name box is recognised by its offered text "Net List", and the Save button
            ' by its caption with the & mnemonic removed.
            Dim nameBox As ComboBox = Controls(top).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Text = "Net List")
            Dim save As Button = Controls(top).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Save")
            ' Until both controls exist, the tick does nothing and tries again 50 ms later.
            If nameBox Is Nothing OrElse save Is Nothing Then Return
            nameBox.Text = FileName
            save.PerformClick()
        End Sub

        Private Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
            ' Flattens the control tree depth-first, with each parent listed before its children.
            Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Ticker.Dispose()
        End Sub
    End Class
End Class
