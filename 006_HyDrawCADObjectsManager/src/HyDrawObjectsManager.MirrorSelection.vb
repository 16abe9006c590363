Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_Connections

Partial Public Class HyDrawObjectsManager : Implements IExtensionApplication

    ''' <summary>
    ''' The function performs Mirror Symbols
    ''' </summary>
    Private Sub MirrorSelectesSymbols(ByVal oCollecion As ObjectIdCollection, ByVal IsErased As Boolean)
        ' Holds every id already handled, both the selected entities and the entities inside
        ' subsystem definitions, so that nothing is mirrored or cleared twice when the selection
        ' and a block definition reach the same object.
        Dim CollBlockTableIds As ObjectIdCollection = New ObjectIdCollection
        Dim oSymbolProperty As SymbolProperty = New SymbolProperty(ActiveDWGDocument)
        Dim oConnProperty As ConnectionProperties = New ConnectionProperties(ActiveDWGDocument)
        Dim tr As Transaction = ActiveDWGDocument.TransactionManager.StartTransaction
        ' MIRRTEXT is read once here and passed to every MirrorSingleSymbol call. CBool turns its
        ' 0/1 value into False/True, so every entity in this run is mirrored under the same text
        ' rule.
        Dim blnMirrorTextFlag = CBool(Core.Application.GetSystemVariable("MIRRTEXT"))

        ' A single transaction covers the whole selection. The entities opened here stay open for
        ' the helpers below, which upgrade and downgrade them in place. Nothing is written until
        ' the Commit after the loop.
        Using (tr)
            Try
                For Each Item As ObjectId In oCollecion
                    If Not Item.IsErased Then
                        ' This inner Try swallows AutoCAD errors for one item, so a bad entity is
                        ' skipped and the rest of the selection is still mirrored and committed.
                        Try
                            Dim oEnt As Entity = tr.GetObject(Item, OpenMode.ForRead)
                            If CollBlockTableIds.Contains(Item) = False Then
                                CollBlockTableIds.Add(oEnt.ObjectId)
                                ' Subsystem references are handled through their block definition.
                                ' Each nested block reference and polyline is mirrored relative to
                                ' the parent's rotation, and the True flag tells
                                ' MirrorSingleSymbol that the entity is nested.
                                If oSymbolProperty.IsValidSubSystem(oEnt) Then
                                    Dim oBlockRef As BlockReference = oEnt
                                    Dim oBlockTabeRecord As BlockTableRecord = tr.GetObject(oBlockRef.BlockTableRecord, OpenMode.ForRead)
                                    ' GetBlockReferenceIds(True, False) counts the references that
                                    ' use this record directly. When any exist, the definition is
                                    ' copied to a new record, so edits to the nested entities
                                    ' below change only this reference's copy.
                                    If oBlockTabeRecord.GetBlockReferenceIds(True, False).Count > 0 Then
                                        'Explode the nested Blocks and update the subsystem Block's Blocktablerecord
                                        Dim DBResults As Database = ActiveDWGDocument.Database.Wblock(oBlockTabeRecord.ObjectId)
                                        ' Inserting the wblocked database under an empty name
                                        ' creates a new block table record and returns its id. The
                                        ' reference is then pointed at that copy, and the copy
                                        ' gets a GUID name so it cannot clash with an existing
                                        ' block name.
                                        Dim newblkRefId As ObjectId = ActiveDWGDocument.Database.Insert(String.Empty, DBResults, True)
                                        oBlockRef.UpgradeOpen()
                                        oBlockRef.BlockTableRecord = newblkRefId
                                        oBlockTabeRecord = tr.GetObject(newblkRefId, OpenMode.ForWrite)
                                        oBlockTabeRecord.Name = Guid.NewGuid.ToString
                                        DBResults.Dispose()
                                    End If

                                    ' This loop walks the current record of oBlockRef. After the
                                    ' copy step above, that record is the GUID-named copy.
                                    For Each objId As ObjectId In oBlockTabeRecord
                                        Dim oBlockEnt As DBObject = tr.GetObject(objId, OpenMode.ForRead)
                                        If CollBlockTableIds.Contains(oBlockEnt.ObjectId) = False Then
                                            CollBlockTableIds.Add(oBlockEnt.ObjectId)
                                            If TypeOf (oBlockEnt) Is BlockReference Then
                                                Dim oSymbolRef As BlockReference = oBlockEnt
                                                ' Every nested block reference loses its net-list
                                                ' data. Only nested ports also get their envelope
                                                ' reassigned, after mirroring, so that the
                                                ' intersection test uses the mirrored position.
                                                MirrorSingleSymbol(oSymbolRef, tr, blnMirrorTextFlag, True, oBlockRef.Rotation, IsErased, oSymbolProperty, oConnProperty, oCollecion)
                                                RemoveNetListInfo(oBlockEnt)
                                                If oSymbolProperty.IsPortSymbol(oBlockEnt) Then
                                                    UpdatePortEnvelopeData(oBlockEnt)
                                                End If
                                            ElseIf TypeOf (oBlockEnt) Is Polyline Then
                                                ' Nested polylines are always mirrored, but their
                                                ' net info is cleared only when they are HyDraw
                                                ' connectors. They do not get the label relinking
                                                ' that top-level polylines get.
                                                MirrorSingleSymbol(CType(oBlockEnt, Entity), tr, blnMirrorTextFlag, True, oBlockRef.Rotation, IsErased, oSymbolProperty, oConnProperty, oCollecion)
                                                If oSymbolProperty.IsHyDrawConnector(oBlockEnt) Then
                                                    RemoveNetListInfo(oBlockEnt)
                                                End If
                                            End If
                                        End If
                                    Next
                                    oBlockTabeRecord.Dispose()

                                Else
                                    ' Top-level symbols are mirrored with their own rotation and
                                    ' the flag False. The port envelope update comes after the
                                    ' mirror for the same reason as in the nested case.
                                    If TypeOf (oEnt) Is BlockReference Then
                                        Dim oSymbolRef As BlockReference = oEnt
                                        MirrorSingleSymbol(oSymbolRef, tr, blnMirrorTextFlag, False, oSymbolRef.Rotation, IsErased, oSymbolProperty, oConnProperty, oCollecion)
                                        RemoveNetListInfo(oEnt)
                                        If oSymbolProperty.IsPortSymbol(oEnt) Then
                                            UpdatePortEnvelopeData(oEnt)
                                        End If
                                    ElseIf TypeOf (oEnt) Is Polyline Then
                                        ' Top-level polylines are mirrored with rotation 0. Their
                                        ' label texts are then relinked, which only affects texts
                                        ' that are also part of oCollecion.
                                        MirrorSingleSymbol(oEnt, tr, blnMirrorTextFlag, False, 0, IsErased, oSymbolProperty, oConnProperty, oCollecion)
                                        UpdateTextOfConnection(tr, oEnt, oCollecion, oSymbolProperty)
                                        If oSymbolProperty.IsHyDrawConnector(oEnt) Then
                                            RemoveNetListInfo(oEnt)
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        End Try
                    End If
                Next
                ' The commit is reached even when some items failed inside the inner Try. Only an
                ' AutoCAD exception that escapes the loop leads to the abort.
                tr.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                tr.Abort()
            End Try
        End Using

    End Sub


    ''' <summary>
    ''' The function updates the envelope data of the port from the envelope it intersects
    ''' </summary>
    Private Sub UpdatePortEnvelopeData(ByVal oPortBlockRef As BlockReference)
        ' These values are read from the port's EnvelopeData xdata. iPosition is passed ByRef to
        ' the intersection check and may be replaced there. blnPositive is written back unchanged.
        Dim DisplayText As String = String.Empty
        Dim iPosition As Integer = 0
        Dim blnPositive As Boolean = True
        Using tr As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
            Try
                ' The type code marks each stored value. The Dist slot holds the Boolean flag, the
                ' Real slot holds the position code and the AsciiString slot holds the text.
                Dim resbuf As ResultBuffer = oPortBlockRef.GetXDataForApplication("EnvelopeData")
                If Not resbuf Is Nothing Then
                    For Each tv As TypedValue In resbuf
                        If tv.TypeCode = DxfCode.ExtendedDataDist Then
                            blnPositive = CBool(tv.Value)
                        ElseIf tv.TypeCode = DxfCode.ExtendedDataReal Then
                            iPosition = CInt(tv.Value)
                        ElseIf tv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                            DisplayText = CStr(tv.Value)
                        End If
                    Next
                End If


                ' Every envelope in the drawing is tested, with no early exit. If the port touches
                ' several envelopes, the last one in selection order decides the rebuilt buffer.
                Dim oEnvelopes As ObjectIdCollection = SelectAllHyDrawEnvelopes(ActiveDWGDocument)
                For Each objId As ObjectId In oEnvelopes
                    Dim oEnvelopeLine As Polyline = tr.GetObject(objId, OpenMode.ForRead)
                    Dim blnPositiveX As Boolean = True
                    Dim iPositionX As Integer = 0


                    'Check the Port Circle intersect
                    If CheckPortEnvelopeIntersection(oEnvelopeLine, oPortBlockRef, iPosition) Then
                        ' The rebuilt buffer stores the envelope's handle, as a decimal string of
                        ' Handle.Value, in the AsciiString slot. The position code found by the
                        ' intersection check goes in the Real slot.
                        resbuf = New ResultBuffer
                        resbuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "EnvelopeData"))
                        resbuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, oEnvelopeLine.ObjectId.Handle.Value.ToString))
                        resbuf.Add(New TypedValue(DxfCode.ExtendedDataReal, iPosition))
                        resbuf.Add(New TypedValue(DxfCode.ExtendedDataDist, blnPositive))
                    End If
                Next

                ' The application name must be registered in the RegApp table before xdata with
                ' that name can be attached. The name is taken from the first typed value of
                ' resbuf. If the port had no EnvelopeData and touched no envelope, resbuf is
                ' Nothing, this access throws, and the catch aborts without changing the port.
                Dim registeredAppTableId As ObjectId = ActiveDWGDocument.Database.RegAppTableId
                Dim ragAppTable As RegAppTable = registeredAppTableId.GetObject(OpenMode.ForWrite)
                Dim tabrec As RegAppTableRecord
                If ragAppTable.Has(resbuf.AsArray()(0).Value) = False Then
                    tabrec = New RegAppTableRecord()
                    tabrec.Name = resbuf.AsArray()(0).Value
                    ragAppTable.Add(tabrec)
                    tr.AddNewlyCreatedDBObject(tabrec, True)
                End If

                ' The port comes in open for read from the caller's transaction. It is upgraded
                ' only for the XData write and then downgraded, so the caller can keep using it as
                ' a read-only object. Assigning XData replaces only the EnvelopeData application's
                ' data.
                oPortBlockRef.UpgradeOpen()
                oPortBlockRef.XData = resbuf
                oPortBlockRef.DowngradeOpen()
                tr.Commit()
            Catch ex As System.Exception
                tr.Abort()
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' The function collects all the HyDraw Envelopes
    ''' </summary>
    Private Function SelectAllHyDrawEnvelopes(ByVal acDoc As Document) As ObjectIdCollection
        Dim oEnvelopesCol As ObjectIdCollection = New ObjectIdCollection()
        ' The transaction is used only to open the selected objects. The ids returned are the same
        ' ids the selection set holds.
        Using objTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
            Try
                Dim acTypValAr(0) As TypedValue
                ' The filter matches entities that carry xdata registered under VESTHyDrawEnv. In
                ' this code, that is what marks an envelope.
                acTypValAr.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDrawEnv"), 0)
                Dim filter As New SelectionFilter(acTypValAr)

                ' Request for objects to be selected in the drawing area
                Dim res = acDoc.Editor.SelectAll(filter)
                Dim ss As SelectionSet = res.Value
                ' When the status is not OK, for example when no entity matches, the collection is
                ' returned empty, so the caller's loop does nothing.
                If res.Status = PromptStatus.OK Then
                    ss = res.Value
                    If Not ss Is Nothing Then
                        For Each objID As ObjectId In ss.GetObjectIds()
                            Dim oObj As DBObject = objTrans.GetObject(objID, OpenMode.ForRead)
                            oEnvelopesCol.Add(oObj.ObjectId)
                            oObj.Dispose()
                        Next
                    End If
                End If
                objTrans.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                objTrans.Abort()
            End Try
        End Using

        Return oEnvelopesCol
    End Function


    ''' <summary>
    ''' The function verifies the Port Envelope Intersection
    ''' </summary>
    Private Function CheckPortEnvelopeIntersection(ByVal EnvelopeLine As Polyline, ByVal oPortBlockRef As BlockReference, ByRef oPosion As Integer) As Boolean
        Dim SegmentLine As Line = Nothing
        Dim blnSuccess As Boolean = False
        Dim iHandle As IntPtr = New IntPtr(0)
        Dim ip As IntPtr = New IntPtr(0)
        ' This is a world-space circle built from the port's block definition. It is appended to
        ' model space, so it must be erased after the test, as is done before the return.
        Dim oPortEntity As Entity = GetPortCircleEntity(oPortBlockRef)

        ' Each vertex is paired with the next one. The last vertex is paired with vertex 0, so the
        ' closing segment is tested whether or not the polyline is flagged Closed.
        For ind As Integer = 0 To EnvelopeLine.NumberOfVertices - 1
            If Not SegmentLine Is Nothing Then
                SegmentLine.Dispose()
            End If
            If EnvelopeLine.NumberOfVertices > (ind + 1) Then
                SegmentLine = New Line(EnvelopeLine.GetPoint3dAt(ind), EnvelopeLine.GetPoint3dAt(ind + 1))
            Else
                SegmentLine = New Line(EnvelopeLine.GetPoint3dAt(ind), EnvelopeLine.GetPoint3dAt(0))
            End If

            Dim intersectionList As Point3dCollection = New Point3dCollection()
            ' A segment counts as horizontal when its end Ys differ by at most 0.1, and as
            ' vertical when its end Xs differ by at most 0.1. Slanted segments and segments whose
            ' ends coincide in the tested axis are never tested. Example: a segment from (0,5) to
            ' (10,5.05) has |dy| = 0.05, which makes it horizontal. Because it runs toward +X, a
            ' hit gives code 0.
            If Math.Abs(SegmentLine.StartPoint.Y - SegmentLine.EndPoint.Y) <= 0.1 Then
                If SegmentLine.StartPoint.X < SegmentLine.EndPoint.X Then
                    ' OnBothOperands counts only points that lie on the finite segment and on the
                    ' circle itself, without extending either one.
                    SegmentLine.IntersectWith(oPortEntity, Intersect.OnBothOperands, intersectionList, iHandle, ip)
                    If intersectionList.Count > 0 Then
                        oPosion = 0
                        blnSuccess = True
                        Exit For
                    End If
                ElseIf SegmentLine.StartPoint.X > SegmentLine.EndPoint.X Then
                    SegmentLine.IntersectWith(oPortEntity, Intersect.OnBothOperands, intersectionList, iHandle, ip)
                    If intersectionList.Count > 0 Then
                        ' The code depends on the segment's direction: horizontal left-to-right
                        ' gives 0, right-to-left gives 1, vertical upward gives 2 and downward
                        ' gives 4. The first matching segment wins because of Exit For.
                        oPosion = 1
                        blnSuccess = True
                        Exit For
                    End If
                End If
            ElseIf Math.Abs(SegmentLine.StartPoint.X - SegmentLine.EndPoint.X) <= 0.1 Then
                If SegmentLine.StartPoint.Y < SegmentLine.EndPoint.Y Then
                    SegmentLine.IntersectWith(oPortEntity, Intersect.OnBothOperands, intersectionList, iHandle, ip)
                    If intersectionList.Count > 0 Then
                        oPosion = 2
                        blnSuccess = True
                        Exit For
                    End If
                ElseIf SegmentLine.StartPoint.Y > SegmentLine.EndPoint.Y Then
                    SegmentLine.IntersectWith(oPortEntity, Intersect.OnBothOperands, intersectionList, iHandle, ip)
                    If intersectionList.Count > 0 Then
                        oPosion = 4
                        blnSuccess = True
                        Exit For
                    End If
                End If
            End If
        Next

        ' The temporary entity is erased whether or not an intersection was found, so model space
        ' does not keep the test geometry.
        If Not SegmentLine Is Nothing Then
            SegmentLine.Dispose()
        End If
        If Not oPortEntity Is oPortBlockRef Then
            oPortEntity.Erase()
        End If
        Return blnSuccess
    End Function

    ''' <summary>
    ''' The function gets the Port Circle
    ''' </summary>
    Private Function GetPortCircleEntity(ByVal ExternalPort As BlockReference) As Entity
        ' If the definition contains no Circle, this initial value is returned, which is the port
        ' reference itself.
        Dim ObjectEnt As Entity = ExternalPort
        Using acTrans As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
            Try
                'Get the Model Space Object ID from the Block Table
                Dim acBlkTbl As BlockTable
                ' Model space is opened for write because each port circle clone is appended there
                ' as a real database entity.
                acBlkTbl = acTrans.GetObject(ActiveDWGDocument.Database.BlockTableId, OpenMode.ForWrite)
                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim oBlockTablerec As BlockTableRecord = acTrans.GetObject(ExternalPort.BlockTableRecord, OpenMode.ForRead)
                For Each objId As ObjectId In oBlockTablerec
                    Dim oEnt As Entity = acTrans.GetObject(objId, OpenMode.ForRead)
                    If TypeOf (oEnt) Is Circle Then
                        ' The clone is moved by BlockTransform, taking it from block coordinates
                        ' to world coordinates, so its position matches the inserted and possibly
                        ' mirrored port. If there are several circles, each earlier clone is
                        ' erased and the last one is returned.
                        If Not ObjectEnt Is ExternalPort Then
                            ObjectEnt.Erase()
                        End If
                        ObjectEnt = oEnt.Clone()
                        ObjectEnt.TransformBy(ExternalPort.BlockTransform)
                        Dim ObjectId As ObjectId = acBlkTblRec.AppendEntity(ObjectEnt)
                        acTrans.AddNewlyCreatedDBObject(ObjectEnt, True)
                    End If
                Next
                acTrans.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                acTrans.Abort()
            End Try
        End Using
        Return ObjectEnt
    End Function


    ''' <summary>
    ''' The function removes the NetListInfo Xdata
    ''' </summary>
    Private Sub RemoveNetListInfo(ByVal oEntity As Entity)
        Try
            ' Only entities that already carry HyDrawNetInfo are touched. An entity without it is
            ' left closed to writes.
            Dim oResult As ResultBuffer = oEntity.GetXDataForApplication("HyDrawNetInfo")
            If Not oResult Is Nothing Then
                oEntity.UpgradeOpen()
                ' A buffer that holds only the application name removes all xdata for that
                ' application and leaves other applications' xdata in place. The entity must be
                ' open within a transaction for UpgradeOpen to work. Any failure is swallowed.
                oEntity.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetInfo"))
                oEntity.DowngradeOpen()
            End If
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' The function updates the Text position of the Connections
    ''' </summary>
    Private Sub UpdateTextOfConnection(ByVal acTrans As Transaction, ByVal oConn As Polyline, ByVal oColl As ObjectIdCollection, ByVal oSymbolProperty As SymbolProperty)
        ' Envelopes and ordinary connections keep their label handles in different places, so each
        ' branch uses its own reader and writer. The relinking steps are the same in both.
        If oSymbolProperty.IsEnvelope(oConn) Then
            'Get the Envelope Data Text Handles
            Dim oTextHandleColl As Collection = oSymbolProperty.GetEnvDisplayTextHandles(oConn)
            For Each handle As String In oTextHandleColl
                Dim ID As ObjectId = GetObjectIDFromHandle(handle)
                ' Only labels that were also part of the mirrored selection are relinked to this
                ' owner. Labels left out of the selection keep their existing link.
                If oColl.Contains(ID) Then
                    If Not ID.IsNull And Not ID.IsErased Then
                        Dim acText As DBText = acTrans.GetObject(ID, OpenMode.ForWrite)
                        ' The text gets the owner's handle as a decimal string of Handle.Value.
                        ' The owner's handle list is then rewritten under the text's own internal
                        ' name, so an envelope with several texts keeps each under its name.
                        oSymbolProperty.AddXdataToDisplayText(ActiveDWGDocument, acTrans, acText, oConn.Handle.Value.ToString)

                        'Update the Envelope DisplayText Handle Xdata
                        Dim oTextName As String = GetInternalNameofDBText(acText)
                        oSymbolProperty.AddEnvelopeDisplayTextHandle(oConn, oTextName, handle)
                        acText.Dispose()
                    End If
                End If
            Next
        Else
            Dim oTextHandleColl As Collection = PublicFunctions.GetDisplayTextHandles(oConn)
            For Each handle As String In oTextHandleColl
                Dim ID As ObjectId = GetObjectIDFromHandle(handle)
                If oColl.Contains(ID) Then
                    If Not ID.IsNull And Not ID.IsErased Then
                        ' Unlike the envelope branch, this text is opened for read before it is
                        ' passed to AddXdataToDisplayText.
                        Dim acText As DBText = acTrans.GetObject(ID, OpenMode.ForRead)
                        PublicFunctions.AddXdataToDisplayText(ActiveDWGDocument, acTrans, acText, oConn.Handle.Value.ToString)

                        'Update the Connection DisplayText Handle Xdata
                        Dim oTextName As String = GetInternalNameofDBText(acText)
                        PublicFunctions.AddDisplayTextHandle(oConn, oTextName, handle)
                        acText.Dispose()
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' The function gets the Text InternalName from the associated Envelope VestHyDrawEnv Xdata
    ''' </summary>
    Private Function GetInternalNameofText(ByVal acEnt As Polyline) As String
        Dim oTextProperty As New Collection()
        Try
            ' The XML stored in the owner's VESTHyDrawEnv xdata is searched for its first
            ' DisplayText element, and the name of that element's first attribute is returned.
            ' Example: for <DisplayText Tag="x"/> the result is "Tag". A missing xdata entry, a
            ' missing element, an element with no attributes or XML that fails to parse all give
            ' an empty string.
            Dim oResult As ResultBuffer = acEnt.GetXDataForApplication("VESTHyDrawEnv")
            If Not (oResult Is Nothing) Then
                Dim xmlData As String = GetStrFromBuffer(oResult)
                Dim doc As XDocument = XDocument.Parse(xmlData)
                Dim oTextDataentries As XElement = doc.Descendants("DisplayText").ElementAtOrDefault(0)
                If oTextDataentries Is Nothing Then
                    Return String.Empty
                End If

                If oTextDataentries.Attributes().Count > 0 Then
                    Return oTextDataentries.Attributes().ElementAt(0).Name.ToString
                End If
            End If
        Catch

        End Try
        Return String.Empty
    End Function


End Class
