' Tests the drawing settings kept by CUtility and the item ID numbering it derives from ITEM#
' attributes. SaveData writes a Settings object into one drawing and ReadData reads it back,
' giving defaults for a drawing that holds none. AddSymbols seeds model space with ITEM# values so
' GetNewItemID and GetNewHoseID can be checked against them. The ISO case first saves new settings
' into the same drawing, so numbering follows the naming style stored there.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD2020_Utility

''' <summary>
''' The drawing settings kept in the drawing, and the item ID rules the objects manager numbers by.
''' </summary>
Public Class UtilityTests

    Private Shared Function NewDrawing() As Document
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("")
    End Function

    ''' <summary>Puts one block reference per ID in model space, each with an ITEM# attribute.</summary>
    Private Shared Sub AddSymbols(ByVal doc As Document, ParamArray itemIDs As String())
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
            Dim def As New BlockTableRecord With {.Name = "SYM"}
            bt.Add(def)
            tr.AddNewlyCreatedDBObject(def, True)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            For Each id As String In itemIDs
                Dim br As New BlockReference(Point3d.Origin, def.ObjectId)
                ms.AppendEntity(br)
                tr.AddNewlyCreatedDBObject(br, True)
                ' Only the attribute text matters for numbering; the references carry no other
                ' data.
                Dim ar As New AttributeReference With {.Tag = "ITEM#", .TextString = id}
                br.AttributeCollection.AppendAttribute(ar)
                tr.AddNewlyCreatedDBObject(ar, True)
            Next
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub SettingsSavedInADrawingAreReadBackAfterReopeningIt()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "UtilityTests_" & Guid.NewGuid().ToString("N") & ".dwg")
        Dim doc As Document = NewDrawing()
        ' Starts from the new drawing's defaults and changes five values.
        Dim oSettings As Settings = CUtility.ReadData(doc)
        oSettings.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle
        oSettings.DrawingUnit = Settings.EnumUnitType.Imperial
        oSettings.AutomaticNumbering = False
        oSettings.ItemIDTextSize = 0.125
        oSettings.HoseBalloonType = Settings.EnumBalloonType.None
        CUtility.SaveData(oSettings, doc)
        ' Written to a temp DWG so reading back goes through the file; Finally deletes it.
        doc.CloseAndSave(file)
        Try
            Dim reopened As Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(file)
            Dim back As Settings = CUtility.ReadData(reopened)
            Assert.Equal(Settings.EnumNamingStyle.ISONamingStyle, back.NamingStyle)
            Assert.Equal(Settings.EnumUnitType.Imperial, back.DrawingUnit)
            Assert.False(back.AutomaticNumbering)
            Assert.Equal(0.125, back.ItemIDTextSize)
            Assert.Equal(Settings.EnumBalloonType.None, back.HoseBalloonType)
            reopened.CloseAndDiscard()
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ANewDrawingReadsTheDefaults()
        Dim other As Document = NewDrawing()
        Dim changed As New Settings With {.AutomaticNumbering = False, .DrawingUnit = Settings.EnumUnitType.Imperial}
        ' Settings saved into another open drawing must not show up in a new one.
        CUtility.SaveData(changed, other)
        Dim doc As Document = NewDrawing()
        Dim oSettings As Settings = CUtility.ReadData(doc)
        ' The defaults are automatic numbering on, metric units and standard naming.
        Assert.True(oSettings.AutomaticNumbering)
        Assert.Equal(Settings.EnumUnitType.Metric, oSettings.DrawingUnit)
        Assert.Equal(Settings.EnumNamingStyle.StandardNamingStyle, oSettings.NamingStyle)
        other.CloseAndDiscard()
        doc.CloseAndDiscard()
    End Sub

    <Fact>
    Public Sub NewItemAndHoseIDsFollowTheHighestInTheDrawing()
        Dim doc As Document = NewDrawing()
        ' A plain number, a number with a sub-number, a hose ID and an ISO-style ID.
        AddSymbols(doc, "3", "7-A", "H2", "1.9")
        ' Standard naming: the sub-number of 7-A is ignored and hose IDs are counted apart.
        Assert.Equal("8", CUtility.GetNewItemID(doc))
        Assert.Equal("H3", CUtility.GetNewHoseID(doc))
        ' ISO naming: the number follows the ISO prefix and the component separator.
        Dim oSettings As Settings = CUtility.ReadData(doc)
        oSettings.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle
        oSettings.ISOPrefix = "1"
        CUtility.SaveData(oSettings, doc)
        Assert.Equal("1", CUtility.GetISOPrefix(doc))
        ' With prefix 1, 1.9 is the match, and the part after the separator is counted as a
        ' number, 9 + 1 = 10, giving 1.10.
        Assert.Equal("1.10", CUtility.GetNewItemID(doc))
        doc.CloseAndDiscard()
    End Sub

    <Fact>
    Public Sub BalloonTypeTextGivesTheBalloonType()
        ' Text matches a balloon type by name, here in lower case, or by number, with 2 giving
        ' Square; anything else gives None.
        Assert.Equal(Settings.EnumBalloonType.Circle, CUtility.GetBalloonTypeIndex("circle"))
        Assert.Equal(Settings.EnumBalloonType.Square, CUtility.GetBalloonTypeIndex("2"))
        Assert.Equal(Settings.EnumBalloonType.None, CUtility.GetBalloonTypeIndex("Hexagon"))
    End Sub

End Class
