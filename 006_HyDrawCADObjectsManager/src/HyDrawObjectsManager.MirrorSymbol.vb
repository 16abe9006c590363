Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

#Region "common functions"

#End Region

#Region "Mirror"

    ''' <summary>
    ''' Mirrors the readable parts of one placed symbol. For a block reference that is not a
    ''' terminator, it copies a shared definition where needed, decides the flip direction from the
    ''' stored and requested rotation, mirrors attribute texts, nested port names and annotation
    ''' texts, and records the new rotation. For an envelope or connector polyline, it mirrors the
    ''' display texts found through their stored handles. oCollecion is read only when IsErased is
    ''' true.
    ''' </summary>
    Private Sub MirrorSingleSymbol(oEntity As Entity, acTrans As Transaction, oMiirrorText As Boolean, IsChildSymbol As Boolean, oRotation As Double, IsErased As Boolean, oSymbolProperty As SymbolProperty, oConnectionProperty As ConnectionProperties, oCollecion As ObjectIdCollection)
        Dim acBlkRef As BlockReference
        Dim blkTableRecord As BlockTableRecord
        Dim dynBlkTblRecEnum As BlockTableRecordEnumerator
        Dim Rotation As String
        Dim lFlip As Boolean
        Dim handlecol As Collection
        Dim myoidcol As AttributeCollection
        Dim id As ObjectId
        If TypeOf (oEntity) Is BlockReference Then
            If oSymbolProperty.IsHyDrawTerminator(oEntity) = False Then ' checks if this is a terminator
                acBlkRef = oEntity
                ' The definition is opened for write because its nested entities are edited below,
                ' and that edit changes every reference that still shares it.
                blkTableRecord = acTrans.GetObject(acBlkRef.BlockTableRecord, OpenMode.ForWrite)
                If IsChildSymbol = True Then
                    ' A child symbol gets its own copy whenever the definition has any direct
                    ' reference. A top-level symbol is copied only when more than one reference
                    ' shares it.
                    If blkTableRecord.GetBlockReferenceIds(True, False).Count > 0 Then
                        ' Writes the definition out to a separate database, so it can be inserted
                        ' back as an independent definition.
                        Dim db As Database = ActiveDWGDocument.Database.Wblock(blkTableRecord.ObjectId)

                        ' The "Port" definition is never copied: it stays shared, and its contents
                        ' are edited in place by the enumeration below.
                        If Not blkTableRecord.Name = "Port" Then

                            Dim blckDefId As ObjectId = ActiveDWGDocument.Database.Insert(String.Empty, db, True)
                            acBlkRef.UpgradeOpen()
                            ' The reference is repointed to the copy before anything is mirrored,
                            ' so the original definition used by other symbols stays untouched.
                            acBlkRef.BlockTableRecord = blckDefId
                            blkTableRecord = acTrans.GetObject(blckDefId, OpenMode.ForWrite)
                            ' The copy gets a GUID name, so repeated mirrors never produce
                            ' clashing block names.
                            blkTableRecord.Name = Guid.NewGuid().ToString
                        End If
                        ' The temporary database is disposed whether or not a copy was inserted.
                        db.Dispose()
                    End If
                Else
                    ' When IsErased and oMiirrorText are both true, no copy is made, and the
                    ' current definition is edited as it is.
                    If IsErased And oMiirrorText = True Then

                    Else
                        ' Greater than one means another reference besides this one uses the
                        ' definition.
                        If blkTableRecord.GetBlockReferenceIds(True, False).Count > 1 Then
                            Dim db As Database = ActiveDWGDocument.Database.Wblock(blkTableRecord.ObjectId)
                            If Not blkTableRecord.Name = "Port" Then

                                Dim blckDefId As ObjectId = ActiveDWGDocument.Database.Insert(String.Empty, db, True)
                                acBlkRef.UpgradeOpen()
                                acBlkRef.BlockTableRecord = blckDefId
                                blkTableRecord = acTrans.GetObject(blckDefId, OpenMode.ForWrite)
                                blkTableRecord.Name = Guid.NewGuid().ToString
                            End If
                            db.Dispose()

                        End If
                    End If

                End If
                ' The stored rotation is a string and is compared as a string, so it must be
                ' formatted the same way SaveRotationInXData was given it.
                Rotation = ReadRotationFromXData(acBlkRef)
                ' lFlip chooses a horizontal mirror line (flip upside down) when true, or a
                ' vertical one (flip left to right) when false. For example, a stored "0" with
                ' oRotation = π gives lFlip = True, while a stored value equal to
                ' oRotation.ToString gives False.
                If acBlkRef.ScaleFactors.X <> 0 And oRotation > 0 Then
                    If Rotation = (oRotation.ToString) Then
                        lFlip = False
                    Else
                        lFlip = True
                    End If
                ElseIf acBlkRef.ScaleFactors.X <> 0 And oRotation = 0 Then
                    ' With oRotation = 0, a flip is needed only if the symbol was last saved at π.
                    If Rotation = (Math.PI).ToString Then
                        lFlip = True
                    Else
                        lFlip = False
                    End If
                Else
                    lFlip = False
                End If
                ' Only the two string forms of π and 0 are recorded; any other rotation leaves the
                ' previous xdata value in place.
                If oRotation.ToString = Math.PI.ToString Or oRotation.ToString = "0" Then
                    SaveRotationInXData(acBlkRef, oRotation.ToString)
                End If
                handlecol = New Collection
                ' Attributes on the reference are mirrored only when text mirroring is requested
                ' or the symbol is a child. Nested port names and text inside the definition below
                ' are mirrored in every case.
                If oMiirrorText = True Or IsChildSymbol Then

                    myoidcol = acBlkRef.AttributeCollection

                    For Each id In myoidcol
                        Dim acAttRef As AttributeReference

                        acAttRef = acTrans.GetObject(id, OpenMode.ForWrite)

                        ' Attributes with an empty string are skipped, so no mirror line is built
                        ' from their extents.
                        If Not acAttRef.TextString = "" Then

                            Dim dbTextExt As Extents3d = acAttRef.GeometricExtents
                            Dim pointMin As Point3d = dbTextExt.MinPoint
                            Dim pointMax As Point3d = dbTextExt.MaxPoint
                            Dim MirrorPnt1, MirrorPnt2 As Point3d
                            If lFlip Then
                                ' Horizontal line through the vertical middle of the text box. For
                                ' extents (0,0)-(10,4) it runs from (0,2) to (10,2), so the text
                                ' flips in place instead of moving.
                                MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X, dbTextExt.MinPoint.Y + (dbTextExt.MaxPoint.Y - dbTextExt.MinPoint.Y) / 2, 0)
                                MirrorPnt2 = New Point3d(dbTextExt.MaxPoint.X, MirrorPnt1.Y, 0)
                            Else
                                ' Vertical line through the horizontal middle. For extents
                                ' (0,0)-(10,4) it runs from (5,0) to (5,4).
                                MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X + (dbTextExt.MaxPoint.X - dbTextExt.MinPoint.X) / 2, dbTextExt.MinPoint.Y, 0)
                                MirrorPnt2 = New Point3d(MirrorPnt1.X, dbTextExt.MaxPoint.Y, 0)
                            End If
                            Dim l As Line3d = New Line3d(MirrorPnt1, MirrorPnt2)
                            Dim m As Matrix3d = Matrix3d.Mirroring(l)
                            acAttRef.TransformBy(m)

                        End If
                    Next
                End If
                ' Walks every entity in the definition, which is now the copy if one was made, so
                ' the changes show in all references to it.
                dynBlkTblRecEnum = blkTableRecord.GetEnumerator
                While dynBlkTblRecEnum.MoveNext
                    Dim acSubEnt As Entity = acTrans.GetObject(dynBlkTblRecEnum.Current, OpenMode.ForWrite)
                    If TypeOf (acSubEnt) Is BlockReference Then
                        Dim subBlkRef As BlockReference = CType(acSubEnt, BlockReference)
                        ' Only nested references named PORT are handled, and of their attributes
                        ' only the one tagged PORT_NAME, compared case-insensitively.
                        If subBlkRef.Name.ToUpper = "PORT" Then
                            handlecol = New Collection
                            myoidcol = subBlkRef.AttributeCollection

                            For Each id In myoidcol
                                Dim acAttRef As AttributeReference
                                acAttRef = acTrans.GetObject(id, OpenMode.ForWrite)

                                If acAttRef.Tag.ToUpper = "PORT_NAME" Then

                                    If Not acAttRef.TextString = "" Then
                                        Dim dbTextExt As Extents3d = acAttRef.GeometricExtents
                                        Dim pointMin As Point3d = dbTextExt.MinPoint
                                        Dim pointMax As Point3d = dbTextExt.MaxPoint
                                        Dim MirrorPnt1, MirrorPnt2 As Point3d

                                        If lFlip Then
                                            MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X, dbTextExt.MinPoint.Y + (dbTextExt.MaxPoint.Y - dbTextExt.MinPoint.Y) / 2, 0)
                                            MirrorPnt2 = New Point3d(dbTextExt.MaxPoint.X, MirrorPnt1.Y, 0)
                                        Else
                                            MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X + (dbTextExt.MaxPoint.X - dbTextExt.MinPoint.X) / 2, dbTextExt.MinPoint.Y, 0)
                                            MirrorPnt2 = New Point3d(MirrorPnt1.X, dbTextExt.MaxPoint.Y, 0)
                                        End If
                                        Dim l As Line3d = New Line3d(MirrorPnt1, MirrorPnt2)
                                        Dim m As Matrix3d = Matrix3d.Mirroring(l)
                                        acAttRef.TransformBy(m)

                                    End If
                                End If
                            Next
                        End If

                    ElseIf TypeOf (acSubEnt) Is MText Then
                        Dim acMtext As MText
                        acMtext = acSubEnt
                        Dim dbTextExt As Extents3d = acMtext.GeometricExtents
                        Dim pointMin As Point3d = dbTextExt.MinPoint
                        Dim pointMax As Point3d = dbTextExt.MaxPoint
                        Dim MirrorPnt1, MirrorPnt2 As Point3d
                        If lFlip Then
                            MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X, dbTextExt.MinPoint.Y + (dbTextExt.MaxPoint.Y - dbTextExt.MinPoint.Y) / 2, 0)
                            MirrorPnt2 = New Point3d(dbTextExt.MaxPoint.X, MirrorPnt1.Y, 0)
                        Else
                            MirrorPnt1 = New Point3d(dbTextExt.MinPoint.X + (dbTextExt.MaxPoint.X - dbTextExt.MinPoint.X) / 2, dbTextExt.MinPoint.Y, 0)
                            MirrorPnt2 = New Point3d(MirrorPnt1.X, dbTextExt.MaxPoint.Y, 0)
                        End If
                        Dim l As Line3d = New Line3d(MirrorPnt1, MirrorPnt2)
                        Dim m As Matrix3d = Matrix3d.Mirroring(l)
                        acMtext.TransformBy(m)

                    ElseIf TypeOf (acSubEnt) Is DBText Then
                        Dim acText As DBText
                        acText = acSubEnt

                        ' DBText is not transformed; it is flagged as mirrored in Y when flipping
                        ' upside down, or in X when flipping left to right.
                        If lFlip Then
                            acText.IsMirroredInY = True
                        Else
                            acText.IsMirroredInX = True
                        End If

                    End If
                End While

            End If

        ElseIf TypeOf (oEntity) Is Polyline Then
            If oSymbolProperty.IsEnvelope(oEntity) Then
                ' An envelope or connector supplies the handles of its display texts as strings.
                handlecol = oSymbolProperty.GetEnvDisplayTextHandles(oEntity)
            ElseIf oSymbolProperty.IsHyDrawConnector(oEntity) Then
                handlecol = oConnectionProperty.GetConnectionDisplayTextHandles(oEntity)
            End If

            ' The same text-mirroring condition as for block references applies to these display
            ' texts; a polyline that is neither an envelope nor a connector has none.
            If (oMiirrorText = True Or IsChildSymbol) And handlecol IsNot Nothing Then

                For Each strHandle As String In handlecol
                    Dim dbtextid As ObjectId = ObjectId.Null
                    Dim textHandle As New Handle
                    Try
                        ' Handles are parsed as decimal Long values. A lookup that throws is
                        ' swallowed, leaving dbtextid Null, so that text is skipped.
                        dbtextid = Core.Application.DocumentManager.MdiActiveDocument.Database.GetObjectId(False, New Handle(CType(strHandle, Long)), 0)
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception

                    End Try

                    If Not dbtextid.IsNull Then
                        Dim actext As DBText = acTrans.GetObject(dbtextid, OpenMode.ForWrite)
                        ' The owning envelope handle and the internal name, both read from the
                        ' text's xdata, decide below whether this text belongs to the entity being
                        ' mirrored.
                        Dim strEnvHandle As String = oSymbolProperty.GetEnvHandleOfDisplayText(actext)

                        Dim strInternalName As String = GetInternalNameofDBText(actext)
                        Dim Flag As Boolean = False

                        ' During an erase, only texts listed in oCollecion are mirrored.
                        ' Otherwise, texts named ITEMID or starting with ACCESSORYID are left
                        ' alone, as are texts whose stored owner handle differs from this entity's
                        ' decimal handle string.
                        If IsErased Then
                            If oCollecion.Contains(dbtextid) Then
                                Flag = True
                            Else
                                Flag = False
                            End If
                        Else
                            If Not strInternalName.ToUpper = "ITEMID" And Not strInternalName.ToUpper.StartsWith("ACCESSORYID") And strEnvHandle = oEntity.Handle.Value.ToString Then
                                Flag = True
                            Else
                                Flag = False
                            End If
                        End If

                        If Flag Then
                            ' For these texts the direction comes from oRotation alone, with no
                            ' xdata lookup: any positive rotation flips upside down.
                            If oRotation > 0 Then
                                lFlip = True
                            Else
                                lFlip = False
                            End If
                            Dim InsertTextExt As Extents3d = actext.GeometricExtents
                            Dim InsertPointMin As Point3d = InsertTextExt.MinPoint
                            Dim InsertPointMax As Point3d = InsertTextExt.MaxPoint
                            Dim MirrorPnt1, MirrorPnt2 As Point3d
                            If lFlip Then
                                MirrorPnt1 = New Point3d(InsertTextExt.MinPoint.X, InsertTextExt.MinPoint.Y + (InsertTextExt.MaxPoint.Y - InsertTextExt.MinPoint.Y) / 2, 0)
                                MirrorPnt2 = New Point3d(InsertTextExt.MaxPoint.X, MirrorPnt1.Y, 0)
                            Else
                                MirrorPnt1 = New Point3d(InsertTextExt.MinPoint.X + (InsertTextExt.MaxPoint.X - InsertTextExt.MinPoint.X) / 2, InsertTextExt.MinPoint.Y, 0)
                                MirrorPnt2 = New Point3d(MirrorPnt1.X, InsertTextExt.MaxPoint.Y, 0)
                            End If
                            Dim l As Line3d = New Line3d(MirrorPnt1, MirrorPnt2)
                            Dim m As Matrix3d = Matrix3d.Mirroring(l)
                            actext.TransformBy(m)
                        End If


                    End If
                Next
            End If

        End If

    End Sub


    ''' <summary>
    ''' Returns the rotation string stored under the HyDrawRotation application name, decoded by
    ''' GetStrFromBuffer.
    ''' </summary>
    Private Function ReadRotationFromXData(oEntity As BlockReference) As String
        Dim appName As String = "HyDrawRotation"
        Dim rbData As ResultBuffer = oEntity.GetXDataForApplication(appName)
        Return GetStrFromBuffer(rbData)

    End Function

    ''' <summary>
    ''' Stores the rotation string as the symbol's HyDrawRotation xdata in a transaction of its own.
    ''' Any failure aborts it, and the rotation is then not recorded.
    ''' </summary>
    Private Sub SaveRotationInXData(oSymbol As BlockReference, oRotation As String)
        Dim appName As String = "HyDrawRotation"

        Dim rb As ResultBuffer
        Dim Tr As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction()
        Using Tr
            Try
                Dim rapptab As RegAppTable = Tr.GetObject(ActiveDWGDocument.Database.RegAppTableId, OpenMode.ForWrite)
                ' Xdata can only be attached under a registered application name, so the name is
                ' added to the RegApp table the first time.
                If Not rapptab.Has(appName) Then
                    Dim ratr As RegAppTableRecord = New RegAppTableRecord
                    ratr.Name = appName
                    rapptab.Add(ratr)
                    Tr.AddNewlyCreatedDBObject(ratr, True)
                End If

                ' Define the XData and add it to the entity
                ' The x-data must start with 1001 dxfCode
                ' Then the x-data can contain any of the other dxfCodes
                rb = New ResultBuffer
                rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, appName))
                Dim myEncode As System.Text.UTF8Encoding = New System.Text.UTF8Encoding
                ' The 1004 group code holds binary data, so the rotation is stored as its UTF-8
                ' bytes.
                rb.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, myEncode.GetBytes(oRotation)))

                ' The reference is upgraded only for the assignment and then downgraded, returning
                ' it to read mode.
                oSymbol.UpgradeOpen()
                oSymbol.XData = rb
                oSymbol.DowngradeOpen()

                Tr.Commit()
            Catch ex As System.Exception
                Tr.Abort()
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Returns the IntName value from the XML held in the text's HyDrawEnvText xdata. It returns an
    ''' empty string when there is no xdata or no such element, never Nothing, so callers can call
    ''' ToUpper on the result directly.
    ''' </summary>
    Private Function GetInternalNameofDBText(propText As DBText) As String

        Try
            Dim rbInternalName As ResultBuffer = propText.GetXDataForApplication("HyDrawEnvText")

            If Not rbInternalName Is Nothing Then
                Dim strInternalOuter As String = GetStrFromBuffer(rbInternalName)
                Dim xdoc As XDocument = XDocument.Parse(strInternalOuter)
                ' Only the first IntName element anywhere in the document is used.
                Dim element As XElement = xdoc.Descendants("IntName").ElementAtOrDefault(0)

                If element Is Nothing Then
                    Return String.Empty
                Else
                    Return element.Value.ToString
                End If
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception

        End Try

        Return String.Empty

    End Function
    ''' <summary>
    ''' Mirrors the pending symbols and then refreshes the display. New symbols take priority:
    ''' modified objects are processed only when NewSymbols is empty, and the second argument tells
    ''' the two cases apart.
    ''' </summary>
    Private Sub MirrorSchematics()
        If NewSymbols.Count > 0 Then
            MirrorSelectesSymbols(NewSymbols, False)
        ElseIf ModifiedObjects.Count > 0 Then
            MirrorSelectesSymbols(ModifiedObjects, True)
        End If
        ' Updating the screen and regenerating make the changed attributes and texts visible
        ' straight away.
        Core.Application.DocumentManager.MdiActiveDocument.Editor.UpdateScreen()
        Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()
    End Sub

#End Region

End Class
