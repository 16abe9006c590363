Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Class HyDrawObjectsManager
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
    ''' <summary>
    ''' Gives the component the accessory-style item ID derived from its current ItemID, then writes
    ''' it to the entity as envelope display text or symbol ItemID, then to HydrwComp, and redraws
    ''' the balloons. The entity write is skipped when SymProp reports a none-component symbol, but
    ''' the in-memory ID and the balloons are still updated.
    ''' </summary>
    Public Shared Sub RemoveSubItemIdFromCompId(oEntity As Entity, HydrwComp As HyDrawSystem.ComponentBase, DRGSetting As HyDrawCAD2020_Utility.Settings, SymProp As HyDrawCAD_InsertSymbol.SymbolProperty)
        ' The new ID is computed from the value before it is overwritten further down, so this
        ' call has to come first.
        Dim newItemID As String = ItemIDUtility.GetCompIDforAccessoryFromCompITemID(DRGSetting, HydrwComp.Symbol.ItemID.Value)
        If SymProp.IsNoneComponentSymbol(oEntity) = False Then

            If SymProp.IsEnvelope(oEntity) Then
                ' Envelopes keep their ID as display text under the "ItemID" key, so they go
                ' through UpdateEnvelopeDisplayText rather than UpadateItemID.
                SymProp.UpdateEnvelopeDisplayText(oEntity.ObjectId, "ItemID", newItemID)
            Else
                SymProp.UpadateItemID(oEntity.ObjectId, newItemID)
            End If
        End If
        HydrwComp.Symbol.ItemID.Value = newItemID
        ' Balloons are redrawn last, after both the entity and HydrwComp carry the new ID.
        SymProp.ReDrawSymbolsBalloons(oEntity.ObjectId, True, False)

    End Sub

    ''' <summary>
    ''' Assigns a new item ID to one system accessory through ItemIDUtility, inside a transaction on
    ''' the active drawing. Any exception aborts the transaction and is swallowed, so the caller
    ''' gets no error and nothing written during the transaction is kept.
    ''' </summary>
    Public Shared Sub AssignItemIDToSystemAccessory(ByRef SysAcc As HyDrawSystem.Accessory, ByRef SystemAccessories As HyDrawSystem.Accessories)
        Dim DRGSetting = HyDrawCAD2020_Utility.CUtility.ReadData(ActiveDWGDocument)
        Dim strISOPrefix As String = String.Empty
        ' The ISO prefix is only fetched for the ISO naming style; under any other style an empty
        ' prefix is passed on.
        If DRGSetting.NamingStyle = HyDrawCAD2020_Utility.Settings.EnumNamingStyle.ISONamingStyle Then strISOPrefix = HyDrawCAD2020_Utility.CUtility.GetISOPrefix(ActiveDWGDocument)
        Using MyTr As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim maxVal As Integer
                Dim newItemID As String = HyDrawCAD2020_Utility.CUtility.GetNewItemID(ActiveDWGDocument)
                Dim IDObj As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
                ' maxVal is passed at its default of 0. Changes are kept only if this call returns
                ' without throwing, since Commit follows directly.
                IDObj.AssignNewItemIDToSystemAccessory(SysAcc, strISOPrefix, DRGSetting, maxVal, SystemAccessories)
                MyTr.Commit()
            Catch ex As Exception
                MyTr.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Computes a new item ID for the symbol entity at SymbolID and returns it. It returns an empty
    ''' string when the ID is null, when no branch below applies, or when an exception aborts the
    ''' transaction. The work is done by ItemIDUtility.GetNewItemIDForComponent, which is told
    ''' whether the data is an envelope and whether to update equivalent component IDs.
    ''' </summary>
    Public Shared Function GetNewItemID(SymbolID As ObjectId, UpdateEquivalentCompItemID As Boolean, Optional RepalcedItemID As String = "", Optional ReplacedSymbolHandle As String = "") As String
        If SymbolID.IsNull() = True Then Return String.Empty
        Dim DRGSetting = HyDrawCAD2020_Utility.CUtility.ReadData(ActiveDWGDocument)
        Dim strISOPrefix As String = String.Empty
        If DRGSetting.NamingStyle = HyDrawCAD2020_Utility.Settings.EnumNamingStyle.ISONamingStyle Then strISOPrefix = HyDrawCAD2020_Utility.CUtility.GetISOPrefix(ActiveDWGDocument)
        Dim SymProp As New HyDrawCAD_InsertSymbol.SymbolProperty(ActiveDWGDocument)
        Dim newItemID As New ItemIDObjectDetails
        Dim ComponentID As String = String.Empty
        Using MyTr As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim MyEntity As Entity = MyTr.GetObject(SymbolID, OpenMode.ForRead)
                Dim IDObj As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
                Dim maxVal As Integer
                ' Branching, traced: a valid symbol that is not a none-component symbol gets an
                ' envelope ID if it is an envelope and is read as a Component otherwise. A valid
                ' none-component symbol gets no ID.
                ' A symbol that fails IsValidSymbol gets an ID only if it is an envelope.
                If SymProp.IsValidSymbol(MyEntity) Then
                    Dim strCompType As String = SymProp.GetComponentType(MyEntity)
                    If SymProp.IsEnvelope(MyEntity) Then
                        If SymProp.IsNoneComponentSymbol(MyEntity) = False Then
                            Dim MyEnv As New HyDrawSystem.Envelope
                            SymProp.ReadData(MyEntity, MyEnv)
                            ' With GroupByComponentCode set, the item's own ComponentCode replaces
                            ' the prefix, overriding the ISO prefix chosen above.
                            If DRGSetting.GroupByComponentCode Then strISOPrefix = MyEnv.InternalProperties.Item("ComponentCode").Value
                            ComponentID = IDObj.GetNewItemIDForComponent(MyEnv, True, UpdateEquivalentCompItemID, strISOPrefix, DRGSetting, SymbolID, maxVal)
                        End If
                    ElseIf SymProp.IsNoneComponentSymbol(MyEntity) = False Then
                        Dim MyComp As New HyDrawSystem.Component
                        SymProp.ReadData(MyEntity, MyComp)
                        ' Exit Function leaves before Commit, so the Using block disposes the
                        ' uncommitted transaction. The function then returns the String default,
                        ' Nothing, not String.Empty.
                        If IsHoseTypeComponent(MyComp) = True And DRGSetting.HoseItemIDSameAsComponent = False Then
                            Exit Function
                        Else
                            If DRGSetting.GroupByComponentCode Then strISOPrefix = MyComp.InternalProperties.Item("ComponentCode").Value
                            ' False marks the data as a component rather than an envelope; maxVal
                            ' is passed at 0 as in the envelope branches.
                            ComponentID = IDObj.GetNewItemIDForComponent(MyComp, False, UpdateEquivalentCompItemID, strISOPrefix, DRGSetting, SymbolID, maxVal)
                        End If
                    End If
                Else
                    ' A symbol that fails IsValidSymbol can still get an ID if it is an envelope;
                    ' any other entity falls through and the empty ComponentID is returned.
                    If SymProp.IsEnvelope(MyEntity) Then
                        Dim MyEnv As New HyDrawSystem.Envelope
                        SymProp.ReadData(MyEntity, MyEnv)
                        If DRGSetting.GroupByComponentCode Then strISOPrefix = MyEnv.InternalProperties.Item("ComponentCode").Value
                        ComponentID = IDObj.GetNewItemIDForComponent(MyEnv, True, UpdateEquivalentCompItemID, strISOPrefix, DRGSetting, SymbolID, maxVal)
                    End If
                End If
                ' Commit keeps any database changes made while the transaction was open. On an
                ' exception they are aborted, and ComponentID stays empty unless the ItemIDUtility
                ' call had already returned.
                MyTr.Commit()
            Catch ex As Exception
                MyTr.Abort()
            End Try
        End Using
        SymProp = Nothing
        Return ComponentID
    End Function

    ''' <summary>
    ''' Scans every parts-list table in the active drawing and flags rows whose stored handles point
    ''' at erased objects. A row gets "IsErased" custom data when at least one of its objects is
    ''' erased. If all of its objects are erased, every non-empty cell is recoloured; otherwise only
    ''' the first QTY or QUANTITY cell is. All tables share one transaction, so an unhandled
    ''' exception in any of them aborts every change.
    ''' </summary>
    Public Shared Sub UpdatePartListTableForErased()
        '1. Get all the Partslist table on drawing
        Dim DocumentObj As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Filter(0) As Autodesk.AutoCAD.DatabaseServices.TypedValue
        ' DXF code 1001 names an extended-data application, so SelectAll returns only entities
        ' carrying xdata registered as "VESTHyDrawPartsList". Entities with that tag that are not
        ' tables are skipped below.
        Filter(0) = (New Autodesk.AutoCAD.DatabaseServices.TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList"))
        Dim SelectionFilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(Filter)
        Dim PromptResult As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = DocumentObj.Editor.SelectAll(SelectionFilter)
        Dim oSSet As Autodesk.AutoCAD.EditorInput.SelectionSet = PromptResult.Value
        ' When nothing matches or the selection fails, the method ends without opening a
        ' transaction.
        If PromptResult.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then Exit Sub
        oSSet = PromptResult.Value
        If oSSet IsNot Nothing Then
            Using MyTr As Transaction = DocumentObj.Database.TransactionManager.StartTransaction
                Try
                    Dim IdInColl As ObjectId() = oSSet.GetObjectIds()
                    For Each sl As ObjectId In IdInColl
                        ' Tables are opened for read and only upgraded to write once a row needs
                        ' flagging, so a table with no flagged rows is never modified.
                        Dim oEntity As Entity = MyTr.GetObject(sl, OpenMode.ForRead)
                        If TypeOf oEntity Is Table Then
                            Dim PartsListTbl As Table = oEntity
                            For RowIndex = 0 To PartsListTbl.Rows.Count - 1
                                Dim ReadDataSuccess As Boolean = True
                                Dim strHandle As String
                                Try
                                    ' The row's "Handle" data holds one or more keys separated by
                                    ' semicolons. A row where reading it throws an AutoCAD runtime
                                    ' exception is skipped.
                                    strHandle = PartsListTbl.Rows.Item(RowIndex).GetCustomData("Handle")
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ReadDataSuccess = False
                                End Try
                                If ReadDataSuccess = True Then
                                    ' Example: "KEY673_COMP;KEY688_SEAL" splits into two keys. Each key
                                    ' is cut before its first underscore, upper-cased and stripped
                                    ' of "KEY", leaving the decimal handle values "673" and "688".
                                    Dim strHandleArr() As String = strHandle.Split(";")
                                    Dim strErased As Integer = 0
                                    For Each SingleHandle As String In strHandleArr
                                        Dim str() As String = SingleHandle.Split("_")
                                        Dim MyHandle As String = str(0).ToUpper.Replace("KEY", "")
                                        Try
                                            ' The lookup does not create missing entries. A key
                                            ' that cannot be turned into a Handle, or that does
                                            ' not resolve, throws and is ignored, so it never
                                            ' counts as erased.
                                            Dim AccID = DocumentObj.Database.GetObjectId(False, New Handle(MyHandle), Nothing)
                                            If AccID.IsErased = True Then strErased = strErased + 1
                                        Catch ex As Exception
                                        End Try
                                    Next

                                    ' Example: three keys with one erased gives strErased = 1, so
                                    ' the row is flagged and only its quantity cell is recoloured.
                                    ' With all three erased, the whole row is recoloured.
                                    If strErased > 0 Then
                                        'check if the line is irased and mark it with red
                                        PartsListTbl.UpgradeOpen()
                                        PartsListTbl.Rows(RowIndex).SetCustomData("IsErased", "True")
                                        If strErased = strHandleArr.Length Then
                                            For ColIndex = 0 To PartsListTbl.Columns.Count - 1
                                                ' Cells whose Value is Nothing are left alone; only
                                                ' the first content of each cell is recoloured.
                                                If PartsListTbl.Cells(RowIndex, ColIndex).Value Is Nothing = False Then
                                                    Dim ContCell As CellContent = PartsListTbl.Cells(RowIndex, ColIndex).Contents(0)
                                                    Try
                                                        ' Only cells that already carry "CellColor" data are
                                                        ' recoloured. A cell where reading that data throws
                                                        ' is skipped by the empty catch.
                                                        If PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor") IsNot Nothing Then
                                                            Dim intColor As Integer = PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor")
                                                            ' The stored CellColor is replaced by the cell's
                                                            ' current colour index only when two things hold:
                                                            ' the current index differs from the stored one, and
                                                            ' cell (0,0)'s colour index also differs from the
                                                            ' stored one.
                                                            If ContCell.ContentColor.ColorIndex <> intColor And PartsListTbl.Cells(0, 0).Contents(0).ContentColor.ColorIndex <> intColor Then PartsListTbl.Cells(RowIndex, ColIndex).SetCustomData("CellColor", ContCell.ContentColor.ColorIndex)
                                                            ' The flag colour is chosen against cell (0,0):
                                                            ' white when that cell's content is red, red
                                                            ' otherwise, so flagged cells never take cell
                                                            ' (0,0)'s colour.
                                                            If PartsListTbl.Cells(0, 0).Contents(0).ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red) Then
                                                                ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.White)
                                                            Else
                                                                ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red)
                                                            End If
                                                        End If
                                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    End Try

                                                End If
                                            Next
                                        Else
                                            ' In a partly erased row only the quantity column is
                                            ' marked. It is found by the column's "ColumnName"
                                            ' custom data, and columns where reading that data
                                            ' throws are skipped.
                                            For ColIndex = 0 To PartsListTbl.Columns.Count - 1
                                                Dim ReadColumnDataSuccess As Boolean = True
                                                Dim strColName As String
                                                Try
                                                    strColName = PartsListTbl.Columns.Item(ColIndex).GetCustomData("ColumnName")
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    ReadColumnDataSuccess = False
                                                End Try
                                                If ReadColumnDataSuccess = True Then
                                                    ' The match is case-insensitive against "QTY" and
                                                    ' "QUANTITY".
                                                    If strColName.ToUpper = "QTY" Or strColName.ToUpper = "QUANTITY" Then
                                                        Dim ContCell As CellContent = PartsListTbl.Cells(RowIndex, ColIndex).Contents(0)

                                                        Try
                                                            If PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor") IsNot Nothing Then
                                                                Dim intColor As Integer = PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor")
                                                                If ContCell.ContentColor.ColorIndex <> intColor And PartsListTbl.Cells(0, 0).Contents(0).ContentColor.ColorIndex <> intColor Then PartsListTbl.Cells(RowIndex, ColIndex).SetCustomData("CellColor", ContCell.ContentColor.ColorIndex)
                                                                If PartsListTbl.Cells(0, 0).Contents(0).ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red) Then
                                                                    ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.White)
                                                                Else
                                                                    ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red)
                                                                End If
                                                            End If
                                                            ' Exit For stops after the first quantity column
                                                            ' when its recolouring did not throw. If it throws,
                                                            ' the catch lets the loop go on to later columns.
                                                            Exit For
                                                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                        End Try
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' One commit covers every table and row touched in this run.
                    MyTr.Commit()
                Catch ex As Exception
                    ' The outer catch takes any exception, so one failure discards the flags set
                    ' on all tables.
                    MyTr.Abort()
                End Try

            End Using
        End If
    End Sub
    ''' <summary>
    ''' Runs the same scan and recolouring as the parameterless overload, but it does not test
    ''' whether objects are erased. A row key counts when it equals a key built from oHandle and
    ''' AccNameID. With oHandle Nothing the key is "KEY_SYS" plus AccNameID; otherwise it is "KEY",
    ''' oHandle, "_" and AccNameID.
    ''' </summary>
    Public Shared Sub UpdatePartListTableForErased(oHandle As String, AccNameID As String)
        '1. Get all the Partslist table on drawing
        Dim DocumentObj As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim Filter(0) As Autodesk.AutoCAD.DatabaseServices.TypedValue
        Filter(0) = (New Autodesk.AutoCAD.DatabaseServices.TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawPartsList"))
        Dim SelectionFilter As New Autodesk.AutoCAD.EditorInput.SelectionFilter(Filter)
        Dim PromptResult As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = DocumentObj.Editor.SelectAll(SelectionFilter)
        Dim oSSet As Autodesk.AutoCAD.EditorInput.SelectionSet = PromptResult.Value
        ' As in the other overload, nothing is opened when the selection finds no tagged entities.
        If PromptResult.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then Exit Sub
        oSSet = PromptResult.Value
        If oSSet IsNot Nothing Then
            Using MyTr As Transaction = DocumentObj.Database.TransactionManager.StartTransaction
                Try
                    Dim IdInColl As ObjectId() = oSSet.GetObjectIds()
                    For Each sl As ObjectId In IdInColl
                        Dim oEntity As Entity = MyTr.GetObject(sl, OpenMode.ForRead)
                        If TypeOf oEntity Is Table Then
                            Dim PartsListTbl As Table = oEntity
                            For RowIndex = 0 To PartsListTbl.Rows.Count - 1
                                Dim ReadDataSuccess As Boolean = True
                                Dim strHandle As String
                                Try
                                    strHandle = PartsListTbl.Rows.Item(RowIndex).GetCustomData("Handle")
                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    ReadDataSuccess = False
                                End Try
                                If ReadDataSuccess = True Then
                                    ' Keys are compared whole here, without the underscore split
                                    ' used by the other overload.
                                    Dim strHandleArr() As String = strHandle.Split(";")
                                    Dim strErased As Integer = 0
                                    For Each SingleHandle As String In strHandleArr
                                        If oHandle Is Nothing Then
                                            ' Example: with AccNameID "acc1" and oHandle Nothing,
                                            ' a key "KEY_SYSACC1" matches in any letter case.
                                            If SingleHandle.ToUpper = "KEY_SYS" + AccNameID.ToUpper Then
                                                strErased = strErased + 1
                                            End If
                                        Else
                                            ' SingleHandle is upper-cased but oHandle is inserted
                                            ' as given, so a match needs oHandle in upper case.
                                            ' With oHandle "2A1" and AccNameID "acc1", the key
                                            ' "key2a1_acc1" becomes "KEY2A1_ACC1" and matches.
                                            ' AccNameID must not be Nothing, since ToUpper on it
                                            ' would throw and abort the whole transaction.
                                            If SingleHandle.ToUpper = "KEY" + oHandle + "_" + AccNameID.ToUpper Then
                                                strErased = strErased + 1
                                            End If
                                        End If
                                    Next
                                    If strErased > 0 Then
                                        'check if the line is irased and mark it with red
                                        PartsListTbl.UpgradeOpen()
                                        PartsListTbl.Rows(RowIndex).SetCustomData("IsErased", "True")
                                        ' When every key in the row matched, all of the row's
                                        ' non-empty cells are recoloured; a partial match
                                        ' recolours only the quantity cell.
                                        If strErased = strHandleArr.Length Then
                                            For ColIndex = 0 To PartsListTbl.Columns.Count - 1
                                                If PartsListTbl.Cells(RowIndex, ColIndex).Value Is Nothing = False Then
                                                    Dim ContCell As CellContent = PartsListTbl.Cells(RowIndex, ColIndex).Contents(0)
                                                    ' There is no per-cell Try here, so an AutoCAD
                                                    ' exception from reading "CellColor" reaches the
                                                    ' outer catch and aborts every change in this run.
                                                    If PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor") IsNot Nothing Then
                                                        Dim intColor As Integer = PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor")
                                                        If ContCell.ContentColor.ColorIndex <> intColor And PartsListTbl.Cells(0, 0).Contents(0).ContentColor.ColorIndex <> intColor Then PartsListTbl.Cells(RowIndex, ColIndex).SetCustomData("CellColor", ContCell.ContentColor.ColorIndex)
                                                        If PartsListTbl.Cells(0, 0).Contents(0).ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red) Then
                                                            ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.White)
                                                        Else
                                                            ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red)
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Else
                                            For ColIndex = 0 To PartsListTbl.Columns.Count - 1
                                                Dim ReadColumnDataSuccess As Boolean = True
                                                Dim strColName As String
                                                Try
                                                    strColName = PartsListTbl.Columns.Item(ColIndex).GetCustomData("ColumnName")
                                                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                    ReadColumnDataSuccess = False
                                                End Try
                                                If ReadColumnDataSuccess = True Then
                                                    If strColName.ToUpper = "QTY" Or strColName.ToUpper = "QUANTITY" Then
                                                        Dim ContCell As CellContent = PartsListTbl.Cells(RowIndex, ColIndex).Contents(0)
                                                        ' The same colour rules as for full rows apply to
                                                        ' the quantity cell, again without a per-cell catch.
                                                        If PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor") IsNot Nothing Then
                                                            Dim intColor As Integer = PartsListTbl.Cells(RowIndex, ColIndex).GetCustomData("CellColor")
                                                            If ContCell.ContentColor.ColorIndex <> intColor And PartsListTbl.Cells(0, 0).Contents(0).ContentColor.ColorIndex <> intColor Then PartsListTbl.Cells(RowIndex, ColIndex).SetCustomData("CellColor", ContCell.ContentColor.ColorIndex)
                                                            If PartsListTbl.Cells(0, 0).Contents(0).ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red) Then
                                                                ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.White)
                                                            Else
                                                                ContCell.ContentColor = Autodesk.AutoCAD.Colors.Color.FromColor(Drawing.Color.Red)
                                                            End If
                                                        End If
                                                        ' Exit For sits outside the CellColor check, so the
                                                        ' loop stops at the first quantity column even when
                                                        ' that cell has no stored colour.
                                                        Exit For
                                                    End If
                                                End If

                                            Next
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' One commit covers every table matched in this run; the outer catch aborts
                    ' them all on any exception.
                    MyTr.Commit()
                Catch ex As Exception
                    MyTr.Abort()
                End Try

            End Using
        End If
    End Sub
End Class
