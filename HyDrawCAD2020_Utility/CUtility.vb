Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Shared helpers of the plug-ins. The drawing's settings live in the drawing itself: an Xrecord
''' named HYDRAW_DRAWING_SETTINGS in the named objects dictionary, one text entry
''' "Name=Value" per Settings property (enums by name, numbers in invariant culture). The per-user
''' settings (data path, ERP, proxy, list settings file) are in CUtility.UserSettings.vb.
''' </summary>
Partial Public Class CUtility

    Friend Const SettingsKey As String = "HYDRAW_DRAWING_SETTINGS"
    ''' <summary>Tag of the attribute that shows a symbol's item ID.</summary>
    Friend Const ItemIDTag As String = "ITEM#"
    ''' <summary>Prefix of hose IDs when hoses are numbered on their own.</summary>
    Friend Const HosePrefix As String = "H"

#Region "Drawing settings"
    ''' <summary>
    ''' Reads the drawing's settings. A drawing that holds none, or no document, gives the
    ''' defaults; an entry the drawing holds but this version does not know is skipped.
    ''' </summary>
    Public Shared Function ReadData(ByVal oDocument As Document) As Settings
        Dim oSettings As New Settings
        If oDocument Is Nothing Then Return oSettings
        Dim db As Database = oDocument.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim nod As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
            If nod.Contains(SettingsKey) Then
                Dim xr As Xrecord = tr.GetObject(nod.GetAt(SettingsKey), OpenMode.ForRead)
                If xr.Data IsNot Nothing Then
                    For Each tv As TypedValue In xr.Data.AsArray()
                        SetSettingFromText(oSettings, Convert.ToString(tv.Value, CultureInfo.InvariantCulture))
                    Next
                End If
            End If
            tr.Commit()
        End Using
        Return oSettings
    End Function

    ''' <summary>
    ''' Writes the settings into the drawing, replacing what it held; they are kept when the drawing
    ''' is saved.
    ''' </summary>
    Public Shared Sub SaveData(ByVal oSettings As Settings, ByVal oDocument As Document)
        If oSettings Is Nothing OrElse oDocument Is Nothing Then Exit Sub
        Dim values As New List(Of TypedValue)
        For Each prop As PropertyInfo In SettingProperties()
            values.Add(New TypedValue(CInt(DxfCode.Text), prop.Name & "=" & Convert.ToString(prop.GetValue(oSettings, Nothing), CultureInfo.InvariantCulture)))
        Next
        Dim db As Database = oDocument.Database
        Using docLock As DocumentLock = oDocument.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim nod As DBDictionary = tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead)
                Dim xr As Xrecord
                If nod.Contains(SettingsKey) Then
                    xr = tr.GetObject(nod.GetAt(SettingsKey), OpenMode.ForWrite)
                    xr.Data = New ResultBuffer(values.ToArray())
                Else
                    xr = New Xrecord()
                    xr.Data = New ResultBuffer(values.ToArray())
                    nod.UpgradeOpen()
                    nod.SetAt(SettingsKey, xr)
                    tr.AddNewlyCreatedDBObject(xr, True)
                End If
                tr.Commit()
            End Using
        End Using
    End Sub

    Private Shared Function SettingProperties() As IEnumerable(Of PropertyInfo)
        Return GetType(Settings).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite)
    End Function

    Private Shared Sub SetSettingFromText(ByVal oSettings As Settings, ByVal entry As String)
        Dim pos As Integer = entry.IndexOf("="c)
        If pos <= 0 Then Exit Sub
        Dim prop As PropertyInfo = GetType(Settings).GetProperty(entry.Substring(0, pos))
        If prop Is Nothing OrElse Not prop.CanWrite Then Exit Sub
        Dim text As String = entry.Substring(pos + 1)
        Try
            If prop.PropertyType.IsEnum Then
                prop.SetValue(oSettings, [Enum].Parse(prop.PropertyType, text, True), Nothing)
            Else
                prop.SetValue(oSettings, Convert.ChangeType(text, prop.PropertyType, CultureInfo.InvariantCulture), Nothing)
            End If
        Catch ex As System.Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' A value this version cannot read keeps the default.
        End Try
    End Sub
#End Region

#Region "Item IDs"
    ''' <summary>
    ''' The prefix item IDs carry under the ISO naming style: the drawing's ISOPrefix setting.
    ''' </summary>
    Public Shared Function GetISOPrefix(ByVal oDocument As Document) As String
        Dim prefix As String = ReadData(oDocument).ISOPrefix
        If prefix Is Nothing Then Return String.Empty
        Return prefix.Trim()
    End Function

    ''' <summary>
    ''' The next free item ID for manual numbering: one more than the highest number among the
    ''' item IDs in the drawing's model space (the ITEM# attributes of its block references). Under
    ''' the ISO naming style the number follows the ISO prefix and the component separator ("1.7"),
    ''' otherwise it stands alone ("7"). Sub-numbers after the number ("12-A") are ignored.
    ''' </summary>
    Public Shared Function GetNewItemID(ByVal oDocument As Document) As String
        Dim oSettings As Settings = ReadData(oDocument)
        Dim prefix As String = String.Empty
        If oSettings.NamingStyle = Settings.EnumNamingStyle.ISONamingStyle Then
            prefix = GetISOPrefix(oDocument)
            If prefix <> String.Empty Then prefix &= SeparatorText(oSettings.ComponentItemIDSeparator)
        End If
        Return prefix & NextNumber(GetItemIDsInDrawing(oDocument), prefix).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The next free hose ID: "H" and one more than the highest hose number in the drawing (H1, H2, ...).
    ''' </summary>
    Public Shared Function GetNewHoseID(ByVal oDocument As Document) As String
        Return HosePrefix & NextNumber(GetItemIDsInDrawing(oDocument), HosePrefix).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The balloon type a text names: an EnumBalloonType name (case and spaces ignored) or its
    ''' number. Anything else gives None.
    ''' </summary>
    Public Shared Function GetBalloonTypeIndex(ByVal BalloonTypeString As String) As Settings.EnumBalloonType
        If String.IsNullOrWhiteSpace(BalloonTypeString) Then Return Settings.EnumBalloonType.None
        Dim text As String = BalloonTypeString.Replace(" ", "").Trim()
        Dim number As Integer
        If Integer.TryParse(text, number) Then
            If [Enum].IsDefined(GetType(Settings.EnumBalloonType), number) Then Return CType(number, Settings.EnumBalloonType)
            Return Settings.EnumBalloonType.None
        End If
        For Each name As String In [Enum].GetNames(GetType(Settings.EnumBalloonType))
            If String.Equals(name, text, StringComparison.OrdinalIgnoreCase) Then
                Return CType([Enum].Parse(GetType(Settings.EnumBalloonType), name), Settings.EnumBalloonType)
            End If
        Next
        Return Settings.EnumBalloonType.None
    End Function

    Friend Shared Function SeparatorText(ByVal separator As Settings.EnumItemIDSeparator) As String
        Select Case separator
            Case Settings.EnumItemIDSeparator.Dash : Return "-"
            Case Settings.EnumItemIDSeparator.Dot : Return "."
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' One more than the highest number that directly follows prefix (case ignored) in the IDs.
    ''' </summary>
    Friend Shared Function NextNumber(ByVal itemIDs As IEnumerable(Of String), ByVal prefix As String) As Integer
        Dim highest As Integer = 0
        For Each id As String In itemIDs
            If id Is Nothing OrElse Not id.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim rest As String = id.Substring(prefix.Length)
            Dim digits As Integer = 0
            While digits < rest.Length AndAlso Char.IsDigit(rest(digits))
                digits += 1
            End While
            Dim number As Integer
            If digits > 0 AndAlso Integer.TryParse(rest.Substring(0, digits), number) AndAlso number > highest Then highest = number
        Next
        Return highest + 1
    End Function

    ''' <summary>The texts of the ITEM# attributes of the block references in model space.</summary>
    Private Shared Function GetItemIDsInDrawing(ByVal oDocument As Document) As List(Of String)
        Dim ids As New List(Of String)
        If oDocument Is Nothing Then Return ids
        Dim db As Database = oDocument.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each id As ObjectId In ms
                Dim br As BlockReference = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                If br Is Nothing Then Continue For
                For Each attId As ObjectId In br.AttributeCollection
                    Dim ar As AttributeReference = TryCast(tr.GetObject(attId, OpenMode.ForRead), AttributeReference)
                    If ar IsNot Nothing AndAlso String.Equals(ar.Tag.Trim(), ItemIDTag, StringComparison.OrdinalIgnoreCase) Then
                        ids.Add(ar.TextString.Trim())
                    End If
                Next
            Next
            tr.Commit()
        End Using
        Return ids
    End Function
#End Region

#Region "Forms"
    ''' <summary>
    ''' Moves the form, if needed, so that it lies wholly in the working area of the screen it is
    ''' mostly on (the nearest screen when it is on none); a form larger than that area is put at
    ''' its top left corner.
    ''' </summary>
    Public Shared Sub GetFormLocationAsPerScreen(ByVal oForm As Form)
        If oForm Is Nothing Then Exit Sub
        Dim area As Drawing.Rectangle = Screen.FromControl(oForm).WorkingArea
        Dim x As Integer = Math.Max(area.Left, Math.Min(oForm.Left, area.Right - oForm.Width))
        Dim y As Integer = Math.Max(area.Top, Math.Min(oForm.Top, area.Bottom - oForm.Height))
        If x <> oForm.Left OrElse y <> oForm.Top Then oForm.Location = New Drawing.Point(x, y)
    End Sub
#End Region

End Class
