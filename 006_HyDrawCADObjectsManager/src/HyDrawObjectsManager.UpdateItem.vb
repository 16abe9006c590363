Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports HyDrawCAD2020_Utility
Imports HyDrawSystem
Imports HyDrawCAD_Connections
Imports HyDrawCAD_InsertSymbol

Partial Public Class HyDrawObjectsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Rebuilds a string stored as binary chunks in a result buffer. Every value with type code
    ''' 1004 is appended in buffer order to one growing byte array, which ByteArrayToStr then
    ''' converts.
    ''' </summary>
    Friend Function GetStrFromBuffer(ByVal myResBuffer As ResultBuffer) As String
        If myResBuffer Is Nothing Then Return String.Empty
        Dim myHelperArray() As Byte
        Dim myOffset As Integer
        ' Acts as a first-chunk flag: a value of 1 means nothing has been collected yet, so
        ' the next chunk starts at offset 0.
        Dim myNoOfAccumByte As Integer = 1
        Dim myOneByteArray As Byte()
        Dim myOneTypedValue As TypedValue

        GetStrFromBuffer = String.Empty
        For Each myOneTypedValue In myResBuffer
            Try
                ' Any other type code is skipped, so mixed buffers are handled, but only the
                ' binary chunks contribute to the result.
                If myOneTypedValue.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                    myOneByteArray = CType(myOneTypedValue.Value, Byte())
                    If myNoOfAccumByte = 1 Then
                        myOffset = 0
                        myNoOfAccumByte = 2
                    Else
                        ' Later chunks go straight after the bytes already collected, so the
                        ' chunks are joined in the order they appear in the buffer.
                        myOffset = myHelperArray.Length
                        myNoOfAccumByte += 1
                    End If
                    ' This is the upper bound for ReDim, not a count. For example, chunks of
                    ' 127 and 50 bytes give bounds 126 and then 127 + 50 - 1 = 176, which is
                    ' 177 bytes in all.
                    Dim length As Integer = myOffset + myOneByteArray.Length - 1
                    ReDim Preserve myHelperArray(length)
                    myOneByteArray.CopyTo(myHelperArray, myOffset)
                End If

            Catch ex As Autodesk.AutoCAD.Runtime.Exception

            End Try
        Next

        ' With a null buffer, or with no 1004 chunks, the helper array is never allocated and
        ' the result is an empty string.
        If Not IsNothing(myHelperArray) Then
            GetStrFromBuffer = ByteArrayToStr(myHelperArray)
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the system-level accessory list from scratch. The list is emptied before it is
    ''' read again, so calling this repeatedly never duplicates entries. It uses the shared
    ''' document and model, so both must already be set.
    ''' </summary>
    Public Shared Sub UpdateSystemAccessoriesInHyDrawSystemInObjectsManager()
        Dim mySymbol As New SymbolProperty(ActiveDWGDocument)
        ActiveHydrawSystem.Accessories.RemoveAll()
        mySymbol.ReadSystemAccessory(ActiveHydrawSystem)
        mySymbol = Nothing
    End Sub

    ''' <summary>
    ''' Reads one drawing entity into the model and, when automatic numbering and AssignITemID
    ''' are both on, gives new item IDs to it and its accessories. The entity is classified in a
    ''' fixed order: port, envelope, connector, then plain component for valid symbols; only
    ''' connector or envelope otherwise. The object is added to its collection only after any
    ''' numbering is done.
    ''' </summary>
    Private Sub AddNewItemsToActiveHyDrawSystem(ByVal SymbolID As ObjectId, ByVal AssignITemID As Boolean, ByVal ISOPrefix As String, ByVal drgSetting As Settings, ByVal ModelCodeItemIDCol As Collection, ByVal ModelCodeItemCountListCol As Collection)
        If SymbolID.IsNull = True Then Exit Sub

        ' Any existing entry for this handle is dropped first, so re-adding a changed symbol
        ' replaces it instead of duplicating it.
        If ActiveHydrawSystem.GetItembyID(SymbolID.Handle.Value) IsNot Nothing Then
            ActiveHydrawSystem.RemoveItembyID(SymbolID.Handle.Value)
        End If

        Dim mySymbol As New SymbolProperty(ActiveDWGDocument)
        Dim myConnection As New ConnectionProperties(ActiveDWGDocument)
        Dim myItemsObjectDetails As New ItemIDObjectDetails
        ' Starts as the caller's ISO prefix. It can be replaced by the item's component code
        ' below, and that replacement is also used when numbering the accessories.
        Dim myISOPrefix As String = ISOPrefix
        Dim ParentModelCode As String = String.Empty
        Dim ParentItemID As String
        Dim ItemCount As Integer
        Using myTrans As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
            Try
                Dim myEnt As Entity = myTrans.GetObject(SymbolID, OpenMode.ForRead)

                ' One ID utility is shared by every branch. ItemCount and ParentItemID go to
                ' each of its calls, so the component's and accessories' numbering see the
                ' same values.
                Dim myID As New ItemIDUtility(ActiveDWGDocument, ActiveHydrawSystem)
                myID.CommandInProgress = CommandInProgress
                If mySymbol.IsValidSymbol(myEnt) = True Then
                    ActiveSystemUpdated = True
                    Dim myComponentType As String = mySymbol.GetComponentType(myEnt)
                    If mySymbol.IsNoneComponentSymbol(myEnt) = False Then
                        ' The component-type check comes before the envelope and connector
                        ' tests, so a symbol typed "PORT" is always stored as a port, whatever
                        ' else it matches.
                        If myComponentType.ToUpper = "PORT" Then 'this component has port
                            Dim myport As HyDrawSystem.Port = New HyDrawSystem.Port()
                            mySymbol.ReadData(myEnt, myport)
                            If drgsetting.AutomaticNumbering = True Then
                                If AssignITemID = True Then
                                    ' Port accessories are numbered without a parent model
                                    ' code and with the included-in-parts-list flag set to
                                    ' False.
                                    If myport.Accessories.Count > 0 Then 'Assing New ItemID to Accessories
                                        myID.AssignNewItemIDToAccessories(myport.Accessories, myISOPrefix, False, String.Empty, ItemCount, ParentItemID, drgsetting, SymbolID, False)
                                    Else 'no accessories
                                    End If 'myEnv.Component.Accessories.Count > 0
                                End If 'AssignItemID
                            End If 'AutomaticNumbering
                            ActiveHydrawSystem.Ports.Add(myport)
                        ElseIf mySymbol.IsEnvelope(myEnt) = True Then
                            Dim myEnv As HyDrawSystem.Envelope = New HyDrawSystem.Envelope()
                            mySymbol.ReadData(myEnt, myEnv)

                            If drgsetting.AutomaticNumbering = True Then
                                If AssignITemID = True Then
                                    Dim IncludedInPartsList As Boolean = False

                                    ' Only envelopes flagged for the parts list get their own
                                    ' item ID. Their accessories can still be numbered when
                                    ' this flag is False.
                                    If myEnv.InternalProperties.Item("IncludedinPartsList").Value = True Then
                                        ' With GroupByComponentCode on, the envelope's
                                        ' component code becomes the prefix, so items are
                                        ' numbered per component code rather than under the
                                        ' shared ISO prefix.
                                        If drgSetting.GroupByComponentCode = True Then
                                            myISOPrefix = myEnv.InternalProperties.Item("ComponentCode").Value
                                        End If

                                        myID.AssignNewItemIDToComponent(myEnv, True, myISOPrefix, drgSetting, SymbolID, ItemCount, "")
                                        ' The envelope's newly assigned item ID becomes the
                                        ' parent ID passed with its accessories.
                                        ParentItemID = myEnv.Symbol.ItemID.Value.ToString

                                        IncludedInPartsList = True
                                    End If

                                    If myEnv.Accessories.Count > 0 Then
                                        ' When the IncludedAccessoriesinPartsList property is
                                        ' absent, accessories are numbered anyway. Only an
                                        ' explicit False value skips them.
                                        If myEnv.InternalProperties.PropertyExists("IncludedAccessoriesinPartsList") = True Then
                                            If myEnv.InternalProperties.Item("IncludedAccessoriesinPartsList").Value = True Then
                                                myID.AssignNewItemIDToAccessories(myEnv.Accessories, myISOPrefix, IncludedInPartsList, myEnv.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                            End If
                                        Else
                                            myID.AssignNewItemIDToAccessories(myEnv.Accessories, myISOPrefix, IncludedInPartsList, myEnv.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                        End If

                                    Else 'no accessoires
                                    End If

                                End If
                            End If

                            ActiveHydrawSystem.Envelopes.Add(myEnv)
                        ElseIf mySymbol.IsHyDrawConnector(myEnt) = True Then
                            Dim myConnector As New HyDrawSystem.Connection()
                            myConnection.ReadData(myEnt, myConnector)

                            If drgsetting.AutomaticNumbering = True Then
                                If AssignITemID = True Then
                                    If myConnector.Accessories.Count > 0 Then 'Assing New ItemID to Accessories
                                        myID.AssignNewItemIDToAccessories(myConnector.Accessories, myISOPrefix, False, String.Empty, ItemCount, "", drgsetting, SymbolID, False)
                                    End If 'myEnv.Component.Accessories.Count > 0

                                End If 'AssignItemID
                            End If 'AutomaticNumbering
                            ActiveHydrawSystem.Connections.Add(myConnector)
                        Else
                            Dim myComponent As New HyDrawSystem.Component()
                            mySymbol.ReadData(myEnt, myComponent)

                            If drgsetting.AutomaticNumbering = True Then
                                If AssignITemID = True Then
                                    Dim IncludedInPartsList As Boolean = False

                                    If myComponent.InternalProperties.Item("IncludedinPartsList").Value = True Then
                                        ' A hose-type component gets a hose-specific ID unless
                                        ' the settings say hoses share component numbering. In
                                        ' that case the prefix is not swapped for the
                                        ' component code.
                                        If CommonFunctions.IsHoseTypeComponent(myComponent) And (drgsetting.HoseItemIDSameAsComponent = False) Then
                                            myID.AssignNewItemIDToHose(myComponent, drgsetting, SymbolID)
                                        Else
                                            If drgSetting.GroupByComponentCode = True Then
                                                myISOPrefix = myComponent.InternalProperties.Item("ComponentCode").Value
                                            End If
                                            myID.AssignNewItemIDToComponent(myComponent, False, myISOPrefix, drgSetting, SymbolID, ItemCount, "")
                                        End If

                                        IncludedInPartsList = True

                                    End If

                                    If myComponent.Accessories.Count > 0 Then
                                        ' The parent ID is read after the component has been
                                        ' numbered, so the accessories carry the component's
                                        ' current item ID.
                                        ParentItemID = myComponent.Symbol.ItemID.Value.ToString

                                        If myComponent.InternalProperties.PropertyExists("IncludedAccessoriesinPartsList") = True Then
                                            If myComponent.InternalProperties.Item("IncludedAccessoriesinPartsList").Value = True Then
                                                myID.AssignNewItemIDToAccessories(myComponent.Accessories, myISOPrefix, IncludedInPartsList, myComponent.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                            End If
                                        Else
                                            myID.AssignNewItemIDToAccessories(myComponent.Accessories, myISOPrefix, IncludedInPartsList, myComponent.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                        End If

                                    Else 'no accessoires
                                    End If

                                End If 'AssignItemID
                            End If 'AutomaticNumbering

                            ActiveHydrawSystem.Components.Add(myComponent)
                        End If
                    End If 'mySymbol.IsNoneComponent = False
                Else
                    ' An entity that is not a valid symbol can still be a connector or an
                    ' envelope. Any other entity is read but never added to the model.
                    If mySymbol.IsHyDrawConnector(myEnt) = True Then
                        Dim myConnector As New HyDrawSystem.Connection()
                        myConnection.ReadData(myEnt, myConnector)

                        If drgsetting.AutomaticNumbering = True Then
                            If AssignITemID = True Then
                                If myConnector.Accessories.Count > 0 Then 'Assing New ItemID to Accessories
                                    myID.AssignNewItemIDToAccessories(myConnector.Accessories, myISOPrefix, False, String.Empty, ItemCount, "", drgSetting, SymbolID, False)
                                Else 'no accessories
                                End If 'myEnv.Component.Accessories.Count > 0

                            End If 'AssignItemID
                        End If 'AutomaticNumbering
                        ActiveHydrawSystem.Connections.Add(myConnector)
                    ElseIf mySymbol.IsEnvelope(myEnt) = True Then
                        Dim myEnv As HyDrawSystem.Envelope = New HyDrawSystem.Envelope()
                        mySymbol.ReadData(myEnt, myEnv)

                        If drgsetting.AutomaticNumbering = True Then
                            If AssignITemID = True Then
                                Dim IncludedInPartsList As Boolean = False

                                If myEnv.InternalProperties.Item("IncludedinPartsList").Value = True Then
                                    If drgSetting.GroupByComponentCode = True Then
                                        myISOPrefix = myEnv.InternalProperties.Item("ComponentCode").Value
                                    End If
                                    myID.AssignNewItemIDToComponent(myEnv, True, myISOPrefix, drgSetting, SymbolID, ItemCount, "")

                                    IncludedInPartsList = True
                                End If

                                If myEnv.Accessories.Count > 0 Then
                                    ' In this branch the parent ID is taken whenever
                                    ' accessories exist, whether or not the envelope itself
                                    ' was just numbered.
                                    ParentItemID = myEnv.Symbol.ItemID.Value.ToString
                                    If myEnv.InternalProperties.PropertyExists("IncludedAccessoriesinPartsList") = True Then
                                        If myEnv.InternalProperties.Item("IncludedAccessoriesinPartsList").Value = True Then
                                            myID.AssignNewItemIDToAccessories(myEnv.Accessories, myISOPrefix, IncludedInPartsList, myEnv.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                        End If
                                    Else
                                        myID.AssignNewItemIDToAccessories(myEnv.Accessories, myISOPrefix, IncludedInPartsList, myEnv.ModelData.Item("ModelCode").Value, ItemCount, ParentItemID, drgSetting, SymbolID, False)
                                    End If
                                Else 'no accessoires
                                End If 'myEnv.Component.Accessories.Count > 0

                            End If 'AssignItemID
                        End If 'AutomaticNumbering
                        ActiveHydrawSystem.Envelopes.Add(myEnv)

                    End If

                End If
                ' The transaction only reads, so committing here just ends it. No drawing data
                ' is changed.
                myTrans.Commit()
            Catch ex As System.Exception

                ActiveDWGDocument.Editor.WriteMessage(vbLf & "Could not read entity " & SymbolID.Handle.ToString() & ": " & ex.Message)
                ' Any exception abandons the rest of the branch. Because objects are added
                ' only at the end of a branch, a failure there leaves this entity out of the
                ' model, although its old entry has already been removed.
                myTrans.Abort()

            End Try
        End Using 'myTrans

        myConnection = Nothing
        mySymbol = Nothing
    End Sub

    ''' <summary>
    ''' Refreshes the model entry for one entity without assigning item IDs. It re-reads the
    ''' entity and hands ports, envelopes and components to UpdateforObjectManager. Connections
    ''' are added to the model only.
    ''' </summary>
    Private Shared Sub UpdateActiveHyDrawSystemPart(ByVal SymbolID As ObjectId)
        If SymbolID.IsNull = True Then Exit Sub

        ' The shared document is re-pointed to the active drawing on every call, so later
        ' calls by other methods read from the drawing that was active at this point.
        ActiveDWGDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

        Dim mySymbol As New SymbolProperty(ActiveDWGDocument)

        Dim myConnection As New ConnectionProperties(ActiveDWGDocument)

        ' The old entry is removed before the entity is opened. If the read fails, this handle
        ' is left out of the model until the next refresh.
        If ActiveHydrawSystem.GetItembyID(SymbolID.Handle.Value) IsNot Nothing Then
            ActiveHydrawSystem.RemoveItembyID(SymbolID.Handle.Value)
        End If

        Using myTrans As Transaction = ActiveDWGDocument.Database.TransactionManager.StartTransaction
            Try
                Dim myEnt As Entity = myTrans.GetObject(SymbolID, OpenMode.ForRead)
                ' And binds tighter than Or in VB, so this reads as: the entity is in model
                ' space and reference editing is off, or reference editing is on. During
                ' reference editing, entities owned by any block are accepted. The block name
                ' comparison ignores case.
                If myEnt.BlockName.ToUpper = "*Model_Space".ToUpper And mySymbol.IsRefEditMode(ActiveDWGDocument) = False Or mySymbol.IsRefEditMode(ActiveDWGDocument) = True Then
                    If mySymbol.IsValidSymbol(myEnt) = True Then
                        ActiveSystemUpdated = True
                        Dim myComponentType As String = mySymbol.GetComponentType(myEnt)
                        If mySymbol.IsNoneComponentSymbol(myEnt) = False Then
                            If myComponentType.ToUpper = "PORT" Then 'this component has port
                                Dim myport As HyDrawSystem.Port = New HyDrawSystem.Port()
                                mySymbol.ReadData(myEnt, myport)

                                If Not myport Is Nothing Then
                                    ActiveHydrawSystem.Ports.Add(myport)
                                    ' Connections skip this call, so only ports, envelopes and
                                    ' components are passed on to UpdateforObjectManager.
                                    UpdateforObjectManager(SymbolID, myport)
                                End If
                            ElseIf mySymbol.IsEnvelope(myEnt) = True Then
                                Dim myEnv As HyDrawSystem.Envelope = New HyDrawSystem.Envelope()
                                mySymbol.ReadData(myEnt, myEnv)

                                If Not myEnv Is Nothing Then
                                    ActiveHydrawSystem.Envelopes.Add(myEnv)
                                    UpdateforObjectManager(SymbolID, myEnv)
                                End If
                            ElseIf mySymbol.IsHyDrawConnector(myEnt) = True Then
                                Dim myConnection1 As New HyDrawSystem.Connection()
                                myConnection.ReadData(myEnt, myConnection1)

                                If Not myConnection1 Is Nothing Then
                                    ActiveHydrawSystem.Connections.Add(myConnection1)
                                End If
                            Else
                                Dim myComponent As New HyDrawSystem.Component()
                                mySymbol.ReadData(myEnt, myComponent)

                                If Not myComponent Is Nothing Then
                                    ActiveHydrawSystem.Components.Add(myComponent)
                                    UpdateforObjectManager(SymbolID, myComponent)
                                End If
                            End If
                        End If 'mySymbol.IsNoneComponent = False
                    Else
                        ' Non-symbol entities are tested with IsValidConnectionLine here,
                        ' whereas AddNewItemsToActiveHyDrawSystem uses IsHyDrawConnector. The
                        ' connection test also comes before the envelope test.
                        If myConnection.IsValidConnectionLine(myEnt) = True Then
                            Dim myConnection1 As HyDrawSystem.Connection = New HyDrawSystem.Connection()
                            myConnection.ReadData(myEnt, myConnection1)

                            If Not myConnection1 Is Nothing Then
                                ActiveHydrawSystem.Connections.Add(myConnection1)
                            End If
                        ElseIf mySymbol.IsEnvelope(myEnt) = True Then
                            Dim myEnv As HyDrawSystem.Envelope = New HyDrawSystem.Envelope()
                            mySymbol.ReadData(myEnt, myEnv)

                            If Not myEnv Is Nothing Then
                                ActiveHydrawSystem.Envelopes.Add(myEnv)
                                UpdateforObjectManager(SymbolID, myEnv)
                            End If
                        End If
                    End If

                End If
                myTrans.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' Only AutoCAD runtime exceptions are caught here, so any other exception type
                ' propagates to the caller after the Using block disposes the transaction.
                myTrans.Abort()

            End Try
        End Using 'myTrans

        myConnection = Nothing
        mySymbol = Nothing
    End Sub

    ''' <summary>
    ''' Refreshes one entity, then tells listeners that the model changed. The event passes the
    ''' document that UpdateActiveHyDrawSystemPart has just made current.
    ''' </summary>
    Public Shared Sub UpdateActiveHyDrawSystem(ByVal SymbolID As ObjectId)
        UpdateActiveHyDrawSystemPart(SymbolID)

        ' The first argument is always Nothing, so handlers cannot use it to tell which entity
        ' changed.
        RaiseEvent ActiveHyDrawSystemUpdated(Nothing, ActiveDWGDocument)
    End Sub

    ''' <summary>
    ''' Performs the same refresh as UpdateActiveHyDrawSystem but never raises
    ''' ActiveHyDrawSystemUpdated, so subscribers are not notified of this change.
    ''' </summary>
    Public Shared Sub UpdateActiveHyDrawSystemWithoutUpdateInPropManager(ByVal SymbolID As ObjectId)
        UpdateActiveHyDrawSystemPart(SymbolID)
    End Sub

End Class
