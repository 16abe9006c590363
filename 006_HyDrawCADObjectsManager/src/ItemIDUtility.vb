Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD2020_Utility
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem

''' <summary>
''' Automatic numbering of the items of one drawing's model. An item ID is a prefix and the next
''' free number under it: no prefix ("7"), the ISO prefix and the component separator ("1.7", as
''' CUtility.GetNewItemID numbers), or with GroupByComponentCode the component code ("V7").
''' Hoses count on their own ("H3", as CUtility.GetNewHoseID). Accessories of an item in the parts
''' list carry the item's ID and a sub-number ("7-A", "7.1"); other accessories take numbers of
''' their own. The numbers taken are those of the model (every item, accessory and system
''' accessory) and those handed out in this run (the ByRef counters), since a new item joins the
''' model only after it is numbered. Each ID is written to the model object and to the drawing, and
''' an item of the parts list that has no row there yet gets one.
''' </summary>
Public Class ItemIDUtility

    Private Const HosePrefix As String = "H"
    Private Const PartsListApp As String = "VESTHyDrawPartsList"

    Private ReadOnly oDocument As Document
    Private ReadOnly oSystem As HyDSystem

    ''' <summary>
    ''' The command that added the items. After UNDO or REDO an item keeps the ID it comes back
    ''' with, as long as no other item holds it.
    ''' </summary>
    Public Property CommandInProgress As String = String.Empty

    ''' <summary>
    ''' The accessories were replaced: their old IDs belonged to the accessories they replace, so all
    ''' of them are numbered again, even when only those marked "?" were asked for.
    ''' </summary>
    Public Property IsReplaceAccessories As Boolean = False

    Public Sub New(ByVal Document As Document, ByVal System As HyDSystem)
        oDocument = Document
        oSystem = System
    End Sub

#Region "Components"
    ''' <summary>
    ''' Gives the component (or envelope) its item ID: ReplacedItemID when it replaces a symbol,
    ''' otherwise the next free number under Prefix. ItemCount returns the number used.
    ''' </summary>
    Public Sub AssignNewItemIDToComponent(ByVal HydrwComp As ComponentBase, ByVal IsEnvelope As Boolean, ByVal Prefix As String, ByVal DRGSetting As Settings, ByVal SymbolID As ObjectId, ByRef ItemCount As Integer, Optional ByVal ReplacedItemID As String = "")
        Dim newItemID As String
        Dim current As String = HydrwComp.Symbol.ItemID.Value
        If ReplacedItemID <> String.Empty Then
            newItemID = ReplacedItemID
            ItemCount = Math.Max(ItemCount, NumberAfter(newItemID, PrefixText(Prefix, DRGSetting)))
        ElseIf IsRestoringCommand() AndAlso IsFree(current, HandleOf(SymbolID)) Then
            newItemID = current
        Else
            newItemID = GetNewItemIDForComponent(HydrwComp, IsEnvelope, False, Prefix, DRGSetting, SymbolID, ItemCount)
        End If

        HydrwComp.Symbol.ItemID.Value = newItemID
        Dim oSymbol As New SymbolProperty(oDocument)
        If IsEnvelope Then
            oSymbol.UpdateEnvelopeDisplayText(SymbolID, "ItemID", newItemID)
        Else
            oSymbol.UpadateItemID(SymbolID, newItemID)
        End If
        AddPartsListRow(HandleOf(SymbolID), "COMP", newItemID, HydrwComp.ModelData)
    End Sub

    ''' <summary>
    ''' The item ID the component would get, without writing it. With UpdateEquivalentCompItemID an
    ''' equivalent item (another component, or envelope, of the same model code) lends its ID, so
    ''' equal parts share one ID; otherwise, and when there is none, it is the next free number
    ''' under Prefix, which MaxValue returns.
    ''' </summary>
    Public Function GetNewItemIDForComponent(ByVal HydrwComp As ComponentBase, ByVal IsEnvelope As Boolean, ByVal UpdateEquivalentCompItemID As Boolean, ByVal Prefix As String, ByVal DRGSetting As Settings, ByVal SymbolID As ObjectId, ByRef MaxValue As Integer) As String
        Dim handle As String = HandleOf(SymbolID)
        If UpdateEquivalentCompItemID Then
            Dim equivalentID As String = GetEquivalentItemID(HydrwComp, IsEnvelope, handle)
            If equivalentID <> String.Empty Then Return equivalentID
        End If
        Dim text As String = PrefixText(Prefix, DRGSetting)
        MaxValue = NextNumber(text, MaxValue, handle)
        Return text & MaxValue.ToString()
    End Function

    ''' <summary>
    ''' Gives a hose the next hose ID (H1, H2, ...).
    ''' </summary>
    Public Sub AssignNewItemIDToHose(ByVal HydrwComp As ComponentBase, ByVal DRGSetting As Settings, ByVal SymbolID As ObjectId)
        Dim handle As String = HandleOf(SymbolID)
        Dim current As String = HydrwComp.Symbol.ItemID.Value
        Dim newItemID As String = current
        If Not (IsRestoringCommand() AndAlso IsFree(current, handle)) Then
            newItemID = HosePrefix & NextNumber(HosePrefix, 0, handle).ToString()
        End If
        HydrwComp.Symbol.ItemID.Value = newItemID
        Dim oSymbol As New SymbolProperty(oDocument)
        oSymbol.UpadateItemID(SymbolID, newItemID)
        AddPartsListRow(handle, "COMP", newItemID, HydrwComp.ModelData)
    End Sub
#End Region

#Region "Accessories"
    ''' <summary>
    ''' Numbers the accessories of the symbol SymbolID. When its item is in the parts list
    ''' (UpdateUplineBom) they carry the item's ID and a sub-number (ParentItemID, or the replaced ID
    ''' when the item has none): "7-A", "7-B" or "7.1", "7.2"; with DisplayItemIDAsNo1 the item shows
    ''' the first sub-number itself, so they start at the second. Otherwise each takes the next free
    ''' number under Prefix, counted on from ItemCount. ItemWithQMarkOnly leaves accessories that
    ''' already have an ID (not empty, not "?") as they are. The parent's model code, which the
    ''' callers pass, plays no part in the numbers.
    ''' </summary>
    Public Sub AssignNewItemIDToAccessories(ByVal oAccessories As Accessories, ByVal Prefix As String, ByVal UpdateUplineBom As Boolean, ByVal ParentModelCode As String, ByRef ItemCount As Integer, ByVal ParentItemID As String, ByVal DRGSetting As Settings, ByVal SymbolID As ObjectId, ByVal ItemWithQMarkOnly As Boolean, Optional ByVal ReplacedItemID As String = "")
        If oAccessories Is Nothing OrElse oAccessories.Count = 0 Then Exit Sub
        Dim handle As String = HandleOf(SymbolID)
        Dim oSymbol As New SymbolProperty(oDocument)
        Dim isEnvelope As Boolean = oSymbol.IsEnvelope(SymbolID)
        Dim parentID As String = If(String.IsNullOrEmpty(ParentItemID), ReplacedItemID, ParentItemID)
        Dim firstSub As Integer = 0
        If DRGSetting.DisplayItemIDAsNo1 Then
            parentID = GetCompIDforAccessoryFromCompITemID(DRGSetting, parentID)
            firstSub = 1
        End If

        For index As Integer = 0 To oAccessories.Count - 1
            Dim acc As Accessory = oAccessories.Item(index)
            If Not NeedsNumber(acc, ItemWithQMarkOnly) Then Continue For
            Dim newItemID As String
            If UpdateUplineBom AndAlso parentID <> String.Empty Then
                newItemID = parentID & SeparatorText(DRGSetting.ItemIDSeparator) & SubNumber(index + firstSub, DRGSetting)
            Else
                Dim text As String = PrefixText(Prefix, DRGSetting)
                ItemCount = NextNumber(text, ItemCount, handle)
                newItemID = text & ItemCount.ToString()
            End If
            acc.ItemID.Value = newItemID
            If isEnvelope Then
                oSymbol.UpdateEnvelopeAccessoryID(SymbolID, acc.NameID, newItemID, DRGSetting.ItemIDTextSize, acc.ShowItemID, index)
            Else
                oSymbol.UpdateAccessoryItemID(SymbolID, acc.NameID, newItemID, DRGSetting.ItemIDTextSize, acc.ShowItemID, index)
            End If
            If UpdateUplineBom Then AddPartsListRow(handle, acc.NameID, newItemID, acc.ModelData)
        Next
    End Sub

    ''' <summary>
    ''' Gives a system accessory the next free number under Prefix, counting the model and the
    ''' system accessories given (MaxValue returns the number), and saves those accessories in the
    ''' drawing.
    ''' </summary>
    Public Sub AssignNewItemIDToSystemAccessory(ByVal SysAcc As Accessory, ByVal Prefix As String, ByVal DRGSetting As Settings, ByRef MaxValue As Integer, ByVal SystemAccessories As Accessories)
        Dim text As String = PrefixText(Prefix, DRGSetting)
        If SystemAccessories IsNot Nothing Then
            For Each other As Accessory In SystemAccessories
                If other IsNot SysAcc Then MaxValue = Math.Max(MaxValue, NumberAfter(other.ItemID.Value, text))
            Next
        End If
        MaxValue = NextNumber(text, MaxValue, Nothing, SysAcc.NameID)
        SysAcc.ItemID.Value = text & MaxValue.ToString()
        If SystemAccessories IsNot Nothing Then
            Dim oSymbol As New SymbolProperty(oDocument)
            oSymbol.SaveSystemAccessory(SystemAccessories)
        End If
        AddPartsListRow(Nothing, SysAcc.NameID, SysAcc.ItemID.Value, SysAcc.ModelData)
    End Sub

    ''' <summary>
    ''' The item's own ID without the first sub-number it shows under DisplayItemIDAsNo1: "12-A"
    ''' gives "12" (one-letter count, dash), "12.1" gives "12" (numeric count, dot). An ID without
    ''' that ending comes back as it is, and so does any ID under a numeric count with no separator,
    ''' where "121" cannot be told from 121.
    ''' </summary>
    Public Shared Function GetCompIDforAccessoryFromCompITemID(ByVal DRGSetting As Settings, ByVal CompItemID As String) As String
        If String.IsNullOrEmpty(CompItemID) Then Return String.Empty
        Dim separator As String = SeparatorText(DRGSetting.ItemIDSeparator)
        If separator = String.Empty AndAlso DRGSetting.AccessoryItemIDCount <> Settings.EnumItemIDCount.OneDegit Then Return CompItemID
        Dim ending As String = separator & SubNumber(0, DRGSetting)
        If CompItemID.Length > ending.Length AndAlso CompItemID.EndsWith(ending, StringComparison.OrdinalIgnoreCase) Then
            Return CompItemID.Substring(0, CompItemID.Length - ending.Length)
        End If
        Return CompItemID
    End Function
#End Region

#Region "Rules"
    Private Shared Function SeparatorText(ByVal separator As Settings.EnumItemIDSeparator) As String
        If separator = Settings.EnumItemIDSeparator.Dash Then Return "-"
        If separator = Settings.EnumItemIDSeparator.Dot Then Return "."
        Return String.Empty
    End Function

    ''' <summary>Sub-number n (from 0): A, B, ... Z, AA, AB, ... or 1, 2, 3, ...</summary>
    Private Shared Function SubNumber(ByVal n As Integer, ByVal DRGSetting As Settings) As String
        If DRGSetting.AccessoryItemIDCount <> Settings.EnumItemIDCount.OneDegit Then Return (n + 1).ToString()
        Dim letters As String = String.Empty
        n += 1
        While n > 0
            n -= 1
            letters = ChrW(AscW("A"c) + n Mod 26) & letters
            n \= 26
        End While
        Return letters
    End Function

    ''' <summary>
    ''' The text before the number: a component code stands right before it ("V7"), the ISO prefix
    ''' is joined with the component separator ("1.7").
    ''' </summary>
    Private Shared Function PrefixText(ByVal Prefix As String, ByVal DRGSetting As Settings) As String
        If String.IsNullOrEmpty(Prefix) Then Return String.Empty
        Prefix = Prefix.Trim()
        If DRGSetting.GroupByComponentCode Then Return Prefix
        Return Prefix & SeparatorText(DRGSetting.ComponentItemIDSeparator)
    End Function

    ''' <summary>The number that directly follows prefix in itemID (case ignored), or 0.</summary>
    Private Shared Function NumberAfter(ByVal itemID As String, ByVal prefix As String) As Integer
        If itemID Is Nothing OrElse Not itemID.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return 0
        Dim rest As String = itemID.Substring(prefix.Length)
        Dim digits As Integer = 0
        While digits < rest.Length AndAlso Char.IsDigit(rest(digits))
            digits += 1
        End While
        Dim number As Integer
        If digits > 0 AndAlso Integer.TryParse(rest.Substring(0, digits), number) Then Return number
        Return 0
    End Function

    ''' <summary>
    ''' One more than the highest number under prefix among the model's IDs and the numbers handed
    ''' out so far (RunMax). The item being numbered (its handle, or a system accessory's NameID)
    ''' does not count: its old ID is about to be replaced.
    ''' </summary>
    Private Function NextNumber(ByVal prefix As String, ByVal RunMax As Integer, ByVal handle As String, Optional ByVal SystemAccNameID As String = Nothing) As Integer
        Dim highest As Integer = RunMax
        For Each detail As ItemIDObjectDetails In GetItemIDsInModel()
            If handle IsNot Nothing AndAlso detail.Handle = handle Then Continue For
            If SystemAccNameID IsNot Nothing AndAlso detail.Handle Is Nothing AndAlso detail.NameID = SystemAccNameID Then Continue For
            highest = Math.Max(highest, NumberAfter(detail.ItemID, prefix))
        Next
        Return highest + 1
    End Function

    ''' <summary>Every item ID in the model: items, their accessories and the system accessories.</summary>
    Friend Function GetItemIDsInModel() As List(Of ItemIDObjectDetails)
        Dim details As New List(Of ItemIDObjectDetails)
        If oSystem Is Nothing Then Return details
        Dim items As New List(Of ComponentBase)
        For Each comp As Component In oSystem.Components
            items.Add(comp)
        Next
        For Each env As Envelope In oSystem.Envelopes
            items.Add(env)
        Next
        For Each conn As Connection In oSystem.Connections
            items.Add(conn)
        Next
        For Each item As ComponentBase In items
            If item.Symbol Is Nothing Then Continue For
            details.Add(New ItemIDObjectDetails With {.Handle = item.Symbol.ShapeID, .NameID = "COMP", .ItemID = item.Symbol.ItemID.Value})
            For Each acc As Accessory In item.Accessories
                details.Add(New ItemIDObjectDetails With {.Handle = item.Symbol.ShapeID, .NameID = acc.NameID, .ItemID = acc.ItemID.Value})
            Next
        Next
        For Each acc As Accessory In oSystem.Accessories
            details.Add(New ItemIDObjectDetails With {.Handle = Nothing, .NameID = acc.NameID, .ItemID = acc.ItemID.Value})
        Next
        Return details
    End Function

    ''' <summary>The ID is set and no other item of the model holds it.</summary>
    Private Function IsFree(ByVal itemID As String, ByVal handle As String) As Boolean
        If String.IsNullOrEmpty(itemID) OrElse itemID.Trim() = "?" Then Return False
        For Each detail As ItemIDObjectDetails In GetItemIDsInModel()
            If detail.Handle <> handle AndAlso String.Equals(detail.ItemID, itemID, StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Private Function IsRestoringCommand() As Boolean
        Dim command As String = If(CommandInProgress, String.Empty).ToUpperInvariant().TrimStart("_"c)
        Return command = "UNDO" OrElse command = "REDO" OrElse command = "U"
    End Function

    Private Function NeedsNumber(ByVal acc As Accessory, ByVal ItemWithQMarkOnly As Boolean) As Boolean
        If Not ItemWithQMarkOnly OrElse IsReplaceAccessories Then Return True
        Dim current As String = If(acc.ItemID.Value, String.Empty).Trim()
        Return current = String.Empty OrElse current = "?"
    End Function

    ''' <summary>
    ''' The ID of another item of the same kind with the same model code, or "" when there is none.
    ''' </summary>
    Private Function GetEquivalentItemID(ByVal HydrwComp As ComponentBase, ByVal IsEnvelope As Boolean, ByVal handle As String) As String
        Dim modelCode As String = ModelCodeOf(HydrwComp)
        If modelCode = String.Empty OrElse oSystem Is Nothing Then Return String.Empty
        Dim candidates As IEnumerable = If(IsEnvelope, CType(oSystem.Envelopes, IEnumerable), oSystem.Components)
        For Each other As ComponentBase In candidates
            If other.Symbol.ShapeID = handle Then Continue For
            If String.Equals(ModelCodeOf(other), modelCode, StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrEmpty(other.Symbol.ItemID.Value) Then
                Return other.Symbol.ItemID.Value
            End If
        Next
        Return String.Empty
    End Function

    Private Shared Function ModelCodeOf(ByVal HydrwComp As ComponentBase) As String
        If HydrwComp.ModelData Is Nothing OrElse Not HydrwComp.ModelData.PropertyExists("ModelCode") Then Return String.Empty
        Return If(HydrwComp.ModelData.Item("ModelCode").Value, String.Empty).Trim()
    End Function

    Private Shared Function HandleOf(ByVal SymbolID As ObjectId) As String
        If SymbolID.IsNull Then Return Nothing
        Return SymbolID.Handle.Value.ToString()
    End Function
#End Region

#Region "Parts list"
    ''' <summary>
    ''' Adds a row for a newly numbered item to each parts list of the drawing that has none for it.
    ''' A row's "Handle" data lists its keys, "KEY" handle "_" name (name "COMP" for the item itself,
    ''' an accessory's NameID), or "KEY_SYS" name for a system accessory, separated by ";". The new
    ''' row shows the ID, a quantity of 1 and the model data of the columns named alike, and is marked
    ''' as changed (IsChanged, and in the change colour with its own colour kept as CellColor) until
    ''' the parts list is brought up to date.
    ''' </summary>
    Private Sub AddPartsListRow(ByVal handle As String, ByVal nameID As String, ByVal itemID As String, ByVal data As Properties)
        Dim key As String = If(handle Is Nothing, "KEY_SYS" & nameID, "KEY" & handle & "_" & nameID).ToUpperInvariant()
        Dim filter As New SelectionFilter(New TypedValue() {New TypedValue(DxfCode.ExtendedDataRegAppName, PartsListApp)})
        Dim res As PromptSelectionResult = oDocument.Editor.SelectAll(filter)
        If res.Status <> PromptStatus.OK OrElse res.Value Is Nothing Then Exit Sub
        Using tr As Transaction = oDocument.Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In res.Value.GetObjectIds()
                Dim tbl As Table = TryCast(tr.GetObject(id, OpenMode.ForRead), Table)
                If tbl Is Nothing OrElse HasRow(tbl, key) Then Continue For
                tbl.UpgradeOpen()
                Dim row As Integer = tbl.Rows.Count
                tbl.InsertRows(row, tbl.Rows(row - 1).Height, 1)
                tbl.Rows(row).SetCustomData("Handle", key)
                tbl.Rows(row).SetCustomData("IsChanged", "True")
                For col As Integer = 0 To tbl.Columns.Count - 1
                    Dim colName As String
                    Try
                        colName = CStr(tbl.Columns(col).GetCustomData("ColumnName")).ToUpperInvariant()
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        Continue For
                    End Try
                    Dim text As String = String.Empty
                    If colName = "ITEMID" Then
                        text = itemID
                    ElseIf colName = "QTY" OrElse colName = "QUANTITY" Then
                        text = "1"
                    ElseIf data IsNot Nothing AndAlso data.PropertyExists(colName) Then
                        text = data.Item(colName).Value
                    End If
                    Dim cell As Cell = tbl.Cells(row, col)
                    cell.Value = text
                    cell.SetCustomData("CellColor", RowColor(tbl, row - 1, col))
                    cell.Contents(0).ContentColor = Color.FromColor(System.Drawing.Color.Red)
                Next
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>The colour a row's cell has when unmarked: its CellColor, else its colour now.</summary>
    Private Shared Function RowColor(ByVal tbl As Table, ByVal row As Integer, ByVal col As Integer) As Integer
        If row < 0 Then Return 0
        Try
            Return CInt(tbl.Cells(row, col).GetCustomData("CellColor"))
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Return tbl.Cells(row, col).Contents(0).ContentColor.ColorIndex
        End Try
    End Function

    Private Shared Function HasRow(ByVal tbl As Table, ByVal key As String) As Boolean
        For row As Integer = 0 To tbl.Rows.Count - 1
            Dim keys As String
            Try
                keys = CStr(tbl.Rows(row).GetCustomData("Handle"))
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                Continue For
            End Try
            For Each oneKey As String In keys.Split(";"c)
                If String.Equals(oneKey.Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Next
        Return False
    End Function
#End Region

End Class
