Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports HyDrawSystem
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol
Partial Public Class HyDrawObjectsManager
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    'Function to update the parts list table when a sub system update occurs
    Private Shared Sub UpdatePartListTable(ByVal oSymbolHandle As String, ByVal oProp As PropertySpec, ByVal ItemChanged As String)
        'Get the active document and read the Settings
        Dim ActiveDWGDocument As Document = Core.Application.DocumentManager.MdiActiveDocument
        ' Settings are reread here so the separator chosen below always matches the active
        ' drawing, not one handled by an earlier call.
        drgSettings = CUtility.ReadData(ActiveDWGDocument)
        ' The filter matches any entity carrying extended data under the parts-list application
        ' name, so SelectAll returns the parts-list tables of the whole drawing in one pass.
        Dim oFilterlist(0) As TypedValue
        oFilterlist.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList"), 0)
        Dim oFilter As New SelectionFilter(oFilterlist)
        Dim mPsr As PromptSelectionResult = ActiveDWGDocument.Editor.SelectAll(oFilter)
        Dim mSCollection As SelectionSet
        Dim mIds() As ObjectId
        Dim oDocumentLock As DocumentLock
        mSCollection = mPsr.Value
        ' If nothing carries that application name, SelectAll does not return OK and the method
        ' ends without starting a transaction or locking the document.
        If mPsr.Status = PromptStatus.OK Then
            mSCollection = mPsr.Value
            If Not IsNothing(mSCollection) Then
                'Enter a new transaction...
                Dim mTrans As Transaction
                ' One transaction covers every table found, so all cell edits are committed
                ' together at the end or abandoned together.
                mTrans = ActiveDWGDocument.Database.TransactionManager.StartTransaction

                ' The write lock is needed because cells are modified below; the lock and the
                ' transaction are both released in the Finally block whatever happens.
                oDocumentLock = ActiveDWGDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
                Try
                    'Execute all commands...
                    mIds = mSCollection.GetObjectIds

                    For Each mID As ObjectId In mIds
                        ' Entities are opened for read and only upgraded to write once they prove
                        ' to be tables, so other matches are never opened for write.
                        Dim oEnt As Entity = mTrans.GetObject(mID, OpenMode.ForRead)
                        If TypeOf (oEnt) Is Table Then
                            Dim mPartListTable As Table = oEnt
                            mPartListTable.UpgradeOpen()
                            ' isChanged is set once per table, not per row, and once a row changes
                            ' the row loop exits, so at most one row per table is updated in a
                            ' call.
                            Dim isChanged As Boolean = False
                            For i As Integer = 0 To mPartListTable.Rows.Count - 1
                                Dim mSymbolHandle As String
                                Dim ReadOK As Boolean
                                ReadOK = True
                                Try
                                    ' Rows without a "Handle" entry, such as title or header rows,
                                    ' throw here and are skipped through ReadOK.
                                    mSymbolHandle = (CType(mPartListTable.Rows(i), CellRange)).GetCustomData("Handle")
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ReadOK = False
                                End Try
                                If ReadOK Then
                                    ' The match is a case-insensitive substring test, so a row
                                    ' whose stored handle text holds several handles matches if
                                    ' any part contains ItemChanged.
                                    If mSymbolHandle.ToUpper.Contains(ItemChanged.ToUpper) Then
                                        Dim IsErased As String
                                        Try
                                            ' A missing "IsErased" entry throws and is treated as
                                            ' "False", so only rows explicitly flagged as erased
                                            ' are skipped.
                                            IsErased = (CType(mPartListTable.Rows(i), CellRange)).GetCustomData("IsErased")
                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                            IsErased = "False"
                                        End Try
                                        If IsErased.ToUpper = "TRUE" Then
                                            Continue For
                                        End If
                                        ' Any ItemChanged containing "SYS" takes the system-accessory
                                        ' branch; every other change needs a key of this row with
                                        ' oSymbolHandle as its whole handle (KEY<handle>_) below.
                                        If ItemChanged.ToUpper.Contains("SYS") Then
                                            Dim Quantity As Integer = GetRowQuantity(mPartListTable, i)
                                            For j As Integer = 0 To mPartListTable.Columns.Count - 1
                                                Dim oColName As String
                                                ReadOK = True
                                                Try
                                                    oColName = (CType(mPartListTable.Columns(j), CellRange)).GetCustomData("ColumnName")
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    ReadOK = False
                                                End Try
                                                If ReadOK Then

                                                    ' Quantity is read from the row before the column
                                                    ' scan, so it is known for the Area product whatever
                                                    ' the column order.
                                                    If oColName.ToUpper = "QTY" Or oColName.ToUpper = "QUANTITY" Then
                                                        Quantity = CType(mPartListTable.Cells(i, j).Value, Integer)
                                                    End If
                                                    If oProp.InternalName.ToUpper = oColName.ToUpper Then
                                                        ' A null cell value is replaced by an empty string
                                                        ' so the ToUpper comparisons below have text to work
                                                        ' on.
                                                        If IsNothing(mPartListTable.Cells(i, j).Value) Then
                                                            mPartListTable.Cells(i, j).Value = ""
                                                        End If
                                                        Dim PropValue, NewText As String
                                                        PropValue = oProp.Value
                                                        ' For Area properties the stored value is scaled by
                                                        ' the row quantity, e.g. Value "2.5" with Quantity 4
                                                        ' gives PropValue "10"; a blank value is left as it
                                                        ' is.
                                                        If oProp.Datatype = PropertySpec.EnumDataType.Area Then
                                                            If Not oProp.Value.Trim = "" Then
                                                                PropValue = CDbl(oProp.Value) * Quantity
                                                            End If
                                                        End If
                                                        ' When the property name carries a braced suffix,
                                                        ' the cell may show the value followed by that
                                                        ' suffix in round brackets, e.g. Name "Size {x}" and
                                                        ' PropValue "10" give NewText "10 (x)".
                                                        If oProp.Name.Contains("{") Then
                                                            NewText = PropValue & " " & oProp.Name.Remove(0, oProp.Name.LastIndexOf("{"))
                                                            NewText = NewText.Replace("{", "(")
                                                            NewText = NewText.Replace("}", ")")
                                                        Else
                                                            NewText = PropValue
                                                        End If
                                                        ' The cell is only touched when its text differs,
                                                        ' ignoring case, from both the plain value and the
                                                        ' suffixed form, so a cell already showing either
                                                        ' one is left alone.
                                                        If mPartListTable.Cells(i, j).Value.ToUpper <> PropValue.ToUpper Then
                                                            If mPartListTable.Cells(i, j).Value.ToUpper <> NewText.ToUpper Then
                                                                ' SetCustomData records the raw, unscaled value and
                                                                ' the data type on the cell and toggles its colour;
                                                                ' the cell text itself is not rewritten here.
                                                                SetCustomData(mPartListTable, i, j, oProp.InternalName.ToUpper, oProp.Value, CInt(oProp.Datatype))
                                                                isChanged = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            If isChanged Then
                                                ' The row flag tells later processing which row to
                                                ' push on; the method then leaves the row loop for
                                                ' this table.
                                                CType(mPartListTable.Rows(i), CellRange).SetCustomData("IsChanged", "True") 'Needed to update DB Table
                                                Exit For
                                            End If
                                        ElseIf mSymbolHandle.Contains("KEY" & oSymbolHandle & "_") Then
                                            Dim Quantity As Integer
                                            For j As Integer = 0 To mPartListTable.Columns.Count - 1
                                                Dim oColName As String
                                                ReadOK = True
                                                Try
                                                    oColName = (CType(mPartListTable.Columns(j), CellRange)).GetCustomData("ColumnName")
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    ReadOK = False
                                                End Try
                                                If ReadOK Then

                                                    ' Assembly and item ID changes only ever touch the
                                                    ' ITEMID column; other columns, including quantity,
                                                    ' are ignored in this branch.
                                                    If oProp.InternalName.ToUpper = "ASSEMBLYID" Or oProp.InternalName.ToUpper = "ITEMID" Then
                                                        If oColName.ToUpper = "ITEMID" Then
                                                            ' The item ID is treated as prefix, separator,
                                                            ' suffix, and the settings decide whether the
                                                            ' separator is "." or "-".
                                                            Dim SepString As String = "."
                                                            If drgSettings.ComponentItemIDSeparator = Settings.EnumItemIDSeparator.Dash Then
                                                                SepString = "-"
                                                            End If
                                                            Dim ItemPart1 As String
                                                            Dim ItemPart2 As String
                                                            Try
                                                                ' With "." as separator, "A1.12" gives ItemPart1
                                                                ' "A1"; if the separator is absent, IndexOf returns
                                                                ' -1, Remove throws, and ItemPart1 becomes empty.
                                                                ItemPart1 = mPartListTable.Cells(i, j).Value.ToString.Remove(mPartListTable.Cells(i, j).Value.ToString.IndexOf(SepString))
                                                            Catch
                                                                ItemPart1 = String.Empty
                                                            End Try
                                                            If Not ItemPart1 = String.Empty Then
                                                                ' Removing the prefix and separator leaves the
                                                                ' suffix, e.g. "12" from "A1.12"; with no prefix the
                                                                ' whole cell value is used as the suffix.
                                                                ItemPart2 = mPartListTable.Cells(i, j).Value.ToString.Replace(ItemPart1 & SepString, "")
                                                            Else
                                                                ItemPart2 = mPartListTable.Cells(i, j).Value
                                                            End If
                                                            If oProp.InternalName.ToUpper = "ASSEMBLYID" Then
                                                                ' A new assembly ID replaces the prefix, e.g. "B2"
                                                                ' turns "A1.12" into "B2.12"; an empty assembly ID
                                                                ' drops the prefix and leaves "12".
                                                                If ItemPart1.ToUpper <> oProp.Value.ToUpper And oProp.Value <> "" Then
                                                                    SetCustomData(mPartListTable, i, j, "ITEMID", oProp.Value & SepString & ItemPart2, oProp.Datatype)
                                                                ElseIf ItemPart1.ToUpper <> oProp.Value.ToUpper Then
                                                                    SetCustomData(mPartListTable, i, j, "ITEMID", ItemPart2, oProp.Datatype)
                                                                End If
                                                            ElseIf oProp.InternalName.ToUpper = "ITEMID" Then
                                                                ' A new item ID keeps any existing prefix, e.g. "15"
                                                                ' turns "A1.12" into "A1.15", or into plain "15"
                                                                ' when there was no prefix.
                                                                If ItemPart2.ToUpper <> oProp.Value.ToUpper And ItemPart1 <> "" Then
                                                                    SetCustomData(mPartListTable, i, j, "ITEMID", ItemPart1 & SepString & oProp.Value, oProp.Datatype)
                                                                ElseIf ItemPart2.ToUpper <> oProp.Value.ToUpper Then
                                                                    SetCustomData(mPartListTable, i, j, "ITEMID", oProp.Value, oProp.Datatype)
                                                                End If
                                                            End If
                                                            ' The row is flagged as changed as soon as the
                                                            ' ITEMID column is reached, even when both
                                                            ' comparisons above found nothing to write.
                                                            isChanged = True
                                                            Exit For
                                                        End If
                                                    Else
                                                        If oColName.ToUpper = "QTY" Or oColName.ToUpper = "QUANTITY" Then
                                                            Quantity = CType(mPartListTable.Cells(i, j).Value, Integer)
                                                        End If
                                                        If oProp.InternalName.ToUpper = oColName.ToUpper Then
                                                            If IsNothing(mPartListTable.Cells(i, j).Value) Then
                                                                mPartListTable.Cells(i, j).Value = ""
                                                            End If
                                                            Dim PropValue, NewText As String
                                                            PropValue = oProp.Value
                                                            If oProp.Datatype = PropertySpec.EnumDataType.Area Then
                                                                If Not oProp.Value.Trim = "" Then
                                                                    PropValue = CDbl(oProp.Value) * Quantity
                                                                End If
                                                            End If
                                                            ' ToCheckCellColor is set when the cell already
                                                            ' shows the new value, so only the stored marker and
                                                            ' the cell colour need to follow the change.
                                                            Dim ToCheckCellColor As Boolean = False
                                                            If oProp.Name.Contains("{") Then
                                                                NewText = PropValue & " " & oProp.Name.Remove(0, oProp.Name.LastIndexOf("{"))
                                                                NewText = NewText.Replace("{", "(")
                                                                NewText = NewText.Replace("}", ")")
                                                            Else
                                                                NewText = PropValue
                                                            End If
                                                            If mPartListTable.Cells(i, j).Value.ToUpper <> PropValue.ToUpper Then
                                                                If mPartListTable.Cells(i, j).Value.ToUpper <> NewText.ToUpper Then
                                                                    SetCustomData(mPartListTable, i, j, oProp.InternalName.ToUpper, oProp.Value, CInt(oProp.Datatype))
                                                                    isChanged = True
                                                                    Exit For
                                                                Else
                                                                    ToCheckCellColor = True
                                                                End If
                                                            Else
                                                                ToCheckCellColor = True
                                                            End If
                                                            If ToCheckCellColor Then
                                                                Dim mCellColor As String = ""
                                                                Try 'Set Color of relevant cells
                                                                    ' The property value last recorded on the cell is
                                                                    ' compared with the new one; a cell with no such
                                                                    ' entry throws and is skipped by the empty Catch.
                                                                    mCellColor = CType(mPartListTable.Cells(i, j), CellRange).GetCustomData(oProp.InternalName.ToUpper)
                                                                    If mCellColor.ToUpper <> oProp.Value.ToUpper Then
                                                                        CType(mPartListTable.Cells(i, j), CellRange).SetCustomData(oProp.InternalName.ToUpper, oProp.Value)
                                                                        CType(mPartListTable.Cells(i, j), CellRange).SetCustomData("DATATYPE", oProp.Datatype)
                                                                        Dim mCellContent As CellContent = mPartListTable.Cells(i, j).Contents.Item(0)
                                                                        ' The colour index saved earlier by SetCustomData
                                                                        ' under "CellColor" is restored, which clears the
                                                                        ' change highlight once the cell and its stored
                                                                        ' value agree again.
                                                                        Dim oCellColor As Integer = CType(CType(mPartListTable.Cells(i, j), CellRange).GetCustomData("CellColor"), Integer)
                                                                        CType(mPartListTable.Cells(i, j), CellRange).ContentColor = Color.FromColorIndex(ColorMethod.ByAci, oCellColor)
                                                                        isChanged = True
                                                                        Exit For
                                                                    End If
                                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                                End Try
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            If isChanged Then
                                                CType(mPartListTable.Rows(i), CellRange).SetCustomData("IsChanged", "True") 'Needed to update DB Table
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' The table's extended data is rewritten only when some row changed,
                            ' and the application name is kept so later calls still find the table
                            ' with the same filter.
                            If isChanged Then
                                'Write XData to PartList Table Object
                                RegisterXDataApp(ActiveDWGDocument, mTrans, "VESTHyDrawPartsList")
                                Dim oBuffer As New ResultBuffer
                                oBuffer.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList"))
                                oBuffer.Add(New TypedValue(DxfCode.ExtendedDataReal, False))
                                ' Assigning XData replaces the table's existing entries for this
                                ' application with just the name and one real value.
                                CType(oEnt, Table).XData = oBuffer
                            End If
                        End If

                    Next
                    ' All tables are committed together after the loop, so edits to an earlier
                    ' table are kept only if the later tables raise no AutoCAD exception.
                    mTrans.Commit()

                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Only AutoCAD exceptions abort explicitly; any other exception still passes
                    ' through Finally, where disposing the uncommitted transaction discards its
                    ' changes.
                    mTrans.Abort()
                Finally
                    mTrans.Dispose()
                    oDocumentLock.Dispose()
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Stores the new value and data type as custom data on one cell, remembers the cell's own
    ''' colour under "CellColor" and then switches the content colour to mark the cell as changed.
    ''' </summary>
    Private Shared Sub SetCustomData(ByRef mPartListTable As Table, ByVal RowIndex As Integer, ByVal ColumnIndex As Integer, ByVal PropName As String, ByVal PropValue As String, ByVal oDataType As String)
        CType(mPartListTable.Cells(RowIndex, ColumnIndex), CellRange).SetCustomData(PropName, PropValue)
        CType(mPartListTable.Cells(RowIndex, ColumnIndex), CellRange).SetCustomData("DATATYPE", oDataType)
        Dim mCellContent As CellContent = mPartListTable.Cells(RowIndex, ColumnIndex).Contents.Item(0)
        Dim CurrColor As Integer = 0
        Try
            ' A cell with no stored "CellColor" throws here, and CurrColor stays 0.
            CurrColor = CType(CType(mPartListTable.Cells(RowIndex, ColumnIndex), CellRange).GetCustomData("CellColor"), Integer)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try
        ' The current colour is saved only when it differs from the stored one and from the colour
        ' of cell (0,0), and is not the change highlight; e.g. content index 3, nothing stored, cell
        ' (0,0) index 7 saves 3.
        Dim Highlight As Color = If(mPartListTable.Cells(0, 0).Contents(0).ContentColor = Color.FromColor(System.Drawing.Color.Red), Color.FromColorIndex(ColorMethod.None, 0), Color.FromColor(System.Drawing.Color.Red))
        If Not mCellContent.ContentColor.ColorIndex = CurrColor And Not mPartListTable.Cells(0, 0).Contents.Item(0).ContentColor.ColorIndex = CurrColor And Not mCellContent.ContentColor = Highlight Then
            CType(mPartListTable.Cells(RowIndex, ColumnIndex), CellRange).SetCustomData("CellColor", mCellContent.ContentColor.ColorIndex)
        End If
        ' Cell (0,0) sets the highlight: changed cells turn red unless that cell is itself red, in
        ' which case they get index 0 with ColorMethod.None instead.
        mCellContent.ContentColor = Highlight
    End Sub
    Private Shared Function GetRowQuantity(ByVal mPartListTable As Table, ByVal RowIndex As Integer) As Integer
        For j As Integer = 0 To mPartListTable.Columns.Count - 1
            Dim oColName As String = ""
            Dim ReadOK As Boolean = True
            Try
                oColName = (CType(mPartListTable.Columns(j), CellRange)).GetCustomData("ColumnName")
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ReadOK = False
            End Try
            If ReadOK AndAlso (oColName.ToUpper = "QTY" Or oColName.ToUpper = "QUANTITY") Then
                Return CType(mPartListTable.Cells(RowIndex, j).Value, Integer)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Adds the application name to the RegApp table only if it is absent, so repeated calls with
    ''' the same name do nothing after the first.
    ''' </summary>
    Friend Shared Sub RegisterXDataApp(acDocument As Document, oTrans As Transaction, ByVal AppName As String)
        ' ObjectId.GetObject opens the table through the top transaction of the document's
        ' database, which the caller has already started.
        Dim mRegAppTable As RegAppTable = acDocument.Database.RegAppTableId.GetObject(OpenMode.ForWrite)
        If Not mRegAppTable.Has(AppName) Then

            Dim mRegAppTableRecord As New RegAppTableRecord
            mRegAppTableRecord.Name = AppName
            mRegAppTable.Add(mRegAppTableRecord)
            ' The new record is handed to the caller's transaction, so it is kept only if that
            ' transaction commits.
            oTrans.AddNewlyCreatedDBObject(mRegAppTableRecord, True)
        End If
    End Sub
    ''' <summary>
    ''' Packs a string into an extended-data buffer: group 1001 carries the application name,
    ''' followed by the string's UTF-8 bytes split across group 1004 binary entries.
    ''' </summary>
    Friend Shared Function GetBufferFromString(ByVal Str As String, AppName As String) As ResultBuffer
        Dim i As Integer = 0
        Dim res As New ResultBuffer()
        res.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppName))
        Dim encoding As New Text.UTF8Encoding()
        Dim chunk As Byte() = New Byte(126) {}
        i = 0
        ' A reader must concatenate the 1004 entries in order and decode them as UTF-8; a
        ' character that spans a chunk boundary is restored only after joining.
        Dim encodedString As Byte() = encoding.GetBytes(Str)
        ' The encoded string is stored in chunks of 127 bytes
        ' The totalChunks variable ensures that we won't double store the last chunk if there is not a remainder involved
        Dim totalChunks As Integer = ((encodedString.Length - 1) / 127)

        ' For loop increments i by 127 for each chunk up to totalChunks so that it steps through the string
        For cnt As Integer = 0 To totalChunks
            ' For 300 bytes, totalChunks is 299/127 rounded to 2, so three passes copy bytes
            ' 0-126, 127-253 and then the 46-byte remainder starting at 254.
            If i < (encodedString.Length - 127) Then
                '  Copy current iteration's 127 bytes
                Array.Copy(encodedString, i, chunk, 0, 127)
                res.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, chunk))
                ' Jump i to next starting sub string chunk
                i += 127
            ElseIf i < encodedString.Length Then
                ' The last chunk is sized to the remaining bytes, so the buffer carries no
                ' padding; an empty string gives totalChunks 0, one pass that adds nothing, and a
                ' buffer holding only the application name.
                Dim remainder As Integer = encodedString.Length - i
                chunk = New Byte(remainder - 1) {}
                '  Copy the remaining bytes
                Array.Copy(encodedString, i, chunk, 0, remainder)
                res.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, chunk))
                ' Jump i to next starting sub string chunk
                i += 127
            End If
        Next
        ' The caller still has to register the application name before assigning this buffer as
        ' XData.
        Return res
    End Function

    ''' <summary>
    ''' Rebuilds a HyDSystem from the entities inside the block definition of the given subsystem
    ''' reference and returns Nothing if an AutoCAD exception occurs while reading it.
    ''' </summary>
    Public Shared Function GetHyDrawSystemForSubSystem(ByVal SubSystemObjectID As ObjectId) As HyDSystem
        Dim oTrans As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
        Dim mySystem As New HyDSystem
            Try
                Dim oBlockReference As BlockReference = oTrans.GetObject(SubSystemObjectID, OpenMode.ForRead)
                ' The block reference only points to its definition, so the member entities are
                ' read from the referenced BlockTableRecord.
                Dim mBlockTableRecord As BlockTableRecord = oTrans.GetObject(oBlockReference.BlockTableRecord, OpenMode.ForRead)
                Dim myEtor As BlockTableRecordEnumerator = mBlockTableRecord.GetEnumerator
                ' Both helpers are created once and reused for every entity below, to classify
                ' each one and to read its properties.
                Dim mSymbolUtil As New HyDrawCAD_InsertSymbol.SymbolProperty(ActiveDWGDocument)
                Dim mConnectionUtil As New HyDrawCAD_Connections.ConnectionProperties(ActiveDWGDocument)
                'First of all take all blockreferences to add all components,ports and nozzles
                Do While myEtor.MoveNext
                    Dim oBlkRef As Entity = oTrans.GetObject(myEtor.Current, OpenMode.ForRead)
                    If TypeOf (oBlkRef) Is BlockReference Then
                        ' Block references that are not valid symbols, or that count as
                        ' non-component symbols, are skipped without being added.
                        If mSymbolUtil.IsValidSymbol(oBlkRef) Then
                            Dim ComponentType As String = mSymbolUtil.GetComponentType(oBlkRef)
                            If Not mSymbolUtil.IsNoneComponentSymbol(oBlkRef) Then
                                ' The checks run in a fixed order: port type first, then envelope,
                                ' then connector, and anything left over is added as a component.
                                If ComponentType.ToUpper = "PORT" Then
                                    AddPort(mySystem, oBlkRef, mSymbolUtil)
                                Else
                                    If mSymbolUtil.IsEnvelope(oBlkRef) Then
                                        AddEnvelope(mySystem, oBlkRef, mSymbolUtil)
                                    Else
                                        If mSymbolUtil.IsHyDrawConnector(oBlkRef) Then
                                            AddConnection(mySystem, oBlkRef, mConnectionUtil)
                                        Else
                                            AddComponent(mySystem, oBlkRef, mSymbolUtil)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    ElseIf TypeOf (oBlkRef) Is Polyline Then
                        ' Polylines become connections when they are valid connection lines,
                        ' otherwise envelopes when recognised as such; all other polylines and
                        ' entity types are ignored.
                        If mConnectionUtil.IsValidConnectionLine(oBlkRef) Then
                            AddConnection(mySystem, oBlkRef, mConnectionUtil)
                        Else
                            If mSymbolUtil.IsEnvelope(oBlkRef) Then
                                AddEnvelope(mySystem, oBlkRef, mSymbolUtil)
                            End If
                        End If
                    End If
                    oBlkRef.Dispose()
                    oBlkRef = Nothing
                Loop
                ' The transaction only reads, so committing just ends it; the system built in
                ' memory is returned after Finally has disposed the transaction.
                oTrans.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                oTrans.Abort()
                ' On failure the caller gets Nothing rather than a partly filled system.
                Return Nothing
            Finally
                oTrans.Dispose()
            End Try
            Return mySystem
    End Function

End Class
