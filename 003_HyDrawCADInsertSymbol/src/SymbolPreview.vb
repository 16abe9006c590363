Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports VestLocalization
''' <summary>
''' A DrawJig that redraws a scaled temporary block reference at the cursor on every sample.
''' Sampler reads the point and the Rotate/Flip keywords and records them in the flag and angle
''' fields. WorldDraw reads those fields to orient the preview and edits the definition's text
''' to match. DoGetPoint must run first because it supplies the block definition id. Afterwards
''' the caller reads the accepted point, angle and flip flags through the read-only properties.
''' </summary>
Public Class SymbolPreview
    Inherits DrawJig
    Private SymbolName As String
    ''' <summary>
    ''' Uniform scale applied to every preview reference and to the Transformation matrix. It
    ''' defaults to 1 but is always overwritten by the constructor.
    ''' </summary>
    Private SymbolScale As Double = 1
    ''' <summary>
    ''' Starts at the default origin and is replaced only when Sampler receives a different
    ''' point, so it always holds the last distinct sampled position.
    ''' </summary>
    Private InsertPoint As Point3d
    ''' <summary>
    ''' Id of the block definition being previewed. DoGetPoint sets it before dragging starts,
    ''' and WorldDraw builds each frame's reference from it.
    ''' </summary>
    Private blkTableObjID As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Supplies the localized keyword strings. Every comparison upper-cases both sides, so
    ''' keyword matching ignores case.
    ''' </summary>
    Private oResManager As ResManager

    Private IsPort As Boolean = False
    ''' <summary>
    ''' Cumulative rotation in radians. Each Left adds π/2 and each Right subtracts π/2, so Left
    ''' then Right returns it to 0.
    ''' </summary>
    Private RotationAngle As Double = 0
    Private FlipVertical As Boolean = False
    Private FlipHorz As Boolean = False
    ''' <summary>
    ''' RotateLeft and RotateRight are only ever set to True here. WorldDraw treats either one
    ''' as a request to apply RotationAngle.
    ''' </summary>
    Private RotateLeft As Boolean = False
    Private RotateRight As Boolean = False
    Private mBase As Point3d
    ''' <summary>
    ''' Once a rotate or flip has been chosen, Sampler stops offering Rotate and Flip to
    ''' non-orifice symbols. This limits those symbols to one orientation change per drag.
    ''' </summary>
    Private FlipOrRotateDone As Boolean = False
    Private IsOrifice As Boolean = False
    Private IsExplodedSubSys As Boolean = False
    ''' <summary>
    ''' The Object value is converted implicitly to the Boolean IsPort. A port gets no keywords,
    ''' and Sampler ignores keyword input for it.
    ''' </summary>
    Public WriteOnly Property IsPortSymnol As Object
        Set(value As Object)
            IsPort = value
        End Set
    End Property


    ''' <summary>
    ''' The last point stored by Sampler, in the coordinates returned by AcquirePoint.
    ''' </summary>
    ReadOnly Property InSertionPoint() As Point3d
        Get
            Return InsertPoint
        End Get
    End Property

    ''' <summary>
    ''' Sum of the ±π/2 steps chosen during the drag, in radians.
    ''' </summary>
    ReadOnly Property GetAngle() As Double
        Get
            Return RotationAngle
        End Get
    End Property
    ReadOnly Property GetFlipVertical() As Boolean
        Get
            Return FlipVertical
        End Get
    End Property
    ReadOnly Property GetFlipHorrizontal() As Double
        Get
            Return FlipHorz
        End Get
    End Property

    ''' <summary>
    ''' Read fresh from the active document's editor on every access, so it follows any UCS
    ''' change.
    ''' </summary>
    ReadOnly Property UCS() As Matrix3d
        Get
            Return Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem
        End Get
    End Property

    ''' <summary>
    ''' Scales by SymbolScale about mBase, so mBase keeps its position and every other point
    ''' moves away from or toward it by that factor.
    ''' </summary>
    ReadOnly Property Transformation() As Matrix3d
        Get
            Return Matrix3d.Scaling(SymbolScale, mBase)
        End Get
    End Property

    'constructor
    Public Sub New(ByVal BlockName As String, ByVal previewScale As Double, Optional ByVal IsOrificeSymbol As Boolean = False, Optional ByVal Isexploded As Boolean = False)
        SymbolName = BlockName
        SymbolScale = previewScale
        oResManager = New ResManager
        ' InsertPoint still holds the default origin at this point, so mBase becomes the
        ' current UCS origin expressed in world coordinates.
        mBase = InsertPoint.TransformBy(UCS)
        IsOrifice = IsOrificeSymbol
        IsExplodedSubSys = Isexploded
    End Sub

    ''' <summary>
    ''' Returns True only when a point is accepted. An Enter (None status), any other status, or
    ''' any exception returns False. Drags that end on a Rotate or Flip keyword are restarted so
    ''' the preview continues with the new orientation.
    ''' </summary>
    Public Function DoGetPoint(ByVal ObjID As ObjectId) As Boolean
        Try
            blkTableObjID = ObjID
            Dim Edtr As Editor = Application.DocumentManager.MdiActiveDocument.Editor
            Dim DragResult As PromptResult = Nothing

            Do
                ' Sampler has already applied the chosen keyword's effect before Drag returns
                ' here with that keyword as its StringResult.
                DragResult = Edtr.Drag(Me)

                'check flag of the prompt status, if prompt status is OK return,
                'if nothing was entered exit the funtion
                If DragResult.Status = PromptStatus.OK Then
                    Return True
                End If
                If DragResult.Status = PromptStatus.None Then
                    Exit Do
                End If

                ' Restarts the drag as long as the result is the localized Rotate or Flip
                ' keyword. Each restart keeps the jig's fields, so rotations and flips made so
                ' far stay in the preview.
                Do While DragResult.StringResult.ToUpper = oResManager.GetString("Rotate").ToUpper() Or DragResult.StringResult.ToUpper = oResManager.GetString("Flip").ToUpper()
                    DragResult = Nothing
                    DragResult = Edtr.Drag(Me)
                    If DragResult.Status = PromptStatus.OK Then
                        Return True
                    End If
                    If DragResult.Status = PromptStatus.None Then
                        ' Exits only the inner loop. Because the status is None rather than
                        ' OK, the outer loop also ends and the function returns False.
                        Exit Do
                    End If
                Loop
            Loop While DragResult.Status = PromptStatus.OK

        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Asks for a number at the "Enter Angle" prompt. The Double result is converted implicitly
    ''' to String on return.
    ''' </summary>
    Public Function GetStringFromUser() As String
        Dim oEdtr As Editor
        Dim oPrmptDblOpt As PromptDoubleOptions
        Dim oPromptDoubleResult As PromptDoubleResult

        oEdtr = Application.DocumentManager.MdiActiveDocument.Editor
        oPrmptDblOpt = New PromptDoubleOptions(vbLf & "Enter Angle: ")
        oPromptDoubleResult = oEdtr.GetDouble(oPrmptDblOpt)
        If oPromptDoubleResult.Status <> PromptStatus.OK Then
            Return String.Empty
        End If
        Return oPromptDoubleResult.Value


    End Function

    'must be overrided for prompting the insertion point and draw temporarily

    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
        ' New options are built on every sample, so the offered keywords always reflect the
        ' current flags.
        Dim oPPtOpts As New JigPromptPointOptions

        Dim oAng As Double
        With oPPtOpts
            ' Accepting a null response lets Enter end the drag with None status, which
            ' DoGetPoint treats as giving up.
            .UserInputControls =
                UserInputControls.NullResponseAccepted Or
                UserInputControls.Accept3dCoordinates
            'prompt for the insertion point and insert offset
            If IsOrifice = False Then
                .Message = oResManager.GetString("SpecifyInsertionPoint")
                If IsExplodedSubSys = False Then
                    If FlipOrRotateDone = False Then
                        If IsPort = False Then
                            .Keywords.Add(oResManager.GetString("Rotate"))
                            .Keywords.Add(oResManager.GetString("Flip"))
                            .Keywords.Default = oResManager.GetString("Rotate")
                        End If
                    End If
                End If
            Else
                .Keywords.Add(oResManager.GetString("Flip"))
            End If
        End With

        Try
            Dim oPtRes As PromptPointResult = prompts.AcquirePoint(oPPtOpts)
            ' Keyword handling is skipped entirely for ports, so a port's orientation fields
            ' keep their defaults.
            If IsPort = False Then
                If oPtRes.Status = PromptStatus.Keyword Then


                    ' Rotate opens a nested Left/Right keyword prompt, with Left as the
                    ' default.
                    If (oPtRes.StringResult.Trim.ToUpper = oResManager.GetString("Rotate").ToUpper) Then
                        Dim Edtr As Editor = Application.DocumentManager.MdiActiveDocument.Editor
                        Dim KeywordPrompt As New PromptKeywordOptions("")
                        KeywordPrompt.Keywords.Add(oResManager.GetString("Left"))
                        KeywordPrompt.Keywords.Add(oResManager.GetString("Right"))
                        KeywordPrompt.Keywords.Default = oResManager.GetString("Left")

                        Dim getResult As PromptResult = Edtr.GetKeywords(KeywordPrompt)
                        If getResult.StringResult.ToUpper = oResManager.GetString("Left").ToUpper Then
                            ' Left is +90° and Right is −90°. oAng is declared inside Sampler,
                            ' so it starts at 0 on each call, and an answer matching neither
                            ' keyword adds nothing.
                            oAng = 90.0
                            RotateLeft = True
                            FlipOrRotateDone = True
                        End If
                        If getResult.StringResult.ToUpper = oResManager.GetString("Right").ToUpper Then
                            oAng = -90.0
                            RotateRight = True
                            FlipOrRotateDone = True
                        End If
                        ' Converts degrees to radians and accumulates. For Left: π/180 × 90 =
                        ' π/2 ≈ 1.5708 is added to RotationAngle.
                        RotationAngle = RotationAngle + (Math.PI / 180 * oAng)
                    End If

                    ' Flip opens a nested Horizontal/Vertical prompt, with Horizontal as the
                    ' default. Each choice only sets its own flag, so the two flips can add up
                    ' over the drag but are never undone.
                    If oPtRes.StringResult.ToUpper = oResManager.GetString("Flip").ToUpper Then
                        Dim Edtr As Editor = Application.DocumentManager.MdiActiveDocument.Editor
                        Dim KeywordPrompt As New PromptKeywordOptions("")
                        KeywordPrompt.Keywords.Add(oResManager.GetString("Horizontal"))
                        KeywordPrompt.Keywords.Add(oResManager.GetString("Vertical"))
                        KeywordPrompt.Keywords.Default = oResManager.GetString("Horizontal")

                        Dim getResult As PromptResult = Edtr.GetKeywords(KeywordPrompt)
                        If getResult.StringResult.ToUpper = oResManager.GetString("Vertical").ToUpper Then
                            FlipVertical = True
                            FlipOrRotateDone = True
                        End If
                        If getResult.StringResult.ToUpper = oResManager.GetString("Horizontal").ToUpper Then
                            FlipHorz = True
                            FlipOrRotateDone = True
                        End If
                    End If
                End If
            End If

            Dim oPoint As Point3d = oPtRes.Value

            ' An unchanged point returns NoChange, so the preview is not redrawn. A new point
            ' is stored. OK is returned only for a real point pick; keyword or other results
            ' fall through to Cancel.
            If oPoint = InsertPoint Then
                Return SamplerStatus.NoChange
            Else
                InsertPoint = oPoint
                If oPtRes.Status = PromptStatus.OK Then
                    Return SamplerStatus.OK
                End If
            End If
        Catch
            ' Any exception while sampling is reported as NoChange, so the jig keeps running.
            Return SamplerStatus.NoChange
        End Try
        Return SamplerStatus.Cancel
    End Function

    ''' <summary>
    ''' Each frame builds a reference that is never added to the database, draws it and disposes
    ''' it. The fixed order is: hide solenoid text, rotate, horizontal flip, vertical flip. The
    ''' definition's text is changed inside one transaction that is aborted once the frame is
    ''' drawn, so the drawing's definition is left as it was. It always returns True, and an
    ''' exception simply skips the rest of that frame.
    ''' </summary>
    Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
        'draw the entity at the specific locxation
        Dim BR As BlockReference = Nothing
        Dim FrameTrans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
        Try

            BR = New BlockReference(InsertPoint, blkTableObjID)
            BR.ScaleFactors = New Scale3d(SymbolScale)
            ' These extents are taken before any transform, so the rotation centre is the
            ' centre of the unrotated preview.
            Dim PointMax As Point3d = BR.GeometryExtentsBestFit.MaxPoint
            Dim PointMin As Point3d = BR.GeometryExtentsBestFit.MinPoint
            ' This edits the block definition itself; its transaction commits into FrameTrans,
            ' so the change lasts only for this frame.
            RemoveSolenoidFromPreview(BR)

            If RotateLeft = True Or RotateRight = True Then
                Dim RotationCenter As Point3d
                ' Centre of the box. For example, extents (0,0)–(10,4) give (5,2,0).
                RotationCenter = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)
                Dim OrgPoint As Point3d = BR.Position
                ' Rotates about the centre, then moves the position back to where it was,
                ' which amounts to a rotation about the insertion point. Example: position
                ' (0,0), centre (5,2), angle π/2. The position goes to (7,−3), then is
                ' displaced back to (0,0).
                Dim oTransform As Matrix3d = Matrix3d.Rotation(RotationAngle, New Vector3d(0, 0, 1), RotationCenter)
                BR.TransformBy(oTransform)
                Dim FromPoint As Point3d = BR.Position
                Dim MovetoOrg As Matrix3d = Matrix3d.Displacement(FromPoint.GetVectorTo(OrgPoint))
                BR.TransformBy(MovetoOrg)
                ' Adjusts text inside the definition after the reference has been turned.
                RotateSymbolTest(BR, RotationAngle)
            End If


            Dim SavedPosition As Point3d
            ' Mirrors across a vertical line through the current extents' centre X. It then
            ' restores the saved position so the symbol stays anchored at the cursor.
            ' flipSymbol then adjusts the definition's text for the horizontal mirror.
            If FlipHorz = True Then
                SavedPosition = BR.Position
                PointMax = BR.GeometricExtents.MaxPoint
                PointMin = BR.GeometricExtents.MinPoint
                Dim ReflectP1 As Point3d = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMax.Y, 0) 'Top
                Dim ReflectP2 As Point3d = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMin.Y, 0) 'Bottom
                Dim Refline As New Line3d(ReflectP1, ReflectP2)
                BR.TransformBy(Matrix3d.Mirroring(Refline))
                flipSymbol(BR, True)
                BR.Position = SavedPosition
            End If
            ' Mirrors across a horizontal line through the centre Y of the best-fit extents.
            ' For example, Y extents 0–4 give the line y = 2. The position is then restored
            ' and the text adjusted for a vertical mirror.
            If FlipVertical = True Then
                Dim OrgPoint As Point3d = BR.Position
                PointMax = BR.GeometryExtentsBestFit.MaxPoint
                PointMin = BR.GeometryExtentsBestFit.MinPoint
                Dim ReflectP3 As Point3d = New Point3d(PointMin.X, PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)
                Dim ReflectP4 As Point3d = New Point3d(PointMax.X, PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)
                Dim RefLine2 As New Line3d(ReflectP3, ReflectP4)
                BR.TransformBy(Matrix3d.Mirroring(RefLine2))
                flipSymbol(BR, False)
                BR.Position = OrgPoint
            End If
            draw.Geometry.Draw(BR)
        Catch
        Finally
            If BR IsNot Nothing Then BR.Dispose()
            FrameTrans.Abort()
            FrameTrans.Dispose()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Opens the reference's definition and, for each single-line text entity, scans its
    ''' extended data. Text whose registered application name matches the solenoid rule is made
    ''' invisible in the definition. The whole change is committed, or aborted on any exception.
    ''' </summary>
    Public Sub RemoveSolenoidFromPreview(ByVal br As BlockReference)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        ' Start the Transaction using the Transaction Manager
        Dim trans As Transaction = doc.Database.TransactionManager.StartTransaction()

        ' The document is locked so the definition's text can be opened for write while the
        ' jig is running. The lock is released in Finally together with the transaction.
        Dim lock = doc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

        Try
            ' Open the Block Definition
            Dim blockDef As BlockTableRecord = trans.GetObject(br.BlockTableRecord, OpenMode.ForRead)
            'process all entities of block symbol definition
            Dim enBRefs As BlockTableRecordEnumerator = blockDef.GetEnumerator

            Do While enBRefs.MoveNext
                Dim dbGeo As Entity = trans.GetObject(enBRefs.Current, OpenMode.ForRead)

                'check if entity is a textobject and turn visibility off if it is solenoid
                If (TypeOf (dbGeo) Is DBText) Then
                    Dim dbText As DBText = dbGeo
                    Using oRb As ResultBuffer = dbText.XData
                    If (Not (oRb Is Nothing)) Then
                        Dim XDataEnumerator As ResultBufferEnumerator
                        XDataEnumerator = oRb.GetEnumerator()
                        While (XDataEnumerator.MoveNext())
                            Dim oTv As TypedValue = XDataEnumerator.Current
                            ' Group code 1001 marks a registered application name inside
                            ' extended data, so only those names are tested.
                            If ((oTv.TypeCode = DxfCode.ExtendedDataRegAppName)) Then
                                ' In VB, And binds tighter than Or, so this reads as (SOLENOID
                                ' and ID) or FUNCTION. For example, "SOLENOID1ID" matches,
                                ' "XFUNCTION" matches, and "SOLENOID" alone does not. Matching
                                ' ignores case because the name is upper-cased.
                                If oTv.Value.ToString.ToUpper.Contains("SOLENOID") And oTv.Value.ToString.ToUpper.Contains("ID") Or oTv.Value.ToString.ToUpper.Contains("FUNCTION") Then

                                    ' The text is opened for write just long enough to clear
                                    ' Visible. The hidden state stays in the definition once
                                    ' the transaction commits.
                                    dbText.UpgradeOpen()
                                    dbText.Visible = False
                                    dbText.DowngradeOpen()
                                    Exit While
                                End If

                            End If

                        End While
                    End If
                    End Using


                End If


            Loop

            trans.Commit()

        Catch ex As System.Exception
            trans.Abort()
        Finally
            trans.Dispose()
            lock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Called after the preview reference has been mirrored. It walks the definition and sets
    ''' the mirrored-text flag on single-line text and on nested attributes so their lettering
    ''' is not drawn reversed, then moves each changed item back to its old box centre. MText
    ''' and attribute definitions are left unchanged. On any exception the transaction is
    ''' aborted, so no partial change is kept.
    ''' </summary>
    Public Sub flipSymbol(ByVal blkRef As BlockReference, ByVal FlipHorizontal As Boolean)
        Dim doc As Document
        doc = Application.DocumentManager.MdiActiveDocument
        ' Start the Transaction using the Transaction Manager
        Dim trans As Transaction = doc.Database.TransactionManager.StartTransaction()
        Dim lock = doc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

        Try

            Dim blockDef As BlockTableRecord = CType(trans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
            Dim RotationCenter As Point3d
            Dim PointMax As Point3d = blkRef.GeometryExtentsBestFit.MaxPoint
            Dim PointMin As Point3d = blkRef.GeometryExtentsBestFit.MinPoint
            RotationCenter = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)
            Dim MirrorMatrix As Matrix3d

            'Perform Mirror transformations
            blockDef.UpgradeOpen()
            If FlipHorizontal = True Then
                MirrorMatrix = Matrix3d.Mirroring(New Line3d(New Point3d(), New Point3d(0, 1, 0)))
            Else
                MirrorMatrix = Matrix3d.Mirroring(New Line3d(New Point3d(), New Point3d(1, 0, 0)))
            End If


            Dim enBRefs As BlockTableRecordEnumerator = blockDef.GetEnumerator
            Dim dbGeo As Entity
            Dim ExtMin As Point3d
            Dim ExtMax As Point3d
            Dim ext As Extents3d
            Do While enBRefs.MoveNext
                ' Every entity is opened for write, even those that end up unchanged.
                dbGeo = trans.GetObject(enBRefs.Current, OpenMode.ForWrite)
                If Not (TypeOf (dbGeo) Is AttributeReference) Then
                    ext = New Extents3d
                    Try
                        ' Reading extents can throw, for example on empty geometry. The error
                        ' is swallowed and ext stays an empty Extents3d.
                        ext = dbGeo.GeometricExtents
                    Catch ex As System.Exception

                    End Try

                    If FlipHorizontal = True Then
                        ExtMin = New Point3d(ext.MinPoint.X + ((ext.MaxPoint.X - ext.MinPoint.X) / 2), ext.MinPoint.Y, 0)
                        ExtMax = New Point3d(ExtMin.X, ext.MaxPoint.Y, 0)
                    Else
                        ExtMin = New Point3d(ext.MinPoint.X, ext.MinPoint.Y + ((ext.MaxPoint.Y - ext.MinPoint.Y) / 2), 0)
                        ExtMax = New Point3d(ext.MaxPoint.X, ExtMin.Y, 0)
                    End If
                    Dim bPreventMirrorAttribute As Boolean = False
                    Dim Reflct As Matrix3d = Matrix3d.Mirroring(New Line3d(ExtMin, ExtMax))
                    If TypeOf (dbGeo) Is BlockReference Then
                        Dim PortBr As BlockReference = CType(dbGeo, BlockReference)
                        ' Nested references to a block named PORT (the comparison ignores
                        ' case) have their non-blank attributes flipped and re-centred.
                        If PortBr.Name.ToUpper = "PORT" Then
                            Dim collObjIDAsg As New Collection
                            Dim com As AttributeCollection = PortBr.AttributeCollection
                            For Each objID As ObjectId In com
                                Dim AttRef As AttributeReference = trans.GetObject(objID, OpenMode.ForWrite)
                                If AttRef.TextString.Trim <> String.Empty Then

                                    ' Extents are captured before the flag is set so the
                                    ' attribute can be moved back to the same box centre
                                    ' afterwards.
                                    Dim AttExtents As Extents3d = AttRef.GeometricExtents

                                    If FlipHorizontal = True Then
                                        ' A horizontal flip sets IsMirroredInX and a vertical
                                        ' flip sets IsMirroredInY, matching the mirror that
                                        ' WorldDraw applied to the reference.
                                        AttRef.IsMirroredInX = True
                                    Else
                                        AttRef.IsMirroredInY = True
                                    End If

                                    AttRef.Position = GetLocationAfterReset(AttRef.Position, AttExtents, AttRef.GeometricExtents)


                                End If


                            Next
                        End If
                        ' Names starting with "*U" are anonymous blocks. All of their
                        ' attributes, blank or not, get the mirror flag. A whitespace-only
                        ' value such as "  " is reset to an empty string.
                        If PortBr.Name.ToUpper.StartsWith("*U") Then
                            bPreventMirrorAttribute = True


                            Dim collObjIDAsg As New Collection
                            Dim com As AttributeCollection = PortBr.AttributeCollection


                            For Each objID As ObjectId In com
                                Dim AttRef As AttributeReference = trans.GetObject(objID, OpenMode.ForWrite)
                                If FlipHorizontal = True Then
                                    AttRef.IsMirroredInX = True
                                Else
                                    AttRef.IsMirroredInY = True
                                End If
                                If AttRef.TextString.Trim = "" Then
                                    AttRef.TextString = ""
                                End If

                            Next
                        End If
                    Else
                        If TypeOf (dbGeo) Is MText Then
                            Dim Mt As MText = CType(dbGeo, MText)
                            If Mt.Text.Trim <> String.Empty Then
                                Dim AttExtents As New Extents3d
                                Try

                                Catch ex As System.Exception
                                    If ex.Message = "eNullExtents" Then

                                    End If
                                End Try


                            End If

                        Else
                            If TypeOf (dbGeo) Is AttributeDefinition Then
                                ' Attribute definitions are skipped so the template values in
                                ' the definition stay unchanged.
                                Continue Do
                            Else
                                If TypeOf (dbGeo) Is DBText Then
                                    Dim dbText As DBText = dbGeo
                                    If dbText.TextString.Trim <> String.Empty Then
                                        Dim ExtOfDBTExt As New Extents3d
                                        Try
                                            ' Extents are taken before mirroring so
                                            ' GetLocationAfterReset can shift the text back to
                                            ' its original box centre.
                                            ExtOfDBTExt = dbText.GeometricExtents

                                            If FlipHorizontal = True Then
                                                dbText.IsMirroredInX = True
                                            Else
                                                dbText.IsMirroredInY = True
                                            End If
                                            dbText.Position = GetLocationAfterReset(dbText.Position, ExtOfDBTExt, dbText.GeometricExtents)

                                        Catch ex As System.Exception
                                            If ex.Message = "eNullExtents" Then
                                            End If
                                        End Try

                                    End If

                                End If
                                Continue Do
                            End If
                        End If

                    End If
                End If


            Loop

            ' Commits all flags and moves together. Note that here the lock is released before
            ' the transaction is disposed.
            trans.Commit()

        Catch ex As System.Exception
            trans.Abort()
        Finally
            lock.Dispose()
            trans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Called after the preview reference is rotated. Every attribute of each nested reference,
    ''' blank or not, and every non-blank MText gets the absolute rotation −oRotationAngle,
    ''' which offsets the +angle on the preview. For example, one Left gives π/2 on the
    ''' reference and −π/2 on the text. Single-line text is not changed.
    ''' </summary>
    Public Sub RotateSymbolTest(ByVal blkRef As BlockReference, ByVal oRotationAngle As Double)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim blockDef As BlockTableRecord
        Dim RotationCenter As Point3d
        Dim oTransform As Matrix3d
        ' A transaction is used without a document lock. It commits into the preview frame's
        ' transaction, which WorldDraw aborts after drawing.
        Using trans As Transaction = doc.Database.TransactionManager.StartTransaction()
            blockDef = trans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
            Dim PointMax As Point3d = blkRef.GeometryExtentsBestFit.MaxPoint
            Dim PointMin As Point3d = blkRef.GeometryExtentsBestFit.MinPoint
            RotationCenter = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)
            oTransform = Matrix3d.Rotation(RotationAngle, New Vector3d(0, 0, 1), New Point3d()) 'Rotation

            Dim enBRefs As BlockTableRecordEnumerator = blockDef.GetEnumerator
            Dim dbGeo As Entity
            Do While enBRefs.MoveNext
                dbGeo = trans.GetObject(enBRefs.Current, OpenMode.ForWrite)
                If Not (TypeOf (dbGeo) Is AttributeReference) Then
                    If (TypeOf (dbGeo) Is BlockReference) Then
                        Dim br As BlockReference = dbGeo
                        Dim collObjIDAsg As New Collection
                        Dim com As AttributeCollection = br.AttributeCollection
                        For Each objID As ObjectId In com
                            Dim AttrRef As AttributeReference = trans.GetObject(objID, OpenMode.ForWrite)

                            If AttrRef.TextString.Trim <> String.Empty Then
                                AttrRef.Rotation = -oRotationAngle
                            Else
                                AttrRef.Rotation = -oRotationAngle
                            End If


                        Next


                    Else
                        If TypeOf (dbGeo) Is MText Then
                            Dim Mt As MText = CType(dbGeo, MText)
                            If Mt.Text.Trim <> String.Empty Then
                                Dim itemNumberBoundingBoxValue As Extents3d
                                Try
                                    itemNumberBoundingBoxValue = Mt.GeometricExtents
                                    ' Any exception on a single MText is swallowed, so the
                                    ' remaining entities are still processed.
                                    Mt.Rotation = -oRotationAngle

                                Catch ex As System.Exception

                                End Try


                            End If

                        Else
                            If TypeOf (dbGeo) Is DBText Then
                                Dim dbText As DBText = dbGeo
                                If dbText.TextString.Trim <> String.Empty Then
                                    Try
                                        If dbText.TextString <> "?" Then

                                        End If

                                    Catch ex As System.Exception

                                    End Try

                                End If

                            End If
                            'leave attribute definition alone
                        End If


                    End If
                End If
            Loop

            trans.Commit()
        End Using
    End Sub


    ''' <summary>
    ''' Rotates the definition's contents about the block-space origin. If more than one
    ''' reference uses the definition, a copy is made first. Each text item is then turned back
    ''' by the angle and re-centred so it reads upright. Solenoid attributes on the reference
    ''' are moved with the rotation while keeping their orientation. The transaction's Using
    ''' block disposes it even on exceptions.
    ''' </summary>
    Public Sub RotateSymbol_W(ByVal blkRef As BlockReference, ByVal RotationAngle As Double)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument

        ' Start the Transaction using the Transaction Manager
        Using trans As Transaction = doc.Database.TransactionManager.StartTransaction

            Dim blockDef As BlockTableRecord = trans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
            Dim RotationCenter As Point3d
            Dim PointMax As Point3d = blkRef.GeometryExtentsBestFit.MaxPoint
            Dim PointMin As Point3d = blkRef.GeometryExtentsBestFit.MinPoint
            RotationCenter = New Point3d(PointMin.X + ((PointMax.X - PointMin.X) / 2), PointMin.Y + ((PointMax.Y - PointMin.Y) / 2), 0)


            ' Only direct references are counted. When more than one reference shares the
            ' definition, it is copied so the other references keep their original geometry.
            If blockDef.GetBlockReferenceIds(True, False).Count > 1 Then
                ' Writes the definition to a temporary database, inserts it back as a new
                ' definition, and points blkRef at the copy. The copy is renamed to a new
                ' GUID, which gives a name unlikely to clash.
                Dim dbTmp As Database = doc.Database.Wblock(blockDef.ObjectId)
                Dim newBTR As ObjectId = doc.Database.Insert(String.Empty, dbTmp, True)
                blkRef.BlockTableRecord = newBTR
                blockDef = trans.GetObject(newBTR, OpenMode.ForWrite)

                blockDef.Name = Guid.NewGuid.ToString
                dbTmp.Dispose()
            End If
            blockDef.UpgradeOpen()


            RotationAngle = RotationAngle
            ' Rotation about the block-space origin, which is the definition's base point.
            Dim oTransform As Matrix3d = Matrix3d.Rotation(RotationAngle, New Vector3d(0, 0, 1), New Point3d()) 'Rotation


            Dim enBRefs As BlockTableRecordEnumerator = blockDef.GetEnumerator
            Dim dbGeo As Entity
            Do While enBRefs.MoveNext

                dbGeo = trans.GetObject(enBRefs.Current, OpenMode.ForWrite)

                If Not (TypeOf (dbGeo) Is AttributeReference) Then
                    ' Each entity is rotated first, then its text is counter-rotated. For
                    ' example, text at 0 becomes π/2 after a Left rotation, and subtracting
                    ' π/2 returns it to 0 so it reads left to right. It is then re-centred on
                    ' the box the rotation produced.
                    dbGeo.TransformBy(oTransform)
                    If (TypeOf (dbGeo) Is BlockReference) Then
                        Dim br As BlockReference = dbGeo
                        Dim collObjIDAsg As New Collection
                        Dim com As AttributeCollection = br.AttributeCollection
                        For Each objID As ObjectId In com
                            Dim AttrRef As AttributeReference = trans.GetObject(objID, OpenMode.ForWrite)

                            If AttrRef.TextString.Trim <> String.Empty Then
                                Dim bExt As Extents3d = AttrRef.GeometricExtents

                                AttrRef.Rotation = AttrRef.Rotation - RotationAngle
                                AttrRef.Position = GetLocationAfterReset(AttrRef.Position, bExt, AttrRef.GeometricExtents)
                            End If


                        Next


                    Else
                        If TypeOf (dbGeo) Is MText Then
                            Dim Mt As MText = CType(dbGeo, MText)
                            If Mt.Text.Trim <> String.Empty Then
                                Try
                                    Dim itemNumberBoundingBoxValue As Extents3d = Mt.GeometricExtents
                                    Mt.Rotation = Mt.Rotation - RotationAngle
                                    Mt.Location = GetLocationAfterReset(Mt.Location, itemNumberBoundingBoxValue, Mt.GeometricExtents)
                                Catch ex As System.Exception

                                End Try


                            End If

                        Else
                            If TypeOf (dbGeo) Is DBText Then
                                Dim dbText As DBText = dbGeo
                                If dbText.TextString.Trim <> String.Empty Then
                                    Try
                                        Dim ExtOfDBTExt As Extents3d = dbText.GeometricExtents

                                        dbText.Rotation = dbText.Rotation - RotationAngle

                                        dbText.Position = GetLocationAfterReset(dbText.Position, ExtOfDBTExt, dbText.GeometricExtents)
                                    Catch ex As System.Exception

                                    End Try

                                End If

                            End If
                            'leave attribute definition alone
                        End If
                    End If
                Else
                    Dim ar As AttributeReference = DirectCast(dbGeo, AttributeReference)
                    ' Attribute references tagged ITEM# (the comparison ignores case) are not
                    ' moved or rotated at all.
                    If ar.Tag.ToUpper <> "ITEM#" Then
                        ar.TransformBy(oTransform)

                        If ar.TextString.Trim <> String.Empty Then
                            Dim bExt As Extents3d = ar.GeometricExtents
                            ar.Rotation = ar.Rotation - RotationAngle
                            ar.Position = GetLocationAfterReset(ar.Position, bExt, ar.GeometricExtents)
                        End If
                    End If

                End If
            Loop

            ' The current UCS Z axis is used as the rotation axis for the solenoid attributes
            ' below.
            Dim UcsTo As Matrix3d = doc.Editor.CurrentUserCoordinateSystem
            Dim coord As CoordinateSystem3d = UcsTo.CoordinateSystem3d

            'transform to align with current rotation angle
            Dim _collObjID As AttributeCollection = blkRef.AttributeCollection
            For Each objID As ObjectId In _collObjID
                Dim AttrRef As AttributeReference = trans.GetObject(objID, OpenMode.ForWrite)
                ' These tag comparisons are exact and case-sensitive, unlike the ITEM# test
                ' above.
                If AttrRef.Tag.Trim = "Solenoid1ID" Or AttrRef.Tag.Trim = "Solenoid2ID" Or AttrRef.Tag.Trim = "Solenoid1Function" Or AttrRef.Tag.Trim = "Solenoid2Function" Then
                    If AttrRef.TextString <> "" Then
                        Dim OldRotation As Double = AttrRef.Rotation
                        ' Moves the attribute with the rotation about the symbol's centre,
                        ' then restores its old rotation so the text keeps its orientation.
                        ' Finally it re-centres the attribute on the box captured after the
                        ' move.
                        AttrRef.TransformBy(Matrix3d.Rotation(RotationAngle, coord.Zaxis, RotationCenter))
                        Dim bExt As Extents3d = AttrRef.GeometricExtents
                        AttrRef.Rotation = OldRotation
                        AttrRef.Position = GetLocationAfterReset(AttrRef.Position, bExt, AttrRef.GeometricExtents)
                    End If
                    Continue For

                End If

            Next

            ' Reassigns the definition, which is the copy when one was made and otherwise the
            ' same id.
            blkRef.BlockTableRecord = blockDef.ObjectId
            blockDef.Dispose()
            PointMax = blkRef.GeometryExtentsBestFit.MaxPoint
            PointMin = blkRef.GeometryExtentsBestFit.MinPoint
            Dim ext As Extents3d = blkRef.GeometricExtents

            blkRef.Position = GetLocationAfterReset(blkRef.Position, ext, blkRef.GeometricExtents)

            trans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns LocationPoint moved by the vector from the after-box centre to the before-box
    ''' centre, in the XY plane only. Example: before (0,0)–(4,2) has centre (2,1); after
    ''' (1,0)–(3,4) has centre (2,2). The vector is (0,−1), so location (0,0,0) becomes
    ''' (0,−1,0).
    ''' </summary>
    Private Function GetLocationAfterReset(ByVal LocationPoint As Point3d, ByVal ExtentsBefore As Extents3d, ByVal ExtentsAfter As Extents3d) As Point3d
        Dim CenterAfter As Point3d
        Dim CenterBefore As Point3d
        Dim MaxPoint As Point3d
        Dim MinPoint As Point3d = ExtentsBefore.MinPoint
        MaxPoint = ExtentsBefore.MaxPoint
        ' Both centres are built with Z = 0, so the displacement has no Z part and the Z of
        ' the location is kept.
        CenterBefore = New Point3d(MinPoint.X + ((MaxPoint.X - MinPoint.X) / 2), MinPoint.Y + ((MaxPoint.Y - MinPoint.Y) / 2), 0)
        MinPoint = ExtentsAfter.MinPoint
        MaxPoint = ExtentsAfter.MaxPoint
        CenterAfter = New Point3d(MinPoint.X + ((MaxPoint.X - MinPoint.X) / 2), MinPoint.Y + ((MaxPoint.Y - MinPoint.Y) / 2), 0)
        Return LocationPoint.TransformBy(Matrix3d.Displacement(CenterAfter.GetVectorTo(CenterBefore)))
    End Function

End Class
