Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.Math
Imports HyDrawSystem
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_PropertyManager
Imports System.IO
Imports System.Xml.Serialization
Imports HyDrawCAD_CommonFunction
Imports VestLocalization
Imports HyDrawCAD2020_Utility
Imports System.ServiceModel
Public Class clsERPInterface
    Private WithEvents HyDrSystem As HyDrawSystem.HyDSystem
    Private oSymbolProperty As SymbolProperty
    Public HyDrawMsgCaption As String
    Public Shared oResManager As ResManager
    Private oConfig As CUtility = New CUtility

    Public Sub New()
        oResManager = New ResManager
        HyDrawMsgCaption = oResManager.GetString("UpdateFromExcel")
    End Sub

    <CommandMethod("ERPInterface")>
    Public Sub RefreshERPproperties()
        oResManager = New ResManager
        HyDrawMsgCaption = oResManager.GetString("UpdateFromExcel")
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        ' In online mode ERPPath must be set, because the missing-value message names it as the
        ' service URL, and the user must pass the ValidateUser dialog before anything is selected.
        ' Cancelling that dialog ends the command with the drawing unchanged.
        If oConfig.ERPIsOnline = True Then
            If Not oConfig.ERPPath = String.Empty Then
                ValidateUser.SetResourceManager(oResManager)
                Using oValidateUser As ValidateUser = New ValidateUser
                    If oValidateUser.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                        Exit Sub
                    End If
                End Using
            Else
                MsgBox(oResManager.GetString("ServiceURLIsNotDefinedForOnlineERP"), , HyDrawMsgCaption)
                Exit Sub
            End If
        Else
            ' In offline mode an empty ERPPath stops the command after a message. The ERPSetting
            ' command is queued so that it runs once this command returns, letting the user set
            ' the path and then rerun ERPInterface.
            If oConfig.ERPPath = String.Empty Then
                MsgBox(oResManager.GetString("ErpPathIsNotDefined"), , HyDrawMsgCaption)
                acDoc.SendStringToExecute("ERPSetting ", True, False, True)
                Exit Sub
            End If
        End If
        ' A null active document skips selection and does nothing further, since every later step
        ' reads or writes this document.
        If Not acDoc Is Nothing Then
            Dim objIdColl As ObjectIdCollection = New ObjectIdCollection
            ' Symbol ids are collected into objIdColl. The command continues only when the
            ' selection succeeds and at least one id was gathered.
            If CCommand.SelectSymbols(acDoc, objIdColl, True) Then
                If objIdColl.Count > 0 Then
                    Dim oSettings As HyDrawCAD2020_Utility.Settings = CUtility.ReadData(acDoc)
                    Dim IncludeComponents, IncludeComponentAccessories, IncludeSystemAccessories, IncludeSubChildItem, IncludeSubChildItemAcc As Boolean
                    ' These defaults are placeholders. GetItemsIncluded overwrites the flags on
                    ' every branch that returns True, and a False return ends the command here.
                    IncludeComponents = True : IncludeComponentAccessories = False : IncludeSystemAccessories = False : IncludeSubChildItem = False : IncludeSubChildItemAcc = False
                    If GetItemsIncluded(acDoc, IncludeComponents, IncludeComponentAccessories, IncludeSystemAccessories, IncludeSubChildItem, IncludeSubChildItemAcc) Then
                        ' IncludeSubChildItemAcc is left out of this test because GetItemsIncluded
                        ' only sets it to True together with IncludeSubChildItem.
                        If IncludeComponents Or IncludeComponentAccessories Or IncludeSystemAccessories Or IncludeSubChildItem Then
                            ' Both objects are recreated on each run, so data collected by an
                            ' earlier run never leaks into this one. ReadSymbols,
                            ' ReadSystemAccessories, IncludeSubChildItem and
                            ' SavePropertiesProperties all share these two fields.
                            oSymbolProperty = New SymbolProperty(acDoc)
                            HyDrSystem = New HyDrawSystem.HyDSystem
                            Dim Success As Boolean
                            ' Components, envelopes, ports and child items come from the selected
                            ' symbols. System accessories are read separately because they are not
                            ' tied to a selected entity.
                            If IncludeComponents Or IncludeComponentAccessories Or IncludeSubChildItem Then
                                Success = ReadSymbols(objIdColl, IncludeComponentAccessories, IncludeSubChildItem, IncludeSubChildItemAcc)
                            End If
                            If IncludeSystemAccessories Then
                                ReadSystemAccessories()
                            End If
                            ' If every collection is empty, the selection held nothing with a
                            ' usable part number or model code. The dialog is not shown in that
                            ' case and nothing is written.
                            If HyDrSystem.Components.Count = 0 And HyDrSystem.Ports.Count = 0 And HyDrSystem.Connections.Count = 0 And HyDrSystem.Envelopes.Count = 0 And HyDrSystem.Accessories.Count = 0 Then
                                MsgBox(oResManager.GetString("NoComponentOrAccessoryInSpecifiedSelection"), MsgBoxStyle.OkOnly, HyDrawMsgCaption)
                                Exit Sub
                            End If
                            Dim oFetchFromUltimo As FetchFromERP
                            FetchFromERP.SetResourceManager(oResManager)
                            ' The same HyDrSystem instance goes to the dialog and, on OK, to
                            ' SavePropertiesProperties. The writeback therefore uses whatever the
                            ' collections hold once the dialog closes.
                            oFetchFromUltimo = New FetchFromERP(HyDrSystem, IncludeComponents, IncludeComponentAccessories, IncludeSystemAccessories, IncludeSubChildItem, IncludeSubChildItemAcc)
                            Using oFetchFromUltimo
                                If oFetchFromUltimo.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                    SavePropertiesProperties(HyDrSystem, acDoc, IncludeComponents, IncludeComponentAccessories, IncludeSystemAccessories)
                                    Exit Sub
                                End If
                            End Using
                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The flags are returned through ByRef parameters, and the return value says whether the user
    ''' completed the prompts.
    ''' </summary>
    Private Shared Function GetItemsIncluded(ByVal acDoc As Document, ByRef IncludeComponents As Boolean, ByRef IncludeComponentAccessories As Boolean, ByRef IncludeSystemAccessories As Boolean, ByRef IncludeSubChildItem As Boolean, ByRef IncludeSubChildItemAcc As Boolean) As Boolean
        Dim oRes As ResManager = New ResManager
        ' Keywords are localized resource strings, so the replies below are compared against the
        ' same resources rather than fixed text.
        Dim PromptOp As PromptKeywordOptions = New PromptKeywordOptions(oRes.GetString("SpecifyItemsIncluded"))
        PromptOp.Keywords.Add(oRes.GetString("PromptoptionComponents"))
        PromptOp.Keywords.Add(oRes.GetString("PromptoptionAccessories"))
        PromptOp.Keywords.Add(oRes.GetString("iNcludesChildItems"))
        PromptOp.Keywords.Add(oRes.GetString("PromptoptionIncludeAll"))
        PromptOp.Keywords.Add(oRes.GetString("PromptoptionMoreOptions"))
        ' Pressing Enter selects IncludeAll, which turns every flag on.
        PromptOp.Keywords.Default = oRes.GetString("PromptoptionIncludeAll")
        PromptOp.AllowNone = False
        Dim promStr As PromptResult = acDoc.Editor.GetKeywords(PromptOp)
        If promStr.Status = PromptStatus.OK Then
            ' Each branch tests whether a localized keyword contains the reply, and the first
            ' match wins. The order matters if one reply is contained in several keywords, so
            ' child items is checked first and then IncludeAll.
            If oRes.GetString("iNcludesChildItems").Contains(promStr.StringResult) Then
                ' Only IncludeComponents and IncludeSubChildItem are set here. The others keep the
                ' caller's defaults, which are all False at the only call site.
                IncludeComponents = True : IncludeSubChildItem = True
                Return True
            ElseIf oRes.GetString("PromptoptionInclude").Contains(promStr.StringResult) Or oRes.GetString("PromptoptionIncludeAll").Contains(promStr.StringResult) Then
                IncludeComponents = True : IncludeComponentAccessories = True : IncludeSystemAccessories = True : IncludeSubChildItem = True : IncludeSubChildItemAcc = True
                Return True
            ElseIf oRes.GetString("PromptoptionComponents").Contains(promStr.StringResult) Then
                IncludeComponents = True : IncludeComponentAccessories = False : IncludeSystemAccessories = False : IncludeSubChildItem = False : IncludeSubChildItemAcc = False
                Return True
            ElseIf oRes.GetString("PromptoptionAccessories").Contains(promStr.StringResult) Then
                ' The accessories choice covers both component and system accessories but drops
                ' the components' own properties and child items.
                IncludeComponents = False : IncludeComponentAccessories = True : IncludeSystemAccessories = True : IncludeSubChildItem = False : IncludeSubChildItemAcc = False
                Return True
            ElseIf oRes.GetString("PromptoptionMoreOptions").Contains(promStr.StringResult) Then
                ' The more-options path asks four yes/no questions on one reused prompt object.
                ' Only the message changes between questions, and Yes stays the default each time.
                Dim IncludePrompt As PromptKeywordOptions = New PromptKeywordOptions("")
                IncludePrompt.Message = oRes.GetString("PromptOptionIncludeComponents")
                IncludePrompt.Keywords.Add(oRes.GetString("PromptDoptionYes"))
                IncludePrompt.Keywords.Add(oRes.GetString("PromptDoptionNo"))
                IncludePrompt.Keywords.Default = oRes.GetString("PromptDoptionYes")
                Dim PromResult As PromptResult = acDoc.Editor.GetKeywords(IncludePrompt)
                ' A cancel or other non-OK status at any question aborts all of them with False,
                ' even if earlier answers were already stored in the ByRef flags.
                If PromResult.Status = PromptStatus.OK Then
                    If PromResult.StringResult = oRes.GetString("PromptDoptionYes") Then
                        IncludeComponents = True
                    Else
                        IncludeComponents = False
                    End If
                Else
                    Return False
                End If
                IncludePrompt.Message = oRes.GetString("PromptMIncludeComponentAccessories")
                PromResult = acDoc.Editor.GetKeywords(IncludePrompt)
                If PromResult.Status = PromptStatus.OK Then
                    If PromResult.StringResult = oRes.GetString("PromptDoptionYes") Then
                        IncludeComponentAccessories = True
                    Else
                        IncludeComponentAccessories = False
                    End If
                Else
                    Return False
                End If
                ' The child-item question is asked only when components or their accessories are
                ' included. Otherwise both child flags keep the caller's values.
                If IncludeComponentAccessories Or IncludeComponents Then
                    IncludePrompt.Message = oRes.GetString("IncludeChildItems")
                    PromResult = acDoc.Editor.GetKeywords(IncludePrompt)
                    If PromResult.Status = PromptStatus.OK Then
                        If PromResult.StringResult = oRes.GetString("PromptDoptionYes") Then
                            IncludeSubChildItem = True
                            ' Child-item accessories follow the component-accessory answer. For
                            ' example, Yes to components, No to accessories and Yes to child items
                            ' gives IncludeSubChildItem True and IncludeSubChildItemAcc False.
                            If IncludeComponentAccessories Then IncludeSubChildItemAcc = True Else IncludeSubChildItemAcc = False
                        Else
                            IncludeSubChildItem = False : IncludeSubChildItemAcc = False
                        End If
                    Else
                        Return False
                    End If
                End If

                IncludePrompt.Message = oRes.GetString("PromptMIncludeSystemAccessories")
                PromResult = acDoc.Editor.GetKeywords(IncludePrompt)
                If PromResult.Status = PromptStatus.OK Then
                    If PromResult.StringResult = oRes.GetString("PromptDoptionYes") Then
                        IncludeSystemAccessories = True
                    Else
                        IncludeSystemAccessories = False
                    End If
                Else
                    Return False
                End If
                Return True
            End If
        Else
            Return False
        End If
        ' These lines are reached only when the reply matches no keyword branch, and then the
        ' caller receives False.
        oRes = Nothing
        Return False
    End Function
    ''' <summary>
    ''' All entities are written inside one transaction. If any handle lookup or save raises an
    ''' AutoCAD exception, the whole transaction is aborted and none of the changes are kept.
    ''' </summary>
    Private Sub SavePropertiesProperties(ByVal selHyDrawSystem As HyDrawSystem.HyDSystem, ByVal acdoc As Document, ByVal IncludeComponents As Boolean, ByVal IncludeCompAccessories As Boolean, ByVal IncludeSystemAccessories As Boolean)
        Dim ObjId As ObjectId
        Dim AcEntity As Entity
        Dim Count As Integer = 0
        Dim TotalCount As Integer = selHyDrawSystem.Components.Count + selHyDrawSystem.Ports.Count + selHyDrawSystem.Connections.Count + selHyDrawSystem.Accessories.Count + selHyDrawSystem.Envelopes.Count
        Dim acTransMgr As Transaction = acdoc.Database.TransactionManager.StartTransaction
        ' The document is locked for writing because the properties are changed through a
        ' write-open transaction. Both the lock and the transaction are released in Finally on
        ' every path.
        Dim acDocLocker As DocumentLock = acdoc.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Try
            Dim Index As Integer
            'Update Property values
            For Index = 0 To selHyDrawSystem.Components.Count - 1
                ' ShapeID holds the entity's handle value, which is converted to Int64 to rebuild
                ' the Handle. GetObjectId is called with createIfNotFound False, so a handle that
                ' no longer exists is not created.
                ObjId = acdoc.Database.GetObjectId(False, New Handle(CType(selHyDrawSystem.Components(Index).Symbol.ShapeID, Int64)), Nothing)
                AcEntity = acTransMgr.GetObject(ObjId, OpenMode.ForWrite)
                ' Model properties and their displayed values are rewritten only when components
                ' are included. UpdateSymbolProperty below still runs for every component,
                ' whichever flags are set.
                If IncludeComponents Then
                    oSymbolProperty.SaveModelProperties(AcEntity, CType(selHyDrawSystem.Components(Index).ModelData, HyDrawSystem.Properties))
                    oSymbolProperty.UpdateAllDisplayPropertyValue(AcEntity.ObjectId)
                End If
                If IncludeCompAccessories Then
                    If selHyDrawSystem.Components(Index).Accessories.Count > 0 Then
                        oSymbolProperty.SaveAccessories(AcEntity, selHyDrawSystem.Components(Index).Accessories)
                    End If
                End If
                Count = Count + 1
                HyDrawPropertyManager.UpdateSymbolProperty(ObjId)
            Next
            ' Envelopes follow the same pattern as components but use the envelope-specific save
            ' methods.
            For Index = 0 To selHyDrawSystem.Envelopes.Count - 1
                ObjId = acdoc.Database.GetObjectId(False, New Handle(CType(selHyDrawSystem.Envelopes(Index).Symbol.ShapeID, Int64)), Nothing)
                AcEntity = acTransMgr.GetObject(ObjId, OpenMode.ForWrite)
                If IncludeComponents Then
                    oSymbolProperty.SaveEnvelopeModelProperties(AcEntity, CType(selHyDrawSystem.Envelopes(Index).ModelData, HyDrawSystem.Properties))
                    oSymbolProperty.UpdateAllDisplayPropertyValue(AcEntity.ObjectId)
                End If
                If IncludeCompAccessories Then
                    If selHyDrawSystem.Envelopes(Index).Accessories.Count > 0 Then
                        oSymbolProperty.SaveEnvelopeAccessories(AcEntity, selHyDrawSystem.Envelopes(Index).Accessories)
                    End If
                End If
                Count = Count + 1
                HyDrawPropertyManager.UpdateSymbolProperty(ObjId)
            Next
            ' Ports carry only accessories. ReadSymbols also collects them only when component
            ' accessories are included, so this flag gates both the reading and the writing.
            If IncludeCompAccessories Then
                For Index = 0 To selHyDrawSystem.Ports.Count - 1
                    ObjId = acdoc.Database.GetObjectId(False, New Handle(CType(selHyDrawSystem.Ports(Index).Symbol.ShapeID, Int64)), Nothing)
                    AcEntity = acTransMgr.GetObject(ObjId, OpenMode.ForWrite)
                    If selHyDrawSystem.Ports(Index).Accessories.Count > 0 Then
                        oSymbolProperty.SaveAccessories(AcEntity, selHyDrawSystem.Ports(Index).Accessories)
                    End If
                    Count = Count + 1
                    HyDrawPropertyManager.UpdateSymbolProperty(ObjId)
                Next
            End If
            ' System accessories belong to the drawing rather than to an entity, so they are saved
            ' as a whole collection with no handle lookup.
            If IncludeSystemAccessories Then
                If selHyDrawSystem.Accessories.Count > 0 Then
                    oSymbolProperty.SaveSystemAccessory(selHyDrawSystem.Accessories)
                    HyDrawPropertyManager.UpdateSystemAccessories()
                End If
            End If
            acTransMgr.Commit()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            acTransMgr.Abort()
        Finally
            acDocLocker.Dispose()
            acTransMgr.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' System accessories are read from the document, and any accessory without the configured
    ''' search key is then dropped.
    ''' </summary>
    Private Sub ReadSystemAccessories()
        oSymbolProperty.ReadSystemAccessory(HyDrSystem)
        If HyDrSystem.Accessories.Count > 0 Then
            ' The loop runs backwards because items are removed during it. With three accessories,
            ' removing index 2 leaves indexes 0 and 1 pointing at the same items.
            For CompoCount As Integer = HyDrSystem.Accessories.Count - 1 To 0 Step -1
                Dim oAcce As HyDrawSystem.Accessory = HyDrSystem.Accessories(CompoCount)
                ' When ERPSearchUsingModelCode is False, the key is PartNumber; when it is True,
                ' the key is ModelCode. CompoModelExists and AcceryModelExists use the same rule.
                If oConfig.ERPSearchUsingModelCode = False Then
                    If oAcce.ModelData("PartNumber") Is Nothing OrElse oAcce.ModelData("PartNumber").Value = String.Empty Then
                        HyDrSystem.Accessories.RemoveItem(oAcce)
                    End If
                Else
                    If oAcce.ModelData("ModelCode") Is Nothing OrElse oAcce.ModelData("ModelCode").Value = String.Empty Then
                        HyDrSystem.Accessories.RemoveItem(oAcce)
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Each valid selected symbol is classified as a port, an envelope or otherwise a component,
    ''' and it is added only if it has something that can be looked up in the ERP system. The result
    ''' is always True; callers learn what was found from the HyDrSystem collections.
    ''' </summary>
    Private Function ReadSymbols(ByVal SelectedSymbolsId As ObjectIdCollection, ByVal IncludeComponentAccessories As Boolean, ByVal IncludeSubChildItems As Boolean, ByVal IncludeSubChildItemAcc As Boolean) As Boolean
        'Get the components, envelopes and ports of the selected symbols
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        ' The transaction only reads, so it is committed or aborted purely to close it. An AutoCAD
        ' exception stops reading at the symbol that failed, and the items already added stay in
        ' HyDrSystem.
        Using acTransMgr As Transaction = acCurDb.TransactionManager.StartTransaction()
            Try
                Dim BlankEx As Boolean = False
                For Each SymbolId In SelectedSymbolsId
                    Dim AcEntity As Entity
                    Dim Data As Object = Nothing
                    AcEntity = acTransMgr.GetObject(SymbolId, OpenMode.ForRead)
                    If oSymbolProperty.IsValidSymbol(AcEntity) Then
                        ' Ports are collected only when component accessories are included, and
                        ' only if at least one of their accessories has the search key.
                        If oSymbolProperty.IsPortSymbol(AcEntity) Then 'Is port symbol
                            If IncludeComponentAccessories Then
                                Data = New HyDrawSystem.Port
                                oSymbolProperty.ReadData(AcEntity, Data)
                                If AcceryModelExists(Data) Then
                                    HyDrSystem.Ports.Add(Data)
                                End If
                                Data = Nothing
                            End If
                        ElseIf oSymbolProperty.IsEnvelope(AcEntity) Then 'Is envelope symbol
                            Data = New HyDrawSystem.Envelope
                            oSymbolProperty.ReadData(AcEntity, Data)
                            If IncludeComponentAccessories Then
                                ' With accessories included, an envelope qualifies through its own
                                ' key or any accessory's key. Without them, only its own key
                                ' counts.
                                If CompoModelExists(Data) Or AcceryModelExists(Data) Then
                                    HyDrSystem.Envelopes.Add(Data)
                                End If
                            Else
                                If CompoModelExists(Data) Then
                                    HyDrSystem.Envelopes.Add(Data)
                                End If
                            End If
                            Data = Nothing
                        Else
                            Data = New HyDrawSystem.Component
                            oSymbolProperty.ReadData(AcEntity, Data)
                            If IncludeComponentAccessories Then
                                If CompoModelExists(Data) Or AcceryModelExists(Data) Then
                                    HyDrSystem.Components.Add(Data)
                                End If
                            Else
                                If CompoModelExists(Data) Then
                                    HyDrSystem.Components.Add(Data)
                                End If
                            End If
                            ' Child items are read only for symbols that fall to the component
                            ' branch, never for ports or envelopes.
                            If IncludeSubChildItems Then
                                ' This call opens a nested transaction while the outer one is
                                ' still open.
                                If oSymbolProperty.IsValidSubSystem(AcEntity) = True Then IncludeSubChildItem(AcEntity, IncludeSubChildItemAcc)
                            End If
                            Data = Nothing
                        End If
                    End If
                Next
                acTransMgr.Commit()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                acTransMgr.Abort()

            End Try
        End Using
        Return True
    End Function
    ''' <summary>
    ''' The entities inside the symbol's block definition are read as child components. The scan
    ''' goes one level deep and does not call itself for nested blocks.
    ''' </summary>
    Private Sub IncludeSubChildItem(ByVal AcEntity As Entity, ByVal IncludeSubChildItemAcc As Boolean)
        Dim Data As Object = Nothing
        ' AcEntity must be a BlockReference. ReadSymbols ensures this only through
        ' IsValidSubSystem.
        Dim oBlkRef As BlockReference = AcEntity
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acTransMgr As Transaction = acCurDb.TransactionManager.StartTransaction()
        Try
            Dim oBR As BlockTableRecord = acTransMgr.GetObject(oBlkRef.BlockTableRecord, OpenMode.ForRead)
            For Each objId In oBR
                ' Every valid child is read as a Component, because no port or envelope test is
                ' made here. A new object is made per entry and discarded when the entry is not a
                ' valid symbol.
                Data = New HyDrawSystem.Component
                Dim oEn As Entity = acTransMgr.GetObject(objId, OpenMode.ForRead)
                If oSymbolProperty.IsValidSymbol(oEn) = True Then
                    oSymbolProperty.ReadData(oEn, Data)
                    If IncludeSubChildItemAcc Then
                        ' IncludeSubChildItemAcc plays the role here that
                        ' IncludeComponentAccessories plays for top-level symbols.
                        If CompoModelExists(Data) Or AcceryModelExists(Data) Then
                            HyDrSystem.Components.Add(Data)
                        End If
                    Else
                        If CompoModelExists(Data) Then
                            HyDrSystem.Components.Add(Data)
                        End If
                    End If
                End If
                Data = Nothing
            Next
            acTransMgr.Commit()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            acTransMgr.Abort()
        Finally
            acTransMgr.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' HyDrawObj is late bound, so a Component, Envelope or Port can be passed as long as it
    ''' exposes ModelData. The result is True only when the configured key exists and its value is
    ''' non-empty; a missing key gives False.
    ''' </summary>
    Private Function CompoModelExists(ByVal HyDrawObj As Object) As Boolean
        If oConfig.ERPSearchUsingModelCode = False Then
            If Not HyDrawObj.ModelData.Item("PartNumber") Is Nothing Then
                If HyDrawObj.ModelData.Item("PartNumber").Value <> String.Empty Then
                    Return True
                End If
            End If
        Else
            If Not HyDrawObj.ModelData.Item("ModelCode") Is Nothing Then
                If HyDrawObj.ModelData.Item("ModelCode").Value <> String.Empty Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' The result is True as soon as any accessory has a non-empty configured key. For example,
    ''' accessories with part numbers empty and then a filled value return True at the second one.
    ''' No accessories gives False.
    ''' </summary>
    Private Function AcceryModelExists(ByVal HyDrawObj As Object) As Boolean
        If HyDrawObj.Accessories.Count > 0 Then
            If oConfig.ERPSearchUsingModelCode = False Then
                For Each AComp As HyDrawSystem.Accessory In HyDrawObj.Accessories
                    If Not AComp.ModelData("PartNumber") Is Nothing Then
                        If Not AComp.ModelData("PartNumber").Value = String.Empty Then
                            Return True
                        End If
                    End If

                Next
            Else
                For Each AComp As HyDrawSystem.Accessory In HyDrawObj.Accessories
                    If Not AComp.ModelData("ModelCode") Is Nothing Then
                        If Not AComp.ModelData("ModelCode").Value = String.Empty Then
                            Return True
                        End If
                    End If

                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' ERPPropertiesList is deserialized from the UTF-8 XML file named in My.Settings.XMLPath. The
    ''' reader is closed only after deserialization finishes.
    ''' </summary>
    Private Function ReadProperties() As FetchFromERP.ERPPropertiesList
        Dim xmlser As New XmlSerializer(GetType(FetchFromERP.ERPPropertiesList))
        Dim oXMLFile As String = My.Settings.XMLPath
        Dim xmlstream As New StreamReader(oXMLFile, System.Text.Encoding.UTF8)
        Dim DDList As FetchFromERP.ERPPropertiesList = CType(xmlser.Deserialize(xmlstream), FetchFromERP.ERPPropertiesList)
        xmlstream.Close()
        xmlser = Nothing
        Return DDList
    End Function
End Class
