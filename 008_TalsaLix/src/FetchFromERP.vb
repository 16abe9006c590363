Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Data
Imports System.Data.OleDb
Imports HyDrawSystem
Imports HyDrawControls
Imports HyDrawCAD_DataInterface

''' <summary>
''' Holds the model's distinct search keys in grid column 0 and ERP values in the later columns, one
''' row per key. Per-row state lives in Tags: cell 0's Tag keeps the key as found in the model, the
''' row Tag is True once ERP values are loaded for that row, and column 1 may hold a link cell whose
''' Tag is the key to search for. Load fills the grid through PopulateData. CellClick swaps in
''' another match. The Update buttons copy rows back through UpdateProperty.
''' </summary>
Public Class FetchFromERP


#Region "Variables and Constants"

    ''' <summary>
    ''' The drawn system given to the constructor. Its components, envelopes, ports and accessories
    ''' are read for keys in PopulateModelCode and written to in UpdateProperty.
    ''' </summary>
    Dim mvarHyDrawSystem As HyDSystem
    Dim mvarSelItemProps As Properties
    ''' <summary>
    ''' Gates both components and envelopes in PopulateModelCode and UpdateProperty.
    ''' </summary>
    Private IncludeComponents As Boolean = True
    ''' <summary>
    ''' Gates accessories on components, envelopes and ports in both collection and write-back.
    ''' </summary>
    Private IncludeComponentAccessories As Boolean = False
    ''' <summary>
    ''' Gates the accessories held directly by the system, in both collection and write-back.
    ''' </summary>
    Private IncludeSystemAccessories As Boolean = False
    ''' <summary>
    ''' Shared by all instances. SetResourceManager must run before any constructor, because New and
    ''' every status message read it.
    ''' </summary>
    Private Shared resManager As VestLocalization.ResManager
    ''' <summary>
    ''' Name of the ModelData property used as the lookup key. It also names grid column 0, the
    ''' DataTable filter column and the SQL alias. PopulateData may switch it to "PartNumber". That
    ''' must happen before PopulateModelCode names column 0, or cell lookups by name fail.
    ''' </summary>
    Private SearchKeyPropName As String = "ModelCode"
    Private SearchKeyPropDisplayName As String = "Model Code"
    ''' <summary>
    ''' Column mapping read from the XML configuration (offline) or from the service (online) in
    ''' PopulateData. ReadExcel, GetPropertiesList, GetLocalMatchingModelCodes and CellClick all
    ''' read it.
    ''' </summary>
    Private PropList As ERPPropertiesList
    Dim acDoc As Document
    ''' <summary>
    ''' Created on first use by GetERPInterfaceData and disposed in FormClosed, so one instance
    ''' serves every sheet query while the form is open.
    ''' </summary>
    Dim oERPInterface As ERPInterfaceData
    ''' <summary>
    ''' Supplies ERPPath, ERPIsOnline and ERPSearchUsingModelCode. Together these choose between the
    ''' local workbook and the service, and between the two key properties.
    ''' </summary>
    Private oUtility As New HyDrawCAD2020_Utility.CUtility
    Private IncludeChild As Boolean = False
    ''' <summary>
    ''' Consulted only when collecting codes from component accessories, where it widens the same
    ''' check as IncludeComponentAccessories.
    ''' </summary>
    Private IncludeChildAcc As Boolean = False

#End Region

#Region "Properties/Methods"

    ''' <summary>
    ''' Only stores the system and the inclusion flags. The grid is built later, in the Load
    ''' handler, so the grid's state does not depend on construction order.
    ''' </summary>
    Public Sub New(ByVal System As HyDrawSystem.HyDSystem, ByVal IncludeComp As Boolean, ByVal IncludeCompAccry As Boolean,
                   ByVal includeSystemAccry As Boolean, ByVal IncludeSubChild As Boolean, ByVal IncludeSubChildAcc As Boolean)
        InitializeComponent()
        mvarHyDrawSystem = System
        IncludeComponents = IncludeComp
        IncludeComponentAccessories = IncludeCompAccry
        IncludeSystemAccessories = includeSystemAccry
        IncludeChild = IncludeSubChild
        IncludeChildAcc = IncludeSubChildAcc
        ' Replaces control captions from resources. It dereferences the shared resManager, so
        ' SetResourceManager is a precondition of New.
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)

    End Sub

    ''' <summary>
    ''' Sets the shared manager for all later instances. It must be called before New, and before
    ''' any message the form shows.
    ''' </summary>
    Public Shared Sub SetResourceManager(ByVal oResourceManager As VestLocalization.ResManager)

        resManager = oResourceManager

    End Sub

    ''' <summary>
    ''' Creates the reader lazily from oUtility.ERPPath and returns the same instance afterwards.
    ''' Repeated queries from ReadExcel and GetLocalMatchingModelCodes therefore share one object
    ''' until FormClosed disposes it.
    ''' </summary>
    Private Function GetERPInterfaceData() As ERPInterfaceData
        If oERPInterface Is Nothing Then
            oERPInterface = New ERPInterfaceData(oUtility.ERPPath)
        End If
        Return oERPInterface
    End Function

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Everything is loaded synchronously inside Load. DoEvents calls in the populate routines keep
    ''' the form painting meanwhile.
    ''' </summary>
    Private Sub FetchFromERP_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
        ' PopulateData's Finally block restores the default cursor, on both the success and the
        ' failure paths.
        Me.Cursor = Cursors.WaitCursor
        ' PopulateData returns False when no keys were found or something threw. The form then
        ' closes during Load, and DialogResult is never set to OK.
        If Not PopulateData() Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' ButtUpdate_Click sets the Tag to True after a partial update, so closing then reports OK and
    ''' the caller knows the model changed. Before that the Tag is Nothing, which does not compare
    ''' equal to True, so Cancel is returned.
    ''' </summary>
    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        If ButtCancel.Tag = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        Me.Close()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Adds column 0 and one row per distinct non-blank key. Sources are visited in a fixed order:
    ''' components, envelopes, port accessories, then system accessories. The first occurrence of a
    ''' key sets its row position.
    ''' </summary>
    Private Sub PopulateModelCode()

        ' Keyed by the code itself, so Contains gives the duplicate test. VB Collection keys
        ' ignore case, so "ab1" and "AB1" yield a single row, taken from whichever is seen first.
        Dim colCodes As New Collection

        ' The column is named SearchKeyPropName. PopulateProperties, UpdateProperty and
        ' MarkIfPropValueModified all address this cell by that name.
        dgvModelERPData.Columns.Add(SearchKeyPropName, resManager.GetString(SearchKeyPropName))
        dgvModelERPData.Columns.Item(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet


        If mvarHyDrawSystem.Components.Count > 0 Then
            For Each oComponent As HyDrawSystem.Component In mvarHyDrawSystem.Components
                If IncludeComponents Then
                    ' Items whose ModelData lacks the key property are skipped without a row.
                    If oComponent.ModelData.PropertyExists(SearchKeyPropName) Then
                        Dim ModelCodeNo As String = oComponent.ModelData.Item(SearchKeyPropName).Value
                        ' Blank or whitespace-only codes get no row. For example, codes "A1", " ",
                        ' "A1", "B2" give two rows: A1 and B2.
                        If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                            ' Lets the host window repaint and process messages while a long
                            ' system is walked.
                            Application.DoEvents() : Application.DoEvents()
                            Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                            ' The Tag keeps the key as it appears in the model. CellClick may
                            ' later replace the Value with a chosen alternative. UpdateProperty
                            ' then finds model items by the Tag and writes them the Value.
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                            colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                        End If
                    End If
                End If
                ' Component accessories are collected when either accessory flag is set.
                If IncludeComponentAccessories Or IncludeChildAcc Then
                    For Each oAcc As HyDrawSystem.Accessory In oComponent.Accessories
                        If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                            Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                            If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                                Application.DoEvents() : Application.DoEvents()
                                Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                                dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                                dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                                colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                            End If
                        End If
                    Next
                End If
            Next
        End If

        If mvarHyDrawSystem.Envelopes.Count > 0 Then
            For Each oEnv As HyDrawSystem.Envelope In mvarHyDrawSystem.Envelopes
                ' Envelopes are treated as components: they are gated by the same flag, and their
                ' codes go into the same de-duplicated list.
                If IncludeComponents Then
                    If oEnv.ModelData.PropertyExists(SearchKeyPropName) Then
                        Dim ModelCodeNo As String = oEnv.ModelData.Item(SearchKeyPropName).Value
                        If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                            Application.DoEvents() : Application.DoEvents()
                            Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                            colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                        End If
                    End If
                End If
                If IncludeComponentAccessories Then
                    For Each oAcc As HyDrawSystem.Accessory In oEnv.Accessories
                        If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                            Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                            If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                                Application.DoEvents() : Application.DoEvents()
                                Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                                dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                                dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                                colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Port accessories fall under the component-accessory flag, not a flag of their own.
        If IncludeComponentAccessories Then
            If mvarHyDrawSystem.Ports.Count > 0 Then
                For Each port As HyDrawSystem.Port In mvarHyDrawSystem.Ports
                    If port.Accessories.Count > 0 Then
                        For Each oAcc As HyDrawSystem.Accessory In port.Accessories
                            If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                Dim ModelCodeNo As String = CStr(oAcc.ModelData.Item(SearchKeyPropName).Value)
                                If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                                    Application.DoEvents() : Application.DoEvents()
                                    Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                                    dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                                    dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                                    colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                                End If
                            End If
                        Next
                    End If
                Next
            End If

        End If

        ' Accessories attached to the system itself, collected last.
        If IncludeSystemAccessories Then
            If mvarHyDrawSystem.Accessories.Count > 0 Then
                For Each oAcc As HyDrawSystem.Accessory In mvarHyDrawSystem.Accessories
                    If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                        Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                        If ModelCodeNo.Trim <> String.Empty AndAlso Not colCodes.Contains(ModelCodeNo) Then
                            Application.DoEvents() : Application.DoEvents()
                            Dim rowIndex As Integer = dgvModelERPData.Rows.Add
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Value = ModelCodeNo
                            dgvModelERPData.Rows.Item(rowIndex).Cells(0).Tag = ModelCodeNo
                            colCodes.Add(ModelCodeNo, ModelCodeNo, , )
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Function GetCloumnHeading(ByVal PropSpec As HyDrawSystem.PropertySpec) As String

        If mvarHyDrawSystem.Components.Count > 0 Then
            For Each oComponent As HyDrawSystem.Component In mvarHyDrawSystem.Components
                If oComponent.ModelData.PropertyExists(PropSpec.InternalName) Then
                    Return oComponent.ModelData.Item(PropSpec.InternalName).Name
                End If
            Next
        End If
        Return PropSpec.Name

    End Function

    ''' <summary>
    ''' Order matters here. The configuration must be read first, since it can change the key name.
    ''' Keys must exist before property columns are added, because PropertiesList lookups need them.
    ''' Columns must exist before values are filled by column name. Returns True only when all steps
    ''' succeed. Any exception is shown to the user and turns into False.
    ''' </summary>
    Private Function PopulateData() As Boolean
        Try
            ' Offline mode reads the XML mapping that ReadExcel and the column lookups depend on.
            If Not oUtility.ERPIsOnline Then
                PropList = ReadProperties()
                ' With search by model code turned off, part numbers become the key for column 0
                ' and for every later lookup.
                If Not oUtility.ERPSearchUsingModelCode Then
                    SearchKeyPropName = "PartNumber"
                    SearchKeyPropDisplayName = "Part Number"
                End If
            Else
                Dim oServiceObj As New ERPInterfaceService
                PropList = oServiceObj.GetERPPropertiesList()
                oServiceObj = Nothing
            End If

            PopulateModelCode()
            ' No usable keys in the selected scope. The user is told, and False makes the Load
            ' handler close the form.
            If dgvModelERPData.RowCount = 0 Then
                MsgBox(resManager.GetString("NoModelDataAvailable"), MsgBoxStyle.OkOnly, Me.Text)
                Return False
            End If
            Application.DoEvents() : Application.DoEvents()
            PopulatePropertyNames()

            Application.DoEvents() : Application.DoEvents()
            PopulateProperties() 'Populate Properties directly from the properties.
            Application.DoEvents() : Application.DoEvents()
            ' Update All is enabled only after a full successful population. Update is enabled
            ' separately, by row selection.
            ButtUpdateAll.Enabled = True
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.Text)
            Return False
        Finally
            Me.Cursor = Cursors.Default
            ' Runs on both outcomes, so the grid never opens with a focused cell left over from
            ' population.
            dgvModelERPData.CurrentCell = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends every key in one request, then matches each grid row to the result with an exact
    ''' filter on the key column. A row with exactly one match is filled by column name, tagged as
    ''' updatable, and compared with the model. Any other row gets a "select" link in column 1 for
    ''' CellClick. If the result table is Nothing, the rows are left as they are.
    ''' </summary>
    Private Sub PopulateProperties()
        lblStatus.Visible = True
        lblStatus.Text = resManager.GetString("PopulatingPropertyValuesFromErpSystem")
        lblStatus.Refresh()

        ' Sized to the grid's row count. PopulateData only calls this when at least one row
        ' exists, so the array is never empty.
        Dim strSearchKey() As String = New String(dgvModelERPData.Rows.Count - 1) {}
        For i As Integer = 0 To dgvModelERPData.Rows.Count - 1
            strSearchKey(i) = CStr(dgvModelERPData.Rows.Item(i).Cells(SearchKeyPropName).Value)
        Next

        Dim oPropertiesTable As DataTable
        If Not oUtility.ERPIsOnline Then
            ' The offline query aliases each sheet column to its internal name. The result columns
            ' therefore carry the same names as the grid columns and the key filter.
            oPropertiesTable = GetPropertiesValues(strSearchKey)
        Else
            Dim oServiceObj As New ERPInterfaceService()
            oPropertiesTable = oServiceObj.GetPropertiesValues(strSearchKey)
        End If

        If Not oPropertiesTable Is Nothing Then
            If oPropertiesTable.Rows.Count > 0 Then
                Dim strCriteria As String = String.Empty
                For acadRow As Integer = 0 To dgvModelERPData.Rows.Count - 1
                    Dim strKeyValue As String = CStr(dgvModelERPData.Rows.Item(acadRow).Cells(SearchKeyPropName).Value)
                    ' DataTable.Select expression with single quotes doubled. For example, key
                    ' O'Neil becomes ModelCode = 'O''Neil'.
                    strCriteria = SearchKeyPropName & " = " & _
                                        "'" & Replace(strKeyValue, "'", "''") & "'"

                    Dim foundRows() As DataRow
                    foundRows = oPropertiesTable.Select(strCriteria)

                    ' Only a unique match is used. Two rows for one key are treated the same as
                    ' none, and get a link so the user chooses.
                    If foundRows.Length = 1 Then
                        For columnIndex As Integer = 1 To dgvModelERPData.Columns.Count - 1
                            ' Looks up the result column by grid column name. A grid column with
                            ' no column of that name in the result throws, and PopulateData's
                            ' handler then ends the load.
                            Dim strColValue As String = foundRows(0)(dgvModelERPData.Columns.Item(columnIndex).Name).ToString
                            dgvModelERPData.Rows.Item(acadRow).Cells(columnIndex).Value = strColValue
                        Next
                        Application.DoEvents() : Application.DoEvents()
                        ' UpdateProperty and MarkIfPropValueModified act only on rows whose Tag
                        ' converts to True.
                        dgvModelERPData.Rows.Item(acadRow).Tag = True
                        MarkIfPropValueModified(acadRow)
                        Application.DoEvents() : Application.DoEvents()
                    Else
                        ' Replaces the text cell with a link. Its Tag carries the key so CellClick
                        ' knows what to search for. The row Tag stays unset, so UpdateProperty
                        ' ignores the row until a match is picked.
                        Dim oCell As New DataGridViewLinkCell
                        oCell.Value = resManager.GetString("SelectERP")
                        dgvModelERPData.Rows.Item(acadRow).Cells(1) = oCell
                        dgvModelERPData.Rows.Item(acadRow).Cells(1).Tag = strKeyValue
                    End If
                Next
            Else
                ' An empty result means no key matched, so every row is offered the link.
                For acadRow As Integer = 0 To dgvModelERPData.Rows.Count - 1
                    Dim strKeyValue As String = CStr(dgvModelERPData.Rows.Item(acadRow).Cells(SearchKeyPropName).Value)
                    Dim oCell As New DataGridViewLinkCell
                    oCell.Value = resManager.GetString("SelectERP")
                    dgvModelERPData.Rows.Item(acadRow).Cells(1) = oCell
                    dgvModelERPData.Rows.Item(acadRow).Cells(1).Tag = strKeyValue
                Next
            End If
        End If
        lblStatus.Visible = False
        lblStatus.Refresh()
        dgvModelERPData.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Thin wrapper over ReadExcel. The table created on the first line is replaced by ReadExcel's
    ''' result, which is Nothing when no keys are passed.
    ''' </summary>
    Public Function GetPropertiesValues(ByVal strModelCodes() As String) As System.Data.DataTable
        Dim table As New DataTable("ModelCodeDetails")
        table = ReadExcel(strModelCodes)
        Return table
    End Function

    ''' <summary>
    ''' Builds a single SELECT over the configured sheet. The key column is aliased to
    ''' SearchKeyPropName and every other configured column to its internal name. Returned columns
    ''' can then be addressed by the same names as the grid columns and ModelData properties. One
    ''' key produces an equality filter and several produce an IN list.
    ''' </summary>
    Private Function ReadExcel(ByVal strModelCodes() As String) As DataTable
        Dim table As DataTable = Nothing
        Dim strSearchkeyColumnHeading As String = String.Empty
        Dim strSearchkeyDataColumn As String = String.Empty
        Dim strSearchValues As String
        Dim strFields As String = String.Empty
        Dim strAvlFields As String = String.Empty

        For i As Integer = 0 To PropList.ERPProperties.Count - 1 ' Dynamically add fields as a part of select clause
            Dim strColumnValue As String
            Dim strPropName As String = PropList.ERPProperties(i).InternalName
            strColumnValue = PropList.ERPProperties(i).ColumnName

            ' Header dots become '#'. CellClick applies the same substitution when matching the
            ' names of returned columns.
            If strColumnValue.Contains(".") Then
                strColumnValue = strColumnValue.Replace(".", "#")
            End If

            'Selecting the Valid characters for XL Column heading
            strColumnValue = System.Text.RegularExpressions.Regex.Replace(strColumnValue, "[^ A-Za-z0-9\-/_()$~@%^*':?+-=;!]", "#")

            ' Only the first property whose internal name is the key, matched case-insensitively,
            ' supplies the key column. Later duplicates are ignored.
            If strSearchkeyDataColumn = String.Empty Then
                If oUtility.ERPSearchUsingModelCode Then
                    If strPropName.ToUpper() = "MODELCODE" Then
                        strSearchkeyColumnHeading = strColumnValue
                        ' For example, ColumnName "Model No." with key ModelCode gives "[Model
                        ' No#] as ModelCode". strSearchkeyColumnHeading keeps "Model No#" for the
                        ' WHERE clause, where it is bracketed too.
                        strSearchkeyDataColumn = "[" + strColumnValue & "] as " & SearchKeyPropName
                    End If
                Else
                    If strPropName.ToUpper() = "PARTNUMBER" Then
                        strSearchkeyColumnHeading = strColumnValue
                        strSearchkeyDataColumn = "[" & strColumnValue & "] as " & SearchKeyPropName
                    End If
                End If
            End If

            ' The key property is excluded here because the key column was already selected above.
            ' This prevents a duplicate alias.
            If SearchKeyPropName.ToUpper <> strPropName.ToUpper Then
                If strAvlFields = String.Empty Then
                    ' Each entry starts with a comma, because the list is appended after the key
                    ' column in strFields.
                    strAvlFields = ",[" & strColumnValue & "] as " & strPropName
                Else
                    strAvlFields = strAvlFields & ",[" & strColumnValue & "] as " & strPropName
                End If
            End If
        Next
        strFields = strSearchkeyDataColumn & strAvlFields
        ' In VB, concatenation treats Nothing as an empty string, so the first append starts
        ' cleanly.
        strSearchValues = Nothing
        For otherframeColumn As Integer = 0 To strModelCodes.Length - 1
            ' For example, keys A1 and B'2 build 'A1','B''2', and the trailing comma is removed
            ' next.
            strSearchValues = strSearchValues & "'" & Replace(strModelCodes(otherframeColumn), "'", "''") & "',"
        Next

        If strSearchValues.EndsWith(",") Then
            strSearchValues = strSearchValues.Remove(strSearchValues.Length - 1, 1)
        End If
        Dim strQuery As String = Nothing

        ' For example, with two keys: where [Model No#] IN ('A1','B2'). With one key: where
        ' [Model No#] = 'A1'.
        If strModelCodes.Length > 1 Then
            strQuery = "Select " & strFields & " from [" & PropList.DataSheetName & "$] where [" & strSearchkeyColumnHeading & "] IN (" & strSearchValues & ")"
        ElseIf strModelCodes.Length = 1 Then
            strQuery = "Select " & strFields & " from [" & PropList.DataSheetName & "$] where [" & strSearchkeyColumnHeading & "] = " & strSearchValues & ""
        End If

        ' strQuery stays Nothing only for an empty key array. Nothing is then returned without
        ' querying.
        If strQuery <> Nothing Then
            table = GetERPInterfaceData.ReadExcel(strQuery)
        End If
        Return table
    End Function

    ''' <summary>
    ''' Adds one grid column per configured property, named by internal name and headed by display
    ''' name. The key property is skipped, since column 0 already holds it. The other of ModelCode
    ''' and PartNumber goes to index 1, where PopulateProperties and CellClick place the "select"
    ''' link. Everything else is appended in list order.
    ''' </summary>
    Private Sub PopulatePropertyNames()
        lblStatus.Visible = True
        lblStatus.Text = resManager.GetString("PopulatingPropertyNames")
        lblStatus.Refresh()

        Dim oPropsList As PropertySpec()
        If Not oUtility.ERPIsOnline Then
            ' Offline, the list comes from PropList, so ReadProperties must already have run.
            oPropsList = GetPropertiesList()
        Else
            Dim oServiceObj As New ERPInterfaceService()
            oPropsList = oServiceObj.GetPropertiesList()
            oServiceObj = Nothing
        End If

        ' A Nothing list, for example from GetPropertiesList failing, leaves only the key column.
        ' PopulateProperties then has nothing to fill.
        If oPropsList IsNot Nothing Then

            Dim insertFirst As Boolean = False, AddToLast As Boolean = False

            For i As Integer = 0 To oPropsList.Length - 1
                ' Reset for each property so one property's placement never carries over to the
                ' next.
                insertFirst = False : AddToLast = False
                Dim PropName As String = oPropsList(i).InternalName

                If oUtility.ERPSearchUsingModelCode Then
                    If PropName.ToUpper() = "PARTNUMBER" Then
                        insertFirst = True
                    End If
                    If PropName.ToUpper = "MODELCODE" Then
                        AddToLast = True
                    End If
                Else
                    If PropName.ToUpper() = "MODELCODE" Then
                        insertFirst = True
                    End If
                    If PropName.ToUpper() = "PARTNUMBER" Then
                        AddToLast = True
                    End If
                End If

                ' Example with search by model code and list Desc, PartNumber, ModelCode, Weight.
                ' Desc is appended after column 0, PartNumber is inserted at 1, ModelCode is
                ' skipped and Weight is appended. The result is ModelCode, PartNumber, Desc,
                ' Weight.
                If insertFirst Then
                    Dim newDGVColumn As New DataGridViewTextBoxColumn
                    newDGVColumn.Name = PropName
                    newDGVColumn.HeaderText = oPropsList(i).Name
                    newDGVColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                    dgvModelERPData.Columns.Insert(1, newDGVColumn)
                ElseIf Not AddToLast Then
                    Dim index As Integer = dgvModelERPData.Columns.Add(PropName, oPropsList(i).Name)
                    dgvModelERPData.Columns.Item(index).AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                End If
                Application.DoEvents()
                Application.DoEvents()
            Next
        End If
        lblStatus.Visible = False
        lblStatus.Refresh()
        dgvModelERPData.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Deserializes the column mapping from the XML file beside the workbook. A missing or
    ''' malformed file throws, and PopulateData's handler reports the exception.
    ''' </summary>
    Private Function ReadProperties() As ERPPropertiesList
        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(ERPPropertiesList))
        ' Derived from the workbook path, so the configuration must sit in the same folder.
        Dim filePath As String = GetXMLPath(oUtility.ERPPath)
        Dim streamReader As IO.StreamReader = New IO.StreamReader(filePath, System.Text.Encoding.UTF8)
        Dim PropList As ERPPropertiesList = CType(serializer.Deserialize(streamReader), ERPPropertiesList)
        streamReader.Close()
        serializer = Nothing
        Return PropList
    End Function

    ''' <summary>
    ''' Swaps the last path segment for the fixed configuration name. For example, folder\Items.xlsx
    ''' becomes folder\ERPServiceConfiguration.xml. String.Replace changes every occurrence of that
    ''' segment text in the path, not just the last one.
    ''' </summary>
    Private Function GetXMLPath(ByVal ExcelPath As String) As String
        Dim folders() As String = ExcelPath.Split(New Char() {"\"c})
        Dim ExcelName As String = folders(folders.Length - 1)
        Return ExcelPath.Replace(ExcelName, "ERPServiceConfiguration.xml")
    End Function

    ''' <summary>
    ''' Converts the offline mapping into the same PropertySpec shape the service returns, so
    ''' PopulatePropertyNames treats both sources alike. Any exception, such as PropList being
    ''' Nothing, yields Nothing. An empty property array also yields Nothing, because output2 is
    ''' never assigned.
    ''' </summary>
    Private Function GetPropertiesList() As PropertySpec()
        Try
            Dim i As Integer
            Dim propSpec As PropertySpec
            Dim output() As PropertySpec
            Dim output2() As PropertySpec = Nothing

            For i = 0 To PropList.ERPProperties.Length - 1
                propSpec = New PropertySpec
                propSpec.InternalName = PropList.ERPProperties(i).InternalName
                propSpec.Name = PropList.ERPProperties(i).DisplayName
                ' Grows the array by one element per property, copying the existing elements each
                ' time.
                ReDim Preserve output2(i)
                output2(i) = propSpec
            Next
            output = output2
            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Control Events"

    ''' <summary>
    ''' Every row is passed in, and UpdateProperty itself skips rows whose Tag is not True. The form
    ''' then closes with OK, even if no row qualified.
    ''' </summary>
    Private Sub ButtUpdateAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtUpdateAll.Click
        For rowIndex As Integer = 0 To dgvModelERPData.Rows.Count - 1
            UpdateProperty(rowIndex)
        Next
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' MultiSelect is off in the designer, so this handles at most one row. It paints the row to
    ''' show it was written, and leaves the form open for more rows.
    ''' </summary>
    Private Sub ButtUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtUpdate.Click
        For i As Integer = 0 To dgvModelERPData.SelectedRows.Count - 1
            UpdateProperty(dgvModelERPData.SelectedRows.Item(i).Index)
            For j As Integer = 0 To dgvModelERPData.ColumnCount - 1
                dgvModelERPData.SelectedRows.Item(i).Cells(j).Style.BackColor = Color.PaleGreen
            Next
        Next

        dgvModelERPData.CurrentCell = Nothing
        ButtUpdate.Enabled = False
        ' Makes Cancel report OK from now on, because the model has already been changed.
        ButtCancel.Tag = True
        ButtCancel.Text = resManager.GetString("Close")
    End Sub

    ''' <summary>
    ''' Writes one grid row back to the model. It is skipped unless the row Tag is True. Every
    ''' included item whose key equals the original key (cell 0 Tag) is renamed to cell 0's Value.
    ''' Each grid column after the key is then copied into the item's property of the same name,
    ''' when the item has one. The collections and flags match PopulateModelCode, except that
    ''' IncludeChildAcc is not consulted here.
    ''' </summary>
    Private Sub UpdateProperty(ByVal SelRowIndex As Integer)
        ' The Tag and the Value differ only when CellClick replaced the key. Otherwise the key is
        ' rewritten with the same value.
        Dim strSearchKeyOld As String = CStr(dgvModelERPData.Rows.Item(SelRowIndex).Cells(SearchKeyPropName).Tag), _
            strSearchKeyNew As String = CStr(dgvModelERPData.Rows.Item(SelRowIndex).Cells(SearchKeyPropName).Value), _
            blnUpdateModel As Boolean = CBool(dgvModelERPData.Rows.Item(SelRowIndex).Tag)

        ' CBool of an unset Tag (Nothing) is False, so rows with no unique ERP match are never
        ' written.
        If blnUpdateModel Then
            'First Update all Components that match using ModelCode Values
            If mvarHyDrawSystem.Components.Count > 0 Then
                For Each oComponent As HyDrawSystem.Component In mvarHyDrawSystem.Components
                    If IncludeComponents Then
                        If oComponent.ModelData.PropertyExists(SearchKeyPropName) Then
                            Dim ModelCodeNo As String = oComponent.ModelData.Item(SearchKeyPropName).Value
                            If ModelCodeNo = strSearchKeyOld Then
                                ' The key is written before the loop below. That loop starts at
                                ' column 1, so it never rewrites the key column.
                                oComponent.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                    Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                        columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                    ' Only properties the item already has are set. Grid columns
                                    ' without a matching ModelData property are skipped.
                                    If oComponent.ModelData.PropertyExists(columnName) Then
                                        oComponent.ModelData.Item(columnName).Value = columnValue
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Component accessories are matched and updated the same way as components.
                    If IncludeComponentAccessories Then
                        If oComponent.Accessories.Count > 0 Then 'Same code for accessories.
                            For Each oAcc As HyDrawSystem.Accessory In oComponent.Accessories
                                If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                    Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                                    If ModelCodeNo = strSearchKeyOld Then
                                        oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                        For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                            Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                                columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                            If oAcc.ModelData.PropertyExists(columnName) Then
                                                oAcc.ModelData.Item(columnName).Value = columnValue
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' Code for Envelopes.
            If mvarHyDrawSystem.Envelopes.Count > 0 Then
                ' Envelopes follow the component rules, under the same flag.
                For Each oEnv As HyDrawSystem.Envelope In mvarHyDrawSystem.Envelopes
                    If IncludeComponents Then
                        If oEnv.ModelData.PropertyExists(SearchKeyPropName) Then
                            Dim ModelCodeNo As String = oEnv.ModelData.Item(SearchKeyPropName).Value
                            If ModelCodeNo = strSearchKeyOld Then
                                oEnv.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                    Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                        columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                    If oEnv.ModelData.PropertyExists(columnName) Then
                                        oEnv.ModelData.Item(columnName).Value = columnValue
                                    End If
                                Next
                            End If
                        End If
                    End If
                    If IncludeComponentAccessories Then
                        If oEnv.Accessories.Count > 0 Then
                            For Each oAcc As HyDrawSystem.Accessory In oEnv.Accessories
                                If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                    Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                                    If ModelCodeNo = strSearchKeyOld Then
                                        oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                        For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                            Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                                columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                            If oAcc.ModelData.PropertyExists(columnName) Then
                                                oAcc.ModelData.Item(columnName).Value = columnValue
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' Port accessories are written only under the component-accessory flag, as in
            ' PopulateModelCode.
            If IncludeComponentAccessories Then
                If mvarHyDrawSystem.Ports.Count > 0 Then
                    For Each port As HyDrawSystem.Port In mvarHyDrawSystem.Ports
                        If port.Accessories.Count > 0 Then
                            For Each oAcc As HyDrawSystem.Accessory In port.Accessories
                                If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                    Dim ModelCodeNo As String = CStr(oAcc.ModelData.Item(SearchKeyPropName).Value)
                                    If ModelCodeNo = strSearchKeyOld Then
                                        oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew
                                        For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                            Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                                columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                            If oAcc.ModelData.PropertyExists(columnName) Then
                                                oAcc.ModelData.Item(columnName).Value = columnValue
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If

            ' System accessories last, under their own flag.
            If IncludeSystemAccessories Then
                If mvarHyDrawSystem.Accessories.Count > 0 Then
                    For Each oAcc As HyDrawSystem.Accessory In mvarHyDrawSystem.Accessories
                        If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                            Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                            If ModelCodeNo = strSearchKeyOld Then
                                oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                    Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                        columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                    If oAcc.ModelData.PropertyExists(columnName) Then
                                        oAcc.ModelData.Item(columnName).Value = columnValue
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a row is filled from ERP, colours Aqua each grid cell whose trimmed value differs from
    ''' the trimmed model value. The cell's Tag is also set to True. Unlike collection and update,
    ''' it walks every collection whatever the inclusion flags say. A failure while comparing one
    ''' item only stops marking for that item.
    ''' </summary>
    Private Sub MarkIfPropValueModified(ByVal SelRowIndex As Integer)

        Dim strSearchKeyOld As String = CStr(dgvModelERPData.Rows.Item(SelRowIndex).Cells(SearchKeyPropName).Tag), _
            strSearchKeyNew As String = CStr(dgvModelERPData.Rows.Item(SelRowIndex).Cells(SearchKeyPropName).Value), _
            blnUpdateModel As Boolean = CBool(dgvModelERPData.Rows.Item(SelRowIndex).Tag)

        ' Rows without ERP values (Tag not True) are left unmarked.
        If blnUpdateModel Then
            'First Update all Components that match using ModelCode Values
            If mvarHyDrawSystem.Components.Count > 0 Then
                For Each oComponent As HyDrawSystem.Component In mvarHyDrawSystem.Components
                    If oComponent.ModelData.PropertyExists(SearchKeyPropName) Then
                        Dim ModelCodeNo As String = oComponent.ModelData.Item(SearchKeyPropName).Value
                        If ModelCodeNo = strSearchKeyOld Then
                            oComponent.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                            Try
                                For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                    Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                        columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                    If oComponent.ModelData.PropertyExists(columnName) Then
                                        ' This is a string comparison after trimming. For example,
                                        ' "12.5 " against "12.5" is equal, but "12.50" against
                                        ' "12.5" is marked as changed.
                                        If oComponent.ModelData.Item(columnName).Value.Trim <> columnValue.Trim Then
                                            dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Tag = True
                                            dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Style.BackColor = Color.Aqua
                                        End If
                                    End If
                                Next
                            Catch
                            End Try

                        End If
                    End If
                    ' Component accessories are compared the same way, each inside its own Try, so
                    ' one bad accessory does not stop the rest.
                    If oComponent.Accessories.Count > 0 Then 'Same code for accessories.
                        For Each oAcc As HyDrawSystem.Accessory In oComponent.Accessories
                            If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                                If ModelCodeNo = strSearchKeyOld Then
                                    oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                                    Try
                                        For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                            Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                                columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                            If oAcc.ModelData.PropertyExists(columnName) Then
                                                If oAcc.ModelData.Item(columnName).Value.Trim <> columnValue.Trim Then
                                                    dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Tag = True
                                                    dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Style.BackColor = Color.Aqua
                                                End If
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try

                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' Port accessories are checked unconditionally here, whatever
            ' IncludeComponentAccessories says.
            If mvarHyDrawSystem.Ports.Count > 0 Then
                For Each port As HyDrawSystem.Port In mvarHyDrawSystem.Ports
                    If port.Accessories.Count > 0 Then
                        For Each oAcc As HyDrawSystem.Accessory In port.Accessories
                            If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                                Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                                If ModelCodeNo = strSearchKeyOld Then
                                    oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew
                                    Try
                                        For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                            Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                                columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                            If oAcc.ModelData.PropertyExists(columnName) Then
                                                If oAcc.ModelData.Item(columnName).Value.Trim <> columnValue.Trim Then
                                                    dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Tag = True
                                                    dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Style.BackColor = Color.Aqua
                                                End If
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try

                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' System accessories are checked unconditionally too.
            If mvarHyDrawSystem.Accessories.Count > 0 Then
                For Each oAcc As HyDrawSystem.Accessory In mvarHyDrawSystem.Accessories
                    If oAcc.ModelData.PropertyExists(SearchKeyPropName) Then
                        Dim ModelCodeNo As String = oAcc.ModelData.Item(SearchKeyPropName).Value
                        If ModelCodeNo = strSearchKeyOld Then
                            oAcc.ModelData.Item(SearchKeyPropName).Value = strSearchKeyNew 'Update new Model Code
                            Try
                                For colIndex As Integer = 1 To dgvModelERPData.ColumnCount - 1
                                    Dim columnName As String = dgvModelERPData.Columns.Item(colIndex).Name, _
                                        columnValue As String = dgvModelERPData.Rows.Item(SelRowIndex).Cells(colIndex).Value
                                    If oAcc.ModelData.PropertyExists(columnName) Then
                                        If oAcc.ModelData.Item(columnName).Value.Trim <> columnValue.Trim Then
                                            dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Tag = True
                                            dgvModelERPData.Rows(SelRowIndex).Cells(colIndex).Style.BackColor = Color.Aqua
                                        End If
                                    End If
                                Next
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles clicks on the column 1 "select" link. It searches for matching keys and lets the
    ''' user pick one in frmSelectModel. It then fetches that key's properties into the row, marks
    ''' differences, and sets the row's key Value to the pick. The original key stays in the Tag, so
    ''' UpdateProperty can rename the model items that used it.
    ''' </summary>
    Private Sub dgvModelERPData_CellClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvModelERPData.CellClick
        Dim RowIndex As Integer = e.RowIndex

        ' Header clicks arrive with row index -1 and are ignored.
        If RowIndex < 0 Then Exit Sub

        If e.ColumnIndex = 1 And dgvModelERPData.Rows.Item(RowIndex).Cells(1).Tag IsNot Nothing Then
            Try
                Dim strKeyValue As String = dgvModelERPData.Rows.Item(RowIndex).Cells(1).Tag
                ' MarkIfPropValueModified stores Boolean True in changed cells' Tags, which
                ' converts to "True". Such cells are not links, so clicks on them are ignored.
                If strKeyValue = "True" Then Exit Sub

                lblStatus.Visible = True
                lblStatus.Text = resManager.GetString("FetchingModelCodes")
                lblStatus.Refresh()

                Dim oServiceObj As ERPInterfaceService = Nothing, ModelNOorPartNoColumName As String = String.Empty
                Dim oTable As DataTable
                If Not oUtility.ERPIsOnline Then
                    ' The local search also returns, by reference, the sheet column that holds the
                    ' key. It is used below to read the chosen row.
                    oTable = GetLocalMatchingModelCodes(CStr(dgvModelERPData.Rows.Item(RowIndex).Cells(1).Tag), ModelNOorPartNoColumName)
                Else
                    oServiceObj = New ERPInterfaceService()
                    oTable = oServiceObj.GetMatchingModelCodes(CStr(dgvModelERPData.Rows.Item(RowIndex).Cells(1).Tag))
                    ModelNOorPartNoColumName = SearchKeyColumnName()
                End If

                If Not oTable Is Nothing Then
                    If oTable.Rows.Count > 0 Then
                        frmSelectModel.SetResourceManager(resManager)
                        Dim form As New frmSelectModel()
                        Dim columnFound As Boolean

                        form.DGVExcelResults.RowHeadersVisible = False
                        form.DGVExcelResults.SelectionMode = DataGridViewSelectionMode.FullRowSelect
                        form.DGVExcelResults.AllowUserToAddRows = False
                        ' Columns are walked backwards so RemoveAt does not shift the indices
                        ' still to be visited. For example, with columns A, B, C where B is not
                        ' configured: C is kept, B is removed, A is kept.
                        For index As Integer = oTable.Columns.Count - 1 To 0 Step -1
                            Dim strColumnName As String
                            columnFound = False
                            For otherframeColumn As Integer = 0 To PropList.ERPProperties.Count - 1
                                strColumnName = PropList.ERPProperties(otherframeColumn).ColumnName
                                ' Uses the same dot-to-'#' substitution as ReadExcel, so
                                ' configured headers match the names of returned columns.
                                strColumnName = strColumnName.Replace(".", "#")
                                If oTable.Columns.Item(index).ColumnName.Trim() = strColumnName.Trim() Then
                                    columnFound = True
                                    Exit For
                                End If
                            Next
                            If Not columnFound Then
                                oTable.Columns.RemoveAt(index)
                            End If
                        Next
                        ' The table is bound first, then the headers are switched to configured
                        ' display names. Unconfigured columns were already removed.
                        form.DGVExcelResults.DataSource = oTable
                        For Each column As DataGridViewColumn In form.DGVExcelResults.Columns
                            column.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                            For otherframeColumn As Integer = 0 To PropList.ERPProperties.Count - 1
                                Dim strColumnName As String = PropList.ERPProperties(otherframeColumn).ColumnName
                                strColumnName = strColumnName.Replace(".", "#")
                                If column.Name.Trim() = strColumnName.Trim() Then
                                    form.DGVExcelResults.Columns.Item(column.Index).HeaderText = PropList.ERPProperties(otherframeColumn).DisplayName
                                End If
                            Next
                        Next
                        ' Cancelling the picker leaves the row untouched. Exit Try continues after
                        ' End Try, where the status label is hidden.
                        If form.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Try

                        ' The picker's columns are raw sheet headers from SELECT *, so the key is
                        ' read by sheet column name, not by internal name.
                        Dim strNewModelCode As String = CStr(form.DGVExcelResults.SelectedRows.Item(0).Cells(ModelNOorPartNoColumName).Value)
                        ' A one-element key array, so ReadExcel builds an equality filter rather
                        ' than an IN list.
                        Dim foundKeys() As String = New String(0) {}
                        foundKeys(0) = strNewModelCode

                        lblStatus.Text = resManager.GetString("FetchingModelProperties")
                        lblStatus.Refresh()

                        Dim oPropsTable As DataTable
                        If Not oUtility.ERPIsOnline Then
                            oPropsTable = GetLocalProperiesValues(foundKeys)
                        Else
                            oPropsTable = oServiceObj.GetPropertiesValues(foundKeys)
                        End If

                        ' With no row found, the grid values stay as they were, but the row is
                        ' still tagged below and its key replaced.
                        If oPropsTable.Rows.Count > 0 Then
                            For columnIndex As Integer = 1 To dgvModelERPData.Columns.Count - 1
                                Dim strColValue As String = oPropsTable.Rows.Item(0)(dgvModelERPData.Columns.Item(columnIndex).Name).ToString
                                dgvModelERPData.Rows.Item(RowIndex).Cells(columnIndex).Value = strColValue
                            Next
                        End If

                        Application.DoEvents() : Application.DoEvents()
                        ' From here, UpdateProperty will write this row back to the model.
                        dgvModelERPData.Rows.Item(RowIndex).Tag = True
                        MarkIfPropValueModified(RowIndex)
                        Application.DoEvents() : Application.DoEvents()
                        ' Column 1 now holds the fetched value, not the link text. That value is
                        ' kept while the link cell is swapped for a plain text cell with no Tag,
                        ' so the cell is no longer clickable.
                        Dim strOldVal As String = CStr(dgvModelERPData.Rows.Item(RowIndex).Cells(1).Value)
                        Dim oCell As New DataGridViewTextBoxCell
                        dgvModelERPData.Rows.Item(RowIndex).Cells(1) = oCell
                        dgvModelERPData.Rows.Item(RowIndex).Cells(1).Value = strOldVal
                        ' Only the Value changes. Cell 0's Tag still holds the old key, which
                        ' UpdateProperty uses to find the model items to rename.
                        dgvModelERPData.Rows.Item(RowIndex).Cells(0).Value = strNewModelCode
                        dgvModelERPData.Rows.Item(RowIndex).DefaultCellStyle.BackColor = Color.Aqua
                        dgvModelERPData.CurrentCell = Nothing
                    Else
                        ' The wording depends on which key property is active.
                        If SearchKeyPropName = "ModelCode" Then
                            MsgBox(resManager.GetString("NoModelCodeToDisplay"), MsgBoxStyle.OkOnly, Me.Text)
                        Else
                            MsgBox(resManager.GetString("ThereIsNoPartNumberToDisplay"), MsgBoxStyle.OkOnly, Me.Text)
                        End If
                    End If
                Else
                    If SearchKeyPropName = "ModelCode" Then
                        MsgBox(resManager.GetString("NoModelCodeToDisplay"), MsgBoxStyle.OkOnly, Me.Text)
                    Else
                        MsgBox(resManager.GetString("ThereIsNoPartNumberToDisplay"), MsgBoxStyle.OkOnly, Me.Text)
                    End If
                End If
            Catch ex As Exception
                ' Any failure in lookup or binding is shown with a localized prefix. The status
                ' label is hidden after the Try in every case.
                MsgBox(resManager.GetString("Errors") + ex.Message, MsgBoxStyle.OkOnly, Me.Text)
            End Try
            lblStatus.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Same path as GetPropertiesValues: ReadExcel with column aliases. The DataTable created first
    ''' is discarded.
    ''' </summary>
    Public Function GetLocalProperiesValues(ByVal strModelCodes() As String) As System.Data.DataTable
        Dim table As New DataTable("ModelCodeDetails")

        table = ReadExcel(strModelCodes)
        Return table
    End Function

    ''' <summary>
    ''' LIKE search on the sheet's key column. A '*' becomes '%' and a trailing '%' is added. If
    ''' nothing matches, characters are dropped from the end and the search retried until a row
    ''' appears or the text runs out. Errors are swallowed, so the caller gets Nothing or an empty
    ''' table and shows its "nothing to display" message.
    ''' </summary>
    Public Function GetLocalMatchingModelCodes(ByVal strModelCodeOrPartNo As String, ByRef ModelCodeORPartNumberColumn As String) As DataTable
        If strModelCodeOrPartNo.Contains("*") Then
            strModelCodeOrPartNo = strModelCodeOrPartNo.Replace("*", "%")
        End If
        If Not strModelCodeOrPartNo.EndsWith("%") Then
            strModelCodeOrPartNo = strModelCodeOrPartNo & "%"
        End If
        Dim table As DataTable = Nothing
        Dim strSearchValues As String = strModelCodeOrPartNo

        Try
            Dim strQuery As String = Nothing
            ' Reset first, so a caller never reads a column name left over from an earlier call.
            ModelCodeORPartNumberColumn = String.Empty
            For otherframeColumn As Integer = 0 To PropList.ERPProperties.Count - 1
                If oUtility.ERPSearchUsingModelCode Then
                    If PropList.ERPProperties(otherframeColumn).InternalName.ToUpper() = "MODELCODE" Then
                        ' The configured header is returned with the dot-to-'#' substitution
                        ' ReadExcel applies, as the returned columns are named.
                        ModelCodeORPartNumberColumn = PropList.ERPProperties(otherframeColumn).ColumnName.Replace(".", "#")
                        Exit For
                    End If
                Else
                    If PropList.ERPProperties(otherframeColumn).InternalName.ToUpper() = "PARTNUMBER" Then
                        ModelCodeORPartNumberColumn = PropList.ERPProperties(otherframeColumn).ColumnName.Replace(".", "#")
                        Exit For
                    End If
                End If
            Next

            table = New DataTable("ModelProperties")
            ' Quotes in the pattern are doubled. For example, input AB*1 becomes AB%1% before it
            ' is quoted.
            strQuery = "Select * from [" & PropList.DataSheetName & "$] where [" & ModelCodeORPartNumberColumn & "] like '" & Replace(strSearchValues, "'", "''") & "'"

            If strQuery <> Nothing Then
                table = GetERPInterfaceData().ReadExcel(strQuery)
            End If

            If table.Rows.Count = 0 Then
                ' Trace for "AB12": the first query uses AB12%. The retries use AB12% again, then
                ' AB1%, AB% and A%, stopping at the first that returns rows. A loop that empties
                ' the text leaves the last empty table.
                For otherframeColumn As Integer = strModelCodeOrPartNo.Length To 1 Step -1
                    strSearchValues = strSearchValues.Remove(otherframeColumn - 1, 1)
                    If strSearchValues = "" Then Exit For
                    strQuery = "Select * from [" & PropList.DataSheetName & "$] where [" & ModelCodeORPartNumberColumn & "] like '" & Replace(strSearchValues, "'", "''") & "%'"

                    If strQuery <> Nothing Then
                        table = GetERPInterfaceData().ReadExcel(strQuery)
                    End If

                    If table.Rows.Count > 0 Then
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return table
    End Function

    ''' <summary>
    ''' Update is enabled only while a row is selected. Clearing CurrentCell elsewhere can turn it
    ''' back off.
    ''' </summary>
    Private Sub dgvModelERPData_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvModelERPData.SelectionChanged
        If dgvModelERPData.SelectedRows.Count > 0 Then
            ButtUpdate.Enabled = True
        Else
            ButtUpdate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs after the designer's CenterScreen placement, letting the utility reposition the form
    ''' for the current screen.
    ''' </summary>
    Private Sub FetchFromERP_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        HyDrawCAD2020_Utility.CUtility.GetFormLocationAsPerScreen(Me)
    End Sub

#End Region

#Region "Erp Data"


    ''' <summary>
    ''' XML-serializable mapping between sheet headers and model property names. It also holds the
    ''' sheet name used in every query.
    ''' </summary>
    Public Class ERPPropertiesList

        Private PropertiesField() As ERPProperty

        Private modelCodeColumnField As String

        Private dataSheetNAmeField As String

        Private PasswordField As String

        Private SerachUsingPartNumberField As Boolean = True

        ''' <summary>
        ''' Each array element is serialized as an unqualified ERPProperty child element. Null
        ''' entries are not allowed.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("ERPProperty", GetType(ERPProperty), Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)> _
        Public Property ERPProperties() As ERPProperty()
            Get
                Return Me.PropertiesField
            End Get
            Set(ByVal value As ERPProperty())
                Me.PropertiesField = value
            End Set
        End Property

        ''' <summary>
        ''' Sheet name without the '$'. The queries wrap it as [name$].
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property DataSheetName() As String
            Get
                Return Me.dataSheetNAmeField
            End Get
            Set(ByVal value As String)
                Me.dataSheetNAmeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property ModelCodeOrPartNoColumn() As String
            Get
                Return Me.modelCodeColumnField
            End Get
            Set(ByVal value As String)
                Me.modelCodeColumnField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property Password() As String
            Get
                Return Me.PasswordField
            End Get
            Set(ByVal value As String)
                Me.PasswordField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property SearchUsingPartnumber() As String
            Get
                Return Me.SerachUsingPartNumberField
            End Get
            Set(ByVal value As String)
                Me.SerachUsingPartNumberField = value
            End Set
        End Property

        ''' <summary>
        ''' Appends one property by growing the array by one. It assumes the array already exists,
        ''' since it reads its Length.
        ''' </summary>
        Public Sub AddColumn(ByVal oCol As ERPProperty)
            Dim NewIndex As Integer = Me.PropertiesField.Length
            ReDim Preserve PropertiesField(Me.PropertiesField.Length)
            Me.PropertiesField(NewIndex) = oCol
        End Sub

    End Class

    ''' <summary>
    ''' One configured column, mapped from three XML attributes.
    ''' </summary>
    <System.Xml.Serialization.XmlType(AnonymousType:=True)> _
    <System.SerializableAttribute()> _
    Public Class ERPProperty

        Private displayNameField As String

        Private internalNameField As String


        Private ColumnNameField As String

        ''' <summary>
        ''' Header text shown in the grid and in the picker dialog.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property DisplayName() As String
            Get
                Return Me.displayNameField
            End Get
            Set(ByVal value As String)
                Me.displayNameField = value
            End Set
        End Property


        ''' <summary>
        ''' Name of the ModelData property and the grid column, and the SQL alias. Compared
        ''' case-insensitively with MODELCODE and PARTNUMBER to locate the key column.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property InternalName() As String
            Get
                Return Me.internalNameField
            End Get
            Set(ByVal value As String)
                Me.internalNameField = value
            End Set
        End Property

        ''' <summary>
        ''' Header of the sheet column as written in the workbook. Dots in it are turned into '#'
        ''' before queries and name matching.
        ''' </summary>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property ColumnName() As String
            Get
                Return Me.ColumnNameField
            End Get
            Set(ByVal value As String)
                Me.ColumnNameField = value
            End Set
        End Property

    End Class

#End Region

    ''' <summary>
    ''' Releases the sheet reader created by GetERPInterfaceData. Clearing the field makes a later
    ''' call create a fresh instance instead of reusing a disposed one.
    ''' </summary>
    Private Sub FetchFromERP_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If Not oERPInterface Is Nothing Then
            oERPInterface.Dispose()
            oERPInterface = Nothing
        End If
    End Sub
End Class
