Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports S = Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD_Connections
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD2020_Utility
Imports VestLocalization

Partial Public Class CNetList
    ''' <summary>
    ''' Builds hydraulic nets from selected AutoCAD entities and checks them, either from scratch
    ''' (CreateNetList) or from net data already stored on the drawing (ReadNetList). CreateNetList
    ''' first reads connection lines into oConnections and gathers block references into varSymbols.
    ''' It throws CreateNetException for ports with several lines and for missing or duplicate item
    ''' IDs, then flood-fills each group of touching lines into a numbered NetList, places error-dot
    ''' blocks on free ports and line ends, and merges nets that share a slip-in cartridge port. All
    ''' steps share the instance fields, so acDoc, oSymbolproperty, oConnections, varSymbols and the
    ''' bounding-box collections must be filled before the checks that read them.
    ''' SaveNetInfoInDrawing and AssignNetPressureToEntities write results back to the drawing:
    ''' per-port XML in binary xdata on symbols, the net name as a string on each line, and
    ''' pressures into port xdata and design properties.
    ''' </summary>
    Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document
    Dim acCurDb As Autodesk.AutoCAD.DatabaseServices.Database


    ''' <summary>
    ''' Nets produced by the last CreateNetList or ReadNetList call. Merging, saving and pressure
    ''' assignment all read and edit this same list, so those steps only make sense after one of the
    ''' two builders has run.
    ''' </summary>
    Private mvarNetLists As NetLists

    ''' <summary>
    ''' Block references from the caller's selection, filled by PopulateShapes, with erased objects,
    ''' non-block entities and jumping references left out. As a VB Collection it is indexed from 1.
    ''' </summary>
    Private varSymbols As Collection
    ''' <summary>
    ''' AlignmentBoxData for every valid symbol that is not a port, envelope or connector.
    ''' IsPointOnShapeBoundingBox tests port positions against these boxes, and
    ''' PopulateSlipinAlignBoxData filters them.
    ''' </summary>
    Private SymbolBoundingBoxColl As Collection
    ''' <summary>
    ''' Subset of SymbolBoundingBoxColl whose component group names a slip-in insert or cover. It is
    ''' used to pair overlapping inserts and covers into one display ID.
    ''' </summary>
    Private SpliInCartridgeBoundingBoxData As Collection


    ''' <summary>
    ''' Running net number behind the names NET-1, NET-2 and so on. CreateNetList resets it to 0,
    ''' ScanConnectorAndAssignNet raises it once per new seed line, and ScanConnector and AddNet
    ''' read it to pick the net they append to.
    ''' </summary>
    Private count As Integer
    ''' <summary>
    ''' Registered application name under which net data is stored: per-port XML as binary chunks on
    ''' symbols, and the plain net name as an ASCII string on connection polylines.
    ''' </summary>
    Private Const AppName As String = "HyDrawNetInfo"
    Dim oSymbolproperty As SymbolProperty
    Dim oEditor As Editor
    Private PointisEqTol As Tolerance
    Private Const SelWinWidth As Double = 0.0025   'Selection window half-width
    Private Const ZeroLengthTol As Double = 0.001
    Private ConRad As Double

    Dim oConnections As Connections
    ''' <summary>
    ''' Visited set for ScanConnector, keyed by the line's handle value, so each connection line is
    ''' put into exactly one net.
    ''' </summary>
    Dim oProcessedConn As New Collection

    ''' <summary>
    ''' Entities carrying HyDrawTerminator xdata. They are collected on first need by
    ''' IsSymbolPortConnected and then kept for the life of this object.
    ''' </summary>
    Dim TerminatorsID As ObjectIdCollection
    Dim oResManager As New ResManager

#Region "NetList()"

#Region "Public Code"

    ''' <summary>
    ''' Entry point for the NetList command. It binds the document, database and editor fields, then
    ''' shows the net-list form modelessly. The form appears only when it prepares its data and a
    ''' shared form instance exists; otherwise nothing is shown.
    ''' </summary>
    <CommandMethod("NetList")>
    Public Sub ShowNetList()
        acDoc = Core.Application.DocumentManager.MdiActiveDocument()
        acCurDb = acDoc.Database
        oEditor = acDoc.Editor
        Dim cls As New CalreLia.CLicenseCheck
        Dim IIS As String = String.Empty
        cls = Nothing

        FShowNetList.SetResourceManager(oResManager)
        Dim PickNetFrm As New FShowNetList
        If PickNetFrm.PrepareNetInfo Then
            If FShowNetList.GetInstance Is Nothing Then
                Return
            End If
            S.Application.ShowModelessDialog(PickNetFrm)
        End If
        PickNetFrm = Nothing
    End Sub

    ''' <summary>
    ''' Reports whether any connection line touches the given object, either as a tap in its To/From
    ''' lists or as the symbol at one of its ends. Returns False when oConnections holds no lines,
    ''' so it needs oConnections filled first.
    ''' </summary>
    Public Function IsSymbolConnected(ByVal ObjId As ObjectId) As Boolean
        For Each oConn As Connection In oConnections.Connections
            If oConn.ToConnectsId.Contains(ObjId) Then
                Return True
            ElseIf oConn.FromConnectsId.Contains(ObjId) Then
                Return True
            ElseIf oConn.isEndContsToSymbol AndAlso oConn.EndConnectedToSymbolID = ObjId Then
                Return True
            ElseIf oConn.isStartContsToSymbol AndAlso oConn.StartConnectedToSymbolID = ObjId Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decides whether one port of a symbol is joined to something. A connection whose start or end
    ''' records this exact port on this exact symbol settles it. Otherwise a circle of radius 0.01
    ''' around the port's world position is intersected with every terminator block. Any error
    ''' aborts the transaction and returns the value found so far.
    ''' </summary>
    Public Function IsSymbolPortConnected(SymbolBlk As BlockReference, PortBlockRef As BlockReference) As Boolean
        Dim IsConnected As Boolean = False
        Dim ptcol As Geometry.Point3dCollection

        Dim trans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
        ptcol = New Geometry.Point3dCollection
        Dim acCirc As Circle = Nothing
        Try
            Dim temppos As Geometry.Point3d = PortBlockRef.Position

            ' PortBlockRef lives inside the symbol's block definition, so its Position is in block
            ' coordinates. For example, a port at (1,0) in a symbol inserted at (10,5), unrotated
            ' and unscaled, lands at (11,5).
            Dim TPoint As Geometry.Point3d = temppos.TransformBy(SymbolBlk.BlockTransform)
            acCirc = New Circle(TPoint, Vector3d.ZAxis, 0.01)
            For Each oConn As Connection In oConnections.Connections
                ' Both the port id and the symbol id must match, because a port nested in a block
                ' definition is the same object for every insertion of that symbol block.
                If oConn.EndConnectedToPortID.Equals(PortBlockRef.ObjectId) And oConn.EndConnectedToSymbolID.Equals(SymbolBlk.ObjectId) Then
                    IsConnected = True
                    Exit For
                End If
                If oConn.StartConnectedToPortID.Equals(PortBlockRef.ObjectId) And oConn.StartConnectedToSymbolID.Equals(SymbolBlk.ObjectId) Then
                    IsConnected = True
                    Exit For
                End If
            Next
            If Not IsConnected Then
                ' Terminators are looked up with one SelectAll over the whole drawing the first
                ' time this runs. Later calls reuse the cached ids, so terminators added
                ' afterwards are not seen by this instance.
                If TerminatorsID Is Nothing Then
                    TerminatorsID = New ObjectIdCollection

                    Dim tv(0) As TypedValue
                    tv.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawTerminator"), 0)
                    Dim filter As SelectionFilter = New SelectionFilter(tv)
                    Dim res As PromptSelectionResult = acDoc.Editor.SelectAll(filter)
                    Dim ss As SelectionSet = res.Value
                    If Not ss Is Nothing Then
                        Dim objIds() As ObjectId = ss.GetObjectIds()
                        Dim oId As ObjectId
                        For Each oId In objIds
                            TerminatorsID.Add(oId)
                        Next
                    End If
                End If
                For Each objid As ObjectId In TerminatorsID
                    Dim tempbl As BlockReference = trans.GetObject(objid, OpenMode.ForRead)
                    Dim GraphicsMarker As IntPtr = IntPtr.Zero
                    ' IntersectWith appends to ptcol, so a single point found against any
                    ' terminator makes the port count as connected and ends the search.
                    tempbl.IntersectWith(acCirc, Intersect.OnBothOperands, ptcol, GraphicsMarker, GraphicsMarker)
                    If ptcol.Count > 0 Then
                        IsConnected = True
                        Exit For
                    End If
                Next
            End If


            trans.Commit()
        Catch ex As Exception
            trans.Abort()
        Finally
            If acCirc IsNot Nothing Then
                acCirc.Dispose()
            End If
            trans.Dispose()
        End Try
        Return IsConnected
    End Function
    ''' <summary>
    ''' Rebuilds nets from data already saved on the drawing instead of tracing lines. It returns an
    ''' empty list when no symbols were selected and throws when symbols exist but no connection
    ''' line does. Stored per-port XML and line net names then fill mvarNetLists, slip-in elements
    ''' get combined display IDs, and broken nets are flagged before the final check for lines
    ''' without a stored name.
    ''' </summary>
    Public Function ReadNetList(objectIdColl As ObjectIdCollection) As NetLists
        acDoc = Core.Application.DocumentManager.MdiActiveDocument()

        Dim Settings As Settings

        Settings = HyDrawCAD2020_Utility.CUtility.ReadData(Core.Application.DocumentManager.MdiActiveDocument)
        If Settings.DrawingUnit = Settings.EnumUnitType.Metric Then
            ConRad = 254 / 1000
        Else
            ConRad = 0.01
        End If
        Settings = Nothing
        ' A fresh net list and connection reader are made for every call, so nets from an earlier
        ' build or read do not carry over.
        mvarNetLists = New NetLists
        oConnections = New HyDrawCAD_Connections.Connections(acDoc)

        oConnections.ReadConnections(objectIdColl)
        ReadDrawing(objectIdColl)
        If varSymbols.Count = 0 Then
            Return mvarNetLists
        End If
        If oConnections.Connections.Count = 0 Then
            Throw New CreateNetException(oResManager.GetString("NoHyDrawConnectionSelected"), NetListErrorID.UnconnectedConnector)
        End If
        ' Order matters: ReadNetInfoFromDrawing creates the nets, the slip-in pass renames their
        ' elements, and CheckForBrockenNetError then tests only nets the reading step has not
        ' already flagged.
        ReadNetInfoFromDrawing()
        ProcessForSlipInCartridgeCoverAndInsert()
        CheckForBrockenNetError(mvarNetLists)


        'Check for net have been changed or not
        If mvarNetLists.Count > 0 Then
            Dim ConnName As String = String.Empty
            ' An empty result means at least one line has no stored net name. ConnName then holds
            ' the name stored on a line joined to it, if any, and that net is flagged so the user
            ' is told to recreate the list.
            Dim strReturn As String = CheckForallConnections(ConnName)
            If strReturn = "" Then
                MsgBox(oResManager.GetString("NetInformationHasChangedForOneOrMoreConnectionLinesClickOnRecreateButtonInTheCreateNetListWindowToRegenerateTheNetList"), MsgBoxStyle.OkOnly, oResManager.GetString("NetList"))
                If ConnName IsNot String.Empty Then
                    mvarNetLists.Item(ConnName).ErrorInNet = True
                End If
            End If
        End If
        Return mvarNetLists
    End Function


    ''' <summary>
    ''' Looks for the first connection line with no stored net name. For that line it floods the
    ''' connected lines, returns through oNetName the stored value of the first neighbour reached,
    ''' and returns an empty string. When every line has a name, the last name read is returned, so
    ''' a non-empty result means no unnamed line was found.
    ''' </summary>
    Public Function CheckForallConnections(ByRef oNetName As String) As String
        Dim oConnPoly As Polyline
        Dim RetStr As String = String.Empty
        Dim tempId As ObjectId
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            For Each oConn As HyDrawCAD_Connections.Connection In oConnections.Connections
                oConnPoly = acTrans.GetObject(oConn.ObjectId, OpenMode.ForRead)
                RetStr = ReadNetInfoData(oConnPoly)
                If RetStr = "" Then
                    Dim oConnColl As New ObjectIdCollection
                    ' GetConnectedLines puts the starting line first, so index 1 is the first
                    ' neighbour reached from it. A lone line leaves oNetName unchanged.
                    GetConnectedLines(oConn, oConnColl)

                    If oConnColl.Count > 0 Then
                        If oConn.ObjectId.Equals(oConnColl(0)) Then
                            If oConnColl.Count > 1 And oConnColl(0) <> tempId Then
                                oNetName = GetConnectorNetName(acTrans, oConnColl(1))
                            End If

                        Else
                            oNetName = GetConnectorNetName(acTrans, oConnColl(0))

                        End If
                    End If
                    Return String.Empty
                End If
            Next
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return RetStr
    End Function

#End Region

#Region "Private Code"
    ''' <summary>
    ''' Builds nets from scratch by tracing connection lines, in a fixed order. Old error dots are
    ''' erased, then symbols and lines are read. Validation throws before any net is built if a port
    ''' has several lines or an item ID is missing or duplicated. Bounding boxes must exist before
    ''' CheckSymbolsConnection, which uses them to excuse ports on another symbol's outline.
    ''' Scanning then assigns NET-n names, dots mark free ports and line ends, nets sharing a
    ''' slip-in port are merged, and slip-in display IDs are set.
    ''' </summary>
    Public Function CreateNetList(objectIdColl As ObjectIdCollection) As NetLists
        ' Net numbering restarts for each build, so the first traced net is always NET-1.
        count = 0
        mvarNetLists = New NetLists
        SymbolBoundingBoxColl = New Collection
        ' Reuses the document bound by an earlier call. Only when either field is unset are both
        ' taken from the active document.
        If acDoc Is Nothing Or oEditor Is Nothing Then
            acDoc = Core.Application.DocumentManager.MdiActiveDocument
            oEditor = acDoc.Editor
        End If

        ' Symbol property reader shared by every later step. It must exist before PopulateShapes,
        ' which uses it to skip jumping references.
        oSymbolproperty = New SymbolProperty(acDoc)
        Dim Settings As Settings

        Settings = HyDrawCAD2020_Utility.CUtility.ReadData(acDoc)

        '=========Create connection lines class===========
        oConnections = New HyDrawCAD_Connections.Connections(acDoc)

        'Read Boundary Conditions if any
        oConnections.ReadConnections(objectIdColl)


        If Settings.DrawingUnit = Settings.EnumUnitType.Metric Then
            ConRad = 254 / 1000
        Else
            ConRad = 0.01
        End If
        Settings = Nothing
        '=========Create connection lines class===========

        DeleteErrorDots()

        'Populate varsymbols from selected objectID collection
        PopulateShapes(objectIdColl)


        ' With no symbols there is nothing to trace, so an empty list is returned without error.
        ' Symbols without any connection line are treated as an error instead.
        If varSymbols.Count = 0 Then
            Return mvarNetLists
        End If
        If oConnections.Connections.Count = 0 Then
            Throw New CreateNetException(oResManager.GetString("NoHyDrawConnectionSelected"), NetListErrorID.UnconnectedConnector)
        End If
        'check for Multiple connection in one Port 
        CheckFormultipleConnectioninOnePort()

        ' Store Bounding Box data and net information data

        StoreBoundingBoxdata()

        'Populate Slipin cartridge intest and cover bounding box data
        PopulateSlipinAlignBoxData()

        'Check for itemID missing
        CheckForItemID()

        'scan all net and  add Connection information and items
        ScanConnectorAndAssignNet()
        ' Runs after scanning, so the OldName recorded for each NET-n from stored line or port
        ' data is available to it.
        mvarNetLists.UpdateNetNameWithOldName()

        'Check if symbol connected or not
        Try
            ' Exceptions while checking ports are swallowed, so dot placement never stops net
            ' creation. The bounding boxes it relies on were stored above.
            CheckSymbolsConnection()
        Catch ex As Exception

        End Try

        'Check for unconnected connector
        CheckForUnconnectedConnectionLines()

        'BPort logic
        CombineNetListFor2BPort()


        'Wrap slipin cartridge
        ProcessForSlipInCartridgeCoverAndInsert()

        Return mvarNetLists


    End Function
    ''' <summary>
    ''' Merges nets that meet at the same slip-in cartridge insert or cover port. Each element with
    ''' a port name is matched to the entry at the same position in the net's comma-separated
    ''' NetListString, cut at its first bracket. Entries of slip-in inserts and covers are
    ''' remembered in ItemXPos. When a net visited later repeats a remembered entry, its elements
    ''' move into the net listing that entry and it is removed. Only the dictionary keys are
    ''' consulted.
    ''' </summary>
    Private Sub CombineNetListFor2BPort()
        Dim tempStrArr() As String
        Dim tempSubStrArr() As String
        Dim NetItem As NetList
        Dim SubNetList As NetList
        Dim ItemDetails As String
        Dim ItemXposOfNet As Int32
        Dim Xcoordinate As Short
        Dim SepChar As Char
        Dim NetElt As NetElement
        Dim ItemXPos As New Dictionary(Of String, Int32)
        Dim Xpos As Boolean = False
        ' Walking from the last net down lets RemoveAt(il - 1) drop the current net without
        ' shifting the indexes still to be visited.
        For il As Integer = mvarNetLists.Count To 1 Step -1
            NetItem = New NetList
            NetItem = mvarNetLists(il - 1)
            SepChar = ","
            ''check for the B port in net string
            tempStrArr = NetItem.NetListString.Split(SepChar)

            Xcoordinate = -1
            ItemXposOfNet = -1
            For Each NetElt In NetItem
                If NetElt.PortName = "" Then
                    Continue For
                Else
                    ' Xcoordinate counts only elements with a port name. The code relies on
                    ' NetListString having one entry per such element, in element order; connector
                    ' elements with empty port names have no entry.
                    Xcoordinate = Xcoordinate + 1
                End If
                ItemDetails = tempStrArr(Xcoordinate).Trim
                RemoveBrackets(ItemDetails)
                ' A key found here was recorded from a slip-in element of a net visited earlier,
                ' so this net shares that port and is folded into the net whose string lists it.
                If ItemXPos.ContainsKey(ItemDetails) Then
                    Dim copyNets As New Collection
                    For Each NetList As NetList In mvarNetLists
                        copyNets.Add(NetList)
                    Next
                    Dim ItemFound As Boolean = False
                    ' Searches from the end of the current list for the first net whose entries
                    ' contain the shared port. ItemXposOfNet ends as that net's 0-based index.
                    For i As Integer = copyNets.Count To 1 Step -1
                        tempSubStrArr = copyNets(i).NetListString.Split(SepChar)
                        For Each item In tempSubStrArr
                            Dim itemSubStr As String = item.Trim
                            RemoveBrackets(itemSubStr)

                            If ItemDetails.Trim = itemSubStr Then
                                ItemXposOfNet = i - 1
                                ItemFound = True
                                Exit For
                            End If

                        Next

                        If ItemFound Then Exit For
                    Next

                    For Each ele As NetElement In NetItem
                        ' Connector elements have empty DisplayID and PortName, so they give just
                        ' "-" and are inserted at the front of the target net. The shared port
                        ' itself is skipped, and other ports are appended only if the target does
                        ' not list them yet.
                        Dim str2Add As String = ele.DisplayID + "-" + ele.PortName
                        If str2Add.Trim.Equals("-") Then
                            mvarNetLists(ItemXposOfNet).AddElementAt(0, ele)
                            Continue For
                        ElseIf str2Add.Trim.Equals(ItemDetails) Then
                            Continue For
                        Else
                            SubNetList = New NetList
                            SubNetList = mvarNetLists(ItemXposOfNet)
                            tempSubStrArr = SubNetList.NetListString.Split(SepChar)
                            Dim ItemAlreadyExist As Boolean = False

                            For subStrXpos As Integer = 0 To tempSubStrArr.Length - 1
                                Dim temp As String = tempSubStrArr(subStrXpos).Trim
                                If str2Add.Trim = temp Then
                                    ItemAlreadyExist = True
                                End If
                            Next
                            If Not ItemAlreadyExist Then
                                mvarNetLists(ItemXposOfNet).AddElement(ele)
                            End If
                            If Not ItemXPos.ContainsKey(str2Add.Trim) Then
                                ItemXPos.Add(str2Add.Trim, il - 1)
                            End If
                        End If
                    Next
                    ' Removing the merged net and leaving its element loop ends work on it. The
                    ' outer loop continues with the net below.
                    mvarNetLists.RemoveAt(il - 1)
                    Exit For
                Else
                    If Not ItemXPos.ContainsKey(ItemDetails) Then
                        ' Only slip-in insert or cover ports are remembered, so ports of ordinary
                        ' components never cause nets to merge.
                        If NetElt.ComponentTypeGroup.Trim.Equals("SlipinCartridgeInsert") Or Me.IsSlipInCoverSymbol(NetElt.ComponentTypeGroup.Trim) Then
                            ItemXPos.Add(ItemDetails.Trim, il - 1)
                        End If
                    End If

                End If
            Next
        Next


        ' Second pass over nets whose first element is a slip-in insert. If one entry appears in
        ' two such nets, the whole merge runs again on the updated list.
        Dim listOfSlipinItemIds As New List(Of String)
        For il As Integer = mvarNetLists.Count To 1 Step -1
            If mvarNetLists(il - 1).Item(0).ComponentTypeGroup.Trim = "SlipinCartridgeInsert" Then
                NetItem = New NetList
                NetItem = mvarNetLists(il - 1)
                SepChar = ","
                ''check for the B port in net string
                tempStrArr = NetItem.NetListString.Split(SepChar)

                Xcoordinate = -1
                ItemXposOfNet = -1
                For Each NetElt In NetItem
                    If NetElt.PortName = "" Then
                        Continue For
                    Else
                        Xcoordinate = Xcoordinate + 1
                    End If
                    ItemDetails = tempStrArr(Xcoordinate).Trim
                    RemoveBrackets(ItemDetails)
                    If listOfSlipinItemIds.Contains(ItemDetails) Then
                        CombineNetListFor2BPort()
                    End If
                    listOfSlipinItemIds.Add(ItemDetails)
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Cuts the string at its first "(" so entries compare by item and port alone. For example,
    ''' "V1-P(A)" becomes "V1-P". A string with no "(" and an empty string are left unchanged.
    ''' </summary>
    Private Sub RemoveBrackets(ByRef tempstr As String)
        Dim retStr As String = String.Empty
        Dim x As Integer = 0
        Dim sepchar As Char = "("
        If (tempstr.Length > 0) Then
            For i As Integer = 0 To tempstr.Length - 1
                Dim c As Char = tempstr(i)
                If sepchar = c Then
                    tempstr = tempstr.Substring(0, i)
                    Exit For
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Places error dots on free ports of every selected symbol. Component symbols get a dot on
    ''' each free port. Port symbols may leave one port free before dots are placed on the rest.
    ''' </summary>
    Private Sub CheckSymbolsConnection()
        For XSym As Integer = 1 To varSymbols.Count
            If oSymbolproperty.IsPortSymbol(varSymbols(XSym)) = False Then
                CheckSymbolPortConnection(varSymbols(XSym))
            Else
                CheckExternalPortConnection(varSymbols(XSym))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rejects the drawing when two or more line ends attach to the same port of the same symbol.
    ''' Each attached end is keyed as "symbolHandleValue&amp;portHandleValue", and a key seen twice
    ''' is recorded once in DuplicateConnectionCol. For example, two lines ending at port 205 of
    ''' symbol 100 both give "100&amp;205", and the exception names that symbol's item ID and port.
    ''' </summary>
    Private Sub CheckFormultipleConnectioninOnePort()
        Dim tempCol As New Collection
        Dim DuplicateConnectionCol As New Collection
        Dim Singleconnection As String
        For Each oConnline As Connection In oConnections.Connections
            If oConnline.isStartContsToSymbol Then
                ' Handle.Value is the decimal Long form, which GetEntityFromHandle later parses
                ' back with CType to rebuild the handle.
                Singleconnection = oConnline.StartConnectedToSymbolID.Handle.Value & "&" & oConnline.StartConnectedToPortID.Handle.Value
                If tempCol.Contains(Singleconnection) = False Then
                    tempCol.Add(Singleconnection, Singleconnection)
                Else
                    If DuplicateConnectionCol.Contains(Singleconnection) = False Then
                        DuplicateConnectionCol.Add(Singleconnection, Singleconnection)
                    End If
                End If
            End If
            If oConnline.isEndContsToSymbol Then
                Singleconnection = oConnline.EndConnectedToSymbolID.Handle.Value & "&" & oConnline.EndConnectedToPortID.Handle.Value
                If tempCol.Contains(Singleconnection) = False Then
                    tempCol.Add(Singleconnection, Singleconnection)
                Else
                    If DuplicateConnectionCol.Contains(Singleconnection) = False Then
                        DuplicateConnectionCol.Add(Singleconnection, Singleconnection)
                    End If
                End If
            End If
        Next

        If DuplicateConnectionCol.Count > 0 Then
            Dim SymbolDetailsStr As String = GetSymbolPortName(DuplicateConnectionCol)
            If DuplicateConnectionCol.Count = 1 Then
                Throw New CreateNetException(oResManager.GetString("MultipleConnectionsFoundForTheFollowingPortsInTheDrawing") & vbNewLine & SymbolDetailsStr, NetListErrorID.UnconnectedConnector)
            ElseIf DuplicateConnectionCol.Count > 1 Then
                Throw New CreateNetException(oResManager.GetString("MultipleConnectionsFoundForTheFollowingPortsInTheDrawing") & vbNewLine & SymbolDetailsStr, NetListErrorID.UnconnectedConnector)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns each duplicate key back into "ItemID-PortName" text, joined with " , ". An entity that
    ''' cannot be resolved contributes empty text on its side of the dash.
    ''' </summary>
    Private Function GetSymbolPortName(DuplicateConnectionsCol As Collection) As String
        Dim Symbolstr As String = String.Empty
        For i As Integer = 1 To DuplicateConnectionsCol.Count
            Dim SymbolAndPort() As String = DuplicateConnectionsCol(i).ToString.Split("&")
            Dim sym As String = GetItmID(SymbolAndPort(0))
            Dim port As String = GetPortName(SymbolAndPort(1))
            If i > 1 Then
                Symbolstr = Symbolstr & " , " & sym & "-" & port
            Else
                Symbolstr = sym & "-" & port
            End If
        Next
        Return Symbolstr
    End Function
    ''' <summary>
    ''' Resolves a decimal handle value to the port block and reads its PORT_NAME attribute. Any
    ''' failure yields an empty string.
    ''' </summary>
    Private Function GetPortName(SymbloHandle As String) As String
        Dim tempTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim tempEnt As Entity = GetEntityFromHandle(SymbloHandle)
            Dim portItemcode As String = GetPortName(tempTrans, tempEnt.ObjectId)
            Return portItemcode
        Catch ex As Exception
            tempTrans.Abort()
        Finally
            tempTrans.Dispose()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Resolves a decimal handle value to the symbol and returns its item ID, or an empty string on
    ''' failure.
    ''' </summary>
    Private Function GetItmID(SymbloHandle As String) As String
        Dim tempTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim tempEnt As Entity = GetEntityFromHandle(SymbloHandle)
            Dim sym As String = oSymbolproperty.GetItemID(tempEnt.ObjectId)
            Return sym
        Catch ex As Exception
            tempTrans.Abort()
        Finally
            tempTrans.Dispose()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Checks item IDs of valid, non-"none" component symbols only. Missing IDs are counted and
    ''' reported first, so a drawing with both problems reports only the missing ones. Duplicates
    ''' are found by appending each ID to tempCol and counting matches. With IDs V1, V2, V1, the
    ''' third pass finds V1 twice and records it once. Several duplicates are joined as "A, B And C"
    ''' with the localized word. Returns True whenever nothing is thrown.
    ''' </summary>
    Private Function CheckForItemID() As Boolean
        Dim errItemCount As Integer = 0
        Dim itemY As Integer
        Dim tempCol As New Collection
        Dim duplicateItemID As New Collection
        For Each SymbolEntity As Entity In varSymbols
            If oSymbolproperty.IsValidSymbol(SymbolEntity) And oSymbolproperty.IsNoneComponentSymbol(SymbolEntity) = False Then
                Dim symItemID As String = oSymbolproperty.GetItemID(SymbolEntity.ObjectId)
                If symItemID = String.Empty Then
                    errItemCount = errItemCount + 1
                Else
                    tempCol.Add(symItemID)
                    itemY = 0
                    For i As Integer = 1 To tempCol.Count
                        If tempCol(i) = symItemID Then
                            Try
                                itemY = itemY + 1
                                If itemY > 1 Then
                                    If duplicateItemID.Contains(symItemID) = False Then
                                        duplicateItemID.Add(symItemID, symItemID)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
            End If
        Next

        If errItemCount = 1 Then
            Throw New CreateNetException(oResManager.GetString("ItemIDIsMissingInOneSymbol"), NetListErrorID.MissingItemID)

        ElseIf errItemCount > 1 Then
            Throw New CreateNetException(oResManager.GetString("ItemIDIsMissingIn") & errItemCount & " " & oResManager.GetString("Symbols"), NetListErrorID.MissingItemID)
        End If
        If duplicateItemID.Count > 0 Then
            Dim DuplicateStr As String = String.Empty
            For j As Integer = 1 To duplicateItemID.Count
                If j = 1 Then
                    DuplicateStr = duplicateItemID(j)
                ElseIf j = duplicateItemID.Count Then
                    DuplicateStr = DuplicateStr & " " & oResManager.GetString("And") & " " & duplicateItemID(j)
                Else
                    DuplicateStr = DuplicateStr & ", " & duplicateItemID(j)
                End If
            Next

            Throw New CreateNetException(oResManager.GetString("ItemID") & " " & DuplicateStr & " " & oResManager.GetString("IsUsedForMultipleSymbols"), NetListErrorID.MissingItemID)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Marks every line end that touches neither another line nor a symbol with an error dot at the
    ''' polyline's start or end point. A line free at both ends gets two dots.
    ''' </summary>
    Private Sub CheckForUnconnectedConnectionLines()
        Dim unConnConn As Integer
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            For Each oConn As HyDrawCAD_Connections.Connection In oConnections.Connections
                If oConn.isStartContsToConnection = False AndAlso oConn.isStartContsToSymbol = False Then
                    Dim oLine As Polyline = acTrans.GetObject(oConn.ObjectId, OpenMode.ForRead)
                    InsertErrorDot(oLine.StartPoint)
                End If
                If oConn.isEndContsToConnection = False AndAlso oConn.isEndContsToSymbol = False Then
                    Dim oLine As Polyline = acTrans.GetObject(oConn.ObjectId, OpenMode.ForRead)
                    InsertErrorDot(oLine.EndPoint)
                End If
            Next
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

        If unConnConn = 1 Then
            Throw New CreateNetException(oResManager.GetString("ThereIsOneUnconnectedConnectionLine"), NetListErrorID.UnconnectedConnector)
        ElseIf unConnConn > 1 Then
            Throw New CreateNetException(oResManager.GetString("ThereAre") & " " & unConnConn & " " & oResManager.GetString("UnconnectedConnectionLines"), NetListErrorID.UnconnectedConnector)
        End If

    End Sub
    ''' <summary>
    ''' Erases every error-dot block reference in model space under a document lock, then refreshes
    ''' the screen. Any error rolls back all erasures made in the pass.
    ''' </summary>
    Private Sub DeleteErrorDots()
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim acLckDoc As DocumentLock = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Try
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            For Each acObjId As Autodesk.AutoCAD.DatabaseServices.ObjectId In acBlkTblRec
                Dim acEnt As Entity = acTrans.GetObject(acObjId, OpenMode.ForRead)
                If TypeOf acEnt Is BlockReference AndAlso CType(acEnt, BlockReference).Name = "HyDrawNetListErrorDot" Then
                    acEnt = acTrans.GetObject(acObjId, OpenMode.ForWrite, False, True)
                    acEnt.Erase()
                End If
                acEnt = Nothing
            Next
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acLckDoc.Dispose()
            acTrans.Dispose()
        End Try
        oEditor.UpdateScreen()

    End Sub

    ''' <summary>
    ''' Any component group containing "Insert", compared case-sensitively, counts, so groups other
    ''' than SlipinCartridgeInsert qualify too.
    ''' </summary>
    Private Function IsSlipInInsertSymbol(ByVal ComponentTypeGroup As String) As Boolean
        If ComponentTypeGroup = "SlipinCartridgeInsert" Or ComponentTypeGroup.Contains("Insert") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Any component group containing "Cover", compared case-sensitively, counts, so groups other
    ''' than SlipinCartridgeCover qualify too.
    ''' </summary>
    Private Function IsSlipInCoverSymbol(ByVal ComponentTypeGroup As String) As Boolean
        If ComponentTypeGroup = "SlipinCartridgeCover" Or ComponentTypeGroup.Contains("Cover") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Must run after StoreBoundingBoxdata, because it only filters SymbolBoundingBoxColl. It
    ''' recreates the slip-in subset on each call.
    ''' </summary>
    Private Sub PopulateSlipinAlignBoxData()
        SpliInCartridgeBoundingBoxData = New Collection
        For Each SlipInData As AlignmentBoxData In SymbolBoundingBoxColl
            If IsSlipInInsertSymbol(SlipInData.ComponentGroup) Or IsSlipInCoverSymbol(SlipInData.ComponentGroup) Then
                SpliInCartridgeBoundingBoxData.Add(SlipInData)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Stores a box for every valid symbol except ports, envelopes and connectors. Those excluded
    ''' shapes therefore never excuse a free port in IsPointOnShapeBoundingBox.
    ''' </summary>
    Private Sub StoreBoundingBoxdata()
        Dim SymbolEnt As Entity
        For Each SymbolEnt In varSymbols
            If oSymbolproperty.IsValidSymbol(SymbolEnt) Then
                If oSymbolproperty.IsPortSymbol(SymbolEnt) = False And oSymbolproperty.IsEnvelope(SymbolEnt) = False And oSymbolproperty.IsHyDrawConnector(SymbolEnt) = False Then
                    AddAligmentBoxData(SymbolEnt)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' World-space extents of one symbol, plus the identifying data needed to pair slip-in parts.
    ''' ShapeHandle holds Handle.ToString, the same form NetElement.ComponentHandle uses, so the two
    ''' compare directly.
    ''' </summary>
    Private Structure AlignmentBoxData
        Dim XMax As Double
        Dim YMax As Double
        Dim XMin As Double
        Dim YMin As Double
        Dim ShapeHandle As String
        Dim ComponentType As String
        Dim ComponentGroup As String
        Dim ItemID As String
    End Structure
    ''' <summary>
    ''' Fills one AlignmentBoxData from the reference's best-fit geometry extents, which are
    ''' axis-aligned in world coordinates whatever the insertion rotation. A blank component group
    ''' falls back to the component type.
    ''' </summary>
    Private Sub AddAligmentBoxData(ByVal oEntity As BlockReference)
        Dim AlignBox As AlignmentBoxData
        Dim TotalDeltaX, TotalDeltaY As Double
        Dim Angle As Double
        Angle = oEntity.Rotation
        If Angle <> 0 Then
            Angle = Math.PI / Angle
        End If
        Dim ext As Autodesk.AutoCAD.DatabaseServices.Extents3d

        ext = oEntity.GeometryExtentsBestFit
        Dim Pt1, Pt2 As Geometry.Point3d

        Pt1 = ext.MaxPoint
        Pt2 = ext.MinPoint

        TotalDeltaX = Pt1.X - Pt2.X
        TotalDeltaY = Pt1.Y - Pt2.Y
        AlignBox = Nothing
        AlignBox.XMax = Pt1.X
        AlignBox.XMin = Pt2.X
        AlignBox.YMax = Pt1.Y
        AlignBox.YMin = Pt2.Y
        AlignBox.ShapeHandle = oEntity.ObjectId.Handle.ToString()
        AlignBox.ItemID = oSymbolproperty.GetItemID(oEntity.ObjectId)
        AlignBox.ComponentType = oSymbolproperty.GetComponentType(oEntity)
        AlignBox.ComponentGroup = oSymbolproperty.GetComponentTypeGroup(oEntity)
        If AlignBox.ComponentGroup = String.Empty Then
            AlignBox.ComponentGroup = AlignBox.ComponentType
        End If
        SymbolBoundingBoxColl.Add(AlignBox)
        AlignBox = Nothing
    End Sub
    ''' <summary>
    ''' Gives every slip-in element in every net the combined insert-and-cover display ID.
    ''' SpliInCartridgeBoundingBoxData must be filled first.
    ''' </summary>
    Private Sub ProcessForSlipInCartridgeCoverAndInsert()
        Dim net As NetList
        Dim LastIndex As Integer = mvarNetLists.Count - 1
        For i As Integer = 0 To LastIndex
            net = mvarNetLists(i)
            For Each NetElt As NetElement In net
                If NetElt.IsSlipInCartridgeSymbol Then
                    SetSlipinCartridgeDisplayName(NetElt, SpliInCartridgeBoundingBoxData)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Finds the element's own box by handle, then the first other slip-in box whose outline
    ''' crosses it. The combined ID always puts the insert first: insert C1 over cover K1 gives
    ''' "C1&amp;K1" for both elements. With no crossing box, the display ID stays as it was.
    ''' </summary>
    Private Sub SetSlipinCartridgeDisplayName(ByRef NetElt As NetElement, SpliInCartridgeBoundingBoxData As Collection)
        Dim InSlipBoxData As New AlignmentBoxData
        For Each SlipInBoundBoxItem As AlignmentBoxData In SpliInCartridgeBoundingBoxData
            Dim CurrentBox As AlignmentBoxData = SlipInBoundBoxItem
            If CurrentBox.ShapeHandle = NetElt.ComponentHandle Then

                InSlipBoxData = CurrentBox
                Exit For
            End If
        Next
        Dim dispName As String = NetElt.DisplayID
        For Each SlipInBoundBoxItem As AlignmentBoxData In SpliInCartridgeBoundingBoxData
            Dim CurrentBox As AlignmentBoxData = SlipInBoundBoxItem
            If CurrentBox.ShapeHandle = NetElt.ComponentHandle Then
                Continue For
            End If
            If AlignmentBoxOvelaps(InSlipBoxData, CurrentBox) Then
                If IsSlipInInsertSymbol(InSlipBoxData.ComponentGroup) Then
                    dispName = InSlipBoxData.ItemID & "&" & CurrentBox.ItemID

                    Exit For
                ElseIf IsSlipInCoverSymbol(InSlipBoxData.ComponentGroup) Then
                    dispName = CurrentBox.ItemID & "&" & InSlipBoxData.ItemID

                    Exit For
                Else
                    Exit For
                End If
            End If
        Next
        NetElt.DisplayID = dispName
    End Sub
    ''' <summary>
    ''' Builds two closed rectangles and asks AutoCAD for their edge intersections. Boxes therefore
    ''' count as overlapping only when their outlines cross or touch; a box wholly inside the other
    ''' yields no points and returns False.
    ''' </summary>
    Private Function AlignmentBoxOvelaps(AlBoxData1 As AlignmentBoxData, AlBoxData2 As AlignmentBoxData) As Boolean
        Dim bOverlaps As Boolean = False
        Dim ptColl As Geometry.Point3dCollection
        Dim Polylin1, Polyline2 As Polyline

        Polylin1 = New Polyline()
        Polylin1.AddVertexAt(0, New Point2d(AlBoxData1.XMin, AlBoxData1.YMin), 0, 0, 0)
        Polylin1.AddVertexAt(1, New Point2d(AlBoxData1.XMax, AlBoxData1.YMin), 0, 0, 0)
        Polylin1.AddVertexAt(2, New Point2d(AlBoxData1.XMax, AlBoxData1.YMax), 0, 0, 0)
        Polylin1.AddVertexAt(3, New Point2d(AlBoxData1.XMin, AlBoxData1.YMax), 0, 0, 0)
        Polylin1.Closed = True

        Polyline2 = New Polyline()
        Polyline2.AddVertexAt(0, New Point2d(AlBoxData2.XMin, AlBoxData2.YMin), 0, 0, 0)
        Polyline2.AddVertexAt(1, New Point2d(AlBoxData2.XMax, AlBoxData2.YMin), 0, 0, 0)
        Polyline2.AddVertexAt(2, New Point2d(AlBoxData2.XMax, AlBoxData2.YMax), 0, 0, 0)
        Polyline2.AddVertexAt(3, New Point2d(AlBoxData2.XMin, AlBoxData2.YMax), 0, 0, 0)
        Polyline2.Closed = True
        ptColl = New Geometry.Point3dCollection
        Dim ps As IntPtr
        Polylin1.IntersectWith(Polyline2, Intersect.OnBothOperands, ptColl, ps, ps)
        Polylin1.Dispose()
        Polyline2.Dispose()

        If ptColl.Count > 0 Then
            bOverlaps = True
        End If

        Return bOverlaps
    End Function


    ''' <summary>
    ''' Returns True when the symbol's stored port XML has an entry for NetName whose PortName
    ''' matches the PORT_NAME attribute of the given port block, ignoring case. Unparsable XML or no
    ''' match returns False.
    ''' </summary>
    Private Function GetEntityNetName(acTrans As Transaction, oEntityid As ObjectId, NetName As String, oPortid As ObjectId) As Boolean
        Dim oEnt As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(oEntityid, OpenMode.ForRead)

        Dim NetInfoXml As String = ReadNetInfoData(oEnt)
        Dim NetStr As String = String.Empty

        If Not NetInfoXml = String.Empty Then
            Dim myXmlDoc As Xml.XmlDocument = New System.Xml.XmlDocument()
            Try
                myXmlDoc.LoadXml(NetInfoXml)
            Catch ex As Exception
                Return False
            End Try

            If myXmlDoc.ChildNodes.Count > 0 Then
                For Each oNode As Xml.XmlNode In myXmlDoc.ChildNodes.Item(0).ChildNodes
                    Dim oNetElem As NetElement = New NetElement
                    NetStr = oNode.Attributes.GetNamedItem("NetName").InnerText
                    If NetName = NetStr Then
                        Dim PortBlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = acTrans.GetObject(oPortid, OpenMode.ForRead)
                        Dim atc As AttributeCollection = PortBlkRef.AttributeCollection
                        Dim PortCol As New Collection
                        For Each pid As ObjectId In atc
                            Dim attRef As AttributeReference = acTrans.GetObject(pid, OpenMode.ForRead)
                            If attRef.Tag.ToUpper = "PORT_NAME" Then
                                If attRef.TextString.ToUpper = oNode.Attributes.GetNamedItem("PortName").InnerText.ToUpper Then
                                    Return True
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
        Return False

    End Function


    ''' <summary>
    ''' Returns the data stored on the entity under AppName, which for a connection polyline is its
    ''' saved net name, or an empty string when nothing is stored.
    ''' </summary>
    Private Function GetConnectorNetName(acTrans As Transaction, oConnid As ObjectId) As String
        Dim oEnt As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(oConnid, OpenMode.ForRead)
        Dim ConnNetStr As String = ReadNetInfoData(oEnt)
        oEnt.Dispose()
        Return ConnNetStr
    End Function
    ''' <summary>
    ''' Each line not yet visited seeds a new net. count is raised first, so the first seed builds
    ''' NET-1. For lines A-B joined and C alone, A builds NET-1 holding A and B, B is then skipped,
    ''' and C builds NET-2.
    ''' </summary>
    Private Sub ScanConnectorAndAssignNet()

        For Each oConnline As HyDrawCAD_Connections.Connection In oConnections.Connections
            If oProcessedConn.Contains(oConnline.ObjectId.Handle.Value) = False Then
                count = count + 1
                ScanConnector(oConnline)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Depth-first flood of one net. The line is marked visited first, so loops stop. It then
    ''' follows lines attached at its start and end, symbols at its ends through AddNet, and tap
    ''' lines in its To and From lists. The line itself is added as a connector element after its
    ''' neighbours. Each call opens its own transaction, nested inside the caller's.
    ''' </summary>
    Private Sub ScanConnector(oConn As Connection)
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try

            If Not oProcessedConn.Contains(oConn.ObjectId.Handle.Value) Then
                oProcessedConn.Add(oConn.ObjectId, oConn.ObjectId.Handle.Value)
            Else
                Return
            End If
            Dim oNetName As String = GetConnectorNetName(acTrans, oConn.ObjectId)
            Dim OID As ObjectId
            Dim FromConnColl As ObjectIdCollection
            If oConn.isStartContsToConnection Then
                OID = oConn.StartConnectedToConnectionID
                ScanConnector(oConnections(OID))

            ElseIf oConn.isStartContsToSymbol Then
                AddNet(acTrans, oConn, True)
            End If

            If oConn.isEndContsToConnection Then
                OID = oConn.EndConnectedToConnectionID
                ScanConnector(oConnections(OID))

            ElseIf oConn.isEndContsToSymbol Then
                AddNet(acTrans, oConn, False)

            End If

            Dim toConnColl As ObjectIdCollection = oConn.ToConnectsId
            FromConnColl = oConn.FromConnectsId

            If toConnColl.Count > 0 Then
                For j As Integer = 0 To toConnColl.Count - 1
                    ScanConnector(oConnections(toConnColl(j)))

                Next
            End If
            If FromConnColl.Count > 0 Then
                For j As Integer = 0 To FromConnColl.Count - 1
                    ScanConnector(oConnections(FromConnColl(j)))
                Next
            End If

            Dim oNet As NetElement = New NetElement
            oNet.ItemID = ""
            oNet.PortID = 0
            oNet.PortName = ""
            oNet.PortInternalName = ""
            oNet.ObjectID = oConn.ObjectId
            oNet.ComponentHandle = oConn.ObjectId.Handle.ToString
            oNet.IsConnectorElement = True

            ' The net is created on first need with the line's stored name as old name. Later
            ' lines fill OldName only while it is still empty, so the first non-empty stored name
            ' wins.
            If mvarNetLists("NET-" & count) IsNot Nothing Then
                mvarNetLists("NET-" & count).AddElement(oNet)
                If mvarNetLists("NET-" & count).OldName = String.Empty Then
                    mvarNetLists("NET-" & count).OldName = oNetName
                End If
            Else
                Dim oNets As NetList
                oNets = mvarNetLists.AddNewNet("NET-" & count, oNetName)
                oNets.AddElement(oNet)
            End If
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Drops an error-dot block at a world point. The block definition is read once from
    ''' ErrorDot.dwg in the application directory and renamed HyDrawNetListErrorDot; later calls
    ''' reuse it. If the file is absent, only a message is printed. In imperial drawings the dot is
    ''' scaled by 1/25.4, rounded to 0.039370. Every dot is tagged with xdata.
    ''' </summary>
    Public Sub InsertErrorDot(oPoint As Point3d)
        Dim acLckDoc As DocumentLock
        Dim dotname As String = "HyDrawNetListErrorDot"
        Dim oUtility As New HyDrawCAD2020_Utility.CUtility

        Dim SymPath As String = My.Application.Info.DirectoryPath & "\ErrorDot.dwg"
        Dim DotScale As Double
        If Not IO.File.Exists(SymPath) Then
            acDoc.Editor.WriteMessage(oResManager.GetString("ErrorFlagDrawingNotExist") & vbLf)
            Return
        End If

        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.
            TransactionManager.StartTransaction
        acLckDoc = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Dim Settings As Settings
        Settings = oUtility.ReadData(acDoc)
        If Settings.DrawingUnit = Settings.EnumUnitType.Imperial Then
            DotScale = Math.Round(1 / 25.4, 6)
        Else
            DotScale = 1
        End If
        Try
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim objId As ObjectId
            If acBlkTbl.Has(dotname) Then
                Dim btr As BlockTableRecord = acTrans.GetObject(acBlkTbl.Item(dotname), OpenMode.ForRead)
                objId = btr.Id
            Else
                Dim db As Database
                db = New Database(False, True)
                db.ReadDwgFile(SymPath, IO.FileShare.Read, True, "")
                ' Insert copies the file's contents into a new block definition in this drawing,
                ' which is then renamed so the Has check finds it on the next call.
                objId = acDoc.Database.Insert(String.Empty, db, True)
                db.Dispose()

                Dim btr As BlockTableRecord = acTrans.GetObject(objId, OpenMode.ForWrite)
                btr.Name = dotname
                btr.Dispose()
            End If

            Dim acBlkRef As BlockReference = New BlockReference(oPoint, objId)
            acBlkRef.ScaleFactors = New Scale3d(DotScale)
            acBlkTblRec.AppendEntity(acBlkRef)
            acTrans.AddNewlyCreatedDBObject(acBlkRef, True)
            AddXdataToErrorDot(acTrans, acBlkRef)

            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acLckDoc.Dispose()
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Same as the point overload, but the dot goes on a port. The port's block-local position is
    ''' taken to world space through the symbol's BlockTransform, and the dot copies the symbol's
    ''' scale factors instead of using the unit setting.
    ''' </summary>
    Public Sub InsertErrorDot(ByVal SymbolObjID As ObjectId, ByVal PortBlockObjID As ObjectId)
        Dim acLckDoc As DocumentLock
        Dim dotname As String = "HyDrawNetListErrorDot"

        Dim oUtility As New HyDrawCAD2020_Utility.CUtility

        Dim SymPath As String = My.Application.Info.DirectoryPath & "\ErrorDot.dwg"
        If Not IO.File.Exists(SymPath) Then
            acDoc.Editor.WriteMessage(oResManager.GetString("ErrorFlagDrawingNotExist") + ControlChars.Lf)
            Return
        End If
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.
            TransactionManager.StartTransaction
        acLckDoc = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Try
            Dim acBlkTbl As BlockTable =
                acTrans.GetObject(acDoc.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord =
                 acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                    OpenMode.ForWrite)

            Dim objId As ObjectId
            If acBlkTbl.Has(dotname) Then
                Dim btr As BlockTableRecord = acTrans.GetObject(acBlkTbl.Item(dotname), OpenMode.ForRead)
                objId = btr.Id
            Else
                Dim db As Database
                db = New Database(False, True)
                db.ReadDwgFile(SymPath, IO.FileShare.Read, True, "")
                objId = acDoc.Database.Insert(String.Empty, db, True)
                db.Dispose()

                Dim btr As BlockTableRecord = acTrans.GetObject(objId, OpenMode.ForWrite)
                btr.Name = dotname
                btr.Dispose()
            End If
            Dim SymBlkRef As BlockReference = acTrans.GetObject(SymbolObjID, OpenMode.ForWrite)
            Dim portBlkref As BlockReference = acTrans.GetObject(PortBlockObjID, OpenMode.ForRead)
            Dim ptnew As Geometry.Point3d = portBlkref.Position.TransformBy(SymBlkRef.BlockTransform)

            Dim acBlkRef As BlockReference = New BlockReference(ptnew, objId)
            acBlkRef.ScaleFactors = SymBlkRef.ScaleFactors
            acBlkTblRec.AppendEntity(acBlkRef)
            acTrans.AddNewlyCreatedDBObject(acBlkRef, True)
            AddXdataToErrorDot(acTrans, acBlkRef)
            acTrans.Commit()
        Catch
            acTrans.Abort()
        Finally
            acLckDoc.Dispose()
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Registers the HyDrawNetListErrorDot application if needed and tags the dot with a string
    ''' equal to that name; group 1001 is the registered-application code. Errors are swallowed, so
    ''' the dot stays even without its tag.
    ''' </summary>
    Private Sub AddXdataToErrorDot(acTrans As Transaction, ErrorDotBlkRef As BlockReference)
        Try
            Dim oRegAppTable As RegAppTable = acTrans.GetObject(acDoc.Database.RegAppTableId, OpenMode.ForWrite)
            If oRegAppTable.Has("HyDrawNetListErrorDot") = False Then
                Dim oRegTableRecord As New RegAppTableRecord
                oRegTableRecord.Name = "HyDrawNetListErrorDot"
                oRegAppTable.Add(oRegTableRecord)
                acTrans.AddNewlyCreatedDBObject(oRegTableRecord, True)
            End If
            Dim xDatabuffer As New ResultBuffer()
            xDatabuffer.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "HyDrawNetListErrorDot"))
            xDatabuffer.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "HyDrawNetListErrorDot"))
            ErrorDotBlkRef.XData = xDatabuffer
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds the symbol port at one end of a line to the current NET-count net. Symbols with a blank
    ''' item ID are skipped. The element records the port handle value, PORT_NAME text and internal
    ''' name, and an identical symbol port already in the net is not added twice.
    ''' </summary>
    Private Sub AddNet(actrans As Transaction, oConn As HyDrawCAD_Connections.Connection, IsStartConnToSymbol As Boolean)
        Dim sSymID As String
        Dim SymObjID As ObjectId
        Dim portID As ObjectId
        If IsStartConnToSymbol Then
            SymObjID = oConn.StartConnectedToSymbolID
            portID = oConn.StartConnectedToPortID
        Else
            SymObjID = oConn.EndConnectedToSymbolID
            portID = oConn.EndConnectedToPortID
        End If
        sSymID = oSymbolproperty.GetItemID(SymObjID)
        If sSymID.Trim = "" Then
            Return
        End If
        Dim pName As String = GetPortName(actrans, portID)
        Dim pInternalName As String = GetPortInternalName(actrans, SymObjID, portID)
        Dim oNetName As String = GetConnectorNetName(actrans, oConn.ObjectId)

        Dim oNet As NetElement = New NetElement
        oNet.ItemID = sSymID
        oNet.PortID = portID.Handle.Value
        oNet.PortName = pName
        oNet.PortInternalName = pInternalName
        oNet.ObjectID = SymObjID
        oNet.ComponentHandle = SymObjID.Handle.ToString
        oNet.ComponentType = oSymbolproperty.GetComponentType(actrans, SymObjID)
        oNet.ComponentTypeGroup = oSymbolproperty.GetComponentTypeGroup(actrans, SymObjID)

        If oNet.ComponentTypeGroup = String.Empty Then
            oNet.ComponentTypeGroup = oNet.ComponentType
        End If
        ' Same OldName rule as ScanConnector: only the first non-empty value sticks. When the line
        ' has no stored name, the name saved on the symbol for that port name is used instead.
        If mvarNetLists("NET-" & count) IsNot Nothing Then
            If Not isItemExistInNet(mvarNetLists("NET-" & count), oNet) Then
                mvarNetLists("NET-" & count).AddElement(oNet)
                If mvarNetLists("NET-" & count).OldName = String.Empty Then
                    If oNetName = String.Empty Then
                        oNetName = GetPortNetNameFromShape(actrans, SymObjID, pName)
                    End If
                    mvarNetLists("NET-" & count).OldName = oNetName
                End If
            End If
        Else
            If oNetName = String.Empty Then
                oNetName = GetPortNetNameFromShape(actrans, SymObjID, pName)
            End If
            Dim oNets As NetList
            oNets = mvarNetLists.AddNewNet("NET-" & count, oNetName)
            oNets.AddElement(oNet)
        End If
    End Sub
    ''' <summary>
    ''' Returns the trimmed text of the first attribute tagged exactly PORT_NAME, or an empty
    ''' string.
    ''' </summary>
    Private Function GetPortName(oAttCol As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, acTrans As Transaction) As String
        Dim attref As AttributeReference
        For Each AttrefId As ObjectId In oAttCol
            attref = acTrans.GetObject(AttrefId, OpenMode.ForRead)
            If attref.Tag = "PORT_NAME" Then
                GetPortName = attref.TextString.Trim
                Exit Function
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the current nets onto the drawing under AppName. Every selected symbol gets its port
    ''' XML as binary xdata, replacing its earlier data even when none of its ports is in a net,
    ''' which leaves an empty NetInfo element. Every connection line that appears as a connector
    ''' element gets its net's name. Requires acDoc, varSymbols, mvarNetLists and oConnections from
    ''' an earlier build or read.
    ''' </summary>
    Public Sub SaveNetInfoInDrawing()
        Dim acTrans As Transaction
        Dim acLckDoc As DocumentLock
        Dim i As Integer

        acTrans = acDoc.Database.TransactionManager.StartTransaction
        acLckDoc = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Try
            For i = 1 To varSymbols.Count
                Dim oBlockRef As BlockReference = acTrans.GetObject(CType(varSymbols(i), BlockReference).ObjectId, OpenMode.ForRead)

                Dim sXMLStr As String = SaveNetInfoInSymbol(oBlockRef)
                Dim oResultBuffer As ResultBuffer = GetBufferFromString(sXMLStr, AppName)

                AddXDataApp(AppName)
                oBlockRef.UpgradeOpen

                ' Setting XData with a buffer headed by AppName replaces only this application's
                ' data on the symbol.
                oBlockRef.XData = oResultBuffer

            Next
            For Each oNets As NetList In mvarNetLists
                For Each oNet As NetElement In oNets
                    For Each oConnection As Connection In oConnections.Connections
                        Dim obline As Polyline
                        obline = acTrans.GetObject(oConnection.ObjectId, OpenMode.ForRead)
                        If obline.ObjectId.Handle.ToString = oNet.ComponentHandle Then
                            ' The name goes in as a 1000 (ASCII string) group, which
                            ' ReadNetInfoData returns for polylines.
                            Dim oResultBuffer As New ResultBuffer
                            oResultBuffer.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppName))
                            oResultBuffer.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, oNets.NetName))

                            AddXDataApp(AppName)

                            obline.UpgradeOpen
                            obline.XData = oResultBuffer

                            ' A net element matches at most one line, so once it is written the
                            ' remaining lines are skipped for this element.
                            GoTo continueOnNextNode_

                        End If
                    Next
continueOnNextNode_:
                Next
            Next

            acTrans.Commit()

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
            acLckDoc.Dispose()
        End Try
    End Sub
#End Region


#Region "Net Information"

    ''' <summary>
    ''' Rebuilds the ASCII string split by GetBufferFromString by appending every binary-chunk value
    ''' in order, ignoring other groups such as the application name. Chunks of 127 and 46 bytes
    ''' give a 173-byte array. A null buffer, or one with no chunks, gives an empty string.
    ''' </summary>
    Private Function GetStrFromBuffer(myResBuffer As ResultBuffer) As String
        If myResBuffer Is Nothing Then
            Return String.Empty
        End If

        Dim Length As Integer
        Dim StartingIndex As Integer = 1

        Dim mybytes As Byte()
        Dim thesebytes As Byte()
        Dim retStr As String = String.Empty

        Dim tpv As TypedValue
        For Each tpv In myResBuffer
            Try
                If tpv.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                    thesebytes = CType(tpv.Value, Byte())

                    If (StartingIndex = 1) Then
                        Length = 0
                        StartingIndex = 2
                    Else
                        Length = mybytes.Length
                        StartingIndex = StartingIndex + 1
                    End If
                    Dim UpperBound As Integer = Length + thesebytes.Length - 1

                    ' Length is the old array size, so after growing the array the new chunk is
                    ' copied right after the bytes already gathered.
                    ReDim Preserve mybytes(UpperBound)
                    thesebytes.CopyTo(mybytes, Length)

                End If
            Catch ex As Exception
                Continue For
            End Try
        Next

        If Not IsNothing(mybytes) Then
            retStr = ByteArrayToStr(mybytes)
        End If

        Return retStr

    End Function


    ''' <summary>
    ''' Encodes the string as ASCII, where characters outside ASCII become "?", and splits it into
    ''' binary chunks of at most 127 bytes after the application-name group. For 300 bytes the loop
    ''' runs for i = 0 to 2, because 299 / 127 = 2.35 converts to 2, giving chunks of 127, 127 and
    ''' 46 bytes. An empty string yields the name group alone.
    ''' </summary>
    Private Function GetBufferFromString(Str As String, AppName As String) As ResultBuffer

        Dim oResBuf As New ResultBuffer()
        oResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppName))

        'Add entire string as a binary chunk between apps XData groups
        Dim enc As New System.Text.ASCIIEncoding()
        Dim bytes As Byte()
        Dim currentIndex As Integer = 0
        Dim chunk As Byte() = New Byte(126) {}

        bytes = enc.GetBytes(Str)

        ' The Double bound is rounded when converted, so one extra pass can occur; the
        ' currentIndex < bytes.Length test makes that pass add nothing.
        For i As Integer = 0 To (bytes.Length - 1) / 127
            ' A full 127-byte chunk is taken only while more than 127 bytes remain. The tail of 1
            ' to 127 bytes goes into a chunk sized to fit.
            If (currentIndex < bytes.Length - 127) Then
                Array.Copy(bytes, currentIndex, chunk, 0, 127)
                oResBuf.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, chunk))
                currentIndex = currentIndex + 127
            ElseIf currentIndex < bytes.Length Then
                Dim RemainingBytes As Integer = CInt((bytes.Length - currentIndex))
                chunk = New Byte(RemainingBytes - 1) {}
                Array.Copy(bytes, currentIndex, chunk, 0, RemainingBytes)
                oResBuf.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, chunk))
                currentIndex = currentIndex + 127
            End If
        Next i
        Return oResBuf
    End Function

    ''' <summary>
    ''' Builds the NetInfo XML for one symbol: one port element per net element whose handle and
    ''' item ID match it, carrying port ID, names, net name, pressure and unit. ReadNetinfoInShape,
    ''' GetPortNetNameFromShape, GetEntityNetName and CheckforUnconnectedNet parse this format back.
    ''' </summary>
    Private Function SaveNetInfoInSymbol(oBlockRef As BlockReference) As String
        Dim retStr As String = "<NetInfo>"

        For Each oNets As NetList In mvarNetLists
            For Each oNet As NetElement In oNets
                If oNet.ComponentHandle = oBlockRef.ObjectId.Handle.ToString And
                    oNet.ItemID = oSymbolproperty.GetItemID(oBlockRef.ObjectId) Then
                    retStr = retStr & "<port"
                    retStr = retStr & " ID = " & Chr(34) & oNet.PortID & Chr(34)
                    retStr = retStr & " PortName = " & Chr(34) & System.Security.SecurityElement.Escape(oNet.PortName) & Chr(34)
                    retStr = retStr & " PortInternalName = " & Chr(34) & System.Security.SecurityElement.Escape(oNet.PortInternalName) & Chr(34)
                    retStr = retStr & " NetName = " & Chr(34) & System.Security.SecurityElement.Escape(oNets.NetName) & Chr(34)
                    retStr = retStr & " NetPressure = " & Chr(34) & oNets.NetPressure & Chr(34)
                    retStr = retStr & " NetUnit = " & Chr(34) & oNets.NetUnit & Chr(34)
                    retStr = retStr & "/>"
                End If
            Next
        Next
        retStr = retStr & "</NetInfo>"

        Return retStr

    End Function

    ''' <summary>
    ''' Treats a symbol element as already present when a non-connector element has the same
    ''' ShapeName, PortID and ItemID.
    ''' </summary>
    Private Function isItemExistInNet(Net As NetList, Element As NetElement) As Boolean
        For i As Integer = 0 To Net.ElementCount - 1
            Dim oNetElem As NetElement = Net(i)
            If oNetElem.IsConnectorElement = False And (oNetElem.ShapeName = Element.ShapeName) And
                oNetElem.PortID = Element.PortID And oNetElem.ItemID = Element.ItemID Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Returns the first selected symbol with the given item ID, or Nothing.
    ''' </summary>
    Private Function GetBlockRefFromItemID(ItemID As String) As BlockReference
        For Each oBlk As BlockReference In varSymbols
            Dim sym As String = oSymbolproperty.GetItemID(oBlk.ObjectId)
            If ItemID = sym Then
                Return oBlk
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Registers AppName in the RegAppTable when absent, in its own transaction under a document
    ''' lock. AutoCAD stores xdata only for registered application names.
    ''' </summary>
    Private Sub AddXDataApp(AppName As String)

        Dim acLckDoc As DocumentLock =
            acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Dim acTransId As Transaction = acDoc.TransactionManager.StartTransaction
        Try
            Dim acRgaTbl As RegAppTable
            'check if oAppName is in regapp table
            acRgaTbl = acDoc.Database.RegAppTableId.GetObject(OpenMode.ForWrite)
            If acRgaTbl.Has(AppName) = False Then
                Dim acRgaTblRcd As RegAppTableRecord = New RegAppTableRecord()
                acRgaTblRcd.Name = AppName
                acRgaTbl.Add(acRgaTblRcd)
                acTransId.AddNewlyCreatedDBObject(acRgaTblRcd, True)
            End If
            acTransId.Commit()
        Catch ex As Exception
            acTransId.Abort()
        Finally
            acTransId.Dispose()
            acLckDoc.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Extracts byte Num of a 24-bit colour, with 1 as the lowest. For 1193046 (hex 123456) and Num
    ''' 2, 1193046 \ 256 = 4660, and 4660 And 255 = 52 (hex 34). Values of 16777216 and above are
    ''' first reduced by 16777216 per recursive step.
    ''' </summary>
    Private Function GetRGB(ByRef RGBVal As Integer, ByRef Num As Short) As Integer
        If Num > 0 And Num < 4 And RGBVal > -1 And RGBVal < 16777216 Then
            GetRGB = CInt(RGBVal \ (256 ^ (Num - 1)) And 255)
        Else
            GetRGB = GetRGB(RGBVal - 16777216, Num)
        End If
    End Function

#End Region


#Region "Reading Drawing Information"


    ''' <summary>
    ''' Prepares the reading path. It creates the symbol property reader, gathers the selected
    ''' symbols, and stores their boxes and slip-in subset, the same state CreateNetList builds
    ''' before scanning.
    ''' </summary>
    Public Sub ReadDrawing(objectIdColl As ObjectIdCollection)
        oSymbolproperty = New SymbolProperty(acDoc)
        PopulateShapes(objectIdColl)


        SymbolBoundingBoxColl = New Collection
        StoreBoundingBoxdata()

        PopulateSlipinAlignBoxData()

    End Sub
    Private Sub PopulateShapes(objectIdColl As ObjectIdCollection)
        '-------------------------------------------------------------
        ' Description: Populates varSymbols with  components existing 
        ' in the drawing and selected for net list.
        'Inputs:
        '   objectIdColl-- Selected components to be included in drawing info
        '   varSymbols -- Collection of pointers to components 
        '-------------------------------------------------------------
        varSymbols = New Collection

        Dim oSymbolEntity As Entity
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction

        Try
            For Each oObjid As ObjectId In objectIdColl
                ' Both flags are tested, so objects erased directly or through an erased owner are
                ' skipped.
                If oObjid.IsErased = False And oObjid.IsEffectivelyErased = False Then
                    oSymbolEntity = acTrans.GetObject(oObjid, OpenMode.ForRead)
                    If TypeOf oSymbolEntity Is BlockReference Then
                        If oSymbolproperty.IsHyDrawJumpingReference(oSymbolEntity) = False Then
                            varSymbols.Add(oSymbolEntity)
                        End If
                    End If

                End If
            Next
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Fills mvarNetLists from saved data: symbols first, so their nets exist, then every
    ''' connection line. A line whose neighbours or end ports disagree with its stored name flags
    ''' that net. That check runs before the line adds its own element, so only a net already
    ''' created by a symbol or an earlier line can be flagged. Lines with a stored name become
    ''' connector elements, creating the net if needed.
    ''' </summary>
    Private Sub ReadNetInfoFromDrawing()
        Dim acTrans As Transaction

        Dim oSymbolEntity As Autodesk.AutoCAD.DatabaseServices.Entity
        For Each oSymbolEntity In varSymbols
            ReadNetinfoInShape(oSymbolEntity)
        Next

        Dim sNetName As String
        Dim o As Autodesk.AutoCAD.DatabaseServices.Polyline
        acTrans = acDoc.TransactionManager.StartTransaction
        Try
            For Each oConn As HyDrawCAD_Connections.Connection In oConnections.Connections
                o = acTrans.GetObject(oConn.ObjectId, OpenMode.ForRead)
                sNetName = ReadNetInfoData(o)
                If IsConnectedItemsInSameNet(o) = False Then
                    If mvarNetLists.Item(sNetName) IsNot Nothing Then
                        mvarNetLists.Item(sNetName).ErrorInNet = True
                    End If

                End If
                If Not sNetName = "" Then
                    Dim onet As NetElement = New NetElement
                    onet.ItemID = ""
                    onet.PortID = 0
                    onet.PortName = ""
                    onet.PortInternalName = ""
                    onet.ObjectID = o.ObjectId

                    onet.ComponentHandle = o.ObjectId.Handle.ToString
                    onet.IsConnectorElement = True
                    If mvarNetLists.Item(sNetName) IsNot Nothing Then
                        mvarNetLists.Item(sNetName).AddElement(onet)
                    Else
                        mvarNetLists.AddNewNet(sNetName, sNetName).AddElement(onet)
                    End If
                End If
            Next

            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Checks that a line's stored name agrees with its surroundings; no stored name means False.
    ''' For a line with no tap links, each end symbol must hold that net name for the attached port.
    ''' Every To and From line must store exactly the same name. An exception leaves the answer
    ''' True.
    ''' </summary>
    Private Function IsConnectedItemsInSameNet(oLine As Polyline) As Boolean
        Dim BNetName As String = ReadNetInfoData(oLine)
        If BNetName = String.Empty Then
            Return False
        End If
        Dim ToNetName As String = String.Empty
        Dim acTrans As Transaction
        acTrans = acDoc.Database.TransactionManager.StartTransaction
        Dim oConnline As Connection
        Try
            oConnline = oConnections.Item(oLine.ObjectId)
            Dim ToConnColl As ObjectIdCollection = oConnline.ToConnectsId
            Dim FromConnColl As ObjectIdCollection = oConnline.FromConnectsId
            ' Symbol ends are checked only for a line without taps. For a tapped line, only the
            ' neighbours' names are compared.
            If FromConnColl.Count = 0 And ToConnColl.Count = 0 Then
                If oConnline.StartConnectedToSymbolID.IsNull = False Then
                    If GetEntityNetName(acTrans, oConnline.StartConnectedToSymbolID, BNetName, oConnline.StartConnectedToPortID) = False Then
                        Return False
                    End If
                End If
                If oConnline.EndConnectedToSymbolID.IsNull = False Then
                    If GetEntityNetName(acTrans, oConnline.EndConnectedToSymbolID, BNetName, oConnline.EndConnectedToPortID) = False Then

                        Return False
                    End If
                End If
            End If
            For Each toid As ObjectId In ToConnColl
                ToNetName = GetConnectorNetName(acTrans, oConnections(toid).ObjectId)
                If Not ToNetName = BNetName Then
                    Return False
                End If
            Next
            For Each fromid As ObjectId In FromConnColl
                ToNetName = GetConnectorNetName(acTrans, oConnections(fromid).ObjectId)
                If Not ToNetName = BNetName Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Looks up, in the nets already built, the net holding a given port of a symbol. PortID is
    ''' parsed as a number, and shape name and handle must both match. Returns an empty string when
    ''' none does.
    ''' </summary>
    Private Function GetSymbolPortNetNameFromPopulatedNetLists(ByVal oEntity As BlockReference, ByVal PortID As String) As String
        For Each oNetLst As NetList In mvarNetLists
            For Each NetElementItem As NetElement In oNetLst
                If NetElementItem.ShapeName = oEntity.Name And NetElementItem.ComponentHandle = oEntity.Handle.ToString() Then
                    If NetElementItem.PortID = CDbl(PortID) Then
                        Return oNetLst.NetName
                    End If

                End If
            Next
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Turns a decimal handle value back into an entity, opening it in its own transaction. An
    ''' unknown handle or other error returns Nothing.
    ''' </summary>
    Private Function GetEntityFromHandle(EntityHandleValue As String) As Entity
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction
        Dim oObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId
        Dim oHandle As Autodesk.AutoCAD.DatabaseServices.Handle
        Dim oEntity As Autodesk.AutoCAD.DatabaseServices.Entity
        Dim db As Database = acDoc.Database
        Dim streamFilter As Boolean = False
        oHandle = New Autodesk.AutoCAD.DatabaseServices.Handle(CType(EntityHandleValue, Long))
        oObjID = db.GetObjectId(streamFilter, oHandle, 0)
        acTrans = acDoc.Database.TransactionManager.StartTransaction
        Try
            oEntity = acTrans.GetObject(oObjID, OpenMode.ForRead)
            acTrans.Commit()
            Return oEntity
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the net name stored on a symbol for a port name, matched exactly and
    ''' case-sensitively, skipping entries with a blank net name. Gives an empty string when there
    ''' is no data, the XML does not parse, or nothing matches.
    ''' </summary>
    Private Function GetPortNetNameFromShape(ByVal acTrans As Transaction, ByVal oEntityId As ObjectId, ByVal PortName As String) As String
        Dim oEntity As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(oEntityId, OpenMode.ForRead)
        Dim NetInfoXml As String = ReadNetInfoData(oEntity)

        If Not NetInfoXml = String.Empty Then
            Dim PortVal, NetVal As String
            Dim myXmlDoc As Xml.XmlDocument = New System.Xml.XmlDocument()
            Try
                myXmlDoc.LoadXml(NetInfoXml)
            Catch ex As Exception
                Return String.Empty
            End Try

            If myXmlDoc.ChildNodes.Count > 0 Then
                For Each oNode As Xml.XmlNode In myXmlDoc.ChildNodes.Item(0).ChildNodes
                    NetVal = oNode.Attributes.GetNamedItem("NetName").InnerText
                    If Not NetVal.Trim = String.Empty Then
                        PortVal = oNode.Attributes.GetNamedItem("PortName").InnerText

                        If PortName = PortVal Then
                            Return NetVal
                        End If
                    End If
                Next
            End If
            myXmlDoc = Nothing
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Turns one symbol's saved port XML into net elements. Each entry with a non-blank net name
    ''' adds an element to that net, creating it with the same name as old name. Pressure and unit
    ''' attributes, when present, overwrite the net's values, so the last symbol read wins. A port
    ''' that is no longer connected flags its net. Unparsable XML is skipped silently.
    ''' </summary>
    Private Sub ReadNetinfoInShape(ByVal oEntity As Entity)
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim NetInfoXml As String = ReadNetInfoData(oEntity)

            If Not NetInfoXml = String.Empty Then
                Dim myXmlDoc As Xml.XmlDocument = New System.Xml.XmlDocument()
                Try
                    myXmlDoc.LoadXml(NetInfoXml)
                Catch ex As Exception
                    Return
                End Try

                If myXmlDoc.ChildNodes.Count > 0 Then
                    ' ReadNetInfoData returns the XML re-serialized by XDocument without a
                    ' declaration, so child 0 is the NetInfo root and its children are the port
                    ' entries.
                    For Each oNode As Xml.XmlNode In myXmlDoc.ChildNodes.Item(0).ChildNodes
                        Dim oNetElem As NetElement = New NetElement
                        Dim NetStr As String
                        NetStr = oNode.Attributes.GetNamedItem("NetName").InnerText
                        If Not NetStr.Trim = String.Empty Then
                            oNetElem.PortID = oNode.Attributes.GetNamedItem("ID").InnerText
                            oNetElem.PortName = oNode.Attributes.GetNamedItem("PortName").InnerText


                            ' GetNamedItem returns Nothing for a missing attribute, so data saved
                            ' without PortInternalName raises here and the port name is used
                            ' instead.
                            Try
                                oNetElem.PortInternalName = oNode.Attributes.GetNamedItem("PortInternalName").InnerText
                            Catch ex As Exception
                                oNetElem.PortInternalName = oNode.Attributes.GetNamedItem("PortName").InnerText
                            End Try
                            If TypeOf oEntity Is BlockReference Then
                                Dim BlkRef As BlockReference = oEntity
                                oNetElem.ShapeName = BlkRef.Name
                            Else
                                oNetElem.ShapeName = oEntity.BlockName
                            End If

                            oNetElem.ObjectID = oEntity.ObjectId
                            oNetElem.ComponentHandle = oEntity.ObjectId.Handle.ToString

                            Dim itID As String = oSymbolproperty.GetItemID(oEntity, acTrans)
                            If Not itID.Trim = String.Empty Then
                                oNetElem.ItemID = itID
                            Else
                                ' A missing item ID is replaced by localized placeholder text, so
                                ' the element still shows in the net.
                                oNetElem.ItemID = oResManager.GetString("ItemidMissing")
                            End If

                            oNetElem.ComponentType = oSymbolproperty.GetComponentType(oEntity)
                            oNetElem.ComponentTypeGroup = oSymbolproperty.GetComponentTypeGroup(oEntity)

                            If mvarNetLists.Item(NetStr) IsNot Nothing Then
                                mvarNetLists.Item(NetStr).AddElement(oNetElem)
                                If Not oNode.Attributes.GetNamedItem("NetPressure") Is Nothing Then
                                    mvarNetLists.Item(NetStr).NetPressure = oNode.Attributes.GetNamedItem("NetPressure").InnerText
                                End If
                                If Not oNode.Attributes.GetNamedItem("NetUnit") Is Nothing Then
                                    mvarNetLists.Item(NetStr).NetUnit = oNode.Attributes.GetNamedItem("NetUnit").InnerText
                                End If
                            Else
                                mvarNetLists.AddNewNet(NetStr, NetStr).AddElement(oNetElem)

                                If Not oNode.Attributes.GetNamedItem("NetPressure") Is Nothing Then
                                    mvarNetLists.Item(NetStr).NetPressure = oNode.Attributes.GetNamedItem("NetPressure").InnerText
                                End If
                                If Not oNode.Attributes.GetNamedItem("NetUnit") Is Nothing Then
                                    mvarNetLists.Item(NetStr).NetUnit = oNode.Attributes.GetNamedItem("NetUnit").InnerText
                                End If
                            End If
                            ' The stored ID is the port block's handle value, which
                            ' IsSymbolPortConnected matches against the decimal handles of the
                            ' nested port references.
                            If Me.IsSymbolPortConnected(oEntity, CStr(oNetElem.PortID)) = False Then
                                mvarNetLists.Item(NetStr).ErrorInNet = True
                            End If
                        End If
                    Next
                End If
                myXmlDoc = Nothing
            End If
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Finds, among references nested in the symbol's block definition, the PORT or PORTOUTSIDE
    ''' block whose decimal handle value equals PortHandle, and reports whether it is connected. No
    ''' matching port, or any error, gives False.
    ''' </summary>
    Private Function IsSymbolPortConnected(ByVal oEntity As BlockReference, ByVal PortHandle As String) As Boolean
        Dim IsConne As Boolean = False
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim attColl As AttributeCollection
        Dim tempEnt As Entity
        Try

            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(oEntity.BlockTableRecord, OpenMode.ForRead)

            For Each objId As ObjectId In acBlkTblRec
                tempEnt = acTrans.GetObject(objId, OpenMode.ForRead)
                If TypeOf tempEnt Is BlockReference Then
                    Dim BlkRef As BlockReference = tempEnt
                    If BlkRef.Name.ToUpper = "PORT" Or BlkRef.Name.ToUpper = "PortOutside".ToUpper Then
                        attColl = BlkRef.AttributeCollection
                        If BlkRef.Handle.Value.ToString = PortHandle Then
                            IsConne = IsSymbolPortConnected(oEntity, BlkRef)
                        End If
                    End If
                End If
            Next
            acTrans.Commit()

        Catch ex As Exception
            Return False
        Finally
            acTrans.Dispose()
        End Try
        Return IsConne

    End Function


    ''' <summary>
    ''' Collects one text per selected symbol that has free ports, naming them. Symbols whose saved
    ''' ports are all connected contribute nothing.
    ''' </summary>
    Public Function CheckforUnconnectedNetList() As Collection
        Dim oSymbolEntity As Autodesk.AutoCAD.DatabaseServices.Entity
        Dim oItemcode As String = String.Empty
        Dim UnconnectedItemIDs As New Collection

        For Each oSymbolEntity In varSymbols
            oItemcode = String.Empty
            If CheckforUnconnectedNet(oSymbolEntity, oItemcode) = False Then
                UnconnectedItemIDs.Add(oItemcode)
            End If

        Next
        Return UnconnectedItemIDs

    End Function

    ''' <summary>
    ''' Builds StrID from a symbol's saved ports. For a component symbol, each stored port no longer
    ''' connected adds "ItemID - PortName", comma-separated. For a port symbol, failing
    ''' IsExternalPortPortConnected sets StrID to the item ID and returns at once. Returns False
    ''' when StrID ends non-empty or the XML does not parse, otherwise True.
    ''' </summary>
    Private Function CheckforUnconnectedNet(ByVal oEntity As Entity, ByRef StrID As String) As Boolean
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim NetInfoXml As String = ReadNetInfoData(oEntity)

            If Not NetInfoXml = String.Empty Then
                Dim myXmlDoc As Xml.XmlDocument = New System.Xml.XmlDocument()
                Try
                    myXmlDoc.LoadXml(NetInfoXml)
                Catch ex As Exception
                    Return False

                End Try

                If myXmlDoc.ChildNodes.Count > 0 Then
                    For Each oNode As Xml.XmlNode In myXmlDoc.ChildNodes.Item(0).ChildNodes
                        Dim oNetElem As NetElement = New NetElement
                        Dim NetStr As String
                        NetStr = oNode.Attributes.GetNamedItem("NetName").InnerText
                        If Not NetStr.Trim = String.Empty Then
                            oNetElem.PortID = oNode.Attributes.GetNamedItem("ID").InnerText
                            Dim itID As String = oSymbolproperty.GetItemID(oEntity, acTrans)
                            If Not oSymbolproperty.IsPortSymbol(oEntity) Then
                                If Not IsSymbolPortConnected(oEntity, CStr(oNetElem.PortID)) Then
                                    Dim symPortName As String = oNode.Attributes.GetNamedItem("PortName").InnerText
                                    If Not StrID = "" Then
                                        StrID = StrID & "," & itID & " - " & symPortName
                                    Else
                                        StrID = itID & " - " & symPortName
                                    End If
                                End If
                            Else
                                If Not IsExternalPortPortConnected(oEntity) Then
                                    StrID = itID
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
                myXmlDoc = Nothing
            End If

            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        If Not StrID = "" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A port symbol may leave one nested PORT free that does not lie on another symbol's box edge;
    ''' a second such port makes it unconnected. Only blocks named PORT count here, not PortOutside.
    ''' Errors return True.
    ''' </summary>
    Private Function IsExternalPortPortConnected(ByVal blkRef As BlockReference) As Boolean
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
            Dim PortCount As Boolean = False
            For Each objId As ObjectId In acBlkTblRec
                Dim tempEnt As DBObject = acTrans.GetObject(objId, OpenMode.ForRead)
                If TypeOf tempEnt Is BlockReference Then
                    Dim PortBlkRef As BlockReference = tempEnt
                    If PortBlkRef.Name.ToUpper = "PORT" Then
                        Dim pos As Geometry.Point3d = PortBlkRef.Position.TransformBy(blkRef.BlockTransform)
                        If Me.IsSymbolPortConnected(blkRef, PortBlkRef) = False Then
                            If Me.IsPointOnShapeBoundingBox(blkRef, pos.X, pos.Y) = False Then
                                If PortCount = False Then
                                    PortCount = True
                                Else
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            acTrans.Commit()

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Reads the second ASCII string of the line's AppName xdata as the end connection ID and the
    ''' third as the start ID. The first string is skipped.
    ''' </summary>
    Private Sub ReadLineConnectionID(ByVal oEntity As Entity, ByRef StConnectionID As String, ByRef EndConnectionID As String)
        Dim XdataBuffer As ResultBuffer

        XdataBuffer = oEntity.GetXDataForApplication(AppName)

        If Not XdataBuffer Is Nothing Then
            Dim ValueIndex As Integer = 0
            Dim tpv As TypedValue
            For Each tpv In XdataBuffer
                Try
                    If tpv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                        If ValueIndex = 1 Then
                            EndConnectionID = CStr(tpv.Value)
                        ElseIf ValueIndex = 2 Then
                            StConnectionID = CStr(tpv.Value)
                        End If
                        ValueIndex = ValueIndex + 1
                    End If

                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns what is stored under AppName. For a polyline, this is the first ASCII string, its
    ''' net name. For anything else, the binary chunks are reassembled and re-serialized as XML. No
    ''' xdata, no string group or unparsable XML all give an empty string.
    ''' </summary>
    Private Function ReadNetInfoData(ByVal oEntity As Entity) As String
        Dim oResbuffer As ResultBuffer
        oResbuffer = oEntity.GetXDataForApplication(AppName)

        If oResbuffer Is Nothing Then
            Return String.Empty
        Else
            If TypeOf oEntity Is Polyline Then
                Dim NetInfo As String
                Dim tpv As TypedValue
                For Each tpv In oResbuffer
                    Try
                        If tpv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                            NetInfo = CStr(tpv.Value)
                            Return NetInfo
                        End If

                    Catch ex As Exception

                    End Try
                Next
            Else
                Dim XDatastring As String
                XDatastring = GetStrFromBuffer(oResbuffer)

                Try
                    Dim myXDocument As Xml.Linq.XDocument = Xml.Linq.XDocument.Parse(XDatastring)
                    Return myXDocument.ToString
                Catch ex As Exception

                End Try
                Return String.Empty
            End If
        End If
        Return String.Empty
    End Function
    '-------------------------------------------------------------------------
    ' Descriptioin: Checks the Net created for any missing connections or 
    '   connections not belonging to the same Net.
    'Inputs: Net created for the current drawing
    'Parameters Updated: Nets To Add error info to Nets Object if 
    '   error encountered during net checking.
    '-------------------------------------------------------------------------
    Private Sub CheckForBrockenNetError(ByRef Nets As NetLists)
        ' Only nets not already flagged are tested. A net holding any slip-in element uses the
        ' dual-port variant, which may start from several lines at once.
        Dim BPortSym As Boolean = False
        For Each InNet As NetList In Nets
            If InNet.ErrorInNet = False Then
                BPortSym = False
                For Each Elt As NetElement In InNet
                    If Elt.IsSlipInCartridgeSymbol Then
                        BPortSym = True
                        Exit For
                    End If
                Next

                If BPortSym Then
                    If IsNetBrokenBPortSym(InNet.NetName) Then
                        InNet.ErrorInNet = True
                    End If
                Else
                    If IsNetBroken(InNet.NetName) Then
                        InNet.ErrorInNet = True
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' A net is broken when a line storing its name, compared case-insensitively in the resource
    ''' culture, cannot be reached by flooding from the first line storing it. For net P1 on lines
    ''' A, B and C, with A joined to B but C apart, C is not reached and True is returned. A name
    ''' stored on no line also counts as broken.
    ''' </summary>
    Private Function IsNetBroken(NetName As String) As Boolean
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim oNetConnLine As Connection = Nothing
        Dim ConColl As New ObjectIdCollection
        oNetConnLine = GetNetConnector(NetName, acTrans)
        Try
            If oNetConnLine IsNot Nothing Then
                GetConnectedLines(oNetConnLine, ConColl)
                For Each onet As Connection In Me.oConnections.Connections
                    Dim oEnt As Polyline = acTrans.GetObject(onet.ObjectId, OpenMode.ForRead)
                    If ReadNetInfoData(oEnt).ToLower(Me.oResManager.GetEnCurrentCulture) = NetName.ToLower(Me.oResManager.GetEnCurrentCulture) Then
                        If IsConectLineExist(ConColl, oEnt) = False Then
                            Return True
                        End If
                    End If
                Next
                Return False
            End If
            Return True

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Seeds for a slip-in net are every line storing the name that touches a dual-name port at
    ''' either end. When there is none, the first line storing the name is used alone, as in
    ''' IsNetBroken, and it may be Nothing.
    ''' </summary>
    Private Function GetNetConnectorBPortSym(NetName As String, acTrans As Transaction) As Connection()
        Dim ConnArr() As Connection

        Dim ConnCount As Integer = 0
        For Each oneConn As Connection In oConnections.Connections
            Dim oConnLine As Entity = acTrans.GetObject(oneConn.ObjectId, OpenMode.ForRead)
            If ReadNetInfoData(oConnLine).ToLower(Me.oResManager.GetEnCurrentCulture) = NetName.ToLower(Me.oResManager.GetEnCurrentCulture) Then
                If isSecBport(oneConn.EndConnectedToPortID, acTrans) Or isSecBport(oneConn.StartConnectedToPortID, acTrans) Then
                    ReDim Preserve ConnArr(ConnCount)
                    ConnArr(ConnCount) = oneConn
                    ConnCount = ConnCount + 1
                End If

            End If
        Next

        If ConnCount = 0 Then
            ReDim ConnArr(ConnCount)
            ConnArr(ConnCount) = GetNetConnector(NetName, acTrans)
        End If
        Return ConnArr

    End Function


    ''' <summary>
    ''' Works like IsNetBroken, but floods from all seed lines at once, so parts of a net that meet
    ''' only through the two sides of a dual-name port count as one.
    ''' </summary>
    Private Function IsNetBrokenBPortSym(NetName As String) As Boolean
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim oNetConnLine() As Connection = Nothing
        Dim ConColl As New ObjectIdCollection
        oNetConnLine = GetNetConnectorBPortSym(NetName, acTrans)
        Try
            If oNetConnLine IsNot Nothing Then
                GetConnectedLines(oNetConnLine, ConColl)
                For Each onet As Connection In Me.oConnections.Connections
                    Dim oEnt As Polyline = acTrans.GetObject(onet.ObjectId, OpenMode.ForRead)
                    If ReadNetInfoData(oEnt).ToLower(Me.oResManager.GetEnCurrentCulture) = NetName.ToLower(Me.oResManager.GetEnCurrentCulture) Then
                        If IsConectLineExist(ConColl, oEnt) = False Then
                            Return True
                        End If
                    End If
                Next
                Return False
            End If
            Return True

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A port is dual-named when any of its attribute references carries DualPortName xdata. Null
    ''' or erased ids are never dual.
    ''' </summary>
    Private Function isSecBport(PortObjdID As ObjectId, acTrans As Transaction) As Boolean
        If PortObjdID.IsNull Then
            Return False
        ElseIf PortObjdID.IsErased Then
            Return False
        End If
        Dim portblref As BlockReference = acTrans.GetObject(PortObjdID, OpenMode.ForRead)
        Dim AttCol As AttributeCollection = portblref.AttributeCollection
        For Each attID As ObjectId In AttCol
            Dim attDef As AttributeReference = acTrans.GetObject(attID, OpenMode.ForRead)
            Dim resbuff As ResultBuffer = attDef.GetXDataForApplication("DualPortName")
            If Not resbuff Is Nothing Then
                Return True
            End If

        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds every seed line and floods from each, sharing one collection, so lines reached from an
    ''' earlier seed are not walked again.
    ''' </summary>
    Private Sub GetConnectedLines(oconn() As Connection, ByRef ConnectedLinesColl As ObjectIdCollection)
        Dim oConnline As Connection
        Dim ToConnColl As ObjectIdCollection
        Dim FromConnColl As ObjectIdCollection
        Dim toline, formline As ObjectId
        For Each oConnline In oconn

            If ConnectedLinesColl.Contains(oConnline.ObjectId) = False Then
                ConnectedLinesColl.Add(oConnline.ObjectId)
            End If
            ToConnColl = oConnline.ToConnectsId
            FromConnColl = oConnline.FromConnectsId

            If ToConnColl.Count > 0 Then
                For Each toline In ToConnColl
                    GetConnectedLines(oConnections.Item(toline), ConnectedLinesColl)
                Next
            End If
            If FromConnColl.Count > 0 Then
                For Each formline In FromConnColl
                    GetConnectedLines(oConnections.Item(formline), ConnectedLinesColl)
                Next
            End If
            If oConnline.isStartContsToConnection Then
                GetConnectedLines(oConnections.Item(oConnline.StartConnectedToConnectionID), ConnectedLinesColl)
            End If
            If oConnline.isEndContsToConnection Then
                GetConnectedLines(oConnections.Item(oConnline.EndConnectedToConnectionID), ConnectedLinesColl)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Collects every line reachable from Oline through taps and end-to-end joins. The Contains
    ''' test before recursing stops the walk on loops, and the start line is always added first.
    ''' </summary>
    Private Sub GetConnectedLines(Oline As Connection, ByRef ConnectedLinesColl As ObjectIdCollection)
        Dim ToConnColl As ObjectIdCollection
        Dim FromConnColl As ObjectIdCollection
        Dim toline, FromLine As ObjectId
        If ConnectedLinesColl.Contains(Oline.ObjectId) = False Then
            ConnectedLinesColl.Add(Oline.ObjectId)
            ToConnColl = Oline.ToConnectsId
            FromConnColl = Oline.FromConnectsId

            If ToConnColl.Count > 0 Then
                For Each toline In ToConnColl
                    GetConnectedLines(oConnections.Item(toline), ConnectedLinesColl)
                Next
            End If
            If FromConnColl.Count > 0 Then
                For Each FromLine In FromConnColl
                    GetConnectedLines(oConnections.Item(FromLine), ConnectedLinesColl)
                Next
            End If
            If Oline.isStartContsToConnection Then
                GetConnectedLines(oConnections.Item(Oline.StartConnectedToConnectionID), ConnectedLinesColl)
            End If
            If Oline.isEndContsToConnection Then
                GetConnectedLines(oConnections.Item(Oline.EndConnectedToConnectionID), ConnectedLinesColl)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Linear search by ObjectId. A Nothing line is never found.
    ''' </summary>
    Private Function IsConectLineExist(ConnectedLines As ObjectIdCollection, ConnectLine As Polyline) As Boolean
        If ConnectLine IsNot Nothing Then
            For Each ConnId As ObjectId In ConnectedLines
                If ConnId = ConnectLine.ObjectId Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the first connection whose stored name equals NetName, ignoring case, or Nothing.
    ''' </summary>
    Private Function GetNetConnector(NetName As String, acTrans As Transaction) As Connection
        For Each oneConn As Connection In oConnections.Connections

            Dim oConnLine As Entity = acTrans.GetObject(oneConn.ObjectId, OpenMode.ForRead)
            If ReadNetInfoData(oConnLine).ToLower(Me.oResManager.GetEnCurrentCulture) = NetName.ToLower(Me.oResManager.GetEnCurrentCulture) Then
                Return oneConn
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Decodes with ASCIIEncoding to match the encoding used by GetBufferFromString.
    ''' </summary>
    Private Function ByteArrayToStr(dBytes As Byte()) As String
        Dim enc As New System.Text.ASCIIEncoding()
        Return enc.GetString(dBytes)
    End Function

    ''' <summary>
    ''' Like IsExternalPortPortConnected, but instead of answering it places a dot on the second and
    ''' each later free PORT of a port symbol. The first free one is tolerated.
    ''' </summary>
    Private Sub CheckExternalPortConnection(ByVal blkRef As BlockReference)
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)
            Dim PortCount As Boolean = False
            For Each objId As ObjectId In acBlkTblRec
                Dim tempEnt As DBObject = acTrans.GetObject(objId, OpenMode.ForRead)
                If TypeOf tempEnt Is BlockReference Then
                    Dim PortBlkRef As BlockReference = tempEnt
                    If PortBlkRef.Name.ToUpper = "PORT" Then
                        Dim pos As Geometry.Point3d = PortBlkRef.Position.TransformBy(blkRef.BlockTransform)
                        If Me.IsSymbolPortConnected(blkRef, PortBlkRef) = False Then
                            If Me.IsPointOnShapeBoundingBox(blkRef, pos.X, pos.Y) = False Then
                                If PortCount = False Then
                                    PortCount = True
                                Else
                                    InsertErrorDot(blkRef.ObjectId, PortBlkRef.ObjectId)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            acTrans.Commit()

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Places an error dot on every nested PORT of a component symbol that is neither connected nor
    ''' lying on another symbol's box edge.
    ''' </summary>
    Private Sub CheckSymbolPortConnection(ByVal blkRef As BlockReference)
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead)

            For Each objId As ObjectId In acBlkTblRec
                Dim tempEnt As DBObject = acTrans.GetObject(objId, OpenMode.ForRead)
                If TypeOf tempEnt Is BlockReference Then
                    Dim PortBlkRef As BlockReference = tempEnt
                    If PortBlkRef.Name.ToUpper = "PORT" Then
                        Dim pos As Geometry.Point3d = PortBlkRef.Position.TransformBy(blkRef.BlockTransform)
                        If Me.IsSymbolPortConnected(blkRef, PortBlkRef) = False Then
                            If Me.IsPointOnShapeBoundingBox(blkRef, pos.X, pos.Y) = False Then
                                InsertErrorDot(blkRef.ObjectId, PortBlkRef.ObjectId)
                            End If
                        End If
                    End If
                End If
            Next
            acTrans.Commit()

        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Lets a port count as joined when it lies on the edge of another symbol's box. Coordinates
    ''' are rounded to 3 decimals. A point within the box's X span must be within 0.01 of its bottom
    ''' or top; a point within its Y span must be within 0.01 of its left or right side. For a box
    ''' from X 0 to 10 and Y 0 to 5, the point (4, 5.004) is 0.004 from the top, so True. The
    ''' symbol's own box is skipped.
    ''' </summary>
    Private Function IsPointOnShapeBoundingBox(blkRef As BlockReference, X As Double, Y As Double) As Boolean
        ''----------------------------------------------------------------
        ''------- All Points Should be Transformed Before 
        ' ----------------------------------------------------------------
        For Each oBbox As AlignmentBoxData In SymbolBoundingBoxColl
            Dim CurrentBox As AlignmentBoxData = oBbox
            If Not CurrentBox.ShapeHandle = blkRef.Handle.ToString Then
                If Math.Round(X, 3) >= Math.Round(CurrentBox.XMin, 3) And Math.Round(X, 3) <= Math.Round(CurrentBox.XMax, 3) Then
                    If Math.Abs(Math.Round(Y, 3) - Math.Round(CurrentBox.YMin, 3)) < 0.01 Then
                        Return True
                    ElseIf Math.Abs(Math.Round(Y, 3) - Math.Round(CurrentBox.YMax, 3)) < 0.01 Then
                        Return True
                    End If
                End If
                If Math.Round(Y, 3) >= Math.Round(CurrentBox.YMin, 3) And Math.Round(Y, 3) <= Math.Round(CurrentBox.YMax, 3) Then
                    If Math.Abs(Math.Round(X, 3) - Math.Round(CurrentBox.XMin, 3)) < 0.01 Then
                        Return True
                    ElseIf Math.Abs(Math.Round(X, 3) - Math.Round(CurrentBox.XMax, 3)) < 0.01 Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function


    Private Sub Log(str As String)

    End Sub

    ''' <summary>
    ''' Returns the untrimmed PORT_NAME text of a block named PORT, in any case. Other blocks, or no
    ''' such attribute, give an empty string.
    ''' </summary>
    Private Function GetPortName(acTrans As Transaction, PortID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As String
        Dim PortBlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = acTrans.GetObject(PortID, OpenMode.ForRead)
        If PortBlkRef.Name.ToUpper = "PORT" Then
            Dim atc As AttributeCollection = PortBlkRef.AttributeCollection
            For Each pid As ObjectId In atc
                Dim attRef As AttributeReference = acTrans.GetObject(pid, OpenMode.ForRead)
                If attRef.Tag = "PORT_NAME" Then
                    Return attRef.TextString
                End If
            Next
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns the first ASCII string of the PORT_NAME attribute's DualPortName xdata when present,
    ''' otherwise the attribute's own text. Only blocks named PORT are read.
    ''' </summary>
    Private Function GetPortInternalName(acTrans As Transaction, SymbolID As ObjectId, PortID As ObjectId) As String
        Dim PortBlkRef As BlockReference = acTrans.GetObject(PortID, OpenMode.ForRead)
        If PortBlkRef.Name.ToUpper = "PORT" Then
            Dim atc As AttributeCollection = PortBlkRef.AttributeCollection
            For Each pid As ObjectId In atc
                Dim attRef As AttributeReference = acTrans.GetObject(pid, OpenMode.ForRead)
                If attRef.Tag = "PORT_NAME" Then
                    Dim ResB As ResultBuffer = attRef.GetXDataForApplication("DualPortName")
                    If Not ResB Is Nothing Then
                        Dim count As Integer = 0
                        Dim tpv As TypedValue
                        For Each tpv In ResB
                            If tpv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                If count = 0 Then
                                    GetPortInternalName = CStr(tpv.Value)
                                    Exit Function
                                End If
                                count = count + 1
                            End If
                        Next
                    Else
                        Return attRef.TextString
                    End If
                End If
            Next
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Pushes each net's pressure into that net's components, port symbols and lines, but only
    ''' where it does not exceed their rated pressure; a missing rating uses 1E+14, so the value is
    ''' then always written. Components get it in the matching port's PortOpParams xdata, port
    ''' symbols in DesignPressure, and lines in their DesignPressure design value. Pressures are
    ''' parsed with CDbl, and a failure for one item is swallowed.
    ''' </summary>
    Public Sub AssignNetPressureToEntities()
        Dim acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Dim acLckDoc As DocumentLock
        acLckDoc = acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

        Try
            For XSym As Integer = 1 To varSymbols.Count
                Dim oSymbolBlock As BlockReference = varSymbols(XSym)
                For Each NetItm As NetList In mvarNetLists
                    If Not NetItm.NetPressure Is Nothing Then
                        If Not NetItm.NetPressure = String.Empty Then

                            For Each obj As NetElement In NetItm
                                If obj.ComponentHandle = CType(oSymbolBlock.ObjectId, Autodesk.AutoCAD.DatabaseServices.ObjectId).Handle.ToString And obj.ItemID = oSymbolproperty.GetItemID(oSymbolBlock.ObjectId) Then
                                    ' Port-type elements carry the pressure as a design property
                                    ' instead of attribute xdata.
                                    If Not obj.ComponentType = "Port" Then
                                        Dim objBlockTableRec As BlockTableRecord = acTrans.GetObject(oSymbolBlock.BlockTableRecord, OpenMode.ForRead)
                                        Dim objBlockEnum As BlockTableRecordEnumerator = objBlockTableRec.GetEnumerator()

                                        ' Walks the symbol's definition for nested blocks named
                                        ' Port, in any case. Each PORT_NAME attribute equal to the
                                        ' element's port name receives the pressure.
                                        While objBlockEnum.MoveNext
                                            Dim obEnt As DBObject = acTrans.GetObject(objBlockEnum.Current, OpenMode.ForRead)
                                            If TypeOf obEnt Is BlockReference Then
                                                Dim obBlkRef As BlockReference = obEnt
                                                If obBlkRef.Name.ToUpper = "Port".ToUpper Then

                                                    Dim atc As AttributeCollection = obBlkRef.AttributeCollection
                                                    Dim myCollection As Collection = New Collection

                                                    For Each attId As ObjectId In atc
                                                        Try
                                                            Dim attRef As AttributeReference = acTrans.GetObject(attId, OpenMode.ForRead)
                                                            If attRef.Tag.ToUpper = "PORT_NAME" Then
                                                                If attRef.TextString = obj.PortName Then
                                                                    Dim oprops As HyDrawSystem.Properties = oSymbolproperty.ReadModelProperties(oSymbolBlock)

                                                                    Dim oResBuffer As ResultBuffer
                                                                    Dim temp1 As String = String.Empty
                                                                    Dim temp2 As Double
                                                                    Dim temp3 As Double
                                                                    temp2 = 1E+14
                                                                    oResBuffer = attRef.GetXDataForApplication("PortOpParams")
                                                                    If Not oResBuffer Is Nothing Then
                                                                        Dim count As Integer = 0
                                                                        Dim tpv As TypedValue
                                                                        For Each tpv In oResBuffer
                                                                            If tpv.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                                                                If count = 0 Then
                                                                                    temp1 = CStr(tpv.Value)
                                                                                End If
                                                                                count = count + 1
                                                                            End If
                                                                        Next
                                                                    End If
                                                                    If Not NetItm.NetPressure = String.Empty Then
                                                                        temp3 = CDbl(NetItm.NetPressure)
                                                                    End If

                                                                    If Not oprops Is Nothing Then
                                                                        If Not oprops("RatedPressure").Value = String.Empty Then
                                                                            temp2 = CDbl(oprops("RatedPressure").Value)
                                                                        End If
                                                                    End If

                                                                    ' For example, net pressure 210 against a rating of
                                                                    ' 250 is written, while against a rating of 160 it
                                                                    ' is skipped and the port keeps its old xdata.
                                                                    If temp3 <= temp2 Then
                                                                        obBlkRef.UpgradeOpen()

                                                                        ' The new buffer keeps the old first string, or an
                                                                        ' empty one when there was none, and puts the net
                                                                        ' pressure second.
                                                                        oResBuffer = New ResultBuffer()
                                                                        oResBuffer.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "PortOpParams"))
                                                                        oResBuffer.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, temp1))
                                                                        oResBuffer.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, NetItm.NetPressure))
                                                                        AddXData(attRef.ObjectId, oResBuffer)
                                                                    End If
                                                                End If
                                                            End If
                                                        Catch ex As Exception

                                                        End Try

                                                    Next
                                                End If
                                            End If
                                        End While

                                    ElseIf obj.ComponentType = "Port" Then
                                        Try
                                            Dim pprops As HyDrawSystem.Properties = oSymbolproperty.ReadModelProperties(oSymbolBlock)
                                            Dim dprops As HyDrawSystem.Properties = oSymbolproperty.ReadDesignProperties(oSymbolBlock)
                                            Dim Pressure1 As Double
                                            Dim Pressure2 As Double
                                            Pressure2 = 1E+14
                                            If Not dprops Is Nothing Then
                                                If Not NetItm.NetPressure = String.Empty Then
                                                    Pressure1 = CDbl(NetItm.NetPressure)
                                                End If
                                            End If
                                            If Not pprops Is Nothing Then
                                                If Not pprops("RatedPressure").Value = String.Empty Then
                                                    Pressure2 = CDbl(pprops("RatedPressure").Value)
                                                End If
                                            End If

                                            If Pressure1 <= Pressure2 Then
                                                If Not dprops Is Nothing Then
                                                    If Not dprops("DesignPressure") Is Nothing Then
                                                        dprops("DesignPressure").Value = NetItm.NetPressure
                                                    End If
                                                End If
                                            End If
                                            ' Design properties are saved back even when the
                                            ' pressure was not applied.
                                            oSymbolproperty.SaveDesignProperties(oSymbolBlock, dprops)

                                        Catch ex As Exception

                                        End Try

                                    End If

                                End If
                            Next
                        End If
                    End If
                Next
            Next

            'update the value in connectors
            Dim oExtConn As ConnectionProperties = New ConnectionProperties(acDoc)
            ' Lines are matched to connector elements by handle string, then checked against their
            ' own rated pressure in model data.
            For Each Netitm As NetList In mvarNetLists
                If Not Netitm.NetPressure Is Nothing Then
                    If Not Netitm.NetPressure = String.Empty Then

                        For Each obj As NetElement In Netitm
                            For Each oConn As Connection In oConnections.Connections
                                Dim obline As Polyline
                                obline = acTrans.GetObject(oConn.ObjectId, OpenMode.ForRead)
                                If obline.ObjectId.Handle.ToString = obj.ComponentHandle Then
                                    Try
                                        Dim oLineConnection As New HyDrawSystem.Connection
                                        oExtConn.ReadData(obline, oLineConnection)
                                        Dim S As Double = 1E+14
                                        If Not oLineConnection Is Nothing Then
                                            If Not oLineConnection.ModelData Is Nothing AndAlso Not oLineConnection.ModelData("RatedPressure") Is Nothing Then
                                                If Not oLineConnection.ModelData("RatedPressure").Value = String.Empty Then
                                                    S = CDbl(oLineConnection.ModelData("RatedPressure").Value)
                                                End If
                                            End If

                                            Dim M As Double
                                            If Not oLineConnection.DesignData Is Nothing Then
                                                If Not Netitm.NetPressure = String.Empty Then
                                                    M = CDbl(Netitm.NetPressure)
                                                End If
                                            End If

                                            If M <= S Then
                                                If Not oLineConnection.DesignData Is Nothing Then
                                                    If Not CType(oLineConnection.DesignData, HyDrawSystem.Properties)("DesignPressure") Is Nothing Then
                                                        CType(oLineConnection.DesignData, HyDrawSystem.Properties)("DesignPressure").Value = Netitm.NetPressure
                                                        oSymbolproperty.UpadateDesignPropertyValue(obline, CType(oLineConnection.DesignData, HyDrawSystem.Properties)("DesignPressure"))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try

                                End If
                                obline.Dispose()
                            Next
                        Next
                    End If
                End If
            Next
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
            acLckDoc.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Registers PortOpParams, then sets the entity's xdata from the buffer in a separate
    ''' transaction under a document lock, replacing data only for the application the buffer names.
    ''' Failures roll back silently.
    ''' </summary>
    Public Sub AddXData(EntityID As ObjectId, BufferIn As ResultBuffer)
        Me.AddXDataApp()
        Dim acTrans As Transaction
        Dim acLckDoc As DocumentLock =
            acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        acTrans = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim e As Entity = acTrans.GetObject(EntityID, OpenMode.ForWrite)
            e.XData = BufferIn
            e.Dispose()

            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
            acLckDoc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Registers the PortOpParams application name if absent, so AddXData can store port pressures.
    ''' </summary>
    Public Sub AddXDataApp()
        Dim acLckDoc As DocumentLock =
            acDoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Dim acTransId As Transaction = acDoc.Database.TransactionManager.StartTransaction
        Try
            Dim acRgaTbl As RegAppTable
            acRgaTbl = acDoc.Database.RegAppTableId.GetObject(OpenMode.ForWrite)
            If acRgaTbl.Has("PortOpParams") = False Then
                Dim acRgaTblRcd As RegAppTableRecord = New RegAppTableRecord()
                acRgaTblRcd.Name = "PortOpParams"
                acRgaTbl.Add(acRgaTblRcd)
                acTransId.AddNewlyCreatedDBObject(acRgaTblRcd, True)
            End If
            acTransId.Commit()
        Catch ex As Exception
            acTransId.Abort()
        Finally
            acTransId.Dispose()
            acLckDoc.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Codes carried by CreateNetException. MissingItemID is also used for duplicate IDs, and
    ''' UnconnectedConnector also for a selection without lines and for ports with several lines.
    ''' </summary>
    Public Enum NetListErrorID
        MissingItemID = 1
        ComponentPortNotConnected = 2
        UnconnectedConnector = 3
        VisioApplicationNotSet = 4
    End Enum
#End Region

#End Region

End Class
