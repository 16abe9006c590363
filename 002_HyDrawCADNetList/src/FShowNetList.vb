Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_CommonFunction.CLicense
Imports HyDrawCAD_CommonFunction.MiscMethods
Imports HyDrawCAD2020_Utility
Imports Microsoft.Office.Interop
Imports VestLocalization

Public Class FShowNetList

#Region "Private Data Members"
    ''' <summary>
    ''' The active document is captured once, when the form is constructed. Every transaction, lock,
    ''' selection and highlight in this form works on that document, even if the user later switches
    ''' to another drawing.
    ''' </summary>
    Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
    ''' <summary>
    ''' The editor of the captured document. It is used for screen updates and regens after the
    ''' drawing changes.
    ''' </summary>
    Dim oEditor As Editor = acDoc.Editor
    ''' <summary>
    ''' Stop flag for the blinking loop in BackgroundWorker1_DoWork. That loop reads this flag and
    ''' does not check CancellationPending, so setting it True is what ends the blinking.
    ''' </summary>
    Dim StopBlinking As Boolean = False      'This var used in Backgroundwroker1
    ''' <summary>
    ''' Set True when the user asks for the nets to be rebuilt with the Recreate button.
    ''' </summary>
    Dim RecreateClick As Boolean = False
    ''' <summary>
    ''' Builds the nets and writes them back. It is replaced by a new instance each time nets are
    ''' prepared or recreated, and cmdOK_Click uses the current one to save the nets and pressures
    ''' into the drawing.
    ''' </summary>
    Private oCreateNets As CNetList
    ''' <summary>
    ''' The nets shown in the grid. The code indexes it both by position and by net name, and the
    ''' sort routines reorder it in place.
    ''' </summary>
    Private oNetLists As NetLists
    ''' <summary>
    ''' Starts True so that CellValueChanged ignores the edits made while populateDataGridNet fills
    ''' the grid. Load and RecreateNetList set it False once the grid is filled.
    ''' </summary>
    Dim LoadingNetList As Boolean = True
    ''' <summary>
    ''' The entities chosen in PrepareNetInfo. RecreateNetList reuses them, so a rebuild normally
    ''' does not ask the user to select again.
    ''' </summary>
    Dim objectIdColl As ObjectIdCollection
    ''' <summary>
    ''' Number of grid rows already placed as drawing tables. ButtInsert_Click resets it to 0, and
    ''' each InsertNetList call starts from it and advances it by the data rows it placed.
    ''' </summary>
    Dim noOfRowsCreated As Int16 = 1
    ''' <summary>
    ''' Set by InsertNetList to 1 for imperial drawings and 2 otherwise. The table-style margin code
    ''' reads it.
    ''' </summary>
    Dim DrawingUnit As HyDrawCAD2020_Utility.Settings.EnumDrawingLengthUnit
    Private textHeight As Double
    ''' <summary>
    ''' Single open dialog, returned by GetInstance and cleared in the Disposed handler.
    ''' </summary>
    Private Shared myInstance As FShowNetList
    ''' <summary>
    ''' Shared localisation source. It must be set through SetResourceManager before the constructor
    ''' runs, because New reads captions and strings from it.
    ''' </summary>
    Private Shared resManager As ResManager
#End Region

    ''' <summary>
    ''' The list settings deserialised from the XML file by LoadNetslistFormats.
    ''' ReadNetsListSettings then reads it.
    ''' </summary>
    Private oNetsListSetting As ListSettings
    ''' <summary>
    ''' Columns of the chosen format, in format order. The grid columns and the oArrayofWidth
    ''' entries are built from them.
    ''' </summary>
    Dim selectedColumns As Columns() = Nothing
    ''' <summary>
    ''' The chosen list format. It drives heading placement ("Above", "Below" or any other value for
    ''' no header), sort direction, upper-casing and text sizes for export and insertion.
    ''' </summary>
    Dim CurrentFormat As Formats = Nothing

#Region "Private Variables"

    ''' <summary>
    ''' Maps "Key" plus the upper-cased internal column name to its alignment code, where 0 is left,
    ''' 1 is centre and 2 is right. Both the grid setup and the table insertion read it.
    ''' </summary>
    Private AlignmentHashTable As Hashtable
    ''' <summary>
    ''' Column widths in drawing units, indexed by format column. InsertNetList uses them to size
    ''' the columns of the drawing table.
    ''' </summary>
    Dim oArrayofWidth() As Double
    'Keeps the pressure of the old nets so it can be filled into the new nets.
    Private OldNetPressure As Collection = Nothing

    ''' <summary>
    ''' Display name of the pressure unit. ReadNetsListSettings fills it, and populateDataGridNet
    ''' stores it in the pressure cells' Tag when carrying pressures over.
    ''' </summary>
    Private pressureUnit As String = String.Empty
    Dim DrawingSetting As Settings
    ''' <summary>
    ''' Holds the value 1.0 and is not changed by the code in this class.
    ''' </summary>
    Dim ScaleFactor As Double = 1.0
    Dim MsgCaption As String
    Dim oHydUtil As Settings

#End Region
#Region "Public Shared Functions"
    ''' <summary>
    ''' Must be called before the form is constructed; see the constructor.
    ''' </summary>
    Public Shared Sub SetResourceManager(oResourceManager As ResManager)
        resManager = oResourceManager
    End Sub

    ''' <summary>
    ''' Creates the dialog only when none exists. While one is open, the function returns Nothing
    ''' rather than the existing instance, so callers must handle a Nothing result.
    ''' </summary>
    Public Shared Function GetInstance() As FShowNetList
        If myInstance Is Nothing Then
            myInstance = New FShowNetList
            Return myInstance
        End If
        Return Nothing
    End Function
#End Region
#Region "public Sub New()"
    ''' <summary>
    ''' Builds the designer controls first, then localises their texts and the form caption. This is
    ''' why the shared resource manager has to be set before construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)

        'Get the message caption for message boxes
        MsgCaption = resManager.GetString("NetList")
    End Sub
#End Region

#Region "Private Menu Click Subs"

#Region "Private Sub Control"
    ''' <summary>
    ''' Any exception escaping the export is reported with the localised export-error message.
    ''' </summary>
    Private Sub cmdExport_Click(sender As System.Object, e As System.EventArgs) Handles cmdExport.Click
        Try
            Me.ExporttoExcelFile()
        Catch
            MsgBox(resManager.GetString("ErrorOccurredWhileExportingNetListToExcel"), MsgBoxStyle.OkOnly, MsgCaption)
            Exit Sub
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Copies every grid column except the last one (the Status image column) into the first sheet
    ''' of a hidden Excel instance. It then asks where to save, saves in a format chosen by
    ''' extension and quits Excel whether or not anything was saved.
    ''' </summary>
    Sub ExporttoExcelFile()
        Dim ExcelObj As Microsoft.Office.Interop.Excel.Application
        Dim NewBk As Microsoft.Office.Interop.Excel.Workbook
        Dim Sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim oRange As Microsoft.Office.Interop.Excel.Range
        Dim FileFormat As Microsoft.Office.Interop.Excel.XlFileFormat
        Dim i, j, startrow As Integer
        Dim blnIsHeader As Boolean = True
        Try
            ' Excel is started late-bound from its ProgId. If it is not installed the
            ' creation throws, and the user gets the export-error message without a sheet being
            ' touched.
            ExcelObj = CreateObject("Excel.Application")
        Catch
            MsgBox(resManager.GetString("ErrorOccurredWhileExportingNetListToExcel"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgCaption)
            Exit Sub
        End Try
        ' Excel stays hidden. With alerts switched off, SaveAs overwriting an existing file and
        ' the Quit call below do not raise Excel prompts.
        ExcelObj.Visible = False
        Try
            'Disable all the alerts
            ExcelObj.DisplayAlerts = False
        Catch
        End Try
        ' A fresh instance may have no workbook or no sheets, so both are created if absent. The
        ' list always goes into sheet 1.
        If ExcelObj.ActiveWorkbook Is Nothing Then ExcelObj.Workbooks.Add()
        If ExcelObj.ActiveWorkbook.Sheets.Count = 0 Then ExcelObj.ActiveWorkbook.Sheets.Add()
        Sheet = ExcelObj.ActiveWorkbook.Sheets.Item(1)
        ' Earlier content in A1:Z1000 is cleared before writing.
        Sheet.Range("A1:Z1000").Clear()
        oRange = Sheet.Cells

        Dim FirstRow As Integer = 1
        Dim startRowOfLIst As Integer = FirstRow

        blnIsHeader = True
        ' Heading placement decides the header row and the first data row. With 3 grid rows,
        ' "Above" puts the header in row 1 and data in rows 2 to 4. "Below" puts data in rows 1 to
        ' 3 and the header in row 4.
        If CurrentFormat.Heading = "Above" Then
            startrow = FirstRow
            startRowOfLIst = FirstRow + 1
        ElseIf CurrentFormat.Heading = "Below" Then
            startrow = FirstRow + NetListDataGridView.Rows.Count
            startRowOfLIst = FirstRow
        ElseIf CurrentFormat.Heading = "NoHeader" Then
            ' With no header, startRowOfLIst keeps its value of FirstRow, so data starts at row 1
            ' and no header cells are written.
            blnIsHeader = False
        End If

        ' The upper bound Count - 2 leaves out the last column. ReadNetsListSettings always
        ' appends the Status image column last.
        For j = 0 To (NetListDataGridView.Columns.Count - 2)
            If blnIsHeader Then
                oRange(startrow, 1 + j) = NetListDataGridView.Columns(j).HeaderText
                oRange(startrow, 1 + j).Font.FontStyle = "Bold"
                oRange(startrow, 1 + j).Font.Size = 10
            End If
        Next j

        ' Excel cells are 1-based while grid rows and cells are 0-based, hence the + 1 on the
        ' column index and the offset by startRowOfLIst on the row. Empty cells are skipped, not
        ' written as blanks.
        For i = 0 To (NetListDataGridView.Rows.Count - 1)
            For k As Integer = 0 To (NetListDataGridView.Columns.Count - 2)
                If Not NetListDataGridView.Rows(i).Cells(k).Value Is Nothing Then
                    If Not NetListDataGridView.Rows(i).Cells(k).Value Is Nothing Then
                        oRange(startRowOfLIst + i, k + 1) = NetListDataGridView.Rows(i).Cells(k).Value.ToString
                    End If
                End If
            Next k
        Next i
        ' Sizes columns A to Z to their content over rows 1 to the number of grid rows.
        Sheet.Range("A1:Z" & NetListDataGridView.Rows.Count).Columns.AutoFit()

        ' The default file name comes from the localised "NetList" string, and the dialog opens in
        ' the user's Documents folder.
        SaveFileDialog1.DefaultExt = ".xls;.xlsx"
        SaveFileDialog1.FileName = resManager.GetString("NetList") 'default file name 

        SaveFileDialog1.Title = resManager.GetString("SaveNetList")
        SaveFileDialog1.AddExtension = True
        SaveFileDialog1.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        SaveFileDialog1.Filter = "Excel File (*.xls;*.xlsx)|*.xls;*.xlsx" 'filter condition 
        Try
            If SaveFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Dim ExcelFileExt As String = IO.Path.GetExtension(SaveFileDialog1.FileName).ToLower
                ' The extension the user typed picks the file format. For example, "List.XLSX"
                ' becomes ".xlsx" after lower-casing and is saved as an Open XML workbook.
                Select Case ExcelFileExt
                    Case Is = ".xls"
                        FileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal
                    Case Is = ".xlsx"
                        FileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook
                    Case Is = ".xlsm"
                        FileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbookMacroEnabled
                    ' Any other extension is saved in the legacy .xls format under the name the
                    ' user gave.
                    Case Else
                        FileFormat = Microsoft.Office.Interop.Excel.XlFileFormat.xlWorkbookNormal
                End Select
                Sheet.SaveAs(SaveFileDialog1.FileName, FileFormat)
            End If

        Catch ex As Exception
            MsgBox(ex.Message & Environment.NewLine & resManager.GetString("ItMayBeOpenInAnotherApplication"), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Me.Text)
        End Try
        ' Quit runs whether the user saved, cancelled or the save failed, so the hidden Excel
        ' instance is always asked to close.
        ExcelObj.Quit()
        ExcelObj = Nothing
        NewBk = Nothing
        Sheet = Nothing
        oRange = Nothing
        ' The COM references are dropped and a collection is forced so the Excel process can
        ' release its objects.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Erases every entity in the drawing that carries extended data for the
    ''' "HyDrawNetListErrorDot" application. The function returns False only when the transaction
    ''' had to be aborted after an exception.
    ''' </summary>
    Private Function ClearErrorDots() As Boolean
        ClearErrorDots = True
        Dim acCurTrans As Transaction
        acCurTrans = acDoc.Database.TransactionManager.StartTransaction()
        ' The form works outside a command, so the document must be locked before any entity is
        ' opened for write.
        Dim acDocLock As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Using acDocLock
            Using acCurTrans
                Try
                    Dim valFilter(0) As TypedValue
                    ' The filter matches on the registered application name of the extended data,
                    ' not on entity type. Any entity tagged with that application is erased.
                    valFilter.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetListErrorDot"), 0)
                    Dim Filter As New SelectionFilter(valFilter)
                    Dim acSelRes As PromptSelectionResult = acDoc.Editor.SelectAll(Filter)
                    If acSelRes.Status = PromptStatus.OK Then
                        If acSelRes.Value.GetObjectIds().Count > 0 Then
                            Dim acObjId As ObjectId
                            Dim role As Entity
                            For Each acObjId In acSelRes.Value.GetObjectIds
                                role = acCurTrans.GetObject(acObjId, OpenMode.ForWrite)
                                role.Erase()
                            Next
                        End If
                    End If
                    oEditor.UpdateScreen()
                    acCurTrans.Commit()

                Catch ex As Exception
                    ' On any failure nothing is erased, because the abort rolls back the whole
                    ' transaction.
                    acCurTrans.Abort()
                    ClearErrorDots = False
                End Try
            End Using
        End Using
        ' A regen follows so the erased markers disappear from the display.
        oEditor.Regen()

    End Function

    ''' <summary>
    ''' Stops the blinking first, so the worker does not recolour the button after it has been
    ''' reset. The button is disabled only if the markers were actually erased.
    ''' </summary>
    Private Sub cmdClearDots_Click(sender As System.Object, e As System.EventArgs) Handles cmdClearDots.Click
        ' CancelAsync alone does not stop the loop, since DoWork never reads CancellationPending.
        ' The StopBlinking flag set next is what ends it.
        BackgroundWorker1.CancelAsync()
        StopBlinking = True
        If ClearErrorDots() Then cmdClearDots.Enabled = False
        cmdClearDots.BackColor = SystemColors.Control
        cmdClearDots.UseVisualStyleBackColor = True
        cmdClearDots.ForeColor = SystemColors.ControlText
        ' The flag is cleared again so a later run of the worker can blink.
        StopBlinking = False
    End Sub

    ''' <summary>
    ''' Restores every net listed in the grid. Exceptions are swallowed, so closing or recreating
    ''' goes on even if restoring a net fails.
    ''' </summary>
    Private Sub UnhighlighAllRows()

        Try
            Dim NetName As String
            For i As Integer = 0 To NetListDataGridView.Rows.Count - 1
                ' Reads the displayed name. The highlight lookup uses it as the key into
                ' oNetLists.
                NetName = NetListDataGridView.Rows(i).Cells("NetName").Value
                If NetName <> "" Then
                    UnHighLightNet(NetName)
                End If
            Next
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the net data and pressures are written into the drawing before highlights are
    ''' removed. The form closes even if saving throws.
    ''' </summary>
    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Try
            oCreateNets.SaveNetInfoInDrawing()
            oCreateNets.AssignNetPressureToEntities()
            UnhighlighAllRows()
            oEditor.UpdateScreen()
            Me.Close()
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Handles two editable columns. A NetName edit renames the net, with the cell's Tag holding
    ''' the last accepted name. A NetPressure edit stores the value and unit on the net.
    ''' </summary>
    Private Sub NetListDataGridView_CellValueChanged(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles NetListDataGridView.CellValueChanged
        'This needs to be done to manage when Private Sub populateDataGridNet() executes
        If Not LoadingNetList Then
            ' Only NetName edits on real rows are handled here. A header row has RowIndex -1.
            If e.ColumnIndex = NetListDataGridView.Columns("NetName").Index And e.RowIndex >= 0 Then
                Dim strUserEnteredCellValue As String
                Dim strOldNetName As String
                Dim strNewNetName As String
                ' The Tag is the name the net currently has in oNetLists. The Value is what the
                ' user just typed.
                strOldNetName = NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Tag.ToString
                strUserEnteredCellValue = NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Value
                strNewNetName = strUserEnteredCellValue

                If strNewNetName Is Nothing Then
                    MsgBox(resManager.GetString("NetNameIsMissingEnterName"), MsgBoxStyle.OkOnly, Me.Text)
                    NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Value = strOldNetName
                ElseIf strNewNetName.Trim = String.Empty Then
                    MsgBox(resManager.GetString("NetNameIsMissingEnterName"), MsgBoxStyle.OkOnly, Me.Text)
                    NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Value = strOldNetName
                Else
                    ' The comparison ignores case using the resource manager's culture. Changing
                    ' "net-1" to "NET-1" therefore changes nothing in oNetLists, and the Tag keeps
                    ' the old spelling.
                    If strNewNetName.ToUpper(resManager.GetEnCurrentCulture) <> strOldNetName.ToUpper(resManager.GetEnCurrentCulture) Then
                        ' A lookup by the new name returning Nothing is taken to mean no other net
                        ' has that name. Only then is the net renamed and the Tag moved to the new
                        ' name, as is the column's Tag when it names this net as the highlighted one.
                        If oNetLists(strNewNetName) Is Nothing Then
                            oNetLists(strOldNetName).NetName = strNewNetName
                            NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Tag = strNewNetName
                            If NetListDataGridView.Columns("NetName").Tag = strOldNetName Then NetListDataGridView.Columns("NetName").Tag = strNewNetName
                        Else
                            MsgBox(strNewNetName & " " & resManager.GetString("AlreadyExistsEnterADifferentName"), MsgBoxStyle.OkOnly, MsgCaption)

                            ' Writing the old name back raises this event again. That second pass
                            ' finds the same name in Value and Tag and does nothing.
                            NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Value = strOldNetName
                        End If
                    End If
                End If
            ElseIf e.ColumnIndex = NetListDataGridView.Columns("NetPressure").Index And e.RowIndex >= 0 Then
                'Save the pressure value in the net
                Dim strNetName As String = NetListDataGridView.Rows(e.RowIndex).Cells("NetName").Tag.ToString
                ' The net is found through the Tag, so a pressure entered after a rename still
                ' reaches the renamed net. The unit is taken from the pressure cell's Tag.
                oNetLists(strNetName).NetPressure = NetListDataGridView.Rows(e.RowIndex).Cells("NetPressure").Value
                oNetLists(strNetName).NetUnit = NetListDataGridView.Rows(e.RowIndex).Cells("NetPressure").Tag
            End If
        End If

    End Sub



    ''' <summary>
    ''' Returns the first string item (type code 1000) from the polyline's "HyDrawNetInfo" extended
    ''' data. It returns an empty string when the polyline has no such data or no string item.
    ''' </summary>
    Private Function ReadNetInfoData(ByVal oLine As Polyline) As String
        Dim rb1 As ResultBuffer
        rb1 = oLine.GetXDataForApplication("HyDrawNetInfo")
        If rb1 Is Nothing Then
            Return String.Empty
        Else
            Dim NetInfoValue As TypedValue
            Dim rbitem As ResultBufferEnumerator
            rbitem = rb1.GetEnumerator
            While rbitem.MoveNext
                NetInfoValue = rbitem.Current
                Try
                    ' Items of other type codes are skipped. The first matching string ends the
                    ' search.
                    If NetInfoValue.TypeCode = DxfCode.ExtendedDataAsciiString Then
                        Return NetInfoValue.Value
                    End If
                Catch ex As Exception

                End Try

            End While
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' The NetName column's Tag remembers which net is currently highlighted. Moving to another row
    ''' unhighlights that net, highlights the new one and records it.
    ''' </summary>
    Private Sub NetListDataGridView_CurrentCellChanged(sender As System.Object, e As System.EventArgs) Handles NetListDataGridView.CurrentCellChanged
        Try
            If Not NetListDataGridView.CurrentRow Is Nothing Then
                Dim strPresentNet As String = NetListDataGridView.CurrentRow.Cells("NetName").Value
                ' It is empty before the first selection, so nothing is unhighlighted on the first
                ' move.
                Dim strPreviousNet As String = NetListDataGridView.Columns("NetName").Tag
                If strPreviousNet <> "" Then UnHighLightNet(strPreviousNet)
                If strPresentNet <> "" Then HighLightNet(strPresentNet)
                NetListDataGridView.Columns("NetName").Tag = strPresentNet
            End If
            oEditor.UpdateScreen()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Highlights the connector elements of the named net and thickens their line weight so the net
    ''' stands out. The original weights are saved for UnHighLightNet. Load turns LWDISPLAY on so
    ''' the thicker weight is visible.
    ''' </summary>
    Private Sub HighLightNet(ByVal StrNetName As String)
        Dim acCurTrans As Transaction
        acCurTrans = acDoc.Database.TransactionManager.StartTransaction()
        Dim acDocLock As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Using acDocLock
            Using acCurTrans
                Try
                    Dim oNetList As NetList = oNetLists(StrNetName)
                    For Each oElement As NetElement In oNetList
                        If oElement.IsConnectorElement Then
                            Dim oEntity As Entity = acCurTrans.GetObject(oElement.ObjectID, OpenMode.ForRead)
                            ' The entity is opened for read and upgraded for the change, then
                            ' downgraded and disposed once its weight is set.
                            oEntity.UpgradeOpen()
                            oEntity.Highlight()
                            ' Only the first weight seen for an entity is recorded. Highlighting
                            ' the same net again does not overwrite the original with the
                            ' thickened weight.
                            If Not LineWeightDict.ContainsKey(oElement.ObjectID) Then
                                LineWeightDict.Add(oElement.ObjectID, oEntity.LineWeight)
                            End If

                            oEntity.LineWeight = LineWeight.LineWeight030
                            oEntity.DowngradeOpen()
                            oEntity.Dispose()
                        End If
                    Next
                    oEditor.UpdateScreen()
                    acCurTrans.Commit()

                Catch ex As Exception
                    acCurTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Original line weights of highlighted connector entities, keyed by object id. HighLightNet
    ''' fills it and UnHighLightNet reads it back.
    ''' </summary>
    Private LineWeightDict As New Dictionary(Of ObjectId, LineWeight)

    ''' <summary>
    ''' Reverses HighLightNet for the named net. It clears the highlight and restores each
    ''' connector's recorded line weight inside one transaction.
    ''' </summary>
    Private Sub UnHighLightNet(ByVal StrNetName As String)
        Dim acCurTrans As Transaction
        acCurTrans = acDoc.Database.TransactionManager.StartTransaction()
        Dim acDocLock As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Using acDocLock
            Using acCurTrans
                Try
                    Dim oNetList As NetList = oNetLists(StrNetName)
                    For Each oElement As NetElement In oNetList
                        If oElement.IsConnectorElement Then
                            Dim oEntity As Entity = acCurTrans.GetObject(oElement.ObjectID, OpenMode.ForRead)
                            oEntity.UpgradeOpen()
                            oEntity.Unhighlight()
                            ' An entity never highlighted has no entry, so the dictionary lookup
                            ' throws and the whole transaction for that net is aborted.
                            oEntity.LineWeight = LineWeightDict(oElement.ObjectID)
                            oEntity.DowngradeOpen()
                            oEntity.Dispose()
                        End If
                    Next
                    oEditor.UpdateScreen()
                    acCurTrans.Commit()

                Catch ex As Exception
                    acCurTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Recursively collects Line and Arc entities connected end to end with the given entity. Each
    ''' match is moved from EntitiesID into LnkedEntitiesID and becomes the start of a further
    ''' search, so the result is the whole chain.
    ''' </summary>
    Private Sub GetLinkedEntities(ByVal acTrans As Transaction, ByVal acEntity As Object, ByRef EntitiesID As ObjectIdCollection, ByRef LnkedEntitiesID As ObjectIdCollection)
        ' Endpoints count as touching when they lie within 0.001 of each other.
        Dim PointTolerance As New Tolerance(0.001, 0.001)
        Dim acENtity1 As Entity
        Dim acObjID As ObjectId
        For Each acObjID In EntitiesID
            acENtity1 = acTrans.GetObject(acObjID, OpenMode.ForRead)
            If TypeOf acENtity1 Is Line Then
                Dim acLine As Line = CType(acENtity1, Line)
                ' acEntity is typed Object, so StartPoint and EndPoint are resolved at run time.
                ' Any entity exposing both can start a search.
                If acLine.StartPoint.IsEqualTo(acEntity.StartPoint, PointTolerance) Or acLine.StartPoint.IsEqualTo(acEntity.EndPoint, PointTolerance) _
                Or acLine.EndPoint.IsEqualTo(acEntity.StartPoint, PointTolerance) Or acLine.EndPoint.IsEqualTo(acEntity.EndPoint, PointTolerance) Then
                    LnkedEntitiesID.Add(acObjID)
                    EntitiesID.Remove(acObjID)
                    ' The match is removed from EntitiesID before recursing, so an entity is never
                    ' linked twice.
                    GetLinkedEntities(acTrans, acLine, EntitiesID, LnkedEntitiesID)
                End If
            ElseIf TypeOf acENtity1 Is Arc Then
                Dim acArc As Arc = CType(acENtity1, Arc)
                If acArc.StartPoint.IsEqualTo(acEntity.StartPoint, PointTolerance) Or acArc.StartPoint.IsEqualTo(acEntity.EndPoint, PointTolerance) Or acArc.EndPoint.IsEqualTo(acEntity.StartPoint, PointTolerance) _
                                Or acArc.EndPoint.IsEqualTo(acEntity.EndPoint, PointTolerance) Then
                    LnkedEntitiesID.Add(acObjID)
                    EntitiesID.Remove(acObjID)
                    GetLinkedEntities(acTrans, acArc, EntitiesID, LnkedEntitiesID)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Must run before the form is shown. It asks the user to select symbols and connection lines,
    ''' then loads nets, and the dialog should only be opened when it returns True.
    ''' </summary>
    Public Function PrepareNetInfo() As Boolean
        oCreateNets = New CNetList
        ' A Nothing result means the user pressed Esc during selection. An empty collection means
        ' nothing was selected.
        objectIdColl = HyDrawCAD_CommonFunction.CCommand.SelectSymbolsPortConnectionLinesFromEnvelope(acDoc, True, True, True, "")
        If objectIdColl Is Nothing Then Return False 'ESC has been pressed, obviously we don't want to look any further
        If objectIdColl.Count > 0 Then
            Try
                ' Nets are first read with ReadNetList. Only if that yields an empty list are they
                ' built from scratch with CreateNetList.
                oNetLists = oCreateNets.ReadNetList(objectIdColl)
            Catch ex As CreateNetException
                MsgBox(ex.Message, , Me.Text)
                Return False
            End Try
            If Not oNetLists Is Nothing Then
                ' A non-empty read result is used as it is, and no new nets are created.
                If oNetLists.Count > 0 Then Return True
                Try
                    ' Reached when reading found no nets. A CreateNetException is shown to the
                    ' user and the dialog is not opened.
                    oNetLists = oCreateNets.CreateNetList(objectIdColl)
                Catch ex As CreateNetException
                    MsgBox(ex.Message, , Me.Text)
                    Return False
                End Try
                If oNetLists.Count > 0 Then Return True

                MsgBox(resManager.GetString("NoNetToDisplaySelectedSymbolsAreNotConnected"), MsgBoxStyle.OkOnly, MsgCaption)
                Return False
            Else
                Return False
            End If
        Else
            MsgBox(resManager.GetString("NoManifoldSelected"), MsgBoxStyle.OkOnly, MsgCaption)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Restores every highlighted net and switches lineweight display off again. The Load handler
    ''' had switched it on.
    ''' </summary>
    Private Sub FShowNetList_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            UnhighlighAllRows()
            ' LWDISPLAY 0 hides line weights on screen, undoing the setting made when the form
            ' loaded.
            Core.Application.SetSystemVariable("LWDISPLAY", 0)
            oEditor.UpdateScreen()
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after PrepareNetInfo has filled oNetLists. It shows line weights, fills the grid and
    ''' starts the Clear Error Flags button blinking when error markers exist.
    ''' </summary>
    Private Sub FShowNetList_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' LWDISPLAY 1 makes the LineWeight030 applied by HighLightNet visible on screen.
        Core.Application.SetSystemVariable("LWDISPLAY", 1)
        populateDataGridNet()
        UnhighlighAllRows()
        ' With no error markers in the drawing there is nothing to clear, so the button is
        ' disabled.
        If IsErrorDotsExists(objectIdColl) = False Then
            cmdClearDots.Enabled = False
        Else
            BackgroundWorker1.CancelAsync()
            If Not BackgroundWorker1.IsBusy Then BackgroundWorker1.RunWorkerAsync()
        End If
        ' From here on, edits in the grid are real user edits and CellValueChanged acts on them.
        LoadingNetList = False
    End Sub

    ''' <summary>
    ''' Blinks the Clear Error Flags button by swapping its colour every 0.8 seconds in a busy loop.
    ''' It stops when StopBlinking becomes True or after the sixth switch to the highlight colour, which
    ''' leaves the button highlighted.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim StartTime As TimeSpan = Now.TimeOfDay
        Dim B As Integer = 0
        ' B counts switches to the highlight colour. With B starting at 0, the loop ends once B
        ' reaches 6.
        While StopBlinking = False And B <= 5
            ' Whole-second values of the time of day are compared, so a swap happens once more
            ' than 0.8 s has passed since the last swap.
            If (Now.TimeOfDay.TotalSeconds - StartTime.TotalSeconds) > 0.8 Then
                If cmdClearDots.BackColor = Drawing.SystemColors.Highlight Then
                    cmdClearDots.BackColor = Me.BackColor
                Else
                    cmdClearDots.BackColor = Drawing.SystemColors.Highlight
                    B = B + 1
                End If
                StartTime = Now.TimeOfDay
            End If
        End While
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch. It loads the format file, recreates the columns, sorts and
    ''' renumbers the nets, then fills one row per net with its name, list, pressure and status
    ''' icon.
    ''' </summary>
    Private Sub populateDataGridNet()
        Dim i As Integer
        Dim rowNo As Integer
        Dim IsError As Boolean = False
        LoadingNetList = True
        ' Format loading must come first. ReadNetsListSettings reads oNetsListSetting and sets
        ' CurrentFormat, which the sort choice below needs.
        LoadNetslistFormats()
        ' Without a readable list format the user has been told so, and the grid is left empty.
        If oNetsListSetting Is Nothing OrElse oNetsListSetting.Lists.Formats Is Nothing Then Exit Sub
        ReadNetsListSettings()

        ' Sorting comes before renaming, so the NET-n numbers follow the sorted order.
        If CurrentFormat.Ascending = True Then
            SortRowsNetNameAscending()
            RenameNetsSeriallyAscending()
        Else
            SortRowsNetNameDescending()
            RenameNetsSeriallyDecending()
        End If
        ' Only the rows are cleared here. The columns were already rebuilt by
        ' ReadNetsListSettings.
        NetListDataGridView.Rows.Clear()

        For i = 0 To oNetLists.Count - 1
            Dim oNetList As NetList
            rowNo = NetListDataGridView.Rows.Add()
            oNetList = oNetLists(i)
            'Component load in Datagrid

            If CurrentFormat.UpperCase = True Then
                ' Tag and Value are set to the same name so that a later edit can compare them.
                ' CellValueChanged ignores these assignments because LoadingNetList is True.
                NetListDataGridView.Rows(rowNo).Cells("NetName").Tag = oNetList.NetName.ToUpper
                NetListDataGridView.Rows(rowNo).Cells("NetName").Value = oNetList.NetName.ToUpper
                NetListDataGridView.Rows(rowNo).Cells("NetList").Value = oNetList.NetListString.ToUpper
            Else
                NetListDataGridView.Rows(rowNo).Cells("NetName").Tag = oNetList.NetName
                NetListDataGridView.Rows(rowNo).Cells("NetName").Value = oNetList.NetName
                NetListDataGridView.Rows(rowNo).Cells("NetList").Value = oNetList.NetListString
            End If
            'Fill the pressure value when the list is created
            Try


                ' After a Recreate, OldNetPressure holds the previous pressures keyed by the old
                ' displayed names. A new net whose OldName matches gets that pressure both in the
                ' grid and on the net itself.
                If Not OldNetPressure Is Nothing Then
                    If OldNetPressure.Contains(oNetList.OldName) Then
                        ' Rows were cleared and added one per net, so i and rowNo refer to the
                        ' same row here.
                        NetListDataGridView.Rows(i).Cells("NetPressure").Value = OldNetPressure.Item(oNetList.OldName)
                        oNetList.NetPressure = CStr(OldNetPressure.Item(oNetList.OldName))
                    End If
                    ' When no pressure unit is known, the jump skips writing the unit into the
                    ' cell's Tag.
                    If pressureUnit.Trim = "" Then GoTo NotheingToddo
                    NetListDataGridView.Rows(rowNo).Cells("NetPressure").Tag = pressureUnit
                Else
                    NetListDataGridView.Rows(rowNo).Cells("NetPressure").Value = oNetList.NetPressure
                    NetListDataGridView.Rows(rowNo).Cells("NetPressure").Tag = oNetList.NetUnit
                End If

            Catch

            End Try

NotheingToddo:

            ' A net flagged with an error gets the error icon and a tooltip. Any such net disables
            ' Export and Insert below.
            If oNetList.ErrorInNet Then
                NetListDataGridView.Rows(rowNo).Cells(3).Value = My.Resources.NetErr
                IsError = True
                NetListDataGridView.Rows(rowNo).Cells(3).ToolTipText = resManager.GetString("NetListHasChanged")
            Else
                NetListDataGridView.Rows(rowNo).Cells(3).Value = My.Resources.GreenTick
                NetListDataGridView.Rows(rowNo).Cells(3).ToolTipText = String.Empty
            End If
        Next
        ' No row is selected after filling, so no net is highlighted until the user picks a row.
        NetListDataGridView.CurrentCell = Nothing
        ' Export and Insert are offered only when every net shows the green tick.
        If IsError = True Then
            cmdExport.Enabled = False
            ButtInsert.Enabled = False
            EnableRecreate()
        Else
            cmdExport.Enabled = True
            ButtInsert.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' After sorting, gives every net whose name contains "NET-" (case-sensitive) the name "NET-"
    ''' plus its 1-based position. Sorted names ["NET-3", "NET-7", "PUMP"] become ["NET-1", "NET-2",
    ''' "PUMP"], and other names are left untouched.
    ''' </summary>
    Private Sub RenameNetsSeriallyAscending()
        For i As Integer = 0 To oNetLists.Count - 1 Step 1
            Dim rowNo As Integer = i + 1
            Dim oNetList As NetList = oNetLists(i)
            Dim NewNetNames As String = "NET-" & rowNo.ToString
            ' A name is reassigned only when it differs from the new one.
            If oNetList.NetName.Contains("NET-") AndAlso oNetList.NetName <> NewNetNames Then
                oNetList.NetName = NewNetNames
            End If
        Next
    End Sub

    ''' <summary>
    ''' Descending counterpart: position 0 of 3 nets becomes NET-3, position 2 becomes NET-1. Only
    ''' names containing "NET-" are changed.
    ''' </summary>
    Private Sub RenameNetsSeriallyDecending()
        For i As Integer = 0 To oNetLists.Count - 1 Step 1
            ' Count - i numbers the nets from the highest down, matching the descending sort.
            Dim rowNo As Integer = oNetLists.Count - i
            Dim oNetList As NetList = oNetLists(i)
            Dim NewNetNames As String = "NET-" & rowNo.ToString
            If oNetList.NetName.Contains("NET-") AndAlso oNetList.NetName <> NewNetNames Then
                oNetList.NetName = NewNetNames
            End If
        Next
    End Sub


    ''' <summary>
    ''' Used to Check is String is greater in position 
    ''' </summary>
    ''' <param name="StringToComapre"></param>
    ''' <param name="StringComapreWith"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Private Function IsGreaterInPosition(ByVal StringToComapre As String, ByVal StringComapreWith As String) As Boolean

        ' Returns True when the first name should come after the second. It splits each name into
        ' a text part and a trailing or leading number, and compares numbers by value so that
        ' "NET-10" ranks after "NET-2".
        Dim StringToComapreFirstPart As String = String.Empty
        Dim StringToComapreSecondPart As String = String.Empty
        Dim StringComapreWithFirstPart As String = String.Empty
        Dim StringComapreWithSecondPart As String = String.Empty

        ' "NET-10" splits into "NET-" and "10", and "NET-2" into "NET-" and "2".
        SplitToTextAndNumberPart(StringToComapre, StringToComapreFirstPart, StringToComapreSecondPart)
        SplitToTextAndNumberPart(StringComapreWith, StringComapreWithFirstPart, StringComapreWithSecondPart)

        ' Both first parts are numbers, as in "12AB" split into "12" and "AB": the numbers decide,
        ' and the rest is compared case-insensitively only on a tie.
        If IsNumeric(StringToComapreFirstPart) And IsNumeric(StringComapreWithFirstPart) Then


            If CDbl(StringToComapreFirstPart) > CDbl(StringComapreWithFirstPart) Then
                Return True
            ElseIf CDbl(StringToComapreFirstPart) < CDbl(StringComapreWithFirstPart) Then
                Return False
            ElseIf CDbl(StringToComapreFirstPart) = CDbl(StringComapreWithFirstPart) Then

                ' On equal leading numbers, an equal remainder also gives False, so equal names
                ' are never counted as greater.
                If UCase(StringToComapreSecondPart) > UCase(StringComapreWithSecondPart) Then
                    Return True
                Else
                    Return False
                End If

            End If

        ElseIf Not (IsNumeric(StringToComapreFirstPart)) And Not IsNumeric(StringComapreWithFirstPart) Then

            If UCase(StringToComapreFirstPart) > UCase(StringComapreWithFirstPart) Then
                Return True
            ElseIf UCase(StringToComapreFirstPart) < UCase(StringComapreWithFirstPart) Then
                Return False
            ElseIf UCase(StringToComapreFirstPart) = UCase(StringComapreWithFirstPart) Then

                ' Equal text parts: numeric suffixes compare by absolute value, so "NET-10" is
                ' greater than "NET-2" because 10 > 2. Non-numeric suffixes compare as upper-cased
                ' text.
                If IsNumeric(StringToComapreSecondPart) And IsNumeric(StringComapreWithSecondPart) Then
                    If Math.Abs(CDbl(StringToComapreSecondPart)) > Math.Abs(CDbl(StringComapreWithSecondPart)) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If UCase(StringToComapreSecondPart) > UCase(StringComapreWithSecondPart) Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            End If

        Else
            ' A number-led name against a text-led name falls back to comparing the whole
            ' upper-cased strings.
            If UCase(StringToComapre) > UCase(StringComapreWith) Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' "Numeric" here means the text parses as a 32-bit Integer. "1.5" and digit strings above
    ''' 2147483647 are not numeric, while a leading sign such as "-5" is.
    ''' </summary>
    Private Function IsNumeric(ByVal Val As String) As Boolean
        Try
            Dim intNo As Integer
            ' Integer.TryParse also accepts leading or trailing white space and a leading sign.
            If Integer.TryParse(Val, intNo) Then
                Return True
            End If
            Return False
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Sort the NetList Ins Ascending Order Based on Its NetName
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SortRowsNetNameAscending()

        Dim i As Integer
        Dim j As Integer
        Dim strI As String = String.Empty
        Dim strJ As String = String.Empty
        ' Exchange sort in place: each later net is compared with the one at position i and
        ' swapped in when it belongs earlier. For n nets this takes n(n-1)/2 comparisons.
        For i = 0 To oNetLists.Count - 1
            For j = i + 1 To oNetLists.Count - 1
                strI = oNetLists(i).NetName
                strJ = oNetLists(j).NetName
                ' A True result means the net at i ranks after the net at j, so they are swapped,
                ' leaving the smaller name at i.
                If IsGreaterInPosition(strI, strJ) Then
                    'Swap the two nets
                    Dim Temp As NetList
                    Temp = oNetLists(i)
                    oNetLists(i) = oNetLists(j)
                    oNetLists(j) = Temp
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Sort the NetList Ins Descending Order Based on Its NetName
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SortRowsNetNameDescending()

        Dim i As Integer
        Dim j As Integer
        Dim strI As String = String.Empty
        Dim strJ As String = String.Empty
        ' Same exchange sort as the ascending version, with the swap test reversed.
        For i = 0 To oNetLists.Count - 1
            For j = i + 1 To oNetLists.Count - 1
                strI = oNetLists(i).NetName
                strJ = oNetLists(j).NetName
                ' The swap also happens when the two names rank equal, because IsGreaterInPosition
                ' returns False for equal names.
                If Not IsGreaterInPosition(strI, strJ) Then
                    'Swap the two nets
                    Dim Temp As NetList
                    Temp = oNetLists(i)
                    oNetLists(i) = oNetLists(j)
                    oNetLists(j) = Temp
                End If
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Reports whether any entity in the whole drawing carries "HyDrawNetListErrorDot" extended
    ''' data. The selection is not limited to the passed entities.
    ''' </summary>
    Private Function IsErrorDotsExists(ByVal objectIdColl As ObjectIdCollection) As Boolean

        Dim valFilter(0) As TypedValue
        valFilter.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetListErrorDot"), 0)
        Dim Filter As New SelectionFilter(valFilter)
        ' SelectAll with a filter searches the entire drawing database without prompting the user.
        Dim acSelRes As PromptSelectionResult = acDoc.Editor.SelectAll(Filter)
        If acSelRes.Status = PromptStatus.OK Then
            If acSelRes.Value.GetObjectIds().Count > 0 Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Compares the time of day with a start time taken just before, and swaps the Recreate
    ''' button's colour when more than 0.8 s separate them.
    ''' </summary>
    Private Sub EnableRecreate()
        Dim StartTime As TimeSpan = Now.TimeOfDay
        If (Now.TimeOfDay.TotalSeconds - StartTime.TotalSeconds) > 0.8 Then
            If BtnRecreate.BackColor = Drawing.SystemColors.Highlight Then
                BtnRecreate.BackColor = Me.BackColor
            Else
                BtnRecreate.BackColor = Drawing.SystemColors.Highlight
            End If
            StartTime = Now.TimeOfDay
        End If
    End Sub

    ''' <summary>
    ''' Rescales every error-marker block so it keeps the same size on screen at any zoom. It takes
    ''' pixels per drawing unit at the block position from the viewport in the monitor event
    ''' arguments.
    ''' </summary>
    Private Sub ResizeErrorDot(ByVal sender As Object, ByVal e As PointMonitorEventArgs)
        Dim acCurTrans As Transaction
        Dim ConversionFator As Double
        acCurTrans = acDoc.Database.TransactionManager.StartTransaction()

        Dim acDocLock As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Dim acObjID As ObjectId
        Using acDocLock

            Using acCurTrans
                Try
                    Dim BlockRef1 As BlockReference
                    Dim NewPosition As Point3d
                    Dim DotScale As Double
                    ' The drawing settings are read on every call, so a unit change in the drawing
                    ' is picked up at once.
                    DrawingSetting = HyDrawCAD2020_Utility.CUtility.ReadData(acDoc)

                    If DrawingSetting.DrawingUnit = Settings.EnumUnitType.Imperial Then
                        ' Imperial drawings use 1 / 25.4 rounded to six places, which is 0.03937.
                        ConversionFator = Math.Round((1 / 25.4), 6)
                    Else
                        ConversionFator = 1
                    End If

                    Dim valFilter(0) As TypedValue
                    valFilter.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetListErrorDot"), 0)
                    Dim Filter As New SelectionFilter(valFilter)
                    Dim acSelRes As PromptSelectionResult = acDoc.Editor.SelectAll(Filter)
                    If acSelRes.Status = PromptStatus.OK Then
                        If acSelRes.Value.GetObjectIds().Count > 0 Then
                            For Each acObjID In acSelRes.Value.GetObjectIds
                                BlockRef1 = acCurTrans.GetObject(acObjID, OpenMode.ForWrite)
                                NewPosition = BlockRef1.Position
                                ' The X count of pixels in one drawing unit at the dot's position.
                                ' A larger zoom gives a larger count and so a smaller dot scale.
                                DotScale = e.Context.DrawContext.Viewport.GetNumPixelsInUnitSquare(NewPosition).X

                                If DrawingSetting.DrawingUnit = Settings.EnumUnitType.Imperial Then
                                    ' With 30 pixels per unit, a metric dot gets 15 / 30 = 0.5. An
                                    ' imperial dot gets 381 / 30 = 12.7, and the conversion factor
                                    ' turns that into about 0.5, since 381 × 0.03937 ≈ 15.
                                    DotScale = 381 / DotScale
                                Else
                                    DotScale = (15) / DotScale
                                End If

                                ' Uniform scale in X, Y and Z, combining the zoom-based scale with
                                ' the unit conversion.
                                BlockRef1.ScaleFactors = New Scale3d(ConversionFator * DotScale)
                            Next
                        End If
                    End If
                    acCurTrans.Commit()
                    Return
                Catch ex As Exception
                    acCurTrans.Abort()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The form is hidden while the nets are rebuilt, so any selection prompts inside
    ''' RecreateNetList use the drawing window.
    ''' </summary>
    Private Sub BtnRecreate_Click(sender As System.Object, e As System.EventArgs) Handles BtnRecreate.Click
        RecreateClick = True
        UnhighlighAllRows()
        ' Highlights are removed first, while the current oNetLists still matches the grid.
        Me.Visible = False
        RecreateNetList()
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' Rebuilds the nets with CreateNetList from the same selection, then refills the grid.
    ''' Pressures typed so far are kept by matching each new net's OldName against the names shown
    ''' before the rebuild.
    ''' </summary>
    Private Sub RecreateNetList()
        Try
            Dim i As Integer
            ' Pressures are collected keyed by the net name shown in each row. Rows without a
            ' pressure are skipped, and any exception simply ends the collection.
            OldNetPressure = New Collection
            For i = 0 To NetListDataGridView.Rows.Count
                If Not NetListDataGridView.Rows(i).Cells("NetPressure").Value Is Nothing Then
                    ' Collection.Add throws on a duplicate key, and that exception ends the loop
                    ' through the surrounding Try.
                    OldNetPressure.Add(NetListDataGridView.Rows(i).Cells("NetPressure").Value, NetListDataGridView.Rows(i).Cells("NetName").Value.ToString)
                End If
            Next

        Catch
        End Try

        Dim oNewNets As New CNetList
        Dim oNewNetLists As NetLists
        ' Normally the selection from PrepareNetInfo is reused, and the user is asked to select
        ' again only when none is held.
        If objectIdColl Is Nothing Then objectIdColl = HyDrawCAD_CommonFunction.CCommand.SelectSymbolsPortConnectionLines(acDoc, True, True, True, False, "")
        If objectIdColl Is Nothing Then Exit Sub 'When user cancelled symbol and port selection before being asked to select net extents
        If objectIdColl.Count > 0 Then
            Try
                ' CreateNetList is used here rather than ReadNetList, so the nets are rebuilt from
                ' the entities instead of read back.
                oNewNetLists = oNewNets.CreateNetList(objectIdColl)
            Catch ex As CreateNetException
                MsgBox(ex.Message, , Me.Text)
                Exit Sub
            Finally
                ' The form is re-enabled whether the build succeeded or threw.
                Me.Enabled = True
            End Try
            ' A failed or empty result keeps the grid, its nets and their builder as they were
            ' before the rebuild.
            If oNewNetLists.Count = 0 Then
                MsgBox(resManager.GetString("NoNetToDispaySelectedSymbolsAreNotConnected"), MsgBoxStyle.OkOnly, MsgCaption)
                Exit Sub
            End If
            oCreateNets = oNewNets
            oNetLists = oNewNetLists
            cmdClearDots.Enabled = True
            populateDataGridNet()
            ' Cleared so a later populateDataGridNet takes pressures from the nets themselves.
            OldNetPressure = Nothing
            If IsErrorDotsExists(objectIdColl) = False Then
                cmdClearDots.Enabled = False
            Else
                BackgroundWorker1.CancelAsync()
                If Not BackgroundWorker1.IsBusy Then BackgroundWorker1.RunWorkerAsync()
            End If

            'Doon't fire cell value changed event when the netlist datagrid is being loaded
            LoadingNetList = False
        End If
    End Sub

    ''' <summary>
    ''' Closes without calling SaveNetInfoInDrawing or AssignNetPressureToEntities, so renames and
    ''' pressures entered in the dialog are not written to the drawing.
    ''' </summary>
    Private Sub ButCancel_Click(sender As System.Object, e As System.EventArgs) Handles ButCancel.Click
        Try
            UnhighlighAllRows()
            oEditor.UpdateScreen()
            Me.Close()
        Catch ex As Exception
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Points the data, title and header cell styles of the table style at the drawing's "Standard"
    ''' text style.
    ''' </summary>
    Private Sub SetTableTextStyle(ByVal acDoc As Document, ByVal acTrans As Transaction, ByVal acTableStyle As TableStyle)
        Dim acTextStyleTbl As TextStyleTable
        acTextStyleTbl = acTrans.GetObject(acDoc.Database.TextStyleTableId, OpenMode.ForRead)
        Dim acTextStyleTblRecId As ObjectId = acTextStyleTbl("Standard")
        acTableStyle.SetTextStyle(acTextStyleTblRecId, "_DATA")
        acTableStyle.SetTextStyle(acTextStyleTblRecId, "_TITLE")
        acTableStyle.SetTextStyle(acTextStyleTblRecId, "_HEADER")
    End Sub

    ''' <summary>
    ''' Inserts one drawing table holding as many of the remaining grid rows as fit in the height of
    ''' a rectangle the user picks. ButtInsert_Click calls it repeatedly until all rows are placed
    ''' or the user cancels a point prompt, which sets UserCancelled.
    ''' </summary>
    Private Sub InsertNetList(ByRef UserCancelled As Boolean)

        Dim acCurDb As Database
        Dim acDoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = acDoc.Editor
        Dim SelTopLeftPoint As PromptPointResult
        Dim ptop3d As Point3d

        acCurDb = acDoc.Database
        Dim acTrans As Transaction
        Dim acDocLock As DocumentLock

        Dim promTopLeftOpt As New PromptPointOptions(vbLf & resManager.GetString("SelectAreaToCreateNetListSpecifyFirstCorner"))

        ' The first corner is asked with GetPoint. The opposite corner is asked with GetCorner,
        ' which draws a rubber-band rectangle from it.
        SelTopLeftPoint = ed.GetPoint(promTopLeftOpt)
        If SelTopLeftPoint.Status <> PromptStatus.OK Then
            UserCancelled = True
            acedPostCommandPrompt()
            Exit Sub
        End If
        ptop3d = SelTopLeftPoint.Value
        Dim promBottomRightOpt As New PromptCornerOptions(vbLf & resManager.GetString("SpecifyOppositeCorner"), ptop3d)
        SelTopLeftPoint = ed.GetCorner(promBottomRightOpt)
        If SelTopLeftPoint.Status <> PromptStatus.OK Then
            UserCancelled = True
            acedPostCommandPrompt()
            Exit Sub
        End If
        acedPostCommandPrompt()

        ' The vertical size of the picked rectangle limits the table height. Picking corners 40
        ' units apart allows rows to be added until the laid-out table is at least 40 units high.
        Dim DistanceToScroll As Double = Math.Abs(ptop3d.Y - SelTopLeftPoint.Value.Y)

        ' The higher of the two corners becomes the table position, whichever corner was picked
        ' first.
        If ptop3d.Y < SelTopLeftPoint.Value.Y Then
            ptop3d = SelTopLeftPoint.Value
        End If

        acTrans = acCurDb.TransactionManager.StartTransaction
        acDocLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

        Using acDocLock
            Using acTrans
                Try
                    DrawingSetting = New Settings
                    ' Text height comes from the current format, in inches for imperial drawings
                    ' and millimetres otherwise. DrawingUnit is set for the margin code in the
                    ' style routines.
                    DrawingSetting = CUtility.ReadData(Core.Application.DocumentManager.MdiActiveDocument)

                    If DrawingSetting.DrawingUnit = Settings.EnumUnitType.Imperial Then
                        ' Must be set before the table style is updated or created, since both
                        ' write textHeight into the style.
                        textHeight = CType(CurrentFormat.TextSizeInch, Double)
                        DrawingUnit = 1
                    Else
                        textHeight = CType(CurrentFormat.TextSizeMM, Double)
                        DrawingUnit = 2
                    End If
                    Dim acBlockTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

                    Dim acDicTableStyle As DBDictionary = acTrans.GetObject(acDoc.Database.TableStyleDictionaryId, OpenMode.ForRead)
                    Dim acTableStyle As TableStyle
                    Dim acTableStyleID As ObjectId
                    ' DBDictionary.GetAt throws when the key is missing. The first insertion
                    ' therefore lands in the Catch, which creates the "HyDraw Net List" style;
                    ' later insertions update the existing style.
                    Try
                        acTableStyleID = acDicTableStyle.GetAt("HyDraw Net List")
                        acTableStyle = acTrans.GetObject(acTableStyleID, OpenMode.ForWrite)
                        Call UpdateTableStyleProperties(acTableStyle)
                        SetTableTextStyle(acDoc, acTrans, acTableStyle)
                    Catch ex As Exception
                        ' The dictionary was opened for read and has to be upgraded before a new
                        ' entry can be added.
                        acDicTableStyle.UpgradeOpen()
                        acTableStyle = New TableStyle
                        acTableStyleID = acDicTableStyle.SetAt("HyDraw Net List", acTableStyle)
                        Call SetTableStyleProperties(acTableStyle)
                        SetTableTextStyle(acDoc, acTrans, acTableStyle)
                        acTrans.AddNewlyCreatedDBObject(acTableStyle, True)
                    End Try
                    Dim acBlockTblRec As BlockTableRecord
                    acBlockTblRec = acTrans.GetObject(acBlockTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

                    ' A new table is placed at the top corner and uses the net list table style.
                    ' Its columns are sized from oArrayofWidth.
                    Dim netlistlistTable As New Table
                    netlistlistTable.TableStyle = acTableStyleID
                    netlistlistTable.Position = ptop3d


                    ' Heading "Above": the header text goes into row 0, and data rows are inserted
                    ' below it starting at row 1.
                    If CurrentFormat.Heading = "Above" Then

                        netlistlistTable.Cells(0, -1).Style = "_HEADER"

                        For i As Integer = 0 To NetListDataGridView.ColumnCount - 2
                            If i = 0 Then
                                ' Column 0 is resized in place; every further column is inserted
                                ' with its width from the format.
                                netlistlistTable.Columns(i).Width = oArrayofWidth(i)
                                netlistlistTable.Cells(0, i).TextString = NetListDataGridView.Columns(i).HeaderText
                            Else
                                netlistlistTable.InsertColumns(i, oArrayofWidth(i), 1)
                                netlistlistTable.Cells(0, i).TextString = NetListDataGridView.Columns(i).HeaderText
                            End If
                        Next

                        CellRange.Create(netlistlistTable, 0, 0, netlistlistTable.Rows.Count - 1, netlistlistTable.Columns.Count - 1)
                        Dim NooFRowsAddedToTable As Integer = 1
                        ' Starts at the first grid row not yet placed by an earlier call.
                        For i As Integer = noOfRowsCreated To Me.NetListDataGridView.RowCount - 1
                            netlistlistTable.GenerateLayout()

                            ' Layout is regenerated before the check so Height is current. The i >
                            ' noOfRowsCreated part ensures at least one data row goes into every
                            ' table, so each call makes progress.
                            If DistanceToScroll <= netlistlistTable.Height And i > noOfRowsCreated Then
                                Exit For
                            End If

                            ' One row is inserted per grid row. The 0.25 height is the row height
                            ' passed at insertion.
                            netlistlistTable.InsertRows(NooFRowsAddedToTable, 0.25, 1)

                            For j As Integer = 0 To NetListDataGridView.ColumnCount - 2
                                If NetListDataGridView.Rows(i).Cells(j).Value IsNot Nothing Then
                                    netlistlistTable.Cells(NooFRowsAddedToTable, j).TextString = NetListDataGridView.Rows(i).Cells(j).Value.ToString()
                                Else
                                    netlistlistTable.Cells(NooFRowsAddedToTable, j).TextString = String.Empty
                                End If

                            Next
                            NooFRowsAddedToTable = NooFRowsAddedToTable + 1
                        Next
                    ElseIf CurrentFormat.Heading = "Below" Then
                        ' Heading "Below": each grid row writes into the row above the one just
                        ' inserted. Data therefore starts in row 0, and the last row is left for
                        ' the header.
                        netlistlistTable.Cells(0, -1).Style = "_HEADER"
                        For i As Integer = 0 To NetListDataGridView.ColumnCount - 2
                            If i = 0 Then
                                netlistlistTable.Columns(i).Width = oArrayofWidth(i)
                            Else
                                netlistlistTable.InsertColumns(i, oArrayofWidth(i), 1)
                            End If
                        Next

                        'Last row of Table => Header
                        CellRange.Create(netlistlistTable, 0, 0, netlistlistTable.Rows.Count - 1, netlistlistTable.Columns.Count - 1)
                        Dim NooFRowsAddedToTable As Integer = 1
                        For i As Integer = noOfRowsCreated To Me.NetListDataGridView.RowCount - 1
                            netlistlistTable.GenerateLayout()

                            If DistanceToScroll <= netlistlistTable.Height And i > noOfRowsCreated Then
                                Exit For
                            End If

                            ' With two data rows the table goes from [row 0] to [row 0, new row 1]
                            ' to [row 0, row 1, new row 2]. Data fills rows 0 and 1, and row 2
                            ' takes the header.
                            netlistlistTable.InsertRows(NooFRowsAddedToTable, 0.25, 1)

                            For j As Integer = 0 To NetListDataGridView.ColumnCount - 2
                                If NetListDataGridView.Rows(i).Cells(j).Value IsNot Nothing Then
                                    ' NooFRowsAddedToTable - 1 is the row just before the newly
                                    ' inserted one.
                                    netlistlistTable.Cells(NooFRowsAddedToTable - 1, j).TextString = NetListDataGridView.Rows(i).Cells(j).Value.ToString()
                                Else
                                    netlistlistTable.Cells(NooFRowsAddedToTable - 1, j).TextString = String.Empty
                                End If

                            Next
                            NooFRowsAddedToTable = NooFRowsAddedToTable + 1
                        Next
                        ' The header texts go into the last row once all data rows are placed.
                        For j As Integer = 0 To NetListDataGridView.ColumnCount - 2
                            netlistlistTable.Cells(netlistlistTable.Rows.Count - 1, j).TextString = NetListDataGridView.Columns(j).HeaderText
                        Next
                    Else

                        ' No heading: the first grid row goes into the table's existing row 0, and
                        ' only later rows insert a new row.
                        netlistlistTable.Cells(0, -1).Style = "_HEADER"
                        For i As Integer = 0 To NetListDataGridView.ColumnCount - 2
                            If i = 0 Then
                                netlistlistTable.Columns(i).Width = oArrayofWidth(i)
                            Else
                                netlistlistTable.InsertColumns(i, oArrayofWidth(i), 1)
                            End If
                        Next
                        CellRange.Create(netlistlistTable, 0, 0, netlistlistTable.Rows.Count - 1, netlistlistTable.Columns.Count - 1)
                        ' Starting at 0 means the first data row reuses row 0 instead of inserting
                        ' one.
                        Dim NooFRowsAddedToTable As Integer = 0
                        For i As Integer = noOfRowsCreated To Me.NetListDataGridView.RowCount - 1

                            netlistlistTable.GenerateLayout()

                            If DistanceToScroll <= netlistlistTable.Height And i > noOfRowsCreated Then
                                Exit For
                            End If

                            ' Rows are inserted from the second data row onward, because row 0
                            ' already exists.
                            If NooFRowsAddedToTable > 0 Then
                                netlistlistTable.InsertRows(NooFRowsAddedToTable, 0.25, 1)
                            End If

                            For j As Integer = 0 To Me.NetListDataGridView.ColumnCount - 2
                                If NetListDataGridView.Rows(i).Cells(j).Value IsNot Nothing Then
                                    netlistlistTable.Cells(NooFRowsAddedToTable, j).TextString = NetListDataGridView.Rows(i).Cells(j).Value.ToString()
                                Else
                                    netlistlistTable.Cells(NooFRowsAddedToTable, j).TextString = String.Empty
                                End If

                            Next
                            NooFRowsAddedToTable = NooFRowsAddedToTable + 1
                        Next

                    End If

                    ' Column alignment comes from the format: 0 bottom-left, 1 bottom-centre, 2
                    ' bottom-right. Missing keys and any other code fall back to bottom-left.
                    Dim Alignmen As Integer = 0
                    For Index As Integer = 0 To (Me.NetListDataGridView.ColumnCount - 2) Step 1
                        Alignmen = 0
                        If AlignmentHashTable.Contains("Key" & Me.NetListDataGridView.Columns(Index).Name.ToUpper(resManager.GetEnCurrentCulture)) = True Then
                            Alignmen = CInt(AlignmentHashTable.Item("Key" & Me.NetListDataGridView.Columns(Index).Name.ToUpper(resManager.GetEnCurrentCulture)))
                        End If
                        ' The key is built from the grid column's Name, which ReadNetsListSettings
                        ' set to the format's internal name, matching the keys it stored.
                        Select Case Alignmen
                            Case 0
                                netlistlistTable.Columns(Index).Alignment = CellAlignment.BottomLeft
                            Case 1
                                netlistlistTable.Columns(Index).Alignment = CellAlignment.BottomCenter
                            Case 2
                                netlistlistTable.Columns(Index).Alignment = CellAlignment.BottomRight
                            Case Else
                                netlistlistTable.Columns(Index).Alignment = CellAlignment.BottomLeft
                        End Select
                    Next

                    ' With a heading, one table row is the header, so one fewer grid row was
                    ' placed. A header plus 4 data rows advances noOfRowsCreated by 4.
                    If CurrentFormat.Heading = "Above" Or CurrentFormat.Heading = "Below" Then
                        noOfRowsCreated += netlistlistTable.Rows.Count - 1
                    Else
                        noOfRowsCreated += netlistlistTable.Rows.Count
                    End If

                    ' Row styles and data-row alignment are applied after the rows are filled and
                    ' counted.
                    Call SetAllignmentForCell(netlistlistTable, CurrentFormat.Heading)

                    ' Every cell, header included, gets the format's text height.
                    CellRange.Create(netlistlistTable, 0, 0, netlistlistTable.Rows.Count - 1, netlistlistTable.Columns.Count - 1).TextHeight = textHeight
                    netlistlistTable.GenerateLayout()
                    acBlockTblRec.AppendEntity(netlistlistTable)
                    acTrans.AddNewlyCreatedDBObject(netlistlistTable, True)
                    acTrans.Commit()

                Catch ex As Exception
                    acTrans.Abort()
                    Exit Sub
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Gives the header row the header style and the data rows next to it the data style, then
    ''' re-applies each column's alignment to those data cells. Headings other than "Above" and
    ''' "Below" are left unchanged here.
    ''' </summary>
    Private Sub SetAllignmentForCell(ByRef netlistlistTable As Table, ByVal HeadingStyle As String)
        Dim Alignmen As Integer = 0
        Try
            ' With the header on top, row 1 is the first data row.
            If HeadingStyle = "Above" Then
                netlistlistTable.Rows(0).Style = "_HEADER"
                netlistlistTable.Rows(1).Style = "_DATA"
                For i As Integer = 0 To (Me.NetListDataGridView.ColumnCount - 2) Step 1
                    Alignmen = 0
                    If AlignmentHashTable.Contains("Key" & Me.NetListDataGridView.Columns(i).Name.ToUpper(resManager.GetEnCurrentCulture)) = True Then
                        Alignmen = CInt(AlignmentHashTable.Item("Key" & Me.NetListDataGridView.Columns(i).Name.ToUpper(resManager.GetEnCurrentCulture)))
                    End If

                    Select Case Alignmen
                        Case 0
                            netlistlistTable.Cells(1, i).Alignment = CellAlignment.BottomLeft
                        Case 1
                            netlistlistTable.Cells(1, i).Alignment = CellAlignment.BottomCenter
                        Case 2
                            netlistlistTable.Cells(1, i).Alignment = CellAlignment.BottomRight
                        Case Else
                            netlistlistTable.Cells(1, i).Alignment = CellAlignment.BottomLeft
                    End Select
                Next

            ElseIf HeadingStyle = "Below" Then

                ' With the header at the bottom, the last row is the header. Row 0 and the row
                ' just above the header are the outer data rows.
                netlistlistTable.Rows(netlistlistTable.Rows.Count - 1).Style = "_HEADER"
                netlistlistTable.Rows(netlistlistTable.Rows.Count - 2).Style = "_DATA"
                netlistlistTable.Rows(0).Style = "_DATA"
                For i As Integer = 0 To (Me.NetListDataGridView.ColumnCount - 2) Step 1
                    Alignmen = 0
                    If AlignmentHashTable.Contains("Key" & Me.NetListDataGridView.Columns(i).Name.ToUpper(resManager.GetEnCurrentCulture)) = True Then
                        Alignmen = CInt(AlignmentHashTable.Item("Key" & Me.NetListDataGridView.Columns(i).Name.ToUpper(resManager.GetEnCurrentCulture)))
                    End If
                    Select Case Alignmen
                        Case 0
                            netlistlistTable.Cells(0, i).Alignment = CellAlignment.BottomLeft
                            netlistlistTable.Cells(netlistlistTable.Rows.Count - 2, i).Alignment = CellAlignment.BottomLeft
                        Case 1
                            netlistlistTable.Cells(0, i).Alignment = CellAlignment.BottomCenter
                            netlistlistTable.Cells(netlistlistTable.Rows.Count - 2, i).Alignment = CellAlignment.BottomCenter
                        Case 2
                            netlistlistTable.Cells(0, i).Alignment = CellAlignment.BottomRight
                            netlistlistTable.Cells(netlistlistTable.Rows.Count - 2, i).Alignment = CellAlignment.BottomRight
                        Case Else
                            netlistlistTable.Cells(0, i).Alignment = CellAlignment.BottomLeft
                            netlistlistTable.Cells(netlistlistTable.Rows.Count - 2, i).Alignment = CellAlignment.BottomLeft

                    End Select

                Next

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Estimates a column width in drawing units. It measures the longest text in the column by
    ''' character count with a DBText at the current text height, then adds two text heights of
    ''' padding.
    ''' </summary>
    Private Function GetColWidth(ByVal ColIndex As Integer) As Double
        Dim acDBText As DBText = New DBText()
        acDBText.Height = textHeight
        acDBText.TextString = NetListDataGridView.Columns(ColIndex).HeaderText
        acDBText.SetDatabaseDefaults()
        Dim ColWidth As Double
        Dim i As Integer
        Dim CellValue As String
        For i = 0 To NetListDataGridView.RowCount - 1
            CellValue = NetListDataGridView.Rows(i).Cells(ColIndex).Value.ToString()
            ' Only length in characters is compared, so the measured string is the longest one,
            ' not necessarily the widest when drawn.
            If CellValue.Length > acDBText.TextString.Length Then acDBText.TextString = CellValue
        Next
        ' The width of the text's extents plus one text height on each side. Text 20 units wide at
        ' height 2.5 gives 25.
        ColWidth = acDBText.GeometricExtents.MaxPoint.X - acDBText.GeometricExtents.MinPoint.X + (textHeight * 2)

        Return ColWidth
    End Function

    ''' <summary>
    ''' Brings an existing net list table style in line with the current text height and unit. Cell
    ''' margins on all sides of the data, title and header styles become 1 in metric drawings and 1
    ''' / 25 in imperial ones.
    ''' </summary>
    Private Sub UpdateTableStyleProperties(ByRef acTableStyle As TableStyle)

        acTableStyle.SetTextHeight(textHeight, RowType.DataRow)
        acTableStyle.SetTextHeight(textHeight, RowType.TitleRow)
        acTableStyle.SetTextHeight(textHeight, RowType.HeaderRow)
        '1 inch
        Dim MarginVal As Double = 1

        ' DrawingUnit 1 means imperial, as set in InsertNetList, so the margin becomes 0.04.
        If DrawingUnit = 1 Then
            MarginVal = 1 / 25
        End If

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_DATA")

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_TITLE")

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_HEADER")

    End Sub

    ''' <summary>
    ''' Configures a newly created net list table style. It sets the same text heights and margins
    ''' as UpdateTableStyleProperties, plus a localised description and a hidden title row.
    ''' </summary>
    Private Sub SetTableStyleProperties(ByVal acTableStyle As TableStyle)

        acTableStyle.Description = resManager.GetString("StyleForHydrawNetList")
        ' With the title suppressed, the first table row is a header or data row, which is what
        ' InsertNetList writes into.
        acTableStyle.IsTitleSuppressed = True

        acTableStyle.SetTextHeight(textHeight, RowType.DataRow)
        acTableStyle.SetTextHeight(textHeight, RowType.TitleRow)
        acTableStyle.SetTextHeight(textHeight, RowType.HeaderRow)

        '1 inch
        Dim MarginVal As Double = 1

        If DrawingUnit = 1 Then
            MarginVal = 1 / 25
        End If

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_DATA")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_DATA")

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_TITLE")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_TITLE")

        acTableStyle.SetMargin(CellMargins.Top, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Bottom, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Left, MarginVal, "_HEADER")
        acTableStyle.SetMargin(CellMargins.Right, MarginVal, "_HEADER")

    End Sub

    ''' <summary>
    ''' The form hides so the user can pick corners in the drawing. Each pass inserts one table, and
    ''' the loop ends when all grid rows are placed or the user cancels a point prompt.
    ''' </summary>
    Private Sub ButtInsert_Click(sender As System.Object, e As System.EventArgs) Handles ButtInsert.Click
        Me.Hide()

        ' Starting from grid row 0 means a new insertion always places the whole list again from
        ' its first row.
        noOfRowsCreated = 0
        Dim UserCancelled As Boolean = False

        ' InsertNetList advances noOfRowsCreated on each successful table, so the loop moves
        ' through the list one table at a time.
        While noOfRowsCreated < Me.NetListDataGridView.RowCount And Not UserCancelled
            InsertNetList(UserCancelled)
        End While
        Me.Show()
    End Sub

    ''' <summary>
    ''' Three-way version of IsGreaterInPosition, returning 1, -1 or 0 with the same split into text
    ''' and number parts. "NET-2" against "NET-10" gives -1.
    ''' </summary>
    Private Function CompareNetName(strA As String, strB As String) As Integer

        Dim StringToComapreFirstPart As String = String.Empty
        Dim StringToComapreSecondPart As String = String.Empty
        Dim StringComapreWithFirstPart As String = String.Empty
        Dim StringComapreWithSecondPart As String = String.Empty

        SplitToTextAndNumberPart(strA, StringToComapreFirstPart, StringToComapreSecondPart)
        SplitToTextAndNumberPart(strB, StringComapreWithFirstPart, StringComapreWithSecondPart)

        If IsNumeric(StringToComapreFirstPart) And IsNumeric(StringComapreWithFirstPart) Then


            If CDbl(StringToComapreFirstPart) > CDbl(StringComapreWithFirstPart) Then
                Return 1
            ElseIf CDbl(StringToComapreFirstPart) < CDbl(StringComapreWithFirstPart) Then
                Return -1
            ElseIf CDbl(StringToComapreFirstPart) = CDbl(StringComapreWithFirstPart) Then

                Return String.Compare(StringToComapreSecondPart, StringComapreWithSecondPart, True)

            End If

        ElseIf Not (IsNumeric(StringToComapreFirstPart)) And Not IsNumeric(StringComapreWithFirstPart) Then

            If UCase(StringToComapreFirstPart) > UCase(StringComapreWithFirstPart) Then
                Return 1
            ElseIf UCase(StringToComapreFirstPart) < UCase(StringComapreWithFirstPart) Then
                Return -1
            ElseIf UCase(StringToComapreFirstPart) = UCase(StringComapreWithFirstPart) Then

                If IsNumeric(StringToComapreSecondPart) And IsNumeric(StringComapreWithSecondPart) Then
                    ' Equal absolute suffixes compare as 0, so "NET-5" and "net-5" are equal here.
                    If Math.Abs(CDbl(StringToComapreSecondPart)).Equals(Math.Abs(CDbl(StringComapreWithSecondPart))) Then Return 0
                    If Math.Abs(CDbl(StringToComapreSecondPart)) > Math.Abs(CDbl(StringComapreWithSecondPart)) Then
                        Return 1
                    ElseIf Math.Abs(CDbl(StringToComapreSecondPart)) < Math.Abs(CDbl(StringComapreWithSecondPart)) Then
                        Return -1
                    End If
                Else
                    ' Equal text parts with non-numeric suffixes compare the whole names
                    ' case-insensitively.
                    Return String.Compare(strA, strB, True)
                End If

            End If

        Else

            Return String.Compare(strA, strB, True)
        End If

    End Function

    ''' <summary>
    ''' Splits a trimmed name into a leading number and the rest, or into leading text and a
    ''' trailing number. Text with no number at either end goes whole into FirstPart. "12AB" gives
    ''' "12" and "AB"; "NET-10" gives "NET-" and "10".
    ''' </summary>
    Private Sub SplitToTextAndNumberPart(ByVal TextToSplit As String, ByRef FirstPart As String, ByRef SecondPart As String)
        Dim iCount As Integer
        Dim intLenght As Integer

        FirstPart = ""
        SecondPart = ""

        TextToSplit = Trim(TextToSplit)
        intLenght = Len(TextToSplit)

        ' A fully numeric name, or an empty one, goes whole into FirstPart and leaves SecondPart
        ' empty.
        If IsCompleteStringNumeric(TextToSplit) Then
            FirstPart = TextToSplit
        ElseIf IsNumeric(SubStringFromLeft(TextToSplit, 1)) Then

            ' Grows the leading number one character at a time while every prefix parses and its
            ' last character is a digit. "12AB" keeps "12" and stops at "12A".
            For iCount = 1 To intLenght
                ' Checking the prefix's last character stops at characters that Integer.TryParse
                ' would accept inside a number, such as trailing space.
                If IsNumeric(SubStringFromLeft(TextToSplit, iCount)) And IsNumeric(SubStringFromRight(SubStringFromLeft(TextToSplit, iCount), 1)) Then
                    FirstPart = SubStringFromLeft(TextToSplit, iCount)
                    SecondPart = SubStringFromRight(TextToSplit, intLenght - iCount)
                Else
                    Exit For
                End If
            Next

        ElseIf IsNumeric(SubStringFromRight(TextToSplit, 1)) Then

            ' Grows the trailing number from the right. For "NET-10", the suffixes "0" and "10"
            ' qualify, but "-10" is rejected because its first character "-" does not parse on its
            ' own, so the sign stays in the text part.
            For iCount = 1 To intLenght
                ' Without the first-character test, "-10" would parse as a number and become the
                ' suffix.
                If IsNumeric(SubStringFromRight(TextToSplit, iCount)) And IsNumeric(SubStringFromLeft(SubStringFromRight(TextToSplit, iCount), 1)) Then
                    SecondPart = SubStringFromRight(TextToSplit, iCount)
                    FirstPart = SubStringFromLeft(TextToSplit, intLenght - iCount)
                Else
                    Exit For
                End If
            Next

        Else

            FirstPart = TextToSplit
        End If
    End Sub


    ''' <summary>
    ''' True only when every prefix parses as an Integer, which rules out a leading sign: "-5" fails
    ''' at "-". An empty string returns True because the loop never runs.
    ''' </summary>
    Private Function IsCompleteStringNumeric(ByRef StrToCheck As String) As Boolean
        Dim iCount As Integer
        Dim LenToCheck As Integer
        LenToCheck = Len(StrToCheck)
        For iCount = 1 To LenToCheck
            ' Testing each prefix means a non-digit anywhere makes the string non-numeric.
            If Not IsNumeric(SubStringFromLeft(StrToCheck, iCount)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Leftmost Length characters. Substring throws if Length exceeds the text length, and the
    ''' callers keep Length between 1 and the length.
    ''' </summary>
    Private Function SubStringFromLeft(ByVal Text As String, ByVal Length As Integer) As String
        SubStringFromLeft = Text.Substring(0, Length)
    End Function

    ''' <summary>
    ''' Rightmost Length characters. "NET-10" with Length 2 gives "10".
    ''' </summary>
    Private Function SubStringFromRight(ByVal Text As String, ByVal Length As Integer) As String
        SubStringFromRight = Text.Substring(Text.Length - Length, Length)
    End Function

    ''' <summary>
    ''' All grid columns are created with SortMode NotSortable, so the row order comes from the net
    ''' sorting in populateDataGridNet and not from this handler.
    ''' </summary>
    Private Sub NetListDataGridView_SortCompare(sender As System.Object, e As System.Windows.Forms.DataGridViewSortCompareEventArgs) Handles NetListDataGridView.SortCompare

    End Sub

    ''' <summary>
    ''' Clearing myInstance lets GetInstance create a new dialog next time.
    ''' </summary>
    Private Sub FShowNetList_Disposed(sender As System.Object, e As System.EventArgs) Handles Me.Disposed
        oNetsListSetting = Nothing
        myInstance = Nothing
    End Sub

    ''' <summary>
    ''' The form is positioned through the utility once it is first shown.
    ''' </summary>
    Private Sub FShowNetList_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        Call HyDrawCAD2020_Utility.CUtility.GetFormLocationAsPerScreen(Me)
    End Sub

#End Region

#Region "Read NetsList Formats"

    ''' <summary>
    ''' Deserialises the list settings XML from the utility's settings file path into
    ''' oNetsListSetting. If the file cannot be read, or it holds no formats, the user is told and
    ''' oNetsListSetting is left as it was.
    ''' </summary>
    Private Sub LoadNetslistFormats()
        Dim oUtility As New HyDrawCAD2020_Utility.CUtility()
        ' The serializer is typed to ListSettings, so the XML root must map to that class.
        Dim oSerializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ListSettings))
        Dim listSettingFilePath As String
        Dim reader As StreamReader = Nothing

        listSettingFilePath = oUtility.ListsSettingsFile

        Dim DefaultFormat As Integer = 0

        Try
            ' Any read or deserialisation failure, such as a missing or malformed file, lands in
            ' the Catch.
            reader = New StreamReader(listSettingFilePath)
            oNetsListSetting = CType(oSerializer.Deserialize(reader), ListSettings)
            reader.Close()
        Catch ex As Exception
            MsgBox(resManager.GetString("NoNetsListFormatExistsCreateAPartsListFormatAndTryAgain"), MsgBoxStyle.OkOnly)
            Exit Sub
        End Try

        ' A settings file without formats is reported the same way as a missing file.
        If oNetsListSetting.Lists.Formats Is Nothing Then
            MsgBox(resManager.GetString("NoNetsListFormatExistsCreateAPartsListFormatAndTryAgain"), MsgBoxStyle.OkOnly)
            Exit Sub
        End If
        'Here we Get the index of default PartsList format for the specific document

        Dim DefaultFormatName As String

        DefaultFormat = 0

        ' The "NetsList" entry names its default format. The loop below finds the index of the
        ' last format whose trimmed name matches it.
        DefaultFormatName = oNetsListSetting.Lists.Item("NetsList").DefaultFormat

        Dim FormatsArray As Formats()

        FormatsArray = oNetsListSetting.Lists.Item("NetsList").Format
        For i As Integer = 0 To FormatsArray.Length - 1
            If FormatsArray(i).Name.Trim = DefaultFormatName.Trim Then
                DefaultFormat = i
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Chooses the format for the nets list and rebuilds the grid columns from it. It also records
    ''' alignments and widths for export and insertion and finds the display name of the pressure
    ''' unit.
    ''' </summary>
    Private Sub ReadNetsListSettings()
        Dim oSettings As Settings

        oSettings = CUtility.ReadData(Core.Application.DocumentManager.MdiActiveDocument)

        Dim DefaultFormatName As String
        DefaultFormatName = oNetsListSetting.Lists.Item("NetsList").DefaultFormat

        Dim FormatsArray As Formats()

        FormatsArray = oNetsListSetting.Lists.Item("NetsList").Format

        Dim j As Integer
        For j = 0 To FormatsArray.Length - 1
            ' Names are compared after trimming, and the first match wins.
            If FormatsArray(j).Name.Trim = DefaultFormatName.Trim Then
                selectedColumns = FormatsArray(j).Columns
                CurrentFormat = FormatsArray(j)
                Exit For
            End If
        Next

        ' When no format matches the default name, the first format is used.
        If CurrentFormat Is Nothing Then
            CurrentFormat = FormatsArray(0)
            selectedColumns = FormatsArray(0).Columns
        End If


        ' The designer-made columns are removed. From here on, the grid columns are exactly those
        ' of the format plus the Status column.
        NetListDataGridView.Columns.Clear()
        AlignmentHashTable = New Hashtable

        'Fill the Widths of Columns in the array oArrayofwidth
        ReDim oArrayofWidth(selectedColumns.Length - 1)
        Dim ColIndex As Integer
        ' Columns with a blank internal name get no grid column, no alignment entry and no width.
        For ColIndex = 0 To selectedColumns.Length - 1
            If selectedColumns(ColIndex).InternalName <> String.Empty Then
                Dim NewColIndex As Integer
                ' The column Name is the format's internal name, such as "NetName", "NetList" or
                ' "NetPressure". Other code looks cells up by these names, so the format must use
                ' them.
                NewColIndex = NetListDataGridView.Columns.Add(selectedColumns(ColIndex).InternalName, selectedColumns(ColIndex).Name)
                'Set the properties of the column

                'Minmun Width to all the columns Within the List
                NetListDataGridView.Columns(NewColIndex).MinimumWidth = 120
                If selectedColumns(ColIndex).IntColAlignment = 0 Then
                    NetListDataGridView.Columns(NewColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    NetListDataGridView.Columns(NewColIndex).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                ElseIf selectedColumns(ColIndex).IntColAlignment = 1 Then
                    NetListDataGridView.Columns(NewColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    NetListDataGridView.Columns(NewColIndex).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                Else
                    NetListDataGridView.Columns(NewColIndex).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    NetListDataGridView.Columns(NewColIndex).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                ' The NetList column fills the remaining width of the grid.
                If selectedColumns(ColIndex).InternalName = "NetList" Then
                    NetListDataGridView.Columns(NewColIndex).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                End If

                ' Only NetName and NetPressure are editable. Every other format column is
                ' read-only.
                If selectedColumns(ColIndex).InternalName = "NetName" Then
                    NetListDataGridView.Columns(NewColIndex).ReadOnly = False
                ElseIf selectedColumns(ColIndex).InternalName = "NetPressure" Then
                    NetListDataGridView.Columns(NewColIndex).ReadOnly = False
                    NetListDataGridView.Columns(NewColIndex).Width = 140
                    ' The unit system is created for the active document to look up the pressure
                    ' unit that matches the drawing's unit type.
                    Dim oDrawingUnit As New HyDrawCAD2020_Utility.HyDrawUnits(Core.Application.DocumentManager.MdiActiveDocument, False)
                    If oSettings.DrawingUnit = Settings.EnumUnitType.Imperial Then
                        pressureUnit = oDrawingUnit.Categories.UnitByInternalName("Pressure").PrimaryUnitImperial
                    Else
                        pressureUnit = oDrawingUnit.Categories.UnitByInternalName("Pressure").PrimaryUnitMetric

                    End If


                    Try
                        ' The internal unit name is turned into its display name. If that lookup
                        ' throws, the internal name is kept.
                        pressureUnit = oDrawingUnit.Categories.UnitByInternalName("Pressure").UnitByInternalName(pressureUnit).DisplayName
                    Catch ex As Exception

                    End Try


                    ' A known unit is appended to the pressure header as "<header> (<unit display
                    ' name>)".
                    If pressureUnit <> String.Empty Then
                        NetListDataGridView.Columns(NewColIndex).HeaderText &= " (" & pressureUnit & ")"
                    Else
                        NetListDataGridView.Columns(NewColIndex).HeaderText = NetListDataGridView.Columns(NewColIndex).HeaderText
                    End If

                    oDrawingUnit = Nothing

                Else
                    NetListDataGridView.Columns(NewColIndex).ReadOnly = True
                End If

                ' The upper-case option also applies to the headers, and so to the header texts
                ' exported to Excel and drawn in tables.
                If CurrentFormat.UpperCase = True Then
                    NetListDataGridView.Columns(NewColIndex).HeaderText = NetListDataGridView.Columns(NewColIndex).HeaderText.ToUpper
                End If
                NetListDataGridView.Columns(NewColIndex).SortMode = DataGridViewColumnSortMode.NotSortable
                ' The key is "Key" plus the upper-cased internal name, the same form used when
                ' inserting tables.
                Call AlignmentHashTable.Add("Key" & selectedColumns(ColIndex).InternalName.ToUpper(resManager.GetEnCurrentCulture), selectedColumns(ColIndex).IntColAlignment)


                ' The width is converted to the drawing's current unit. The DrawingUnit = 2 branch
                ' assigns the value back to itself.
                oArrayofWidth(ColIndex) = selectedColumns(ColIndex).GetWidthinCurrentUnit(oSettings.DrawingUnit)
                If DrawingUnit = 2 Then
                    oArrayofWidth(ColIndex) = oArrayofWidth(ColIndex)

                End If
            End If
        Next

        ' The Status image column is always added last. This is why export and table insertion
        ' stop at ColumnCount - 2, leaving it out.
        Dim insertColumn As System.Windows.Forms.DataGridViewImageColumn
        insertColumn = New System.Windows.Forms.DataGridViewImageColumn()
        insertColumn.Name = "Status"
        If CurrentFormat.UpperCase = True Then
            insertColumn.HeaderText = "STATUS"
        Else
            insertColumn.HeaderText = "Status"
        End If

        ' populateDataGridNet writes the status icon into Cells(3), which is this column when the
        ' format supplies three visible columns.
        NetListDataGridView.Columns.Add(insertColumn)
        oSettings = Nothing
    End Sub

#End Region
End Class
